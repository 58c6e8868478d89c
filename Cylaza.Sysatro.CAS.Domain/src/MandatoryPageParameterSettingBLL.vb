' Routes mandatory page settings and checklist validation to MandatoryPageParameterSettingDAL.
' Each function makes a new DAL object, passes its arguments through unchanged and returns the DAL
' result. No state is kept here, so inserting, changing and deleting a page lock can be called in
' any order, and any existence or duplicate handling happens in the DAL. The lock-changing calls
' all take a MandatoryPageParameterSettingDto and report success as a Boolean.
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports Cylaza.Sysatro.CAS.Core

Public Class MandatoryPageParameterSettingBLL

    Public Function GetMandatoryPageListByDept(ByVal _DeptCode As String) As DataTable
        Dim objMandatoryPageParameterSettingDAL As New MandatoryPageParameterSettingDAL()
        Return objMandatoryPageParameterSettingDAL.GetMandatoryPageListByDept(_DeptCode)
    End Function

    Public Function GetListOfPageSetAsMandatory(ByVal _MenuUniqId As String, ByVal _DeptCode As String)
        ' No return type is declared, so the DAL's result reaches callers typed as Object, and
        ' they must cast it to what they expect.
        Dim objMandatoryPageParameterSettingDAL As New MandatoryPageParameterSettingDAL()
        Return objMandatoryPageParameterSettingDAL.GetListOfPageSetAsMandatory(_MenuUniqId, _DeptCode)
    End Function


    Public Function GetSubMenuList(ByVal _Module As String, Optional ByVal _Word As String = "") As DataTable
        ' _Word is optional; when left out, the DAL receives an empty string.
        Dim objMandatoryPageParameterSettingDAL As New MandatoryPageParameterSettingDAL()
        Return objMandatoryPageParameterSettingDAL.GetSubMenuList(_Module, _Word)
    End Function

    Public Function GetWebMenuList(ByVal _Module As String, ByVal _SubMenuId As String, Optional ByVal _word As String = "") As DataTable
        ' The same optional-word rule as GetSubMenuList applies, with _SubMenuId also narrowing
        ' the request.
        Dim objMandatoryPageParameterSettingDAL As New MandatoryPageParameterSettingDAL()
        Return objMandatoryPageParameterSettingDAL.GetWebMenuList(_Module, _SubMenuId, _word)
    End Function

    Public Function InsertNewMandatoryPageLock(ByVal MandatorySettDto As MandatoryPageParameterSettingDto) As Boolean
        Dim objMandatoryPageParameterSettingDAL As New MandatoryPageParameterSettingDAL()
        Return objMandatoryPageParameterSettingDAL.InsertNewMandatoryPageLock(MandatorySettDto)
    End Function

    Public Function ChangeMandatoryPageLockstate(ByVal MandatorySettDto As MandatoryPageParameterSettingDto) As Boolean
        ' Takes the same DTO type as insert and delete, so the fields the DAL reads from it decide
        ' which lock changes state.
        Dim objMandatoryPageParameterSettingDAL As New MandatoryPageParameterSettingDAL()
        Return objMandatoryPageParameterSettingDAL.ChangeMandatoryPageLockstate(MandatorySettDto)
    End Function

    Public Function DelMandatoryPageLock(ByVal MandatorySettDto As MandatoryPageParameterSettingDto) As Boolean
        Dim objMandatoryPageParameterSettingDAL As New MandatoryPageParameterSettingDAL()
        Return objMandatoryPageParameterSettingDAL.DelMandatoryPageLock(MandatorySettDto)
    End Function

    Public Function CheckIfMandatoryParameterSet(ByVal _MenuIdFor As String, ByVal DeptId As String, ByVal _MenuIdTo As String) As Boolean

        Dim objMandatoryPageParameterSettingDAL As New MandatoryPageParameterSettingDAL()
        Return (objMandatoryPageParameterSettingDAL.CheckIfMandatoryParameterSet(_MenuIdFor, DeptId, _MenuIdTo))

    End Function

    Public Function GetUniqueMenuId(ByVal _MenuId As String) As String

        ' Maps a menu id to its unique id through the DAL and returns the String as received.
        Dim objMandatoryPageParameterSettingDAL As New MandatoryPageParameterSettingDAL()
        Return (objMandatoryPageParameterSettingDAL.GetUniqueMenuId(_MenuId))

    End Function

    Public Function ValidateViaCheckList(IpVscNo As String, doCode As String, PgMenuId As String,
                                         OpIp As String) As String
        ' The String result is returned without interpretation, so callers read the validation
        ' outcome from the text the DAL produces.
        Dim objMandatoryPageParameterSettingDAL As New MandatoryPageParameterSettingDAL()
        Return (objMandatoryPageParameterSettingDAL.ValidateViaCheckList(IpVscNo, doCode, PgMenuId, OpIp))
    End Function

    Public Function GetCheckListMastList(ByVal _Word As String)
        ' Like GetListOfPageSetAsMandatory, this function declares no return type, so callers
        ' receive an Object.
        Dim objMandatoryPageParameterSettingDAL As New MandatoryPageParameterSettingDAL()
        Return objMandatoryPageParameterSettingDAL.GetCheckListMastList(_Word)
    End Function

    Public Function ValidateMandatoryPages(ByVal ckCode As String, ByVal ipOpNo As String, ByVal OpIp As String) As Boolean
        ' ckCode, ipOpNo and OpIp are forwarded in that order, and the Boolean result comes
        ' straight from the DAL.
        Dim objMandatoryPageParameterSettingDAL As New MandatoryPageParameterSettingDAL()
        Return objMandatoryPageParameterSettingDAL.ValidateMandatoryPages(ckCode, ipOpNo, OpIp)
    End Function

End Class
