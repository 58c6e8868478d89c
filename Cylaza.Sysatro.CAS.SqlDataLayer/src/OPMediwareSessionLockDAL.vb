' Lists record locks for module 'OP' and clears them, and reports the current database session.
' Four fetch methods each read one kind of lock: an open visit in visit_doctors, or a transblcklog
' row for screen CBED, CRGN or CACL. All four alias their columns to one shared set of names, so a
' caller can show the results in one grid. KillSession takes the number of the fetch that produced
' a row, plus that row's keys, and clears the matching lock inside a transaction. Every method
' opens and disposes its own connection, and logs failures instead of throwing.
Imports System
Imports System.Web
Imports System.Data
Imports System.Data.OracleClient
Imports System.Data.OleDb
Imports System.Data.SqlTypes
Imports Cylaza.Sysatro.CAS.Core
Imports System.DateTime

Public Class OPMediwareSessionLockDAL
    ''Get user name of clinical module 
    Dim sClinicalUser As String = ""
    ''' <summary>
    ''' Returns visit_doctors rows for the given mhcode, joined to visitkey on the visit serial. A
    ''' row qualifies when OPC_VISITCOMPLETION is 'Y', the bill status is 'N' or null, and
    ''' opn_orasid is positive. Returns Nothing on any failure, so callers must tell Nothing apart
    ''' from an empty table.
    ''' </summary>
    Public Function case1fetchdata(ByVal mhcode As String) As System.Data.DataTable
        Dim _appSettings As New AppSettings
        Dim con As New OleDbConnection
        Dim Command As New OleDbCommand
        Dim dt As New DataTable
        Dim sSqlString As String = ""
        Try
            sClinicalUser = _appSettings.GetClinicalUser()
            con.ConnectionString = _appSettings.GetConnectionString()
            con.Open()
            Command.Connection = con
            sSqlString = sSqlString + "SELECT opn_orasid, "
            sSqlString = sSqlString + "  opn_oraSERIAL, "
            sSqlString = sSqlString + "  OPC_MACHINE, "
            sSqlString = sSqlString + "  OPC_OSUSER, "
            sSqlString = sSqlString + "  CLOSED_US_CODE, "
            ' Scalar subqueries fill docalias and uscalias, and each yields null when no doctor or
            ' user matches.
            sSqlString = sSqlString + "  (SELECT DOC_NAME FROM doctor WHERE do_code=visit_doctors.do_code "
            sSqlString = sSqlString + "  ) docalias, "
            sSqlString = sSqlString + "  (SELECT usc_alias FROM users WHERE us_code=visit_doctors.CLOSED_US_CODE "
            sSqlString = sSqlString + "  ) uscalias, "
            sSqlString = sSqlString + "  do_code, "
            sSqlString = sSqlString + "  VSC_SLNOUNIQ, "
            ' OP_NO, trc_screen and TRC_WEBSESSIONID are empty literals so this result has the
            ' same column names as the transblcklog cases. Oracle treats '' as null, so these come
            ' back as DBNull.
            sSqlString = sSqlString + "  ops_processdt,'' OP_NO, "
            sSqlString = sSqlString + "  pt_no, "
            sSqlString = sSqlString + "  '' trc_screen ,'' TRC_WEBSESSIONID "
            sSqlString = sSqlString + "FROM visit_doctors, "
            sSqlString = sSqlString + "  visitkey "
            sSqlString = sSqlString + "WHERE VSC_SLNOUNIQ          = visitkey.VSC_SLNO "
            sSqlString = sSqlString + "AND NVL(VSC_BILLSTATUS,'N') ='N' "
            sSqlString = sSqlString + "AND OPC_VISITCOMPLETION     ='Y' "
            ' opn_orasid > 0 excludes rows whose session id is null, zero or negative.
            sSqlString = sSqlString + "AND opn_orasid              > 0 and  visit_doctors.DOC_MHCODE = ?"
            ' OleDb binds ? placeholders by position, not by name, so the parameter name is only a
            ' label. A null mhcode becomes '', which Oracle compares as null, so it matches no
            ' rows.
            Command.Parameters.AddWithValue("DOC_MHCODE", If(mhcode, ""))

            Command.CommandText = sSqlString
            Using drr As OleDbDataReader = Command.ExecuteReader()
                dt.Load(drr)
            End Using
            con.Close()
            Return dt
        Catch ex As Exception
            ' Logs the class and method name, the message and the current request's RawUrl.
            ' Reading HttpContext.Current.Request assumes a web request is in progress. The
            ' exception is swallowed and Nothing is returned.
            Dim strProcedureName As String = System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name
            _appSettings.SaveTextToFile("Method : " & strProcedureName & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Runs on both paths, so the connection is released even when Open or ExecuteReader
            ' throws.
            Command.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns transblcklog locks for module 'OP' and screen 'CBED', inner-joined to opbillmast on
    ''' TRC_PKSLNO = opc_slno and filtered by MH_CODE. A lock appears only when a matching
    ''' opbillmast row exists.
    ''' </summary>
    Public Function case2fetchdata(ByVal mhcode As String) As System.Data.DataTable
        Dim _appSettings As New AppSettings
        Dim con As New OleDbConnection
        Dim Command As New OleDbCommand
        Dim dt As New DataTable
        Dim sSqlString As String = ""
        Try
            sClinicalUser = _appSettings.GetClinicalUser()
            con.ConnectionString = _appSettings.GetConnectionString()
            con.Open()
            Command.Connection = con
            ' Each transblcklog column is aliased to the name used by case1fetchdata, for example
            ' TRN_ORASID to opn_orasid and opc_slno to VSC_SLNOUNIQ. This lets grids and
            ' KillSession read every case by the same column names.
            sSqlString = sSqlString + "SELECT TRN_ORASID opn_orasid, "
            sSqlString = sSqlString + "  TRN_ORASERIAL opn_oraSERIAL, "
            sSqlString = sSqlString + "  trc_MACHINE OPC_MACHINE, "
            sSqlString = sSqlString + "  trc_OSUSER OPC_OSUSER, "
            sSqlString = sSqlString + "  trc_EDUSCODE CLOSED_US_CODE, "
            sSqlString = sSqlString + "  (SELECT DOC_NAME FROM doctor WHERE do_code=opbillmast.do_code "
            sSqlString = sSqlString + "  ) docalias, "
            ' uscalias comes from opbillmast.US_CODE, while the lock's trc_EDUSCODE is returned
            ' separately as CLOSED_US_CODE.
            sSqlString = sSqlString + "  (SELECT usc_alias FROM users WHERE us_code=opbillmast.US_CODE "
            sSqlString = sSqlString + "  ) uscalias, "
            sSqlString = sSqlString + "  do_code, "
            sSqlString = sSqlString + "  OP_NO,"
            sSqlString = sSqlString + "  opc_slno VSC_SLNOUNIQ, "
            sSqlString = sSqlString + "  TRD_DATE ops_processdt, "
            sSqlString = sSqlString + "  pt_no,trc_screen ,'' TRC_WEBSESSIONID "
            sSqlString = sSqlString + "FROM transblcklog, "
            sSqlString = sSqlString + "  opbillmast "
            sSqlString = sSqlString + "WHERE transblcklog.TRC_PKSLNO = opbillmast.opc_slno "
            sSqlString = sSqlString + "AND TRC_MODULE                ='OP' "
            sSqlString = sSqlString + "AND TRC_SCREEN                ='CBED' and MH_CODE = ?"
            Command.Parameters.AddWithValue("MH_CODE", If(mhcode, ""))

            Command.CommandText = sSqlString
            Using drr As OleDbDataReader = Command.ExecuteReader()
                dt.Load(drr)
            End Using
            con.Close()
            Return dt
        Catch ex As Exception
            Dim strProcedureName As String = System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name
            _appSettings.SaveTextToFile("Method : " & strProcedureName & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Command.Dispose()
            con.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Same query and column shape as case2fetchdata except that it selects screen 'CRGN'. Keep the
    ''' two in step if the shared column list changes.
    ''' </summary>
    Public Function case3fetchdata(ByVal mhcode As String) As System.Data.DataTable
        Dim _appSettings As New AppSettings
        Dim con As New OleDbConnection
        Dim Command As New OleDbCommand
        Dim dt As New DataTable
        Dim sSqlString As String = ""
        Try
            sClinicalUser = _appSettings.GetClinicalUser()
            con.ConnectionString = _appSettings.GetConnectionString()
            con.Open()
            Command.Connection = con
            sSqlString = sSqlString + "SELECT TRN_ORASID opn_orasid, "
            sSqlString = sSqlString + "  TRN_ORASERIAL opn_oraSERIAL, "
            sSqlString = sSqlString + "  trc_MACHINE OPC_MACHINE, "
            sSqlString = sSqlString + "  trc_OSUSER OPC_OSUSER, "
            sSqlString = sSqlString + "  trc_EDUSCODE CLOSED_US_CODE, "
            sSqlString = sSqlString + "  (SELECT DOC_NAME FROM doctor WHERE do_code=opbillmast.do_code "
            sSqlString = sSqlString + "  ) docalias, "
            sSqlString = sSqlString + "  (SELECT usc_alias FROM users WHERE us_code=opbillmast.US_CODE "
            sSqlString = sSqlString + "  ) uscalias, "
            sSqlString = sSqlString + "  do_code, "
            sSqlString = sSqlString + "  OP_NO,"
            sSqlString = sSqlString + "  opc_slno VSC_SLNOUNIQ, "
            sSqlString = sSqlString + "  TRD_DATE ops_processdt, "
            sSqlString = sSqlString + "  pt_no,trc_screen ,'' TRC_WEBSESSIONID "
            sSqlString = sSqlString + "FROM transblcklog, "
            sSqlString = sSqlString + "  opbillmast "
            sSqlString = sSqlString + "WHERE transblcklog.TRC_PKSLNO = opbillmast.opc_slno "
            sSqlString = sSqlString + "AND TRC_MODULE                ='OP' "
            sSqlString = sSqlString + "AND TRC_SCREEN                ='CRGN' and MH_CODE = ?"
            Command.Parameters.AddWithValue("MH_CODE", If(mhcode, ""))

            Command.CommandText = sSqlString
            Using drr As OleDbDataReader = Command.ExecuteReader()
                dt.Load(drr)
            End Using
            con.Close()
            Return dt
        Catch ex As Exception
            Dim strProcedureName As String = System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name
            _appSettings.SaveTextToFile("Method : " & strProcedureName & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Command.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns every 'OP'/'CACL' lock in transblcklog with no join and no MH_CODE filter, so locks
    ''' from all mhcodes are listed. The doctor, patient and alias columns are empty literals (null
    ''' in Oracle), and trc_pkslno is exposed as VSC_SLNOUNIQ.
    ''' </summary>
    Public Function case4fetchdata() As System.Data.DataTable
        Dim _appSettings As New AppSettings
        Dim con As New OleDbConnection
        Dim Command As New OleDbCommand
        Dim dt As New DataTable
        Dim sSqlString As String = ""
        Try
            sClinicalUser = _appSettings.GetClinicalUser()
            con.ConnectionString = _appSettings.GetConnectionString()
            con.Open()
            Command.Connection = con
            sSqlString = sSqlString + "SELECT TRN_ORASID opn_orasid, "
            sSqlString = sSqlString + "  TRN_ORASERIAL opn_oraSERIAL, "
            sSqlString = sSqlString + "  trc_MACHINE OPC_MACHINE, "
            sSqlString = sSqlString + "  trc_OSUSER OPC_OSUSER, "
            sSqlString = sSqlString + "  trc_EDUSCODE CLOSED_US_CODE,'' docalias,'' uscalias, "
            sSqlString = sSqlString + "  '' do_code, '' OP_NO,"
            sSqlString = sSqlString + "  trc_pkslno VSC_SLNOUNIQ, "
            sSqlString = sSqlString + "  TRD_DATE ops_processdt, "
            sSqlString = sSqlString + "  '' pt_no,trc_screen ,'' TRC_WEBSESSIONID "
            sSqlString = sSqlString + "FROM transblcklog "
            sSqlString = sSqlString + "WHERE TRC_MODULE ='OP' "
            ' The text has no placeholders, so no parameters are added before execution.
            sSqlString = sSqlString + "AND TRC_SCREEN   ='CACL'"
            Command.CommandText = sSqlString
            Using drr As OleDbDataReader = Command.ExecuteReader()
                dt.Load(drr)
            End Using
            con.Close()
            Return dt
        Catch ex As Exception
            Dim strProcedureName As String = System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name
            _appSettings.SaveTextToFile("Method : " & strProcedureName & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Command.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Clears one lock chosen by selectcase, which matches the fetch method number. '1' resets the
    ''' visit_doctors session columns and sets opc_visitcompletion to 'N'; '2', '3' and '4' delete
    ''' the transblcklog row for screen trcscrn and key trcslno. Only case '1' uses docode. orasid
    ''' and oraserial narrow the match, and an empty value matches a null column instead. Any other
    ''' selectcase leaves the command text empty, so ExecuteNonQuery throws and the method returns
    ''' False.
    ''' </summary>
    Public Function KillSession(ByVal selectcase As String, ByVal trcslno As String, ByVal docode As String, ByVal orasid As String, ByVal oraserial As String, ByVal trcscrn As String) As Boolean
        Dim _appSettings As New AppSettings
        Dim con As New OleDbConnection
        Dim Command As New OleDbCommand
        Dim dt As New DataTable
        Dim sSqlString As String = ""
        Dim trn As OleDbTransaction = Nothing
        Try
            sClinicalUser = _appSettings.GetClinicalUser()
            con.ConnectionString = _appSettings.GetConnectionString()
            con.Open()
            Command.Connection = con
            ' The command must be enlisted in the transaction before it executes, because OleDb
            ' rejects a command run on a connection that has a pending transaction.
            trn = con.BeginTransaction() 'Start Transaction
            Command.Transaction = trn
            If selectcase = "1" Then
                sSqlString = sSqlString + "UPDATE visit_doctors "
                ' Assigning '' stores null in Oracle, so case1fetchdata's opn_orasid > 0 filter no
                ' longer returns this row.
                sSqlString = sSqlString + "SET opc_visitcompletion = 'N',opn_orasid    ='', "
                sSqlString = sSqlString + "  opn_oraSERIAL   ='', "
                sSqlString = sSqlString + "  OPC_MACHINE     ='', "
                sSqlString = sSqlString + "  OPC_OSUSER      ='', "
                sSqlString = sSqlString + "  CLOSED_US_CODE  ='',"
                sSqlString = sSqlString + "  ops_processdt   =''"
                ' Each parameter is added right after its ? is appended, keeping the positional
                ' order that OleDb binding relies on. Reordering these lines would bind values to
                ' the wrong columns.
                sSqlString = sSqlString + "WHERE VSC_SLNOUNIQ= ? "
                Command.Parameters.AddWithValue("VSC_SLNOUNIQ", If(trcslno, ""))
                sSqlString = sSqlString + "AND do_code       = ? "
                Command.Parameters.AddWithValue("DO_CODE", If(docode, ""))
                ' An orasid of Nothing also takes the else branch, because VB string comparison
                ' treats Nothing as equal to "". The is-null branch adds no parameter, so the
                ' placeholder count still matches the parameter count.
                If orasid <> "" Then
                    sSqlString = sSqlString + "AND opn_orasid    = ? "
                    Command.Parameters.AddWithValue("OPN_ORASID", orasid)
                Else
                    sSqlString = sSqlString + "AND opn_orasid   is null  "
                End If
                If oraserial <> "" Then
                    sSqlString = sSqlString + "AND opn_oraserial = ? "
                    Command.Parameters.AddWithValue("OPN_ORASERIAL", oraserial)
                Else
                    sSqlString = sSqlString + "  AND opn_oraserial is null "
                End If

            End If
            ' Cases '2' and '3' share one DELETE. The screen comes from trcscrn rather than a
            ' literal, so it must carry the row's trc_screen value.
            If selectcase = "2" Or selectcase = "3" Then
                sSqlString = sSqlString + "DELETE "
                sSqlString = sSqlString + "FROM transblcklog "
                sSqlString = sSqlString + "WHERE TRC_MODULE  ='OP' "
                sSqlString = sSqlString + "AND TRC_SCREEN    = ? "
                Command.Parameters.AddWithValue("TRC_SCREEN", If(trcscrn, ""))
                sSqlString = sSqlString + "AND TRC_PKSLNO  = ? "
                Command.Parameters.AddWithValue("TRC_PKSLNO", If(trcslno, ""))
                If orasid <> "" Then
                    sSqlString = sSqlString + "AND TRN_ORASID     = ? "
                    Command.Parameters.AddWithValue("TRN_ORASID", orasid)
                Else
                    sSqlString = sSqlString + " AND TRN_ORASID  is null  "
                End If
                If oraserial <> "" Then
                    sSqlString = sSqlString + "  AND TRN_ORASERIAL = ? "
                    Command.Parameters.AddWithValue("TRN_ORASERIAL", oraserial)
                Else
                    sSqlString = sSqlString + " AND TRN_ORASERIAL is null  "
                End If

            End If
            ' Builds the same DELETE as cases '2' and '3', differing only in whitespace.
            If selectcase = "4" Then
                sSqlString = sSqlString + "DELETE "
                sSqlString = sSqlString + "FROM transblcklog "
                sSqlString = sSqlString + "WHERE TRC_MODULE  ='OP' "
                sSqlString = sSqlString + "AND TRC_SCREEN    = ? "
                Command.Parameters.AddWithValue("TRC_SCREEN", If(trcscrn, ""))
                sSqlString = sSqlString + "AND TRC_PKSLNO   = ? "
                Command.Parameters.AddWithValue("TRC_PKSLNO", If(trcslno, ""))
                If orasid <> "" Then
                    sSqlString = sSqlString + "AND TRN_ORASID     = ? "
                    Command.Parameters.AddWithValue("TRN_ORASID", orasid)
                Else
                    sSqlString = sSqlString + "AND TRN_ORASID   is null  "
                End If
                If oraserial <> "" Then
                    sSqlString = sSqlString + " AND TRN_ORASERIAL = ? "
                    Command.Parameters.AddWithValue("TRN_ORASERIAL", oraserial)
                Else
                    sSqlString = sSqlString + "  AND TRN_ORASERIAL is null  "
                End If

            End If


            Command.CommandText = sSqlString
            ' The affected row count is ignored. A lock that was already cleared updates or
            ' deletes zero rows, and the method still commits and returns True.
            Command.ExecuteNonQuery()
            trn.Commit()
            con.Close()
            Return True
        Catch ex As Exception
            If trn IsNot Nothing Then
                If trn IsNot Nothing Then trn.Rollback()
            End If
            Dim strProcedureName As String = System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name
            _appSettings.SaveTextToFile("Method : " & strProcedureName & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            Command.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns one row with terminal, osuser, SID and SERIAL# from v$session for the session of the
    ''' connection opened here, found through sys_context('USERENV','SID'). The database user needs
    ''' read access to v$session.
    ''' </summary>
    Public Function getVSesion() As System.Data.DataTable
        Dim _appSettings As New AppSettings
        Dim con As New OleDbConnection
        Dim Command As New OleDbCommand
        Dim dt As New DataTable
        Dim sSqlString As String = ""
        Try
            sClinicalUser = _appSettings.GetClinicalUser()
            con.ConnectionString = _appSettings.GetConnectionString()
            con.Open()
            Command.Connection = con
            sSqlString = "  select terminal , osuser,SID,SERIAL# "
            sSqlString = sSqlString + "    from v$session where SID in (SELECT sys_context('USERENV', 'SID') FROM DUAL)  "
            Command.CommandText = sSqlString
            Using drr As OleDbDataReader = Command.ExecuteReader()
                dt.Load(drr)
            End Using
            con.Close()
            Return dt
        Catch ex As Exception
            Dim strProcedureName As String = System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name
            _appSettings.SaveTextToFile("Method : " & strProcedureName & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Command.Dispose()
            con.Dispose()
        End Try
    End Function
End Class
