Imports System.Collections.Generic
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' AyurvedaBLL.SaveRadiologyBooking checks an edited booking against the machine's other therapy
''' bookings (AYURBOOKING, through AyurvedaDAL's own clash check): an edit stretching into the next
''' booking is refused and the booking keeps its time.
''' </summary>
Public Class AyurvedaBLLFixTests

    Private ReadOnly Day As Date = Date.Today.AddDays(1)

    Private Function Booking(ByVal fromHour As Double, ByVal toHour As Double) As AyurvedaDto
        Return New AyurvedaDto With {
            .EquipmentCode = "EQ1", .EquipmentTypeCode = "T1", .PatientNo = "P1", .PatientName = "LEELA MENON", .Mobile = "9847000002",
            .Gender = "F"c, .SalutationCode = "MRS", .DOB = New Date(1970, 3, 1), .YearAge = 54, .ProcCode = "PD1", .DoCode = "D001",
            .UserCode = "ADMN", .BookDate = Day, .FromTime = Day.AddHours(fromHour), .ToTime = Day.AddHours(toHour), .ConfirmationRemarks = "",
            .AyurProcedureList = New List(Of AyurProcedures) From {New AyurProcedures With {.PdCode = "PD1", .UserCode = "ADMN"}}}
    End Function

    <Fact>
    Public Sub EditStretchingIntoTheNextTherapyBookingIsRefused()
        TestDb.StartPage()
        TestDb.Empty("ayurbooking", "ayurprocedures", "prodescription", "ipadmiss", "equipmentblock", "equipments", "radiologybooking")
        TestDb.Exec("INSERT INTO equipments (eq_code, eq_name) VALUES ('EQ1', 'DHARA TABLE')")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc) VALUES ('PD1', 'SHIRODHARA')")
        Dim bll As New AyurvedaBLL()
        Assert.Equal("Success", bll.SaveRadiologyBooking(Booking(10, 10.5)))
        Assert.Equal("Success", bll.SaveRadiologyBooking(Booking(11, 11.5)))
        Dim longer = Booking(10, 11.25)
        longer.EditMode = "E"
        longer.BK_SlNo = 1
        longer.OldToTime = Day.AddHours(10.5)

        Dim result = bll.SaveRadiologyBooking(longer)

        Assert.Equal("Overlapped Appointment Exists For The Time Slot ", result)
        Assert.Equal(Day.AddHours(10.5), TestDb.Rows("SELECT book_totime FROM ayurbooking WHERE bk_slno = 1").Rows(0)(0))
    End Sub

End Class
