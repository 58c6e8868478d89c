' Returns the DAL's list of NSPatientTrackingEntryDto for the given _IpNo, _frmDate and _toDate,
' using a new NSPatientTrackingViewDAL per call.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Public Class NSPatientTrackingViewBLL
  Public Function GetNSPatientTrackingEntryDtoList(ByVal _IpNo As String, ByVal _frmDate As Date, ByVal _toDate As Date) As List(Of NSPatientTrackingEntryDto)
    Dim _NSPatientTrackingViewDAL As New NSPatientTrackingViewDAL
    Return _NSPatientTrackingViewDAL.GetNSPatientTrackingEntryDtoList(_IpNo, _frmDate, _toDate)
  End Function
End Class
