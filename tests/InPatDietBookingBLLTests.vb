' Checks the diet booking layer against the test database. Each test calls TestDb.StartPage and
' empties the diet, ward and master tables it touches before seeding rows, so no test relies on
' another's data. Bookings are built by NewBooking, written through InsertDietRequest, and read
' back either through the layer's own summary and item queries or through raw SQL counts via
' TestDb.Rows. The restart test seeds its own serial and booked item instead of calling
' PutMasters.
Imports System.Collections.Generic
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' InPatDietBookingBLL.InsertDietRequest: a ward books a patient's diet for a span of days, one
''' booking (DIETBOOKINGMAST, number from GEN_CANDIETBOOK_SLNO) with its items (DIETBOOKINGDETL) per
''' day; getDietBookedSummary lists the admission's bookings with the ward and getPatientDayDietList
''' a booking's items by supply time. Booking the same items again for those days is refused.
''' SaveRestart records a diet restart (SPECIALDIET under GEN_SPECIALDIET_SLNO) with the last booked diet.
''' </summary>
Public Class InPatDietBookingBLLTests

    ''' <summary>
    ''' Builds a two-day booking, today to tomorrow, with a diet item at breakfast and an extra food
    ''' item at lunch. The tests that expect two master rows and four detail rows rely on this span
    ''' and item count.
    ''' </summary>
    Private Function NewBooking() As InPatDietBookingDto
        Dim booking As New InPatDietBookingDto With {.PatientNo = "P1", .InPatNo = "IP1", .BookedDate = Date.Today, .BookedToDate = Date.Today.AddDays(1),
            .UserCode = "ADMN", .OutLetCode = "DT1", .HospitalCode = "01", .DietType = "V", .DietRemarks = "LOW SALT", .Bedcode = "B1", .USEREDDATE = Date.Now}
        booking.DietList.Add(New DietItem With {.DietBookedToPerson = "P", .DietCode = "DT01", .SupplyTimeCode = "BF", .Qty = "1", .DietBookOrders = "1", .Chargeable = True})
        booking.DietList.Add(New DietItem With {.DietBookedToPerson = "P", .ExtraFoodCode = "FI01", .SupplyTimeCode = "LN", .Qty = "2", .DietBookOrders = "2", .Chargeable = True})
        Return booking
    End Function

    ''' <summary>
    ''' Seeds the ward, bed, diet type, food item and supply-time masters that the read-back joins
    ''' use. Supply-time ranks 1 and 2 give the breakfast-then-lunch order asserted for the items.
    ''' </summary>
    Private Sub PutMasters()
        TestDb.StartPage()
        TestDb.Empty("dietbookingmast", "dietbookingdetl", "dietparam", "diettype", "fooditem", "cansupplytime", "bed", "nurstation", "dietgroup", "specialdiet")
        TestDb.Exec("INSERT INTO nurstation (ns_code, nsc_desc) VALUES ('NS1', 'WARD A')")
        TestDb.Exec("INSERT INTO bed (bd_code, bdc_no, ns_code) VALUES ('B1', '101', 'NS1')")
        TestDb.Exec("INSERT INTO diettype (dt_code, dtc_desc) VALUES ('DT01', 'SOFT DIET')")
        TestDb.Exec("INSERT INTO fooditem (fi_code, fic_desc) VALUES ('FI01', 'FRUIT JUICE')")
        TestDb.Exec("INSERT INTO cansupplytime (cs_code, csc_desc, csc_rank) VALUES ('BF', 'BREAKFAST', 1), ('LN', 'LUNCH', 2)")
    End Sub

    <Fact>
    Public Sub DietIsBookedForEachDayAndReadBack()
        PutMasters()

        Assert.True(New InPatDietBookingBLL().InsertDietRequest(NewBooking()))
        Dim bookings As DataTable = New InPatDietBookingBLL().getDietBookedSummary(New InPatDietBookingDto With {.InPatNo = "IP1"})
        ' There are two master rows, one per booked day, so the row is picked by its from-date.
        ' Single fails if today matches no row or more than one.
        Dim firstDay = bookings.Rows.Cast(Of DataRow).Single(Function(r) CDate(r("BookedFromDate")) = Date.Today)
        Dim items As DataTable = New InPatDietBookingBLL().getPatientDayDietList(New InPatDietBookingDto With {.DietBookSlNo = CStr(firstDay("DietSlno"))})

        Assert.Equal(2, bookings.Rows.Count)
        Assert.Equal("WARD A", firstDay("Ward"))
        Assert.Equal("LOW SALT", firstDay("DietRemark"))
        ' Each item has either a diet description or a food description, so whichever one is not
        ' null is taken.
        Assert.Equal({"SOFT DIET", "FRUIT JUICE"}, items.Rows.Cast(Of DataRow).Select(Function(r) If(IsDBNull(r("DietDesc")), CStr(r("FdDesc")), CStr(r("DietDesc")))).ToArray())
        Assert.Equal({"BREAKFAST", "LUNCH"}, items.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("SuplyTime"))).ToArray())
        ' Qty is saved from the string "2" but read back as a Decimal, so the expected value is
        ' typed 2D.
        Assert.Equal(2D, items.Rows(1)("Qty"))
    End Sub

    <Fact>
    Public Sub BookingTheSameItemsAgainIsRefused()
        PutMasters()
        ' The first booking of both days must succeed for the repeat to collide with it.
        Call New InPatDietBookingBLL().InsertDietRequest(NewBooking())

        Assert.Throws(Of InPatDietBookingBLLException_DietScheduled)(Function() New InPatDietBookingBLL().InsertDietRequest(NewBooking()))

        ' There are still two rows, so the refused second request left no master rows behind.
        Assert.Equal(2L, TestDb.Rows("SELECT count(*) FROM dietbookingmast").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub FirstDayIsBookedInFullWhenTheLastDayIsBookedAlready()
        PutMasters()
        Dim tomorrow = NewBooking()
        ' BookedToDate stays tomorrow, so this books only the last day of the later two-day
        ' request.
        tomorrow.BookedDate = Date.Today.AddDays(1)
        Call New InPatDietBookingBLL().InsertDietRequest(tomorrow)

        Assert.True(New InPatDietBookingBLL().InsertDietRequest(NewBooking()))

        ' Two detail rows come from tomorrow's booking and two from today's. The overlapping last
        ' day was not booked again, and it did not make the request fail.
        Assert.Equal(4L, TestDb.Rows("SELECT count(*) FROM dietbookingdetl").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub DietRestartIsRecordedWithThePreviousDiet()
        TestDb.StartPage()
        TestDb.Empty("specialdiet", "dietbookingmast", "dietbookingdetl")
        ' The existing serial ends in 000004 for the current year, so SaveRestart is expected to
        ' take the one ending in 000005.
        TestDb.Exec("INSERT INTO specialdiet (sd_slno, ip_no) VALUES ($1, 'IP0')", Date.Today.Year & "000004")
        TestDb.Exec("INSERT INTO dietbookingmast (db_slno, ip_no) VALUES ('DB1', 'IP1')")
        ' This is the only booked diet item for IP1, and its diet code is expected to be copied
        ' into sdc_prevdiet.
        TestDb.Exec("INSERT INTO dietbookingdetl (db_slno, dt_code) VALUES ('DB1', 'SOFT')")

        Assert.True(New InPatDietBookingBLL().SaveRestart(New NPODto With {.SDC_NPO = "N", .SDC_RESTART = "Y", .OU_CODE = "W1", .IP_NO = "IP1", .DO_CODE = "D001"}))

        Dim order = TestDb.Rows("SELECT sd_slno, sdc_restart, sdc_prevdiet FROM specialdiet WHERE ip_no = 'IP1'").Rows.Cast(Of DataRow).Single()
        Assert.Equal(Date.Today.Year & "000005", order("sd_slno"))
        Assert.Equal("Y", order("sdc_restart"))
        Assert.Equal("SOFT", order("sdc_prevdiet"))
    End Sub

End Class
