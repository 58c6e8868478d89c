' Tests the request to move a theatre booking and the booking list that shows that request, using
' a test database. PutBooking must run first in each test. It empties every table involved, sets
' the session doctor to D001 and seeds booking TB10 with the masters its names come from. It also
' seeds an earlier request for another booking. The first test saves one request and reads it back
' through GetAppointmentDetails. The second test saves twice for TB10 and checks that the single
' row was overwritten.
Imports System.Data
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' PostponeSurgeryScheduleBLL.PostponePreponeSurgSchedule records the doctor's request to move a
''' theatre booking (PATSURGPOSTREQ, under the year's next request number); GetAppointmentDetails
''' lists the user's doctors' bookings with the requested date and remarks. A second request for the
''' same booking rewrites the first.
''' </summary>
Public Class PostponeSurgeryScheduleBLLTests

    Private ReadOnly Surgery As New Date(2024, 6, 10, 9, 0, 0)
    ''' <summary>
    ''' Request numbers begin with the current year, not with the surgery's 2024, so every expected
    ''' number is built from this value.
    ''' </summary>
    Private ReadOnly Year As String = Date.Today.Year.ToString()

    Private Sub PutBooking()
        TestDb.StartPage()
        ' The test expects the saved request to take its requesting doctor from this session
        ' value; the first test checks that psc_reqdocode is D001.
        HttpContext.Current.Session("DoCode") = "D001"
        TestDb.Empty("patsurgpostreq", "theatbook", "theatre", "patient", "salutation", "doctor", "surmast", "userdrlink", "ipchecklistmst")
        ' A request already numbered year-000004 exists for TB9, so the next request gets
        ' year-000005, which both tests assert.
        TestDb.Exec("INSERT INTO patsurgpostreq (psc_slno, tb_slno, mh_code) VALUES ($1, 'TB9', '01')", Year & "000004")
        TestDb.Exec("INSERT INTO theatbook (tb_slno, pt_no, th_code, do_code, sr_code, tbd_date, tbd_enddate, tbc_mhcode) VALUES ('TB10', 'P0001', 'T1', 'D001', 'S1', $1, $2, '01')",
                    Surgery, Surgery.AddHours(2))
        TestDb.Exec("INSERT INTO theatre (th_code, thc_desc) VALUES ('T1', 'MAIN OT')")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname, ptc_sex, sa_code) VALUES ('P0001', 'JOHN MATHEW', 'M', 'MR')")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MR', 'MR')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR')")
        TestDb.Exec("INSERT INTO surmast (sr_code, src_desc) VALUES ('S1', 'LAP CHOLECYSTECTOMY')")
        ' This row links user ADMN to doctor D001 in unit 01. GetAppointmentDetails is called for
        ' ADMN and reaches booking TB10 only through this link.
        TestDb.Exec("INSERT INTO userdrlink (us_code, do_code, ud_mhcode) VALUES ('ADMN', 'D001', '01')")
    End Sub

    <Fact>
    Public Sub PostponementRequestIsWrittenAndShownWithTheBooking()
        PutBooking()

        Dim saved = New PostponeSurgeryScheduleBLL().PostponePreponeSurgSchedule("TB10", "PATIENT HAS FEVER", Surgery.AddDays(3))
        ' The call passes unit 01 and the surgery date and leaves the optional arguments out. It
        ' should return exactly the one seeded booking.
        Dim bookings As DataTable = New PostponeSurgeryScheduleBLL().GetAppointmentDetails("", "01", Surgery, , , "", "ADMN")

        Assert.True(saved)
        Dim written = TestDb.Rows("SELECT psc_slno, psc_reqdocode, psc_reqstatus, us_code FROM patsurgpostreq WHERE tb_slno = 'TB10'").Rows
        Assert.Equal(Year & "000005", written(0)("psc_slno"))
        Assert.Equal("D001", written(0)("psc_reqdocode"))
        Assert.Equal("N", written(0)("psc_reqstatus"))
        Assert.Equal(1, bookings.Rows.Count)
        Assert.Equal(Surgery.AddDays(3), bookings.Rows(0)("PSD_REQDATE"))
        Assert.Equal("PATIENT HAS FEVER", bookings.Rows(0)("PSC_REMARKS"))
        ' The full name joins the salutation alias and the patient name in title case: MR and JOHN
        ' MATHEW become Mr. John Mathew.
        Assert.Equal("Mr. John Mathew", bookings.Rows(0)("PTC_PTFULLNAME"))
        Assert.Equal("Lap Cholecystectomy", bookings.Rows(0)("SRC_DESC"))
        ' The booking start comes back as a day-first string. STHOUR holds the start hour, which
        ' is 9 for the 09:00 booking.
        Assert.Equal("10/06/2024 09:00", bookings.Rows(0)("TBD_DATE"))
        Assert.Equal(9D, CDec(bookings.Rows(0)("STHOUR")))
    End Sub

    <Fact>
    Public Sub SecondRequestForTheBookingRewritesTheFirst()
        PutBooking()
        Call New PostponeSurgeryScheduleBLL().PostponePreponeSurgSchedule("TB10", "PATIENT HAS FEVER", Surgery.AddDays(3))
        ' This marks the first request as handled ('A'). The test can then see that the second
        ' request resets the status to N.
        TestDb.Exec("UPDATE patsurgpostreq SET psc_reqstatus = 'A' WHERE tb_slno = 'TB10'")

        Assert.True(New PostponeSurgeryScheduleBLL().PostponePreponeSurgSchedule("TB10", "PREPONE", Surgery.AddDays(-1)))

        Dim written = TestDb.Rows("SELECT psc_slno, psc_remarks, psd_reqdate, psc_reqstatus FROM patsurgpostreq WHERE tb_slno = 'TB10'").Rows
        Assert.Equal(1, written.Count)
        ' The rewrite keeps the first request's number, year-000005, and takes no new number such
        ' as year-000006.
        Assert.Equal(Year & "000005", written(0)("psc_slno"))
        Assert.Equal("PREPONE", written(0)("psc_remarks"))
        Assert.Equal(Surgery.AddDays(-1), written(0)("psd_reqdate"))
        Assert.Equal("N", written(0)("psc_reqstatus"))
    End Sub

End Class
