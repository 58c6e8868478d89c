' Forwards patient shift-out, shift-in and tracking queries to one NSPatientTrackingEntryDAL kept
' in a private field, so all calls on one BLL object reuse that DAL. Every method takes an
' NSPatientTrackingEntryDto and returns the DAL's result unchanged.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Public Class NSPatientTrackingEntryBLL
  Private _NSPatTrackDAL As New NSPatientTrackingEntryDAL
  Public Function GetIPShiftLocation() As DataTable
    Return _NSPatTrackDAL.GetIPShiftLocation()
  End Function

  Public Function SavePatientShiftOut(ByVal _NsShiftDto As NSPatientTrackingEntryDto) As Boolean
    Return _NSPatTrackDAL.SavePatientShiftOut(_NsShiftDto)
  End Function

  Public Function UpdatePatientShiftOut(ByVal _NsShiftDto As NSPatientTrackingEntryDto) As Boolean
    Return _NSPatTrackDAL.UpdatePatientShiftOut(_NsShiftDto)
  End Function

  Public Function SavePatientShiftIn(ByVal _NsShiftDto As NSPatientTrackingEntryDto) As Boolean
    Return _NSPatTrackDAL.SavePatientShiftIn(_NsShiftDto)
  End Function

  Public Function GetDtPatientShiftMast(ByVal _NsShiftDto As NSPatientTrackingEntryDto) As DataTable
    Return _NSPatTrackDAL.GetDtPatientShiftMast(_NsShiftDto)
  End Function

  Public Function GetDtPatientShiftDetl(ByVal _NsShiftDto As NSPatientTrackingEntryDto) As DataTable
    Return _NSPatTrackDAL.GetDtPatientShiftDetl(_NsShiftDto)
  End Function

  ''' <summary>
  ''' Returns an NSPatientTrackingEntryDto from the DAL rather than a flag, so callers read the
  ''' answer from the returned object.
  ''' </summary>
  Public Function CheckPatientIsOut(ByVal _NsShiftDto As NSPatientTrackingEntryDto) As NSPatientTrackingEntryDto
    Return _NSPatTrackDAL.CheckPatientIsOut(_NsShiftDto)
  End Function

End Class
