' Takes one department page through the whole lifecycle of its mandatory checklists on a single
' MandatoryPageParameterSettingBLL instance. Two checklists are set for page 'OPDESK' in
' department 'MED' and the first is switched off by its serial. The test then checks the lists by
' page and by department and the per-submenu check. Finally it removes everything for the page at
' once.
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' MandatoryPageParameterSettingBLL: checklists are set as mandatory for a department's page
''' (DEPTDYNMANDAT, next serial, active), listed, switched off by serial and removed per page.
''' </summary>
Public Class MandatoryPageParameterSettingBLLTests

    <Fact>
    Public Sub ChecklistsAreSetListedSwitchedAndRemoved()
        TestDb.StartPage()
        TestDb.Empty("deptdynmandat", "checklistmaster", "webmenu", "submenu")
        TestDb.Exec("INSERT INTO checklistmaster (ck_code, ckl_name) VALUES ('CK1', 'CONSENT FORM'), ('CK2', 'ALLERGY CHECK')")
        TestDb.Exec("INSERT INTO submenu (cmodule, nmain_menu, submenu_name) VALUES ('WE', '3', 'CONSULTATION')")
        ' The webmenu row links the page id 'OPDESK' to submenu id '31' and its label 'DOCTOR
        ' DESK'; the submenu row shares its module and main menu.
        TestDb.Exec("INSERT INTO webmenu (cmodule, nmain_menu, nsubmenu_id, nsubmenu_name, cmenu_uniqueid) VALUES ('WE', '3', '31', 'DOCTOR DESK', 'OPDESK')")
        Dim bll As New MandatoryPageParameterSettingBLL()
        Dim first As New MandatoryPageParameterSettingDto With {.DdcCkCode = "CK1", .DdcDpCode = "MED", .DdcType = "OPDESK"}

        ' InsertNewMandatoryPageLock writes the new serial back into the DTO it was given, so
        ' first.DdnSlNo can be read after the insert; the first row gets '001'.
        Assert.True(bll.InsertNewMandatoryPageLock(first))
        Assert.True(bll.InsertNewMandatoryPageLock(New MandatoryPageParameterSettingDto With {.DdcCkCode = "CK2", .DdcDpCode = "MED", .DdcType = "OPDESK"}))
        Assert.Equal("001", first.DdnSlNo)
        first.DdcStatus = "N"
        ' DdcStatus is set to 'N' on that same DTO, so ChangeMandatoryPageLockstate switches off
        ' serial 001 only.
        Assert.True(bll.ChangeMandatoryPageLockstate(first))

        Dim listed As DataTable = bll.GetListOfPageSetAsMandatory("OPDESK", "MED")
        ' Rows come back by checklist name, so ALLERGY CHECK (serial 2, still 'Y') comes before
        ' CONSENT FORM (switched to 'N').
        Assert.Equal({"ALLERGY CHECK", "CONSENT FORM"}, listed.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("ChkLstMenuName"))).ToArray())
        Assert.Equal({"Y", "N"}, listed.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("MandatoryStatus"))).ToArray())
        Assert.Equal(2D, CDec(listed.Rows(0)("ddnSlno")))
        Dim pages As DataTable = bll.GetMandatoryPageListByDept("MED")
        Assert.Equal(1, pages.Rows.Count)
        Assert.Equal("DOCTOR DESK", pages.Rows(0)("PageLabel"))
        ' The module is reported as 'OP' even though the seeded cmodule is 'WE'.
        Assert.Equal("OP", pages.Rows(0)("SModule"))
        ' The check takes the submenu id '31' rather than 'OPDESK' and is specific to the
        ' department: 'SURG' has nothing set.
        Assert.True(bll.CheckIfMandatoryParameterSet("31", "MED", "CK2"))
        Assert.False(bll.CheckIfMandatoryParameterSet("31", "SURG", "CK2"))

        ' Only the department and the page are given, and both checklist rows are removed, leaving
        ' the table empty.
        Assert.True(bll.DelMandatoryPageLock(New MandatoryPageParameterSettingDto With {.DdcDpCode = "MED", .DdcType = "OPDESK"}))
        Assert.Equal(0L, TestDb.Rows("SELECT count(*) FROM deptdynmandat").Rows(0)(0))
    End Sub

End Class
