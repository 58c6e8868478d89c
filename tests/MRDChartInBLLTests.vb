' Exercises MRDChartInBLL on chart check-in: reading pending chart-outs, saving the check-in
' through SaveChartIssue, and the CheckPtno admission test. The first test feeds a pending row
' straight back into the save DTO, so the read and the write must agree on the chart's identifying
' values. The last test checks how a check-in adds a movement row, depending on what CHARTMOVEMENT
' already holds.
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
        ' The two chart-outs differ only in hospital code, so both the read and the check-in must
        ' filter by chc_mhcode to touch just one of them.
        TestDb.Exec("INSERT INTO chartout (pt_no, chd_out, vsc_slno, chc_type, do_code, chc_mhcode) VALUES ('P0001', $1, 'V1', 'V', 'D001', '01'), ('P0001', $1, 'V1', 'V', 'D001', '02')", outAt)

        Dim pending As DataTable = New MRDChartInBLL().GetChartoutDetails("P0001", "01")

        Assert.Equal(1, pending.Rows.Count)
        ' CHDOUT is display text in dd/MM/yyyy hh:mm:ss tt form, while CHD_OUT keeps the raw value
        ' that is fed to the save below.
        Assert.Equal("05/03/2024 02:30:15 PM", pending.Rows(0)("CHDOUT"))
        Dim row = pending.Rows(0)
        ' The DTO is filled from the pending row itself, so the save matches the chart exactly as
        ' it was read.
        Dim saved = New MRDChartInBLL().SaveChartIssue(New List(Of MRDChartInDto) From {New MRDChartInDto With {
            .PTNO = CStr(row("PT_NO")), .CHDOUT = CDate(row("CHD_OUT")), .VSCSLNO = CStr(row("VSC_SLNO")), .CHCTYPE = CStr(row("CHC_TYPE")),
            .DOCODE = CStr(row("DO_CODE")), .CHCMHCODE = "01", .USCODE = "ADMN", .CHKINSLNO = "", .Rack = "R07"}})

        Assert.True(saved)
        Assert.Equal(0, New MRDChartInBLL().GetChartoutDetails("P0001", "01").Rows.Count)
        Dim written = TestDb.Rows("SELECT chc_slno, us_code, chd_in FROM chartout WHERE chc_mhcode = '01'")
        ' With no chart-in rows present beforehand, the serial written is 2.
        Assert.Equal(2D, written.Rows(0)("chc_slno"))
        Assert.Equal("ADMN", written.Rows(0)("us_code"))
        Assert.False(IsDBNull(written.Rows(0)("chd_in")))
        ' The hospital 02 copy of the same chart stays out.
        Assert.True(IsDBNull(TestDb.Rows("SELECT chd_in FROM chartout WHERE chc_mhcode = '02'").Rows(0)(0)))
        ' The rack from the DTO is stored on the patient row.
        Assert.Equal("R07", TestDb.Rows("SELECT rk_code FROM patient WHERE pt_no = 'P0001'").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub PatientNowAdmittedIsNotFreeForANewAdmission()
        TestDb.StartPage()
        TestDb.Empty("ipadmiss")
        ' P0001 has an admission at 01 with a null status, and P0002 has one with status 'R'.
        TestDb.Exec("INSERT INTO ipadmiss (ip_no, pt_no, ipc_mhcode, ipc_status, ipd_date) VALUES ('IP1', 'P0001', '01', NULL, $1), ('IP2', 'P0002', '01', 'R', $1)", New Date(2024, 3, 1))
        Dim bll As New MRDChartInBLL()

        ' An admission with a null status at the asked hospital gives 'N'. The 'R' admission and
        ' the same patient asked at hospital 02 both give 'Y'.
        Assert.Equal("N", bll.CheckPtno("P0001", "01"))
        Assert.Equal("Y", bll.CheckPtno("P0002", "01"))
        Assert.Equal("Y", bll.CheckPtno("P0001", "02"))
    End Sub

    <Fact>
    Public Sub CheckedInChartLogsItsMovementOnceWithTheOpenMovementsVisit()
        TestDb.StartPage()
        TestDb.Empty("chartout", "chartin", "chartmovement", "patient")
        Dim outAt As New DateTime(2024, 3, 5, 14, 30, 15)
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname) VALUES ('P0001', 'ANIL KUMAR'), ('P0002', 'BINU JOSE')")
        TestDb.Exec("INSERT INTO chartout (pt_no, chd_out, vsc_slno, chc_type, do_code, chc_mhcode) VALUES ('P0001', $1, 'V1', 'V', 'D001', '01'), ('P0002', $1, 'V2', 'V', 'D001', '01')", outAt)
        ' CK1 already has a type 'M' movement. CK2 has only an open type 'R' request, with no
        ' cmd_out and carrying IP9.
        TestDb.Exec("INSERT INTO chartmovement (cmc_slno, pt_no, vsc_slno, ip_no, cmd_date, cmd_out, cmc_type, mh_code, cmc_checkinslno) VALUES " &
                    "('202401000001', 'P0001', 'V1', NULL, $1, $1, 'M', '01', 'CK1'), " &
                    "('202401000002', 'P0002', 'V2', 'IP9', $1, NULL, 'R', '01', 'CK2')", outAt)

        Dim saved = New MRDChartInBLL().SaveChartIssue(New List(Of MRDChartInDto) From {
            New MRDChartInDto With {.PTNO = "P0001", .CHDOUT = outAt, .VSCSLNO = "V1", .CHCTYPE = "V", .DOCODE = "D001", .CHCMHCODE = "01", .USCODE = "ADMN", .CHKINSLNO = "CK1", .Rack = ""},
            New MRDChartInDto With {.PTNO = "P0002", .CHDOUT = outAt, .VSCSLNO = "V2", .CHCTYPE = "V", .DOCODE = "D001", .CHCMHCODE = "01", .USCODE = "ADMN", .CHKINSLNO = "CK2", .Rack = ""}})

        Assert.True(saved)
        ' Checking in CK1 adds no second movement, so it is still logged only once.
        Assert.Equal(1L, TestDb.Rows("SELECT count(*) FROM chartmovement WHERE cmc_checkinslno = 'CK1'").Rows(0)(0))
        Dim logged = TestDb.Rows("SELECT ip_no, vsc_slno FROM chartmovement WHERE cmc_checkinslno = 'CK2' AND cmc_type = 'M'")
        Assert.Equal(1, logged.Rows.Count)
        ' The new 'M' row for CK2 takes its ip_no and visit number from the open request.
        Assert.Equal("IP9", logged.Rows(0)("ip_no"))
        Assert.Equal("V2", logged.Rows(0)("vsc_slno"))
    End Sub

End Class
