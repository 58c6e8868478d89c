' Checks AyurvedaBLL's therapy-machine bookings and blocks against tables PutMachine empties and
' seeds: machine EQ1, two procedures, and one discharged plus one current admission for P1.
' Booking builds a 10:00–10:30 booking tomorrow with both procedures. SaveRadiologyBooking reports
' refusals as returned strings rather than exceptions, so each test asserts on the string and then
' reads ayurbooking to confirm what was stored. An edit needs EditMode "E", BK_SlNo and OldToTime
' set before saving.
Imports System.Collections.Generic
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' AyurvedaBLL.SaveRadiologyBooking books a patient on a therapy machine (AYURBOOKING, with its
''' procedures in AYURPROCEDURES and the IP number of a current admission); GetAppointmentForMachine
''' shows the machine's bookings. A new booking into a booked slot, or an edit that stretches a
''' booking into the machine's next booking or into a block, is refused and the booking keeps its
''' time; an edit in place is saved.
''' </summary>
Public Class AyurvedaBLLTests

    ''' <summary>
    ''' Tomorrow at midnight, so AddHours gives exact slot times.
    ''' </summary>
    Private ReadOnly Day As Date = Date.Today.AddDays(1)

    Private Sub PutMachine()
        TestDb.Empty("ayurbooking", "ayurprocedures", "prodescription", "ipadmiss", "equipmentblock", "equipments", "radiologybooking")
        TestDb.Exec("INSERT INTO equipments (eq_code, eq_name) VALUES ('EQ1', 'DHARA TABLE')")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc) VALUES ('PD1', 'SHIRODHARA'), ('PD2', 'ABHYANGAM')")
        ' IP9 is discharged ('D'). IP10, admitted today with no status, is the admission a booking
        ' should pick up.
        TestDb.Exec("INSERT INTO ipadmiss (ip_no, pt_no, ipc_mhcode, ipd_date, ipc_status) VALUES ('IP9', 'P1', '01', '2024-01-01', 'D'), ('IP10', 'P1', '01', $1, NULL)", Date.Today)
    End Sub

    ''' <summary>
    ''' ProcCode PD1 is the procedure expected as PROCNAME; the list stores both PD1 and PD2.
    ''' </summary>
    Private Function Booking() As AyurvedaDto
        Return New AyurvedaDto With {
            .EquipmentCode = "EQ1", .EquipmentTypeCode = "T1", .PatientNo = "P1", .PatientName = "LEELA MENON", .Mobile = "9847000002",
            .Gender = "F"c, .SalutationCode = "MRS", .DOB = New Date(1970, 3, 1), .YearAge = 54, .ProcCode = "PD1", .DoCode = "D001",
            .UserCode = "ADMN", .BookDate = Day, .FromTime = Day.AddHours(10), .ToTime = Day.AddHours(10.5), .ConfirmationRemarks = "",
            .AyurProcedureList = New List(Of AyurProcedures) From {
                New AyurProcedures With {.PdCode = "PD1", .UserCode = "ADMN"}, New AyurProcedures With {.PdCode = "PD2", .UserCode = "ADMN"}}}
    End Function

    <Fact>
    Public Sub BookingIsSavedWithItsProceduresAndShownForTheMachine()
        TestDb.StartPage()
        PutMachine()

        Dim result = New AyurvedaBLL().SaveRadiologyBooking(Booking())
        Dim shown As DataTable = New AyurvedaBLL().GetAppointmentForMachine("EQ1", Day, Day)

        Assert.Equal("Success", result)
        Assert.Equal(1, shown.Rows.Count)
        ' The table was emptied, so the first booking gets serial 1.
        Assert.Equal(1D, CDec(shown.Rows(0)("BK_SLNO")))
        Assert.Equal("LEELA MENON", shown.Rows(0)("PTC_NAME"))
        Assert.Equal("SHIRODHARA", shown.Rows(0)("PROCNAME"))
        Assert.Equal(Day.AddHours(10), shown.Rows(0)("BOOK_FRMTIME"))
        ' The end time is expressed as the number hour × 100 + minutes, so 10:30 becomes 1030.
        Assert.Equal(1030D, CDec(shown.Rows(0)("ApBk_AppNTo")))
        Assert.Equal("IP10", shown.Rows(0)("IP_NO"))
        Assert.Equal({"PD1", "PD2"}, TestDb.Rows("SELECT pd_code FROM ayurprocedures WHERE bk_slno = 1 ORDER BY pd_code").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray())
    End Sub

    <Fact>
    Public Sub EditStretchingIntoTheNextBookingOrABlockIsRefused()
        TestDb.StartPage()
        PutMachine()
        Dim first = Booking()
        Dim second = Booking()
        second.FromTime = Day.AddHours(11)
        ' The second booking is 11:00–11:30, right after the first; the block seeded below is
        ' 12:00–13:00.
        second.ToTime = Day.AddHours(11.5)
        Call New AyurvedaBLL().SaveRadiologyBooking(first)
        Call New AyurvedaBLL().SaveRadiologyBooking(second)
        TestDb.Exec("INSERT INTO equipmentblock (eq_block_no, eq_code, eq_blockfromtime, eq_blocktotime, block_cancel) VALUES ('1', 'EQ1', $1, $2, 'N')", Day.AddHours(12), Day.AddHours(13))
        For Each edit In {first, second}
            edit.EditMode = "E"
            ' OldToTime records each booking's saved end time before the end times are changed
            ' below.
            edit.OldToTime = edit.ToTime
        Next
        first.BK_SlNo = 1
        ' Stretching the first booking to 11:15 runs into the second booking at 11:00. The message
        ' keeps its trailing space.
        first.ToTime = Day.AddHours(11.25)
        second.BK_SlNo = 2
        ' Stretching the second booking to 12:30 crosses the block that starts at 12:00.
        second.ToTime = Day.AddHours(12.5)

        Assert.Equal("Overlapped Appointment Exists For The Time Slot ", New AyurvedaBLL().SaveRadiologyBooking(first))
        Assert.Equal("Overlapped Block Exists For The Time Slot", New AyurvedaBLL().SaveRadiologyBooking(second))
        ' Both refused edits leave the stored end times at 10:30 and 11:30.
        Assert.Equal({Day.AddHours(10.5), Day.AddHours(11.5)}, TestDb.Rows("SELECT book_totime FROM ayurbooking ORDER BY bk_slno").Rows.Cast(Of DataRow).Select(Function(r) CDate(r(0))).ToArray())
    End Sub

    <Fact>
    Public Sub NewBookingIntoABookedSlotIsRefusedAndAnEditInPlaceIsSavedWithItsDateOfBirth()
        TestDb.StartPage()
        PutMachine()
        Call New AyurvedaBLL().SaveRadiologyBooking(Booking())
        Dim overlapping = Booking()
        overlapping.FromTime = Day.AddHours(10.25)
        ' 10:15–10:45 starts inside the saved 10:00–10:30 booking.
        overlapping.ToTime = Day.AddHours(10.75)
        Dim edit = Booking()
        edit.EditMode = "E"
        edit.BK_SlNo = 1
        ' The same times as booking 1, so the only overlap is the booking itself, and the edit
        ' must save.
        edit.OldToTime = edit.ToTime
        edit.Remarks = "WITH OIL"

        Assert.Equal("Overlapped Appointment Exists For The Time Slot ", New AyurvedaBLL().SaveRadiologyBooking(overlapping))
        Assert.Equal("Success", New AyurvedaBLL().SaveRadiologyBooking(edit))
        ' ptc_dob is cast to a timestamp and formatted, so the date of birth 1 March 1970 reads as
        ' "01/03/1970".
        Dim saved As DataTable = TestDb.Rows("SELECT remarks, to_char(ptc_dob::timestamp, 'dd/MM/yyyy') FROM ayurbooking")
        ' One row: the refused overlap was never written, and the edit updated booking 1 in place.
        Assert.Equal(1, saved.Rows.Count)
        Assert.Equal("WITH OIL", saved.Rows(0)(0))
        Assert.Equal("01/03/1970", saved.Rows(0)(1))
    End Sub

    <Fact>
    Public Sub BlockOfTheMachineIsSavedUnderTheNextNumberAndShown()
        TestDb.StartPage()
        PutMachine()
        ' Blocks 9 and 10 belong to machine EQ2, and 10 is cancelled; both still count toward the
        ' next block number.
        TestDb.Exec("INSERT INTO equipmentblock (eq_block_no, eq_code, eq_blockdate, eq_blockfromtime, eq_blocktotime, block_cancel) VALUES (9, 'EQ2', $1, $2, $3, 'N'), (10, 'EQ2', $1, $3, $4, 'Y')", Day, Day.AddHours(8), Day.AddHours(9), Day.AddHours(10))
        Dim block As New AyurvedaDto With {.EQ_Code = "EQ1", .EQ_TypeCode = "T1", .EQBLK_Date = Day, .EQBLK_FrmTime = Day.AddHours(14), .EQBLK_ToTime = Day.AddHours(15.5),
                                           .EQBLK_Remarks = "OIL CHANGE", .UserCode = "ADMN"}

        Dim saved = New AyurvedaBLL().CreateBlockAppnmnt(block)
        Dim shown As DataTable = New AyurvedaBLL().GetAppSlotBlockingForMachine("EQ1", Day, Day)

        Assert.Same(block, saved)
        ' 11 is one past the highest existing number, 10, even though that block is cancelled and
        ' on another machine.
        Assert.Equal(11, block.EQBLK_No)
        ' Only EQ1's block is shown; EQ2's blocks do not appear.
        Assert.Equal(1, shown.Rows.Count)
        Assert.Equal(11D, CDec(shown.Rows(0)("EQ_BLOCK_NO")))
        Assert.Equal(1400D, CDec(shown.Rows(0)("ApBk_AppNFrom")))
        ' 14:00–15:30 comes back as 1400 and 1530, in hour × 100 + minutes form.
        Assert.Equal(1530D, CDec(shown.Rows(0)("ApBk_AppNTo")))
        Assert.Equal("OIL CHANGE", shown.Rows(0)("REMARKS"))
        Assert.Equal("N", shown.Rows(0)("BLOCK_CANCEL"))
        Assert.Equal("ADMN", shown.Rows(0)("US_CODE"))
    End Sub

End Class
