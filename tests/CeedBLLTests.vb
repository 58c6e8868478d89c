Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' CeedBLL: the answers of the CEED claim check for a consultation are logged (CEED_LOG, next
''' CLN_SLNO, with the visit's patient, doctor and date) and LoadResponse shows the consultation's
''' answers newest first, leaving out other visits and doctors. (Building the CEED request and
''' sending it need the site's XML folder and the CEED service, which do not run here.)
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

End Class
