' Seeds beds, admissions and room allotments for hospital 01, with look-alike rows for hospital
' 02, inactive beds and attendants mixed in. It then checks each figure IPDashboardBLL returns.
' Every row that should be left out shifts a total if it is wrongly counted, so each assert
' doubles as a filter check.
Imports System.Data
Imports System.Linq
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
        ' The period runs from 1 March to first.AddDays(9), which is 10 March. DAYS is expected as
        ' 10, so both ends are counted.
        Dim first As New Date(2024, 3, 1)
        TestDb.Exec("INSERT INTO bed (bd_code, bdc_status, bdc_mhcode) VALUES ('B1', 'Y', '01'), ('B2', 'Y', '01'), ('B3', 'N', '01'), ('B9', 'Y', '02')")
        TestDb.Exec("INSERT INTO ipadmiss (ip_no, ipc_mhcode) VALUES ('IP1', '01'), ('IP2', '01'), ('IP3', '01'), ('IP9', '02')")
        ' Allotment 1 holds B1 from day 2 to day 5, which is 3 bed days. Allotment 3 starts 3 days
        ' before the period and is clipped to 1 March, running to 12:00 on the 2nd, which is 1.5.
        ' Allotment 2 is open from the 9th and runs to the end of the 10th, which is 2. That
        ' totals 6.5. Row 4 is an attendant ('A') and row 5 is hospital 02; both are left out.
        TestDb.Exec("INSERT INTO rmall (rm_slno, ip_no, bd_code, rmc_occupby, rmd_occupdate, rmd_relesedate) VALUES " &
                    "('1', 'IP1', 'B1', 'P', $1, $2), ('2', 'IP2', 'B2', 'P', $3, NULL), ('3', 'IP3', 'B1', 'P', $4, $5), " &
                    "('4', 'IP1', 'B2', 'A', $1, $2), ('5', 'IP9', 'B9', 'P', $1, $2)",
                    first.AddDays(2), first.AddDays(5), first.AddDays(8), first.AddDays(-3), first.AddDays(1).AddHours(12))

        Dim bor As DataTable = New IPDashboardBLL().GetBOR("01", first, first.AddDays(9))

        ' Only B1 and B2 count: B3 is inactive and B9 belongs to hospital 02. BOR is 6.5 / (2 beds
        ' × 10 days) × 100 = 32.5.
        Assert.Equal(2D, CDec(bor.Rows(0)("TOTBEDS")))
        Assert.Equal(10D, CDec(bor.Rows(0)("DAYS")))
        Assert.Equal(6.5D, CDec(bor.Rows(0)("OCCUPIEDDAYS")))
        Assert.Equal(32.5D, CDec(bor.Rows(0)("BOR")))
    End Sub

    <Fact>
    Public Sub AdmissionsStayAndBedsOfTheHospital()
        TestDb.StartPage()
        TestDb.Empty("bed", "ipadmiss", "doctor", "nurstation")
        TestDb.Exec("INSERT INTO bed (bd_code, bdc_no, ns_code, bdc_status, bdc_occup, bdc_mhcode) VALUES ('B1', '101', 'N1', 'Y', 'O', '01'), ('B2', '102', 'N1', 'Y', NULL, '01'), " &
                    "('B3', '103', 'N1', 'Y', 'A', '01'), ('B4', '104', 'N1', 'N', 'O', '01'), ('B9', '901', 'N1', 'Y', 'O', '02')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR')")
        TestDb.Exec("INSERT INTO nurstation (ns_code, nsc_desc) VALUES ('N1', 'WARD A')")
        TestDb.Exec("INSERT INTO ipadmiss (ip_no, pt_no, ptc_ptname, do_code, bd_code, ipc_mhcode, ipd_date, ipd_disc) VALUES " &
                    "('IP1', 'P1', 'JOHN MATHEW', 'D001', 'B1', '01', '2024-03-01 10:00', '2024-03-04 22:00'), ('IP2', 'P2', 'RAVI VARMA', 'D001', 'B2', '01', '2024-03-03 08:00', '2024-03-04 20:00'), " &
                    "('IP3', 'P3', 'ANU THOMAS', 'D001', 'B3', '01', '2024-03-05 09:00', NULL), ('IP9', 'P9', 'OTHER', 'D001', 'B9', '02', '2024-03-02 09:00', '2024-03-12 09:00')")

        ' Admissions from 3 to 5 March in hospital 01 are IP2 and IP3. IP1 was admitted on the 1st
        ' and IP9 belongs to hospital 02.
        Dim admitted As DataTable = New IPDashboardBLL().GetPatientList("01", New Date(2024, 3, 3), New Date(2024, 3, 5))
        Dim alos As DataTable = New IPDashboardBLL().GetALOS("01")
        Dim beds As DataTable = New IPDashboardBLL().totbed("01")

        ' The latest admission comes first, and the stored upper-case name is returned in title
        ' case.
        Assert.Equal({"IP3", "IP2"}, admitted.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("IP_NO"))).ToArray())
        Assert.Equal("Ravi Varma", admitted.Rows(1)("PTC_PTNAME"))
        Assert.Equal("ANIL KUMAR", admitted.Rows(1)("DOC_NAME"))
        Assert.Equal("WARD A", admitted.Rows(1)("NSC_DESC"))
        ' IP1 stayed 84 hours (3.5 days) and IP2 stayed 36 hours (1.5 days). That gives (3.5 +
        ' 1.5) / 2 = 2.5, so stays are measured to the hour, not in whole dates. IP3 is not
        ' discharged, so it is not counted.
        Assert.Equal(2D, CDec(alos.Rows(0)("DISCHARGES")))
        Assert.Equal(2.5D, CDec(alos.Rows(0)("ALOS")))
        ' Active beds of hospital 01 are B1, B2 and B3; B4 is inactive and B9 is in hospital 02.
        ' Only B1 is 'O', so B2, with no occupancy, and B3 make the 2 available.
        Assert.Equal({3D, 1D, 2D}, {CDec(beds.Rows(0)("TOTBED")), CDec(beds.Rows(0)("OCCUPIED")), CDec(beds.Rows(0)("AVAILABLE"))})
    End Sub

End Class
