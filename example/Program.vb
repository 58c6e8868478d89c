' Runs one request's work as a console program: StartRequest must come first so
' HttpContext.Current holds the session, the licence result is only printed and never stops the
' run, and the booking is read back by the values used to create it.
Imports System.Collections.Generic
Imports System.Configuration
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain

''' <summary>
''' What a page does: the session of a logged-in user, then the licence check, the doctor list and
''' an appointment booked and read back. The database gets its rows from seed.sql (run.sh).
''' </summary>
Module Program

    Sub Main()
        ' Each key and value is copied into the new context's session.
        WebHost.StartRequest(New Dictionary(Of String, Object) From {
            {"HoCode", "01"}, {"UserCode", "ADMN"}, {"UserName", "ADMIN"}, {"CentralHospital", "01"}, {"OutletCode", "01"}})

        Dim licence As AppLicenseDto = New AppLicenseBLL().GetLicenseInfo(ConfigurationManager.AppSettings("ServerUID"))
        Console.WriteLine("Licence valid: " & licence.IsValid)
        If Not licence.IsValid Then Console.WriteLine("(no licence is installed here: what follows is a try behind the check)")

        Dim doctors As DataTable = New CADoctorBLL().GetDoctors()
        Console.WriteLine("Doctors: " & doctors.Rows.Count)
        For Each row As DataRow In doctors.Rows
            Console.WriteLine("  " & row("DoCode") & "  " & row("SalutAlias") & " " & row("DocName") & " (" & row("DocSpeciality") & ")")
        Next

        ' Tomorrow at midnight, so AddHours(10) gives 10:00 for both AppFrom and AppTo; a run on 5
        ' March books 6 March 10:00.
        Dim day As Date = Date.Today.AddDays(1)
        Dim booking As New AppointmentDto With {
            .UserCode = "ADMN", .ApBk_LocalHospitalCode = "01", .ApBk_AppHospitalCode = "01", .ApBk_DoctorCode = "D001",
            .ApBk_AppMode = HospitalSettingsDto.AppointmentModes.Token, .ApBk_SessionCode = "MOR", .ApBk_AppToken = 1,
            .ApBk_AppDate = day, .ApBk_AppFrom = day.AddHours(10), .ApBk_AppTo = day.AddHours(10),
            .ApBk_PtSalutationCode = "MR", .ApBk_PtName = "JOHN MATHEW", .ApBk_PtMobile = "9847000001"}
        ' The DTO that Create returns replaces the one sent, and its ApBk_SLNO is printed.
        booking = New AppointmentBLL().Create(booking)
        Console.WriteLine("Booked appointment " & booking.ApBk_SLNO & " with " & booking.ApBk_DoctorCode & " on " & day.ToString("dd/MM/yyyy"))

        ' Hospital "01", doctor "D001" and the booked day as both range bounds match the booking.
        For Each row As DataRow In New AppointmentBLL().GetAppointmentForDoctor("01", "D001", day, day).Rows
            Console.WriteLine("  read back: appointment " & row("APBK_SLNO") & ", token " & row("APBK_APPTOKEN") & ", " & row("APBK_PTNAME") & " at " & CDate(row("APBK_APPFROM")).ToString("dd/MM/yyyy HH:mm"))
        Next
    End Sub

End Module
