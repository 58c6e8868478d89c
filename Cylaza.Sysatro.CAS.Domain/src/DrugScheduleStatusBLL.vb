' Wraps DrugScheduleStatusDAL for three tasks: searching patients by schedule status, loading
' their schedules and counting pending drug marks. Each call uses a new DAL object.
Imports System.Data
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Public Class DrugScheduleStatusBLL
    Public Function GetSearchPatients(ByVal PatientNo As String, ByVal PatientName As String, ByVal DoCode As String, ByVal Status As String, ByVal FromDate As Date, ByVal ToDate As Date, Optional ByVal callfrom As String = "", Optional ByVal oucode As String = "") As DataTable
        Dim _DrugScheduleStatusDAL As New DrugScheduleStatusDAL
        Return _DrugScheduleStatusDAL.GetSearchPatients(PatientNo, PatientName, DoCode, Status, FromDate, ToDate, callfrom, oucode)
    End Function

    ''' <summary>
    ''' Unlike GetSearchPatients, this method takes its date range as strings and passes them on
    ''' without parsing.
    ''' </summary>
    Public Function LoadSchedules(ByVal IPNo As String, ByVal status As String, ByVal Fromdate As String, ByVal Todate As String) As DataTable
        Dim _DrugScheduleStatusDAL As New DrugScheduleStatusDAL
        Return _DrugScheduleStatusDAL.LoadSchedules(IPNo, status, Fromdate, Todate)
    End Function

    ''' <summary>
    ''' The Long count from the DAL is returned unchanged.
    ''' </summary>
    Function CheckPendingDrugMark(ByVal docode As String) As Long
        Dim _DrugScheduleStatusDAL As New DrugScheduleStatusDAL
        Return _DrugScheduleStatusDAL.CheckPendingDrugMark(docode)
    End Function

End Class
