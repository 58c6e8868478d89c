' Adds automation-template and spreadsheet reading operations to CollectionBLL. Each is a single
' pass-through call on a freshly created CollectionDAL.
Imports System
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Partial Public Class CollectionBLL

    Public Function SaveAutomationTemplate(ByVal sCuCode As String, ByVal _templateDtolist As List(Of AutomationTemplateDto)) As Boolean
        Return New CollectionDAL().SaveAutomationTemplate(sCuCode, _templateDtolist)
    End Function

    Public Function GetTableColumnName(ByVal sTable As String, ByVal sWord As String) As DataTable
        Return New CollectionDAL().GetTableColumnName(sTable, sWord)
    End Function
    Public Function LoadAutomationTemplate(ByVal sCuCode As String) As DataTable
        Return New CollectionDAL().LoadAutomationTemplate(sCuCode)
    End Function

    Public Function GetSheetData(ByVal Filename As String, ByVal FileType As String, ByVal SheetName As String, Optional ByVal sFilter As String = "") As DataTable
        ' FileName, FileType and SheetName are forwarded as given, and sFilter defaults to an
        ' empty string.
        Return New CollectionDAL().GetSheetData(Filename, FileType, SheetName, sFilter)
    End Function
    Public Function GetSheetName(ByVal Filename As String, ByVal FileType As String) As DataTable
        Return New CollectionDAL().GetSheetName(Filename, FileType)
    End Function

End Class
