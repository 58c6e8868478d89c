' Seeds one submenu row, two screens, one report and one user, then asks for the menu for module
' LL twice: once as an ordinary user and once as the supervisor. The user's result is checked for
' the items it is limited to and the columns the report row carries. The supervisor's result is
' checked for the full list.
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' LaundryMenuBLL.GetUserMenuData: the laundry module's menu, screens and reports in group and
''' menu order; an ordinary user gets only the items the user's group has rights on, the
''' supervisor gets them all.
''' </summary>
Public Class LaundryMenuBLLTests

    <Fact>
    Public Sub UserSeesTheMenuItemsOfItsGroupAndTheSupervisorAll()
        TestDb.StartPage()
        ' Clears every table the menu query reads, so rows left by other tests cannot change which
        ' items come back or their order.
        TestDb.Empty("webmenu", "submenu", "webrights", "users", "mmreports", "mmdynmodule")
        TestDb.Exec("INSERT INTO submenu (cmodule, nmain_menu, submenu_name, entry_report, nmenu_order) VALUES ('LL', '1', 'TRANSACTIONS', 'E', 1), ('LL', '2', 'REPORTS', 'E', 2)")
        TestDb.Exec("INSERT INTO webmenu (cmodule, nmain_menu, nsubmenu_id, nsubmenu_name, cmenu_url, nmenu_order) VALUES " &
                    "('LL', '1', '11', 'ISSUE / RECEIPT', 'IssueReceipt.aspx', 1), ('LL', '1', '12', 'DAMAGE ENTRY', 'Damage.aspx', 2)")
        ' Links module code M9 to the short name LL; mmreports rows are keyed by modl_code, so
        ' this is what puts the report under module LL.
        TestDb.Exec("INSERT INTO mmdynmodule (modl_code, sht_name) VALUES ('M9', 'LL')")
        TestDb.Exec("INSERT INTO mmreports (modl_code, nmain_menu, rpt_name, rpt_subid, rpt_order, rpt_code) VALUES ('M9', '2', 'STOCK REPORT', '21', 1, 501)")
        TestDb.Exec("INSERT INTO users (us_code, usc_name, grp_key) VALUES ('U1', 'LAUNDRY CLERK', 5)")
        ' Group 5 holds rights on screen 11 and on report sub-id 21, while screen 12 is granted
        ' only to group 6. The clerk is in group 5, so DAMAGE ENTRY must be left out of the
        ' clerk's menu.
        TestDb.Exec("INSERT INTO webrights (cmodule, nsubmenu_id, grp_key) VALUES ('LL', '11', 5), ('LL', '21', 5), ('LL', '12', 6)")

        Dim clerk As DataTable = New LaundryMenuBLL().GetUserMenuData("U1", "LAUNDRY CLERK", "LL")
        ' The supervisor name is passed in lower case with a trailing space, and the code SUP has
        ' no users row, yet the test expects every item back.
        Dim supervisor As DataTable = New LaundryMenuBLL().GetUserMenuData("SUP", "supervisor ", "LL")

        Assert.Equal({"ISSUE / RECEIPT", "STOCK REPORT"}, clerk.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("MenuName"))).ToArray())
        ' The report row gets a fixed report-form URL rather than one from webmenu, and its
        ' rpt_code is returned as ReportCode.
        Assert.Equal("../Laundry/Reports/ReportForm.aspx", clerk.Rows(1)("MenuURL"))
        Assert.Equal(501D, CDec(clerk.Rows(1)("ReportCode")))
        Assert.Equal({"ISSUE / RECEIPT", "DAMAGE ENTRY", "STOCK REPORT"}, supervisor.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("MenuName"))).ToArray())
    End Sub

End Class
