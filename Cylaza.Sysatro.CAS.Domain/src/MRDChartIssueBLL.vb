' Forwards chart-issue lookups, searches and the issue save to MRDChartIssueDAL, returning
' DataTables, strings or a Boolean exactly as the DAL gives them. Every method creates its own DAL
' instance, so nothing is shared between calls. Several methods accept a filter string that is
' handed to the DAL as is; how it is applied is decided there.
#Region "Import"

Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data

#End Region

Public Class MRDChartIssueBLL

#Region "Function Declaration"

#Region "Get Outlet"

    ''' <summary>
    ''' The flag defaults to False when omitted and is forwarded together with the unchanged filter.
    ''' </summary>
    Function GetOutlet(ByVal Filter As String, Optional ByVal _MrdDirectChartIssueOnly As Boolean = False) As DataTable

        Dim MRDChartIssueDAL As MRDChartIssueDAL = New MRDChartIssueDAL()

        Return MRDChartIssueDAL.GetOutlet(Filter, _MrdDirectChartIssueOnly)
    End Function

#End Region

#Region "Get Patient Detils"

    Function GetPatient(ByVal ptno As String, ByVal hocode As String) As DataTable
        Dim MRDChartIssueDAL As MRDChartIssueDAL = New MRDChartIssueDAL()

        Return MRDChartIssueDAL.GetPatient(ptno, hocode)
    End Function

#End Region

#Region "Get Slno"

    ''' <summary>
    ''' Layear is forwarded as an Integer alongside hocode. The DAL produces the serial number and
    ''' returns it as a String.
    ''' </summary>
    Function GetSlno(ByVal hocode As String, ByVal Layear As Integer) As String


        Dim MRDChartIssueDAL As MRDChartIssueDAL = New MRDChartIssueDAL()

        Return MRDChartIssueDAL.GetSlno(hocode, Layear)
    End Function

#End Region

#Region "Get Chart Date"

    Function GetChartDate() As String

        Dim MRDChartIssueDAL As MRDChartIssueDAL = New MRDChartIssueDAL()

        Return MRDChartIssueDAL.GetChartDate()
    End Function

#End Region

#Region "Save Chart Issue "

    ''' <summary>
    ''' The ApplogDto travels with the issue record, so the DAL receives both in one call. mode
    ''' defaults to "" when omitted.
    ''' </summary>
    Public Function SaveChartIssue(ByVal OPChartIssueDto As MRDChartIssueDto, ByVal _ApplogDTO As ApplogDto, Optional ByVal mode As String = "") As Boolean
        Dim MRDChartIssueDAL As MRDChartIssueDAL = New MRDChartIssueDAL()
        Return MRDChartIssueDAL.SaveChartIssue(OPChartIssueDto, _ApplogDTO, mode)
    End Function

#End Region

#Region "Search"

    ''' <summary>
    ''' The filter text reaches the DAL unmodified; this class adds no validation.
    ''' </summary>
    Public Function SearchchartIssue(ByVal _Filter As String) As DataTable
        Dim MRDChartIssueDAL As MRDChartIssueDAL = New MRDChartIssueDAL()
        Return MRDChartIssueDAL.SearchchartIssue(_Filter)
    End Function

    Public Function ChartIssueDetails(ByVal _Filter As String) As DataTable
        Dim MRDChartIssueDAL As MRDChartIssueDAL = New MRDChartIssueDAL()
        Return MRDChartIssueDAL.ChartIssueDetails(_Filter)
    End Function

#End Region

#Region "Get Pervious chart in status for the selected patient"

    Function CheckChartin(ByVal pt_no As String) As DataTable

        Dim MRDChartIssueDAL As MRDChartIssueDAL = New MRDChartIssueDAL()

        Return MRDChartIssueDAL.CheckChartin(pt_no)
    End Function

#End Region

#Region "Get MRD Staff"

    Function GetMRDStaff(ByVal Filter As String) As DataTable

        Dim MRDChartIssueDAL As MRDChartIssueDAL = New MRDChartIssueDAL()

        Return MRDChartIssueDAL.GetMRDStaff(Filter)
    End Function

#End Region

#End Region

End Class
