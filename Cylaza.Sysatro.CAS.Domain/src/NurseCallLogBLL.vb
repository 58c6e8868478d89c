' Passes nurse call-log and nursing-handover work to SqlDataLayer.NurseCallLogDAL, creating a new
' DAL object in each method and keeping nothing between calls. The save and approval methods
' return the data layer's Boolean, and the lookups return its DataTable unchanged.
Imports Cylaza.Sysatro.CAS.Core
Public Class NurseCallLogBLL
    Public Function SaveNSCallLog(ByVal _NurseCalllogDto As Core.NurseCallLogDto) As Boolean
        Dim _DAL As New SqlDataLayer.NurseCallLogDAL
        Return _DAL.SaveCallLog(_NurseCalllogDto)
    End Function
    Public Function GetCallLogPurpose(ByVal sWord As String) As System.Data.DataTable
        Dim _DAL As New SqlDataLayer.NurseCallLogDAL
        Return _DAL.GetCallLogPurpose(sWord)
    End Function
    Public Function GetNurseCallLog(Optional ByVal CallType As String = "") As System.Data.DataTable
        Dim _DAL As New SqlDataLayer.NurseCallLogDAL
        Return _DAL.GetNurseCallLog(CallType)
    End Function
    ''' <summary>
    ''' The handover header, the entries to record and the entries to cancel all go to the data
    ''' layer in one call. An empty list or a Nothing list is passed on as it is.
    ''' </summary>
    Public Function SaveNursingHandover(ByVal _NsHandOverDto As NursingHandover, _
                                        ByVal _HandOverLst As List(Of NursingHandoverPntDtls), _
                                        ByVal _CancelHandOverLst As List(Of NursingHandoverPntDtls)) As Boolean
        Dim _DAL As New SqlDataLayer.NurseCallLogDAL
        Return _DAL.SaveNursingHandover(_NsHandOverDto, _HandOverLst, _CancelHandOverLst)
    End Function
    ''' <summary>
    ''' Takes only the detail list, with no handover header, and returns one Boolean for the whole
    ''' list.
    ''' </summary>
    Public Function ApprovalMarkingNursingHandover(ByVal _HandOverLst As List(Of NursingHandoverPntDtls)) As Boolean
        Dim _DAL As New SqlDataLayer.NurseCallLogDAL
        Return _DAL.ApprovalMarkingNursingHandover(_HandOverLst)
    End Function
    ''' <summary>
    ''' If dutyDate is omitted, its default of Nothing becomes DateTime.MinValue rather than today,
    ''' and that value is what reaches the data layer.
    ''' </summary>
    Public Function GetHandOverDetails(Optional ByVal fromNsCode As String = "", Optional ByVal dutyDate As Date = Nothing, Optional ByVal ndcSlno As String = "", Optional ByVal PntNo As String = "") As System.Data.DataTable
        Dim _DAL As New SqlDataLayer.NurseCallLogDAL
        Return _DAL.GetHandOverDetails(fromNsCode, dutyDate, ndcSlno, PntNo)
    End Function
End Class
