Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' eRxBLL.SaveERxUpload records a consultation's electronic prescription sent to the health
''' authority (ERXUPLOADMAST with the patient, doctor's licence, payer and last weight; one
''' ERXUPLOADDETL activity per prescribed drug with its drug code; the primary diagnosis in
''' ERXDIAGNOSIS) and marks the prescription with the eRx reference; GetERxUploadedData reads the
''' header and the activities back by that reference.
''' </summary>
Public Class eRxBLLTests

    <Fact>
    Public Sub SelfPayPrescriptionUploadIsRecordedAndReadBack()
        TestDb.StartPage()
        TestDb.Empty("erxuploadmast", "erxuploaddetl", "erxdiagnosis", "eclaimdenialcode", "hospital", "patient", "doctor", "speciality", "department", "salutation",
                     "opdiagnosis", "icdscodes", "visitdetl", "users", "poamaster", "opmedicinepresc", "meddesc", "dosagemast", "medroute", "uom", "remarks",
                     "extmedicine", "pharmacy", "nurse_assessment")
        TestDb.Exec("INSERT INTO hospital (ho_code, hoc_name) VALUES ('01', 'GENERAL HOSPITAL')")
        TestDb.Exec("INSERT INTO patient (pt_no, ptd_date, sa_code, ptc_ptname, ptd_dob, ptc_email) VALUES ('P1', $1, 'MR', 'JOHN MATHEW', $2, 'john@example.org')", New Date(2020, 1, 1), New Date(1980, 5, 17))
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name, doc_alias, sp_code, doc_regno) VALUES ('D001', 'ANIL KUMAR', 'ANIL', 'S1', 'DHA-P-0012345')")
        TestDb.Exec("INSERT INTO visitdetl (vsc_slno, pt_no, do_code, vsd_date) VALUES ('V1', 'P1', 'D001', $1)", Date.Today)
        TestDb.Exec("INSERT INTO icdscodes (ic_code, icc_version, icc_desc) VALUES ('J06.9', 'ICD10', 'ACUTE UPPER RESPIRATORY INFECTION')")
        TestDb.Exec("INSERT INTO opdiagnosis (opn_key, vsc_slno, pt_no, do_code, icd_code, icc_version, ""primary"") VALUES (5, 'V1', 'P1', 'D001', 'J06.9', 'ICD10', 1)")
        TestDb.Exec("INSERT INTO meddesc (it_code, cm_code, itc_desc, itc_drgcode) VALUES ('M1', 'C1', 'CALPOL 500', 'DRG-0001')")
        TestDb.Exec("INSERT INTO dosagemast (ds_code, qty) VALUES ('BD', 2)")
        TestDb.Exec("INSERT INTO medroute (mr_code, mr_desc, roa_code) VALUES ('OR', 'ORAL', 'PO')")
        TestDb.Exec("INSERT INTO pharmacy (ph_code, phc_name) VALUES ('PH1', 'MAIN PHARMACY')")
        TestDb.Exec("INSERT INTO opmedicinepresc (opn_key, vsn_order, do_code, vsc_slno, vsc_medicine, cm_code, brand_name, it_code, vsn_qty, ds_code, mr_code, vsn_days, vsn_number, period_type, remarks, ph_code) " &
                    "VALUES (5, 1, 'D001', 'V1', 'PARACETAMOL', 'C1', 'CALPOL 500', 'M1', 1, 'BD', 'OR', 5, 10, 'D', 'AFTER FOOD', 'PH1')")
        TestDb.Exec("INSERT INTO nurse_assessment (na_slno, pt_no, opn_weight, ent_date) VALUES (1, 'P1', 70, $1), (2, 'P1', 72.5, $2)", Date.Today.AddDays(-30), Date.Today)
        Dim consult As New OpConsultDto With {.OpnKey = 5, .PatientNo = "P1", .DoctorCode = "D001", .VisitSlNo = "V1", .InsuranceSlNo = ""}

        Dim saved = New eRxBLL().SaveERxUpload(New PatientDto, consult, New HospitalDto With {.HospitalSenderID = "MF1234"}, "T", 90017, "ERX-0001", "ERX-0001.xml")
        Dim header As DataTable = New eRxBLL().GetERxUploadedData("90017", "HEADER")
        Dim actions As DataTable = New eRxBLL().GetERxUploadedData("90017", "ACTION")

        Assert.True(saved)
        Dim h = header.Rows.Cast(Of DataRow).Single()
        Assert.Equal(1D, CDec(h("ERXUPID")))
        Assert.Equal({"MF1234", "DHA", "SelfPay", "DHA-P-0012345", "P1", "D001", "V1", "PH1", "ERX-0001.xml"},
                     {"SENDERID", "RECEIVERID", "PAYERID", "CLINICIAN", "PT_NO", "DO_CODE", "VSC_SLNO", "ERC_PHCODE", "ERXUP_FILENAME"}.Select(Function(c) CStr(h(c))).ToArray())
        Assert.Equal(72.5D, CDec(h("WEIGHT")))
        Assert.Equal(New Date(1980, 5, 17), h("DOB"))
        Dim a = actions.Rows.Cast(Of DataRow).Single()
        Assert.Equal("1ACT1", a("ACT_ID"))
        Assert.Equal("DRG-0001", a("ACT_CODE"))
        Assert.Equal("PO", a("ACT_ROUTOFADMIN"))
        Assert.Equal(10D, CDec(a("ACT_QTY")))
        Assert.Equal(5D, CDec(a("ACT_DURATION")))
        Assert.Equal("01", TestDb.Rows("SELECT euc_mhcode FROM erxuploadmast").Rows(0)(0))
        Assert.Equal("J06.9", TestDb.Rows("SELECT dia_code FROM erxdiagnosis WHERE erxupid = 1").Rows(0)(0))
        Assert.Equal("90017", TestDb.Rows("SELECT erxrefno FROM opmedicinepresc WHERE opn_key = 5").Rows(0)(0))
    End Sub

End Class
