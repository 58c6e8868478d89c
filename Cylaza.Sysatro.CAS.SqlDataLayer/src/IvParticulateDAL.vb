' Stores and reads IV particulate reports in the IVPARTICULATE table through OleDb. Each public
' method opens its own connection, builds SQL with positional "?" parameters and passes every
' possibly-null value through ParamValue. The save, update and cancel methods each run one
' statement inside a local transaction, then return True after commit or False after rollback and
' logging. The read methods fill a DataTable and return Nothing on failure. Every method scopes
' its rows to the HoCode value in the current ASP.NET session, so it must run inside a request
' that has session state.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.SqlDataLayer.GhProp
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web
Imports System.Globalization
''' <summary>
''' No state is kept between calls: connections, commands and transactions are created and disposed
''' inside each method, so one instance can be shared or recreated freely.
''' </summary>
Public Class IvParticulateDAL

    ''' <summary>
    ''' Inserts one new report. It generates IPn_SLNO first when it is empty, and writes the new
    ''' number back into the passed object so the caller can read it after the call. It returns
    ''' False instead of throwing when anything fails.
    ''' </summary>
    Public Function SaveIVParticulate(ByVal Ivparticulate As IvParticulateDto) As Boolean
        Dim objtran As OleDbTransaction
        Dim objAppSetting As New AppSettings
        Dim classDbFunctions As New ClassDbFunctions
        Dim command As New OleDbCommand
        Dim connection As New OleDbConnection
        Dim strSqlQueryString As String = ""
        Dim cGrid As String = ""
        Dim stropdsql As String = ""
        Try
            'open connection
            connection.ConnectionString = objAppSetting.GetConnectionString()
            ' The connection string comes from AppSettings on every call; a failure to open jumps
            ' straight to the Catch block, where nothing has been written yet.
            connection.Open()

            command.Connection = connection
            'Get an Instance of Transaction
            objtran = connection.BeginTransaction()
            ' With OleDb, a command on a connection that has a pending local transaction must have
            ' that transaction set, or executing it throws; the lock, the max query and the insert
            ' below all share this one command and transaction.
            command.Transaction = objtran

            ' A caller that already holds a serial can pass it in to skip generation; the insert
            ' then uses that value as given.
            If Ivparticulate.IPn_SLNO = "" Then
                ' The first report ever gets 101, because nvl turns an empty table's null max
                ' into 100. After that it is the highest serial plus one, for example 250
                ' becomes 251. The max spans all hospitals and patients, not just this one.
                ' The table lock is held until the transaction commits or rolls back, so
                ' concurrent saves read the max and insert one at a time.
                command.CommandText = "LOCK TABLE IVPARTICULATE IN EXCLUSIVE MODE"
                command.ExecuteNonQuery()
                strSqlQueryString = "select nvl(max(IPN_SLNO),100)+1 from IVPARTICULATE "
                command.CommandText = strSqlQueryString
                ' Because the insert below runs in the same transaction, the serial read here
                ' cannot be taken by a concurrent save before this row exists. Cancelled rows stay
                ' in the table, so their serials still count toward the max and are never handed
                ' out again.
                Ivparticulate.IPn_SLNO = command.ExecuteScalar()
            End If

            With Ivparticulate
                ' OleDb ignores parameter names and binds "?" markers by position, so each
                ' AddWithValue below must stay directly paired with the marker appended beside it.
                ' Inserting a column without adding its parameter in the same place shifts every
                ' later value into the wrong column.
                strSqlQueryString = "        INSERT "
                strSqlQueryString += "    INTO "
                strSqlQueryString += "             Ivparticulate("
                strSqlQueryString += "            IPN_SLNO,"
                strSqlQueryString += "       PT_NO,"
                strSqlQueryString += "            DO_CODE,"
                strSqlQueryString += "         IP_NO,"
                strSqlQueryString += "         BD_CODE,"
                strSqlQueryString += "        IPD_DATE,"
                strSqlQueryString += "      US_CODE,"
                strSqlQueryString += "            IPD_EDDATE,"
                strSqlQueryString += "         IPC_SOLUTION,"
                strSqlQueryString += "          IPC_BATCHNO,"
                strSqlQueryString += "        IPC_COMPANY,"
                strSqlQueryString += "        IPC_MEDICINEADDED,"
                strSqlQueryString += "        IT_CODE,"
                strSqlQueryString += "           IPD_STARTTIME,"
                strSqlQueryString += "       IPD_PARTICLENOTICED,"
                strSqlQueryString += "         IPC_STARTEDPERSON,"
                strSqlQueryString += "        IPC_NOTICEDPERSON,"
                strSqlQueryString += "        IPC_ACTIONDISCONTINUE,"
                strSqlQueryString += "            IPC_ACTIONSEAL,"
                strSqlQueryString += "          IPC_ACTIONSENDNS,"
                strSqlQueryString += "       IPC_ACTIONINFORM,"
                strSqlQueryString += "        IPC_RECEIVEPERSON,"
                strSqlQueryString += "          IPC_PHARMACYACTION,"
                strSqlQueryString += "       IPC_SUPERVISORINFORM,"
                strSqlQueryString += "       IPC_FINALREPORT,"
                strSqlQueryString += "       IPC_NSINFORM,"
                strSqlQueryString += "           IPC_STATUS,IPC_MHCODE "
                strSqlQueryString += "            )"
                strSqlQueryString += "      VALUES("
                strSqlQueryString += "       ?,"
                command.Parameters.AddWithValue("?", ParamValue(.IPn_SLNO))
                strSqlQueryString += "        ?,"
                command.Parameters.AddWithValue("?", ParamValue(.PT_NO))
                strSqlQueryString += "             ?,"
                command.Parameters.AddWithValue("?", ParamValue(.DO_CODE))
                strSqlQueryString += "        ?,"
                command.Parameters.AddWithValue("?", ParamValue(.IP_NO))
                strSqlQueryString += "             ?,"
                command.Parameters.AddWithValue("?", ParamValue(.BD_CODE))
                ' IPD_DATE is the database server's clock at insert time, not a value from the
                ' object. Loadprevious later sorts on it.
                strSqlQueryString += "           sysdate,"
                strSqlQueryString += "          ?,"
                command.Parameters.AddWithValue("?", ParamValue(.US_CODE))
                ' IPD_EDDATE starts equal to IPD_DATE; UpdateIVParticulate and CancelIVParticulate
                ' overwrite it with sysdate on each change.
                strSqlQueryString += "           sysdate,"
                strSqlQueryString += "             ?,"
                command.Parameters.AddWithValue("?", ParamValue(.IPC_SOLUTION))
                strSqlQueryString += "         ?,"
                command.Parameters.AddWithValue("?", ParamValue(.IPC_BATCHNO))
                strSqlQueryString += "            ?,"
                command.Parameters.AddWithValue("?", ParamValue(.IPC_COMPANY))
                strSqlQueryString += "            ?,"
                command.Parameters.AddWithValue("?", ParamValue(.IPC_MEDICINEADDED))
                strSqlQueryString += "            ?,"
                command.Parameters.AddWithValue("?", ParamValue(.IT_CODE))
                ' The .NET pattern and the to_date mask describe the same 12-hour text. For
                ' example, a start time of 14:30:05 is sent as "02:30:05 PM" after the
                ' day/month/year part, and the AM marker in the mask also accepts PM.
                ' InvariantCulture keeps the PM marker in English whatever the server culture.
                strSqlQueryString += "          to_date(?,'dd/MM/yyyy hh:mi:ss AM'),"
                command.Parameters.AddWithValue("?", .IPD_STARTTIME.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture))
                strSqlQueryString += "          to_date(?,'dd/MM/yyyy hh:mi:ss AM'),"
                command.Parameters.AddWithValue("?", .IPD_PARTICLENOTICED.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture))
                strSqlQueryString += "           ?,"
                command.Parameters.AddWithValue("?", ParamValue(.IPC_STARTEDPERSON))
                strSqlQueryString += "          ?,"
                command.Parameters.AddWithValue("?", ParamValue(.IPC_NOTICEDPERSON))
                strSqlQueryString += "           ?,"
                command.Parameters.AddWithValue("?", ParamValue(.IPC_ACTIONDISCONTINUE))
                strSqlQueryString += "            ?,"
                command.Parameters.AddWithValue("?", ParamValue(.IPC_ACTIONSEAL))
                strSqlQueryString += "           ?,"
                command.Parameters.AddWithValue("?", ParamValue(.IPC_ACTIONSENDNS))
                strSqlQueryString += "          ?,"
                command.Parameters.AddWithValue("?", ParamValue(.IPC_ACTIONINFORM))
                strSqlQueryString += "           ?,"
                command.Parameters.AddWithValue("?", ParamValue(.IPC_RECEIVEPERSON))
                strSqlQueryString += "               ?,"
                command.Parameters.AddWithValue("?", ParamValue(.IPC_PHARMACYACTION))
                strSqlQueryString += "        ?,"
                command.Parameters.AddWithValue("?", ParamValue(.IPC_SUPERVISORINFORM))
                strSqlQueryString += "           ?,"
                command.Parameters.AddWithValue("?", ParamValue(.IPC_FINALREPORT))
                strSqlQueryString += "         ?,"
                command.Parameters.AddWithValue("?", ParamValue(.IPC_NSINFORM))
                ' Every new report starts with status 'N'. GetLastSlnoforpharmacy lists only rows
                ' still in that status, so a new report shows up there until an update stores a
                ' different IPC_STATUS.
                strSqlQueryString += "          'N',"
                strSqlQueryString = strSqlQueryString & "     ?" & ")"
                ' The HoCode value from the session fills IPC_MHCODE. Every later update, cancel
                ' and read matches on it, so a row stored under one HoCode is invisible to
                ' sessions holding another. If the session has no HoCode, ParamValue stores NULL.
                command.Parameters.AddWithValue("?", ParamValue(System.Web.HttpContext.Current.Session("HoCode")))
            End With

            command.CommandText = strSqlQueryString
            ' Any database error here, such as a constraint violation or a bad date string, lands
            ' in the Catch block, and the rollback there also releases the table lock.
            command.ExecuteNonQuery()

            'commit transaction
            objtran.Commit()
            'close connection
            connection.Close()

            ' True is returned only after Commit succeeds; the Finally block still runs and
            ' disposes the command and connection.
            Return True
        Catch ex As Exception
            'rollback tarnsaction
            If objtran IsNot Nothing Then objtran.Rollback()
            ' The log entry records the class name, method name, exception message and the
            ' request's RawUrl. Reading RawUrl needs HttpContext.Current, so this path also
            ' assumes a live web request.
            objAppSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers learn of failure only through this False; the exception itself is not
            ' rethrown.
            Return False
        Finally
            ' Dispose runs on both paths, so the connection is released even when Open or the
            ' insert threw.
            command.Dispose()
            connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Updates one report and chooses which column group to write from cmodule. It returns True
    ''' when the statement runs without error, whether or not a row matched.
    ''' </summary>
    Public Function UpdateIVParticulate(ByVal Ivparticulate As IvParticulateDto, Optional ByVal cmodule As String = "") As Boolean
        Dim objtran As OleDbTransaction
        Dim objAppSetting As New AppSettings
        Dim classDbFunctions As New ClassDbFunctions
        Dim command As New OleDbCommand
        Dim connection As New OleDbConnection
        Dim strSqlQueryString As String = ""
        Dim cGrid As String = ""
        Dim stropdsql As String = ""
        Try
            'open connection
            connection.ConnectionString = objAppSetting.GetConnectionString()
            connection.Open()
            command.Connection = connection
            'Get an Instance of Transaction
            objtran = connection.BeginTransaction()
            command.Transaction = objtran

            With Ivparticulate
                ' The SET list is assembled piece by piece. Each piece ends in a comma, and the
                ' IPC_STATUS piece closes the list, so that piece must stay last.
                strSqlQueryString = "        Update Ivparticulate"
                strSqlQueryString += "    set  "
                strSqlQueryString = strSqlQueryString & "         BD_CODE=?,"
                command.Parameters.AddWithValue("?", ParamValue(.BD_CODE))
                strSqlQueryString = strSqlQueryString & "      US_CODE=?,"
                command.Parameters.AddWithValue("?", ParamValue(.US_CODE))
                ' Every update refreshes the edit timestamp from the server clock; IPD_DATE is
                ' never changed here.
                strSqlQueryString += "            IPD_EDDATE=sysdate,"
                ' Only an exact "NS" after trimming selects this branch. It is case-sensitive, and
                ' the default empty string falls to the Else branch. This branch rewrites the
                ' solution, batch, times, people and action fields captured at entry, and leaves
                ' the columns of the Else branch untouched.
                If cmodule.Trim = "NS" Then
                    strSqlQueryString = strSqlQueryString & "         IPC_SOLUTION=?,"
                    command.Parameters.AddWithValue("?", ParamValue(.IPC_SOLUTION))
                    strSqlQueryString = strSqlQueryString & "          IPC_BATCHNO=?,"
                    command.Parameters.AddWithValue("?", ParamValue(.IPC_BATCHNO))
                    strSqlQueryString = strSqlQueryString & "        IPC_COMPANY =?,"
                    command.Parameters.AddWithValue("?", ParamValue(.IPC_COMPANY))
                    strSqlQueryString = strSqlQueryString & "        IPC_MEDICINEADDED = ?,"
                    command.Parameters.AddWithValue("?", ParamValue(.IPC_MEDICINEADDED))
                    strSqlQueryString = strSqlQueryString & "        IT_CODE = ?,"
                    command.Parameters.AddWithValue("?", ParamValue(.IT_CODE))
                    strSqlQueryString = strSqlQueryString & "           IPD_STARTTIME = to_date(?,'dd/MM/yyyy hh:mi:ss AM'),"
                    command.Parameters.AddWithValue("?", .IPD_STARTTIME.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture))
                    strSqlQueryString = strSqlQueryString & "       IPD_PARTICLENOTICED = to_date(?,'dd/MM/yyyy hh:mi:ss AM') ,"
                    command.Parameters.AddWithValue("?", .IPD_PARTICLENOTICED.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture))
                    strSqlQueryString = strSqlQueryString & "         IPC_STARTEDPERSON = ?,"
                    command.Parameters.AddWithValue("?", ParamValue(.IPC_STARTEDPERSON))
                    strSqlQueryString = strSqlQueryString & "        IPC_NOTICEDPERSON = ?,"
                    command.Parameters.AddWithValue("?", ParamValue(.IPC_NOTICEDPERSON))
                    strSqlQueryString = strSqlQueryString & "        IPC_ACTIONDISCONTINUE = ?,"
                    command.Parameters.AddWithValue("?", ParamValue(.IPC_ACTIONDISCONTINUE))
                    strSqlQueryString = strSqlQueryString & "            IPC_ACTIONSEAL =?,"
                    command.Parameters.AddWithValue("?", ParamValue(.IPC_ACTIONSEAL))
                    strSqlQueryString = strSqlQueryString & "          IPC_ACTIONSENDNS = ?,"
                    command.Parameters.AddWithValue("?", ParamValue(.IPC_ACTIONSENDNS))
                    strSqlQueryString = strSqlQueryString & "       IPC_ACTIONINFORM =?,"
                    command.Parameters.AddWithValue("?", ParamValue(.IPC_ACTIONINFORM))
                Else
                    ' The Else branch writes only the receiving, pharmacy, supervisor,
                    ' final-report and inform fields plus IPC_PHARMACYUSCODE, and leaves the
                    ' fields set in the "NS" branch as they were.
                    strSqlQueryString = strSqlQueryString & "        IPC_RECEIVEPERSON = ?,"
                    command.Parameters.AddWithValue("?", ParamValue(.IPC_RECEIVEPERSON))
                    strSqlQueryString = strSqlQueryString & "          IPC_PHARMACYACTION =?,"
                    command.Parameters.AddWithValue("?", ParamValue(.IPC_PHARMACYACTION))
                    ' IPD_RECEIPTDATE is written only on this path. It uses the same
                    ' day/month/year 12-hour text and to_date mask as the times in
                    ' SaveIVParticulate, so "02:30:05 PM" stores 14:30:05.
                    strSqlQueryString = strSqlQueryString & "           IPD_RECEIPTDATE=to_date(?,'dd/MM/yyyy hh:mi:ss AM'),"
                    command.Parameters.AddWithValue("?", .IPD_RECEIPTDATE.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture))
                    strSqlQueryString = strSqlQueryString & "       IPC_SUPERVISORINFORM =?,"
                    command.Parameters.AddWithValue("?", ParamValue(.IPC_SUPERVISORINFORM))
                    strSqlQueryString = strSqlQueryString & "       IPC_FINALREPORT =?,"
                    command.Parameters.AddWithValue("?", ParamValue(.IPC_FINALREPORT))
                    strSqlQueryString = strSqlQueryString & "       IPC_NSINFORM =?,"
                    command.Parameters.AddWithValue("?", ParamValue(.IPC_NSINFORM))
                    strSqlQueryString = strSqlQueryString & "           IPC_PHARMACYUSCODE=?,"
                    command.Parameters.AddWithValue("?", ParamValue(.IPC_PHARMACYUSCODE))
                End If
                ' Both branches reach here, so IPC_STATUS is written on every update; a caller
                ' that leaves it unchanged at 'N' keeps the report in GetLastSlnoforpharmacy's
                ' list.
                strSqlQueryString = strSqlQueryString & "           IPC_STATUS = ? "
                command.Parameters.AddWithValue("?", ParamValue(.IPC_STATUS))
                strSqlQueryString += "            where "
                ' The row is matched on serial, PT_NO, IP_NO and the session's HoCode together; if
                ' any one differs, no row is updated.
                strSqlQueryString = strSqlQueryString + "     IPN_SLNO =? "
                command.Parameters.AddWithValue("?", ParamValue(.IPn_SLNO))
                strSqlQueryString = strSqlQueryString + "     and PT_NO =   ?"
                command.Parameters.AddWithValue("?", ParamValue(.PT_NO))
                strSqlQueryString = strSqlQueryString + "     and IP_NO =   ?"
                command.Parameters.AddWithValue("?", ParamValue(.IP_NO))
                strSqlQueryString = strSqlQueryString + "     and IPC_MHCODE = ?"
                ' As in every WHERE here, a missing HoCode becomes DBNull, and "= NULL" is never
                ' true in SQL, so nothing is updated.
                command.Parameters.AddWithValue("?", ParamValue(System.Web.HttpContext.Current.Session("HoCode")))

            End With

            command.CommandText = strSqlQueryString
            ' The affected-row count is discarded, so a call that matched zero rows still commits
            ' and returns True.
            command.ExecuteNonQuery()

            'commit transaction
            objtran.Commit()
            'close connection
            connection.Close()
            Return True
        Catch ex As Exception
            'rollback tarnsaction
            If objtran IsNot Nothing Then objtran.Rollback()
            objAppSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            command.Dispose()
            connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Marks one report as cancelled instead of deleting it. The row stays in the table but drops
    ''' out of all three read methods, which filter on IPC_CANCEL being null.
    ''' </summary>
    Public Function CancelIVParticulate(ByVal ptno As String, ByVal ipno As String, ByVal ipnslno As String) As Boolean
        Dim objtran As OleDbTransaction
        Dim objAppSetting As New AppSettings
        Dim classDbFunctions As New ClassDbFunctions
        Dim command As New OleDbCommand
        Dim connection As New OleDbConnection
        Dim strSqlQueryString As String = ""
        Dim cGrid As String = ""
        Dim stropdsql As String = ""
        Try
            'open connection
            connection.ConnectionString = objAppSetting.GetConnectionString()
            connection.Open()
            command.Connection = connection
            'Get an Instance of Transaction
            objtran = connection.BeginTransaction()
            command.Transaction = objtran
            strSqlQueryString = "        Update Ivparticulate"
            strSqlQueryString += "    set  "
            ' IPC_STATUS is left as it was; only IPC_CANCEL, the edit time and the cancelling user
            ' change.
            strSqlQueryString += "         IPC_CANCEL='C',"
            strSqlQueryString += "            IPD_EDDATE=sysdate,"
            strSqlQueryString = strSqlQueryString & "      IPC_CANCELUSCODE=?"
            ' The cancelling user comes from the session's UserCode, not from a parameter, so the
            ' caller cannot record a different user.
            command.Parameters.AddWithValue("?", ParamValue(System.Web.HttpContext.Current.Session("UserCode")))
            strSqlQueryString += "            where "
            strSqlQueryString = strSqlQueryString + "     IPN_SLNO =? "
            ' These markers bind in the order serial, patient, IP number, HoCode, which matches
            ' the WHERE text; reordering the method's arguments has no effect on this binding
            ' order.
            command.Parameters.AddWithValue("?", ParamValue(ipnslno))
            strSqlQueryString = strSqlQueryString + "     and PT_NO =   ?"
            command.Parameters.AddWithValue("?", ParamValue(ptno))
            strSqlQueryString = strSqlQueryString + "     and IP_NO =   ?"
            command.Parameters.AddWithValue("?", ParamValue(ipno))
            strSqlQueryString = strSqlQueryString + "     and IPC_MHCODE = ?"
            command.Parameters.AddWithValue("?", ParamValue(System.Web.HttpContext.Current.Session("HoCode")))
            command.CommandText = strSqlQueryString
            ' As in the update, a call that matches no row still commits and returns True.
            command.ExecuteNonQuery()

            'commit transaction
            objtran.Commit()
            'close connection
            connection.Close()
            Return True
        Catch ex As Exception
            'rollback tarnsaction
            If objtran IsNot Nothing Then objtran.Rollback()
            objAppSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            command.Dispose()
            connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists a patient's active reports in summary form, one row per report, for the given PT_NO
    ''' and IP_NO under the session's HoCode. It returns an empty table when there are none and
    ''' Nothing only on error.
    ''' </summary>
    Public Function Loadprevious(ByVal ptno As String, ByVal ipno As String) As DataTable
        Dim objAppSetting As New AppSettings
        Dim command As New OleDbCommand
        Dim connection As New OleDbConnection
        Dim dt As New DataTable
        Dim strSqlQueryString As String = ""


        Try
            'open connection
            connection.ConnectionString = objAppSetting.GetConnectionString()
            connection.Open()
            command.Connection = connection
            ' Only the summary columns are read here; Loadpreviousdetails fetches the full row
            ' once one serial is chosen.
            strSqlQueryString = "  select ipn_slno,ipd_date,us_code,ipc_solution,ipd_starttime,ipd_particlenoticed,IPC_NOTICEDPERSON from IVPARTICULATE where  "
            strSqlQueryString = strSqlQueryString + "   pt_no=? and ip_no=? "
            command.Parameters.AddWithValue("?", ParamValue(ptno))
            command.Parameters.AddWithValue("?", ParamValue(ipno))
            ' Cancelled rows are excluded here. A missing HoCode binds as NULL, matches nothing
            ' and yields an empty table rather than an error.
            strSqlQueryString = strSqlQueryString & "  and ipc_mhcode= ?  and IPC_CANCEL is null "
            command.Parameters.AddWithValue("?", ParamValue(System.Web.HttpContext.Current.Session("HoCode")))
            ' IPD_DATE is the insert-time sysdate, so rows come out in the order they were saved.
            strSqlQueryString = strSqlQueryString + "   order by IPD_DATE"


            command.CommandText = strSqlQueryString
            ' The Using block closes the reader as soon as Load has copied all rows, before the
            ' connection is closed.
            Using dtr As OleDbDataReader = command.ExecuteReader
                dt.Load(dtr)
            End Using

            connection.Close()

            Return dt
        Catch ex As Exception
            objAppSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers must tell Nothing (a failure already logged) apart from an empty DataTable
            ' (no matching reports).
            Return Nothing
        Finally
            command.Dispose()
            connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Reads the full stored record of one active report, identified by serial, PT_NO, IP_NO and
    ''' the session's HoCode. It returns at most the single matching row, an empty table if that
    ''' report is cancelled or absent, and Nothing on error.
    ''' </summary>
    Public Function Loadpreviousdetails(ByVal ptno As String, ByVal ipno As String, ByVal ipnslno As String) As DataTable
        Dim objAppSetting As New AppSettings
        Dim command As New OleDbCommand
        Dim connection As New OleDbConnection
        Dim dt As New DataTable
        Dim strSqlQueryString As String = ""


        Try
            'open connection
            connection.ConnectionString = objAppSetting.GetConnectionString()
            connection.Open()
            command.Connection = connection

            strSqlQueryString = "  select IPN_SLNO,PT_NO, DO_CODE,IP_NO,BD_CODE,IPD_DATE, US_CODE,IPD_EDDATE,IPC_SOLUTION,IPC_BATCHNO,IPC_COMPANY,"
            strSqlQueryString = strSqlQueryString + "     IPC_MEDICINEADDED,IT_CODE,IPD_STARTTIME,IPD_PARTICLENOTICED,IPC_STARTEDPERSON,IPC_NOTICEDPERSON,"
            strSqlQueryString = strSqlQueryString + "             IPC_ACTIONDISCONTINUE,IPC_ACTIONSEAL, IPC_ACTIONSENDNS, IPC_ACTIONINFORM,  IPC_RECEIVEPERSON,"
            strSqlQueryString = strSqlQueryString + "            IPD_RECEIPTDATE, IPC_PHARMACYACTION,IPC_SUPERVISORINFORM,IPC_FINALREPORT,IPC_NSINFORM,IPC_STATUS,"
            ' The medicine column is looked up from meddesc by IT_CODE only when IPC_MEDICINEADDED
            ' is 'Y'; for any other flag value, including null, it is null even if IT_CODE holds a
            ' value.
            strSqlQueryString = strSqlQueryString + "            (case when IPC_MEDICINEADDED ='Y' then (select itc_desc from meddesc where it_code = IVPARTICULATE.IT_CODE)"
            strSqlQueryString = strSqlQueryString + "     else null end) as medicine "

            strSqlQueryString = strSqlQueryString + "   from IVPARTICULATE where ipn_slno=? and"
            ' The serial parameter is added first because its marker comes first in the text,
            ' ahead of the pt_no and ip_no markers, even though the method's arguments list it
            ' last.
            command.Parameters.AddWithValue("?", ParamValue(ipnslno))
            strSqlQueryString = strSqlQueryString + "   pt_no=? and ip_no=? "
            command.Parameters.AddWithValue("?", ParamValue(ptno))
            command.Parameters.AddWithValue("?", ParamValue(ipno))
            strSqlQueryString = strSqlQueryString & "  and ipc_mhcode= ?  and IPC_CANCEL is null "
            command.Parameters.AddWithValue("?", ParamValue(System.Web.HttpContext.Current.Session("HoCode")))


            command.CommandText = strSqlQueryString
            Using dtr As OleDbDataReader = command.ExecuteReader
                dt.Load(dtr)
            End Using

            connection.Close()

            Return dt
        Catch ex As Exception
            objAppSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            command.Dispose()
            connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists every active report for the patient that is still in status 'N', as a one-column table
    ''' of serials. Cancelled rows are excluded even if their status is still 'N'.
    ''' </summary>
    Public Function GetLastSlnoforpharmacy(ByVal ptno As String, ByVal ipno As String) As DataTable
        Dim objAppSetting As New AppSettings
        Dim command As New OleDbCommand
        Dim connection As New OleDbConnection
        Dim dt As New DataTable
        Dim strSqlQueryString As String = ""
        Try
            'open connection
            connection.ConnectionString = objAppSetting.GetConnectionString()
            connection.Open()
            command.Connection = connection

            strSqlQueryString = "  select ipn_slno from IVPARTICULATE where  "
            strSqlQueryString = strSqlQueryString + "   pt_no=? and ip_no=? "
            command.Parameters.AddWithValue("?", ParamValue(ptno))
            command.Parameters.AddWithValue("?", ParamValue(ipno))
            strSqlQueryString = strSqlQueryString & "  and ipc_mhcode= ?  "
            command.Parameters.AddWithValue("?", ParamValue(System.Web.HttpContext.Current.Session("HoCode")))
            ' Serials only grow, so ascending order puts the newest pending report in the last row
            ' and the oldest in the first. An empty table means no pending reports.
            strSqlQueryString = strSqlQueryString + "   and IPC_STATUS='N' and IPC_CANCEL is null  order by ipn_slno asc"

            command.CommandText = strSqlQueryString
            Using dtr As OleDbDataReader = command.ExecuteReader
                dt.Load(dtr)
            End Using

            connection.Close()

            Return dt
        Catch ex As Exception
            objAppSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            command.Dispose()
            connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' ADO.NET treats a parameter whose value is Nothing as not supplied rather than as NULL, so
    ''' Nothing is mapped to DBNull.Value here. Every other value, including an empty string, is
    ''' passed through unchanged.
    ''' </summary>
    Private Shared Function ParamValue(ByVal value As Object) As Object
        If value Is Nothing Then
            Return DBNull.Value
        End If
        Return value
    End Function
End Class
