' Passes user menu and module lookups straight to a new LaundryMenuDAL on each call and returns
' its DataTable unchanged.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Public Class LaundryMenuBLL

    ''' <summary>
    ''' When ReportType is omitted, the DAL receives the character "E".
    ''' </summary>
    Public Function GetUserMenuData(UserId As String, UserName As String, sModule As String, Optional ReportType As Char = "E"c) As DataTable

        Dim objLaundryMenuDAL As New LaundryMenuDAL()
        Return (objLaundryMenuDAL.GetUserMenuData(UserId, UserName, sModule, ReportType))

    End Function

    Public Function GetUserModules(UserId As String, UserName As String) As DataTable

        Dim objLaundryMenuDAL As New LaundryMenuDAL()
        Return (objLaundryMenuDAL.GetUserModules(UserId, UserName))

    End Function

End Class
