' Reads and releases inpatient record locks held in an Oracle database. Each fetch method opens
' its own OleDb connection from AppSettings and runs one query filtered by a positional mhcode
' parameter. The results use a shared set of column aliases (opn_orasid, opn_oraSERIAL,
' OPC_MACHINE, OPC_OSUSER, VSC_SLNOUNIQ, ops_processdt and others), so callers can read any of
' them by the same names. KillSession then clears, marks or deletes one lock, matched by screen,
' record serial and either the Oracle SID/serial or the web session id. DissummaryKillSession does
' the same for the DISCHARGEUSER rows that casedissummary and CheckUserSession read. Errors are
' logged through AppSettings.SaveTextToFile and returned as Nothing or False, never thrown.
Imports System.Data.SqlClient
Imports System.Web

Public Class SysatroSessionLockDAL
    ''' <summary>
    ''' Overwritten with AppSettings.GetClinicalUser() at the start of every method. Only the three
    ''' DISCHARGEUSER methods read it, as a prefix joined to that table name.
    ''' </summary>
    Dim sClinicalUser As String = ""

    ''' <summary>
    ''' Lists lock rows from transblckIPlog that still have trc_notrelease = 'N', for two IP
    ''' screens. 'IPRD' locks are joined to disbillmast by dmc_slno, and 'IPRA' locks are joined
    ''' through ipadvance to ipadmiss. The advance branch has no doctor or user, so it supplies ''
    ''' for do_code, docalias and uscalias. UNION ALL needs both branches to have the same number of
    ''' columns in the same order, so a column added to one branch must be added to the other.
    ''' </summary>
    Public Function case4fetchdata(ByVal mhcode As String) As DataTable
        Dim goAppSettings As New AppSettings
        Dim cn As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim dataTbl As New DataTable
        Dim strSql As String = ""
        Try
            sClinicalUser = goAppSettings.GetClinicalUser()
            cn.ConnectionString = goAppSettings.GetConnectionString()
            cn.Open()
            cmd.Connection = cn
            ' TRN_ORASID and TRN_ORASERIAL come back as opn_orasid and opn_oraSERIAL, the same
            ' names case1fetchdata uses. They are also the columns KillSession matches in cases
            ' '8', '9' and '10'.
            strSql = " select  TRN_ORASID opn_orasid,TRN_ORASERIAL opn_oraSERIAL,trc_MACHINE OPC_MACHINE, trc_OSUSER OPC_OSUSER,   trc_EDUSCODE CLOSED_US_CODE, "
            strSql = strSql & " do_code,(select DOC_ALIAS from doctor where do_code=disbillmast.do_code) docalias, "
            strSql = strSql & "  (select usc_alias from users where us_code=disbillmast.us_code) uscalias,  "
            strSql = strSql & "dmc_slno VSC_SLNOUNIQ,TRD_DATE ops_processdt,disbillmast.pt_no,disbillmast.dm_no op_no,trc_screen,TRC_WEBSESSIONID  "
            strSql = strSql & "from transblckIPlog,disbillmast "
            ' Both the discharge-bill (IPRD) and advance (IPRA) branches of this UNION ALL are
            ' filtered by mhcode.
            strSql = strSql & " where TRC_PKSLNO = disbillmast.dmc_slno and TRC_MODULE ='IP'and TRC_SCREEN ='IPRD' and MH_CODE = ? and trc_notrelease ='N'     "
            strSql = strSql & " union all   "
            strSql = strSql & " select TRN_ORASID opn_orasid,TRN_ORASERIAL opn_oraSERIAL,trc_MACHINE OPC_MACHINE, trc_OSUSER OPC_OSUSER,  trc_EDUSCODE CLOSED_US_CODE, '' do_code "
            strSql = strSql & " ,'' docalias,'' uscalias,ar_slno VSC_SLNOUNIQ,TRD_DATE ops_processdt,ipadmiss.pt_no,ipadvance.ar_no op_no,trc_screen,TRC_WEBSESSIONID "
            strSql = strSql & " from transblckIPlog,ipadvance,ipadmiss  "
            strSql = strSql & " where TRC_PKSLNO = ipadvance.ar_slno and TRC_MODULE ='IP'and TRC_SCREEN ='IPRA'   and   trc_notrelease ='N'and ipadvance.ip_no = ipadmiss.ip_no and  ipadmiss.IPC_MHCODE = ? "
            strSql = strSql & " "
            cmd.CommandText = strSql
            ' A Nothing mhcode is sent as ''. Oracle treats '' as NULL, so the comparison is never
            ' true and neither branch returns rows.
            cmd.Parameters.AddWithValue("?", If(mhcode, ""))
            ' OleDb binds '?' by position, not by name. The first value goes to MH_CODE in the
            ' IPRD branch and the second to IPC_MHCODE in the IPRA branch. If one line is removed,
            ' a placeholder stays unbound and the command fails.
            cmd.Parameters.AddWithValue("?", If(mhcode, ""))
            ' Load reads every row into the DataTable before Using closes the reader, so the
            ' connection must still be open at this point.
            Using reader As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dataTbl.Load(reader)
            End Using
            cn.Close()
            Return dataTbl
        Catch ex As Exception
            ' The logged message holds the class name, method name and request URL. The caller
            ' gets Nothing, which differs from an empty table meaning that no locks were found.
            goAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Runs on both success and failure. Disposing the connection also closes it when an
            ' exception skipped the Close call above.
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists admissions whose ipadmiss row itself carries a lock. The record key returned is ip_no
    ''' (as VSC_SLNOUNIQ). trc_screen, op_no and DM_NO are filled with '' so that each row has the
    ''' same shape as the transblckIPlog-based fetches.
    ''' </summary>
    Public Function case1fetchdata(ByVal mhcode As String) As DataTable
        Dim goAppSettings As New AppSettings
        Dim cn As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim dataTbl As New DataTable
        Dim strSql As String = ""
        Try
            sClinicalUser = goAppSettings.GetClinicalUser()
            cn.ConnectionString = goAppSettings.GetConnectionString()
            cn.Open()
            cmd.Connection = cn
            strSql = "  select IPC_ORASID opn_orasid,IPC_ORASERIAL opn_oraSERIAL,IPC_DISBILLPROS_USRTERMINAL OPC_MACHINE,IPC_WEBSESSIONID TRC_WEBSESSIONID,  "
            strSql = strSql & " IPC_DISBILLPROS_OSUSER OPC_OSUSER,  "
            strSql = strSql & " IPC_DISBILLPROCESS_USCODE CLOSED_US_CODE, "
            strSql = strSql & "  ipadmiss.do_code, "
            strSql = strSql & "   (select DOC_ALIAS from doctor where do_code=ipadmiss.do_code) docalias,  "
            strSql = strSql & "   (select usc_alias from users where us_code=ipadmiss.us_code) uscalias,  "
            strSql = strSql & "    ip_no VSC_SLNOUNIQ,  "
            strSql = strSql & "  IPD_processedDATE ops_processdt,pt_no,''op_no, "
            strSql = strSql & "  '' trc_screen,'' DM_NO  "
            strSql = strSql & "  from ipadmiss "
            ' NULL fails the IPC_ORASID > 0 test. So once KillSession case '7' sets IPC_ORASID to
            ' '' (NULL in Oracle), the admission drops out of this list.
            strSql = strSql & "   where IPC_ORASID > 0 and  ipadmiss.IPC_MHCODE = ? "
            cmd.CommandText = strSql
            cmd.Parameters.AddWithValue("?", If(mhcode, ""))
            Using reader As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dataTbl.Load(reader)
            End Using
            cn.Close()
            Return dataTbl
        Catch ex As Exception
            goAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Same shape as the IPRD branch of case4fetchdata, but for screen 'DBED' and only for locks
    ''' that still have trc_notrelease = 'N'. It returns dm_no both as op_no and as the raw DM_NO
    ''' column, so callers can use either name.
    ''' </summary>
    Public Function case2fetchdata(ByVal mhcode As String) As DataTable
        Dim goAppSettings As New AppSettings
        Dim cn As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim dataTbl As New DataTable
        Dim strSql As String = ""
        Try
            sClinicalUser = goAppSettings.GetClinicalUser()
            cn.ConnectionString = goAppSettings.GetConnectionString()
            cn.Open()
            cmd.Connection = cn
            strSql = " select  TRN_ORASID opn_orasid,TRN_ORASERIAL opn_oraSERIAL,trc_MACHINE OPC_MACHINE,  "
            strSql = strSql & " trc_OSUSER OPC_OSUSER,   trc_EDUSCODE CLOSED_US_CODE, do_code, (select DOC_ALIAS from doctor where do_code=disbillmast.do_code) docalias,  "
            strSql = strSql & "   (select usc_alias from users where us_code=disbillmast.us_code) uscalias, dmc_slno VSC_SLNOUNIQ,  "
            strSql = strSql & " TRD_DATE ops_processdt,pt_no,dm_no as op_no,trc_screen,TRC_WEBSESSIONID,disbillmast.DM_NO  from transblckIPlog,disbillmast   "
            strSql = strSql & " where TRC_PKSLNO = disbillmast.dmc_slno and TRC_MODULE ='IP'and  "
            ' MH_CODE has no table prefix, so it resolves to whichever joined table has that
            ' column. If both tables had it, the query would be ambiguous.
            strSql = strSql & " TRC_SCREEN ='DBED'  and MH_CODE = ? and trc_notrelease ='N' "
            cmd.CommandText = strSql
            cmd.Parameters.AddWithValue("?", If(mhcode, ""))
            Using reader As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dataTbl.Load(reader)
            End Using
            cn.Close()
            Return dataTbl
        Catch ex As Exception
            goAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Locks for screen 'CNGN', joined to disbillmast. There is no trc_notrelease filter, so rows
    ''' that KillSession case '8' marked 'Y' still appear here.
    ''' </summary>
    Public Function case3fetchdata(ByVal mhcode As String) As DataTable
        Dim goAppSettings As New AppSettings
        Dim cn As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim dataTbl As New DataTable
        Dim strSql As String = ""
        Try
            sClinicalUser = goAppSettings.GetClinicalUser()
            cn.ConnectionString = goAppSettings.GetConnectionString()
            cn.Open()
            cmd.Connection = cn
            strSql = " select  TRN_ORASID opn_orasid,TRN_ORASERIAL opn_oraSERIAL,trc_MACHINE OPC_MACHINE,  "
            strSql = strSql & " trc_OSUSER OPC_OSUSER,   trc_EDUSCODE CLOSED_US_CODE, do_code, (select DOC_ALIAS from doctor where do_code=disbillmast.do_code) docalias,  "
            strSql = strSql & "   (select usc_alias from users where us_code=disbillmast.us_code) uscalias, dmc_slno VSC_SLNOUNIQ,  "
            strSql = strSql & " TRD_DATE ops_processdt,pt_no,''op_no,trc_screen,TRC_WEBSESSIONID  from transblckIPlog,disbillmast  "
            strSql = strSql & " where TRC_PKSLNO = disbillmast.dmc_slno and TRC_MODULE ='IP'and MH_CODE = ? and TRC_SCREEN ='CNGN'  "
            cmd.CommandText = strSql
            cmd.Parameters.AddWithValue("?", If(mhcode, ""))
            Using reader As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dataTbl.Load(reader)
            End Using
            cn.Close()
            Return dataTbl
        Catch ex As Exception
            goAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Same query as case3fetchdata except for screen 'CACL'. The same point about trc_notrelease
    ''' holds, and op_no comes back as '' rather than dm_no.
    ''' </summary>
    Public Function case5fetchdata(ByVal mhcode As String) As DataTable
        Dim goAppSettings As New AppSettings
        Dim cn As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim dataTbl As New DataTable
        Dim strSql As String = ""
        Try
            sClinicalUser = goAppSettings.GetClinicalUser()
            cn.ConnectionString = goAppSettings.GetConnectionString()
            cn.Open()
            cmd.Connection = cn
            strSql = " select  TRN_ORASID opn_orasid,TRN_ORASERIAL opn_oraSERIAL,trc_MACHINE OPC_MACHINE,  "
            strSql = strSql & " trc_OSUSER OPC_OSUSER,   trc_EDUSCODE CLOSED_US_CODE, do_code, (select DOC_ALIAS from doctor where do_code=disbillmast.do_code) docalias,  "
            strSql = strSql & "   (select usc_alias from users where us_code=disbillmast.us_code) uscalias, dmc_slno VSC_SLNOUNIQ,  "
            strSql = strSql & " TRD_DATE ops_processdt,pt_no,''op_no,trc_screen,TRC_WEBSESSIONID  from transblckIPlog,disbillmast  "
            strSql = strSql & " where TRC_PKSLNO = disbillmast.dmc_slno and TRC_MODULE ='IP'and MH_CODE = ? and TRC_SCREEN ='CACL'  "
            cmd.CommandText = strSql
            cmd.Parameters.AddWithValue("?", If(mhcode, ""))
            Using reader As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dataTbl.Load(reader)
            End Using
            cn.Close()
            Return dataTbl
        Catch ex As Exception
            goAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Frees one lock according to selectcase: '7' clears the lock columns on ipadmiss, '8' sets
    ''' trc_notrelease to 'Y' on the transblckIPlog row, and '9' or '10' delete that row. Each
    ''' statement is keyed by the record serial and the Oracle SID/serial, so a lock now held by a
    ''' different SID/serial is left alone. The one exception is a delete given a web session id,
    ''' which matches on that id instead. Any other selectcase builds no statement: ExecuteNonQuery
    ''' throws on the empty command text, the error is logged and False is returned.
    ''' </summary>
    Public Function KillSession(ByVal selectcase As String, ByVal trcscrn As String, ByVal trcslno As String, ByVal orasid As String, ByVal oraserial As String, ByVal docode As String, Optional ByVal websessionid As String = "") As Boolean
        Dim goAppSettings As New AppSettings
        Dim cn As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim dataTbl As New DataTable
        Dim strSql As String = ""
        Try
            sClinicalUser = goAppSettings.GetClinicalUser()
            cn.ConnectionString = goAppSettings.GetConnectionString()
            cn.Open()
            cmd.Connection = cn
            ' Example: trcslno '1234', docode 'D1', orasid '57', oraserial '901' clears only the
            ' ipadmiss row with ip_no 1234 and do_code D1 whose stored SID/serial are still
            ' 57/901. Each parameter is added right after its SQL fragment, so the parameter order
            ' matches the order of the '?' marks.
            If selectcase = "7" Then
                strSql = " update ipadmiss set IPC_ORASID='',IPC_ORASERIAL='', "
                strSql = strSql & " IPC_DISBILLPROS_USRTERMINAL ='' ,IPC_DISBILLPROS_OSUSER='',IPC_DISBILLPROCESS_USCODE='',IPD_processedDATE='' "
                strSql = strSql & " where ip_no =? and do_code =?  "
                cmd.Parameters.AddWithValue("?", If(trcslno, ""))
                cmd.Parameters.AddWithValue("?", If(docode, ""))
                strSql = strSql & " and IPC_ORASID = ? and IPC_ORASERIAL =? "
                cmd.Parameters.AddWithValue("?", If(orasid, ""))
                cmd.Parameters.AddWithValue("?", If(oraserial, ""))
            End If
            ' Updates rather than deletes, so the log row stays. case2fetchdata and case4fetchdata
            ' filter on trc_notrelease = 'N' and stop listing the row; case3fetchdata and
            ' case5fetchdata do not filter on it.
            If selectcase = "8" Then
                strSql = "update transblckIPlog set trc_notrelease='Y' where TRC_MODULE ='IP' and "
                strSql = strSql & " TRC_SCREEN =? and TRC_PKSLNO =? "
                cmd.Parameters.AddWithValue("?", If(trcscrn, ""))
                cmd.Parameters.AddWithValue("?", If(trcslno, ""))
                strSql = strSql & "  and TRN_ORASID =? and TRN_ORASERIAL =?  "
                cmd.Parameters.AddWithValue("?", If(orasid, ""))
                cmd.Parameters.AddWithValue("?", If(oraserial, ""))
            End If
            ' '9' and '10' run the same delete; either value simply selects this branch.
            If selectcase = "9" Or selectcase = "10" Then
                strSql = " delete from transblckIPlog where TRC_MODULE ='IP' and "
                strSql = strSql & "TRC_SCREEN =? and TRC_PKSLNO =? "
                cmd.Parameters.AddWithValue("?", If(trcscrn, ""))
                cmd.Parameters.AddWithValue("?", If(trcslno, ""))
                ' In VB a Nothing string equals "", so both an omitted and a Nothing websessionid
                ' match on SID/serial. Any other value matches on TRC_WEBSESSIONID alone and
                ' ignores orasid and oraserial.
                If websessionid = "" Then
                    strSql = strSql & "and TRN_ORASID =? and TRN_ORASERIAL =?  "
                    cmd.Parameters.AddWithValue("?", If(orasid, ""))
                    cmd.Parameters.AddWithValue("?", If(oraserial, ""))
                Else
                    strSql = strSql & "and TRC_WEBSESSIONID= ? "
                    ' Not wrapped in If(...,"") because this branch runs only when websessionid is
                    ' non-empty.
                    cmd.Parameters.AddWithValue("?", websessionid)
                End If
            End If
            cmd.CommandText = strSql
            ' The affected-row count is discarded, so True means the statement ran, not that a row
            ' matched.
            cmd.ExecuteNonQuery()
            cn.Close()
            Return True
        Catch ex As Exception
            goAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the v$session row for the session of the connection just opened.
    ''' sys_context('USERENV','SID') yields that session's own SID, which gives its terminal, OS
    ''' user, SID and SERIAL#. Reading v$session requires the connecting user to have access to that
    ''' view; otherwise the query fails and Nothing is returned.
    ''' </summary>
    Public Function getVSesion() As DataTable
        Dim goAppSettings As New AppSettings
        Dim cn As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim dataTbl As New DataTable
        Dim strSql As String = ""
        Try
            sClinicalUser = goAppSettings.GetClinicalUser()
            cn.ConnectionString = goAppSettings.GetConnectionString()
            cn.Open()
            cmd.Connection = cn
            strSql = "  select terminal , osuser,SID,SERIAL# "
            strSql = strSql & "    from v$session where SID in (SELECT sys_context('USERENV', 'SID') FROM DUAL)  "
            cmd.CommandText = strSql
            Using reader As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dataTbl.Load(reader)
            End Using
            cn.Close()
            Return dataTbl
        Catch ex As Exception
            goAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists DISCHARGEUSER rows that have USER_OPEN set, with the user's real name, or the login
    ''' name when there is no real name. The (+) is Oracle outer-join syntax, so a USER_OPEN code
    ''' with no users row still appears, with a NULL UserName. PatientID and ipno each add an AND
    ''' filter only when non-blank after trimming; when both are blank, every open row is returned.
    ''' </summary>
    Public Function casedissummary(ByVal mhcode As String, Optional PatientID As String = "", Optional ipno As String = "") As DataTable
        Dim goAppSettings As New AppSettings
        Dim cn As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim dataTbl As New DataTable
        Dim strSql As String = ""
        Try
            sClinicalUser = goAppSettings.GetClinicalUser()
            cn.ConnectionString = goAppSettings.GetConnectionString()
            cn.Open()
            cmd.Connection = cn
            strSql = " select nvl(USER_OPEN,'X') USER_OPEN,nvl(USC_REALNAME,USC_NAME)UserName,pt_no,ip_no,cv_slno  from " & sClinicalUser & " DISCHARGEUSER,users where "
            strSql = strSql & "  DISCHARGEUSER.USER_OPEN=users.Us_Code(+) and DISCHARGEUSER.USER_OPEN is not null"
            ' Trim on a Nothing value throws; the Catch then logs it and returns Nothing. Example:
            ' PatientID ' P100 ' with ipno '' adds one placeholder, bound to 'P100'.
            If PatientID.Trim().Length > 0 Then
                strSql = strSql & " AND DISCHARGEUSER.PT_NO=?"
                cmd.Parameters.AddWithValue("?", PatientID.Trim())
            End If
            If ipno.Trim().Length > 0 Then
                strSql = strSql & " AND DISCHARGEUSER.ip_no=?"
                cmd.Parameters.AddWithValue("?", ipno.Trim())
            End If
            cmd.CommandText = strSql
            Using reader As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dataTbl.Load(reader)
            End Using
            cn.Close()
            Return dataTbl
        Catch ex As Exception
            ' Unlike the fetch methods above, this log entry passes no exception object or request
            ' URL.
            goAppSettings.SaveTextToFile("Failed to Load case4fetchdata  :" & ex.Message, Nothing, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Sets USER_OPEN to '' (NULL in Oracle) on the DISCHARGEUSER row with the given patient,
    ''' admission and cv_slno. That row then drops out of casedissummary and CheckUserSession, which
    ''' both require USER_OPEN is not null. True only means the update ran without error.
    ''' </summary>
    Public Function DissummaryKillSession(ByVal ptno As String, ByVal ipno As String, ByVal uscode As String, ByVal cvslno As String) As Boolean
        Dim goAppSettings As New AppSettings
        Dim cn As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim dataTbl As New DataTable
        Dim strSql As String = ""
        Try
            sClinicalUser = goAppSettings.GetClinicalUser()
            cn.ConnectionString = goAppSettings.GetConnectionString()
            cn.Open()
            cmd.Connection = cn
            strSql = "UPDATE " & sClinicalUser & "DISCHARGEUSER SET USER_OPEN=''  where pt_no=? and ip_no=? and cv_slno=?"
            ' Added in the same order as pt_no, ip_no and cv_slno appear in the statement, because
            ' OleDb binds by position.
            cmd.Parameters.AddWithValue("?", If(ptno, ""))
            cmd.Parameters.AddWithValue("?", If(ipno, ""))
            cmd.Parameters.AddWithValue("?", If(cvslno, ""))
            cmd.CommandText = strSql
            cmd.ExecuteNonQuery()
            cn.Close()
            Return True
        Catch ex As Exception
            goAppSettings.SaveTextToFile("Failed to KillSession  :" & ex.Message, Nothing, "", "")
            Return False
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Uses the same filters as casedissummary but returns one row with a single Countvalue column.
    ''' A count of 0 means no open row matched, while Nothing means the query failed. PatientID must
    ''' be passed, but a blank value removes its filter.
    ''' </summary>
    Public Function CheckUserSession(ByVal mhcode As String, ByVal PatientID As String, Optional ipno As String = "") As DataTable
        Dim goAppSettings As New AppSettings
        Dim cn As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim dataTbl As New DataTable
        Dim strSql As String = ""
        Try
            sClinicalUser = goAppSettings.GetClinicalUser()
            cn.ConnectionString = goAppSettings.GetConnectionString()
            cn.Open()
            cmd.Connection = cn
            strSql = " select count(*) As Countvalue from " & sClinicalUser & " DISCHARGEUSER,users where "
            strSql = strSql & "  DISCHARGEUSER.USER_OPEN=users.Us_Code(+) and DISCHARGEUSER.USER_OPEN is not null"
            ' Each AND fragment is appended together with its parameter, which keeps the
            ' placeholder order and the parameter order in step whichever filters are present.
            If PatientID.Trim().Length > 0 Then
                strSql = strSql & " AND DISCHARGEUSER.PT_NO=?"
                cmd.Parameters.AddWithValue("?", PatientID.Trim())
            End If
            If ipno.Trim().Length > 0 Then
                strSql = strSql & " AND DISCHARGEUSER.ip_no=?"
                cmd.Parameters.AddWithValue("?", ipno.Trim())
            End If
            cmd.CommandText = strSql
            Using reader As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dataTbl.Load(reader)
            End Using
            cn.Close()
            Return dataTbl
        Catch ex As Exception
            goAppSettings.SaveTextToFile("Failed to Load case4fetchdata  :" & ex.Message, Nothing, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function
End Class
