' Forwards chart-in lookups and the chart-in save to MRDChartInDAL, returning strings, DataTables
' or a Boolean exactly as the DAL gives them. Every method builds a fresh DAL, so no state carries
' from one call to the next.
#Region "Import"


Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data

#End Region

Public Class MRDChartInBLL

#Region "Function Declaration"
#Region "Get Date"

    Function GetDate() As String

        Dim MRDChartInDAL As MRDChartInDAL = New MRDChartInDAL()

        Return MRDChartInDAL.GetDate()
    End Function
#End Region

#Region "Get Patient Name"

    Function GetPtName(ByVal ptno As String) As String
        Dim MRDChartInDAL As MRDChartInDAL = New MRDChartInDAL()

        Return MRDChartInDAL.GetPtName(ptno)
    End Function
#End Region

#Region "check Pt_no"

    ''' <summary>
    ''' Returns a String rather than a Boolean. The meaning of the returned text is defined by the
    ''' DAL.
    ''' </summary>
    Function CheckPtno(ByVal ptno As String, ByVal hocode As String) As String
        Dim MRDChartInDAL As MRDChartInDAL = New MRDChartInDAL()


        Return MRDChartInDAL.CheckPtno(ptno, hocode)
    End Function
#End Region

#Region "Get Chartout Details"

    Function GetChartoutDetails(ByVal ptno As String, ByVal hocode As String) As DataTable
        Dim MRDChartInDAL As MRDChartInDAL = New MRDChartInDAL()

        Return MRDChartInDAL.GetChartoutDetails(ptno, hocode)
    End Function
#End Region

#Region "Save Chart Issue Details"

    ''' <summary>
    ''' The list of MRDChartInDto rows is passed to the DAL as a single batch.
    ''' </summary>
    Public Function SaveChartIssue(ByVal OPChartInDto As List(Of MRDChartInDto)) As Boolean
        Dim MRDChartInDAL As MRDChartInDAL = New MRDChartInDAL()

        Return MRDChartInDAL.SaveChartIssue(OPChartInDto)
    End Function

#End Region
#Region "GetRack"
    Public Function GetRack() As DataTable

        Dim ChartInDAL As MRDChartInDAL = New MRDChartInDAL()

        Return ChartInDAL.GetRack()
    End Function

#End Region

#End Region


End Class
