' Prepares and stores nursing procedure schedules, and passes other procedure queries and updates
' to ProcedureScheduleDAL. InsertProcedureScheduling is the only method with logic of its own:
' before saving, it fills each procedure that has no times from DrugDAL's dosage time rows and
' sets that procedure's given-days total. Both save methods turn any exception into False, while
' the query methods let exceptions reach the caller.
Imports System.Collections.Generic
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Public Class ProcedureScheduleBLL
  ''' <summary>
  ''' The DTOs in the list are changed in place, so the caller sees the filled FreqTime and
  ''' PNN_GIVEDAYS values even when the method later returns False.
  ''' </summary>
  Public Function InsertProcedureScheduling(ByVal _ListProcedure As List(Of ProcedureScheduleDto)) As Boolean
    Try
      Dim objdrugDal As New DrugDAL
      Dim ObjSql As New ProcedureScheduleDAL
      Dim ObjDB As New ClassDbFunctions
      For Each _Procedure As ProcedureScheduleDto In _ListProcedure
        ' Times the caller already supplied are kept. Only an empty FreqTime is filled, from the
        ' rows for that procedure's FM_CODE.
        If _Procedure.FreqTime.Count <= 0 Then
          Dim fmr As DataTableReader = objdrugDal.GetDosageTimeSplit(_Procedure.FM_CODE).CreateDataReader
          While fmr.Read
            ' Today's date is written as dd/MM/yyyy with the invariant culture so that its
            ' day-month order matches the en-GB parse below; for example, 05/03 is read as 5
            ' March, not May 3. FMN_TIME is appended after a space.
            Dim dateTimeString As String = String.Format("{0} {1}", DateTime.Now.Date.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture), fmr.Item("FMN_TIME"))
            Dim objCulture As System.IFormatProvider = System.Globalization.CultureInfo.CreateSpecificCulture("en-GB").DateTimeFormat()
            Dim FMn_Time1 As DateTime = Convert.ToDateTime(dateTimeString, objCulture)
            _Procedure.FreqTime.Add(FMn_Time1)
          End While
        End If
        ' PNN_GIVEDAYS is the number of times multiplied by PNN_DAYS. For example, three times
        ' with PNN_DAYS 5 gives 15, and a procedure with no times gives 0.
        _Procedure.PNN_GIVEDAYS = _Procedure.FreqTime.Count * _Procedure.PNN_DAYS
      Next
      Return ObjSql.InsertProcedureScheduling(_ListProcedure)
    Catch ex As Exception
      ' Any failure ends here with False and the exception is discarded, whether a time will not
      ' parse or the insert fails.
      Return False
    End Try

  End Function
  Public Function GetProcedureScheduledToday(ByVal _ipno As String) As DataTable
    Dim ObjSql As New Cylaza.Sysatro.CAS.SqlDataLayer.ProcedureScheduleDAL
    Return ObjSql.GetProcedureScheduledToday(_ipno)
  End Function
  Public Function GetProcedureScheduledList(ByVal _ipno As String, Optional ByVal _filter As String = "") As DataTable
    Dim ObjSql As New Cylaza.Sysatro.CAS.SqlDataLayer.ProcedureScheduleDAL
    Return ObjSql.GetProcedureScheduledList(_ipno, _filter)
  End Function
  Public Function GetPreviousDayProcedureList(ByVal _inPatCode As String) As DataTable
    Dim ObjSql As New Cylaza.Sysatro.CAS.SqlDataLayer.ProcedureScheduleDAL
    Return ObjSql.GetPreviousDayProcedureList(_inPatCode)
  End Function
  Public Function StopProcedures(ByVal _inPatCode As String, ByVal strProcCode As String, ByVal strPatProcSchMastSlno As String, ByVal strSchedureDate As String) As Boolean
    Dim ObjSql As New Cylaza.Sysatro.CAS.SqlDataLayer.ProcedureScheduleDAL
    Return ObjSql.StopProcedures(_inPatCode, strProcCode, strPatProcSchMastSlno, strSchedureDate)
  End Function
  Public Function DeleteProcedures(ByVal _inPatCode As String, Optional ByVal strProcCode As String = "", Optional ByVal strPatProcSchMastSlno As String = "", Optional ByVal strSchedureDate As String = "", Optional ByVal PR_SLNO As String = "") As Boolean
    Dim ObjSql As New Cylaza.Sysatro.CAS.SqlDataLayer.ProcedureScheduleDAL
    Return ObjSql.DeleteProcedures(_inPatCode, strProcCode, strPatProcSchMastSlno, strSchedureDate, PR_SLNO)
  End Function
  Public Function GetNurseProceduresbyCode(ByVal ProCode As String) As DataTable
    Dim ObjSql As New Cylaza.Sysatro.CAS.SqlDataLayer.ProcedureScheduleDAL
    Return ObjSql.GetNurseProceduresbyCode(ProCode)
  End Function
  Public Function GetIfNotProMarked(ByVal _inPatCode As String, ByVal strProCode As String, ByVal _PNC_SLNO As String) As Boolean
    Dim ObjSql As New Cylaza.Sysatro.CAS.SqlDataLayer.ProcedureScheduleDAL
    Return ObjSql.GetIfNotProMarked(_inPatCode, strProCode, _PNC_SLNO)
  End Function
  Public Function GetInfoBilledProc(ByVal _inPatCode As String, ByVal _PNC_SLNO As String, ByVal PR_SLNO As String) As DataTable
    Dim ObjSql As New Cylaza.Sysatro.CAS.SqlDataLayer.ProcedureScheduleDAL
    Return ObjSql.GetInfoBilledProc(_inPatCode, _PNC_SLNO, PR_SLNO)
  End Function
  ''' <summary>
  ''' Exceptions from the data layer become False, so a False result does not tell the caller
  ''' whether marking failed or an error occurred.
  ''' </summary>
  Public Function MarkProcedureToPatient(ByVal _ProceudreMarkingList As List(Of ProcedureMarkingDto)) As Boolean
    Try
      Dim ObjSql As New Cylaza.Sysatro.CAS.SqlDataLayer.ProcedureScheduleDAL
      Return ObjSql.MarkProcedureToPatient(_ProceudreMarkingList)
    Catch ex As Exception
      Return False
    End Try
  End Function
End Class
