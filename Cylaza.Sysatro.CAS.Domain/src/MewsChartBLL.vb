' Business layer for the early-warning vital-signs chart. Every method builds a new MewsChartDAL
' and returns its result unchanged, so scoring, ranges and display text are all produced in the
' data layer. Callers typically load vitals and entries first, then pass those same tables to
' GetContentToDisplay or Getmewsscorelist.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Public Class MewsChartBLL

    ''' <summary>
    ''' Omitted dates arrive as DateTime.MinValue, and allvitalreq defaults to "N". The result is a
    ''' DataSet, not a single table.
    ''' </summary>
    Public Function GetVitalTypes(Optional ByVal ip_no As String = "", Optional ByVal fromdate As DateTime = Nothing, Optional ByVal todate As DateTime = Nothing, Optional ByVal allvitalreq As String = "N") As DataSet
        Return (New MewsChartDAL).GetVitalTypes(ip_no, fromdate, todate, allvitalreq)
    End Function
    Public Function GetRange(ByVal VitalType As String) As DataTable
        Return (New MewsChartDAL).GetRange(VitalType)
    End Function
    Public Function GetMinMax(ByVal VitalType As String) As DataTable
        Return (New MewsChartDAL).GetMinMax(VitalType)
    End Function
    Public Function GetContentToDisplay(ByVal _dtvitals As DataTable, _
                                        ByVal _dtentries As DataTable, ByVal ShowInfo As Boolean) As String
        Return (New MewsChartDAL).GetContentToDisplay(_dtvitals, _dtentries, ShowInfo)
    End Function
    Public Function GetMewsInfo()
        Return (New MewsChartDAL).GetMewsInfo
    End Function
    ''' <summary>
    ''' The sub returns no value, so anything the data layer produces reaches the caller only
    ''' through arrmews.
    ''' </summary>
    Public Sub Getmewsscorelist(ByVal _dtvitals As DataTable, _
                                        ByVal _dtentries As DataTable, _
                                        ByRef arrmews() As Integer)
        Call (New MewsChartDAL).Getmewsscorelist(_dtvitals, _
                                        _dtentries, _
                                        arrmews)
    End Sub
    Public Function GetEWS_ScoreSumRange() As DataSet
        Return (New MewsChartDAL).GetEWS_ScoreSumRange()
    End Function
    ''' <summary>
    ''' The score is passed on as a Double, so fractional totals reach the data layer unrounded.
    ''' </summary>
    Public Function GetScoreIndication(ByVal vtnews As Double) As DataTable
        Return (New MewsChartDAL).GetScoreIndication(vtnews)
    End Function
    Public Function GetMewsParam() As String
        Return (New MewsChartDAL()).GetMewsParam()
    End Function
    Public Function CheckMewsChartConfig() As String
        Return (New MewsChartDAL()).CheckMewsChartConfig()
    End Function
    Public Function CheckMewsScoreConfig(Optional ByVal maindisplay As String = "") As String
        Return (New MewsChartDAL()).CheckMewsScoreConfig(maindisplay)
    End Function
End Class
