' Cancels lab test results or sample acceptances for a batch of items within a single database
' transaction, writing audit rows to several log tables as it goes. CancelResultChecking first
' reads a snapshot of the current result rows. It then loops over the item list, updating
' TESTRESULT and inserting the retest, application and result logs. For the "X" flag it also
' cancels the matching sample collection and billing rows. Any failure rolls back every change
' made for all items. Selecttestresult is a separate read that lists the test keys for a sample
' serial.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Reflection
Imports System.Web

Partial Public Class LabResultDAL


    ''' <summary>
    ''' Returns True only after every item in LRVDto.itemlist has been processed and the transaction
    ''' committed. Returns False if any step throws, after rolling back and logging. The "W" and "X"
    ''' values of Checked select how much is cleared and logged. Any other value only updates
    ''' LT_CODE and TSC_RESULTHIDE for each item, without writing any logs.
    ''' </summary>
    Public Function CancelResultChecking(ByVal LRVDto As LabResultVerifyDTO) As Boolean

        Dim appsettings As New AppSettings
        Dim connection As New OleDb.OleDbConnection
        Dim command As New OleDb.OleDbCommand
        ' One command and one transaction are reused for every statement below, so every insert
        ' and update commits or rolls back together.
        Dim trans As OleDb.OleDbTransaction


        Dim strQuery As String = ""
        Dim maxresultcount As Object
        maxresultcount = New Object
        Dim retestexists As Boolean = False


        Dim pdcount As Integer

        ' pdcount becomes the RTN_CANCOUNT value written to LABRETESTSTATUS. It is first seeded
        ' from the DTO's own keys and then, in the "W" path, recomputed for each item inside the
        ' loop.
        pdcount = 0
        retestexists = False
        connection.ConnectionString = appsettings.GetConnectionString()
        ' The connection is opened and the transaction started outside the Try, so a failure here
        ' reaches the caller as an exception instead of a False return.
        connection.Open()
        command.Connection = connection
        trans = connection.BeginTransaction

        command.Transaction = trans

        Try


            ''Chk Cancel Count & insert into log table

            If LRVDto.Checked = "W" Then
                ' Runs only for "W". It reads the current cancelled count using the DTO-level
                ' BmcCnt, PdCode and PdCodeSub rather than an item's keys.
                strQuery = "SELECT NVL(TESTRESULT.TSN_CANCELLEDCOUNT,0) TSN_CANCELLEDCOUNT FROM TESTRESULT "
                strQuery += "WHERE    BMC_SLNO = '" + LRVDto.BmcSlno.Trim.Replace("'", "''") + "' "
                strQuery += "AND BMC_CNT = '" + LRVDto.BmcCnt.Trim.Replace("'", "''") + "' "
                strQuery += "AND PD_CODE = '" + LRVDto.PdCode.Trim.Replace("'", "''") + "' "
                strQuery += "AND TSC_PDCODESUB = '" + LRVDto.PdCodeSub.Trim.Replace("'", "''") + "'  "

                command.CommandText = strQuery
                maxresultcount = command.ExecuteScalar()
                ' ExecuteScalar gives Nothing when no row matches, leaving pdcount at 0. A NULL
                ' column cannot reach CInt because NVL already turns it into 0.
                If Not IsNothing(maxresultcount) Then
                    pdcount = CInt(maxresultcount)
                End If

            End If

            ' This snapshot is taken before any update, so it still holds the old TSC_NORMTYPE,
            ' TSC_RESULT and TSN_RESULT values. The updates below blank those fields, yet
            ' LABRETESTSTATUS needs the old values.
            strQuery = "select TSC_NORMTYPE, TSC_RESULT, TSN_RESULT,LABOUTLET, PD_CODE, TSC_PDCODESUB from TESTRESULT "
            strQuery += "WHERE    BMC_SLNO = '" + LRVDto.BmcSlno.Trim.Replace("'", "''") + "' "
            strQuery += "AND smc_slno = '" + LRVDto.SmcSlno.Trim.Replace("'", "''") + "' "
            ' The command's parameters are cleared so that only the IN-list parameters added next
            ' are bound. Positional "?" markers bind in the order they were added.
            command.Parameters.Clear()
            ' The PD_CODE markers are added before the TSC_PDCODESUB markers, matching the order
            ' of the two IN clauses in the text. Swapping these calls would bind codes to the
            ' wrong list.
            strQuery += "AND PD_CODE IN(" + AddInListParametersTrimQuotesKeepDoubled(command, LRVDto.pdcodes) + ") "
            strQuery += "AND TSC_PDCODESUB IN(" + AddInListParametersTrimQuotesKeepDoubled(command, LRVDto.PdCodeSubs) + " ) "

            Dim testresultdt As New DataTable

            command.CommandText = strQuery

            Using reader As OleDb.OleDbDataReader = command.ExecuteReader
                testresultdt.Load(reader)
            End Using
            ' The parameters are cleared again so the literal-only statements in the loop do not
            ' carry stale IN-list parameters.
            command.Parameters.Clear()

            Dim strloc As String = ""

            If testresultdt.Rows.Count > 0 Then
                If Not IsDBNull(testresultdt.Rows(0).Item("LABOUTLET")) Then
                    strloc = testresultdt.Rows(0).Item("LABOUTLET")
                End If
            End If

            ' Each item supplies its own bmc_cnt, PdCode and PdCodeSub. BmcSlno, user, reason and
            ' patient always come from the DTO.
            For Each item In LRVDto.itemlist
                strQuery = " UPDATE TESTRESULT "
                strQuery += "SET LT_CODE = '" + LRVDto.LtCode.Trim.Replace("'", "''") + "', "
                ' For "X" and "W" the update resets the entry, check, provisional, result, panic
                ' and remark fields. It also stamps BMD_COLL with the database time.
                If LRVDto.Checked = "X" Or LRVDto.Checked = "W" Then
                    strQuery += "TSC_CHECKED = 'N', "
                    strQuery += "TSD_ENTDATE=null,"
                    strQuery += "TSC_CHEKUSCODE = '" + LRVDto.UserCode.Trim.Replace("'", "''") + "', "
                    strQuery += "TSC_ENTERED = 'N', "
                    strQuery += " TSC_REPEAT='Y',"
                    strQuery += "BMD_COLL=sysdate,"
                    strQuery += "TSC_PROVRESULT_USCODE = NULL,"
                    strQuery += "TSD_PROVRESULT_DATE = NULL,"
                    strQuery += "TSC_RESULT='',"
                    strQuery += "TSN_RESULT=null,"
                    strQuery += "TSC_ABNORMAL='N',TSC_PANIC='N',"
                    strQuery += "TSD_PANICINFODATE=null,TSC_PANICTOWHOM=null,"
                    strQuery += "EQ_CODE=null,TSC_ADVICE='',TESTREMARKS='',"
                    ' The condition depends only on the DTO, so for a given call either every item
                    ' takes this branch or none does.
                    If LRVDto.Checked = "W" AndAlso (LRVDto.ResultType = "N" Or LRVDto.ResultType = "X" Or LRVDto.ResultType = "I") Then
                        command.CommandText = "SELECT NVL(MAX(TSN_CANCELLEDCOUNT),0) FROM TESTRESULT WHERE BMC_SLNO = ? AND BMC_CNT = ? AND PD_CODE = ? AND TSC_PDCODESUB = ? "
                        command.Parameters.AddWithValue("?", LRVDto.BmcSlno.Trim)
                        command.Parameters.AddWithValue("?", item.bmc_cnt.Trim)
                        command.Parameters.AddWithValue("?", item.PdCode.Trim)
                        command.Parameters.AddWithValue("?", item.PdCodeSub.Trim)
                        ' The count is taken before the update below adds 1 to the same rows. If
                        ' MAX(TSN_CANCELLEDCOUNT) is 2, pdcount becomes 3, which matches the row's
                        ' stored value once nvl(2,0)+1 is applied.
                        pdcount = CInt(command.ExecuteScalar()) + 1
                        command.Parameters.Clear()
                        ' Once set, the flag stays True for the remaining items. Because the
                        ' branch condition is the same for all items, this matches every item
                        ' anyway.
                        retestexists = True
                        strQuery += "TSN_CANCELLEDCOUNT = nvl(TSN_CANCELLEDCOUNT,0)+1, "
                    End If

                    If LRVDto.Checked = "X" Then
                        Dim sampleresultscount As Integer = 0
                        Dim smpcount As Object
                        ' MAX plus NVL always yields exactly one non-null row. If the highest
                        ' TSN_SMPCANCOUNT is 0, smpcount is 1, and that value is written straight
                        ' into the update text.
                        Dim smpQuery As String = "SELECT NVL(MAX(TSN_SMPCANCOUNT),0) + 1 CNT FROM TESTRESULT WHERE BMC_SLNO = '" + LRVDto.BmcSlno.Trim.Replace("'", "''") + "' AND BMC_CNT = '" + item.bmc_cnt.Trim.Replace("'", "''") + "' AND PD_CODE = '" + item.PdCode.Trim.Replace("'", "''") + "' AND TSC_PDCODESUB = '" + item.PdCodeSub.Trim.Replace("'", "''") + "' "
                        command.CommandText = smpQuery
                        smpcount = command.ExecuteScalar()
                        strQuery += "SMC_SLNO=null,"

                        strQuery += "       TSC_SMPACCEPTED = 'N', "
                        ' Single quotes in CancelReason are removed rather than doubled, here and
                        ' wherever the reason is written.
                        strQuery += "       TSD_SMPACCEPTEDDT = SYSDATE,TSC_REJREASON= '" + LRVDto.CancelReason.Trim.Replace("'", "") + "', "
                        strQuery += " TSC_WORKLISTNO=NULL,"
                        strQuery += " TSN_SMPCANCOUNT=" & smpcount & ","
                    End If
                End If

                ' Every earlier SET fragment ends with a comma. This assignment is always appended
                ' last and has none, which keeps the SET list valid whichever branches ran.
                strQuery += "TSC_RESULTHIDE = '" & Replace(LRVDto.ResultHide, "'", "''") & "' "
                strQuery += "WHERE    BMC_SLNO = '" + LRVDto.BmcSlno.Trim.Replace("'", "''") + "' "
                strQuery += "AND BMC_CNT = '" + item.bmc_cnt.Trim.Replace("'", "''") + "' "
                strQuery += "AND PD_CODE = '" + item.PdCode.Trim.Replace("'", "''") + "' "
                strQuery += "AND TSC_PDCODESUB = '" + item.PdCodeSub.Trim.Replace("'", "''") + "'  "
                command.CommandText = strQuery
                Dim i As Integer = command.ExecuteNonQuery

                ' A zero row count means the item's keys matched nothing. Throwing sends control
                ' to the Catch, which rolls back changes already made for earlier items.
                If i <= 0 Then
                    Throw New Exception("test Result Not Updated")
                End If
                ' The retest log row records the values the result held before this cancellation,
                ' taken from the snapshot.
                If retestexists Then
                    strQuery = " INSERT INTO LABRETESTSTATUS (BMC_SLNO, "
                    strQuery += "BMC_CNT, "
                    strQuery += "PD_CODE, "
                    strQuery += "TSC_PDCODESUB, "
                    strQuery += "PT_NO, "
                    strQuery += "TSC_NORMTYPE, "
                    strQuery += "TSC_PRERESULT, "
                    strQuery += "TSN_PRERESULT, "
                    strQuery += "TSD_PREDATE, "
                    strQuery += "TSC_PREUSCODE, "
                    strQuery += "TSC_REASON, "
                    strQuery += "RTC_TYPE, "
                    strQuery += "RTC_PREVENTIVEACTION, "
                    strQuery += "RTC_CORRECTIVEACTION, "
                    strQuery += "RTN_CANCOUNT, "
                    strQuery += "RTN_RETESTCOUNT) "
                    strQuery += "VALUES ('" + LRVDto.BmcSlno.Trim.Replace("'", "''") + "', "
                    strQuery += "'" + item.bmc_cnt.Trim.Replace("'", "''") + "', "
                    strQuery += "'" + item.PdCode.Trim.Replace("'", "''") + "', "
                    strQuery += "'" + item.PdCodeSub.Trim.Replace("'", "''") + "', "
                    strQuery += "'" & Trim(LRVDto.PtNo).Replace("'", "''") & "', "
                    ' Codes are matched with TRIM on the DataTable side and Trim on the item side,
                    ' so padded column values still match. When nothing matches, the three
                    ' previous-value columns are written as NULL.
                    Dim prevrows() As DataRow = testresultdt.Select("TRIM(PD_CODE) = '" + item.PdCode.Trim.Replace("'", "''") + "' AND TRIM(TSC_PDCODESUB) = '" + item.PdCodeSub.Trim.Replace("'", "''") + "'")
                    If prevrows.Length > 0 AndAlso Not IsDBNull(prevrows(0).Item("TSC_NORMTYPE")) Then
                        strQuery += "'" & Trim(prevrows(0).Item("TSC_NORMTYPE")).Replace("'", "''") & "', "
                    Else
                        strQuery += "NULL, "
                    End If

                    If prevrows.Length > 0 AndAlso Not IsDBNull(prevrows(0).Item("TSC_RESULT")) Then
                        strQuery += "'" & Trim(prevrows(0).Item("TSC_RESULT")).Replace("'", "''") & "', "
                    Else
                        strQuery += "NULL, "
                    End If

                    If prevrows.Length > 0 AndAlso Not IsDBNull(prevrows(0).Item("TSN_RESULT")) Then
                        ' The numeric result is written as a quoted string literal built from the
                        ' snapshot value.
                        strQuery += "'" & Trim(prevrows(0).Item("TSN_RESULT")).Replace("'", "''") & "', "
                    Else
                        strQuery += "NULL, "
                    End If
                    strQuery += "SYSDATE, "
                    strQuery += "'" & LRVDto.UserCode.Trim.Replace("'", "''") & "', "
                    strQuery += "'" & LRVDto.CancelReason.Trim.Replace("'", "") & "', "
                    strQuery += "'PRE', "
                    strQuery += "NULL, "
                    strQuery += "NULL, "
                    ' Here pdcount is the incremented cancelled count computed for this item in
                    ' the "W" branch.
                    strQuery += "" & pdcount & ", "
                    strQuery += "NULL) "
                    command.CommandText = strQuery
                    i = command.ExecuteNonQuery
                    If i <= 0 Then
                        Throw New Exception("Info to LABRETESTSTATUS table does not updated")
                    End If
                End If

                ' At this point i is always greater than 0, because both earlier row counts throw
                ' when they are not. So any item with "W" or "X" reaches the logging below.
                If LRVDto.Checked = "X" Or (LRVDto.Checked = "W" And i > 0) Then
                    If LRVDto.ResultType = "N" Or LRVDto.ResultType = "X" Or LRVDto.ResultType = "I" Then
                        Dim ClientIp As String = appsettings.GetClientIPAddress()
                        Dim us_name As String = Environment.UserName

                        strQuery = " INSERT INTO APPLOG (APC_MODULE, "
                        strQuery += "APD_DATE, "
                        strQuery += "APC_DOCNO, "
                        strQuery += "APD_DOCDATE, "
                        strQuery += "APC_TYPE, "
                        strQuery += "APC_BEFORE, "
                        strQuery += "APC_ACTION, "
                        strQuery += "APC_AFTER, "
                        strQuery += "PT_NO, "
                        strQuery += "US_CODE, "
                        strQuery += "APC_REASON, "
                        strQuery += "APC_MHCODE, "
                        strQuery += "apc_machine, "
                        strQuery += "apc_osuser, "
                        strQuery += "apc_modulefrom) "
                        strQuery += "VALUES ('LR', "
                        strQuery += "sysdate, "
                        strQuery += "'" + LRVDto.BmNo.Trim.Replace("'", "''") + "', "
                        ' BmDate is formatted with the invariant culture in a 12-hour pattern
                        ' whose to_date mask matches it, so the text parses the same way whatever
                        ' the server culture. For example, 14:05:09 is sent as 02:05:09 PM.
                        strQuery += "to_date('" + LRVDto.BmDate.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) + "','dd/MM/yyyy hh:mi:ss AM'), "
                        strQuery += "'RESULT ENTRY CHECKING', "
                        If LRVDto.Checked = "S" Then
                            strQuery += "'" + LRVDto.ProDescription.Trim.Replace("'", "''") + "',"
                        Else
                            strQuery += "NULL, "
                        End If
                        strQuery += "'C', "
                        If LRVDto.Checked = "S" Then
                            strQuery += "'Sample Cancelled', "
                        Else
                            strQuery += "'Result Cancelled', "
                        End If
                        strQuery += "'" + LRVDto.PtNo.Trim.Replace("'", "''") + "', "
                        strQuery += "'" + LRVDto.UserCode.Trim.Replace("'", "''") + "', "
                        strQuery += "'" + LRVDto.CancelReason.Replace("'", "") + "',"
                        strQuery += "'" + LRVDto.MultiHospitalCode.Trim.Replace("'", "''") + "', "
                        strQuery += "'Host Name:" + System.Net.Dns.GetHostName() + "', "
                        strQuery += "'" + us_name.Trim.Replace("'", "''") + "', "
                        strQuery += "'labresult WEB' || 'Ver. 15.0.0')  "
                        command.CommandText = strQuery
                        command.ExecuteNonQuery()

                    End If

                    ' One result log row is written per processed item. The result columns are
                    ' NULL because the update above has already cleared them.
                    strQuery = "       INSERT INTO TESTRESULT_LOG (BMC_SLNO, "
                    strQuery += "                            BMC_CNT, "
                    strQuery += "                            PD_CODE, "
                    strQuery += "                            TSC_PDCODESUB, "
                    strQuery += "                            PT_NO, "
                    strQuery += "                            TSC_RESULT, "
                    strQuery += "                            TSN_RESULT, "
                    strQuery += "                            TSD_EDDATE, "
                    strQuery += "                            TSC_EDUSCODE, "
                    strQuery += "                            TSC_ACTION, "
                    strQuery += "                            TSC_REASON, "
                    strQuery += "                            TSC_MODIFIEDFROM, "
                    strQuery += "                            TSC_NORMAL, "
                    strQuery += "                            TSN_FROM_NORM, "
                    strQuery += "                            TSN_TO_NORM, "
                    strQuery += "                            PANIC_FROM, "
                    strQuery += "                            PANIC_TO, "
                    strQuery += "                            TSC_PREPUSCODE, "
                    strQuery += "                            TSD_ENTDATE, "
                    strQuery += "                            TSC_CHECKUSCODE, "
                    strQuery += "                            TSD_CHECKDATE, "
                    strQuery += "                            TSC_FCHECKUSCODE, "
                    strQuery += "                            TSD_FCHECKDATE) "
                    strQuery += "     VALUES ('" + LRVDto.BmcSlno.Trim.Replace("'", "''") + "', "
                    strQuery += "             '" + item.bmc_cnt.Trim.Replace("'", "''") + "', "
                    strQuery += "             '" + item.PdCode.Trim.Replace("'", "''") + "', "
                    strQuery += "             '" + item.PdCodeSub.Trim.Replace("'", "''") + "', "
                    strQuery += "             '" + LRVDto.PtNo.Trim.Replace("'", "''") + "', "
                    strQuery += "             NULL, "
                    strQuery += "             NULL, "
                    strQuery += "             sysdate, "
                    strQuery += "             '" + LRVDto.UserCode.Trim.Replace("'", "''") + "', "
                    strQuery += "             'C', "
                    strQuery += "             '" + LRVDto.CancelReason.Replace("'", "") + "', "
                    strQuery += "             'RESULT CANCELLED FROM RESULT CHECKING', "
                    strQuery += "             NULL, "
                    strQuery += "             NULL, "
                    strQuery += "             NULL, "
                    strQuery += "             NULL, "
                    strQuery += "             NULL, "
                    strQuery += "             NULL, "
                    strQuery += "             NULL, "
                    strQuery += "             NULL, "
                    strQuery += "             NULL, "
                    strQuery += "             NULL, "
                    strQuery += "             NULL) "
                    command.CommandText = strQuery
                    command.ExecuteNonQuery()


                    If LRVDto.Checked = "X" Then
                        Dim dt As New DataTable
                        ' This reads the sample rows for the item that are not yet marked 'C'.
                        ' Finding none throws, which rolls back the whole batch.
                        strQuery = "select * FROM samplecollection where  SMC_TSCPDCODE='" + item.PdCodeSub.Trim.Replace("'", "''") + "' and pd_code='" + item.PdCode.Trim.Replace("'", "''") + "' and BMC_CNT='" + item.bmc_cnt.Trim.Replace("'", "''") + "' and BMC_SLNO='" + LRVDto.BmcSlno.Trim.Replace("'", "''") + "'  and nvl(SMC_CANCEL,'N')<>'C' "
                        command.CommandText = strQuery.Trim
                        Using reader As OleDb.OleDbDataReader = command.ExecuteReader
                            dt.Load(reader)
                        End Using

                        If dt.Rows.Count > 0 Then
                            ' The INSERT has no column list, so the SELECT list order must match
                            ' the column order of samplecollectionlog. The user code, reason and
                            ' hospital code are injected as literals in their positions.
                            strQuery = "                   INSERT INTO samplecollectionlog"
                            strQuery += "  SELECT SMC_SLNO,"
                            strQuery += "         SMC_TSCPDCODE,"
                            strQuery += "         BMC_SLNO,"
                            strQuery += "        '" + LRVDto.UserCode.Trim.Replace("'", "''") + "',"
                            strQuery += "         smc_date,"
                            strQuery += "         SYSDATE,"
                            strQuery += " '" + LRVDto.CancelReason.Replace("'", "") + "',"
                            strQuery += "         pd_code,"
                            strQuery += "         bmc_cnt,"
                            strQuery += "                       '" + LRVDto.MultiHospitalCode.Trim.Replace("'", "''") + "'"
                            strQuery += "    FROM samplecollection"
                            ' Only the first matching sample row is logged and cancelled,
                            ' identified by its SMC_SLNO and SMC_TSCPDCODE.
                            strQuery += "   WHERE     SMC_SLNO = '" & dt.Rows(0).Item("SMC_SLNO") & "'"
                            strQuery += "         AND SMC_TSCPDCODE = '" & dt.Rows(0).Item("SMC_TSCPDCODE") & "'"
                            strQuery += "         AND pd_code = '" + item.PdCode.Trim.Replace("'", "''") + "'"
                            strQuery += "         AND BMC_SLNO = '" + LRVDto.BmcSlno.Trim.Replace("'", "''") + "'"
                            strQuery += "         AND bmc_cnt = '" + item.bmc_cnt.Trim.Replace("'", "''") + "'"

                            command.CommandText = strQuery
                            Dim ia As Integer = command.ExecuteNonQuery
                            If ia <= 0 Then
                                Throw New Exception("Sample Collection log Not Updated")
                            End If

                            ' The cancel update must touch at least one row, otherwise the batch
                            ' fails. The log insert just above has the same rule.
                            strQuery = " UPDATE SAMPLECOLLECTION"
                            strQuery += "    SET SMC_CANCEL = 'C',"
                            strQuery += "    SMC_CANCELREASON = '" + LRVDto.CancelReason.Trim.Replace("'", "") + "', "
                            strQuery += "    SMC_CANCELLEDUSER = '" + LRVDto.UserCode.Trim.Replace("'", "''") + "', "
                            strQuery += "    SMD_CANCELDATE = SYSDATE "
                            strQuery += "  WHERE     SMC_SLNO = '" & dt.Rows(0).Item("SMC_SLNO") & "'"
                            strQuery += "        AND SMC_TSCPDCODE = '" & dt.Rows(0).Item("SMC_TSCPDCODE") & "'"
                            strQuery += "        AND BMC_SLNO = '" + LRVDto.BmcSlno.Trim.Replace("'", "''") + "'"
                            strQuery += "        AND pd_code = '" + item.PdCode.Trim.Replace("'", "''") + "'"
                            strQuery += "        AND bmc_cnt = '" + item.bmc_cnt.Trim.Replace("'", "''") + "'"

                            command.CommandText = strQuery
                            Dim ib As Integer = command.ExecuteNonQuery
                            If ib <= 0 Then
                                Throw New Exception("Sample Collection Not Updated")
                            End If


                            Dim SI_Original_Ou As Object
                            strQuery = " SELECT BILLDETL.ORIGINAL_OUCODE "
                            strQuery += "  FROM billdetl "
                            strQuery += " WHERE     BILLDETL.BMC_SLNO = '" + LRVDto.BmcSlno.Trim.Replace("'", "''") + "' "
                            strQuery += "       AND BILLDETL.pd_code = '" + item.PdCode.Trim.Replace("'", "''") + "' "
                            strQuery += "       AND BILLDETL.BMC_CNT = '" + item.bmc_cnt.Trim.Replace("'", "''") + "' "
                            command.CommandText = strQuery
                            SI_Original_Ou = command.ExecuteScalar()
                            command.Parameters.Clear()

                            strQuery = ""

                            strQuery = " UPDATE SAMPLECOLLECTION "

                            strQuery += "   SET SMC_ACCEPTED = 'N', "
                            strQuery += "       SMD_ACCEPTEDDT = SYSDATE, "
                            ' The reject reason is bound through the single "?" marker. The
                            ' parameter list is cleared first so exactly one parameter is bound.
                            strQuery += "       SMC_ACCEPTEDUSCODE = '" + LRVDto.UserCode.Trim.Replace("'", "''") + "',SMC_REJREASON=? "
                            strQuery += " WHERE BMC_SLNO = '" + LRVDto.BmcSlno.Trim.Replace("'", "''") + "' AND SMC_SLNO = '" & dt.Rows(0).Item("SMC_SLNO") & "' AND SMC_TSCPDCODE = '" & item.PdCodeSub.Trim.Replace("'", "''") & "'  "
                            command.CommandText = strQuery
                            command.Parameters.Clear()
                            Dim paramnew1 As New OleDb.OleDbParameter("?", OleDb.OleDbType.VarChar)
                            paramnew1.Value = LRVDto.CancelReason.Replace("'", "")
                            command.Parameters.Add(paramnew1)
                            ' The row counts of this update and the TESTRESULT update below are
                            ' not checked, so zero affected rows does not stop the batch.
                            Dim retval77 As Integer = command.ExecuteNonQuery
                            strQuery = " UPDATE TESTRESULT SET "
                            strQuery += "       TSC_SMPACCEPTED = 'N', "
                            strQuery += "       TSD_SMPACCEPTEDDT = SYSDATE,TSC_REJREASON=? "
                            strQuery += " WHERE     BMC_SLNO = '" + LRVDto.BmcSlno.Trim.Replace("'", "''") + "' "
                            strQuery += "       AND BMC_CNT = '" + item.bmc_cnt.Trim.Replace("'", "''") + "' "
                            strQuery += "       AND PD_CODE = '" + item.PdCode.Trim.Replace("'", "''") + "' "
                            strQuery += "       AND TSC_PDCODESUB = '" + item.PdCodeSub.Trim.Replace("'", "''") + "'  "
                            command.CommandText = strQuery
                            command.Parameters.Clear()
                            Dim paramnew2 As New OleDb.OleDbParameter("?", OleDb.OleDbType.VarChar)
                            paramnew2.Value = LRVDto.CancelReason.Replace("'", "")
                            command.Parameters.Add(paramnew2)


                            Dim retval77a As Integer = command.ExecuteNonQuery
                            command.Parameters.Clear()
                        Else
                            Throw New Exception("Sample Collection Details Not Found !")
                        End If

                        ' The billing line for the item's code and count is flagged back to not
                        ' collected.
                        strQuery = "                     UPDATE billdetl"
                        strQuery += "    SET bmc_scoll = 'N' "

                        strQuery += "  WHERE bmc_slno = '" + LRVDto.BmcSlno.Trim.Replace("'", "''") + "' AND pd_code = '" & item.PdCode.Trim.Replace("'", "''") & "' AND bmc_cnt = '" & item.bmc_cnt.Trim.Replace("'", "''") & "'"
                        command.CommandText = strQuery
                        Dim iu As Integer = command.ExecuteNonQuery
                        ' Micromast is updated by BmcSlno alone, so it repeats for every "X" item
                        ' and covers all of that serial's rows.
                        strQuery = "Update Micromast Set Mrc_Cancel = 'C' Where Bmc_Slno = '" + LRVDto.BmcSlno.Replace("'", "''") + "' "
                        command.CommandText = strQuery
                        Dim nu As Integer = command.ExecuteNonQuery
                    End If
                End If

            Next
            ' The commit happens only after every item succeeds. The True return follows it.
            trans.Commit()
            Return True
        Catch ex As Exception
            ' The rollback undoes every statement made for every item. The error is then logged
            ' and False is returned.
            trans.Rollback()
            ' The log message reads HttpContext.Current, so it expects to run inside a web
            ' request.
            appsettings.SaveTextToFile("Method : " + MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message() + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " & MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            ' The command and connection are disposed whether the method commits, rolls back or
            ' returns early.
            command.Dispose()
            connection.Dispose()
        End Try


    End Function

    ''' <summary>
    ''' Turns a comma-separated list into one VarChar parameter per element on cmd and returns the
    ''' matching markers. For example, "'A01', 'B02'" adds A01 and B02 and returns "?,?". An empty
    ''' string still yields one empty parameter and a single "?".
    ''' </summary>
    Private Function AddInListParametersTrimQuotesKeepDoubled(ByVal cmd As OleDb.OleDbCommand, ByVal values As String) As String
        Dim marks As New System.Collections.Generic.List(Of String)
        For Each part As String In values.Trim().Split(","c)
            Dim p As New OleDb.OleDbParameter("?", OleDb.OleDbType.VarChar)
            ' Trim only strips quotes at the ends of each element, so a doubled quote inside it is
            ' kept. For example, 'O''B' becomes O''B.
            p.Value = part.Trim().Trim("'"c)
            cmd.Parameters.Add(p)
            marks.Add("?")
        Next
        ' The marker count always equals the number of parameters added, which keeps positional
        ' binding aligned with the IN list.
        Return String.Join(",", marks.ToArray())
    End Function

    ''' <summary>
    ''' Returns the pd_code, BMC_CNT and TSC_PDCODESUB rows for a sample serial, or Nothing if the
    ''' query fails.
    ''' </summary>
    Public Function Selecttestresult(ByVal smc_slno As String, Optional ByVal bmc_slno As String = "", Optional ByVal ptno As String = "") As DataTable

        Dim appsettings As New AppSettings
        Dim connection As New OleDb.OleDbConnection
        Dim command As New OleDb.OleDbCommand
        Dim dt As New DataTable
        Dim smpacc As String
        smpacc = ""
        Dim strQuery As String = ""
        Try

            connection.ConnectionString = appsettings.GetConnectionString()
            connection.Open()
            command.Connection = connection

            strQuery = "SELECT pd_code,BMC_CNT,  "
            strQuery += "  TSC_PDCODESUB "
            strQuery += " FROM testresult "
            ' smc_slno is quote-doubled but not trimmed, whereas the optional filters below are
            ' trimmed.
            strQuery += " WHERE smc_slno='" + Replace(smc_slno, "'", "''") + "'"

            ' An empty optional argument adds no filter, so the default "" returns every row for
            ' the sample serial.
            If bmc_slno <> "" Then
                strQuery += " AND bmc_slno  ='" + bmc_slno.Trim.Replace("'", "''") + "'"
            End If
            If ptno <> "" Then
                strQuery += " AND PT_NO  ='" + ptno.Trim.Replace("'", "''") + "'"
            End If
            command.CommandText = strQuery
            Using reader As OleDb.OleDbDataReader = command.ExecuteReader
                dt.Load(reader)
            End Using
            ' The connection is closed after the reader has been fully loaded into dt, which stays
            ' usable once disconnected.
            connection.Close()

            Selecttestresult = dt
        Catch ex As Exception
            appsettings.SaveTextToFile("Method : " + MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message() + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " & MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            ' Callers must check for Nothing, since on any error the method returns no table
            ' rather than an empty one.
            Selecttestresult = Nothing

        Finally
            command.Dispose()
            connection.Dispose()
        End Try

    End Function

End Class
