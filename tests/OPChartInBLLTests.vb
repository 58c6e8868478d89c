' Each test opens a page with TestDb.StartPage and empties chartout and chartin, so counts and
' serials start from nothing. It then seeds chart-outs by direct insert, runs OPChartInBLL, and
' checks both the Boolean returned and the rows left in the two tables.
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' OPChartInBLL: the record room takes back a patient's chart. GetChartoutDetails lists the charts
''' of the patient still out (CHARTOUT without CHD_IN) at the hospital; SaveChartIssue writes the
''' return (CHARTIN) and closes that chart-out, after which it is no longer listed.
''' </summary>
Public Class OPChartInBLLTests

    ''' <summary>
    ''' Chart-out time shared by both tests. The DTOs send it back as "04/03/2025 10:15:30 AM", and
    ''' the listing returns it in that form, so these strings are day/month/year with a 12-hour
    ''' clock.
    ''' </summary>
    Private ReadOnly OutAt As Date = New Date(2025, 3, 4, 10, 15, 30)

    <Fact>
    Public Sub ReturnOfAChartAlreadyInIsRefusedAndNotRecorded()
        TestDb.StartPage()
        TestDb.Empty("chartout", "chartin")
        TestDb.Exec("INSERT INTO chartout (pt_no, chd_out, vsc_slno, chc_type, do_code, chc_mhcode) VALUES ('P0001', $1, 'V1', 'O', 'D001', '01')", OutAt)
        Dim chartIn = Function(slno As String, at As String) New OPChartInDto With {
            .PTNO = "P0001", .CHDDATE = at, .CHCSLNO = slno, .USCODE = "ADMN", .CHCMHCODE = "01",
            .CHDOUT = "04/03/2025 10:15:30 AM", .VSCSLNO = "V1", .CHCTYPE = "O", .DOCODE = "D001"}
        Assert.True(New OPChartInBLL().SaveChartIssue(chartIn("77", "05/03/2025 02:40:00 PM")))

        ' This is the same chart with a new serial, 78. The first return has already closed the
        ' chart-out, so this call must come back False.
        Assert.False(New OPChartInBLL().SaveChartIssue(chartIn("78", "05/03/2025 02:41:00 PM")))

        Assert.Equal({77D}, TestDb.Rows("SELECT chc_slno FROM chartin").Rows.Cast(Of DataRow).Select(Function(r) CDec(r(0))).ToArray())
        ' The refused call must leave the chart-out's serial at 77 and not replace it with 78.
        Assert.Equal(77D, CDec(TestDb.Rows("SELECT chc_slno FROM chartout").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub ReturnedChartIsRecordedAndNoLongerOut()
        TestDb.StartPage()
        TestDb.Empty("chartout", "chartin")
        TestDb.Exec("INSERT INTO chartout (pt_no, chd_out, vsc_slno, chc_type, do_code, chc_mhcode) VALUES " &
                    "('P0001', $1, 'V1', 'O', 'D001', '01'), ('P0001', $1, 'V9', 'O', 'D001', '02'), ('P0002', $1, 'V2', 'O', 'D001', '01')", OutAt)
        Dim bll As New OPChartInBLL()

        Dim out As DataTable = bll.GetChartoutDetails("P0001", "01")
        Assert.Equal(1, out.Rows.Count)
        Assert.Equal("04/03/2025 10:15:30 AM", out.Rows(0)("CHDOUT"))
        Dim chartIn As New OPChartInDto With {
            .PTNO = "P0001", .CHDDATE = "05/03/2025 02:40:00 PM", .CHCSLNO = "77", .USCODE = "ADMN", .CHCMHCODE = "01",
            .CHDOUT = CStr(out.Rows(0)("CHDOUT")), .VSCSLNO = CStr(out.Rows(0)("VSC_SLNO")), .CHCTYPE = CStr(out.Rows(0)("CHC_TYPE")), .DOCODE = CStr(out.Rows(0)("DO_CODE"))}

        Assert.True(bll.SaveChartIssue(chartIn))

        Assert.Equal(0, bll.GetChartoutDetails("P0001", "01").Rows.Count)
        Assert.Equal(1, bll.GetChartoutDetails("P0001", "02").Rows.Count)
        Dim closed = TestDb.Rows("SELECT chd_in, chc_slno, us_code FROM chartout WHERE vsc_slno = 'V1'")
        Assert.Equal({CObj(New Date(2025, 3, 5, 14, 40, 0)), 77D, "ADMN"}, closed.Rows(0).ItemArray)
        Assert.Equal({CObj(New Date(2025, 3, 5, 14, 40, 0)), 77D, "P0001", "01"}, TestDb.Rows("SELECT chd_date, chc_slno, pt_no, chc_mhcode FROM chartin").Rows(0).ItemArray)
    End Sub

End Class
