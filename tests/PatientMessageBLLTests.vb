' Each test seeds a user and two messages for P0001, one live and one with status N, then saves
' one new message through SaveEditMessage. Serials are the current year followed by six digits,
' built from Year, so the expected values hold whatever year the tests run in.
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' PatientMessageBLL.SaveEditMessage posts a message on a patient (PATIENTMESSAGES under the year's
''' next serial); GetPtMessageDT lists the patient's live messages. A blocking message also blocks the
''' patient (BLOCKPATIENT, read by GetPatietBlockData) and is logged in APPLOG.
''' </summary>
Public Class PatientMessageBLLTests

    Private ReadOnly Year As String = Date.Today.Year.ToString()

    Private Sub PutUsers()
        TestDb.Empty("patientmessages", "users", "blockpatient", "applog")
        TestDb.Exec("INSERT INTO users (us_code, usc_name) VALUES ('ADMN', 'ADMIN USER')")
        ' The message with status N holds the highest serial, 000005, and the new one still gets
        ' 000006, so numbering counts messages of either status.
        TestDb.Exec("INSERT INTO patientmessages (pmn_slno, pt_no, pmc_subject, us_code, pmc_status, pmd_date) VALUES " &
                    "($1, 'P0001', 'OLD NOTE', 'ADMN', 'Y', $2), ($3, 'P0001', 'DELETED NOTE', 'ADMN', 'N', $2)", Year & "000004", Date.Today.AddDays(-1), Year & "000005")
    End Sub

    Private Function Message(ByVal subject As String) As PatientMessageDto
        Return New PatientMessageDto With {.PT_NO = "P0001", .SUBJECT = subject, .US_CODE = "ADMN", .MODI_USERCODE = "ADMN", .MH_CODE = "01"}
    End Function

    <Fact>
    Public Sub PostedMessageIsListedWithTheLiveOnes()
        TestDb.StartPage()
        PutUsers()

        Dim saved = New PatientMessageBLL().SaveEditMessage(Message("CALL BEFORE DISCHARGE"))
        Dim messages As DataTable = New PatientMessageBLL().GetPtMessageDT("P0001")

        Assert.True(saved)
        Assert.Equal({"OLD NOTE", "CALL BEFORE DISCHARGE"}, messages.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("PMC_SUBJECT"))).ToArray())
        Assert.Equal(CDec(Year & "000006"), CDec(messages.Rows(1)("PMN_SLNO")))
        ' The user's name is returned in title case, ADMIN USER becoming Admin User.
        Assert.Equal("Admin User", messages.Rows(1)("USC_NAME"))
        ' Without blockactivation set, no block row is made.
        Assert.Equal(0, New PatientMessageBLL().GetPatietBlockData("P0001").Rows.Count)
    End Sub

    <Fact>
    Public Sub BlockingMessageBlocksThePatientAndIsLogged()
        TestDb.StartPage()
        PutUsers()
        Dim blocking = Message("PENDING DUES - SEE ACCOUNTS")
        ' Setting blockactivation to Y turns the message into a block. The subject becomes
        ' PTC_DESC and PTC_STOP is Y.
        blocking.blockactivation = "Y"

        Dim saved = New PatientMessageBLL().SaveEditMessage(blocking)
        Dim blocks As DataTable = New PatientMessageBLL().GetPatietBlockData("P0001")

        Assert.True(saved)
        Assert.Equal(1, blocks.Rows.Count)
        Assert.Equal("PENDING DUES - SEE ACCOUNTS", blocks.Rows(0)("PTC_DESC"))
        Assert.Equal("Y", blocks.Rows(0)("PTC_STOP"))
        Assert.Equal("Block Message", TestDb.Rows("SELECT apc_type FROM applog WHERE pt_no = 'P0001'").Rows(0)(0))
    End Sub

End Class
