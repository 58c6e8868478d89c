Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' MobAppSettingsBLL: a user's token for a mobile app is stored (APPTOKEN) and then verifies;
''' removed, it verifies no more; an app token verifies against MOBAPPSETTINGS.
''' </summary>
Public Class MobAppSettingsBLLTests

    <Fact>
    Public Sub UserTokenIsStoredVerifiedAndRemoved()
        TestDb.StartPage()
        TestDb.Empty("apptoken", "mobappsettings")
        TestDb.Exec("INSERT INTO mobappsettings (msc_appid, msc_apptoken) VALUES ('DoctorApp', 'APP-KEY-1')")
        Dim bll As New MobAppSettingsBLL()

        Assert.True(bll.InsertAppToken("DoctorApp", "TOK-123", "D001"))
        Assert.Equal("D001", TestDb.Rows("SELECT apc_uscode FROM apptoken WHERE apc_token = 'TOK-123'").Rows(0)(0))
        Assert.True(bll.VerifyAppToken("DoctorApp", " TOK-123 ", "UserToken"))
        Assert.False(bll.VerifyAppToken("PatientApp", "TOK-123", "UserToken"))
        Assert.True(bll.VerifyAppToken("DoctorApp", "APP-KEY-1", "AppToken"))
        Assert.False(bll.VerifyAppToken("DoctorApp", "TOK-123", "AppToken"))

        Assert.True(bll.RemoveUserToken("DoctorApp", "TOK-123", "D001"))
        Assert.False(bll.VerifyAppToken("DoctorApp", "TOK-123", "UserToken"))
    End Sub

End Class
