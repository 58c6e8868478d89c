Imports System.Data
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' IPDashboardBLL.GetBOR: the hospital's bed occupancy over a period: its active beds, the days,
''' the bed days patients occupied (room allotments clipped to the period, an open one running to
''' its end; other hospitals and attendants left out) and their percentage.
''' </summary>
Public Class IPDashboardBLLTests

    <Fact>
    Public Sub BedOccupancyOfThePeriod()
        TestDb.StartPage()
        TestDb.Empty("bed", "rmall", "ipadmiss")
        Dim first As New Date(2024, 3, 1)
        TestDb.Exec("INSERT INTO bed (bd_code, bdc_status, bdc_mhcode) VALUES ('B1', 'Y', '01'), ('B2', 'Y', '01'), ('B3', 'N', '01'), ('B9', 'Y', '02')")
        TestDb.Exec("INSERT INTO ipadmiss (ip_no, ipc_mhcode) VALUES ('IP1', '01'), ('IP2', '01'), ('IP3', '01'), ('IP9', '02')")
        TestDb.Exec("INSERT INTO rmall (rm_slno, ip_no, bd_code, rmc_occupby, rmd_occupdate, rmd_relesedate) VALUES " &
                    "('1', 'IP1', 'B1', 'P', $1, $2), ('2', 'IP2', 'B2', 'P', $3, NULL), ('3', 'IP3', 'B1', 'P', $4, $5), " &
                    "('4', 'IP1', 'B2', 'A', $1, $2), ('5', 'IP9', 'B9', 'P', $1, $2)",
                    first.AddDays(2), first.AddDays(5), first.AddDays(8), first.AddDays(-3), first.AddDays(1).AddHours(12))

        Dim bor As DataTable = New IPDashboardBLL().GetBOR("01", first, first.AddDays(9))

        Assert.Equal(2D, CDec(bor.Rows(0)("TOTBEDS")))
        Assert.Equal(10D, CDec(bor.Rows(0)("DAYS")))
        Assert.Equal(6.5D, CDec(bor.Rows(0)("OCCUPIEDDAYS")))
        Assert.Equal(32.5D, CDec(bor.Rows(0)("BOR")))
    End Sub

End Class
