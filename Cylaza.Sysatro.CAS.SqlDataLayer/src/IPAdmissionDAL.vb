' Reads and updates inpatient admission data through OleDb against an Oracle database, for a
' hospital code that the caller passes in. Each method builds its own connection from
' AppSettings.GetConnectionString, runs one query or a batch of updates, and disposes the command
' and connection in Finally. No connection or command is shared between calls, so they can be made
' in any order. Hospital codes and ids are bound as positional ? parameters, while requisition
' dates are written into the SQL text. Failures are logged through AppSettings.SaveTextToFile.
' After that, most readers return Nothing, IpPrinterHead rethrows, and the updater returns False.
Imports Cylaza.Sysatro.CAS.Core
Imports System
Imports System.Web

Imports System.Reflection
Imports System.Data
Imports System.Collections.Generic
Imports System.Linq

Imports System.Globalization

Partial Public Class IPAdmissionDAL

    Private Count As Integer = 1
    Private TempCncode As String = ""
    Private TempOuCode As String = ""
    Private BillMastCount As Integer = 1
    Private BillTempOuCode As String = ""
    Private BilltempCnCode As String = ""

    ''' <summary>
    ''' Returns IPD_WDATE from the ipparam row for the hospital code as a string, using
    ''' ExecuteScalar, which takes the first column of the first row. If no row matches,
    ''' ExecuteScalar gives Nothing and CStr keeps it Nothing. A NULL column value arrives as
    ''' DBNull, which CStr cannot convert, so that case ends in the Catch block.
    ''' </summary>
    Public Function GetIpParamDate(ByVal mhcode As String) As String
        Dim mAppSettingsDal As AppSettings
        Dim mOleDbCommand As OleDb.OleDbCommand
        Dim mOleDbConnection As New OleDb.OleDbConnection
        mAppSettingsDal = New AppSettings()
        mOleDbCommand = New OleDb.OleDbCommand
        Dim sqlQuery As String = ""

        Try
            mOleDbConnection.ConnectionString = mAppSettingsDal.GetConnectionString()
            mOleDbConnection.Open()
            mOleDbCommand.Connection = mOleDbConnection
            sqlQuery = " select IPPARAM.IPD_WDATE from ipparam where mh_code =? "
            mOleDbCommand.CommandText = sqlQuery
            mOleDbCommand.Parameters.AddWithValue("?", If(mhcode, ""))
            Dim wDate As String = CStr(mOleDbCommand.ExecuteScalar())
            mOleDbConnection.Close()
            GetIpParamDate = wDate
        Catch ex As Exception
            ' The log line names the class and method through reflection and appends the request's
            ' RawUrl. Reading RawUrl needs HttpContext.Current, so this error path depends on
            ' running inside a web request.
            mAppSettingsDal.SaveTextToFile("Method : " + MethodInfo.GetCurrentMethod().DeclaringType.Name + " : " + MethodInfo.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            mOleDbConnection.Dispose()
            ' The function result was never assigned on this path, so leaving here returns
            ' Nothing. Finally still runs after Exit Function.
            Exit Function
        Finally
            mOleDbConnection.Dispose()
            mOleDbCommand.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Loads the six IPN_* columns from ipparam for the hospital code into a DataTable, with one
    ''' row per matching ipparam record. If the code has no record, the table is empty.
    ''' </summary>
    Public Function IpPrinterHead(Optional ByVal mhcode As String = "") As DataTable
        Dim mAppSettingsDal As AppSettings = New AppSettings()
        Dim dtPrinterHead As DataTable
        Dim mOleDbCommand As OleDb.OleDbCommand
        Dim mOleDbConnection As New OleDb.OleDbConnection
        mOleDbCommand = New OleDb.OleDbCommand
        dtPrinterHead = New DataTable
        Dim sqlQuery As String = ""

        Try
            mOleDbConnection.ConnectionString = mAppSettingsDal.GetConnectionString()
            mOleDbConnection.Open()
            mOleDbCommand.Connection = mOleDbConnection
            sqlQuery = "select IPN_FORWARD,IPN_BACKWARD,Ipn_Bedskfw,Ipn_Bedskbk,IPN_STKFORW,IPN_STKBACK from ipparam where MH_CODE = ? "
            mOleDbCommand.CommandText = sqlQuery
            ' The Optional default is "", and If also turns an explicit Nothing into "", so the
            ' bound value is never a null reference.
            mOleDbCommand.Parameters.AddWithValue("?", If(mhcode, ""))
            Using dr = mOleDbCommand.ExecuteReader
                dtPrinterHead.Load(dr)
            End Using
            mOleDbConnection.Close()
            IpPrinterHead = dtPrinterHead
        Catch ex As Exception
            mAppSettingsDal.SaveTextToFile("Method : " + MethodInfo.GetCurrentMethod().DeclaringType.Name + " : " + MethodInfo.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Unlike the other readers, this one logs the error and then rethrows it wrapped, so
            ' callers get an exception instead of Nothing. Finally still disposes the command and
            ' connection.
            Throw New Exception("Failed ", ex)
        Finally
            mOleDbCommand.Dispose()
            mOleDbConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Lists the counters with CNC_STATUS 'Y' whose ICC_MHCODE matches the hospital code, sorted by
    ''' CNC_DESC. Returns Nothing if opening, querying or loading fails.
    ''' </summary>
    Public Function GetCounter(ByVal Mhcode As String) As DataTable
        Dim mAppSettingsDal As AppSettings = New AppSettings()
        Dim dtCounter As DataTable
        Dim mOleDbConnection As OleDb.OleDbConnection
        Dim mOleDbCommand As New OleDb.OleDbCommand
        mOleDbConnection = New OleDb.OleDbConnection
        Dim sqlQuery As String = ""
        dtCounter = New DataTable

        Try
            mOleDbConnection.ConnectionString = mAppSettingsDal.GetConnectionString()
            mOleDbConnection.Open()
            mOleDbCommand.Connection = mOleDbConnection
            sqlQuery = " SELECT    IPCOUNTER.CN_CODE         ,   "
            sqlQuery = sqlQuery + "            IPCOUNTER.CNC_DESC         , "
            sqlQuery = sqlQuery + "            IPCOUNTER.CNC_ALIAS         ,     "
            sqlQuery = sqlQuery + "            IPCOUNTER.CNC_STATUS     ,       "
            sqlQuery = sqlQuery + "            IPCOUNTER.US_CODE         , "
            sqlQuery = sqlQuery + "            IPCOUNTER.ct_Code            ,  "
            sqlQuery = sqlQuery + "            IPCOUNTER.bl_code             "
            sqlQuery = sqlQuery + "FROM        IPCOUNTER       "
            sqlQuery = sqlQuery + "WHERE        (IPCOUNTER.CNC_STATUS = 'Y' )   "
            sqlQuery = sqlQuery + "AND         (ICC_MHCODE                  =?)   "
            sqlQuery = sqlQuery + "ORDER BY CNC_DESC "
            mOleDbCommand.CommandText = sqlQuery
            mOleDbCommand.Parameters.AddWithValue("?", If(Mhcode, ""))
            Using dr = mOleDbCommand.ExecuteReader
                dtCounter.Load(dr)
            End Using
            ' The connection is not closed explicitly here; disposing it in Finally closes it.
            GetCounter = dtCounter
        Catch ex As Exception
            mAppSettingsDal.SaveTextToFile("Method : " + MethodInfo.GetCurrentMethod().DeclaringType.Name + " : " + MethodInfo.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            GetCounter = Nothing
            Exit Function
        Finally
            mOleDbCommand.Dispose()
            mOleDbConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Get Admission Requisition Details
    ''' </summary>
    ''' <returns>Datatable</returns>
    Public Function GetAdmissionRequisition(ByVal type As String, ByVal HoCode As String, ByVal vdate As Date) As DataTable

        Dim mAppSettingsDal As AppSettings = New AppSettings()
        Dim mOleDbConnection As New OleDb.OleDbConnection
        Dim mOleDbCommand As New OleDb.OleDbCommand
        Dim sqlQuery As String = ""
        Dim dsMorbidTable As DataTable = New DataTable

        Try
            mOleDbConnection.ConnectionString = mAppSettingsDal.GetConnectionString()
            mOleDbConnection.Open()
            mOleDbCommand.Connection = mOleDbConnection
            ' The inner AdmReqst union has two branches with the same column list. The first gives
            ' admission requests (VSC_TYPE 'A') that are neither closed nor cancelled. The second
            ' gives OB requests (VSC_TYPE 'P') whose OBREGISTRATION row has OBC_STATUS 'B' and no
            ' OBC_CANCEL. Each branch holds one ? for VRC_MHCODE, which is why the hospital code
            ' is bound twice below.
            sqlQuery = " SELECT * "

            sqlQuery = sqlQuery + "  FROM (SELECT VISITREQMAST.VRQ_SLNO, "
            ' TRUNC drops the time of day, so the outer equality against a midnight TO_DATE
            ' matches every request made on that calendar day.
            sqlQuery = sqlQuery + "               TRUNC (VISITREQMAST.VRD_DATE) VRD_DATE, "
            sqlQuery = sqlQuery + "               VISITREQMAST.PT_NO, "
            sqlQuery = sqlQuery + "               INITCAP (PATIENT.PTC_PTNAME) PTC_PTNAME, "
            sqlQuery = sqlQuery + "               VISITREQMAST.do_code, "
            sqlQuery = sqlQuery + "               SALUTATION.SAC_ALIAS, "
            sqlQuery = sqlQuery + "               VISITREQMAST.VRC_REQBY, "
            sqlQuery = sqlQuery + "               VISITREQMAST.VRC_REMARKS, "
            sqlQuery = sqlQuery + "               TO_CHAR (VISITREQMAST.VRD_VISITDATE, 'dd/mm/yyyy') "
            sqlQuery = sqlQuery + "                  VRD_VISITDATE, "
            sqlQuery = sqlQuery + "               VISITREQMAST.VSC_TYPE, "
            sqlQuery = sqlQuery + "               VISITREQMAST.VRC_CANCEL, "
            sqlQuery = sqlQuery + "               VISITREQMAST.VRC_CLOSE, "
            sqlQuery = sqlQuery + "               VISITREQMAST.VSC_SLNO, "
            sqlQuery = sqlQuery + "               VISITREQMAST.US_CODE, "
            sqlQuery = sqlQuery + "               VISITREQMAST.VRC_CLOSEDUSCODE, "
            sqlQuery = sqlQuery + "               VISITREQMAST.VRD_CLOSEDDATE, "
            sqlQuery = sqlQuery + "               VISITREQMAST.VSC_OBSTATUS, "
            ' Assessmnt is 'Y' when the patient has a final assessment with reason 'AD' and a
            ' non-zero PAN_CODE. It is 'N' when no such assessment exists, because NVL turns the
            ' missing value into 0 and DECODE maps 0 to 'N'. As scalar subqueries, this one and
            ' the PAN_CODE column below must find at most one such row per patient.
            sqlQuery = sqlQuery + "               DECODE ( "
            sqlQuery = sqlQuery + "                  NVL ( "
            sqlQuery = sqlQuery + "                     (SELECT PAN_CODE "
            sqlQuery = sqlQuery + "                        FROM PATIENTASSESSMENT "
            sqlQuery = sqlQuery + "                       WHERE     PT_NO = VISITREQMAST.PT_NO "
            sqlQuery = sqlQuery + "                             AND PATIENTASSESSMENT.PAC_FINALASSESSMENT = 'Y' "
            sqlQuery = sqlQuery + "                             AND PAC_ASSREASONCODE = 'AD'), "
            sqlQuery = sqlQuery + "                     0), "
            sqlQuery = sqlQuery + "                  0, 'N', "
            sqlQuery = sqlQuery + "                  'Y') "
            sqlQuery = sqlQuery + "                  Assessmnt, "
            sqlQuery = sqlQuery + "               (SELECT PAN_CODE "
            sqlQuery = sqlQuery + "                  FROM PATIENTASSESSMENT "
            sqlQuery = sqlQuery + "                 WHERE     PT_NO = VISITREQMAST.PT_NO "
            sqlQuery = sqlQuery + "                       AND PATIENTASSESSMENT.PAC_FINALASSESSMENT = 'Y' "
            sqlQuery = sqlQuery + "                       AND PAC_ASSREASONCODE = 'AD') "
            sqlQuery = sqlQuery + "                  PAN_CODE, "
            ' d1 is the doctor named by DO_CODE and d2 the doctor named by VRC_REQBY. These are
            ' inner joins, so a request whose codes match no DOCTOR or SALUTATION row is left out.
            sqlQuery = sqlQuery + "               d1.DOC_NAME RefferedBy, "
            sqlQuery = sqlQuery + "               d2.DOC_NAME RefferedTo "
            sqlQuery = sqlQuery + "          FROM VISITREQMAST, "
            sqlQuery = sqlQuery + "               PATIENT, "
            sqlQuery = sqlQuery + "               DOCTOR d1, "
            sqlQuery = sqlQuery + "               DOCTOR d2, "
            sqlQuery = sqlQuery + "               SALUTATION "
            sqlQuery = sqlQuery + "         WHERE     VISITREQMAST.PT_NO = PATIENT.PT_NO "
            sqlQuery = sqlQuery + "               AND (VISITREQMAST.VSC_TYPE = 'A') "
            sqlQuery = sqlQuery + "               AND VISITREQMAST.VRC_MHCODE = ? "
            sqlQuery = sqlQuery + "               AND VISITREQMAST.VRC_CLOSE IS NULL "
            sqlQuery = sqlQuery + "               AND VISITREQMAST.VRC_CANCEL IS NULL "
            sqlQuery = sqlQuery + "               AND VISITREQMAST.DO_CODE = d1.DO_CODE "
            sqlQuery = sqlQuery + "               AND SALUTATION.SA_CODE = PATIENT.SA_CODE "
            sqlQuery = sqlQuery + "               AND VISITREQMAST.VRC_REQBY = d2.DO_CODE "
            sqlQuery = sqlQuery + "        UNION ALL "
            sqlQuery = sqlQuery + "        SELECT VISITREQMAST.VRQ_SLNO, "
            ' Column names in a UNION ALL come from the first branch, so this unaliased TRUNC
            ' still appears as VRD_DATE, and the outer filter applies to both branches.
            sqlQuery = sqlQuery + "               TRUNC (VISITREQMAST.VRD_DATE), "
            sqlQuery = sqlQuery + "               VISITREQMAST.PT_NO, "
            sqlQuery = sqlQuery + "               INITCAP (PATIENT.PTC_PTNAME) PTC_PTNAME, "
            sqlQuery = sqlQuery + "               VISITREQMAST.do_code, "
            sqlQuery = sqlQuery + "               SALUTATION.SAC_ALIAS, "
            sqlQuery = sqlQuery + "               VISITREQMAST.VRC_REQBY, "
            sqlQuery = sqlQuery + "               VISITREQMAST.VRC_REMARKS, "
            sqlQuery = sqlQuery + "               TO_CHAR (VISITREQMAST.VRD_VISITDATE, 'dd/mm/yyyy') "
            sqlQuery = sqlQuery + "                  VRD_VISITDATE, "
            sqlQuery = sqlQuery + "               VISITREQMAST.VSC_TYPE, "
            sqlQuery = sqlQuery + "               VISITREQMAST.VRC_CANCEL, "
            sqlQuery = sqlQuery + "               VISITREQMAST.VRC_CLOSE, "
            sqlQuery = sqlQuery + "               VISITREQMAST.VSC_SLNO, "
            sqlQuery = sqlQuery + "               VISITREQMAST.US_CODE, "
            sqlQuery = sqlQuery + "               VISITREQMAST.VRC_CLOSEDUSCODE, "
            sqlQuery = sqlQuery + "               VISITREQMAST.VRD_CLOSEDDATE, "
            sqlQuery = sqlQuery + "               VISITREQMAST.VSC_OBSTATUS, "
            sqlQuery = sqlQuery + "               DECODE ( "
            sqlQuery = sqlQuery + "                  NVL ( "
            sqlQuery = sqlQuery + "                     (SELECT PAN_CODE "
            sqlQuery = sqlQuery + "                        FROM PATIENTASSESSMENT "
            sqlQuery = sqlQuery + "                       WHERE     PT_NO = VISITREQMAST.PT_NO "
            sqlQuery = sqlQuery + "                             AND PATIENTASSESSMENT.PAC_FINALASSESSMENT = 'Y' "
            sqlQuery = sqlQuery + "                             AND PAC_ASSREASONCODE = 'AD'), "
            sqlQuery = sqlQuery + "                     0), "
            sqlQuery = sqlQuery + "                  0, 'N', "
            sqlQuery = sqlQuery + "                  'Y') "
            sqlQuery = sqlQuery + "                  Assessmnt, "
            sqlQuery = sqlQuery + "               (SELECT PAN_CODE "
            sqlQuery = sqlQuery + "                  FROM PATIENTASSESSMENT "
            sqlQuery = sqlQuery + "                 WHERE     PT_NO = VISITREQMAST.PT_NO "
            sqlQuery = sqlQuery + "                       AND PATIENTASSESSMENT.PAC_FINALASSESSMENT = 'Y' "
            sqlQuery = sqlQuery + "                       AND PAC_ASSREASONCODE = 'AD') "
            sqlQuery = sqlQuery + "                  PAN_CODE, "
            sqlQuery = sqlQuery + "               d1.DOC_NAME RefferedBy, "
            sqlQuery = sqlQuery + "               d2.DOC_NAME RefferedTo "
            sqlQuery = sqlQuery + "          FROM VISITREQMAST, "
            sqlQuery = sqlQuery + "               PATIENT, "
            sqlQuery = sqlQuery + "               obregistration, "
            sqlQuery = sqlQuery + "               DOCTOR d1, "
            sqlQuery = sqlQuery + "               DOCTOR d2, "
            sqlQuery = sqlQuery + "               SALUTATION "
            sqlQuery = sqlQuery + "         WHERE     VISITREQMAST.PT_NO = PATIENT.PT_NO "
            sqlQuery = sqlQuery + "               AND VISITREQMAST.VRQ_SLNO = OBREGISTRATION.VRQ_SLNO "
            sqlQuery = sqlQuery + "               AND (OBREGISTRATION.OBC_STATUS = 'B') "
            sqlQuery = sqlQuery + "               AND (VISITREQMAST.VSC_TYPE = 'P') "
            sqlQuery = sqlQuery + "               AND VISITREQMAST.VRC_MHCODE = ? "
            sqlQuery = sqlQuery + "               AND OBREGISTRATION.OBC_CANCEL IS NULL "
            sqlQuery = sqlQuery + "               AND VISITREQMAST.DO_CODE = d1.DO_CODE "
            sqlQuery = sqlQuery + "               AND SALUTATION.SA_CODE = PATIENT.SA_CODE "
            ' The date goes into the SQL as dd/MM/yyyy text built with InvariantCulture, so its
            ' digits and separators do not depend on the server culture. TO_DATE reads it back
            ' with the matching mask.
            sqlQuery = sqlQuery + "               AND VISITREQMAST.VRC_REQBY = d2.DO_CODE) AdmReqst " + _
                                    " where AdmReqst.VRD_DATE = TO_DATE('" + vdate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) + "', 'dd/mm/yyyy') "

            ' type narrows the union to one branch: "AdmissionRequest" keeps the 'A' rows and
            ' "OBRequest" keeps the 'P' rows. Any other value, including Nothing, matches neither
            ' test, so both branches are returned.
            If type = "AdmissionRequest" Then

                sqlQuery = sqlQuery + "and AdmReqst.VSC_TYPE = 'A' "

            End If

            If type = "OBRequest" Then
                sqlQuery = sqlQuery + "and (AdmReqst.VSC_TYPE ='P') "

            End If

            mOleDbCommand.CommandText = sqlQuery
            ' OleDb binds ? placeholders by position, not by name, so the two values are added in
            ' placeholder order: first for the 'A' branch, then for the 'P' branch.
            mOleDbCommand.Parameters.AddWithValue("?", If(HoCode, ""))
            mOleDbCommand.Parameters.AddWithValue("?", If(HoCode, ""))
            Using dr = mOleDbCommand.ExecuteReader

                dsMorbidTable.Load(dr)
            End Using

            mOleDbConnection.Close()
            GetAdmissionRequisition = dsMorbidTable
        Catch ex As Exception

            mAppSettingsDal.SaveTextToFile("Method : " + MethodInfo.GetCurrentMethod().DeclaringType.Name + " : " + MethodInfo.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            GetAdmissionRequisition = Nothing
            Exit Function
        Finally
            mOleDbCommand.Dispose()
            mOleDbConnection.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Closes each listed requisition, matched on VRQ_SLNO, by setting VRC_CLOSE to 'Y' and
    ''' recording the closing user and the database's sysdate. All updates share one transaction:
    ''' either every item is applied and True is returned, or the first failure rolls back the
    ''' earlier updates and False is returned. An empty list runs no update, commits, and returns
    ''' True.
    ''' </summary>
    Public Function UpdateAdmissionRequisition(List As List(Of AdmissionRequisitionDto)) As Boolean
        Dim mAppSettingsDal As AppSettings = New AppSettings()
        Dim mOleDbConnection As New OleDb.OleDbConnection
        Dim mOleDbCommand As New OleDb.OleDbCommand
        Dim sqlQuery As String = ""
        Dim dsMorbidTable As DataTable = New DataTable
        Dim RowCount As Integer
        Dim mTrans As OleDb.OleDbTransaction = Nothing

        Try
            mOleDbConnection.ConnectionString = mAppSettingsDal.GetConnectionString()
            mOleDbConnection.Open()
            mOleDbCommand.Connection = mOleDbConnection
            RowCount = 0
            ' The transaction is also set on the command, because OleDb refuses to run a command
            ' on a connection with a pending transaction unless the command carries that
            ' transaction.
            mTrans = mOleDbConnection.BeginTransaction
            mOleDbCommand.Transaction = mTrans
            For Each _single In List
                Dim Listdto As AdmissionRequisitionDto = _single
                sqlQuery = " "
                sqlQuery = sqlQuery + "UPDATE ""VISITREQMAST"" SET ""VRC_CLOSE"" = 'Y', ""VRC_CLOSEDUSCODE"" = ?, ""VRD_CLOSEDDATE"" =sysdate WHERE ""VRQ_SLNO"" = ? "
                mOleDbCommand.CommandText = sqlQuery
                ' The same command is reused for every item, so the previous item's parameters are
                ' cleared first. Without this they would stay first in the positional list, and
                ' the new values would never bind to the placeholders.
                mOleDbCommand.Parameters.Clear()
                mOleDbCommand.Parameters.AddWithValue("?", If(Listdto.VRC_CLOSEDUSCODE, ""))
                mOleDbCommand.Parameters.AddWithValue("?", If(Listdto.VRQ_SLNO, ""))
                ' A VRQ_SLNO that matches no row updates nothing and raises no error, so the batch
                ' still commits.
                RowCount = mOleDbCommand.ExecuteNonQuery()

            Next
            ' Commit is reached only after every update has succeeded. The Close that follows is
            ' repeated by Dispose in Finally.
            mTrans.Commit()
            mOleDbConnection.Close()
            Return True
        Catch ex As Exception
            ' mTrans is still Nothing if opening the connection or starting the transaction
            ' failed, and the rollback is skipped in that case.
            If mTrans IsNot Nothing Then mTrans.Rollback()
            mAppSettingsDal.SaveTextToFile("Method : " + MethodInfo.GetCurrentMethod().DeclaringType.Name + " : " + MethodInfo.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            mOleDbCommand.Dispose()
            mOleDbConnection.Dispose()
        End Try

    End Function
 
    ''' <summary>
    ''' Lists inpatients for the hospital code who have a pending discharge request
    ''' (IPC_DICREQSTATUS 'Y' and IPC_STATUS null). Each row is joined to its bed, nurse station,
    ''' doctor and salutation, and only rows whose request date equals vdate are kept.
    ''' </summary>
    Public Function GetDischargeRequisition(ByVal HoCode As String, vdate As Date) As DataTable
        Dim mOleDbConnection As New OleDb.OleDbConnection
        Dim mAppSettingsDal As AppSettings = New AppSettings()
        Dim mOleDbCommand As New OleDb.OleDbCommand
        Dim sqlQuery As String = ""
        Dim dsMorbidTable As DataTable = New DataTable

        Try
            mOleDbConnection.ConnectionString = mAppSettingsDal.GetConnectionString()
            mOleDbConnection.Open()
            mOleDbCommand.Connection = mOleDbConnection
            sqlQuery = " SELECT * "
            ' Each DISREQUESTDETL scalar subquery takes the first non-cancelled request row for
            ' the admission through ROWNUM = 1. There is no ORDER BY, so when several rows exist
            ' the one picked is not fixed, and the four subqueries pick independently. An
            ' admission with no such row gets a NULL reqdate and so never passes the outer date
            ' filter.
            sqlQuery = sqlQuery + "  FROM (SELECT (SELECT DISTINCT "
            sqlQuery = sqlQuery + "   TRUNC (DISREQUESTDETL.REQ_DATE) REQ_DATE             "
            sqlQuery = sqlQuery + "          FROM DISREQUESTDETL "
            sqlQuery = sqlQuery + "         WHERE     ip_no = ipadmiss.IP_NO "
            sqlQuery = sqlQuery + "               AND DISREQUESTDETL.CANCEL_DATE IS NULL "
            sqlQuery = sqlQuery + "               AND ROWNUM = 1) "
            sqlQuery = sqlQuery + "          reqdate, "
            sqlQuery = sqlQuery + "       bed.BDC_NO, "
            sqlQuery = sqlQuery + "       nurstation.NSC_DESC, "
            sqlQuery = sqlQuery + "       doctor.DOC_NAME, "
            sqlQuery = sqlQuery + "       ipadmiss.IP_NO, "
            sqlQuery = sqlQuery + "       ipadmiss.PT_NO, "
            sqlQuery = sqlQuery + "       ipadmiss.PTC_PTNAME, "
            sqlQuery = sqlQuery + "       SALUTATION.SAC_ALIAS, "
            sqlQuery = sqlQuery + "       (SELECT TO_CHAR (DISREQUESTDETL.DISCHARGE_DATE, 'dd/mm/yyyy') "
            sqlQuery = sqlQuery + "                  DISCHARGE_DATE "
            sqlQuery = sqlQuery + "          FROM DISREQUESTDETL "
            sqlQuery = sqlQuery + "         WHERE     ip_no = ipadmiss.IP_NO "
            sqlQuery = sqlQuery + "               AND DISREQUESTDETL.CANCEL_DATE IS NULL "
            sqlQuery = sqlQuery + "               AND ROWNUM = 1) "
            sqlQuery = sqlQuery + "          DISCHARGE_DATE, "
            sqlQuery = sqlQuery + "       (SELECT DISCH_REASON "
            sqlQuery = sqlQuery + "          FROM DISREQUESTDETL "
            sqlQuery = sqlQuery + "         WHERE     ip_no = ipadmiss.IP_NO "
            sqlQuery = sqlQuery + "               AND DISREQUESTDETL.CANCEL_DATE IS NULL "
            sqlQuery = sqlQuery + "               AND ROWNUM = 1) "
            sqlQuery = sqlQuery + "          ReasonCode, "
            ' Here the one-letter discharge reason is expanded to text, while ReasonCode above
            ' keeps the raw letter. A letter that is not in this list yields NULL.
            sqlQuery = sqlQuery + "       (SELECT DECODE (DISREQUESTDETL.DISCH_REASON, "
            sqlQuery = sqlQuery + "                       'R', 'Recovered', "
            sqlQuery = sqlQuery + "                       'E', 'Expired', "
            sqlQuery = sqlQuery + "                       'Q', 'Discharge on Request', "
            sqlQuery = sqlQuery + "                       'U', 'Unchabged', "
            sqlQuery = sqlQuery + "                       'D', 'Diagnosis Only', "
            sqlQuery = sqlQuery + "                       'A', 'Absconded', "
            sqlQuery = sqlQuery + "                       'T', 'Autopsy', "
            sqlQuery = sqlQuery + "                       'H', 'Transfer to Other hospital', "
            sqlQuery = sqlQuery + "                       'O', 'Others') "
            sqlQuery = sqlQuery + "                  DISCH_REASON "
            sqlQuery = sqlQuery + "          FROM DISREQUESTDETL "
            sqlQuery = sqlQuery + "         WHERE     ip_no = ipadmiss.IP_NO "
            sqlQuery = sqlQuery + "               AND DISREQUESTDETL.CANCEL_DATE IS NULL "
            sqlQuery = sqlQuery + "               AND ROWNUM = 1) "
            sqlQuery = sqlQuery + "          DISCH_REASON "
            sqlQuery = sqlQuery + "  FROM ipadmiss, "
            sqlQuery = sqlQuery + "       bed, "
            sqlQuery = sqlQuery + "       nurstation, "
            sqlQuery = sqlQuery + "       doctor, "
            sqlQuery = sqlQuery + "       SALUTATION "
            sqlQuery = sqlQuery + " WHERE     ipadmiss.BD_CODE = bed.BD_CODE "
            sqlQuery = sqlQuery + "       AND bed.NS_CODE = nurstation.NS_CODE "
            sqlQuery = sqlQuery + "       AND ipadmiss.DO_CODE = doctor.DO_CODE "
            sqlQuery = sqlQuery + "       AND SALUTATION.SA_CODE = IPADMISS.SA_CODE "
            sqlQuery = sqlQuery + "       AND ipadmiss.IPC_DICREQSTATUS = 'Y' "
            sqlQuery = sqlQuery + "       AND ipadmiss.IPC_MHCODE = ? "
            sqlQuery = sqlQuery + "       AND ipadmiss.IPC_STATUS IS NULL) DisReqst "
            ' The outer filter uses the alias REQDATE. Oracle folds unquoted names to upper case,
            ' so reqdate and REQDATE name the same column. The date is formatted the same way as
            ' in GetAdmissionRequisition.
            sqlQuery = sqlQuery + " WHERE DisReqst.REQDATE = TO_DATE ('" + vdate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) + "', 'dd/mm/yyyy') "
            mOleDbCommand.CommandText = sqlQuery
            mOleDbCommand.Parameters.AddWithValue("?", If(HoCode, ""))
            Using dr = mOleDbCommand.ExecuteReader
                dsMorbidTable.Load(dr)
            End Using
            mOleDbConnection.Close()
            GetDischargeRequisition = dsMorbidTable
        Catch ex As Exception
            mAppSettingsDal.SaveTextToFile("Method : " + MethodInfo.GetCurrentMethod().DeclaringType.Name + " : " + MethodInfo.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Like the other readers, this returns Nothing on failure, so an error is not
            ' mistaken for having no requests.
            GetDischargeRequisition = Nothing
            Exit Function
        Finally
            mOleDbCommand.Dispose()
            mOleDbConnection.Dispose()
        End Try
    End Function

End Class
