Imports System.Data
Imports System.Collections.Generic
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' MRDChartInBLL: the charts still out for a patient (CHARTOUT with no CHD_IN) are shown, and
''' SaveChartIssue checks them in: CHD_IN and the day's serial are set and the patient's rack kept.
''' </summary>
Public Class MRDChartInBLLTests

    <Fact>
    Public Sub ChartOutIsCheckedInAndRackKept()
        TestDb.StartPage()
        TestDb.Empty("chartout", "chartin", "chartmovement", "patient")
        Dim outAt As New DateTime(2024, 3, 5, 14, 30, 15)
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname) VALUES ('P0001', 'ANIL KUMAR')")
        TestDb.Exec("INSERT INTO chartout (pt_no, chd_out, vsc_slno, chc_type, do_code, chc_mhcode) VALUES ('P0001', $1, 'V1', 'V', 'D001', '01'), ('P0001', $1, 'V1', 'V', 'D001', '02')", outAt)

        Dim pending As DataTable = New MRDChartInBLL().GetChartoutDetails("P0001", "01")

        Assert.Equal(1, pending.Rows.Count)
        Assert.Equal("05/03/2024 02:30:15 PM", pending.Rows(0)("CHDOUT"))
        Dim row = pending.Rows(0)
        Dim saved = New MRDChartInBLL().SaveChartIssue(New List(Of MRDChartInDto) From {New MRDChartInDto With {
            .PTNO = CStr(row("PT_NO")), .CHDOUT = CDate(row("CHD_OUT")), .VSCSLNO = CStr(row("VSC_SLNO")), .CHCTYPE = CStr(row("CHC_TYPE")),
            .DOCODE = CStr(row("DO_CODE")), .CHCMHCODE = "01", .USCODE = "ADMN", .CHKINSLNO = "", .Rack = "R07"}})

        Assert.True(saved)
        Assert.Equal(0, New MRDChartInBLL().GetChartoutDetails("P0001", "01").Rows.Count)
        Dim written = TestDb.Rows("SELECT chc_slno, us_code, chd_in FROM chartout WHERE chc_mhcode = '01'")
        Assert.Equal(2D, written.Rows(0)("chc_slno"))
        Assert.Equal("ADMN", written.Rows(0)("us_code"))
        Assert.False(IsDBNull(written.Rows(0)("chd_in")))
        Assert.True(IsDBNull(TestDb.Rows("SELECT chd_in FROM chartout WHERE chc_mhcode = '02'").Rows(0)(0)))
        Assert.Equal("R07", TestDb.Rows("SELECT rk_code FROM patient WHERE pt_no = 'P0001'").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub PatientNowAdmittedIsNotFreeForANewAdmission()
        TestDb.StartPage()
        TestDb.Empty("ipadmiss")
        TestDb.Exec("INSERT INTO ipadmiss (ip_no, pt_no, ipc_mhcode, ipc_status, ipd_date) VALUES ('IP1', 'P0001', '01', NULL, $1), ('IP2', 'P0002', '01', 'R', $1)", New Date(2024, 3, 1))
        Dim bll As New MRDChartInBLL()

        Assert.Equal("N", bll.CheckPtno("P0001", "01"))
        Assert.Equal("Y", bll.CheckPtno("P0002", "01"))
        Assert.Equal("Y", bll.CheckPtno("P0001", "02"))
    End Sub

End Class
