' Tests saving and reading EMR pages and dynamic forms. Inpatient and outpatient page items go to
' the complaint-exam tables under a consultation key and an entry number, and GetSavedPageData
' reads them back. SaveDynForm writes forms to DYNFORMDATAMAST with log rows; a nurse assessment
' also goes to NURSE_ASSESSMENT and updates VISITDETL. Other tests cover the page tree, section
' headings and the temperature text built from a nurse assessment. Each test empties and seeds its
' tables, then checks returned values and counted rows.
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' EMRIPDynamicPageGenerationBLL.SaveRequest: a doctor fills an EMR page for an inpatient. With no
''' consultation key yet, the day's inpatient consultation (IPPATIENTCONSULT) is created and its
''' key used; each item goes to IPCOMPLAINTEXAM (and its log) under the next entry number of the
''' page; GetSavedPageData ("Consultation") reads the last entry back. GenerateTreeForType and
''' DetLabelheadings give the page's active controls (and sections) as a tree (CONNECT BY).
''' SaveDynForm keeps a filled dynamic form under a new serial; GetSavedFormData reads it back. A
''' nurse assessment form of a visit also records the assessment and marks the visit; GetEdnTypeofSavedData
''' lists the visit's saved forms. getCovertedData shows an outpatient page's vital signs in the
''' hospital's temperature unit.
''' </summary>
Public Class EMRIPDynamicPageGenerationBLLTests

    <Fact>
    Public Sub PageOfInpatientIsSavedUnderTheDaysConsultationAndReadBack()
        TestDb.StartPage()
        TestDb.Empty("ipadmiss", "ippatientconsult", "ipcomplaintexam", "ipcomplaintexam_log", "doctor", "users")
        TestDb.Exec("INSERT INTO ipadmiss (ip_no, pt_no, do_code, ipc_mhcode) VALUES ('IP1', 'P1', 'D001', '01')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR')")
        TestDb.Exec("INSERT INTO users (us_code, usc_name) VALUES ('ADMN', 'ADMIN')")
        ' A consultation with key 4 already exists for another patient, so the one created for IP1
        ' is expected to get key 5.
        TestDb.Exec("INSERT INTO ippatientconsult (opn_key, vsc_slno, pt_no, do_code, vsd_date, ipc_mhcode) VALUES (4, 'IP0', 'P0', 'D001', localtimestamp, '01')")
        ' No OpnKey is set, so SaveRequest has to create today's consultation; the entry time is
        ' today at 10:05.
        Dim page As New EMRIPDynamicPageGenerationDto With {.OPIP = "IP", .IpNo = "IP1", .PtNo = "P1", .DoctorCode = "D001", .UserCode = "ADMN", .EdnType = "7",
                                                            .CdEntDate = Date.Today.AddHours(10).AddMinutes(5), .FormAction = "Consultation"}
        page.ListOfEntry.Add(New EMRIPDynamicPageGenerationEntry With {.EdnSlno = "101", .IccData = "FEVER 3 DAYS"})
        page.ListOfEntry.Add(New EMRIPDynamicPageGenerationEntry With {.EdnSlno = "102", .IccData = "NO VOMITING"})

        Dim saved = New EMRIPDynamicPageGenerationBLL().SaveRequest(page)
        Dim read As DataTable = New EMRIPDynamicPageGenerationBLL().GetSavedPageData(
            New EMRIPDynamicPageGenerationDto With {.OPIP = "IP", .IpNo = "IP1", .EdnType = "7", .FormAction = "Consultation"}, True)

        ' Key 5 is one more than the existing 4, and IcnSlno 1 is the first entry of page 7 for
        ' IP1.
        Assert.Equal("5", saved.OpnKey)
        Assert.Equal("1", CStr(saved.IcnSlno))
        ' The created consultation stores the inpatient number as its visit number.
        Assert.Equal(1L, TestDb.Rows("SELECT count(*) FROM ippatientconsult WHERE opn_key = 5 AND vsc_slno = 'IP1' AND do_code = 'D001'").Rows(0)(0))
        ' Items come back in the order they were added.
        Assert.Equal({"FEVER 3 DAYS", "NO VOMITING"}, read.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("ICC_DATA"))).ToArray())
        Assert.Equal(5D, read.Rows(0)("OPN_KEY"))
        ' The entry time is formatted dd/MM/yyyy hh:mm:ss AM/PM, so today at 10:05 gives today's
        ' date followed by " 10:05:00 AM".
        Assert.Equal(Date.Today.ToString("dd/MM/yyyy") & " 10:05:00 AM", read.Rows(0)("ICD_ENTDATE"))
        ' Unlike the display BLL's reading, this one gives the doctor's name without a "Dr. "
        ' prefix.
        Assert.Equal("ANIL KUMAR", read.Rows(0)("DOC_NAME"))
        Assert.Equal("ADMIN", read.Rows(0)("USERNAME"))
        ' Each of the two items also gets a log row, both under log number 1.
        Assert.Equal(2L, TestDb.Rows("SELECT count(*) FROM ipcomplaintexam_log WHERE opn_key = 5 AND log_slno = 1").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub OutpatientPageIsReadBackForTheListedItemsOnly()
        TestDb.StartPage()
        TestDb.Empty("opcomplaintexam", "oppatientconsult", "doctor", "users")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR')")
        TestDb.Exec("INSERT INTO oppatientconsult (opn_key, vsc_slno, pt_no, do_code) VALUES (8, 'V1', 'P1', 'D001')")
        TestDb.Exec("INSERT INTO opcomplaintexam (opn_key, edn_type, icn_slno, vsc_slno, do_code, edn_slno, icc_data, us_code, occ_mhcode) VALUES " &
                    "(8, 7, 1, 'V1', 'D001', 101, 'FEVER', 'ADMN', '01'), (8, 7, 1, 'V1', 'D001', 102, 'COUGH', 'ADMN', '01'), (8, 7, 1, 'V1', 'D001', 103, 'RASH', 'ADMN', '01')")

        ' EdnSlno holds a comma-separated list of the item numbers to read; 102 is not in
        ' "101,103", so it is skipped.
        Dim read As DataTable = New EMRIPDynamicPageGenerationBLL().GetSavedPageData(
            New EMRIPDynamicPageGenerationDto With {.OPIP = "OP", .PtNo = "P1", .VisitSlNo = "V1", .DoctorCode = "D001", .EdnType = "7", .EdnSlno = "101,103", .FormAction = "Consultation"}, True)

        ' The rows are sorted here because their returned order is not under test.
        Assert.Equal({"FEVER", "RASH"}, read.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("ICC_DATA"))).OrderBy(Function(d) d).ToArray())
    End Sub

    <Fact>
    Public Sub VitalSignsOfAnOutpatientPageShowTheHospitalsTemperatureUnit()
        TestDb.StartPage()
        TestDb.Empty("oppatientconsult", "nurse_assessment", "users", "clinicalparam", "hospital", "opparam_multi", "opparam", "vital_normvalue")
        TestDb.Exec("INSERT INTO hospital (ho_code, hoc_name) VALUES ('01', 'GENERAL HOSPITAL')")
        TestDb.Exec("INSERT INTO opparam_multi (mh_code) VALUES ('01')")
        ' Hospital 01 records temperature in F.
        TestDb.Exec("INSERT INTO clinicalparam (mh_code, unit_temp) VALUES ('01', 'F')")
        TestDb.Exec("INSERT INTO users (us_code, usc_name) VALUES ('ADMN', 'ADMIN')")
        TestDb.Exec("INSERT INTO vital_normvalue (vnc_gender, temp_panic_min, temp_panic_max) VALUES ('B', 95, 104)")
        ' ENT_DATE and VSD_DATE both come from the one parameter, today at 09:00; the temperature
        ' 99.4 lies inside the 95-104 panic range.
        TestDb.Exec("INSERT INTO nurse_assessment (na_slno, pt_no, vsc_slno, us_code, nac_mhcode, opn_temprature, ent_date, vsd_date) VALUES (1, 'P1', 'V1', 'ADMN', '01', 99.4, $1, $1)", Date.Today.AddHours(9))

        ' The "[Vital Signs]" placeholder is filled from the nurse assessment of patient P1, visit
        ' V1.
        Dim page = New EMRIPDynamicPageGenerationBLL().getCovertedData("[Vital Signs]", New DataTable, "P1", "V1", "")

        ' The value is followed by a superscript "O" and the unit letter taken from CLINICALPARAM.
        Assert.Contains("99.4<sup> O</sup>F </b>", page)
    End Sub

    <Fact>
    Public Sub PageControlsAreGivenAsTheirTree()
        TestDb.StartPage()
        TestDb.Empty("emr_datamast")
        ' Page 7 has root 1, section 3 (order 1) with sub-section 4, text box 2 (order 2) and
        ' inactive text box 5; item 6 belongs to page 9.
        TestDb.Exec("INSERT INTO emr_datamast (edn_slno, edn_type, edc_desc, edn_parentslno, edn_order, edn_active, edc_controltype) VALUES " &
                    "(1, 7, 'PageStartFor_7', NULL, 1, 1, 'PAGE'), (2, 7, 'BLOOD SUGAR', 1, 2, 1, 'TEXTBOX'), (3, 7, 'EXAMINATION', 1, 1, 1, 'NEWDIV'), " &
                    "(4, 7, 'FOOT EXAM', 3, 1, 1, 'NEWDIV'), (5, 7, 'RETIRED', 1, 3, 0, 'TEXTBOX'), (6, 9, 'OTHER PAGE', NULL, 1, 1, 'PAGE')")
        Dim pages As New EMRIPDynamicPageGenerationBLL
        Dim slnos = Function(t As DataTable) t.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("EDN_SLNO"))).ToArray()

        Dim tree As DataTable = pages.GenerateTreeForType("7")

        ' The tree is depth-first with siblings in EDN_ORDER: 1, then 3 and its child 4, then 2;
        ' inactive 5 and page 9's item 6 are left out.
        Assert.Equal({1D, 3D, 4D, 2D}, slnos(tree))
        Assert.Equal({1, 2, 3, 2}, tree.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("LEVEL"))).ToArray())
        ' The second argument restricts the tree to the listed item numbers.
        Assert.Equal({1D, 2D}, slnos(pages.GenerateTreeForType("7", "1,2")))
        ' Only the NEWDIV items 3 and 4 come back as section headings.
        Assert.Equal({3D, 4D}, slnos(pages.DetLabelheadings(7)))
    End Sub

    <Fact>
    Public Sub DynamicFormIsSavedUnderANewSerialAndReadBack()
        TestDb.StartPage()
        TestDb.Empty("dynformdatamast", "dynformdatamast_log", "dynformdatadetl", "dynformdatadetl_log", "doctor", "users")
        ' The existing serial is the current year followed by 01000004, so the next one should end
        ' in 01000005.
        TestDb.Exec("INSERT INTO dynformdatamast (dfc_slno) VALUES ($1)", Date.Now.Year & "01000004")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR')")
        Dim form As New EMRIPDynamicPageGenerationDto With {.OPIP = "IP", .IpNo = "IP1", .PtNo = "P1", .DoctorCode = "D001", .UserCode = "ADMN", .EdnType = "7",
                                                           .CdEntDate = Date.Today.AddHours(10), .FormAction = "Referral"}
        form.ListOfEntry.Add(New EMRIPDynamicPageGenerationEntry With {.EdnSlno = "101", .IccData = "CARDIOLOGY OPINION"})

        Dim saved = New EMRIPDynamicPageGenerationBLL().SaveDynForm(form)
        Dim read As DataTable = New EMRIPDynamicPageGenerationBLL().GetSavedFormData(New EMRIPDynamicPageGenerationDto With {.DFC_SLNO = saved.DFC_SLNO, .PtNo = "P1"})

        ' The new serial is one more than the highest existing one.
        Assert.Equal(Date.Now.Year & "01000005", saved.DFC_SLNO)
        Assert.Equal({"CARDIOLOGY OPINION", "ANIL KUMAR"}, {read.Rows(0)("ICC_DATA"), read.Rows(0)("DOC_NAME")})
        ' The new master row is also logged, with log number 1.
        Assert.Equal(1L, TestDb.Rows("SELECT count(*) FROM dynformdatamast_log WHERE dfc_slno = $1 AND dfn_logno = 1", saved.DFC_SLNO).Rows(0)(0))
    End Sub

    <Fact>
    Public Sub NurseAssessmentFormMarksTheVisitAndTheVisitsFormsAreListed()
        TestDb.StartPage()
        TestDb.Empty("dynformdatamast", "dynformdatamast_log", "nurse_assessment", "visitdetl", "emr_datamast", "users")
        TestDb.Exec("INSERT INTO visitdetl (vsc_slno, pt_no, do_code, vsc_status) VALUES ('V1', 'P1', 'D001', 'P')")
        ' Page 7 carries report key NA and page 9 carries REF.
        TestDb.Exec("INSERT INTO emr_datamast (edn_slno, edn_type, edc_repkey) VALUES (1, 7, 'NA'), (2, 9, 'REF')")
        TestDb.Exec("INSERT INTO users (us_code, usc_name) VALUES ('ADMN', 'ADMIN')")
        Dim pages As New EMRIPDynamicPageGenerationBLL
        Dim formOf = Function(action As String, type As String) New EMRIPDynamicPageGenerationDto With {.OPIP = "OP", .PtNo = "P1", .VisitSlNo = "V1", .DoctorCode = "D001",
            .UserCode = "ADMN", .EdnType = type, .CdEntDate = Date.Today.AddHours(9), .DynVisitDate = Date.Today.AddHours(8), .MultiHospitalCode = "01", .FormAction = action}
        Dim slnos = Function(t As DataTable) t.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("DFC_SLNO"))).ToArray()

        ' Both forms go to the same visit: a nurse assessment on page 7 and a referral on page 9.
        Dim assessment = pages.SaveDynForm(formOf("NurseAssessment", "7"))
        Dim referral = pages.SaveDynForm(formOf("Referral", "9"))

        ' Saving a NurseAssessment form also adds one NURSE_ASSESSMENT row for the patient, visit
        ' and doctor.
        Assert.Equal(1L, TestDb.Rows("SELECT count(*) FROM nurse_assessment WHERE pt_no = 'P1' AND vsc_slno = 'V1' AND do_code = 'D001'").Rows(0)(0))
        ' The same save changes the visit's status from P to B.
        Assert.Equal("B", TestDb.Rows("SELECT vsc_status FROM visitdetl WHERE vsc_slno = 'V1'").Rows(0)(0))
        ' Without a form action, only the nurse assessment form is listed, not the referral.
        Assert.Equal({assessment.DFC_SLNO}, slnos(pages.GetEdnTypeofSavedData("P1", "V1", _PageFor:="OP")))
        ' With "AllOther" and page type 9, only the referral is listed.
        Assert.Equal({referral.DFC_SLNO}, slnos(pages.GetEdnTypeofSavedData("P1", "V1", _FormAction:="AllOther", _PageType:="9", _PageFor:="OP")))
    End Sub

End Class
