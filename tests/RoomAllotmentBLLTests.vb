' Checks the bed-booking list of RoomAllotmentBLL against a seeded database: which bookings fall
' in a doctor's date range with a given cancel status, which joined names it shows, and how
' cancelling one through SaveData moves it from the open list to the cancelled one.
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' RoomAllotmentBLL.GetData lists the doctors' bed bookings of a period with the given cancel status;
''' SaveData sets a booking's status (cancelled 'Y'), after which it leaves the list of open ones.
''' </summary>
Public Class RoomAllotmentBLLTests

    <Fact>
    Public Sub CancelledBookingLeavesTheListOfOpenBookings()
        TestDb.StartPage()
        ' Emptying every table the query reads keeps rows left by other tests out of the expected
        ' lists.
        TestDb.Empty("bedbooking", "doctor", "roomtype", "salutation", "patient")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR'), ('D002', 'MEERA NAIR')")
        TestDb.Exec("INSERT INTO roomtype (rt_code, rtc_desc) VALUES ('SR', 'SPECIAL ROOM'), ('GW', 'GENERAL WARD')")
        TestDb.Exec("INSERT INTO patient (pt_no, sa_code) VALUES ('P0001', 'MR')")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MR', 'Mr.')")
        ' Booking 13 belongs to another doctor and 14 lies after the range, so only 11 and 12
        ' should match D001; 12 has no patient number and is expected to show a dash.
        TestDb.Exec("INSERT INTO bedbooking (bk_slno, bkd_date, bkd_booking, pt_no, ptc_ptname, rt_code, do_code, bkc_cancel) VALUES " &
                    "(11, '2024-06-01', '2024-06-03 10:00', 'P0001', 'JOHN MATHEW', 'SR', 'D001', 'N'), " &
                    "(12, '2024-06-01', '2024-06-04 09:00', NULL, 'RANI PAUL', 'GW', 'D001', 'N'), " &
                    "(13, '2024-06-01', '2024-06-04 11:00', NULL, 'VINOD K', 'GW', 'D002', 'N'), " &
                    "(14, '2024-06-01', '2024-06-09 11:00', NULL, 'LATER ONE', 'GW', 'D001', 'N')")
        ' The till date is midnight of 4 June, yet booking 12 at 09:00 that day is expected, so
        ' the whole last day counts.
        Dim from As New Date(2024, 6, 3), till As New Date(2024, 6, 4)

        Dim before As DataTable = New RoomAllotmentBLL().GetData("'D001'", from, till, "N")
        Dim saved = New RoomAllotmentBLL().SaveData("Y", "11")
        Dim open As DataTable = New RoomAllotmentBLL().GetData("'D001'", from, till, "N")
        Dim cancelled As DataTable = New RoomAllotmentBLL().GetData("D001,D002", from, till, "Y")

        Assert.Equal({"11", "12"}, before.Rows.Cast(Of DataRow).Select(Function(r) r("BK_SLNO").ToString()).ToArray())
        Assert.Equal("SPECIAL ROOM", before.Rows(0)("RTC_DESC"))
        Assert.Equal("Mr.", before.Rows(0)("sacalias"))
        Assert.Equal("-", before.Rows(1)("PT_NO"))
        Assert.Equal("success", saved)
        Assert.Equal({"12"}, open.Rows.Cast(Of DataRow).Select(Function(r) r("BK_SLNO").ToString()).ToArray())
        Assert.Equal({"11"}, cancelled.Rows.Cast(Of DataRow).Select(Function(r) r("BK_SLNO").ToString()).ToArray())
    End Sub

End Class
