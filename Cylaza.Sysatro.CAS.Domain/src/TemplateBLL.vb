' Saves, lists, logs and inactivates templates through TemplateDAL, creating a new one per call.
' The Integer results of saving and inactivating come straight from the DAL.
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Public Class TemplateBLL
    Public Function SaveTemplate(ByVal _TemplatetDto As TemplateDto) As Integer
        Dim otemplateDAL As New TemplateDAL
        Return otemplateDAL.SaveTemplate(_TemplatetDto)
    End Function
    ''' <summary>
    ''' With every default in place, the DAL receives an empty filter, an empty doctor code and
    ''' template type 0.
    ''' </summary>
    Public Function FillTemplates(Optional ByVal sFilterConditions As String = "", Optional ByVal sDoCode As String = "", Optional TemplateType As Integer = 0) As DataTable
        Dim otemplateDAL As New TemplateDAL
        Return otemplateDAL.FillTemplates(sFilterConditions, sDoCode, TemplateType)
    End Function
    ''' <summary>
    ''' As with any optional Date set to Nothing, omitted dates arrive as Date.MinValue.
    ''' </summary>
    Public Function GetTemplateLog(ByVal _TemplId As String, Optional ByVal _LogId As String = "", Optional ByVal _FromDate As Date = Nothing, Optional ByVal _ToDate As Date = Nothing) As DataTable
        Dim otemplateDAL As New TemplateDAL
        Return otemplateDAL.GetTemplateLog(_TemplId, _LogId, _FromDate, _ToDate)
    End Function
    Public Function InactivateTemplate(ByVal _TemplateDto As TemplateDto) As Integer
        Dim otemplateDAL As New TemplateDAL
        Return otemplateDAL.InactivateTemplate(_TemplateDto)
    End Function
End Class
