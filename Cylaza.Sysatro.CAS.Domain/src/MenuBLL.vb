''' <summary>
''' Builds menu and module data for a user by forwarding each request to a new SqlDataLayer.MenuDAL
''' instance and returning its result unchanged. GetUserMenuData and GetEMRUserMenuData share their
''' first six parameters, and the EMR version adds menu name, type and department filters. Defaults
''' declared here are always passed on explicitly: ReportType "E", menuOrder "C", and empty strings
''' elsewhere. GetMenuFromUniqId is the one method whose data-layer counterpart has a different
''' name, GetMenuDetails. GetEnableUserSettingsParam returns a String rather than a table. No state
''' is kept between calls, so the methods can be called in any order.
''' </summary>
Public Class MenuBLL

    Public Function GetUserMenuData(ByVal HoCode As String, ByVal UserId As String, _
                                    ByVal UserName As String, ByVal sModule As String, _
                                     Optional ByVal ReportType As String = "E", _
                                     Optional ByVal MenuType As String = "") As DataTable
        Dim objMenuDal As New SqlDataLayer.MenuDAL
        Return objMenuDal.GetUserMenuData(HoCode, UserId, UserName, sModule, ReportType, MenuType)
    End Function

    Public Function GetEnableUserSettingsParam(ByVal HoCode As String) As String
        Dim objMenuDal As New SqlDataLayer.MenuDAL
        Return objMenuDal.GetEnableUserSettingsParam(HoCode)
    End Function

    Public Function GetUserModules(ByVal HospitalCode As String, ByVal UserId As String, _
                                     ByVal UserName As String) As DataTable
        Dim objMenuDal As New SqlDataLayer.MenuDAL
        Return objMenuDal.GetUserModules(HospitalCode, UserId, UserName)
    End Function

    Public Function GetModuleName(Optional ByVal ModuleCode As String = "") As DataTable
        Dim objMenuDal As New SqlDataLayer.MenuDAL
        Return objMenuDal.GetModuleName(ModuleCode)
    End Function

    Public Function GetEmrMenu(ByVal UserId As String, ByVal UserName As String, Optional ByVal menuOrder As String = "C") As DataTable
        Dim objMenuDal As New SqlDataLayer.MenuDAL
        Return objMenuDal.GetEmrMenu(UserId, UserName, menuOrder)
    End Function

    Public Function GetMenuFromUniqId(ByVal uniqueId As String, Optional ByVal sModule As String = "") As DataTable
        Dim objMenuDal As New SqlDataLayer.MenuDAL
        Return objMenuDal.GetMenuDetails(uniqueId, sModule)
    End Function

    Public Function GetAllSubMenu(ByVal _MoCode As String, Optional ByVal _MenuType As String = "") As DataTable
        Dim objMenuDal As New SqlDataLayer.MenuDAL
        Return objMenuDal.GetAllSubMenu(_MoCode, _MenuType)
    End Function
    Public Function GetEMRUserMenuData(ByVal HoCode As String, ByVal UserId As String, _
                                   ByVal UserName As String, ByVal sModule As String, _
                                    Optional ByVal ReportType As String = "E", _
                                    Optional ByVal MenuType As String = "", _
                                    Optional ByVal MenuName As String = "", _
                                    Optional ByVal EdnType As String = "", _
                                    Optional ByVal DpCode As String = "") As DataTable
        Dim objMenuDal As New SqlDataLayer.MenuDAL
        Return objMenuDal.GetEMRUserMenuData(HoCode, UserId, UserName, sModule, ReportType, MenuType, MenuName, EdnType, DpCode)
    End Function

End Class
