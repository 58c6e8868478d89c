' Fetches drug schedule status rows for an _IpNo value through one DoctorsDrugScheduleStatusDAL,
' which is created with each BLL instance and shared by both methods.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Public Class DoctorsDrugScheduleStatusBLL
    Dim _DocsDrgSchdulStatDAL As New DoctorsDrugScheduleStatusDAL

    Public Function GetDrugScheduledStatusForPatient(ByVal _IpNo As String, Optional ByVal sCompleted As String = "N") As DataTable
        ' sCompleted defaults to "N".
        Return _DocsDrgSchdulStatDAL.GetDrugScheduledStatusForPatient(_IpNo, sCompleted)
    End Function

    Public Function GetPendingDrugStatus(ByVal _IpNo As String, ByVal _PdcSlno As String) As DataTable
        Return _DocsDrgSchdulStatDAL.GetPendingDrugStatus(_IpNo, _PdcSlno)
    End Function

End Class
