Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' CrmBLL.SaveTickets raises a help-desk ticket (CRMTICKETS) under the next serial of the
''' hospital; GetTicketDetails shows it with its group, issue, status and agent, leaving out
''' cancelled tickets.
''' </summary>
Public Class CrmBLLTests

    Private Sub PutMasters()
        TestDb.Empty("crmtickets", "crmtickattachments", "multihospital", "introductionsource", "doctor", "salutation", "patient", "crmrequesttypes",
                     "fbsubgroup", "fbgroup", "pfoptions", "crmpriority", "crmticketstatus", "users")
        TestDb.Exec("INSERT INTO multihospital (mh_code, mhc_desc) VALUES ('01', 'GENERAL HOSPITAL')")
        TestDb.Exec("INSERT INTO introductionsource (is_code, is_desc, active) VALUES ('PH', 'PHONE CALL', 'Y')")
        TestDb.Exec("INSERT INTO fbgroup (gr_code, grc_desc) VALUES ('3', 'BILLING')")
        TestDb.Exec("INSERT INTO fbsubgroup (sg_code, sgc_desc, gr_code) VALUES ('7', 'REFUNDS', '3')")
        TestDb.Exec("INSERT INTO pfoptions (pfop_slno, pfc_option) VALUES (12, 'REFUND DELAYED')")
        TestDb.Exec("INSERT INTO crmticketstatus (tsc_id, tsc_status) VALUES ('O', 'OPEN')")
        TestDb.Exec("INSERT INTO crmpriority (cp_code, cpc_priority) VALUES ('H', 'HIGH')")
        TestDb.Exec("INSERT INTO users (us_code, usc_name, usc_email) VALUES ('AG01', 'LEENA', 'leena@hospital.in')")
    End Sub

    Private Function Ticket() As CrmTickets
        Return New CrmTickets With {.MH_CODE = "01", .CTC_NAME = "ANNA GEORGE", .CTC_GENDER = "F", .CTC_MOBILE = "9846000011", .IS_CODE = "PH",
            .SG_CODE = 7, .GR_CODE = 3, .PFOP_SLNO = 12, .CP_CODE = "H", .US_CODE = "ADMN", .TSC_ID = "O", .TSC_SUBJECT = "REFUND NOT RECEIVED",
            .TSC_DETAIL = "Bill cancelled on Monday", .TSC_CANCEL = "N", .AgentUserCode = "AG01", .YearAge = 34}
    End Function

    <Fact>
    Public Sub TicketIsRaisedAndShownWithItsMasters()
        TestDb.StartPage()
        PutMasters()

        Dim raised = Ticket()
        Assert.True(New CrmBLL().SaveTickets(raised))
        Dim shown As DataTable = New CrmBLL().GetTicketDetails("AG01")

        Assert.Equal(Date.Now.Year & "01000001", raised.CT_SLNO)
        Assert.Equal(1, shown.Rows.Count)
        Assert.Equal(raised.CT_SLNO, shown.Rows(0)("CT_SLNO"))
        Assert.Equal("GENERAL HOSPITAL", shown.Rows(0)("MHC_DESC"))
        Assert.Equal("REFUNDS", shown.Rows(0)("SGC_DESC"))
        Assert.Equal("BILLING", shown.Rows(0)("GRC_DESC"))
        Assert.Equal("REFUND DELAYED", shown.Rows(0)("PFC_OPTION"))
        Assert.Equal("OPEN", shown.Rows(0)("TSC_STATUS"))
        Assert.Equal("HIGH", shown.Rows(0)("CPC_PRIORITY"))
        Assert.Equal("LEENA", shown.Rows(0)("AGENTNAME"))
        Assert.Equal("REFUND NOT RECEIVED", shown.Rows(0)("TSC_SUBJECT"))
        Assert.Equal(34D, shown.Rows(0)("CTN_YEARAGE"))
        Assert.Equal(DBNull.Value, shown.Rows(0)("CTD_LASTVISITDATE"))
    End Sub

    <Fact>
    Public Sub CancelledTicketIsNotShown()
        TestDb.StartPage()
        PutMasters()
        Dim cancelled = Ticket()
        cancelled.TSC_CANCEL = "Y"
        Dim open = Ticket()
        open.TSC_SUBJECT = "APPOINTMENT QUERY"
        Assert.True(New CrmBLL().SaveTickets(cancelled))
        Assert.True(New CrmBLL().SaveTickets(open))

        Dim shown As DataTable = New CrmBLL().GetTicketDetails()

        Assert.Equal(1, shown.Rows.Count)
        Assert.Equal("APPOINTMENT QUERY", shown.Rows(0)("TSC_SUBJECT"))
        Assert.Equal(Date.Now.Year & "01000002", shown.Rows(0)("CT_SLNO"))
    End Sub

End Class
