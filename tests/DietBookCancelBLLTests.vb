Imports System.Collections.Generic
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' DietBookCancelBLL: a day's diet booking of an admission lists its diet-type and food-item lines
''' (LoadDietBookingList); SaveDietBookCancel cancels the chosen lines ('C') and, once no coded
''' line is left, the booking itself.
''' </summary>
Public Class DietBookCancelBLLTests

    ''' <summary>
    ''' Read once per test instance, so the setup, the DTOs and the list calls all use the same day.
    ''' </summary>
    Private ReadOnly Today As Date = Date.Today

    Private Sub PutBooking()
        TestDb.Empty("dietbookingmast", "dietbookingdetl", "diettype", "cansupplytime", "fooditem")
        TestDb.Exec("INSERT INTO diettype (dt_code, dtc_desc) VALUES ('D1', 'DIABETIC')")
        TestDb.Exec("INSERT INTO cansupplytime (cs_code, csc_desc, csc_rank) VALUES ('BRK', 'BREAKFAST', 1), ('LUN', 'LUNCH', 2)")
        TestDb.Exec("INSERT INTO fooditem (fi_code, fic_desc) VALUES ('F7', 'FRUIT BOWL')")
        ' A booking at 7 a.m. still falls on Today, the day the list is asked for; auto-repeat
        ' starts at "Y" so its reset can be seen.
        TestDb.Exec("INSERT INTO dietbookingmast (db_slno, pt_no, ip_no, dbd_date, dmc_mhcode, dbc_cancel, dbc_autorepeatreqrd) VALUES ('DB1', 'P001', 'IP001', $1, '01', 'N', 'Y')", Today.AddHours(7))
        TestDb.Exec("INSERT INTO dietbookingdetl (db_slno, dbn_order, dbc_type, dt_code, db_ficode, dbn_qty, cs_code, dbc_billed, dbc_cancel) VALUES " &
                    "('DB1', 1, 'P', 'D1', NULL, NULL, 'BRK', 'N', 'N'), ('DB1', 2, 'P', NULL, 'F7', 2, 'LUN', 'N', 'N')")
    End Sub

    ''' <summary>
    ''' Only the serial, the line order and the date are set; dbn_order picks the line within DB1.
    ''' </summary>
    Private Function Line(ByVal order As Integer) As DietBookCancelDto
        Return New DietBookCancelDto With {.DBSLNO = "DB1", .DBNORDER = order, .Dietdate = Today}
    End Function

    <Fact>
    Public Sub CancelledLineLeavesTheDaysBookingList()
        TestDb.StartPage()
        PutBooking()
        Dim booked As DataTable = New DietBookCancelBLL().LoadDietBookingList("IP001", Today, "DC")
        ' Lines come back breakfast first, then lunch.
        Assert.Equal({"BREAKFAST", "LUNCH"}, booked.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("CSC_DESC"))).ToArray())
        Assert.Equal("DIABETIC", booked.Rows(0)("DTC_DESC"))
        Assert.Equal("FRUIT BOWL", booked.Rows(1)("FIC_DESC"))
        ' The stored type "P" is shown as "Patient".
        Assert.Equal("Patient", booked.Rows(1)("DBC_TYPE"))

        Assert.True(New DietBookCancelBLL().SaveDietBookCancel(New List(Of DietBookCancelDto) From {Line(1)}, "IP001"))

        Dim left As DataTable = New DietBookCancelBLL().LoadDietBookingList("IP001", Today, "DC")
        Assert.Equal(1, left.Rows.Count)
        Assert.Equal("FRUIT BOWL", left.Rows(0)("FIC_DESC"))
        Dim cancelled = TestDb.Rows("SELECT dbc_cancel, dbc_canuscode FROM dietbookingdetl WHERE dbn_order = 1").Rows(0)
        Assert.Equal("C", cancelled("dbc_cancel"))
        Assert.Equal("ADMN", cancelled("dbc_canuscode"))
        Assert.Equal("N", TestDb.Rows("SELECT dbc_cancel FROM dietbookingmast WHERE db_slno = 'DB1'").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub CancellingTheLastLineCancelsTheBooking()
        TestDb.StartPage()
        PutBooking()

        Assert.True(New DietBookCancelBLL().SaveDietBookCancel(New List(Of DietBookCancelDto) From {Line(1), Line(2)}, "IP001"))

        Dim booking = TestDb.Rows("SELECT dbc_cancel, dbc_autorepeatreqrd FROM dietbookingmast WHERE db_slno = 'DB1'").Rows(0)
        Assert.Equal("C", booking("dbc_cancel"))
        ' Once no line is left, the master is cancelled and its auto-repeat flag goes from "Y" to
        ' "N".
        Assert.Equal("N", booking("dbc_autorepeatreqrd"))
        Assert.Equal(0, New DietBookCancelBLL().LoadDietBookingList("IP001", Today, "DC").Rows.Count)
    End Sub

    <Fact>
    Public Sub NilByMouthPatientWithoutADietBookingIsListed()
        TestDb.StartPage()
        ' No booking is inserted, so the patient can reach the list only through the specialdiet
        ' row.
        TestDb.Empty("specialdiet", "dietbookingmast", "ipadmiss", "patient", "salutation", "bed", "nurstation", "users")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname, ptc_sex) VALUES ('P001', 'JOHN MATHEW', 'M')")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MR', 'Mr.')")
        TestDb.Exec("INSERT INTO nurstation (ns_code, nsc_desc) VALUES ('N1', 'WARD ONE')")
        TestDb.Exec("INSERT INTO bed (bd_code, bdc_no, ns_code) VALUES ('B12', '12', 'N1')")
        TestDb.Exec("INSERT INTO ipadmiss (ip_no, pt_no, sa_code, bd_code) VALUES ('IP001', 'P001', 'MR', 'B12')")
        TestDb.Exec("INSERT INTO users (us_code, usc_name) VALUES ('ADMN', 'ADMIN')")
        ' sdc_npo "Y" with sdc_restart "N" marks the patient nil by mouth at 9 a.m., inside the
        ' Today-to-Today range queried.
        TestDb.Exec("INSERT INTO specialdiet (sd_slno, ip_no, sdd_date, sdc_npo, sdc_restart, us_code) VALUES ('S1', 'IP001', $1, 'Y', 'N', 'ADMN')", Today.AddHours(9))

        Dim npo As DataTable = New DietBookCancelBLL().LoadNpoNofoodList(Today, Today, "Y")

        Assert.Equal(1, npo.Rows.Count)
        ' "12" is the bdc_no of bed B12, not its code.
        Assert.Equal({"P001", "IP001", "12"}, {npo.Rows(0)("Patient_ID"), npo.Rows(0)("IPNO"), npo.Rows(0)("Bed")})
    End Sub

End Class
