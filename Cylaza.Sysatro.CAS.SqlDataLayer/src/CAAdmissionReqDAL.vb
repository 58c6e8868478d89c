' Reads open admission requisitions for one code value and closes a chosen batch of them inside a
' single database transaction. Both methods share the connection, command, transaction and SQL
' fields, filling them at the start of a call and disposing the command and connection in Finally.
' Closing sets VRC_CLOSE, and the read keeps only rows where VRC_CLOSE is null, so closed
' requisitions drop out of later reads. Failures are logged through AppSettings and reported as
' Nothing or False rather than thrown.
Imports System
Imports System.Data.OleDb
Imports System.Web
Imports System.Collections.Generic
Imports Cylaza.Sysatro.CAS.Core
Public Class CAAdmissionReqDAL
    Private sClinicalUser As String = ""
    Private _appSetting As New AppSettings()
    ''' <summary>
    ''' Connection and command are fields, not locals, so each method sets the connection string and
    ''' opens the connection itself before any command runs.
    ''' </summary>
    Private _sqlCon As New OleDbConnection
    Private _oleDbCommand As New OleDbCommand
    Private _genFunction As New ClassDbFunctions
    ''' <summary>
    ''' Set only by UpdateAdmissionRequisition; the Catch there checks it for Nothing because it
    ''' stays unset if the connection fails to open.
    ''' </summary>
    Private _oleDbTrans As OleDbTransaction
    ''' <summary>
    ''' Filled by GetAdmissionRequisition through DataTable.Load and returned to the caller as is.
    ''' </summary>
    Dim _dt As New DataTable
    Dim ssql As String = ""
    Dim prevIpNo As String = ""
    Dim prevRmSlNo As String = ""
#Region "Begin Code"
    ''' <summary>
    ''' Returns the open admission requisitions whose VRC_MHCODE equals HoCode, oldest request date
    ''' first, or Nothing if anything fails.
    ''' </summary>
    Public Function GetAdmissionRequisition(ByVal HoCode As String) As DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _oleDbCommand.Connection = _sqlCon
            ssql = " SELECT * "
            ssql = ssql + "  FROM (SELECT VISITREQMAST.VRQ_SLNO, "
            ssql = ssql + "               (VISITREQMAST.VRD_DATE) VRD_DATE, "
            ssql = ssql + "               VISITREQMAST.PT_NO, "
            ssql = ssql + "               INITCAP (PATIENT.PTC_PTNAME) PTC_PTNAME, "
            ssql = ssql + "               VISITREQMAST.do_code, "
            ssql = ssql + "               SALUTATION.SAC_ALIAS, "
            ssql = ssql + "               VISITREQMAST.VRC_REQBY, "
            ssql = ssql + "               VISITREQMAST.VRC_REMARKS, "
            ssql = ssql + "               TO_CHAR (VISITREQMAST.VRD_VISITDATE, 'dd/mm/yyyy') "
            ssql = ssql + "                  VRD_VISITDATE, "
            ssql = ssql + "               VISITREQMAST.VSC_TYPE, "
            ssql = ssql + "               VISITREQMAST.VRC_CANCEL, "
            ssql = ssql + "               VISITREQMAST.VRC_CLOSE, "
            ssql = ssql + "               VISITREQMAST.VSC_SLNO, "
            ssql = ssql + "               VISITREQMAST.US_CODE, "
            ssql = ssql + "               VISITREQMAST.VRC_CLOSEDUSCODE, "
            ssql = ssql + "               VISITREQMAST.VRD_CLOSEDDATE, "
            ssql = ssql + "               VISITREQMAST.VSC_OBSTATUS, "
            ' Assessmnt is 'N' when the patient has no final assessment with reason 'AD' (the
            ' subquery gives null, NVL turns it into 0) and 'Y' otherwise; for example a PAN_CODE
            ' of 17 gives 'Y'.
            ssql = ssql + "               DECODE ( "
            ssql = ssql + "                  NVL ( "
            ssql = ssql + "                     (SELECT PAN_CODE "
            ssql = ssql + "                        FROM PATIENTASSESSMENT "
            ssql = ssql + "                       WHERE     PT_NO = VISITREQMAST.PT_NO "
            ssql = ssql + "                             AND PATIENTASSESSMENT.PAC_FINALASSESSMENT = 'Y' "
            ssql = ssql + "                             AND PAC_ASSREASONCODE = 'AD'), "
            ssql = ssql + "                     0), "
            ssql = ssql + "                  0, 'N', "
            ssql = ssql + "                  'Y') "
            ssql = ssql + "                  Assessmnt, "
            ' The same lookup returned as a raw value, so PAN_CODE is null when Assessmnt is 'N';
            ' being a scalar subquery, more than one matching row makes Oracle raise an error,
            ' which ends in the Catch.
            ssql = ssql + "               (SELECT PAN_CODE "
            ssql = ssql + "                  FROM PATIENTASSESSMENT "
            ssql = ssql + "                 WHERE     PT_NO = VISITREQMAST.PT_NO "
            ssql = ssql + "                       AND PATIENTASSESSMENT.PAC_FINALASSESSMENT = 'Y' "
            ssql = ssql + "                       AND PAC_ASSREASONCODE = 'AD') "
            ssql = ssql + "                  PAN_CODE, "
            ssql = ssql + "               d1.DOC_NAME RefferedBy, "
            ssql = ssql + "               d2.DOC_NAME RefferedTo "
            ' Comma joins are inner joins, so a requisition whose patient, salutation, referring
            ' doctor (d1 on DO_CODE) or requesting doctor (d2 on VRC_REQBY) has no matching row is
            ' left out.
            ssql = ssql + "          FROM VISITREQMAST, "
            ssql = ssql + "               PATIENT, "
            ssql = ssql + "               DOCTOR d1, "
            ssql = ssql + "               DOCTOR d2, "
            ssql = ssql + "               SALUTATION "
            ssql = ssql + "         WHERE     VISITREQMAST.PT_NO = PATIENT.PT_NO "
            ssql = ssql + "               AND (VISITREQMAST.VSC_TYPE = 'A') "
            ssql = ssql + "               AND VISITREQMAST.VRC_MHCODE = ? "
            ' Requisitions that are already closed or cancelled are excluded, which is what hides
            ' rows closed by UpdateAdmissionRequisition.
            ssql = ssql + "               AND VISITREQMAST.VRC_CLOSE IS NULL "
            ssql = ssql + "               AND VISITREQMAST.VRC_CANCEL IS NULL "
            ssql = ssql + "               AND VISITREQMAST.DO_CODE = d1.DO_CODE "
            ssql = ssql + "               AND SALUTATION.SA_CODE = PATIENT.SA_CODE "
            ssql = ssql + "               AND VISITREQMAST.VRC_REQBY = d2.DO_CODE "
            ' UNION ALL keeps duplicate rows; the second branch takes requisitions joined to an OB
            ' registration with status 'B' and type 'P'.
            ssql = ssql + "        UNION ALL "
            ssql = ssql + "        SELECT VISITREQMAST.VRQ_SLNO, "
            ssql = ssql + "              (VISITREQMAST.VRD_DATE), "
            ssql = ssql + "               VISITREQMAST.PT_NO, "
            ssql = ssql + "               INITCAP (PATIENT.PTC_PTNAME) PTC_PTNAME, "
            ssql = ssql + "               VISITREQMAST.do_code, "
            ssql = ssql + "               SALUTATION.SAC_ALIAS, "
            ssql = ssql + "               VISITREQMAST.VRC_REQBY, "
            ssql = ssql + "               VISITREQMAST.VRC_REMARKS, "
            ssql = ssql + "               TO_CHAR (VISITREQMAST.VRD_VISITDATE, 'dd/mm/yyyy') "
            ssql = ssql + "                  VRD_VISITDATE, "
            ssql = ssql + "               VISITREQMAST.VSC_TYPE, "
            ssql = ssql + "               VISITREQMAST.VRC_CANCEL, "
            ssql = ssql + "               VISITREQMAST.VRC_CLOSE, "
            ssql = ssql + "               VISITREQMAST.VSC_SLNO, "
            ssql = ssql + "               VISITREQMAST.US_CODE, "
            ssql = ssql + "               VISITREQMAST.VRC_CLOSEDUSCODE, "
            ssql = ssql + "               VISITREQMAST.VRD_CLOSEDDATE, "
            ssql = ssql + "               VISITREQMAST.VSC_OBSTATUS, "
            ssql = ssql + "               DECODE ( "
            ssql = ssql + "                  NVL ( "
            ssql = ssql + "                     (SELECT PAN_CODE "
            ssql = ssql + "                        FROM PATIENTASSESSMENT "
            ssql = ssql + "                       WHERE     PT_NO = VISITREQMAST.PT_NO "
            ssql = ssql + "                             AND PATIENTASSESSMENT.PAC_FINALASSESSMENT = 'Y' "
            ssql = ssql + "                             AND PAC_ASSREASONCODE = 'AD'), "
            ssql = ssql + "                     0), "
            ssql = ssql + "                  0, 'N', "
            ssql = ssql + "                  'Y') "
            ssql = ssql + "                  Assessmnt, "
            ssql = ssql + "               (SELECT PAN_CODE "
            ssql = ssql + "                  FROM PATIENTASSESSMENT "
            ssql = ssql + "                 WHERE     PT_NO = VISITREQMAST.PT_NO "
            ssql = ssql + "                       AND PATIENTASSESSMENT.PAC_FINALASSESSMENT = 'Y' "
            ssql = ssql + "                       AND PAC_ASSREASONCODE = 'AD') "
            ssql = ssql + "                  PAN_CODE, "
            ssql = ssql + "               d1.DOC_NAME RefferedBy, "
            ssql = ssql + "               d2.DOC_NAME RefferedTo "
            ssql = ssql + "          FROM VISITREQMAST, "
            ssql = ssql + "               PATIENT, "
            ' Joined on VRQ_SLNO, so only requisitions that have an OB registration appear in this
            ' branch.
            ssql = ssql + "               obregistration, "
            ssql = ssql + "               DOCTOR d1, "
            ssql = ssql + "               DOCTOR d2, "
            ssql = ssql + "               SALUTATION "
            ssql = ssql + "         WHERE     VISITREQMAST.PT_NO = PATIENT.PT_NO "
            ssql = ssql + "               AND VISITREQMAST.VRQ_SLNO = OBREGISTRATION.VRQ_SLNO "
            ssql = ssql + "               AND (OBREGISTRATION.OBC_STATUS = 'B') "
            ssql = ssql + "               AND (VISITREQMAST.VSC_TYPE = 'P') "
            ssql = ssql + "               AND VISITREQMAST.VRC_MHCODE = ? "
            ssql = ssql + "               AND OBREGISTRATION.OBC_CANCEL IS NULL "
            ssql = ssql + "               AND VISITREQMAST.DO_CODE = d1.DO_CODE "
            ssql = ssql + "               AND SALUTATION.SA_CODE = PATIENT.SA_CODE "
            ' The outer filter keeps only rows whose VSC_TYPE is 'A'.
            ssql = ssql + "               AND VISITREQMAST.VRC_REQBY = d2.DO_CODE) AdmReqst  where AdmReqst.VSC_TYPE = 'A'"
            ' VRD_DATE is selected without TO_CHAR, so this sorts by actual date, unlike
            ' VRD_VISITDATE, which is returned as dd/mm/yyyy text.
            ssql = ssql + "               order by VRD_DATE asc"
            _oleDbCommand.CommandText = ssql
            ' OleDb binds parameters by position, not name, so the two values fill the two ?
            ' markers in order and the names serve only as labels.
            _oleDbCommand.Parameters.Clear()
            ' A null HoCode is sent as an empty string instead of DBNull.
            _oleDbCommand.Parameters.AddWithValue("@HoCode1", If(HoCode, String.Empty))
            _oleDbCommand.Parameters.AddWithValue("@HoCode2", If(HoCode, String.Empty))

            Using Reader As OleDb.OleDbDataReader = _oleDbCommand.ExecuteReader
                _dt.Load(Reader)
            End Using
            _sqlCon.Close()
            Return _dt
        Catch ex As Exception
            ' The log entry records the class, method, exception message and the current request
            ' URL.
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Finally also runs after the Return statements, so the command and connection are
            ' disposed on success and on failure.
            _oleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Closes every requisition in List, stamping the closing user and the database's current time,
    ''' and returns True only if all updates commit.
    ''' </summary>
    Public Function UpdateAdmissionRequisition(ByVal List As List(Of AdmissionRequisitionDto)) As Boolean
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _oleDbCommand.Connection = _sqlCon
            Dim iCnt As Integer = 0
            Dim iRecAfct As Integer
            ' All updates share one transaction, so either the whole batch is closed or, after a
            ' rollback, none of it is.
            _oleDbTrans = _sqlCon.BeginTransaction()
            _oleDbCommand.Transaction = _oleDbTrans
            ' An empty list runs no update, commits an empty transaction and returns True.
            For Each item As AdmissionRequisitionDto In List
                Dim dtoAdmissionRequisition As AdmissionRequisitionDto = item
                ' Quoted identifiers are upper case and so match Oracle's default names; sysdate
                ' takes the time from the database server, not the web server.
                ssql = "UPDATE ""VISITREQMAST"" SET ""VRC_CLOSE"" = 'Y', ""VRC_CLOSEDUSCODE"" = ?, ""VRD_CLOSEDDATE"" =sysdate WHERE ""VRQ_SLNO"" = ? "
                _oleDbCommand.CommandText = ssql
                _oleDbCommand.Parameters.Clear()
                ' Parameter order must match the ? markers: closing user first, then the
                ' requisition serial; nulls are sent as empty strings.
                _oleDbCommand.Parameters.AddWithValue("@VRC_CLOSEDUSCODE", If(dtoAdmissionRequisition.VRC_CLOSEDUSCODE, String.Empty))
                _oleDbCommand.Parameters.AddWithValue("@VRQ_SLNO", If(dtoAdmissionRequisition.VRQ_SLNO, String.Empty))
                ' The affected row count is not checked, so a serial that matches no row updates
                ' nothing and the batch still commits.
                iRecAfct = _oleDbCommand.ExecuteNonQuery()
                dtoAdmissionRequisition = Nothing
            Next
            _oleDbTrans.Commit()
            _sqlCon.Close()
            Return True
        Catch ex As Exception
            ' Undoes any updates already run in this call, so a failure partway through the list
            ' leaves every requisition unchanged.
            If _oleDbTrans IsNot Nothing Then _oleDbTrans.Rollback()
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers see only False; the exception details go to the log written on the line
            ' above.
            Return False
        Finally
            _oleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
#End Region

End Class
