Imports System.Data
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' InPatientBLL: the ward requests a patient's discharge (DISREQUESTDETL with the planned date,
''' approving doctor and reason; IPADMISS flagged), which GetDischargeRequestDetails shows; a second
''' request while one is open is refused, and a cancelled request is no longer shown.
''' </summary>
Public Class InPatientBLLTests

    <Fact>
    Public Sub DischargeRequestIsRecordedRefusedTwiceAndCancelled()
        TestDb.StartPage()
        TestDb.Empty("disrequestdetl", "ipadmiss")
        TestDb.Exec("INSERT INTO ipadmiss (ip_no, pt_no) VALUES ('IP1', 'P1')")
        Dim planned = Date.Today.AddDays(1)
        Dim inPatients As New InPatientBLL

        Assert.True(inPatients.RequestDischarge("IP1", "N01", planned.ToString("dd/MM/yyyy"), "D001", "R"))
        Dim open As DataTable = inPatients.GetDischargeRequestDetails("IP1")
        Assert.False(inPatients.RequestDischarge("IP1", "N01", planned.ToString("dd/MM/yyyy"), "D001", "R"))
        Assert.True(inPatients.CancelDischargeRequset("IP1", "N02"))

        Assert.Equal(1, open.Rows.Count)
        Assert.Equal(planned, open.Rows(0)("DISCHARGE_DATE"))
        Assert.Equal("D001", open.Rows(0)("DRC_APPRDOCODE"))
        Assert.Equal("R", open.Rows(0)("DISCH_REASON"))
        Assert.Equal("N01", open.Rows(0)("REQ_USER"))
        Assert.Equal(0, inPatients.GetDischargeRequestDetails("IP1").Rows.Count)
        Dim cancelled = TestDb.Rows("SELECT cancel_user, cancel_date FROM disrequestdetl")
        Assert.Equal(1, cancelled.Rows.Count)
        Assert.Equal("N02", cancelled.Rows(0)("cancel_user"))
        Assert.True(IsDBNull(TestDb.Rows("SELECT ipc_dicreqstatus FROM ipadmiss").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub InpatientNumberIsFoundWhileTheAdmissionIsOpen()
        TestDb.StartPage()
        TestDb.Empty("ipadmiss")
        TestDb.Exec("INSERT INTO ipadmiss (ip_no, pt_no, ipc_mhcode, ipc_status) VALUES ('IP1', 'P0001', '01', NULL), ('IP2', 'P0002', '02', 'R')")
        Dim bll As New InPatientBLL()

        Assert.Equal("N", bll.CheckINPatientExist("IP1"))
        Assert.Equal("Y", bll.CheckINPatientExist("IP2"))
    End Sub

End Class
