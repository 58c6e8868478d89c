' Tests for CrmBLL run against the test database. PutMasters empties the ticket and master tables
' and seeds one row each of hospital, source, group, subgroup, option, status, priority and agent.
' Ticket builds a ticket DTO whose codes point at those rows. The other Facts seed their own
' tables to check subgroup mapping, daily status counts, menu rights and lab turnaround.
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

    ''' <summary>
    ''' Each code seeded here matches a code in Ticket, so the details query can resolve every
    ''' description.
    ''' </summary>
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
        ' SaveTickets writes the new serial into the passed DTO. For the first ticket that serial
        ' is the current year followed by "01000001".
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
        ' YearAge comes back as the decimal 34. The last visit date was never set, so it stays
        ' DBNull.
        Assert.Equal(34D, shown.Rows(0)("CTN_YEARAGE"))
        Assert.Equal(DBNull.Value, shown.Rows(0)("CTD_LASTVISITDATE"))
    End Sub

    <Fact>
    Public Sub TicketTakesOnlyTheAttachmentsItNames()
        TestDb.StartPage()
        PutMasters()
        Dim first = Ticket()
        Assert.True(New CrmBLL().SaveTickets(first))
        ' The first attachment, saved with the first ticket's serial, gets attachment serial "1".
        Assert.Equal("1", New CrmBLL().InsertAttachment(New crmTicketAttachments With {.CT_SLNO = first.CT_SLNO, .CAC_FILENAME = "refund.pdf", .CAC_FILETYPE = "pdf"}))
        Dim second = Ticket()
        ' This attachment is saved without a ticket serial, and its returned serial goes into
        ' CA_SLNO. Saving the second ticket then ties only that file to it, and the first ticket
        ' keeps only its own.
        second.CA_SLNO = New CrmBLL().InsertAttachment(New crmTicketAttachments With {.CAC_FILENAME = "receipt.jpg", .CAC_FILETYPE = "jpg"})

        Assert.True(New CrmBLL().SaveTickets(second))

        Dim firstFiles As DataTable = New CrmBLL().GetUploadedFiles(first.CT_SLNO)
        Assert.Equal(1, firstFiles.Rows.Count)
        Assert.Equal("refund.pdf", firstFiles.Rows(0)("CAC_FILENAME"))
        Dim secondFiles As DataTable = New CrmBLL().GetUploadedFiles(second.CT_SLNO)
        Assert.Equal(1, secondFiles.Rows.Count)
        Assert.Equal("receipt.jpg", secondFiles.Rows(0)("CAC_FILENAME"))
    End Sub

    <Fact>
    Public Sub SubGroupKeepsItsEscalationAgentsAndDropsRemovedIssues()
        TestDb.StartPage()
        TestDb.Empty("fbsubgroup", "crmissuemapping", "crmslaescalation", "users")
        TestDb.Exec("INSERT INTO users (us_code, usc_name, usc_status) VALUES ('AG01', 'LEENA', 'Y')")
        ' This is a new subgroup with one issue (option 12) and one L1 escalation agent, AG01.
        Dim group As New CrmSubGroups With {.GR_CODE = 3, .SGC_DESC = "REFUNDS", .SGD_EDDATE = Date.Today, .UserCode = "ADMN", .SLA_CODE = 1,
            .CRMissues = New List(Of CRMIssues) From {New CRMIssues With {.crmissue = "12"}},
            .CRMAgents = New List(Of CRMAgents) From {New CRMAgents With {.crmAgents = "AG01", .CSC_TYPE = "L1"}}}

        Assert.True(New CrmBLL().SaveCRMSubGroups(group))
        ' In the emptied table the new subgroup gets code 1, which both lookups use.
        Dim agents As DataTable = New CrmBLL().GetEscaltionAgents(1)
        Assert.Equal(1, agents.Rows.Count)
        Assert.Equal("AG01", agents.Rows(0)("AGENTCODE"))
        Assert.Equal(1, New CrmBLL().GetMappedissues(1).Rows.Count)

        ' Saving again as subgroup 1 with no issues removes the issue mapping but keeps the agent.
        group.SG_CODE = 1
        group.CRMissues.Clear()
        Assert.True(New CrmBLL().SaveCRMSubGroups(group))
        Assert.Equal(0, New CrmBLL().GetMappedissues(1).Rows.Count)
        Assert.Equal(1, New CrmBLL().GetEscaltionAgents(1).Rows.Count)
    End Sub

    <Fact>
    Public Sub AgentStatusCountCountsEveryTicketOfTheDay()
        TestDb.StartPage()
        TestDb.Empty("crmtickets", "crmticketstatus", "crmagentmapping", "users")
        TestDb.Exec("INSERT INTO crmticketstatus (tsc_id, tsc_status) VALUES ('OPN', 'OPEN'), ('CLD', 'CLOSED')")
        ' All four tickets fall on 25 March 2026. Three are OPN, two of them at the same time and
        ' one at 16:40, and one is CLD.
        TestDb.Exec("INSERT INTO crmtickets (ct_slno, ctc_agentuscode, tsc_id, tsd_date) VALUES ('1', 'AG01', 'OPN', '2026-03-25 10:15'), " &
                    "('2', 'AG01', 'OPN', '2026-03-25 10:15'), ('3', 'AG01', 'OPN', '2026-03-25 16:40'), ('4', 'AG01', 'CLD', '2026-03-25 11:00')")

        ' From and to are the same date. Since all three open tickets are counted, including the
        ' duplicate time and the 16:40 one, the whole day is covered.
        Dim counts As DataTable = New CrmBLL().GetStatusCountSingle(#3/25/2026#, #3/25/2026#, "AG01")

        Assert.Equal(1, counts.Rows.Count)
        Assert.Equal(3D, counts.Rows(0)("CNTOPN"))
        Assert.Equal(1D, counts.Rows(0)("CNTCLOSE"))
        ' No ticket is pending, so the pending count is 0.
        Assert.Equal(0D, counts.Rows(0)("CNTPEND"))
    End Sub

    <Fact>
    Public Sub AgentSeesTheMenusHisGroupMayView()
        TestDb.StartPage()
        TestDb.Empty("hospital", "webmenu", "submenu", "webrights", "users", "userclinics", "mmreports", "mmdynmodule")
        TestDb.Exec("INSERT INTO hospital (hoc_name, hoc_centralhospital) VALUES ('GENERAL HOSPITAL', 'N')")
        TestDb.Exec("INSERT INTO users (us_code, usc_name, grp_key) VALUES ('AG01', 'LEENA', 2)")
        TestDb.Exec("INSERT INTO submenu (cmodule, nmain_menu, submenu_name, entry_report, nmenu_order, cmenu_type) VALUES ('CRM', '1', 'TICKETS', 'E', 1, 'W')")
        TestDb.Exec("INSERT INTO webmenu (cmodule, nmain_menu, nsubmenu_id, nsubmenu_name, cmenu_url, nmenu_order) VALUES " &
                    "('CRM', '1', '11', 'NEW TICKET', 'Ticket.aspx', 1), ('CRM', '1', '12', 'TICKET REPORT', 'Report.aspx', 2)")
        ' Group 2 may view submenu 11 but not submenu 12, so only NEW TICKET is listed.
        TestDb.Exec("INSERT INTO webrights (cmodule, nsubmenu_id, grp_key, nview) VALUES ('CRM', '11', 2, 1), ('CRM', '12', 2, 0)")

        Dim menus As DataTable = New CrmBLL().GetUserMenuData("01", "AG01", "LEENA", "CRM", "E", "W")

        Assert.Equal(1, menus.Rows.Count)
        Assert.Equal("NEW TICKET", menus.Rows(0)("MENUNAME"))
        Assert.Equal("Ticket.aspx", menus.Rows(0)("MENUURL"))
    End Sub

    <Fact>
    Public Sub LabTurnaroundIsTheHoursFromBillToDelivery()
        TestDb.StartPage()
        TestDb.Empty("billmast", "billdetl", "testresult", "testresultdelivery", "prodescription")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc) VALUES ('CBC', 'COMPLETE BLOOD COUNT')")
        ' The bill is made at 08:00 on 25 March and the result delivered at 14:00 on 26 March: 24
        ' + 6 = 30 hours. Measuring from the result entry at 09:00 would give 25 hours instead.
        TestDb.Exec("INSERT INTO billmast (bmc_slno, bm_no, bmd_date, pt_no, mh_code) VALUES ('B1', 'L100', '2026-03-25 08:00', 'P0001', '01')")
        TestDb.Exec("INSERT INTO billdetl (bmc_slno, bm_no, bmc_cnt, pd_code) VALUES ('B1', 'L100', '1', 'CBC')")
        TestDb.Exec("INSERT INTO testresult (bmc_slno, bmc_cnt, pd_code, tsc_pdcodesub, tsc_smpaccepted, tsc_entered, tsc_checked, tsd_entdate) " &
                    "VALUES ('B1', '1', 'CBC', 'CBC', 'Y', 'Y', 'Y', '2026-03-26 09:00')")
        TestDb.Exec("INSERT INTO testresultdelivery (bmc_slno, bmc_cnt, pd_code, tsc_pdcodesub, tsd_deliverytime) VALUES ('B1', '1', 'CBC', 'CBC', '2026-03-26 14:00')")

        Dim tat As DataTable = New CrmBLL().LabortortTatReportData("P0001", "01")

        Assert.Equal(1, tat.Rows.Count)
        ' The column name has a trailing space.
        Assert.Equal(30D, CDec(tat.Rows(0)("TAT IN HOURS ")))
    End Sub

    <Fact>
    Public Sub CancelledTicketIsNotShown()
        TestDb.StartPage()
        PutMasters()
        Dim cancelled = Ticket()
        ' The cancelled ticket is saved first and takes serial year&"01000001". The open ticket
        ' gets year&"01000002", and only the open one is listed.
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
