' Radiology data access for finding linked scan results, storing and listing tags, recording
' result locks, and reading edit history, verifiers and billing priority. Each method opens its
' own OleDb connection from the AppSettings connection string, builds its SQL, and closes and
' disposes the connection and command before returning. The methods share no state, so they can be
' called in any order. The methods that write use one transaction per call, so a failure part way
' rolls back every statement of that call. Errors are logged through AppSettings.SaveTextToFile
' and become Nothing, an empty table or False instead of propagating.
Imports System.Data.OleDb
Imports System.Collections.Generic
Imports System.Linq
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core
Imports System.Security.Cryptography
Imports System.IO
Imports System.Web.UI.WebControls
Imports System.Globalization
Imports System.Reflection
Imports System.Data.SqlClient

Partial Public Class RadiologyDAL

       ''' <summary>
       ''' Tries the key two ways. First it treats the key as a main result and lists the results
       ''' linked to it. If there are none, it reads the key's own link columns to find its main
       ''' result, then lists every result linked to that main. Example: key A has nothing linked to
       ''' it, and A's row links to M. The third query returns all rows linked to M, A included.
       ''' Returns Nothing on error.
       ''' </summary>
       Public Function GetSavedLinkingDetails(ByVal bmcSlno As String, ByVal bmcCnt As String, ByVal pdCode As String) As DataTable
           Dim objAppSettings As New AppSettings
           Dim cnCommon As New OleDbConnection
           Dim cmdCommand As New OleDbCommand
           Dim strsql As String = ""
           Dim dt As New DataTable
           Try
               cnCommon.ConnectionString = objAppSettings.GetConnectionString
               cnCommon.Open()
               cmdCommand.Connection = cnCommon
               strsql = " SELECT pdc_desc,scanresult.bmc_slno,scanresult.bmc_cnt,scanresult.pd_code from scanresult,prodescription where scanresult.pd_code=prodescription.pd_code "
               ' Single quotes are doubled so each value stays inside its SQL string literal; the
               ' other queries in this class do the same.
               strsql = strsql & " and scanresult.SRC_LINKEDBMCSLNO='" & Replace(bmcSlno, "'", "''") & "' and scanresult.SRC_LINKEDBMCCNT='" & Replace(bmcCnt, "'", "''") & "' and scanresult.SRC_LINKEDPDCODE='" & Replace(pdCode, "'", "''") & "' "
               cmdCommand.CommandText = strsql
               Using sdr As OleDbDataReader = cmdCommand.ExecuteReader
                   dt.Load(sdr)
               End Using
               ' No rows means nothing is linked to this key, so the key may itself be a linked
               ' result.
               If dt.Rows.Count = 0 Then
                   ' The link columns are aliased to bmc_slno, bmc_cnt and pd_code so this load
                   ' matches the first query's schema, and the lookup below can use the same
                   ' column names.
                   strsql = " SELECT pdc_desc,scanresult.SRC_LINKEDBMCSLNO bmc_slno,scanresult.SRC_LINKEDBMCCNT bmc_cnt,scanresult.SRC_LINKEDPDCODE pd_code from scanresult,prodescription where scanresult.pd_code=prodescription.pd_code "
                   ' Only rows that actually carry a link qualify. Otherwise the key has no links
                   ' either way and the empty table is returned.
                   strsql = strsql & " and scanresult.bmc_slno='" & Replace(bmcSlno, "'", "''") & "' and scanresult.bmc_cnt='" & Replace(bmcCnt, "'", "''") & "' and scanresult.pd_code='" & Replace(pdCode, "'", "''") & "'  and SRC_LINKEDBMCSLNO is not null"
                   cmdCommand.CommandText = strsql
                   Using sdr As OleDbDataReader = cmdCommand.ExecuteReader
                       dt.Load(sdr)
                   End Using
                   If dt.Rows.Count > 0 Then
                       strsql = " SELECT pdc_desc,scanresult.bmc_slno,scanresult.bmc_cnt,scanresult.pd_code from scanresult,prodescription where scanresult.pd_code=prodescription.pd_code "
                       ' Only row 0's link is followed. Appending an empty string turns a DBNull
                       ' field into an empty string before Replace.
                       strsql = strsql & " and scanresult.SRC_LINKEDBMCSLNO='" & Replace(dt.Rows(0)("bmc_slno") & "", "'", "''") & "' and scanresult.SRC_LINKEDBMCCNT='" & Replace(dt.Rows(0)("bmc_cnt") & "", "'", "''") & "' and scanresult.SRC_LINKEDPDCODE='" & Replace(dt.Rows(0)("pd_code") & "", "'", "''") & "' "
                       cmdCommand.CommandText = strsql
                       ' Clearing drops the step-two row but keeps the columns, so the table
                       ' returned holds only the final list.
                       dt.Clear()
                       Using sqldr As OleDbDataReader = cmdCommand.ExecuteReader
                           dt.Load(sqldr)
                       End Using
                   End If
               End If
               ' Close is called again in Finally; closing an already closed OleDbConnection does
               ' nothing, so both paths end closed.
               cnCommon.Close()
               Return dt
           Catch ex As Exception
               ' The log message reads HttpContext.Current.Request, so this method expects to run
               ' inside a web request.
               objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
               Return Nothing
           Finally
               cnCommon.Close()
               cmdCommand.Dispose()
               cnCommon.Dispose()
               objAppSettings = Nothing
           End Try
       End Function

       ''' <summary>
       ''' Inserts an optional main tag plus one row per subtag for a single bill, count and
       ''' procedure, all in one transaction. Returns True after commit, or False after rollback
       ''' with nothing saved.
       ''' </summary>
       Public Function saveTagRadiology(ByVal bmcslno As String, ByVal bmccnt As String, ByVal pdcode As String, ByVal tagname As String, ByVal RadiologistDetailsMast As List(Of AddSubTag)) As Boolean
           Dim cmdCommand As New OleDbCommand
           Dim cnCommon As New OleDbConnection
           Dim objAppSettings As New AppSettings
           Dim tran As OleDbTransaction
           Try
               cnCommon.ConnectionString = objAppSettings.GetConnectionString
               cnCommon.Open()
               cmdCommand.Connection = cnCommon
               Dim StrSqlQry As String
               Dim trnno As Object
               tran = cnCommon.BeginTransaction()
               cmdCommand.Transaction = tran
               ' Held until commit or rollback, so numbers are read and used one save at a time.
               cmdCommand.CommandText = "LOCK TABLE TagRadiology IN EXCLUSIVE MODE"
               cmdCommand.ExecuteNonQuery()
               ' A blank or whitespace tag name skips the main row, but the subtags are still
               ' inserted. Example: empty table, tag "X" and two subtags give TRN_NO 1 for X, then
               ' 2 and 3.
               If tagname.Trim <> "" Then
                   ' NVL makes an empty table start numbering at 1. Each insert reads the maximum
                   ' again, so rows added earlier in this call are counted.
                   StrSqlQry = "SELECT NVL(MAX(trn_no), 0)+1  trn_no  FROM TagRadiology"
                   cmdCommand.CommandText = StrSqlQry
                   trnno = cmdCommand.ExecuteScalar()
                   StrSqlQry = " insert into TagRadiology (TRN_NO, TRC_NAME, BMC_SLNO, BMC_CNT, PD_CODE, US_CODE, MH_CODE, TRD_ENTDATE) values("
                   ' User and site codes come from the session. A missing session value becomes an
                   ' empty string, and sysdate stamps the database server's time.
                   StrSqlQry = StrSqlQry & "'" & trnno & "','" & Replace(tagname, "'", "''") & "','" & Replace(bmcslno, "'", "''") & "','" & Replace(bmccnt, "'", "''") & "','" & Replace(pdcode, "'", "''") & "','" & Replace(HttpContext.Current.Session("UserCode") & "", "'", "''") & "','" & Replace(HttpContext.Current.Session("HoCode") & "", "'", "''") & "',sysdate)   "
                   cmdCommand.CommandText = StrSqlQry
                   cmdCommand.ExecuteNonQuery()
               End If
               ' A Nothing list makes For Each throw, which rolls back the main tag inserted above
               ' as well.
               For Each p In RadiologistDetailsMast
                   StrSqlQry = "SELECT NVL(MAX(trn_no), 0)+1  trn_no  FROM TagRadiology"
                   cmdCommand.CommandText = StrSqlQry
                   trnno = cmdCommand.ExecuteScalar()
                   StrSqlQry = " insert into TagRadiology (TRN_NO, TRC_NAME, BMC_SLNO, BMC_CNT, PD_CODE, US_CODE, MH_CODE, TRD_ENTDATE,TRN_MAINTRNO) values("
                   ' TRN_MAINTRNO comes from Val(p.trSlno), not from the number just given to the
                   ' main tag. Val reads leading digits, so "12abc" gives 12 and non-numeric text
                   ' gives 0.
                   StrSqlQry = StrSqlQry & "'" & trnno & "','" & Replace(p.SubTagName, "'", "''") & "','" & Replace(bmcslno, "'", "''") & "','" & Replace(bmccnt, "'", "''") & "','" & Replace(pdcode, "'", "''") & "','" & Replace(HttpContext.Current.Session("UserCode") & "", "'", "''") & "','" & Replace(HttpContext.Current.Session("HoCode") & "", "'", "''") & "',sysdate," & Val(p.trSlno) & ")   "
                   cmdCommand.CommandText = StrSqlQry
                   cmdCommand.ExecuteNonQuery()
               Next
               tran.Commit()
               cnCommon.Close()
               Return True
           Catch ex As Exception
               ' tran stays Nothing if opening the connection failed, so the check skips the
               ' rollback in that case.
               If tran IsNot Nothing Then tran.Rollback()
               objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
               Return False
           Finally
               cmdCommand.Dispose()
               cnCommon.Dispose()
           End Try

       End Function

       ''' <summary>
       ''' Works in two modes. With a non-blank tag or sSearch "Y", it returns distinct names
       ''' containing the text, ignoring case. A blank tag with "Y" gives LIKE '%%', which matches
       ''' every non-null name. Otherwise it returns tag rows with their numbers, optionally for one
       ''' bill. On error it returns the table as it stood, usually empty.
       ''' </summary>
       Public Function GetTagRadiology(ByVal tagname As String, Optional ByVal bmcslno As String = "", Optional ByVal bmccnt As String = "", Optional ByVal pdcode As String = "", Optional ByVal sSearch As String = "N") As DataTable
           Dim cmdCommand As New OleDbCommand
           Dim cnCommon As New OleDbConnection
           Dim objAppSettings As New AppSettings
           Dim dt As New DataTable
           Try
               cnCommon.ConnectionString = objAppSettings.GetConnectionString
               cnCommon.Open()
               cmdCommand.Connection = cnCommon
               Dim StrSqlQry As String
               If tagname.Trim <> "" Or sSearch = "Y" Then
                   StrSqlQry = "SELECT distinct TRC_NAME  FROM TagRadiology "
                   StrSqlQry = StrSqlQry & " where upper(TRC_NAME) like '%" + tagname.ToUpper.Replace("'", "''") + "%' "
                   StrSqlQry = StrSqlQry & " Order by TRC_NAME"
               Else
                   ' Null TRN_MAINTRNO is shown as 0, which sets main tags apart from subtags.
                   ' Ordering by TRN_NO puts rows in insertion order.
                   StrSqlQry = "SELECT TRC_NAME,TRN_NO,US_CODE,nvl(TRN_MAINTRNO,0) TRN_MAINTRNO   FROM TagRadiology "
                   ' The filter applies only when a bill serial is given. Count and procedure are
                   ' then matched as passed, even when blank.
                   If bmcslno.Trim <> "" Then
                       StrSqlQry = StrSqlQry & " where bmc_slno='" & Replace(bmcslno, "'", "''") & "'  and bmc_cnt='" & Replace(bmccnt, "'", "''") & "'  and pd_code='" & Replace(pdcode, "'", "''") & "' "
                   End If
                   StrSqlQry = StrSqlQry & " Order by TRN_NO,TRC_NAME"
               End If

               cmdCommand.CommandText = StrSqlQry
               Using sdr As OleDbDataReader = cmdCommand.ExecuteReader
                   dt.Load(sdr)
               End Using
               cnCommon.Close()
               Return dt
           Catch ex As Exception
               objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
               Return dt
           Finally
               cmdCommand.Dispose()
               cnCommon.Dispose()
           End Try
       End Function

       ''' <summary>
       ''' Deletes the one row with this TRN_NO. Subtag rows that refer to it through TRN_MAINTRNO
       ''' are left as they are. Returns True even when no row matched, because the affected count
       ''' is not checked.
       ''' </summary>
       Public Function DeleteTagRadiology(ByVal trslno As Long) As Boolean
           Dim cmdCommand As New OleDbCommand
           Dim cnCommon As New OleDbConnection
           Dim objAppSettings As New AppSettings
           Dim tran As OleDbTransaction
           Try
               cnCommon.ConnectionString = objAppSettings.GetConnectionString
               cnCommon.Open()
               cmdCommand.Connection = cnCommon
               tran = cnCommon.BeginTransaction()
               cmdCommand.Transaction = tran

               Dim StrSqlQry As String
               StrSqlQry = "delete from TagRadiology where  TRN_NO=" & trslno & " "
               cmdCommand.CommandText = StrSqlQry
               cmdCommand.ExecuteNonQuery()
               tran.Commit()
               cnCommon.Close()
               Return True
           Catch ex As Exception
               If tran IsNot Nothing Then tran.Rollback()
               objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
               Return False
           Finally
               cmdCommand.Dispose()
               cnCommon.Dispose()
           End Try
       End Function
       ''' <summary>
       ''' Records or refreshes a lock for each position of three comma-separated lists, paired by
       ''' index. The connection and transaction are opened before Try, so a failure there reaches
       ''' the caller instead of returning False. The loop runs over the procedure list, so the
       ''' other two lists need at least as many entries; a shorter list throws, and the whole call
       ''' rolls back and returns False.
       ''' </summary>
       Public Function CheckResultLock(ByVal PdCode As String, ByVal bmcSlno As String, ByVal BmcCnt As String) As Boolean
           Dim objAppSettings As New AppSettings
           Dim dt As DataTable
           Dim cnCommon As New OleDbConnection
           Dim cmd As New OleDbCommand
           Dim trans As OleDbTransaction
           Dim strSqlQry As String = ""
           Dim arrPdCode() As String
           Dim arrBmcCnt() As String
           Dim arrBmcSlno() As String
           dt = New DataTable
           cnCommon.ConnectionString = objAppSettings.GetConnectionString
           cnCommon.Open()
           cmd.Connection = cnCommon
           trans = cnCommon.BeginTransaction()
           cmd.Transaction = trans
           Try
               ' Quotes are doubled before splitting, so every element can go straight into the
               ' SQL below.
               arrPdCode = PdCode.Replace("'", "''").Split(",")
               arrBmcCnt = BmcCnt.Replace("'", "''").Split(",")
               arrBmcSlno = bmcSlno.Replace("'", "''").Split(",")
               Dim bsl As Object

               For i As Integer = 0 To arrPdCode.Length - 1
                   ' Maps a converted serial to the bill's own serial. Example: passing C1 where
                   ' billmast has BMC_CONVSLNO C1 and bmc_slno B9 stores the lock under B9.
                   strSqlQry = "select bmc_slno from billmast where BMC_CONVSLNO='" & arrBmcSlno(i) & "'"
                   cmd.CommandText = strSqlQry
                   ' When no bill matches, ExecuteScalar gives Nothing, and appending an empty
                   ' string makes it "", which selects the fallback. A found serial is
                   ' quote-doubled because it is embedded too.
                   bsl = (cmd.ExecuteScalar & "").Replace("'", "''")
                   If bsl <> "" Then
                       strSqlQry = "update RADIOLOGYRESULTLOCK set RLD_LOGDATE=sysdate where BMC_SLNO='" & bsl & "' "
                       strSqlQry = strSqlQry & " and BMC_CNT='" & arrBmcCnt(i) & "' and PD_CODE='" & arrPdCode(i) & "' and RLC_CANCELLED='N' "
                   Else
                       ' With no converted match, the serial is used as passed, and the insert
                       ' below uses it as well.
                       bsl = arrBmcSlno(i)
                       strSqlQry = "update RADIOLOGYRESULTLOCK set RLD_LOGDATE=sysdate where BMC_SLNO='" & arrBmcSlno(i) & "' "
                       strSqlQry = strSqlQry & " and BMC_CNT='" & arrBmcCnt(i) & "' and PD_CODE='" & arrPdCode(i) & "' and RLC_CANCELLED='N' "
                   End If
                   cmd.CommandText = strSqlQry
                   ' The return value is the number of uncancelled locks whose timestamp was
                   ' refreshed. Zero means no active lock exists, so a new one is inserted; if
                   ' several match, all are refreshed.
                   Dim count As Integer = cmd.ExecuteNonQuery()
                   If count = 0 Then
                       strSqlQry = "               INSERT INTO RADIOLOGYRESULTLOCK (BMC_SLNO,"
                       strSqlQry = strSqlQry & "                                BMC_CNT,"
                       strSqlQry = strSqlQry & "                                PD_CODE,"
                       strSqlQry = strSqlQry & "                                US_CODE,"
                       strSqlQry = strSqlQry & "                                RLD_LOGDATE,"
                       strSqlQry = strSqlQry & "                                RLC_MACHINE,"
                       strSqlQry = strSqlQry & "                                RLC_CANCELLED)"
                       strSqlQry = strSqlQry & "    VALUES ('" & bsl & "',"
                       strSqlQry = strSqlQry & "                '" & arrBmcCnt(i) & "',"
                       strSqlQry = strSqlQry & "                '" & arrPdCode(i) & "',"
                       strSqlQry = strSqlQry & "                '" & Replace(HttpContext.Current.Session("userCode") & "", "'", "''") & "',"
                       strSqlQry = strSqlQry & "            SYSDATE,"
                       ' The lock records the current session user and the client IP address
                       ' reported by AppSettings.
                       strSqlQry = strSqlQry & "            '" & Replace(objAppSettings.GetClientIPAddress, "'", "''") & "',"
                       strSqlQry = strSqlQry & "                'N')"
                       cmd.CommandText = strSqlQry
                       cmd.ExecuteNonQuery()
                   End If

               Next
               ' Committing once after the loop means locks for all positions are stored together,
               ' or none are.
               trans.Commit()
               cnCommon.Close()
               Return True

           Catch ex As Exception
               ' trans is always set here, because BeginTransaction ran before Try.
               trans.Rollback()
               objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
               Return False
           Finally
               cmd.Dispose()
               cnCommon.Dispose()
           End Try
       End Function
       ''' <summary>
       ''' Returns the logged versions of one result for one patient, oldest first. The user's real
       ''' name is used when present, otherwise the login name. Status text is Verified for Y,
       ''' Provisional for P and 'Entred' for anything else, null included. Returns Nothing on
       ''' error.
       ''' </summary>
       Public Function GetEditedVersion(ByVal PdCode As String, ByVal bmcSlno As String, ByVal BmcCnt As String, ByVal pt_no As String, Optional ByVal LogDate As DateTime = Nothing) As DataTable
           Dim objAppSettings As New AppSettings
           Dim dt As New DataTable
           Dim cnCommon As New OleDbConnection
           Dim cmd As New OleDbCommand
           Dim strSqlQry As String = ""
           Dim strOraVersion As String
           Try
               cnCommon.ConnectionString = objAppSettings.GetConnectionString
               strOraVersion = objAppSettings.GetOracleVersion
               cnCommon.Open()
               cmd.Connection = cnCommon
               strSqlQry = " SELECT nvl(usc_realname,USC_NAME) USC_NAME ,SCAN_NO, PT_NO, BMC_SLNO, PD_CODE, SCANDATA, SCAN_ENTERED, SCAN_CHECKED, BMC_CNT, SCAN_ENTUSCODE, SRC_LINKEDBMCSLNO, SRC_LINKEDBMCCNT, SRC_LINKEDPDCODE,SRD_LOGDATE,"
               strSqlQry = strSqlQry & " decode(SCAN_CHECKED,'Y','Verified','P','Provisional','Entred') status from scanresult_log,users where scanresult_log.SCAN_ENTUSCODE=users.us_code   "
               strSqlQry = strSqlQry & " and pd_code='" & Replace(PdCode, "'", "''") & "' and bmc_slno='" & Replace(bmcSlno, "'", "''") & "' and bmc_cnt='" & Replace(BmcCnt, "'", "''") & "' and pt_no='" & Replace(pt_no, "'", "''") & "' "
               ' The default Nothing is DateTime.MinValue, so any real date narrows the result to
               ' one logged version. The .NET "hh ... tt" pattern matches Oracle's 12-hour
               ' "HH:MI:SS AM"; for example, 14:05:09 is written as 02:05:09 PM.
               If LogDate <> Nothing Then
                   strSqlQry = strSqlQry & " and SRD_LOGDATE=to_date('" & LogDate.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy HH:MI:SS AM') "
               End If
               strSqlQry = strSqlQry & " ORDER BY SRD_LOGDATE"
               cmd.CommandText = strSqlQry
               Using sdr As OleDbDataReader = cmd.ExecuteReader
                   dt.Load(sdr)
               End Using
               cnCommon.Close()
               Return dt
           Catch ex As Exception
               objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
               Return Nothing
           Finally
               cnCommon.Close()
               cmd.Dispose()
               cnCommon.Dispose()
               objAppSettings = Nothing
           End Try
       End Function
       ''' <summary>
       ''' Returns the user name and code of whoever verified each matching result. Connection
       ''' failures before Try reach the caller, while query errors return Nothing.
       ''' </summary>
       Public Function CheckResultVerfied(ByVal PdCode As String, ByVal bmcSlno As String, ByVal BmcCnt As String) As DataTable
           Dim objAppSettings As New AppSettings
           Dim dt As DataTable
           Dim cnCommon As New OleDbConnection
           Dim cmd As New OleDbCommand
           Dim strSqlQry As String = ""
           dt = New DataTable
           cnCommon.ConnectionString = objAppSettings.GetConnectionString
           cnCommon.Open()
           cmd.Connection = cnCommon
           Try
               strSqlQry = "      Select USC_NAME,users.US_CODE"
               strSqlQry = strSqlQry & "      FROM users, SCANRESULT"
               strSqlQry = strSqlQry & "     WHERE     USERS.US_CODE = SCANRESULT.SCAN_CHECKUSCODE "
               strSqlQry = strSqlQry & "           AND SCANRESULT.BMC_SLNO in (?)"
               strSqlQry = strSqlQry & "           AND SCANRESULT.BMC_CNT in (?)"
               strSqlQry = strSqlQry & "           AND SCANRESULT.PD_CODE in (?)"
               ' A null checked flag counts as unverified, so only Y rows return a verifier.
               strSqlQry = strSqlQry & "           AND nvl(SCANRESULT.scan_checked,'N')='Y'"
               ' OleDb binds ? placeholders by position, not by name, so the three parameters must
               ' be added in the order the placeholders appear. Each placeholder receives one
               ' whole trimmed string.
               cmd.CommandText = strSqlQry
               cmd.Parameters.Clear()
               cmd.Parameters.AddWithValue("BMC_SLNO", bmcSlno.Trim)
               cmd.Parameters.AddWithValue("BMC_CNT", BmcCnt.Trim)
               cmd.Parameters.AddWithValue("PD_CODE", PdCode.Trim)
               Using sdr As OleDbDataReader = cmd.ExecuteReader
                   dt.Load(sdr)
               End Using
               cnCommon.Close()
               Return dt
           Catch ex As Exception
               objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
               Return Nothing
           Finally
               cmd.Dispose()
               cnCommon.Dispose()
           End Try
       End Function
       ''' <summary>
       ''' Reads billing priority for a bill, count and procedure from Billdetl. It uses the same
       ''' positional parameter binding as the verifier lookup, so the parameter order must match
       ''' the placeholders. Connection failures before Try reach the caller, and query errors
       ''' return Nothing.
       ''' </summary>
       Public Function GetRadiologyPriority(ByVal PdCode As String, ByVal bmcSlno As String, ByVal BmcCnt As String) As DataTable
           Dim objAppSettings As New AppSettings
           Dim dt As DataTable
           Dim cnCommon As New OleDbConnection
           Dim cmd As New OleDbCommand
           Dim strSqlQry As String = ""

           dt = New DataTable
           cnCommon.ConnectionString = objAppSettings.GetConnectionString
           cnCommon.Open()
           cmd.Connection = cnCommon
           Try
               strSqlQry = "      Select BMC_PRIORITY,BMC_SLNO,BMC_CNT,PD_CODE "
               strSqlQry = strSqlQry & "      FROM Billdetl"
               strSqlQry = strSqlQry & "     WHERE     Billdetl.BMC_SLNO in (?)"
               strSqlQry = strSqlQry & "           AND Billdetl.BMC_CNT in (?)"
               strSqlQry = strSqlQry & "           AND Billdetl.PD_CODE in (?)"
               cmd.CommandText = strSqlQry
               cmd.Parameters.Clear()
               cmd.Parameters.AddWithValue("BMC_SLNO", bmcSlno.Trim)
               cmd.Parameters.AddWithValue("BMC_CNT", BmcCnt.Trim)
               cmd.Parameters.AddWithValue("PD_CODE", PdCode.Trim)
               Using sdr As OleDbDataReader = cmd.ExecuteReader
                   dt.Load(sdr)
               End Using
               cnCommon.Close()
               Return dt
           Catch ex As Exception
               objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
               Return Nothing
           Finally
               cmd.Dispose()
               cnCommon.Dispose()
           End Try
       End Function

   End Class
