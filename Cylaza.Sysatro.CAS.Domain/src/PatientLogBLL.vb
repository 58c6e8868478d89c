' Patient log reads, each made through a new PatientLogDAL, covering log details by patient and
' optional log type, a call to the DAL's GetLogType, and test bills for a patient between two
' dates.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Public Class PatientLogBLL
    Public Function LoadPatientLogDetails(ByVal PatientNo As String, Optional ByVal LogType As String = "") As DataTable
        Dim _PatientLogDAL As New PatientLogDAL
        Return _PatientLogDAL.LoadPatientLogDetails(PatientNo, LogType)
    End Function
    Public Function LoadPatientLog(ByVal PatientNo As String, Optional ByVal LogType As String = "") As DataTable
        Dim _PatientLogDAL As New PatientLogDAL
        Return _PatientLogDAL.GetLogType()
    End Function
    Public Function gettestbills(ByVal patno As String, ByVal frmdate As Date, ByVal todate As Date) As DataTable
        Dim _PatientLogDAL As New PatientLogDAL
        Return _PatientLogDAL.gettestbills(patno, frmdate, todate)
    End Function

End Class
