' Delegates immunization status queries, pending requests, patient details and nurse remarks to
' ImmunizationStatusDAL. Each call constructs a new DAL inside the return expression and returns
' its result directly. No state is kept, so calls can be made in any order.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Public Class ImmunizationStatusBLL
    ''' <summary>
    ''' PtNo defaults to an empty string when omitted and is forwarded as is, together with the
    ''' start and end dates.
    ''' </summary>
    Public Function GetImmunizationStatus(ByVal _StartDate As DateTime, ByVal _EndDate As DateTime, Optional PtNo As String = "") As DataTable
        Return (New ImmunizationStatusDAL()).GetImmunizationStatus(_StartDate, _EndDate, PtNo)
    End Function
    Public Function PatientImmunizationInformed(ByVal ImmunStatusDto As ImmunizationStatusDto) As Boolean
        Return (New ImmunizationStatusDAL()).PatientImmunizationInformed(ImmunStatusDto)
    End Function
    ''' <summary>
    ''' The four optional filters default to empty strings, and all six arguments pass through in
    ''' their declared order.
    ''' </summary>
    Public Function PendingImmunoRequest(ByVal HoCode As String, ByVal UserCode As String, Optional ByVal PatNumber As String = "", Optional ByVal PatName As String = "", Optional ByVal DocCode As String = "", Optional Type As String = "") As DataTable

        Return (New ImmunizationStatusDAL()).PendingImmunoRequest(HoCode, UserCode, PatNumber, PatName, DocCode, Type)
    End Function
    Public Function GetImmunoPatientDetails(ByVal PatNumber As String) As DataTable
        Return (New ImmunizationStatusDAL()).GetImmunoPatientDetails(PatNumber)
    End Function
    Public Function ImmunoIdDetails(ByVal PatNumber As String, ByVal DoCode As String, ByVal MHCode As String) As DataTable
        Return (New ImmunizationStatusDAL()).ImmunoIdDetails(PatNumber, DoCode, MHCode)
    End Function
    ''' <summary>
    ''' Returns the DAL's Boolean for a remarks update keyed by PatNumber and Serial, which also
    ''' carries the batch value.
    ''' </summary>
    Public Function SaveRemarks(ByVal PatNumber As String, ByVal Serial As String, ByVal NurseRemarks As String, ByVal batch As String) As Boolean
        Return (New ImmunizationStatusDAL()).SaveRemarks(PatNumber, Serial, NurseRemarks, batch)
    End Function
End Class
