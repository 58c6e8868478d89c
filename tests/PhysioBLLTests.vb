' Drives PhysioBLL through machine booking, slot blocking, clash checks and read-back. Booking and
' block numbers are expected as one more than the highest seeded number, which is 7 for bookings
' and 4 for blocks. Times go in as DateTime values and come back in listings as HHMM numbers, so
' 10:00 reads as 1000 and 11:30 as 1130. Each test empties the tables its calls touch, so only its
' own rows decide clashes and serials.
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' PhysioBLL.SavePhysioBooking books a patient on a physiotherapy machine (PHYSIOBOOKING, logged to
''' APPLOG) under the next booking number; GetAppoinmentDTO and GetAppointmentForMachine read it back.
''' </summary>
Public Class PhysioBLLTests

    ''' <summary>
    ''' Set when xUnit creates the class instance for each test, two days after today, so the
    ''' booking day moves with the run date; assertions compare against this value rather than fixed
    ''' dates.
    ''' </summary>
    Private ReadOnly Day As Date = Date.Today.AddDays(2)

    <Fact>
    Public Sub BookingIsWrittenUnderTheNextNumberAndReadBack()
        TestDb.StartPage()
        TestDb.Empty("physiobooking", "applog", "ipadmiss", "equipments", "equipment_types", "prodescription", "equipmentblock")
        ' An EQ2 booking from 08:00 to 09:00 sets the number base at 7 and adds a second row to
        ' the two-machine listing without clashing with EQ1.
        TestDb.Exec("INSERT INTO physiobooking (bk_slno, eq_code, pt_no, ptc_name, book_date, book_frmtime, book_totime, book_cancel) VALUES (7, 'EQ2', 'P0009', 'OLD PATIENT', $1, $2, $3, 'N')",
                    Day, Day.AddHours(8), Day.AddHours(9))
        TestDb.Exec("INSERT INTO equipments (eq_code, eq_name) VALUES ('EQ1', 'SHORT WAVE DIATHERMY')")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc) VALUES ('PD1', 'SWD THERAPY')")
        Dim booking As New PhysioDTO With {
            .EquipmentCode = "EQ1", .EquipmentTypeCode = "T1", .PatientNo = "P0001", .PatientName = "ANNA JOSEPH", .Mobile = "9847000002",
            .Gender = "F"c, .SalutationCode = "MS", .DOB = New Date(1980, 5, 1), .YearAge = 44, .Remarks = "LOW BACK PAIN",
            .BookDate = Day, .FromTime = Day.AddHours(10), .ToTime = Day.AddHours(10.5), .ProcCode = "PD1", .DoCode = "D001",
            .PTC_CONFIRM = "Y"c, .UserCode = "ADMN", .MultiHospitalCode = "01", .EditMode = ""}

        ' An empty EditMode makes this a new booking; on success the call returns the text Success
        ' and writes the new number into booking.BK_SlNo.
        Dim result = New PhysioBLL().SavePhysioBooking(booking)
        ' The booking number is passed as text.
        Dim found As PhysioDTO = New PhysioBLL().GetAppoinmentDTO("8")
        ' Both machines are requested in one comma-separated code list over a one-day range.
        Dim listed As DataTable = New PhysioBLL().GetAppointmentForMachine("EQ1,EQ2", Day, Day)

        Assert.Equal("Success", result)
        Assert.Equal(8L, booking.BK_SlNo)
        Assert.Equal("ANNA JOSEPH", found.PatientName)
        Assert.Equal(Day.AddHours(10), found.FromTime)
        Assert.Equal(Day.AddHours(10.5), found.ToTime)
        ' Equipment and procedure names are stored in capitals but come back title-cased in the
        ' DTO.
        Assert.Equal("Short Wave Diathermy", found.EquipmentName)
        Assert.Equal("Swd Therapy", found.ProName)
        Assert.Equal(New Date(1980, 5, 1), found.DOB)
        Assert.Equal(2, listed.Rows.Count)
        ' The new 10:00 booking is the second row, after the 08:00 booking on EQ2.
        Assert.Equal("P0001", listed.Rows(1)("PT_NO"))
        Assert.Equal(1000D, CDec(listed.Rows(1)("ApBk_AppNFrom")))
        ' Unlike the DTO, the listing keeps the procedure name in capitals.
        Assert.Equal("SWD THERAPY", listed.Rows(1)("PROCNAME"))
        ' The booking is also logged in APPLOG under its number as text.
        Assert.Equal("PHYSIOTHERAPY BOOKING", TestDb.Rows("SELECT apc_type FROM applog WHERE apc_docno = '8'").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub MachineSlotIsBlockedUnderTheNextNumberAndListed()
        TestDb.StartPage()
        TestDb.Empty("equipmentblock", "physiobooking", "equipments")
        TestDb.Exec("INSERT INTO equipmentblock (eq_block_no, eq_code, eq_blockdate, eq_blockfromtime, eq_blocktotime, block_cancel) VALUES (4, 'EQ2', $1, $2, $3, 'N')",
                    Day, Day.AddHours(8), Day.AddHours(9))
        ' The remarks carry spaces on both sides so the listing can show them trimmed.
        Dim block As New PhysiAppoinmentDTO With {.EQ_Code = "EQ1", .EQ_TypeCode = "T1", .EQBLK_Date = Day, .EQBLK_FrmTime = Day.AddHours(10), .EQBLK_ToTime = Day.AddHours(11.5),
                                                 .EQBLK_Remarks = " SERVICE VISIT ", .EQBLK_User = "ADMN"}

        ' The call returns Object; the cast gives back the block DTO with its new number, 5.
        Dim saved = CType(New PhysioBLL().CreateBlockAppnmnt(block), PhysiAppoinmentDTO)

        Assert.Equal(5, saved.EQBLK_No)
        ' Only EQ1 is requested, so the EQ2 block seeded at number 4 is left out and one row
        ' remains.
        Dim listed As DataTable = New PhysioBLL().GetAppSlotBlockingForMachine("EQ1", Day, Day)
        Assert.Equal(1, listed.Rows.Count)
        Assert.Equal(5D, CDec(listed.Rows(0)("EQ_BLOCK_NO")))
        Assert.Equal(1000D, CDec(listed.Rows(0)("ApBk_AppNFrom")))
        Assert.Equal(1130D, CDec(listed.Rows(0)("ApBk_AppNTo")))
        Assert.Equal("SERVICE VISIT", listed.Rows(0)("REMARKS"))
        Assert.Equal("N", listed.Rows(0)("BLOCK_CANCEL"))
        ' GetBlockDatatable takes a raw SQL condition; the block's EQBLK_User is stored as
        ' US_CODE.
        Assert.Equal("ADMN", New PhysioBLL().GetBlockDatatable("EQ_BLOCK_NO = 5").Rows(0)("US_CODE"))
    End Sub

    <Fact>
    Public Sub NewBookingOverABookedSlotOfTheMachineIsRefused()
        TestDb.StartPage()
        TestDb.Empty("physiobooking", "applog", "equipments", "equipmentblock")
        TestDb.Exec("INSERT INTO physiobooking (bk_slno, eq_code, pt_no, ptc_name, book_date, book_frmtime, book_totime, book_cancel) VALUES (7, 'EQ1', 'P0009', 'OLD PATIENT', $1, $2, $3, 'N')",
                    Day, Day.AddHours(10), Day.AddHours(11))
        Dim booking As New PhysioDTO With {.EquipmentCode = "EQ1", .PatientNo = "P0001", .PatientName = "ANNA JOSEPH", .BookDate = Day,
                                           .FromTime = Day.AddHours(10), .ToTime = Day.AddHours(11), .UserCode = "ADMN", .MultiHospitalCode = "01", .EditMode = ""}

        ' An identical 10:00 to 11:00 slot on the same machine is refused with this message, and
        ' no row is written.
        Assert.Equal("Appoinment Already Exists For The Time Slot", New PhysioBLL().SavePhysioBooking(booking))
        Assert.Equal(1L, TestDb.Rows("SELECT count(*) FROM physiobooking").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub NewBookingOverAShorterBookingOfTheMachineIsRefused()
        TestDb.StartPage()
        TestDb.Empty("physiobooking", "applog", "equipments", "equipmentblock")
        TestDb.Exec("INSERT INTO physiobooking (bk_slno, eq_code, pt_no, ptc_name, book_date, book_frmtime, book_totime, book_cancel) VALUES (7, 'EQ1', 'P0009', 'OLD PATIENT', $1, $2, $3, 'N')",
                    Day, Day.AddHours(10.5), Day.AddHours(11))
        Dim booking As New PhysioDTO With {.EquipmentCode = "EQ1", .PatientNo = "P0001", .PatientName = "ANNA JOSEPH", .BookDate = Day,
                                           .FromTime = Day.AddHours(10), .ToTime = Day.AddHours(12), .UserCode = "ADMN", .MultiHospitalCode = "01", .EditMode = ""}

        ' Here the stored 10:30 to 11:00 booking lies inside the new 10:00 to 12:00 request, which
        ' gives a different message, with a trailing space, and again adds no row.
        Assert.Equal("Overlapped Appoinment Exists For The Time Slot ", New PhysioBLL().SavePhysioBooking(booking))
        Assert.Equal(1L, TestDb.Rows("SELECT count(*) FROM physiobooking").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub PatientBookedOnAnotherMachineAtTheSameTimeIsReported()
        TestDb.StartPage()
        TestDb.Empty("physiobooking")
        TestDb.Exec("INSERT INTO physiobooking (bk_slno, eq_code, pt_no, ptc_name, book_date, book_frmtime, book_totime, book_cancel) VALUES (7, 'EQ2', 'P0001', 'ANNA JOSEPH', $1, $2, $3, 'N')",
                    Day, Day.AddHours(10), Day.AddHours(11))
        Dim booking As New PhysioDTO With {.EquipmentCode = "EQ1", .PatientNo = "P0001", .BookDate = Day, .FromTime = Day.AddHours(10), .ToTime = Day.AddHours(11), .EditMode = ""}

        ' The same patient already holds EQ2 for that hour, so CheckMultiDevice reports True for
        ' an EQ1 request at the same time.
        Assert.True(New PhysioBLL().CheckMultiDevice(booking))
    End Sub

End Class
