' Sends chart-in lookups and saves to OPChartInDAL without adding logic of its own. Each method
' builds a fresh DAL object for that one call, passes its arguments through unchanged and returns
' the DAL's result as is. No state is kept between calls, so they can come in any order.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Public Class OPChartInBLL
    Public Function GetDate() As String
        Dim OPChartInDAL = New OPChartInDAL
        Return OPChartInDAL.GetDate()
    End Function
    Public Function GetPtName(ptno As String) As String
        Dim OPChartInDAL = New OPChartInDAL
        Return OPChartInDAL.GetPtName(ptno)
    End Function

    Public Function CheckPtno(ptno As String, hocode As String) As String
        Dim OPChartInDAL = New OPChartInDAL
        Return OPChartInDAL.CheckPtno(ptno, hocode)
    End Function
    Public Function GetChartoutDetails(ptno As String, hocode As String) As DataTable
        Dim OPChartInDAL = New OPChartInDAL
        Return OPChartInDAL.GetChartoutDetails(ptno, hocode)
    End Function
    ''' <summary>
    ''' Returns the DAL's Boolean directly, and the DTO is not checked at this layer.
    ''' </summary>
    Public Function SaveChartIssue(OPChartInDto As OPChartInDto) As Boolean
        Dim OPChartInDAL = New OPChartInDAL
        Return OPChartInDAL.SaveChartIssue(OPChartInDto)
    End Function
End Class
