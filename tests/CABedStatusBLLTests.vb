' Seeds three wards, six ward beds and two OP beds, asks the board for wards N1 and N3, and checks
' which beds appear and how their state folds into 'A' or 'O'.
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' CABedStatusBLL.GetBedStatus: the bed board. Active beds of active wards (for the wards asked
''' for) show 'A' when available and 'O' for any occupied, blocked or held state, with room type
''' and colour; active OP beds follow as 'OPA'/'OPO'.
''' </summary>
Public Class CABedStatusBLLTests

    <Fact>
    Public Sub BoardShowsActiveBedsOfTheWardsAsAvailableOrOccupied()
        TestDb.StartPage()
        TestDb.Empty("bed", "nurstation", "roomtype", "rgbcolor", "bedop", "consultingroommaster")
        TestDb.Exec("INSERT INTO nurstation (ns_code, nsc_desc, nsc_status, ou_code) VALUES ('N1', 'WARD A', 'Y', 'OU1'), ('N2', 'WARD B', 'Y', 'OU1'), ('N3', 'OLD WARD', 'N', 'OU1')")
        TestDb.Exec("INSERT INTO roomtype (rt_code, rtc_desc, rtc_op, rg_code) VALUES ('RT1', 'GENERAL', 'Y', 'G1'), ('RT2', 'DELUXE', 'Y', NULL)")
        TestDb.Exec("INSERT INTO rgbcolor (rg_code, rgn_value1, rgn_value2, rgn_value3) VALUES ('G1', 10, 200, 30)")
        ' B4 is an inactive bed and B6 sits in the inactive ward N3, so neither shows; B5 is
        ' active but in N2, which is not asked for.
        TestDb.Exec("INSERT INTO bed (bd_code, bdc_no, ns_code, rt_code, bdc_status, bdc_occup) VALUES " &
                    "('B1', '101', 'N1', 'RT1', 'Y', 'A'), ('B2', '102', 'N1', 'RT1', 'Y', 'M'), ('B3', '103', 'N1', 'RT2', 'Y', 'B'), " &
                    "('B4', '104', 'N1', 'RT1', 'N', 'A'), ('B5', '201', 'N2', 'RT1', 'Y', 'A'), ('B6', '301', 'N3', 'RT1', 'Y', 'A')")
        TestDb.Exec("INSERT INTO consultingroommaster (crc_code, crc_desc) VALUES ('CR1', 'ROOM 1')")
        ' OP bed 8 is inactive and expected to be left off, while bed 7 is occupied.
        TestDb.Exec("INSERT INTO bedop (bd_code, bdc_desc, crc_code, bdc_occupied, bdc_status) VALUES ('7', 'OBS 1', 'CR1', 'Y', 'Y'), ('8', 'OBS 2', 'CR1', 'N', 'N')")

        ' The wards go in as one string of quoted, comma-separated codes.
        Dim board As DataTable = New CABedStatusBLL().GetBedStatus("'N1','N3'")

        Dim status = board.Rows.Cast(Of DataRow).ToDictionary(Function(r) CStr(r("BDC_NO")), Function(r) CStr(r("BDC_OCCUP")))
        ' Four rows: beds 101, 102 and 103 plus OP bed OBS 1, keyed by BDC_NO, which for OP beds
        ' holds the description.
        Assert.Equal(4, status.Count)
        Assert.Equal("A", status("101"))
        Assert.Equal("O", status("102"))
        ' Occupancy 'M' and 'B' both fold into 'O'.
        Assert.Equal("O", status("103"))
        Assert.Equal("OPO", status("OBS 1"))
        Dim general = board.Rows.Cast(Of DataRow).Single(Function(r) CStr(r("BDC_NO")) = "101")
        Assert.Equal("GENERAL", general("RTC_DESC"))
        Assert.Equal("WARD A", general("NSC_DESC"))
        ' The colour comes from rgbcolor through the room type's rg_code; bed 103's room type has
        ' none and it is still listed.
        Assert.Equal(200D, CDec(general("rgn_value2")))
        Assert.Equal("IP", general("Type"))
    End Sub

End Class
