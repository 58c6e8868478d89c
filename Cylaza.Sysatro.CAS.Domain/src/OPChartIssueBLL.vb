' Sends chart-issue calls to OPChartIssueDAL. Each method creates its own DAL instance, passes its
' arguments through untouched and returns the DAL's DataTable, String or Boolean. The class holds
' no fields, so calls share no state here.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Public Class OPChartIssueBLL
    Public Function GetOutlet(Filter As String) As DataTable
        Dim OPChartIssueDAL = New OPChartIssueDAL
        Return OPChartIssueDAL.GetOutlet(Filter)
    End Function
    Public Function GetPatient(ptno As String, hocode As String) As DataTable
        Dim OPChartIssueDAL = New OPChartIssueDAL
        Return OPChartIssueDAL.GetPatient(ptno, hocode)
    End Function
    ''' <summary>
    ''' Layear is typed Integer, so callers must convert a text year before calling, while hocode
    ''' goes through as given.
    ''' </summary>
    Public Function GetSlno(hocode As String, Layear As Integer) As String
        Dim OPChartIssueDAL = New OPChartIssueDAL
        Return OPChartIssueDAL.GetSlno(hocode, Layear)
    End Function

    Public Function GetChartDate() As String
        Dim OPChartIssueDAL = New OPChartIssueDAL
        Return OPChartIssueDAL.GetChartDate()
    End Function
    ''' <summary>
    ''' When mode is omitted, its empty-string default reaches the DAL unchanged, together with the
    ''' log DTO.
    ''' </summary>
    Public Function SaveChartIssue(OPChartIssueDto As OPChartIssueDto, _ApplogDTO As ApplogDto, Optional mode As String = "") As Boolean
        Dim OPChartIssueDAL = New OPChartIssueDAL
        Return OPChartIssueDAL.SaveChartIssue(OPChartIssueDto, _ApplogDTO, mode)
    End Function
    Public Function SearchchartIssue(_Filter As String) As DataTable
        Dim OPChartIssueDAL = New OPChartIssueDAL
        Return OPChartIssueDAL.SearchchartIssue(_Filter)
    End Function
    Public Function ChartIssueDetails(_Filter As String) As DataTable
        Dim OPChartIssueDAL = New OPChartIssueDAL
        Return OPChartIssueDAL.ChartIssueDetails(_Filter)
    End Function
End Class
