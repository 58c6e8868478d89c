Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' MenuBLL.GetUserMenuData: a module's entry menus (WEBMENU under its SUBMENU group, [MISURL] in the
''' URL replaced by the hospital's path) and its dynamic reports; a user gets only the entries his
''' group has rights to, the supervisor every entry.
''' </summary>
Public Class MenuBLLTests

    <Fact>
    Public Sub UserSeesTheMenusOfHisGroup()
        TestDb.StartPage()
        TestDb.Empty("hospital", "webmenu", "submenu", "webrights", "users", "userclinics", "mmreports", "mmdynmodule")
        TestDb.Exec("INSERT INTO hospital (hoc_name, hoc_centralhospital, hoc_hmsspath) VALUES ('GENERAL HOSPITAL', 'N', 'http://mis')")
        TestDb.Exec("INSERT INTO users (us_code, usc_name, grp_key) VALUES ('NURSE1', 'ANNA', 2)")
        TestDb.Exec("INSERT INTO submenu (cmodule, nmain_menu, submenu_name, entry_report, nmenu_order) VALUES ('WP', '1', 'PATIENT', 'E', 1), ('WP', '2', 'REPORTS', 'R', 2)")
        TestDb.Exec("INSERT INTO webmenu (cmodule, nmain_menu, nsubmenu_id, nsubmenu_name, cmenu_url, nmenu_order, cmenu_uniqueid) VALUES " &
                    "('WP', '1', '11', 'REGISTRATION', '[MISURL]/Reg.aspx', 2, 'REG'), ('WP', '1', '12', 'VISIT', 'Visit.aspx', 1, 'VIS'), ('WP', '2', '21', 'DAILY LIST', 'List.aspx', 1, 'LST')")
        TestDb.Exec("INSERT INTO webrights (cmodule, nsubmenu_id, grp_key) VALUES ('WP', '11', 2), ('WP', '12', 3)")

        Dim menus As DataTable = New MenuBLL().GetUserMenuData("01", "NURSE1", "ANNA", "WP")

        Assert.Equal({"REGISTRATION"}, menus.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("MENUNAME"))).ToArray())
        Assert.Equal("http://mis/Reg.aspx", menus.Rows(0)("MENUURL"))
        Assert.Equal("PATIENT", menus.Rows(0)("MENUGROUP"))
        Assert.Equal("REG", menus.Rows(0)("CMENU_UNIQUEID"))
        Dim all As DataTable = New MenuBLL().GetUserMenuData("01", "SUP", "SUPERVISOR", "WP")
        Assert.Equal({"VISIT", "REGISTRATION"}, all.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("MENUNAME"))).ToArray())
    End Sub

End Class
