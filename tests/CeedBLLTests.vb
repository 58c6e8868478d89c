Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' CeedBLL: the answers of the CEED claim check for a consultation are logged (CEED_LOG, next
''' CLN_SLNO, with the visit's patient, doctor and date) and LoadResponse shows the consultation's
''' answers newest first, leaving out other visits and doctors. The claim XML of a visit is built
''' from the patient, the visit and the doctor (sending it needs the CEED service, which does not
''' run here).
''' </summary>
Public Class CeedBLLTests

    <Fact>
    Public Sub AnswersOfAConsultationAreLoggedAndShownNewestFirst()
        TestDb.StartPage()
        TestDb.Empty("ceed_log")
        TestDb.Exec("INSERT INTO ceed_log (cln_slno, pt_no, vsc_slno, do_code, clc_msg) VALUES (7, 'P1', 'V0', 'D001', 'OLD VISIT'), (8, 'P1', 'V1', 'D002', 'OTHER DOCTOR')")
        Dim consult As New OpConsultDto With {.PatientNo = "P1", .VisitSlNo = "V1", .DoctorCode = "D001", .VisitDate = New Date(2024, 3, 5), .UserCode = "ADMN"}
        Dim ceed As New CeedBLL

        Assert.True(ceed.SaveCEEDLog(consult, "CPT 99213 NEEDS ICD J06.9"))
        Assert.True(ceed.SaveCEEDLog(consult, "CLAIM ACCEPTED"))
        Dim answers As DataTable = ceed.LoadResponse("P1", "D001", "V1")

        Assert.Equal({"CLAIM ACCEPTED", "CPT 99213 NEEDS ICD J06.9"}, answers.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("CLC_MSG"))).ToArray())
        Assert.Equal({10D, 9D}, answers.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("CLN_SLNO"))).ToArray())
        Dim row = TestDb.Rows("SELECT vsd_date, us_code, clc_status FROM ceed_log WHERE cln_slno = 10").Rows(0)
        Assert.Equal(New Date(2024, 3, 5), row("vsd_date"))
        Assert.Equal({"ADMN", "N"}, {row("us_code"), row("clc_status")})
    End Sub

    <Fact>
    Public Sub AfternoonActivityStartsInTwentyFourHourForm()
        TestDb.StartPage()
        TestDb.Empty("patient", "nurse_assessment", "visitdetl", "encountertype", "opdiagnosis", "doctor")
        TestDb.Exec("INSERT INTO patient (pt_no, ptd_dob, ptc_sex) VALUES ('P9001', '1980-01-02', 'M')")
        Dim activity As New List(Of CeedDto) From {New CeedDto With {.ProcedureCode = "99213", .Start = New Date(2024, 3, 5, 14, 30, 0), .Quantity = 1}}
        Dim ceed As New CeedBLL

        For Each claim In {ceed.Generate_CeedXML("P9001", "V901", "D901", activity), ceed.Generate_AWMEREMedXML("P9001", "V901", "D901", activity)}
            Assert.Contains("<Start>05/03/2024 14:30</Start>", claim)
        Next
    End Sub

    <Fact>
    Public Sub ClaimXmlOfAVisitCarriesThePatient()
        TestDb.StartPage()
        TestDb.Empty("patient", "nurse_assessment", "visitdetl", "encountertype", "opdiagnosis", "doctor")
        TestDb.Exec("INSERT INTO patient (pt_no, ptd_dob, ptc_sex) VALUES ('P9001', '1980-01-02', 'M')")
        TestDb.Exec("INSERT INTO visitdetl (vsc_slno, do_code) VALUES ('V901', 'D901')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_regno) VALUES ('D901', 'REG901')")
        Dim ceed As New CeedBLL

        For Each claim In {ceed.Generate_CeedXML("P9001", "V901", "D901", New List(Of CeedDto)), ceed.Generate_AWMEREMedXML("P9001", "V901", "D901", New List(Of CeedDto))}
            Assert.Contains("<ID>V901D901</ID>", claim)
            Assert.Contains("<ID>P9001</ID>", claim)
            Assert.Contains("<BirthDate>02/01/1980</BirthDate>", claim)
        Next
    End Sub

End Class
