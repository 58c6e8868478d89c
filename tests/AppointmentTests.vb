' Exercises booking through AppointmentBLL against a minimal rights setup and checks what reaches
' advbookblck and applog. PutRights clears the booking, log and rights tables and gives user
' ADMN's group the add right or not. Booking builds a token appointment for doctor D001 tomorrow.
' Each refusal is expected as a plain Exception with a fixed message, and a count of advbookblck
' proves that nothing was written.
Imports System.Collections.Generic
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' AppointmentBLL.Create books into ADVBOOKBLCK (and logs to APPLOG) after IsValid, the user's
''' appointment-entry right and the clash check; GetAppointmentForDoctor reads the bookings back.
''' Update saves an edit (its OPD code too); saveCasPArameters saves each clinic's slot time format.
''' </summary>
Public Class AppointmentTests

    ''' <summary>
    ''' Tomorrow, so bookings pass the past-date check; Date.Today is midnight, so AddHours gives
    ''' exact slot times.
    ''' </summary>
    Private ReadOnly Day As Date = Date.Today.AddDays(1)

    ''' <summary>
    ''' canAdd goes into webrights.nadd for group 1, the group of ADMN, on the WP submenu linked to
    ''' "APPOINTMENT ENTRY": 1 lets ADMN book and 0 refuses it. nedit stays 1 in both cases.
    ''' </summary>
    Private Sub PutRights(ByVal canAdd As Integer)
        TestDb.Empty("hospital", "users", "webmenu", "submenu", "webrights", "userclinics", "advbookblck", "applog", "appblock")
        TestDb.Exec("INSERT INTO hospital (hoc_name, hoc_centralhospital) VALUES ('GENERAL HOSPITAL', 'N')")
        TestDb.Exec("INSERT INTO users (us_code, usc_name, grp_key) VALUES ('ADMN', 'ADMIN', 1)")
        TestDb.Exec("INSERT INTO submenu (cmodule, nmain_menu, submenu_name, entry_report, cmenu_type) VALUES ('WP', '1', 'APPOINTMENTS', 'E', 'PM')")
        TestDb.Exec("INSERT INTO webmenu (cmodule, nmain_menu, nsubmenu_id, cmenu_uniqueid) VALUES ('WP', '1', '1', 'APPOINTMENT ENTRY')")
        TestDb.Exec("INSERT INTO webrights (cmodule, nsubmenu_id, grp_key, nadd, nedit) VALUES ('WP', '1', 1, $1, 1)", canAdd)
    End Sub

    ''' <summary>
    ''' From and To are the same hour, so two calls with the same token and hour describe the same
    ''' slot and must clash.
    ''' </summary>
    Private Function Booking(ByVal token As Integer, ByVal hour As Integer) As AppointmentDto
        Return New AppointmentDto With {
            .UserCode = "ADMN", .ApBk_LocalHospitalCode = "01", .ApBk_AppHospitalCode = "01", .ApBk_DoctorCode = "D001",
            .ApBk_AppMode = HospitalSettingsDto.AppointmentModes.Token, .ApBk_SessionCode = "MOR", .ApBk_AppToken = token,
            .ApBk_AppDate = Day, .ApBk_AppFrom = Day.AddHours(hour), .ApBk_AppTo = Day.AddHours(hour),
            .ApBk_PtSalutationCode = "MR", .ApBk_PtName = "JOHN MATHEW", .ApBk_PtMobile = "9847000001", .ApBk_AppStandBy = "N"}
    End Function

    <Fact>
    Public Sub BookedAppointmentIsWrittenAndReadBack()
        TestDb.StartPage()
        PutRights(1)

        Dim booked = New AppointmentBLL().Create(Booking(1, 10))
        Dim found As DataTable = New AppointmentBLL().GetAppointmentForDoctor("01", "D001", Day, Day)

        ' advbookblck was emptied, so the first booking gets serial 1.
        Assert.Equal(1L, booked.ApBk_SLNO)
        Assert.Equal(1, found.Rows.Count)
        Assert.Equal("JOHN MATHEW", found.Rows(0)("APBK_PTNAME"))
        Assert.Equal(Day.AddHours(10), found.Rows(0)("APBK_APPFROM"))
        Assert.Equal("MOR", found.Rows(0)("APBK_SESSIONCODE"))
        Assert.Equal("New Appointment", TestDb.Rows("SELECT apc_type FROM applog WHERE apc_docno = 'D001'").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub AppointmentThatIsValidRejectsIsNotWritten()
        TestDb.StartPage()
        PutRights(1)
        Dim yesterday = Booking(1, 10)
        ' Only the date moves back; From and To stay tomorrow, so the refusal can come only from
        ' the date check.
        yesterday.ApBk_AppDate = Date.Today.AddDays(-1)

        Dim refused = Assert.Throws(Of Exception)(Function() New AppointmentBLL().Create(yesterday))

        Assert.Equal("Appointment Date cannot be less than current date.", refused.Message)
        ' count(*) comes back as a 64-bit integer, hence 0L rather than 0.
        Assert.Equal(0L, TestDb.Rows("SELECT count(*) FROM advbookblck").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub UserWithoutTheAddRightCannotBook()
        TestDb.StartPage()
        PutRights(0)

        Dim refused = Assert.Throws(Of Exception)(Function() New AppointmentBLL().Create(Booking(1, 10)))

        Assert.Equal("You have no rights to add new Appointment.", refused.Message)
        Assert.Equal(0L, TestDb.Rows("SELECT count(*) FROM advbookblck").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub SlotAlreadyBookedIsRefused()
        TestDb.StartPage()
        PutRights(1)
        Call New AppointmentBLL().Create(Booking(1, 10))

        ' Same token and hour as the booking already saved. Only the message prefix is fixed, and
        ' the count staying at 1 shows the second booking was never written.
        Dim refused = Assert.Throws(Of Exception)(Function() New AppointmentBLL().Create(Booking(1, 10)))

        Assert.StartsWith("Appointment is already Existing/Overlapping", refused.Message)
        Assert.Equal(1L, TestDb.Rows("SELECT count(*) FROM advbookblck").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub EditWithoutAStandbyFlagSavesTheOpdCode()
        TestDb.StartPage()
        PutRights(1)
        Dim booked = New AppointmentBLL().Create(Booking(1, 10))
        ' An empty standby flag instead of "N"; the edit must still save and carry the new OPD
        ' code.
        booked.ApBk_AppStandBy = ""
        booked.ApBk_OPDCode = "OPD1"

        Assert.NotNull(New AppointmentBLL().Update(booked))
        Assert.Equal("OPD1", TestDb.Rows("SELECT opdc_code FROM advbookblck").Rows(0)(0).ToString())
    End Sub

    <Fact>
    Public Sub SlotTimeFormatsOfSeveralClinicsAreSavedEachToItsOwnHospital()
        TestDb.StartPage()
        TestDb.Empty("hospital", "opparam", "opparam_multi")
        ' Both hospitals start with format 'N', so only a write to the right row can turn 01 into
        ' 'Y'.
        TestDb.Exec("INSERT INTO hospital (ho_code, hoc_name, hoc_casappslottimeformat) VALUES ('01', 'GENERAL HOSPITAL', 'N'), ('02', 'CITY CLINIC', 'N')")
        Dim clinics As New List(Of CasParameters) From {New CasParameters With {.hocode = "01", .timeFormat = "Y"}, New CasParameters With {.hocode = "02", .timeFormat = "N"}}

        Assert.Equal(True, New AppointmentBLL().saveCasPArameters(clinics, True))
        ' Expecting 01 as Y and 02 as N shows each clinic's format lands only on its own ho_code
        ' row.
        Assert.Equal({"Y", "N"}, TestDb.Rows("SELECT hoc_casappslottimeformat FROM hospital ORDER BY ho_code").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray())
    End Sub

End Class
