Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' LabPortalBLL: SaveLPUserDetails creates a referring hospital's lab-portal user (LABPORTALUSER,
''' number MAX+1); GetLPUsers lists it with its hospital; ValidateUser logs it in by name (any case)
''' and password, refusing a wrong password and an inactive user.
''' GetPendingproceduresDetails lists each sub test of a request's tests.
''' </summary>
Public Class LabPortalBLLTests

    Private Sub PutUser()
        TestDb.StartPage()
        TestDb.Empty("labportaluser", "multihospital", "refhosp")
        TestDb.Exec("INSERT INTO refhosp (rh_code, rhc_desc) VALUES ('RH1', 'CITY CLINIC')")
        TestDb.Exec("INSERT INTO multihospital (mh_code, mhc_lp_defuscode) VALUES ('01', 'LPUSR')")
        TestDb.Exec("INSERT INTO labportaluser (lpn_slno, lpc_name, lpc_password, lpn_active) VALUES (4, 'OLDLAB', 'old', 0)")
        Assert.True(New LabPortalBLL().SaveLPUserDetails(New LabPortalUserDto With {
            .LPC_Name = "CityLab", .LPC_password = "Secret9", .LPC_DisplayName = "CITY CLINIC LAB", .LPC_UserType = "ADM", .LPN_Active = 1,
            .RH_CODE = "RH1", .MhCode = "01", .US_CODE = "ADMN", .LPC_LABRESULT = "Y", .LPC_LABPRINT = "Y"}))
    End Sub

    <Fact>
    Public Sub CreatedUserIsListedAndCanLogIn()
        PutUser()

        Dim listed = New LabPortalBLL().GetLPUsers("5").Rows.Cast(Of DataRow).Single()
        Dim user = New LabPortalBLL().ValidateUser("CITYLAB", "secret9")

        Assert.Equal("CITY CLINIC LAB", listed("LPC_DISPLAYNAME"))
        Assert.Equal("Admin User", listed("LPC_USERTYPE"))
        Assert.Equal("CITY CLINIC", listed("RefHospitalName"))
        Assert.Equal(5, user.LPN_SLNO)
        Assert.Equal("RH1", user.RH_CODE)
        Assert.Equal("Y", user.LPC_LABRESULT)
        Assert.Equal("N", user.LPC_REPORTS)
        Assert.Equal("LPUSR", user.DefLPUserCode)
    End Sub

    <Fact>
    Public Sub WrongPasswordAndInactiveUserAreRefused()
        PutUser()

        Assert.Equal("Invalid Password", Assert.Throws(Of Exception)(Function() New LabPortalBLL().ValidateUser("citylab", "secret")).Message)
        Assert.Equal("Invalid User", Assert.Throws(Of Exception)(Function() New LabPortalBLL().ValidateUser("oldlab", "old")).Message)
    End Sub

    <Fact>
    Public Sub PendingRequestListsEachSubTestOfItsTests()
        TestDb.StartPage()
        TestDb.Empty("patprocdreqmst", "patprocdreqdet", "lpteststatus", "lpsamplecollection", "testgroup", "prodescription", "doctor", "refdoctor", "patient", "sampletype", "multihospital")
        TestDb.Exec("INSERT INTO patprocdreqmst (pr_slno, pt_no, do_code, prc_rhcode, prc_mhcode, prd_date) VALUES ('PR1', 'P1', 'D001', 'RH1', '01', '2024-05-02')")
        TestDb.Exec("INSERT INTO patprocdreqdet (pr_slno, prn_itemslno, pd_code, prn_qty) VALUES ('PR1', 1, 'CBC', 1), ('PR1', 2, 'GLU', 1)")
        TestDb.Exec("INSERT INTO testgroup (pd_code, tg_pdcode, tgn_no) VALUES ('CBC', 'WBC', 2), ('CBC', 'HB', 1)")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc) VALUES ('CBC', 'COMPLETE BLOOD COUNT'), ('HB', 'HAEMOGLOBIN'), ('WBC', 'WBC COUNT'), ('GLU', 'GLUCOSE')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR')")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname) VALUES ('P1', 'JOHN MATHEW')")

        Call New LabPortalBLL().GetPendingproceduresDetails("'PR1'", "01", "RH1")
        Dim pending = New LabPortalBLL().GetPendingproceduresDetails("'PR1'", "01", "RH1")

        Assert.Equal({"1 CBC HB", "1 CBC WBC", "2 GLU GLU"}, pending.Rows.Cast(Of DataRow).Select(Function(r) r("Itemslno") & " " & r("Procedurecode") & " " & r("TSC_PDCODESUB")).OrderBy(Function(x) x).ToArray())
        Assert.Equal(3, TestDb.Rows("SELECT * FROM lpteststatus").Rows.Count)
    End Sub

End Class
