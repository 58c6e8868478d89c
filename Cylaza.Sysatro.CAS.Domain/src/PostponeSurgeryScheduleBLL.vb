' Passes surgery-schedule requests straight to PostponeSurgeryScheduleDAL and returns its results
' unchanged, with no checks or changes of its own. Each method builds a new data-layer object for
' the one call, so no state is kept between calls and the methods can be called in any order.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Public Class PostponeSurgeryScheduleBLL
  Public Function GetTheatreDetails(Optional ByVal _filter As String = "") As DataTable
    Dim ObjSql As New Cylaza.Sysatro.CAS.SqlDataLayer.PostponeSurgeryScheduleDAL
    Return ObjSql.GetTheatreDetails(_filter)
  End Function
  ''' <summary>
  ''' If dCurDate is omitted, it is Nothing, which for DateTime is DateTime.MinValue, not today.
  ''' That value and the empty-string filter defaults are passed to the data layer as they are.
  ''' </summary>
  Public Function GetTheatreTableDetails(Optional ByVal dCurDate As DateTime = Nothing, Optional ByVal _filter As String = "", Optional ByVal _ptNo As String = "", Optional ByVal _doCode As String = "", Optional ByVal _ptName As String = "") As DataTable
    Dim ObjSql As New PostponeSurgeryScheduleDAL
    Return ObjSql.GetTheatreTableDetails(dCurDate, _filter, _ptNo, _doCode, _ptName)
  End Function
  Public Function GetAppointmentDetails(ByVal sOuCode As String, ByVal sMhCode As String, Optional ByVal dCurDate As DateTime = Nothing, Optional ByVal _ptno As String = "", Optional ByVal _ptName As String = "", Optional ByVal _fCode As String = "", Optional ByVal _usCode As String = "") As DataTable
    Dim ObjSql As New PostponeSurgeryScheduleDAL
    Return ObjSql.GetAppointmentDetails(sOuCode, sMhCode, dCurDate, _ptno, _ptName, _fCode, _usCode)
  End Function
  Public Function LoadPatDetails(ByVal _PtNo As String) As DataTable
    Dim ObjSql As New PostponeSurgeryScheduleDAL
    Return ObjSql.LoadPatDetails(_PtNo)
  End Function
  ''' <summary>
  ''' One call covers both postpone and prepone. If omitted, _slNo and _Remarks are empty strings
  ''' and _reqDate is DateTime.MinValue, and these are forwarded unchanged.
  ''' </summary>
  Public Function PostponePreponeSurgSchedule(Optional ByVal _slNo As String = "", Optional ByVal _Remarks As String = "", Optional ByVal _reqDate As DateTime = Nothing) As Boolean
    Dim ObjSql As New PostponeSurgeryScheduleDAL
    Return ObjSql.PostponePreponeSurgSchedule(_slNo, _Remarks, _reqDate)
  End Function
  ''' <summary>
  ''' If TbcType is omitted it is "SR". The count comes back as a String, not a number, so callers
  ''' must convert it before doing arithmetic with it.
  ''' </summary>
  Public Function SurgeryApprovalCount(ByVal Docode As String, Optional ByRef TbcType As String = "SR") As String
    Dim ObjSql As New PostponeSurgeryScheduleDAL
    Return ObjSql.SurgeryApprovalCount(Docode, TbcType)
  End Function
  ''' <summary>
  ''' Takes the same identifying arguments as GetAppointmentDetailsDate but returns a single String
  ''' from the data layer instead of a table.
  ''' </summary>
  Public Function GetAppointmentDetailsDateDiff(ByVal sOuCode As String, ByVal sMhCode As String, Optional ByVal _ptno As String = "", Optional ByVal _ptName As String = "") As String
    Dim ObjSql As New PostponeSurgeryScheduleDAL
    Return ObjSql.GetAppointmentDetailsDateDiff(sOuCode, sMhCode, _ptno, _ptName)
  End Function
  Public Function GetAppointmentDetailsDate(ByVal sOuCode As String, ByVal sMhCode As String, Optional ByVal _ptno As String = "", Optional ByVal _ptName As String = "") As DataTable
    Dim ObjSql As New PostponeSurgeryScheduleDAL
    Return ObjSql.GetAppointmentDetailsDate(sOuCode, sMhCode, _ptno, _ptName)
  End Function
  Public Function DocSurType(ByVal Docode As String) As String
    Dim ObjSql As New PostponeSurgeryScheduleDAL
    Return ObjSql.DocSurType(Docode)
  End Function
End Class
