' A test of the movement view for one admission, against a test database. It seeds a current bed,
' three movements and their locations. It then checks which movements fall in a date range, the
' new bed shown on one closed by a bed change, and each movement's locations.
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' NSPatientTrackingViewBLL.GetNSPatientTrackingEntryDtoList: an admission's movements out of the
''' ward (IPSHIFTPOSMST) with out day in the range, each with its locations (IPSHIFTPOSDET); a
''' movement closed by a bed change carries the patient's present bed.
''' </summary>
Public Class NSPatientTrackingViewBLLTests

    ''' <summary>
    ''' Midnight of the test day; it is the lower end of the range.
    ''' </summary>
    Private ReadOnly Day As Date = New Date(2024, 9, 2)

    <Fact>
    Public Sub MovementsOfTheRangeComeWithLocationsAndTheNewBed()
        TestDb.StartPage()
        TestDb.Empty("ipshiftposmst", "ipshiftposdet", "ipshiftlocation", "doctor", "bed", "ipadmiss", "patient", "admnreason", "rmall",
                     "nurstation", "roomtype", "salutation", "roommaster", "disrequestdetl", "packagemaster", "disbillmast", "bloodgroup")
        TestDb.Exec("INSERT INTO ipshiftlocation (sln_slno, slc_desc) VALUES (1, 'X-RAY'), (2, 'CT SCAN')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR')")
        TestDb.Exec("INSERT INTO bed (bd_code, bdc_no, ns_code, rt_code) VALUES ('B1', '101', 'NS1', 'GW'), ('B2', '102', 'NS1', 'GW')")
        TestDb.Exec("INSERT INTO nurstation (ns_code, nsc_desc) VALUES ('NS1', 'WARD 1')")
        TestDb.Exec("INSERT INTO roomtype (rt_code, rtc_desc) VALUES ('GW', 'GENERAL WARD')")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MR', 'Mr.')")
        TestDb.Exec("INSERT INTO admnreason (rs_code, rsc_desc) VALUES ('R1', 'FEVER')")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname) VALUES ('P0001', 'JOHN MATHEW')")
        TestDb.Exec("INSERT INTO ipadmiss (ip_no, pt_no, do_code, rs_code, bd_code, sa_code, ptc_ptname) VALUES ('IP1', 'P0001', 'D001', 'R1', 'B2', 'MR', 'JOHN MATHEW')")
        TestDb.Exec("INSERT INTO rmall (ip_no, bd_code, rmc_occupby) VALUES ('IP1', 'B2', 'P')")
        ' Movement 1 goes out at 14:30 and comes back at 16:00, closed by a bed change from B1.
        ' Movement 2 goes out the next day at 09:00 and is still out. Movement 3 went out three
        ' days earlier, outside the range.
        TestDb.Exec("INSERT INTO ipshiftposmst (smn_slno, ip_no, bd_code, do_code, smd_outdate, smc_out, smc_outreason, smc_inoutstatus, smd_indate, smd_bedchanged) VALUES " &
                    "(1, 'IP1', 'B1', 'D001', $1, 'Y', 'FOR SCAN', 'A', $2, 'Y'), (2, 'IP1', 'B2', 'D001', $3, 'Y', 'FOR X-RAY', 'P', NULL, NULL), " &
                    "(3, 'IP1', 'B1', 'D001', $4, 'Y', 'EARLIER', 'A', NULL, NULL)", Day.AddHours(14.5), Day.AddHours(16), Day.AddDays(1).AddHours(9), Day.AddDays(-3))
        TestDb.Exec("INSERT INTO ipshiftposdet (smn_slno, smn_cnt, sln_slno, sdd_entdate) VALUES (1, 1, 2, $1), (2, 1, 1, $1), (2, 2, 2, $1)", Day)

        ' Movement 2 went out at 09:00 on the end day and is still returned, so the upper bound
        ' counts the whole end day.
        Dim moves = New NSPatientTrackingViewBLL().GetNSPatientTrackingEntryDtoList("IP1", Day, Day.AddDays(1))

        Assert.Equal({1L, 2L}, moves.Select(Function(m) m.ShiftMastSlNo).ToArray())
        Assert.Equal(Day.AddHours(14.5), moves(0).ShiftMastOutDate)
        Assert.Equal(Day.AddHours(16), moves(0).shiftMastInDate)
        ' Movement 1 left from B1, but its new bed is B2, the bed of the admission and of its
        ' RMALL row. The bed number is read from BED (102).
        Assert.Equal("B2", moves(0).NewBedCode)
        Assert.Equal("102", moves(0).NewBedNo)
        ' Movement 1 has only its own location row (location 2), not the rows of movement 2.
        Assert.Equal({"CT SCAN"}, moves(0).ShiftDetlList.Select(Function(d) d.LocDesc).ToArray())
        Assert.Equal("P"c, moves(1).ShiftMastInOutStatus)
        ' A movement without a bed change carries an empty string as its new bed, not Nothing.
        Assert.Equal("", moves(1).NewBedCode)
        ' The locations are sorted by their count before comparing, because their order is not
        ' fixed.
        Assert.Equal({"X-RAY", "CT SCAN"}, moves(1).ShiftDetlList.OrderBy(Function(d) d.ShiftDetlCnt).Select(Function(d) d.LocDesc).ToArray())
    End Sub

End Class
