' Records a lab reviewer's decision on one test result, identified by BmcSlno, BmcCnt, PdCode and
' PdCodeSub, and every follow-on write runs inside one OleDb transaction. It first looks up the
' reviewer's doctor code. Then, by the letter in LRVDto.Checked, it updates TESTRESULT. For the
' "X" and "W" letters it also clears the result, writes retest, application and result logs, and
' either cancels the sample collection ("X") or queues the sample in INTERFACE_SMPLIST ("W"). When
' sFrom is "Y" it approves an addendum instead. Every statement shares TranCmd, so CommandText and
' Parameters are overwritten in sequence, and any exception rolls back the whole unit and returns
' False.
Imports System.Globalization
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Reflection
Imports System.Web

Partial Public Class LabResultDAL
    ''' <summary>
    ''' Returns True only after a successful commit and False when anything inside the Try throws.
    ''' sFrom "" runs the result-checking path and "Y" runs the addendum path. Any other sFrom runs
    ''' only the doctor lookup and then commits with no changes. The DTO string properties that are
    ''' trimmed must be non-null, or a NullReferenceException is caught and the method returns
    ''' False.
    ''' </summary>
    Public Function UpdateResultChecking(ByVal LRVDto As LabResultVerifyDTO, Optional ByVal sFrom As String = "") As Boolean
        Dim sSql As String = ""
        Dim aAppDal As New AppSettings
        Dim TranConn As New OleDbConnection
        Dim TranCmd As New OleDbCommand
        Dim tran As OleDbTransaction
        ' iResult is reused for the TESTRESULT update count, the LABRETESTSTATUS insert count and
        ' the SAMPLECOLLECTION cancel count, so its value at any point depends on which statements
        ' have already run.
        Dim iResult, iOutno, iN1, i, iOut, iInsert As Integer
        Dim objResult As Object
        Dim objOub As Object
        Dim sDoctor As String = ""
        ' Holds the scalar from the users lookup; Nothing means no matching user row and DBNull
        ' means the user has no doctor code. Both end as an empty sDoctor.
        Dim objDoctor As Object = New Object
        Dim objCancount As Object = New Object
        ' Starts at the stored TSN_CANCELLEDCOUNT and is raised by one when a "W" cancellation
        ' counts. It is then written to RTN_CANCOUNT so the log agrees with the database column.
        Dim iCanCount As Integer = 0
        ' Set only when the cancelled counter is raised, and it alone decides whether a
        ' LABRETESTSTATUS row is written.
        Dim blnCancel As Boolean = False

        ' The connection is opened and the transaction begun before the Try. A failure here
        ' therefore reaches the caller as an exception instead of a False return, and no rollback
        ' is attempted.
        TranConn.ConnectionString = aAppDal.GetConnectionString
        TranConn.Open()
        TranCmd.Connection = TranConn
        'To start Transaction
        tran = TranConn.BeginTransaction()
        'Assign transaction object for a pending local transaction
        TranCmd.Transaction = tran

        Try
            ' Every later statement in this method runs on TranCmd inside the same transaction,
            ' including this read, so all of them see the same uncommitted state.
            sSql = "select do_code from users where us_code = '" & LRVDto.UserCode.Trim.Replace("'", "''") & "' "
            TranCmd.CommandText = sSql
            objDoctor = TranCmd.ExecuteScalar
            If Not IsNothing(objDoctor) Then
                If Not IsDBNull(objDoctor) Then
                    sDoctor = objDoctor
                Else
                    sDoctor = ""
                End If
            Else
                sDoctor = ""
            End If
            ' Only an empty sFrom takes the result-checking path; "Y" takes the addendum path
            ' below.
            If sFrom = "" Then
                ' The cancelled count is read only for "W", before the update raises it. Example:
                ' stored 2 is read here, iCanCount becomes 3 further down, and the UPDATE writes
                ' nvl(2,0)+1 = 3.
                If LRVDto.Checked = "W" Then
                    sSql = "SELECT NVL(TESTRESULT.TSN_CANCELLEDCOUNT,0) TSN_CANCELLEDCOUNT FROM TESTRESULT "
                    sSql &= "WHERE    BMC_SLNO = '" & LRVDto.BmcSlno.Trim.Replace("'", "''") & "' "
                    sSql &= "AND BMC_CNT = '" & LRVDto.BmcCnt.Trim.Replace("'", "''") & "' "
                    sSql &= "AND PD_CODE = '" & LRVDto.PdCode.Trim.Replace("'", "''") & "' "
                    sSql &= "AND TSC_PDCODESUB = '" & LRVDto.PdCodeSub.Trim.Replace("'", "''") & "'  "
                    TranCmd.CommandText = sSql
                    objCancount = TranCmd.ExecuteScalar
                    ' NVL turns a null column into 0, but when no row matches ExecuteScalar
                    ' returns Nothing and iCanCount stays 0.
                    If Not IsNothing(objCancount) Then
                        iCanCount = objCancount
                    End If
                End If

                ' Snapshots the current result values before the UPDATE below clears them. The
                ' retest log needs the previous norm type and results, and only the first returned
                ' row is used.
                sSql = "select TSC_NORMTYPE, TSC_RESULT, TSN_RESULT,LABOUTLET from TESTRESULT "
                sSql &= "WHERE    BMC_SLNO = '" & LRVDto.BmcSlno.Trim.Replace("'", "''") & "' "
                sSql &= "AND BMC_CNT = '" & LRVDto.BmcCnt.Trim.Replace("'", "''") & "' "
                sSql &= "AND PD_CODE = '" & LRVDto.PdCode.Trim.Replace("'", "''") & "' "
                sSql &= "AND TSC_PDCODESUB = '" & LRVDto.PdCodeSub.Trim.Replace("'", "''") & "'  "

                Dim dt_RF As New DataTable
                TranCmd.CommandText = sSql
                Using ReadRF As OleDbDataReader = TranCmd.ExecuteReader
                    dt_RF.Load(ReadRF)
                End Using
                Dim sOut As String = ""
                If dt_RF.Rows.Count > 0 Then
                    If Not IsDBNull(dt_RF.Rows(0).Item("LABOUTLET")) Then
                        sOut = dt_RF.Rows(0).Item("LABOUTLET")
                    End If
                End If
                ' The SET list is built from fragments that each end in a comma, so every branch
                ' must leave a trailing comma for the closing TSC_RESULTHIDE = ? term. A Checked
                ' letter matching no branch sets only LT_CODE and TSC_RESULTHIDE.
                sSql = " UPDATE TESTRESULT "
                sSql &= "SET LT_CODE = '" & LRVDto.LtCode.Trim.Replace("'", "''") & "', "
                ' "Y" and "F" mark the row checked and entered, stamp the checking user and their
                ' doctor code, and clear any provisional-result user and date.
                If LRVDto.Checked = "Y" Or LRVDto.Checked = "F" Then
                    sSql &= "TSC_CHECKED = '" & LRVDto.Checked & "', "
                    sSql &= "TSD_CHECKDATE =sysdate, "
                    sSql &= "TSC_CHEKUSCODE = '" & LRVDto.UserCode.Trim.Replace("'", "''") & "', "
                    sSql &= "TSC_CHEKDOCODE = '" & sDoctor.Replace("'", "''") & "', "
                    sSql &= "TSC_ENTERED = 'Y', "
                    sSql &= "TSC_PROVRESULT_USCODE = NULL,"
                    sSql &= "TSD_PROVRESULT_DATE = NULL,"
                    ' "F" additionally stamps the FCHECK user and date on top of the normal
                    ' checking stamp.
                    If LRVDto.Checked = "F" Then
                        sSql &= "TSC_FCHECKUSCODE = '" & LRVDto.UserCode.Trim.Replace("'", "''") & "', "
                        sSql &= "TSD_FCHECKDATE = sysdate, "
                    End If
                    'When Checked By Provisional Results
                ElseIf LRVDto.Checked = "P" Then
                    ' "P" records the provisional-result user and date and marks the row entered,
                    ' leaving the checking user and doctor columns untouched.
                    sSql &= "TSC_CHECKED = '" & LRVDto.Checked & "', "
                    sSql &= "TSC_PROVRESULT_USCODE = '" & LRVDto.UserCode.Trim.Replace("'", "''") & "', "
                    sSql &= "TSD_PROVRESULT_DATE = sysdate, "
                    sSql &= "TSC_ENTERED = 'Y', "
                ElseIf LRVDto.Checked = "X" Or LRVDto.Checked = "W" Then
                    'For Resultchecking Checked N Updation Data
                    sSql &= "TSC_CHECKED = 'N', "
                    ' "X" and "W" both return the row to an unentered, unchecked state. They clear
                    ' the result values, abnormal and panic flags, equipment, advice and remarks,
                    ' set TSC_REPEAT to 'Y' and restamp BMD_COLL, while still recording who did
                    ' it.
                    sSql &= "TSD_ENTDATE=null,"
                    sSql &= "TSC_CHEKUSCODE = '" & LRVDto.UserCode.Trim.Replace("'", "''") & "', "
                    sSql &= "TSC_CHEKDOCODE = '" & sDoctor.Replace("'", "''") & "', "
                    sSql &= "TSC_ENTERED = 'N', "
                    sSql &= " TSC_REPEAT='Y',"
                    sSql &= "BMD_COLL=sysdate,"
                    sSql &= "TSC_PROVRESULT_USCODE = NULL,"
                    sSql &= "TSD_PROVRESULT_DATE = NULL,"
                    sSql &= "TSC_RESULT='',"
                    sSql &= "TSN_RESULT=null,"
                    sSql &= "TSC_ABNORMAL='N',TSC_PANIC='N',"
                    sSql &= "TSD_PANICINFODATE=null,TSC_PANICTOWHOM=null,"
                    sSql &= "EQ_CODE=null,TSC_ADVICE='',TESTREMARKS='',"
                    ' Only "W" with ResultType "N", "X" or "I" raises the cancelled counter. The
                    ' counter is raised both in SQL and in iCanCount so that the retest log stores
                    ' the same number as TESTRESULT.
                    If LRVDto.Checked = "W" AndAlso (LRVDto.ResultType = "N" Or LRVDto.ResultType = "X" Or LRVDto.ResultType = "I") Then
                        iCanCount = iCanCount + 1
                        blnCancel = True
                        sSql &= "TSN_CANCELLEDCOUNT = nvl(TSN_CANCELLEDCOUNT,0)+1, "
                    End If
                    If LRVDto.Checked = "X" Then
                        Dim iCount As Integer = 0
                        Dim obj As Object
                        ' Computes the next sample-cancel number as the highest TSN_SMPCANCOUNT
                        ' for this key plus one. For example, null or 0 gives 1 and 2 gives 3.
                        ' This overwrites TranCmd.CommandText, but the pending UPDATE text is safe
                        ' in sSql.
                        Dim sCountSql As String = "SELECT NVL(MAX(TSN_SMPCANCOUNT),0) + 1 CNT FROM TESTRESULT WHERE BMC_SLNO = '" & LRVDto.BmcSlno.Trim.Replace("'", "''") & "' AND BMC_CNT = '" & LRVDto.BmcCnt.Trim.Replace("'", "''") & "' AND PD_CODE = '" & LRVDto.PdCode.Trim.Replace("'", "''") & "' AND TSC_PDCODESUB = '" & LRVDto.PdCodeSub.Trim.Replace("'", "''") & "' "
                        TranCmd.CommandText = sCountSql
                        obj = TranCmd.ExecuteScalar
                        ' "X" also detaches the row from its sample number and worklist. The
                        ' computed count is concatenated into the SQL as a bare number.
                        sSql &= "SMC_SLNO=null,"
                        sSql &= " TSC_WORKLISTNO=NULL,"
                        sSql &= " TSN_SMPCANCOUNT=" & obj & ","

                    End If
                End If
                ' TSC_RESULTHIDE is the only positional ? in this UPDATE, so exactly one parameter
                ' must be bound. A Nothing ResultHide is sent as DBNull.
                sSql = sSql & "TSC_RESULTHIDE = ? "
                sSql = sSql & "WHERE    BMC_SLNO = '" & LRVDto.BmcSlno.Trim.Replace("'", "''") & "' "
                sSql = sSql & "AND BMC_CNT = '" & LRVDto.BmcCnt.Trim.Replace("'", "''") & "' "
                sSql = sSql & "AND PD_CODE = '" & LRVDto.PdCode.Trim.Replace("'", "''") & "' "
                sSql = sSql & "AND TSC_PDCODESUB = '" & LRVDto.PdCodeSub.Trim.Replace("'", "''") & "'  "

                TranCmd.CommandText = sSql
                ' Parameters are cleared before binding because TranCmd is shared, and cleared
                ' again after execution so that later literal-only statements do not carry a
                ' leftover parameter.
                TranCmd.Parameters.Clear()
                Dim prmResultHide As OleDbParameter = New OleDbParameter("?", OleDbType.VarChar)
                If IsNothing(LRVDto.ResultHide) Then
                    prmResultHide.Value = DBNull.Value
                Else
                    prmResultHide.Value = LRVDto.ResultHide
                End If
                TranCmd.Parameters.Add(prmResultHide)
                iResult = TranCmd.ExecuteNonQuery()
                TranCmd.Parameters.Clear()
                ' Zero affected rows means no TESTRESULT row has this four-part key; throwing here
                ' rolls back everything and the method returns False.
                If iResult <= 0 Then
                    Throw New Exception("test Result Not Updated")
                End If
                If blnCancel = True Then
                    ' Writes the pre-cancellation snapshot from dt_RF, typed 'PRE', with the new
                    ' cancelled count in RTN_CANCOUNT and no retest count.
                    sSql = " INSERT INTO LABRETESTSTATUS (BMC_SLNO, "
                    sSql &= "BMC_CNT, "
                    sSql &= "PD_CODE, "
                    sSql &= "TSC_PDCODESUB, "
                    sSql &= "PT_NO, "
                    sSql &= "TSC_NORMTYPE, "
                    sSql &= "TSC_PRERESULT, "
                    sSql &= "TSN_PRERESULT, "
                    sSql &= "TSD_PREDATE, "
                    sSql &= "TSC_PREUSCODE, "
                    sSql &= "TSC_REASON, "
                    sSql &= "RTC_TYPE, "
                    sSql &= "RTC_PREVENTIVEACTION, "
                    sSql &= "RTC_CORRECTIVEACTION, "
                    sSql &= "RTN_CANCOUNT, "
                    sSql &= "RTN_RETESTCOUNT) "
                    sSql &= "VALUES ('" & LRVDto.BmcSlno.Trim.Replace("'", "''") & "', "
                    sSql &= "'" & LRVDto.BmcCnt.Trim.Replace("'", "''") & "', "
                    sSql &= "'" & LRVDto.PdCode.Trim.Replace("'", "''") & "', "
                    sSql &= "'" & LRVDto.PdCodeSub.Trim.Replace("'", "''") & "', "
                    sSql &= "'" & Replace(Trim(LRVDto.PtNo), "'", "''") & "', "
                    ' Each previous value falls back to NULL when the snapshot found no row or the
                    ' column was null.
                    If dt_RF.Rows.Count > 0 AndAlso Not IsDBNull(dt_RF.Rows(0).Item("TSC_NORMTYPE")) Then
                        sSql &= "'" & Trim(dt_RF.Rows(0).Item("TSC_NORMTYPE")).Replace("'", "''") & "', "
                    Else
                        sSql &= "NULL, "
                    End If
                    If dt_RF.Rows.Count > 0 AndAlso Not IsDBNull(dt_RF.Rows(0).Item("TSC_RESULT")) Then
                        sSql &= "'" & Trim(dt_RF.Rows(0).Item("TSC_RESULT")).Replace("'", "''") & "', "
                    Else
                        sSql &= "NULL, "
                    End If
                    If dt_RF.Rows.Count > 0 AndAlso Not IsDBNull(dt_RF.Rows(0).Item("TSN_RESULT")) Then
                        sSql &= "'" & Trim(dt_RF.Rows(0).Item("TSN_RESULT")).Replace("'", "''") & "', "
                    Else
                        sSql &= "NULL, "
                    End If
                    sSql &= "SYSDATE, "
                    sSql &= "'" & LRVDto.UserCode.Trim.Replace("'", "''") & "', "
                    ' CancelReason has its quotes removed rather than doubled and is not trimmed,
                    ' so apostrophes are dropped from the stored reason. It must be non-null
                    ' whenever a cancellation is logged.
                    sSql &= "'" & LRVDto.CancelReason.Replace("'", "") & "', "
                    sSql &= "'PRE', "
                    sSql &= "NULL, "
                    sSql &= "NULL, "
                    sSql &= "" & iCanCount & ", "
                    sSql &= "NULL) "
                    TranCmd.CommandText = sSql
                    iResult = TranCmd.ExecuteNonQuery()
                    If iResult <= 0 Then
                        Throw New Exception("Info to LABRETESTSTATUS table does not updated")
                    End If
                End If
                ' And binds tighter than Or, so "X" always enters this block while "W" enters only
                ' when iResult is positive. At this point iResult holds the LABRETESTSTATUS insert
                ' count when blnCancel is set, otherwise the TESTRESULT update count.
                If LRVDto.Checked = "X" Or LRVDto.Checked = "W" And iResult > 0 Then
                    'Update The Cancel Reason And User into Applog table
                    If LRVDto.ResultType = "N" Or LRVDto.ResultType = "X" Or LRVDto.ResultType = "I" Then
                        Dim ipAddress As String = aAppDal.GetClientIPAddress
                        ' Despite its name, hostname holds the operating-system user running the
                        ' process and goes to apc_osuser, while the machine name from
                        ' Dns.GetHostName goes to apc_machine with a "Host Name:" prefix.
                        Dim hostname As String = System.Environment.UserName
                        sSql = " INSERT INTO APPLOG (APC_MODULE, "
                        sSql &= "APD_DATE, "
                        sSql &= "APC_DOCNO, "
                        sSql &= "APD_DOCDATE, "
                        sSql &= "APC_TYPE, "
                        sSql &= "APC_BEFORE, "
                        sSql &= "APC_ACTION, "
                        sSql &= "APC_AFTER, "
                        sSql &= "PT_NO, "
                        sSql &= "US_CODE, "
                        sSql &= "APC_REASON, "
                        sSql &= "APC_MHCODE, "
                        sSql &= "apc_machine, "
                        sSql &= "apc_osuser, "
                        sSql &= "apc_modulefrom) "
                        sSql &= "VALUES ('LR', "
                        sSql &= "sysdate, "
                        sSql &= "'" & LRVDto.BmNo.Trim.Replace("'", "''") & "', "
                        ' BmDate is formatted with the invariant culture in a 12-hour pattern that
                        ' matches the Oracle to_date mask, so a time of 14:07:09 travels as
                        ' 02:07:09 PM and is parsed back correctly.
                        sSql &= "to_date('" & LRVDto.BmDate.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh:mi:ss AM'), "
                        sSql &= "'RESULT ENTRY CHECKING', "
                        ' APC_BEFORE and the action text depend on whether Checked is "S";
                        ' otherwise APC_BEFORE is NULL and the action reads 'Result Cancelled'.
                        If LRVDto.Checked = "S" Then
                            sSql &= "'" & LRVDto.ProDescription.Trim.Replace("'", "''") & "',"
                        Else
                            sSql &= "NULL, "
                        End If
                        sSql &= "'C', "
                        If LRVDto.Checked = "S" Then
                            sSql &= "'Sample Cancelled', "
                        Else
                            sSql &= "'Result Cancelled', "
                        End If
                        sSql &= "'" & LRVDto.PtNo.Trim.Replace("'", "''") & "', "
                        sSql &= "'" & LRVDto.UserCode.Trim.Replace("'", "''") & "', "
                        sSql &= "'" & LRVDto.CancelReason.Replace("'", "") & "',"
                        sSql &= "'" & LRVDto.MultiHospitalCode.Trim.Replace("'", "''") & "', "
                        sSql &= "'" & "Host Name:" & System.Net.Dns.GetHostName & "', "
                        sSql &= "'" & hostname.Trim.Replace("'", "''") & "', "
                        sSql &= "'labresult WEB' || 'Ver. 15.0.0')  "
                        TranCmd.CommandText = sSql
                        ' The affected-row count of this insert is not checked, so only an
                        ' exception stops the transaction here.
                        TranCmd.ExecuteNonQuery()
                    End If

                    'Update testresult_log table yhe cancel reason 
                    sSql = "       INSERT INTO TESTRESULT_LOG (BMC_SLNO, "
                    sSql &= "                            BMC_CNT, "
                    sSql &= "                            PD_CODE, "
                    sSql &= "                            TSC_PDCODESUB, "
                    sSql &= "                            PT_NO, "
                    sSql &= "                            TSC_RESULT, "
                    sSql &= "                            TSN_RESULT, "
                    sSql &= "                            TSD_EDDATE, "
                    sSql &= "                            TSC_EDUSCODE, "
                    sSql &= "                            TSC_ACTION, "
                    sSql &= "                            TSC_REASON, "
                    sSql &= "                            TSC_MODIFIEDFROM, "
                    sSql &= "                            TSC_NORMAL, "
                    sSql &= "                            TSN_FROM_NORM, "
                    sSql &= "                            TSN_TO_NORM, "
                    sSql &= "                            PANIC_FROM, "
                    sSql &= "                            PANIC_TO, "
                    sSql &= "                            TSC_PREPUSCODE, "
                    sSql &= "                            TSD_ENTDATE, "
                    sSql &= "                            TSC_CHECKUSCODE, "
                    sSql &= "                            TSD_CHECKDATE, "
                    sSql &= "                            TSC_FCHECKUSCODE, "
                    sSql &= "                            TSD_FCHECKDATE) "
                    ' Records the cancellation in TESTRESULT_LOG with action 'C', null result
                    ' values and null range, panic and stamp columns. The row count is not
                    ' checked.
                    sSql &= "     VALUES ('" & LRVDto.BmcSlno.Trim.Replace("'", "''") & "', "
                    sSql &= "             '" & LRVDto.BmcCnt.Trim.Replace("'", "''") & "', "
                    sSql &= "             '" & LRVDto.PdCode.Trim.Replace("'", "''") & "', "
                    sSql &= "             '" & LRVDto.PdCodeSub.Trim.Replace("'", "''") & "', "
                    sSql &= "             '" & LRVDto.PtNo.Trim.Replace("'", "''") & "', "
                    sSql &= "             NULL, "
                    sSql &= "             NULL, "
                    sSql &= "             sysdate, "
                    sSql &= "             '" & LRVDto.UserCode.Trim.Replace("'", "''") & "', "
                    sSql &= "             'C', "
                    sSql &= "             '" & LRVDto.CancelReason.Replace("'", "") & "', "
                    sSql &= "             'RESULT CANCELLED FROM RESULT CHECKING', "
                    sSql &= "             NULL, "
                    sSql &= "             NULL, "
                    sSql &= "             NULL, "
                    sSql &= "             NULL, "
                    sSql &= "             NULL, "
                    sSql &= "             NULL, "
                    sSql &= "             NULL, "
                    sSql &= "             NULL, "
                    sSql &= "             NULL, "
                    sSql &= "             NULL, "
                    sSql &= "             NULL) "
                    TranCmd.CommandText = sSql
                    TranCmd.ExecuteNonQuery()
                    '******************************************************************************Cancel the Sample Collection & SampleAccepted
                    If LRVDto.Checked = "X" Then
                        ' "X" cancels the sample collection, marks the sample and result as not
                        ' accepted, and resets the billing flag, all within the same transaction.
                        Dim dtCanData As New DataTable
                        ' Only collection rows not already marked 'C' are read. If none exist, the
                        ' exception below rolls back the result reset as well, so "X" requires an
                        ' active collection row.
                        sSql = "select * FROM samplecollection where  SMC_TSCPDCODE='" & LRVDto.PdCodeSub.Trim.Replace("'", "''") & "' and pd_code='" & LRVDto.PdCode.Trim.Replace("'", "''") & "' and BMC_CNT='" & LRVDto.BmcCnt.Trim.Replace("'", "''") & "' and BMC_SLNO='" & LRVDto.BmcSlno.Trim.Replace("'", "''") & "'  and nvl(SMC_CANCEL,'N')<>'C' "
                        TranCmd.CommandText = sSql.Trim
                        Using readcan As OleDbDataReader = TranCmd.ExecuteReader
                            dtCanData.Load(readcan)
                        End Using

                        If dtCanData.Rows.Count > 0 Then
                            'Insert and Update Into samplecollectionlog and samplecollection
                            sSql = "                   INSERT INTO samplecollectionlog"
                            ' The INSERT has no column list, so samplecollectionlog must accept
                            ' these ten values in exactly this order.
                            sSql &= "  SELECT SMC_SLNO,"
                            sSql &= "         SMC_TSCPDCODE,"
                            sSql &= "         BMC_SLNO,"
                            sSql &= "        '" & LRVDto.UserCode.Trim.Replace("'", "''") & "',"
                            sSql &= "         smc_date,"
                            sSql &= "         SYSDATE,"
                            sSql &= " '" & LRVDto.CancelReason.Replace("'", "") & "',"
                            sSql &= "         pd_code,"
                            sSql &= "         bmc_cnt,"
                            sSql &= "                       '" & LRVDto.MultiHospitalCode.Trim.Replace("'", "''") & "'"
                            sSql &= "    FROM samplecollection"
                            ' Only the first active collection row's SMC_SLNO and SMC_TSCPDCODE
                            ' are used, so when several rows are active only that one is logged
                            ' and cancelled.
                            sSql &= "   WHERE     SMC_SLNO = '" & dtCanData.Rows(0).Item("SMC_SLNO") & "'"
                            sSql &= "         AND SMC_TSCPDCODE = '" & dtCanData.Rows(0).Item("SMC_TSCPDCODE") & "'"
                            sSql &= "         AND pd_code = '" & LRVDto.PdCode.Trim.Replace("'", "''") & "'"
                            sSql &= "         AND BMC_SLNO = '" & LRVDto.BmcSlno.Trim.Replace("'", "''") & "'"
                            sSql &= "         AND bmc_cnt = '" & Replace(LRVDto.BmcCnt, "'", "''") & "'"

                            TranCmd.CommandText = sSql
                            iOutno = TranCmd.ExecuteNonQuery
                            If iOutno <= 0 Then
                                Throw New Exception("Sample Collection log Not Updated")
                            End If

                            ' Marks the same collection row cancelled with the reason, user and
                            ' time. Zero rows affected throws and rolls back.
                            sSql = " UPDATE SAMPLECOLLECTION"
                            sSql &= "    SET SMC_CANCEL = 'C',"
                            sSql &= "    SMC_CANCELREASON = '" & LRVDto.CancelReason.Trim.Replace("'", "") & "', "
                            sSql &= "    SMC_CANCELLEDUSER = '" & LRVDto.UserCode.Trim.Replace("'", "''") & "', "
                            sSql &= "    SMD_CANCELDATE = SYSDATE "
                            sSql &= "  WHERE     SMC_SLNO = '" & dtCanData.Rows(0).Item("SMC_SLNO") & "'"
                            sSql &= "        AND SMC_TSCPDCODE = '" & dtCanData.Rows(0).Item("SMC_TSCPDCODE") & "'"
                            sSql &= "        AND BMC_SLNO = '" & LRVDto.BmcSlno.Trim.Replace("'", "''") & "'"
                            sSql &= "        AND pd_code = '" & LRVDto.PdCode.Trim.Replace("'", "''") & "'"
                            sSql &= "        AND bmc_cnt = '" & LRVDto.BmcCnt.Trim.Replace("'", "''") & "'"
                            TranCmd.CommandText = sSql
                            iResult = TranCmd.ExecuteNonQuery
                            If iResult <= 0 Then
                                Throw New Exception("Sample Collection Not Updated")
                            End If

                            sSql = " SELECT BILLDETL.ORIGINAL_OUCODE "
                            sSql &= "  FROM billdetl "
                            sSql &= " WHERE     BILLDETL.BMC_SLNO = '" & LRVDto.BmcSlno.Trim.Replace("'", "''") & "' "
                            sSql &= "       AND BILLDETL.pd_code = '" & LRVDto.PdCode.Trim.Replace("'", "''") & "' "
                            sSql &= "       AND BILLDETL.BMC_CNT = '" & LRVDto.BmcCnt.Trim.Replace("'", "''") & "' "
                            TranCmd.CommandText = sSql
                            objOub = TranCmd.ExecuteScalar
                            TranCmd.Parameters.Clear()
                            sSql = ""
                            ' Rejects acceptance with the reason bound as the single ? parameter.
                            ' This WHERE matches on PdCodeSub and the first row's SMC_SLNO without
                            ' pd_code or bmc_cnt, and its count is not checked.
                            sSql = " UPDATE SAMPLECOLLECTION "
                            sSql &= "   SET SMC_ACCEPTED = 'N', "
                            sSql &= "       SMD_ACCEPTEDDT = SYSDATE, "
                            sSql &= "       SMC_ACCEPTEDUSCODE = '" & LRVDto.UserCode.Trim.Replace("'", "''") & "',SMC_REJREASON=? "
                            sSql &= " WHERE BMC_SLNO = '" & LRVDto.BmcSlno.Trim.Replace("'", "''") & "' AND SMC_SLNO = '" & dtCanData.Rows(0).Item("SMC_SLNO") & "' AND SMC_TSCPDCODE = '" & LRVDto.PdCodeSub.Trim.Replace("'", "''") & "'  "
                            TranCmd.CommandText = sSql
                            TranCmd.Parameters.Clear()
                            Dim Repprmooubcode As OleDbParameter = New OleDbParameter("?", OleDbType.VarChar)
                            Repprmooubcode.Value = LRVDto.CancelReason.Replace("'", "")
                            TranCmd.Parameters.Add(Repprmooubcode)
                            i = TranCmd.ExecuteNonQuery()
                            'Update Acceptedstatus IN testresult
                            sSql = " UPDATE TESTRESULT SET "
                            ' Mirrors the rejection onto TESTRESULT with the reason as the only
                            ' parameter. Its affected-row count is stored in iN1 but not checked.
                            sSql &= "       TSC_SMPACCEPTED = 'N', "
                            sSql &= "       TSD_SMPACCEPTEDDT = SYSDATE,TSC_REJREASON=? "
                            sSql &= " WHERE     BMC_SLNO = '" & LRVDto.BmcSlno.Trim.Replace("'", "''") & "' "
                            sSql &= "       AND BMC_CNT = '" & LRVDto.BmcCnt.Trim.Replace("'", "''") & "' "
                            sSql &= "       AND PD_CODE = '" & LRVDto.PdCode.Trim.Replace("'", "''") & "' "
                            sSql &= "       AND TSC_PDCODESUB = '" & LRVDto.PdCodeSub.Trim.Replace("'", "''") & "'  "
                            TranCmd.CommandText = sSql
                            TranCmd.Parameters.Clear()
                            Dim Reprejreason As OleDbParameter = New OleDbParameter("?", OleDbType.VarChar)
                            Reprejreason.Value = LRVDto.CancelReason.Replace("'", "")
                            TranCmd.Parameters.Add(Reprejreason)
                            iN1 = TranCmd.ExecuteNonQuery
                        Else
                            Throw New Exception("Sample Collection Details Not Found !")
                        End If

                        'Release the coupon lock on result cancel
                        sSql = "                     UPDATE billdetl"
                        ' Resets bmc_scoll to 'N' on every billdetl line for this bill, product
                        ' and count. Its row count is not checked.
                        sSql &= "    SET bmc_scoll = 'N' "
                        sSql &= "  WHERE bmc_slno = '" & LRVDto.BmcSlno.Trim.Replace("'", "''") & "' AND pd_code = '" & LRVDto.PdCode.Trim.Replace("'", "''") & "' AND bmc_cnt = '" & LRVDto.BmcCnt.Trim.Replace("'", "''") & "'"
                        TranCmd.CommandText = sSql
                        iOut = TranCmd.ExecuteNonQuery
                        'End of Coupon lock release on result cancel
                    End If

                    ' "W" puts the sample back in the interface sample list. The count query first
                    ' checks whether an entry already exists for this sample, test and hospital
                    ' code, so the insert adds no duplicate.
                    If LRVDto.Checked = "W" Then
                        sSql = ""
                        'IF Result is Cancelled and there is no Repeat entry, the sample
                        'should be added to the Interface sample list in LIS software.
                        sSql = " SELECT COUNT(*) FROM INTERFACE_SMPLIST WHERE SMC_SLNO='" & Replace(LRVDto.SmcSlno, "'", "''") & "' AND BMC_SLNO='" & Replace(LRVDto.BmcSlno, "'", "''") & "' AND PD_CODE='" & Replace(LRVDto.PdCode, "'", "''") & "' AND TSC_PDCODESUB='" & Replace(LRVDto.PdCodeSub, "'", "''") & "' AND IFC_MHCODE='" & Replace(LRVDto.MultiHospitalCode, "'", "''") & "' "
                        TranCmd.CommandText = sSql
                        objResult = TranCmd.ExecuteScalar
                        If objResult = 0 Then
                            ' Copies patient details from BILLMAST and SM_CODE from PRODESCRIPTION
                            ' for the matching collection row. Rows with any SMC_CANCEL value,
                            ' including 'N', are excluded by the IS NULL filter.
                            sSql = " INSERT INTO INTERFACE_SMPLIST  "
                            sSql &= "            (SMC_SLNO,  "
                            sSql &= "             PD_CODE,  "
                            sSql &= "             TSC_PDCODESUB,  "
                            sSql &= "             BMC_SLNO,  "
                            sSql &= "             PT_NO,  "
                            sSql &= "             PTC_PTNAME,  "
                            sSql &= "             PTC_SEX,  "
                            sSql &= "             PTN_DAYAGE,  "
                            sSql &= "             PTN_MONTHAGE,  "
                            sSql &= "             PTN_YEARAGE,  "
                            sSql &= "             SM_CODE,  "
                            sSql &= "             BMC_CNT,  "
                            sSql &= "             IFC_LABOUTLET,  "
                            sSql &= "             IFC_MHCODE)  "
                            sSql &= "SELECT SMC_SLNO,  "
                            sSql &= "       SAMPLECOLLECTION.PD_CODE,  "
                            sSql &= "       SMC_TSCPDCODE,  "
                            sSql &= "       SAMPLECOLLECTION.BMC_SLNO,  "
                            sSql &= "       BILLMAST.PT_NO,  "
                            sSql &= "       BILLMAST.PTC_NAME,  "
                            sSql &= "       BILLMAST.PTC_SEX,  "
                            sSql &= "       BILLMAST.PTN_DAYAGE,  "
                            sSql &= "       BILLMAST.PTN_MONTHAGE,  "
                            sSql &= "       BILLMAST.PTN_YEARAGE,  "
                            sSql &= "       PRODESCRIPTION.SM_CODE,  "
                            sSql &= "       BMC_CNT,  "
                            sSql &= "       SMC_LABOUTLET,  "
                            sSql &= "       SMC_MHCODE  "
                            sSql &= "FROM   SAMPLECOLLECTION  "
                            sSql &= "       JOIN BILLMAST  "
                            sSql &= "         ON SAMPLECOLLECTION.BMC_SLNO = BILLMAST.BMC_SLNO  "
                            sSql &= "       JOIN PRODESCRIPTION  "
                            sSql &= "         ON SAMPLECOLLECTION.SMC_TSCPDCODE = PRODESCRIPTION.PD_CODE  "
                            sSql &= "WHERE  SMC_CANCEL IS NULL  "
                            sSql &= "       AND SAMPLECOLLECTION.SMC_SLNO = '" & Replace(LRVDto.SmcSlno, "'", "''") & "'  "
                            sSql &= "       AND SAMPLECOLLECTION.BMC_SLNO = '" & Replace(LRVDto.BmcSlno, "'", "''") & "'  "
                            sSql &= "       AND SAMPLECOLLECTION.PD_CODE = '" & Replace(LRVDto.PdCode, "'", "''") & "'  "
                            sSql &= "       AND SAMPLECOLLECTION.SMC_TSCPDCODE = '" & Replace(LRVDto.PdCodeSub, "'", "''") & "'  "
                            TranCmd.CommandText = sSql
                            iInsert = TranCmd.ExecuteNonQuery()
                            ' An empty insert is only written to the text log; it does not throw,
                            ' so the transaction still commits.
                            If iInsert <= 0 Then
                                aAppDal.SaveTextToFile("LabResultDAL - Method : " & MethodBase.GetCurrentMethod().Name & ", " & "Exception : Could not Insert Into INTERFACE_SMPLIST.Query : " & sSql, Nothing, "", "")
                            End If
                        End If
                    End If
                End If

            ElseIf sFrom = "Y" Then
                ' The addendum path approves the first addendum entry returned for this result key
                ' and flags the result with 'A'.
                Dim AddendumEntry As New DataTable
                AddendumEntry = GetAddendumResultEntry(LRVDto.BmcSlno, LRVDto.BmcCnt, LRVDto.PdCode, LRVDto.PdCodeSub, "Entry")
                ' With no addendum row nothing is changed, yet the method still commits and
                ' returns True.
                If AddendumEntry.Rows.Count > 0 Then
                    sSql = "Update Addendumentry Set Aec_Approved = 'Y',Aec_Appuscode = '" & LRVDto.UserCode.Trim.Replace("'", "''") & "', "
                    sSql &= "Aed_Appdate = Sysdate "
                    ' Aec_No is concatenated unquoted, so it is matched as a number. The approval
                    ' update's row count is not checked, unlike the TESTRESULT update that
                    ' follows.
                    sSql = sSql & "Where Aec_No = " & AddendumEntry.Rows(0).Item("Aec_No")
                    TranCmd.CommandText = sSql
                    TranCmd.ExecuteNonQuery()

                    sSql = "Update Testresult "
                    sSql &= "Set Tsc_Addendumentered = 'A' "
                    sSql &= "Where Bmc_Slno = '" & LRVDto.BmcSlno.Trim.Replace("'", "''") & "' "
                    sSql &= "And Bmc_Cnt = '" & LRVDto.BmcCnt.Trim.Replace("'", "''") & "' "
                    sSql &= "And Pd_Code = '" & LRVDto.PdCode.Trim.Replace("'", "''") & "' "
                    sSql &= "And Tsc_Pdcodesub = '" & LRVDto.PdCodeSub.Trim.Replace("'", "''") & "'  "
                    TranCmd.CommandText = sSql
                    iN1 = TranCmd.ExecuteNonQuery()
                    If iN1 <= 0 Then
                        Throw New Exception("test Result Not Updated")
                    End If
                End If
            End If

            ' Reached only when no statement threw, so the result, log, sample and interface
            ' writes become visible together.
            tran.Commit()
            Return True
        Catch ex As Exception
            ' Rollback also discards the log rows written earlier in this call, so a failure
            ' leaves no partial trail in the database; only the text file records it.
            tran.Rollback()
            ' The message includes HttpContext.Current.Request.RawUrl, so this logging line
            ' expects to run while an ASP.NET request is being handled.
            aAppDal.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return False
        Finally
            ' Runs on every exit path; disposing the connection also closes it, which ends any
            ' transaction still open.
            TranCmd.Dispose()
            TranConn.Dispose()
        End Try

    End Function
End Class
