Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' IPBedStatusBLL.GetBedStatus: the bed board of the chosen nursing stations: active beds of
''' active stations with their room type, occupancy taken from the open room allotments (RMALL):
''' one open allotment shows the bed's own status, none shows an 'O' bed as available ('A').
''' </summary>
Public Class IPBedStatusBLLTests

    <Fact>
    Public Sub BoardShowsActiveBedsWithOccupancyFromOpenAllotments()
        TestDb.StartPage()
        TestDb.Empty("bed", "nurstation", "roomtype", "rgbcolor", "rmall", "hk_cleaning")
        TestDb.Exec("INSERT INTO nurstation (ns_code, nsc_desc, nsc_status, ou_code) VALUES ('NS1', 'WARD A', 'Y', 'OU1'), ('NS2', 'WARD B', 'Y', 'OU1'), ('NS3', 'OLD WARD', 'N', 'OU1')")
        TestDb.Exec("INSERT INTO roomtype (rt_code, rtc_desc) VALUES ('RT1', 'SINGLE ROOM')")
        TestDb.Exec("INSERT INTO bed (bd_code, bdc_no, ns_code, rt_code, bdc_status, bdc_occup) VALUES " &
                    "('B1', '101', 'NS1', 'RT1', 'Y', 'O'), ('B2', '102', 'NS1', 'RT1', 'Y', 'O'), ('B3', '103', 'NS1', 'RT1', 'N', 'A'), " &
                    "('B4', '201', 'NS2', 'RT1', 'Y', 'A'), ('B5', '301', 'NS3', 'RT1', 'Y', 'A')")
        TestDb.Exec("INSERT INTO rmall (rm_slno, ip_no, bd_code, rmd_occupdate) VALUES ('1', 'IP1', 'B1', localtimestamp), ('2', 'IP0', 'B2', localtimestamp - interval '3 days')")
        TestDb.Exec("UPDATE rmall SET rmd_relesedate = localtimestamp WHERE rm_slno = '2'")

        Dim board As DataTable = New IPBedStatusBLL().GetBedStatus("NS1,NS3")

        Dim beds = board.Rows.Cast(Of DataRow).OrderBy(Function(r) CStr(r("BD_CODE"))).ToList()
        Assert.Equal({"B1", "B2"}, beds.Select(Function(r) CStr(r("BD_CODE"))).ToArray())
        Assert.Equal("O", beds(0)("BDC_OCCUP"))
        Assert.Equal(1D, CDec(beds(0)("BDN_OCCNO")))
        Assert.Equal("A", beds(1)("BDC_OCCUP"))
        Assert.Equal("SINGLE ROOM", beds(0)("RTC_DESC"))
        Assert.Equal("WARD A", beds(0)("NSC_DESC"))
    End Sub

End Class
