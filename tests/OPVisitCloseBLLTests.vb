' Checks the closing of an unbilled visit. One unbilled and one billed visit are seeded at
' hospital '01'. The list under the hospital filter must show only the unbilled one. After
' SaveVisitCloseEntry the list must be empty, and VISIT_DOCTORS, VISITKEY, VISITDETL and APPLOG
' must record the close.
Imports System.Collections.Generic
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' OPVisitCloseBLL: outpatient visits left unbilled are closed. GetVisitList lists the doctors'
''' visits not billed (nor closed with a reason) under the page's filter; SaveVisitCloseEntry closes
''' one (VISIT_DOCTORS with the reason and user, VISITKEY billed, VISITDETL closed) and logs it.
''' </summary>
Public Class OPVisitCloseBLLTests

    Private ReadOnly Day As Date = New Date(2025, 10, 6, 9, 45, 0)

    <Fact>
    Public Sub UnbilledVisitIsListedThenClosed()
        TestDb.StartPage()
        TestDb.Empty("opparam", "opparam_multi", "visitkey", "visit_doctors", "visitmast", "visitdetl", "patient", "doctor", "salutation", "applog")
        TestDb.Exec("INSERT INTO opparam_multi (mh_code, opn_visitclosedays) VALUES ('01', 2)")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MR', 'Mr.')")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname, sa_code) VALUES ('P0001', 'JOHN MATHEW', 'MR'), ('P0002', 'BINU', 'MR')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR')")
        ' VK1 is unbilled and VK2 billed, both on Day, so only VK1 may be listed.
        TestDb.Exec("INSERT INTO visitkey (vsc_slno, vsd_date, pt_no, vsc_mhcode, vsd_billgenerated) VALUES ('VK1', $1, 'P0001', '01', 'N'), ('VK2', $1, 'P0002', '01', 'Y')", Day)
        TestDb.Exec("INSERT INTO visit_doctors (vsc_slnouniq, do_code, vsc_billstatus) VALUES ('VK1', 'D001', 'N'), ('VK2', 'D001', 'Y')")
        TestDb.Exec("INSERT INTO visitmast (vsc_slno, vsc_slnouniq) VALUES ('V1', 'VK1')")
        ' VSC_FEES starts as 'Y' so that the close's change to 'N' can be seen.
        TestDb.Exec("INSERT INTO visitdetl (vsc_slno, do_code, vsc_fees) VALUES ('V1', 'D001', 'Y')")
        ' GetVisitList takes this raw SQL condition as its filter.
        Const Filter As String = " VISITKEY.vsc_mhcode = '01' "
        Dim bll As New OPVisitCloseBLL()

        Dim open As DataTable = bll.GetVisitList(Filter)
        Assert.Equal({"VK1"}, open.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("VSC_SLNO"))).ToArray())
        ' Names come back in title case, the date day first (6 October 2025 as "06/10/2025") and
        ' the time as "09:45:00".
        Assert.Equal({"John Mathew", "Anil Kumar", "06/10/2025", "09:45:00"}, {open.Rows(0)("PTC_PTNAME"), open.Rows(0)("DOCNAME"), open.Rows(0)("VISITDATE"), open.Rows(0)("VISITTIME")})

        ' The close date text "06/10/2025 06:00:00 PM" is read day first and stored as 6 October
        ' 2025 18:00.
        Assert.True(bll.SaveVisitCloseEntry(New List(Of OPVisitCloseDto) From {
            New OPVisitCloseDto With {.BillStatus = "C", .REMARKS = "PATIENT LEFT", .CLOSEDUSCODE = "ADMN", .CLOSEDDATE = "06/10/2025 06:00:00 PM",
                .REASON = "R1", .DOCODE = "D001", .VSCSLNOUNIQ = "VK1", .PAT_id = "P0001", .MHCODE = "01", .RPCSLNO = "", .RPCCNT = "", .RPCCODE = ""}}))

        ' Once closed, the visit no longer appears under the same filter.
        Assert.Equal(0, bll.GetVisitList(Filter).Rows.Count)
        Assert.Equal({"C", "PATIENT LEFT", "ADMN", CObj(New Date(2025, 10, 6, 18, 0, 0)), "R1"},
                     TestDb.Rows("SELECT vsc_billstatus, remarks, closed_us_code, closed_date, rs_code FROM visit_doctors WHERE vsc_slnouniq = 'VK1'").Rows(0).ItemArray)
        ' The visit key is marked billed as well.
        Assert.Equal("Y", TestDb.Rows("SELECT vsd_billgenerated FROM visitkey WHERE vsc_slno = 'VK1'").Rows(0)(0))
        ' Fees become 'N', status 'O' and reopen status 'C'.
        Assert.Equal({"N", "O", "C"}, TestDb.Rows("SELECT vsc_fees, vsc_status, vsc_reopenstatus FROM visitdetl WHERE vsc_slno = 'V1'").Rows(0).ItemArray)
        ' The log's document number is the visit key, not the visit serial.
        Assert.Equal({"VK1", "CLOSE VISIT ENTRY", "P0001"}, TestDb.Rows("SELECT apc_docno, apc_type, pt_no FROM applog").Rows(0).ItemArray)
    End Sub

End Class
