' Business wrapper for listing and saving EMR request approvals. Each call builds a new
' MRD_EmrRequestApprovalDAL and forwards its arguments unchanged.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Public Class MRD_EmrRequestApprovalBLL
    ''' <summary>
    ''' _Mhcode is declared ByRef but never assigned here. The caller's variable can change only if
    ''' the data layer writes back through it.
    ''' </summary>
    Function GetEmrRequestList(ByVal ReqDateFrom As DateTime, _
                               ByVal ReqDateTo As DateTime, _
                               ByVal AprovalStatus As String, _
                               Optional ByRef _Mhcode As String = "") As DataTable
        Dim _Mrd_EMRApproval As New MRD_EmrRequestApprovalDAL
        Return _Mrd_EMRApproval.GetEmrRequestList(ReqDateFrom, ReqDateTo, AprovalStatus, _Mhcode)
    End Function

    ''' <summary>
    ''' The whole list is saved with one approval status and one user code, and a single Boolean is
    ''' returned.
    ''' </summary>
    Function SaveEmrRequest(ByVal _EmrReqDtoList As List(Of MRD_EmrRequestApprovalDto), _
                                ByVal AprovalStatus As String, _
                                ByVal _userode As String, _
                                Optional ByVal _mhCode As String = "") As Boolean
        Dim _Mrd_EMRApproval As New MRD_EmrRequestApprovalDAL
        Return _Mrd_EMRApproval.SaveEmrRequest(_EmrReqDtoList, AprovalStatus, _userode, _mhCode)
    End Function

End Class
