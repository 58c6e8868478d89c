' Checks IpLocationShiftBLL on a seeded shift-location table. It saves a new location, reads it
' back by serial and in full, then changes it through the same DTO.
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' IpLocationShiftBLL: SaveLocation adds a location patients are shifted to (IPSHIFTLOCATION,
''' number MAX+1 put back in the DTO); GetAllLocation lists it; UpdateLocation changes it.
''' </summary>
Public Class IpLocationShiftBLLTests

    <Fact>
    Public Sub SavedLocationIsListedAndCanBeChanged()
        TestDb.StartPage()
        TestDb.Empty("ipshiftlocation")
        ' Seeds the highest existing serial as 7, so the new location must get 8.
        TestDb.Exec("INSERT INTO ipshiftlocation (sln_slno, slc_desc, slc_alias, slc_status) VALUES (7, 'CATH LAB', 'CL', 'Y')")
        Dim location As New IpLocationShiftDto With {.LocDesc = "DIALYSIS UNIT", .LocAlias = "DU", .LocStatus = "Y"c, .LocEntrDate = New Date(2026, 3, 4, 14, 5, 9)}
        location.UserCode = "ADMN"

        Assert.True(New IpLocationShiftBLL().SaveLocation(location))

        ' The serial is written back into the DTO as a Long, which lets the later update find the
        ' row.
        Assert.Equal(8L, location.LocSlNo)
        Dim saved = New IpLocationShiftBLL().GetAllLocation(New IpLocationShiftDto With {.LocSlNo = 8}).Rows.Cast(Of DataRow).Single()
        Assert.Equal("DIALYSIS UNIT", saved("LocDesc"))
        Assert.Equal("DU", saved("LocAlias"))
        Assert.Equal("Y", saved("LocStatus"))
        ' The entry date must come back to the second.
        Assert.Equal(New Date(2026, 3, 4, 14, 5, 9), saved("LocEntDate"))
        Assert.Equal("ADMN", saved("UsrCode"))
        ' An empty filter lists both locations.
        Assert.Equal(2, New IpLocationShiftBLL().GetAllLocation(New IpLocationShiftDto).Rows.Count)

        location.LocDesc = "DIALYSIS UNIT 2"
        location.LocStatus = "N"c
        ' The update reuses serial 8 from the save and changes the description and status.
        Assert.True(New IpLocationShiftBLL().UpdateLocation(location))
        Dim changed = New IpLocationShiftBLL().GetAllLocation(New IpLocationShiftDto With {.LocSlNo = 8}).Rows(0)
        Assert.Equal("DIALYSIS UNIT 2", changed("LocDesc"))
        Assert.Equal("N", changed("LocStatus"))
    End Sub

End Class
