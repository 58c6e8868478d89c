' Checks that the patient app settings live in a single MOBAPPSETTINGS row. The first save creates
' that row and a later save rewrites it. The tests also check that flags the dto leaves unset come
' back with defaults. Each test starts from an emptied table.
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' PatientAppBLL.SavePatientAppSettings keeps the patient mobile app's settings in the one
''' MOBAPPSETTINGS row of 'PatientApp' (created on the first save, rewritten after);
''' GetPatientAppSettings reads it back with defaults for unset flags.
''' </summary>
Public Class PatientAppBLLTests

    ''' <summary>
    ''' Only the day limit and the password hint vary between calls. The token is padded with spaces
    ''' to show that the save trims it.
    ''' </summary>
    Private Function Settings(ByVal days As Integer, ByVal hint As String) As PatientAppSettingsDto
        Return New PatientAppSettingsDto With {
            .Apptoken = " TOKEN-1 ", .MessageUrl = "https://sms.example/send", .DateLimit = days, .EnableAppointments = "Y",
            .PasswordHint = hint, .CallcenterEmail = "care@hospital.example", .HospitalAddress = "MG ROAD", .AboutDescription = "GENERAL HOSPITAL",
            .Website = "https://hospital.example", .TermsnConditions = "", .PolicyLink = "", .OtptextFormat = "OTP {0}", .AppoinmentHint = "",
            .LoginScreenLbl1 = "", .LoginScreenLbl2 = "", .LoginScreenLbl3 = "", .FtpfilespublicUrl = "", .TokenTracking = "", .EmergencyLbl = "",
            .FeedbackSlNo = "3", .HostUrl = "https://app.hospital.example"}
    End Function

    <Fact>
    Public Sub SettingsAreCreatedThenRewrittenInTheOneRow()
        TestDb.StartPage()
        TestDb.Empty("mobappsettings")

        ' Two saves on an empty table should leave one row, the second carrying day limit 30 and
        ' hint "BIRTH CITY".
        Dim created = New PatientAppBLL().SavePatientAppSettings(Settings(90, "FIRST PET"))
        Dim rewritten = New PatientAppBLL().SavePatientAppSettings(Settings(30, "BIRTH CITY"))
        Dim found As DataTable = New PatientAppBLL().GetPatientAppSettings()

        Assert.True(created)
        Assert.True(rewritten)
        Assert.Equal(1, found.Rows.Count)
        ' " TOKEN-1 " is stored trimmed to "TOKEN-1".
        Assert.Equal("TOKEN-1", found.Rows(0)("MSC_APPTOKEN"))
        Assert.Equal(30D, CDec(found.Rows(0)("MSN_DATELIMIT")))
        Assert.Equal("BIRTH CITY", found.Rows(0)("MSC_PASSWORDHINT"))
        Assert.Equal("Y", found.Rows(0)("MSC_APPOINMENTENABLED"))
        ' The dto never sets the PACS flag or a country code, yet they read back as "N" and "091".
        Assert.Equal("N", found.Rows(0)("MSC_PACSENABLED"))
        Assert.Equal("091", found.Rows(0)("MSC_DEFAULTCOUNTRYCODE"))
        Assert.Equal("https://app.hospital.example", found.Rows(0)("MSC_HOSTURL"))
        ' The login type is read straight from the table, so "phoneAuth" is written by the save
        ' and not only filled in on read.
        Assert.Equal("phoneAuth", TestDb.Rows("SELECT msc_applogintype FROM mobappsettings").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub ImmunizationIsKeptFromTheFirstSave()
        TestDb.StartPage()
        TestDb.Empty("mobappsettings")
        Dim first = Settings(90, "FIRST PET")
        ' Only this dto sets Immunization. A single save followed by a read shows the flag is
        ' written when the row is created.
        first.Immunization = "Y"

        Assert.True(New PatientAppBLL().SavePatientAppSettings(first))
        Assert.Equal("Y", New PatientAppBLL().GetPatientAppSettings().Rows(0)("MSC_IMMUNIZATIONENABLED"))
    End Sub

End Class
