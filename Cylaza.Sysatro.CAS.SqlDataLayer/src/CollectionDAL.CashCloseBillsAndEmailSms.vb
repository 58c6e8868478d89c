' Three data-access functions on CollectionDAL each open their own OLE DB connection from
' AppSettings, build Oracle SQL with positional "?" parameters and log any exception before
' returning Nothing. GetUserCashCloseBills sums a user's cash shifts from three row sources.
' GetRecipient returns up to 50 doctors or patients matching a search word. SendCommonEmailSms
' fills placeholders in a message template and queues one SMS or email row inside a transaction.
' OLE DB binds parameters by position, so each function adds them in the same order as the "?"
' marks appear in the final SQL text.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web
Imports System.Reflection

Partial Public Class CollectionDAL


    ''' <summary>
    ''' Three UNION ALL branches feed one outer query: collected amounts per shift and date, counted
    ''' denomination totals per shift and date, and open shifts. Each branch puts zero in the column
    ''' it does not supply, so the outer SUM can add them. Sfilter is a day count: with "7", shifts
    ''' starting from midnight seven days ago through 23:59:59 today are kept. An empty Sfilter
    ''' applies no date limit.
    ''' </summary>
    Public Function GetUserCashCloseBills(ByVal userCode As String, Optional Sfilter As String = "") As DataTable
        Dim _AppSettings As New AppSettings()
        Dim result As DataTable
        Dim Cmd As New Data.OleDb.OleDbCommand
        Dim con As New Data.OleDb.OleDbConnection
        Dim dt As New DataTable
        Dim coll As New ClassDbFunctions
        Dim sSql As String = ""
        Dim tsql As String = ""
        Try
            con.ConnectionString = _AppSettings.GetConnectionString
            con.Open()
            Cmd.Connection = con
            ' The outer select returns formatted date strings and also the raw dates, which the
            ' ORDER BY uses.
            tsql = "SELECT TO_CHAR(UCD_STDATE,'dd/Mon/yyyy hh:mi:ss AM')STDATE, "
            tsql &= "  TO_CHAR(UCD_EDDATE,'dd/Mon/yyyy hh:mi:ss AM')EDDATE, "
            tsql &= "  TO_CHAR(cmd_Date,'dd/Mon/yyyy')dDate, "
            tsql &= "  SUM(Amount)Amount, "
            tsql &= "  UCD_STDATE, "
            tsql &= "  UCD_EDDATE, "
            tsql &= "  cmd_Date, "
            tsql &= "  UCC_STATUS,Sum(CashCloseAmt)CashCloseAmt "
            tsql &= "FROM "
            tsql &= "  (SELECT UCD_STDATE, "
            tsql &= "    UCD_EDDATE, "
            tsql &= "    cmd_Date, "
            ' The (+) outer join keeps shifts whose master has no detail rows, and NVL turns their
            ' missing amounts into 0 rather than a null sum.
            tsql &= "    SUM(NVL(cdn_cash,0)+NVL(cdn_card,0)+NVL(cdn_cheque,0)+NVL(cdn_credit,0)+NVL(cdn_bank,0))Amount, "
            tsql &= "    DECODE(UserCashShift.UCC_STATUS,'O','Open','Close')UCC_STATUS,Sum(0) CashCloseAmt "
            tsql &= "  FROM cashclosemast, "
            tsql &= "    cashclosedetl, "
            tsql &= "    UserCashShift "
            tsql &= "  WHERE cashclosemast.cmc_slno=cashclosedetl.cmc_slno(+) "
            tsql &= "  AND UserCashShift.cmc_slno  =cashclosemast.cmc_slno and UserCashShift.us_code=? "
            ' Each branch binds its user parameter right after appending its text, which keeps the
            ' parameter order in line with the SQL. A null user code is bound as an empty string.
            Cmd.Parameters.Add("?", Data.OleDb.OleDbType.VarChar).Value = If(userCode, "")
            If Sfilter <> "" Then
                ' The optional date filter goes inside the branch, before its GROUP BY, and binds
                ' one more parameter at that point.
                tsql &= " And UCD_STDATE>=trunc(sysdate-(?)) and UCD_STDATE<= to_date(to_char(sysdate,'dd/MM/yyyy') || ' 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                Cmd.Parameters.Add("?", Data.OleDb.OleDbType.VarChar).Value = Sfilter
            End If
            tsql &= "  GROUP BY UCD_STDATE, "
            tsql &= "    UCD_EDDATE, "
            tsql &= "    cmd_Date, "
            tsql &= "    DECODE(UserCashShift.UCC_STATUS,'O','Open','Close') "
            tsql &= "  UNION ALL "
            tsql &= "    SELECT UCD_STDATE, "
            tsql &= "    UCD_EDDATE, "
            tsql &= "    cmd_Date, "
            tsql &= "    SUM(0)Amount, "
            ' This inner join adds only shifts that have denomination rows, and it fills
            ' CashCloseAmt while leaving Amount at zero.
            tsql &= "    DECODE(UserCashShift.UCC_STATUS,'O','Open','Close')UCC_STATUS,Sum(nvl(CDN_TOTALAMOUNT,0)) CashCloseAmt "
            tsql &= "  FROM cashclosemast, "
            tsql &= "    CASHCLOSEDENOMDETL, "
            tsql &= "    UserCashShift "
            tsql &= "  WHERE cashclosemast.cmc_slno=CASHCLOSEDENOMDETL.cmc_slno "
            tsql &= "  AND UserCashShift.cmc_slno  =cashclosemast.cmc_slno and UserCashShift.us_code=? "
            Cmd.Parameters.Add("?", Data.OleDb.OleDbType.VarChar).Value = If(userCode, "")
            If Sfilter <> "" Then
                tsql &= " And UCD_STDATE>=trunc(sysdate-(?)) and UCD_STDATE<= to_date(to_char(sysdate,'dd/MM/yyyy') || ' 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                Cmd.Parameters.Add("?", Data.OleDb.OleDbType.VarChar).Value = Sfilter
            End If
            tsql &= "  GROUP BY UCD_STDATE, "
            tsql &= "    UCD_EDDATE, "
            tsql &= "    cmd_Date, "
            tsql &= "    DECODE(UserCashShift.UCC_STATUS,'O','Open','Close') "
            tsql &= "  UNION ALL "
            ' This branch lists open shifts straight from UserCashShift, with a null date and zero
            ' amounts. An open shift therefore shows up even before any cash-close rows exist for
            ' it.
            tsql &= "  SELECT UCD_STDATE, "
            tsql &= "    UCD_EDDATE, "
            tsql &= "    NULL cmd_Date, "
            tsql &= "    0 Amount, "
            tsql &= "    DECODE(UserCashShift.UCC_STATUS,'O','Open','Close')UCC_STATUS,Sum(0) CashCloseAmt "
            tsql &= "  FROM UserCashShift "
            tsql &= "  WHERE UserCashShift.UCC_STATUS='O' and UserCashShift.us_code=? "
            Cmd.Parameters.Add("?", Data.OleDb.OleDbType.VarChar).Value = If(userCode, "")
            If Sfilter <> "" Then
                tsql &= " And UCD_STDATE>=trunc(sysdate-(?)) and UCD_STDATE<= to_date(to_char(sysdate,'dd/MM/yyyy') || ' 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                Cmd.Parameters.Add("?", Data.OleDb.OleDbType.VarChar).Value = Sfilter
            End If
            tsql &= "  GROUP BY UCD_STDATE, "
            tsql &= "    UCD_EDDATE, "
            tsql &= "    DECODE(UserCashShift.UCC_STATUS,'O','Open','Close') "
            tsql &= "  ) "
            ' The outer grouping merges rows for the same shift and date across the branches, so
            ' Amount and CashCloseAmt end up side by side on one row.
            tsql &= "GROUP BY TO_CHAR(UCD_STDATE,'dd/Mon/yyyy hh:mi:ss am'), "
            tsql &= "  TO_CHAR(UCD_EDDATE,'dd/Mon/yyyy hh:mi:ss am'), "
            tsql &= "  TO_CHAR(cmd_Date,'dd/Mon/yyyy'), "
            tsql &= "  UCD_STDATE, "
            tsql &= "  UCD_EDDATE, "
            tsql &= "  UCC_STATUS, "
            tsql &= "  cmd_Date"
            tsql &= " order by UCD_STDATE desc "

            sSql = tsql

            Cmd.CommandText = sSql
            ' Load reads every row into the table before the connection closes.
            Using Rd = Cmd.ExecuteReader
                dt.Load(Rd)
            End Using
            con.Close()
            result = dt
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' On failure the function returns Nothing instead of an empty table, so callers must
            ' check for it.
            result = Nothing
        Finally
            ' This cleanup also runs when Open or the query throws.
            Cmd.Dispose()
            con.Dispose()
        End Try
        Return result
    End Function

    ''' <summary>
    ''' When sMode is "DOC" the function searches doctors with status 'Y'; any other value searches
    ''' patients. The search compares an uppercased column with sWord as given, so only an uppercase
    ''' word can match letters. A blank word returns the first 50 rows unfiltered.
    ''' </summary>
    Public Function GetRecipient(sMode As String, sWord As String, Optional MhCode As String = "") As DataTable
        Dim _AppSettings As New AppSettings()
        Dim result As DataTable
        Dim Cmd As New Data.OleDb.OleDbCommand
        Dim con As New Data.OleDb.OleDbConnection
        Dim dt As New DataTable
        Dim sSql As String = ""
        Dim tSer As String = ""
        Try
            con.ConnectionString = _AppSettings.GetConnectionString
            con.Open()
            Cmd.Connection = con
            If sMode = "DOC" Then
                ' When the central-hospital setting is on, the function returns only doctors
                ' linked to MhCode through DOCTOR_MULTI and adds the DOC_QUAL column.
                If GetHospitalSettings.CentralHospital = True Then
                    sSql = " SELECT DOCTOR.DO_CODE,DOC_ALIAS,INITCAP(DOC_NAME) DOC_NAME,DOC_EMAIL,DOC_MOBILE,DOC_QUAL FROM DOCTOR,DOCTOR_MULTI  "
                    sSql &= "  WHERE DOCTOR.DO_CODE = DOCTOR_MULTI.DO_CODE"
                    sSql &= "    AND DOCTOR.DOC_STATUS='Y' "
                    sSql &= "    AND DOCTOR_MULTI.MH_CODE=? "
                    Cmd.Parameters.Add("?", Data.OleDb.OleDbType.VarChar).Value = If(MhCode, "")
                Else
                    ' This query already has a WHERE clause, so the optional AND condition below
                    ' can be appended to it.
                    sSql = "SELECT DOCTOR.DO_CODE,DOC_ALIAS,INITCAP(DOC_NAME) DOC_NAME,DOC_EMAIL,DOC_MOBILE FROM DOCTOR WHERE DOCTOR.DOC_STATUS='Y'"
                End If

                If sWord.Trim.Length > 0 Then
                    ' The same word is bound twice because each "?" takes its own positional
                    ' parameter.
                    sSql &= " AND ( UPPER(DOC_NAME) LIKE '%' || ? || '%' OR UPPER(DOC_ALIAS) LIKE '%' || ? || '%' ) "
                    Cmd.Parameters.Add("?", Data.OleDb.OleDbType.VarChar).Value = sWord
                    Cmd.Parameters.Add("?", Data.OleDb.OleDbType.VarChar).Value = sWord
                End If
                sSql &= " ORDER BY INITCAP(DOC_NAME) "
                ' The sort happens in the inner query and ROWNUM is applied outside it. This keeps
                ' the first 50 rows in name order, not 50 arbitrary rows sorted afterwards.
                sSql = "SELECT * FROM (" & sSql & ") WHERE ROWNUM <= 50"
            Else
                sSql = " SELECT PT_NO,PTC_PTNAME,PTC_EMAIL,PTC_LOPHONE,PTC_MOBILE FROM PATIENT "
                ' The always-true condition lets the optional AND clause be appended without a
                ' separate check.
                sSql &= "  WHERE 1=1 "
                If sWord.Trim.Length > 0 Then
                    sSql &= " AND ( UPPER(PT_NO) LIKE '%' || ? || '%' OR UPPER(PTC_PTNAME) LIKE '%' || ? || '%' ) "
                    Cmd.Parameters.Add("?", Data.OleDb.OleDbType.VarChar).Value = sWord
                    Cmd.Parameters.Add("?", Data.OleDb.OleDbType.VarChar).Value = sWord
                End If
                sSql &= " ORDER BY PT_NO "
                sSql = "SELECT * FROM (" & sSql & ") WHERE ROWNUM <= 50"
            End If

            Cmd.CommandText = sSql
            Using Rd = Cmd.ExecuteReader
                dt.Load(Rd)
            End Using
            con.Close()
            result = dt
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            result = Nothing
        Finally
            Cmd.Dispose()
            con.Dispose()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Returns True after commit and Nothing on any failure. Placeholders are replaced only in
    ''' all-upper or all-lower form, so mixed-case tags stay in the text. For example, "Dear
    ''' &lt;patient&gt;&lt;/n&gt;Bill &lt;BILL NO&gt;" with recipient X and bill B12 becomes "Dear
    ''' X", a line feed, then "Bill B12".
    ''' </summary>
    Public Function SendCommonEmailSms(_CommonSMSEMAILDto As CommonSMSEMAILDto)
        Dim _Tr As Data.OleDb.OleDbTransaction = Nothing
        Dim _AppSettings As New AppSettings()
        Dim _Connection As New Data.OleDb.OleDbConnection
        Dim _command As New Data.OleDb.OleDbCommand
        Dim _Param As Data.OleDb.OleDbParameter
        Dim result As Object
        Dim stSql As String = ""
        Dim stMsg As String
        Dim stDate As String
        Dim sId As String
        Dim sFlash As String
        Try
            _Connection.ConnectionString = _AppSettings.GetConnectionString
            _Connection.Open()
            _command.Connection = _Connection
            _Tr = _Connection.BeginTransaction()
            _command.Transaction = _Tr
            stMsg = _CommonSMSEMAILDto.Comm_Message
            ' When Comm_SendTo is "PT", Comm_Recipient fills the patient placeholders; any other
            ' value fills the doctor placeholders. Patient number, bill number and date tags are
            ' filled in every case.
            If _CommonSMSEMAILDto.Comm_SendTo = "PT" Then
                stMsg = Replace(stMsg, "<PATIENT>", _CommonSMSEMAILDto.Comm_Recipient)
                stMsg = Replace(stMsg, "<patient>", _CommonSMSEMAILDto.Comm_Recipient)
                stMsg = Replace(stMsg, "<PATIENT NAME>", _CommonSMSEMAILDto.Comm_Recipient)
                stMsg = Replace(stMsg, "<patient name>", _CommonSMSEMAILDto.Comm_Recipient)
            Else
                stMsg = Replace(stMsg, "<DOCTOR>", _CommonSMSEMAILDto.Comm_Recipient)
                stMsg = Replace(stMsg, "<doctor>", _CommonSMSEMAILDto.Comm_Recipient)
            End If
            stMsg = Replace(stMsg, "<PATIENT NO>", _CommonSMSEMAILDto.Comm_PtNo)
            stMsg = Replace(stMsg, "<patient no>", _CommonSMSEMAILDto.Comm_PtNo)
            stMsg = Replace(stMsg, "<BILL NO>", _CommonSMSEMAILDto.Comm_BillNo)
            stMsg = Replace(stMsg, "<bill no>", _CommonSMSEMAILDto.Comm_BillNo)
            ' The invariant culture and the "tt" specifier give a 12-hour time with AM or PM
            ' whatever the server locale is.
            stDate = DateTime.Now.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture)
            stMsg = Replace(stMsg, "<DATE>", stDate)
            stMsg = Replace(stMsg, "<date>", stDate)
            stMsg = Replace(stMsg, "</N>", vbLf)
            stMsg = Replace(stMsg, "</n>", vbLf)

            ' The message parameter is built once and added in whichever branch runs: second
            ' position for SMS, fifth for email.
            _Param = New Data.OleDb.OleDbParameter("?", Data.OleDb.OleDbType.VarChar)
            _Param.Value = stMsg.Trim.Trim
            If _CommonSMSEMAILDto.Comm_SendType = "SMS" Then

                stSql = " Insert into smscommon(MOBILENO, MESSAGE, SMSFLAG, CREDATE, MODULECODE,MH_CODE) "
                stSql &= " Values (?,?,?,SYSDATE, "
                stSql &= " ?,?) "
                ' The mobile number is trimmed, so a null number throws, and the exception handler
                ' below rolls the transaction back.
                _command.Parameters.Add("?", Data.OleDb.OleDbType.VarChar).Value = _CommonSMSEMAILDto.Comm_Mobile.Trim
                _command.Parameters.Add(_Param)
                _command.Parameters.Add("?", Data.OleDb.OleDbType.VarChar).Value = If(_CommonSMSEMAILDto.Comm_Flag, "")
                _command.Parameters.Add("?", Data.OleDb.OleDbType.VarChar).Value = If(_CommonSMSEMAILDto.Comm_Module, "")
                _command.Parameters.Add("?", Data.OleDb.OleDbType.VarChar).Value = If(_CommonSMSEMAILDto.Comm_MhCode, "")
            Else
                ' Both lookups must run before any parameter is added, because the same command
                ' later carries the insert parameters. The next id is the largest EMID plus one,
                ' or 1 on an empty table.
                ' The table lock is held until commit or rollback, so concurrent sends read the
                ' largest EMID one after another.
                stSql = " LOCK TABLE EMAILS IN EXCLUSIVE MODE "
                _command.CommandText = stSql
                _command.ExecuteNonQuery()

                stSql = " SELECT NVL(MAX(EMID),0)+1 FROM EMAILS "
                _command.CommandText = stSql
                sId = _command.ExecuteScalar

                stSql = "  SELECT FLASH_EMAIL FROM HOSPITAL "
                _command.CommandText = stSql
                ' ExecuteScalar reads FLASH_EMAIL from the first HOSPITAL row. A blank sender
                ' aborts the send, and the handler then rolls back and releases the table lock.
                sFlash = _command.ExecuteScalar
                If sFlash.Trim = "" Then
                    Throw New Exception("Sender Email Not Found. FLASH_EMAIL > HOSPITAL ")
                End If

                stSql = " INSERT INTO EMAILS(EMID,EMFROM,EMTO,EMSUBJECT,EMBODY,EMSEND,US_CODE,PT_NO) "
                stSql &= " Values (?,?,?,?,?, "
                stSql &= " ?,?,?) "
                ' The id from the MAX lookup is bound as text.
                _command.Parameters.Add("?", Data.OleDb.OleDbType.VarChar).Value = If(sId, "")
                _command.Parameters.Add("?", Data.OleDb.OleDbType.VarChar).Value = sFlash
                _command.Parameters.Add("?", Data.OleDb.OleDbType.VarChar).Value = _CommonSMSEMAILDto.Comm_Email.Trim
                _command.Parameters.Add("?", Data.OleDb.OleDbType.VarChar).Value = If(_CommonSMSEMAILDto.Comm_Subject, "")
                _command.Parameters.Add(_Param)
                ' Comm_Flag fills EMSEND here, just as it fills SMSFLAG in the SMS branch.
                _command.Parameters.Add("?", Data.OleDb.OleDbType.VarChar).Value = If(_CommonSMSEMAILDto.Comm_Flag, "")
                _command.Parameters.Add("?", Data.OleDb.OleDbType.VarChar).Value = If(_CommonSMSEMAILDto.Comm_UsCode, "")
                _command.Parameters.Add("?", Data.OleDb.OleDbType.VarChar).Value = If(_CommonSMSEMAILDto.Comm_PtNo, "")
            End If

            ' Both branches end here with stSql holding their INSERT. The email lookups have
            ' already run on this same command.
            _command.CommandText = stSql
            _command.ExecuteNonQuery()
            ' Committing makes the queued row visible and ends the transaction, which also
            ' releases the EMAILS lock taken in the email branch.
            _Tr.Commit()
            result = True
        Catch ex As Exception
            ' Rollback runs only if the transaction was started; a failure in Open happens before
            ' BeginTransaction and skips it.
            If _Tr IsNot Nothing Then
                If _Tr IsNot Nothing Then _Tr.Rollback()
            End If
            _AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            result = Nothing
        Finally
            _command.Dispose()
            _Connection.Dispose()
        End Try
        Return result
    End Function

End Class
