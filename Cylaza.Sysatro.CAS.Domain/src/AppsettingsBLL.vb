' Reads configuration values for callers by creating a fresh AppSettings object on each call and
' returning its result unchanged; the class keeps no fields, so the getters share no state and
' need no call order.
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Public Class AppsettingsBLL

   Public Function GetDocumentFileTypes() As String
      Dim oAppSettings As New AppSettings()
      Return oAppSettings.GetDocumentFileTypes()
   End Function

   Public Function GetVideoFileTypes() As String
      Dim oAppSettings As New AppSettings()
      Return oAppSettings.GetVideoFileTypes()
   End Function

   Public Function GetImageFileTypes() As String
      Dim oAppSettings As New AppSettings()
      Return oAppSettings.GetImageFileTypes()
   End Function

   ''' <summary>
   ''' The limit arrives as an Integer with no range check or unit conversion here.
   ''' </summary>
   Public Function GetMaxRequestLength() As Integer
      Dim oAppSettings As New AppSettings()
      Return oAppSettings.GetMaxRequestLength()
   End Function

   Public Function GetHouseKeepingOutletCode() As String
      Dim oAppSettings As New AppSettings()
      Return oAppSettings.GetHouseKeepingOutletCode()
   End Function

   Public Function IsSysatroPACSEnabled() As Boolean
      Dim oAppSettings As New AppSettings()
      Return oAppSettings.IsSysatroPACSEnabled()
   End Function

End Class
