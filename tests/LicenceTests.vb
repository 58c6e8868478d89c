Imports Cylaza.Sysatro.CAS.Domain
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports Xunit

''' <summary>
''' AppLicenseBLL.GetLicenseInfo: the licence row is decrypted with the server's id and must read
''' "SYSATRO|company|start|end|mode|modules" with an end date not yet passed. No licence that
''' passes is made here: each row below is one the check must refuse.
''' </summary>
Public Class LicenceTests

    Private Const ServerUID As String = "SRV1"

    Private Sub PutLicence(ByVal text As String, ByVal key As String)
        TestDb.Empty("application_license")
        TestDb.Exec("INSERT INTO application_license (licensekey, nactive) VALUES ($1, 1)", New ClassDbFunctions().GetEncriptData(text, key))
    End Sub

    <Fact>
    Public Sub ExpiredLicenceIsReadButRefused()
        TestDb.StartPage()
        PutLicence("SYSATRO|CITY HOSPITAL|01/01/2020|31/12/2020|DEMO|OP,IP", ServerUID)

        Dim licence = New AppLicenseBLL().GetLicenseInfo(ServerUID)

        Assert.Equal("CITY HOSPITAL", licence.CompanyInfo)
        Assert.Equal(New Date(2020, 12, 31), licence.LicenseEndDate)
        Assert.True(licence.DemoMode)
        Assert.False(licence.IsValid)
    End Sub

    <Fact>
    Public Sub NoLicenceRowIsRefused()
        TestDb.StartPage()
        TestDb.Empty("application_license")

        Assert.False(New AppLicenseBLL().GetLicenseInfo(ServerUID).IsValid)
    End Sub

    <Fact>
    Public Sub RowOfAnotherServerDoesNotDecryptAndIsRefused()
        TestDb.StartPage()
        PutLicence("SYSATRO|CITY HOSPITAL|01/01/2020|31/12/2099|FULL|OP,IP", "OTHER-SERVER")

        Dim licence = New AppLicenseBLL().GetLicenseInfo(ServerUID)

        Assert.False(licence.IsValid)
        Assert.Equal("", licence.CompanyInfo)
    End Sub

End Class
