' Runs the mobile app settings class against apptoken, mobappsettings and the user and hospital
' tables. User tokens are stored and removed for an app id and a user. The third argument of
' VerifyAppToken picks whether the token is checked as a user's token or as the app's own key from
' mobappsettings.
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' MobAppSettingsBLL: a user's token for a mobile app is stored (APPTOKEN) and then verifies;
''' removed, it verifies no more; an app token verifies against MOBAPPSETTINGS.
''' GetHospitalList gives a user's hospitals, the default one first.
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
        ' Spaces around the token are ignored.
        Assert.True(bll.VerifyAppToken("DoctorApp", " TOK-123 ", "UserToken"))
        ' A stored user token only verifies for the app it was stored under.
        Assert.False(bll.VerifyAppToken("PatientApp", "TOK-123", "UserToken"))
        Assert.True(bll.VerifyAppToken("DoctorApp", "APP-KEY-1", "AppToken"))
        ' A user token is not accepted as the app's key.
        Assert.False(bll.VerifyAppToken("DoctorApp", "TOK-123", "AppToken"))

        Assert.True(bll.RemoveUserToken("DoctorApp", "TOK-123", "D001"))
        ' After removal, the same token no longer verifies.
        Assert.False(bll.VerifyAppToken("DoctorApp", "TOK-123", "UserToken"))
    End Sub

    <Fact>
    Public Sub UsersHospitalsComeDefaultFirstThenByName()
        TestDb.StartPage()
        TestDb.Empty("multihospital", "userclinics", "users")
        TestDb.Exec("INSERT INTO multihospital (mh_code, mhc_desc, mhc_status) VALUES ('01', 'CITY', 'Y'), ('02', 'ZEN', NULL), ('03', 'ALPHA', 'Y'), ('04', 'BETA', 'N')")
        TestDb.Exec("INSERT INTO userclinics (us_code, mh_code) VALUES ('U1', '01'), ('U1', '02'), ('U1', '03'), ('U1', '04')")
        TestDb.Exec("INSERT INTO users (us_code, usc_default_mhcode) VALUES ('U1', '02')")

        ' With 2 passed, only two rows come back: the default 02 first even though its status is
        ' NULL, then 03, which comes first by name among the rest.
        Dim hospitals As DataTable = New MobAppSettingsBLL().GetHospitalList("U1", "", 2)

        Assert.Equal({"02", "03"}, hospitals.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("MH_CODE"))).ToArray())
        Assert.Equal({"Y", "N"}, hospitals.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("DefaultHospital"))).ToArray())
    End Sub

End Class
