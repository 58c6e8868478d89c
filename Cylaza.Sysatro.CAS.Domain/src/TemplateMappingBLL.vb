' Forwards template mapping saves and lookups to SqlDataLayer.TemplateMappingDAL, with a new DAL
' for each call. Save passes a list of templates, the mapping DTO and a caller tag together, so
' the DAL sees all three in one call.
Imports System.Data
Imports System.Data.OracleClient
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Public Class TemplateMappingBLL

    ''' <summary>
    ''' callfrom is not examined here. It is passed on so the DAL can act on it, and the Boolean
    ''' result is the DAL's own.
    ''' </summary>
    Public Function Save(ByVal _templateMap As List(Of TemplateListDto), ByVal _mapdto As TemplateMapingDto, ByVal callfrom As String) As Boolean
        Dim _tempDAL As New SqlDataLayer.TemplateMappingDAL()
        Return _tempDAL.Save(_templateMap, _mapdto, callfrom)
    End Function

    ''' <summary>
    ''' sFilter defaults to an empty string. _from and Type are required and are passed through as
    ''' given.
    ''' </summary>
    Public Function Get_templatetypes(ByVal _from As String, ByVal Type As String, Optional ByVal sFilter As String = "") As DataTable
        Dim _tempDAL As New SqlDataLayer.TemplateMappingDAL()

        Return _tempDAL.Get_templatetypes(_from, Type, sFilter)
    End Function
    Public Function Get_templatetforMapping(ByVal temptype As String, ByVal type As String, ByVal docode As String) As DataTable
        Dim _tempDAL As New SqlDataLayer.TemplateMappingDAL()

        Return _tempDAL.Get_templatetforMapping(temptype, type, docode)
    End Function
    Public Function GetDocMapforCopy(ByVal docode As String) As DataTable
        Dim _tempDAL As New SqlDataLayer.TemplateMappingDAL()

        Return _tempDAL.GetDocMapforCopy(docode)
    End Function

    Public Function LoadTemplate(ByVal type As String, ByVal docode As String) As DataTable
        Dim _tempDAL As New SqlDataLayer.TemplateMappingDAL()

        Return _tempDAL.LoadTemplate(type, docode)
    End Function
End Class
