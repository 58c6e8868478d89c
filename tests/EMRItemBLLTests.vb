' Tests EMRItemBLL in three ways: saving a consultation's complaints and listing them back,
' searching referral doctors by name, and searching department templates by keyword. Each test
' empties and seeds its tables, calls the BLL, and checks the returned rows and the visit's
' follow-up value.
Imports System.Collections.Generic
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' EMRItemBLL.Save: the complaints a doctor records in an outpatient consultation replace the
''' consultation's earlier ones of that type in COMPLAINTEXAM (numbered 1, 2, ... with period and
''' remarks), the visit's follow-up is set, and LoadCompExam lists them back with the doctor.
''' </summary>
Public Class EMRItemBLLTests

    <Fact>
    Public Sub ComplaintsOfConsultationReplaceEarlierOnesAndAreListed()
        TestDb.StartPage()
        TestDb.Empty("oppatientconsult", "visitmast", "visitdetl", "doctor", "users", "salutation", "speciality", "complaintexam", "emr_datamast", "emr_docfav_items")
        Dim day As New Date(2024, 3, 5, 10, 30, 0)
        TestDb.Exec("INSERT INTO visitmast (vsc_slno, pt_no, vsd_date) VALUES ('V0001', 'P0001', $1)", day)
        TestDb.Exec("INSERT INTO visitdetl (vsc_slno, pt_no, do_code, vsd_date, mh_code, vsc_status) VALUES ('V0001', 'P0001', 'D001', $1, '01', 'C')", day)
        TestDb.Exec("INSERT INTO oppatientconsult (opn_key, vsc_slno, pt_no, do_code, vsd_date, opc_mhcode, us_code) VALUES (5, 'V0001', 'P0001', 'D001', $1, '01', 'ADMN')", day)
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name, sa_code, sp_code) VALUES ('D001', 'ANIL KUMAR', 'PR', '01')")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('PR', 'Prof.')")
        TestDb.Exec("INSERT INTO speciality (sp_code, dp_code) VALUES ('01', '01')")
        TestDb.Exec("INSERT INTO users (us_code, usc_name) VALUES ('ADMN', 'ADMIN')")
        TestDb.Exec("INSERT INTO emr_datamast (edn_slno, edn_type, edc_desc, edc_repkey) VALUES (31, '1', 'FEVER', 'COMPLAINTS')")
        ' This is an earlier complaint of the same type on consultation 5, and it must be gone
        ' after the save.
        TestDb.Exec("INSERT INTO complaintexam (opn_key, cen_type, cen_slno, edc_desc) VALUES (5, 1, 1, 'HEADACHE')")
        ' FollowUpVisit 7 is expected to end up in VISITDETL.VSC_FOLLOWUP for V0001.
        Dim consult As New OpConsultDto With {.VisitSlNo = "V0001", .PatientNo = "P0001", .DoctorCode = "D001", .UserCode = "ADMN", .FollowUpVisit = "7"}
        Dim complaints As New List(Of EMRItemDto) From {
            New EMRItemDto With {.ItemType = EMRItemDto.EMRItemType.Complaint, .SerialNo = "31", .Description = "FEVER", .Period = 3, .PeriodType = EMRItemDto.PeriodTypes.Days, .Remarks = "HIGH GRADE"},
            New EMRItemDto With {.ItemType = EMRItemDto.EMRItemType.Complaint, .SerialNo = "0", .Description = "BODY ACHE", .Remarks = ""}}

        ' The DTO carries no consultation key, yet the complaints are listed under key 5, the
        ' consultation of V0001 with D001.
        Dim saved = New EMRItemBLL().Save(complaints, consult, EMRItemDto.EMRItemType.Complaint)
        Dim listed As DataTable = New EMRItemBLL().LoadCompExam(5, "1", "P0001", "D001")

        Assert.True(saved)
        ' Only the two new complaints are listed, in the order given, because HEADACHE was
        ' replaced.
        Assert.Equal({"FEVER", "BODY ACHE"}, listed.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("DESCRIPTION"))).ToArray())
        Dim fever = listed.Rows(0)
        Assert.Equal(3D, fever("PERIOD"))
        ' The Days period type is listed as 2.
        Assert.Equal(2D, fever("PERIODTYPE"))
        Assert.Equal("HIGH GRADE", fever("REMARKS"))
        ' The report key comes from the EMR_DATAMAST item matched by serial 31.
        Assert.Equal("COMPLAINTS", fever("REPORTKEY"))
        ' The doctor's name is prefixed with the salutation alias, so PR gives "Prof. ANIL KUMAR".
        Assert.Equal("Prof. ANIL KUMAR", fever("DOC_NAME"))
        Assert.Equal("ADMIN", fever("USERNAME"))
        Assert.Equal("7", TestDb.Rows("SELECT vsc_followup FROM visitdetl WHERE vsc_slno = 'V0001'").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub RequestDoctorSearchFindsNamesStartingWithTheTypedText()
        TestDb.StartPage()
        TestDb.Empty("refdoctor")
        TestDb.Exec("INSERT INTO refdoctor (do_code, doc_name, doc_status) VALUES ('R01', 'ANIL KUMAR', 'Y'), ('R02', 'ANITHA', 'Y'), ('R03', 'SUNIL', 'Y')")

        ' Lower-case "ani" matches the upper-case names ANIL KUMAR and ANITHA but not SUNIL.
        Dim found As DataTable = New EMRItemBLL().GetRequestDoctor("ani")

        Assert.Equal({"R01", "R02"}, found.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("DO_CODE"))).OrderBy(Function(c) c).ToArray())
    End Sub

    <Fact>
    Public Sub DepartmentTemplateSearchByKeywordOnlyFindsTheTemplate()
        TestDb.StartPage()
        TestDb.Empty("templatemast", "depwisetempmast")
        TestDb.Exec("INSERT INTO templatemast (tmn_slno, tmc_desc, tmc_keyword, tmc_status, tmc_type) VALUES (1, 'CHEST PAIN ON EXERTION', 'CARDIAC', 'Y', 'C'), (2, 'HEADACHE', 'NEURO', 'Y', 'C')")
        TestDb.Exec("INSERT INTO depwisetempmast (dp_code, tmn_slno) VALUES ('01', 1), ('01', 2)")

        ' "card" matches template 1 through its keyword CARDIAC, not its description; template 2
        ' of the same department is not matched.
        Dim found As DataTable = New EMRItemBLL().GetTemplates("C", "card", "01", "", True)

        Assert.Equal(1, found.Rows.Count)
        Assert.Equal(1D, found.Rows(0)("TMN_SLNO"))
    End Sub

End Class
