' Lists charts still pending chart-in over a chart-out date range and saves chart-in entries, each
' by forwarding to a new MRDChartInListDAL.
#Region "Namespace"

Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data

#End Region

Public Class MRDChartInListBLL

#Region "GetPendingChartinList"

    ''' <summary>
    ''' Both dates are required. Omitted optional arguments reach the DAL as "", 0 and ""
    ''' respectively.
    ''' </summary>
    Function GetPendingChartinList(ByVal ChoutdateFrom As Date, ByVal ChoutdateTo As Date, Optional ByVal _mhCode As String = "", Optional ByVal count As Integer = 0, Optional ByVal vsttype As String = "") As DataTable

        Dim PendingdeathDAL As MRDChartInListDAL = New MRDChartInListDAL()
        Return PendingdeathDAL.GetPendingChartinList(ChoutdateFrom, ChoutdateTo, _mhCode, count, vsttype)

    End Function

#End Region
#Region "Save Chart In"

    Public Function SaveChartIn(ByVal _ChartinDtoList As List(Of MRDChartInListDto), ByVal _userode As String, Optional ByVal _mhCode As String = "") As Boolean
        Dim MRDChartInDAL As MRDChartInListDAL = New MRDChartInListDAL()
        Return MRDChartInDAL.SaveChartIn(_ChartinDtoList, _userode, _mhCode)
    End Function
#End Region
End Class
