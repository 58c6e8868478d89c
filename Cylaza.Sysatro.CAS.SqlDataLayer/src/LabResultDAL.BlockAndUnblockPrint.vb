' Blocks and unblocks the printing of lab test results, one OleDb transaction per call. Each
' public function changes the TSC_PRINTED flag on TESTRESULT rows ('B' when blocked, 'N' when
' unblocked). It then records the action in RESULTPRINTBLOCK, keyed by BMC_SLNO, BMC_CNT, PD_CODE
' and TSC_PDCODESUB, updating the audit row if one exists or inserting one if not. With chkAll
' set, every eligible test under one BMC_SLNO is processed; otherwise a single test key built from
' the arguments is used. Both functions open their own connection from AppSettings, then either
' commit and return True, or roll back, log the exception and return False.
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class LabResultDAL

    ''' <summary>
    ''' Sets TSC_PRINTED to 'B' on test results and writes a RESULTPRINTBLOCK row with status 'Y',
    ''' the blocking user and Reason. In the single-test path testPD_CODE is bound to TSC_PDCODESUB
    ''' and Pd_CODE to PD_CODE. FrmVerification defaults to 'Y', which turns on the TSC_CHECKED
    ''' filter, and DbVeri then widens the set of excluded check statuses. Returns True after commit
    ''' and False after rollback.
    ''' </summary>
    Public Function SaveBlockPrint(ByVal Pd_CODE As Object, ByVal BmcSlno As Object, ByVal BmcCnt As Object, ByVal testPD_CODE As Object, ByVal PtNo As Object, ByVal chkAll As Boolean, ByVal usCode As String, ByVal Reason As String, ByVal Mode As Char, ByVal DbVeri As Boolean, Optional ByVal FrmVerification As Char = "Y"c)


        Dim objAppSettings As New AppSettings

        Dim objSQLConn As New System.Data.OleDb.OleDbConnection
        Dim objSQLCmd As New System.Data.OleDb.OleDbCommand
        Dim objSqlTrans As OleDbTransaction

        Dim strSQL As String = ""
        ' The connection and transaction are set up before the Try, so if opening the connection
        ' or beginning the transaction throws, the exception reaches the caller without the
        ' rollback and logging in the Catch.
        objSQLConn.ConnectionString = objAppSettings.GetConnectionString()
        objSQLConn.Open()
        objSQLCmd.Connection = objSQLConn
        objSqlTrans = objSQLConn.BeginTransaction()
        ' Every statement below runs on this one command and transaction, so the TESTRESULT flag
        ' changes and the RESULTPRINTBLOCK writes commit or roll back together.
        objSQLCmd.Transaction = objSqlTrans
        Try
            ' Batch mode works on all eligible tests of BmcSlno; Pd_CODE, BmcCnt and testPD_CODE
            ' are not read on this path.
            If chkAll = True Then
                ' The keys of the rows about to be blocked are read first. Once the update below
                ' sets TSC_PRINTED to 'B', these rows no longer match TSC_PRINTED = 'N' and could
                ' not be found again for the audit writes.
                strSQL = " select pd_code, TSC_PDCODESUB,BMC_CNT from testresult where  "
                strSQL = strSQL & "  BMC_SLNO =?  "
                ' nvl maps NULL to 'N'. A row therefore qualifies only if it has been entered
                ' (TSC_ENTERED neither NULL nor 'N') and is still unprinted (TSC_PRINTED NULL or
                ' 'N').
                strSQL &= " and nvl(TSC_ENTERED,'N') <> 'N'   and nvl(TSC_PRINTED,'N')='N'    "
                ' The TSC_CHECKED filter applies only when FrmVerification is 'Y'; any other value
                ' blocks regardless of check status. Example: TSC_CHECKED = 'F' qualifies when
                ' DbVeri is False but is excluded when DbVeri is True, while NULL counts as 'N'
                ' and qualifies in both cases.
                If FrmVerification = "Y" Then
                    If DbVeri = False Then
                        strSQL &= " and nvl(TSC_CHECKED,'N') NOT IN ('Y', 'O')  "
                    Else
                        strSQL &= " and nvl(TSC_CHECKED,'N') NOT IN ('Y', 'O','F')  "
                    End If
                End If
                Dim DT As New DataTable
                objSQLCmd.CommandText = strSQL
                objSQLCmd.Parameters.Clear()
                ' OleDb binds '?' placeholders by position, not by name, so parameters must be
                ' added in placeholder order.
                objSQLCmd.Parameters.Add("?", OleDbType.VarChar).Value = BmcSlno.ToString.Trim
                Using Dr As OleDb.OleDbDataReader = objSQLCmd.ExecuteReader()
                    ' DT.Load drains the reader inside the Using block, so the reader is closed
                    ' before the same command is reused for the update.
                    DT.Load(Dr)
                End Using
                ' This WHERE clause repeats the select's conditions exactly, so the updated rows
                ' are the same set captured in DT. Changing one clause without the other would
                ' make the audit rows disagree with the rows actually blocked.
                strSQL = " Update testresult set TSC_PRINTED ='B' Where "
                strSQL = strSQL & "  BMC_SLNO =?  "
                strSQL &= " and nvl(TSC_ENTERED,'N') <> 'N'  and nvl(TSC_PRINTED,'N')='N'  "
                If FrmVerification = "Y" Then
                    If DbVeri = False Then
                        strSQL &= " and nvl(TSC_CHECKED,'N') NOT IN ('Y', 'O')  "

                    Else
                        strSQL &= " and  nvl(TSC_CHECKED,'N') NOT IN ('Y', 'O','F')  "

                    End If
                End If
                objSQLCmd.CommandText = strSQL
                objSQLCmd.Parameters.Clear()
                objSQLCmd.Parameters.Add("?", OleDbType.VarChar).Value = BmcSlno.ToString.Trim
                ' ExecuteNonQuery returns the number of TESTRESULT rows that were set to 'B'.
                Dim UpdateCount As Integer = objSQLCmd.ExecuteNonQuery()
                ' Audit rows are written only when the update touched at least one row. If nothing
                ' qualified, RESULTPRINTBLOCK is left untouched and the transaction still commits
                ' and returns True.
                If UpdateCount > 0 Then
                    If DT.Rows.Count > 0 Then

                        ' Each captured test gets a count-then-write upsert on RESULTPRINTBLOCK,
                        ' keyed by BMC_SLNO, BMC_CNT, PD_CODE and TSC_PDCODESUB.
                        For Each DRow As DataRow In DT.Rows
                            Dim ResultPrintBlockCount As Integer = 0
                            strSQL = " SELECT COUNT (*) FROM RESULTPRINTBLOCK WHERE BMC_SLNO = ? AND BMC_CNT = ? AND PD_CODE = ? AND TSC_PDCODESUB = ? "
                            objSQLCmd.CommandText = strSQL
                            objSQLCmd.Parameters.Clear()
                            objSQLCmd.Parameters.Add("?", OleDbType.VarChar).Value = BmcSlno.ToString.Trim
                            objSQLCmd.Parameters.Add("?", OleDbType.VarChar).Value = DRow("BMC_CNT").ToString.Trim
                            objSQLCmd.Parameters.Add("?", OleDbType.VarChar).Value = DRow("Pd_CODE").ToString.Trim
                            objSQLCmd.Parameters.Add("?", OleDbType.VarChar).Value = DRow("TSC_PDCODESUB").ToString
                            ' COUNT(*) comes back as an Object and is converted to Integer
                            ' implicitly; 0 means the test has no audit row yet.
                            ResultPrintBlockCount = objSQLCmd.ExecuteScalar()

                            ' Reason is bound through a separate parameter object so it can sit at
                            ' a different position in each statement: first in the update, last in
                            ' the insert.
                            Dim DBParamREASON As New System.Data.OleDb.OleDbParameter("?", System.Data.OleDb.OleDbType.VarChar)

                            DBParamREASON.Value = Reason
                            objSQLCmd.Parameters.Clear()
                            ' An existing row is re-flagged 'Y' with the new reason; its block
                            ' user, block date and any earlier unblock columns keep their values.
                            If ResultPrintBlockCount > 0 Then
                                strSQL = "  update  RESULTPRINTBLOCK set RBC_STATUS='Y',RBC_REASON=? WHERE BMC_SLNO = ? AND BMC_CNT = ? AND PD_CODE = ? AND TSC_PDCODESUB = ? "
                                objSQLCmd.Parameters.Add(DBParamREASON)
                                objSQLCmd.Parameters.Add("?", OleDbType.VarChar).Value = BmcSlno.ToString.Trim
                                objSQLCmd.Parameters.Add("?", OleDbType.VarChar).Value = DRow("BMC_CNT").ToString.Trim
                                objSQLCmd.Parameters.Add("?", OleDbType.VarChar).Value = DRow("Pd_CODE").ToString.Trim
                                objSQLCmd.Parameters.Add("?", OleDbType.VarChar).Value = DRow("TSC_PDCODESUB").ToString
                            Else
                                ' New audit row: status 'Y', block user usCode, block date from
                                ' the database's sysdate, reason from Reason, and NULL in all
                                ' three unblock columns.
                                strSQL = " INSERT INTO ""RESULTPRINTBLOCK"" (""BMC_SLNO"", "
                                strSQL &= "                                ""BMC_CNT"", "
                                strSQL &= "                                ""PD_CODE"", "
                                strSQL &= "                                ""TSC_PDCODESUB"", "
                                strSQL &= "                                ""RBC_STATUS"", "
                                strSQL &= "                                ""RBC_BLOCKUSCODE"", "
                                strSQL &= "                                ""RBD_BLOCKDATE"", "
                                strSQL &= "                                ""RBC_REASON"", "
                                strSQL &= "                                ""RBC_UNBLOCKUSCODE"", "
                                strSQL &= "                                ""RBD_UNBLOCKDATE"", "
                                strSQL &= "                                ""RBC_UNBLOCKREASON"") "
                                strSQL &= "     VALUES (?, "
                                strSQL &= "             ?, "
                                strSQL &= "             ?, "
                                strSQL &= "             ?, "
                                strSQL &= "             " & "'Y', "
                                strSQL &= "             ?, "
                                strSQL &= "             " & "sysdate, "
                                strSQL &= "             ?, "
                                strSQL &= "             " & "NULL, "
                                strSQL &= "             " & "NULL, "
                                strSQL &= "             " & "NULL) "
                                ' Parameters follow the VALUES order: the four key columns, then
                                ' usCode for RBC_BLOCKUSCODE, then Reason for RBC_REASON. SQL
                                ' literals fill the remaining columns.
                                objSQLCmd.Parameters.Add("?", OleDbType.VarChar).Value = BmcSlno.ToString.Trim
                                objSQLCmd.Parameters.Add("?", OleDbType.VarChar).Value = DRow("BMC_CNT").ToString.Trim
                                objSQLCmd.Parameters.Add("?", OleDbType.VarChar).Value = DRow("Pd_CODE").ToString.Trim
                                objSQLCmd.Parameters.Add("?", OleDbType.VarChar).Value = DRow("TSC_PDCODESUB").ToString.Trim
                                objSQLCmd.Parameters.Add("?", OleDbType.VarChar).Value = usCode.Trim
                                objSQLCmd.Parameters.Add(DBParamREASON)
                            End If
                            ' CommandText is set after the branch because both branches only build
                            ' strSQL and fill parameters.
                            objSQLCmd.CommandText = strSQL
                            objSQLCmd.ExecuteNonQuery()

                        Next
                    End If
                End If
            Else
                ' Single-test mode marks the row matching all four keys. Unlike batch mode it does
                ' not require TSC_PRINTED = 'N', so an entered row is set to 'B' whatever its
                ' current print flag.
                strSQL = " Update testresult set TSC_PRINTED ='B' Where "
                strSQL = strSQL & "  BMC_SLNO =? And TSC_PDCODESUB=? "
                strSQL = strSQL & " and  BMC_CNT =? And PD_CODE =?  "
                strSQL &= " and nvl(TSC_ENTERED,'N') <> 'N'    "
                If FrmVerification = "Y" Then
                    If DbVeri = False Then
                        strSQL &= " and nvl(TSC_CHECKED,'N') NOT IN ('Y', 'O')  "

                    Else
                        strSQL &= " and nvl(TSC_CHECKED,'N') NOT IN ('Y', 'O','F')  "

                    End If
                End If
                objSQLCmd.CommandText = strSQL
                objSQLCmd.Parameters.Clear()
                ' The parameter order follows the placeholders: BmcSlno, testPD_CODE
                ' (TSC_PDCODESUB), BmcCnt, Pd_CODE.
                objSQLCmd.Parameters.Add("?", OleDbType.VarChar).Value = BmcSlno.ToString.Trim
                objSQLCmd.Parameters.Add("?", OleDbType.VarChar).Value = testPD_CODE.ToString.Trim
                objSQLCmd.Parameters.Add("?", OleDbType.VarChar).Value = BmcCnt.ToString.Trim
                objSQLCmd.Parameters.Add("?", OleDbType.VarChar).Value = Pd_CODE.ToString.Trim
                ' UpdateCount is not consulted on this path, so the RESULTPRINTBLOCK upsert below
                ' runs even when no TESTRESULT row matched.
                Dim UpdateCount As Integer = objSQLCmd.ExecuteNonQuery()
                Dim UpdateResultPrintBlockCount As Integer = 0


                strSQL = " SELECT COUNT (*) FROM RESULTPRINTBLOCK WHERE BMC_SLNO = ? AND BMC_CNT = ? AND PD_CODE = ? AND TSC_PDCODESUB = ? "
                objSQLCmd.CommandText = strSQL
                objSQLCmd.Parameters.Clear()
                ' This order differs from the update above: BMC_SLNO, BMC_CNT, PD_CODE, then
                ' TSC_PDCODESUB.
                objSQLCmd.Parameters.Add("?", OleDbType.VarChar).Value = BmcSlno.ToString.Trim
                objSQLCmd.Parameters.Add("?", OleDbType.VarChar).Value = BmcCnt.ToString.Trim
                objSQLCmd.Parameters.Add("?", OleDbType.VarChar).Value = Pd_CODE.ToString.Trim
                objSQLCmd.Parameters.Add("?", OleDbType.VarChar).Value = testPD_CODE.ToString.Trim
                UpdateResultPrintBlockCount = objSQLCmd.ExecuteScalar()

                Dim DBParamREASON As New System.Data.OleDb.OleDbParameter("?", System.Data.OleDb.OleDbType.VarChar)

                DBParamREASON.Value = Reason
                objSQLCmd.Parameters.Clear()
                ' Same upsert as the batch loop, but keyed from the arguments. An existing row
                ' gets status 'Y' and the new reason and keeps its block user and date.
                If UpdateResultPrintBlockCount > 0 Then
                    strSQL = "  update  RESULTPRINTBLOCK set RBC_STATUS='Y', RBC_REASON=? WHERE BMC_SLNO = ? AND BMC_CNT = ? AND PD_CODE = ? AND TSC_PDCODESUB = ? "
                    objSQLCmd.Parameters.Add(DBParamREASON)
                    objSQLCmd.Parameters.Add("?", OleDbType.VarChar).Value = BmcSlno.ToString.Trim
                    objSQLCmd.Parameters.Add("?", OleDbType.VarChar).Value = BmcCnt.ToString.Trim
                    objSQLCmd.Parameters.Add("?", OleDbType.VarChar).Value = Pd_CODE.ToString.Trim
                    objSQLCmd.Parameters.Add("?", OleDbType.VarChar).Value = testPD_CODE.ToString.Trim
                Else
                    ' Here the identifiers are unquoted, while the batch path quotes them in upper
                    ' case. Both forms name the same columns, because Oracle folds unquoted names
                    ' to upper case.
                    strSQL = " INSERT INTO RESULTPRINTBLOCK (BMC_SLNO, "
                    strSQL &= "                                BMC_CNT, "
                    strSQL &= "                                PD_CODE, "
                    strSQL &= "                                TSC_PDCODESUB, "
                    strSQL &= "                                RBC_STATUS, "
                    strSQL &= "                                RBC_BLOCKUSCODE, "
                    strSQL &= "                                RBD_BLOCKDATE, "
                    strSQL &= "                                RBC_REASON, "
                    strSQL &= "                                RBC_UNBLOCKUSCODE, "
                    strSQL &= "                                RBD_UNBLOCKDATE, "
                    strSQL &= "                                RBC_UNBLOCKREASON) "
                    strSQL &= "     VALUES (?, "
                    strSQL &= "             ?, "
                    strSQL &= "             ?, "
                    strSQL &= "             ?, "
                    strSQL &= "             " & "'Y', "
                    strSQL &= "             ?, "
                    strSQL &= "             " & "sysdate, "
                    strSQL &= "             ?, "
                    strSQL &= "             " & "NULL, "
                    strSQL &= "             " & "NULL, "
                    strSQL &= "             " & "NULL) "
                    objSQLCmd.Parameters.Add("?", OleDbType.VarChar).Value = BmcSlno.ToString.Trim
                    objSQLCmd.Parameters.Add("?", OleDbType.VarChar).Value = BmcCnt.ToString.Trim
                    objSQLCmd.Parameters.Add("?", OleDbType.VarChar).Value = Pd_CODE.ToString.Trim
                    objSQLCmd.Parameters.Add("?", OleDbType.VarChar).Value = testPD_CODE.ToString.Trim
                    objSQLCmd.Parameters.Add("?", OleDbType.VarChar).Value = usCode.Trim
                    objSQLCmd.Parameters.Add(DBParamREASON)
                End If
                objSQLCmd.CommandText = strSQL
                objSQLCmd.ExecuteNonQuery()
            End If

            ' Commit runs only after every statement succeeded, so True means both the flag change
            ' and the audit write are stored.
            objSqlTrans.Commit()
            Return True

        Catch ex As Exception
            ' Any failure above undoes all flag and audit changes made by this call.
            objSqlTrans.Rollback()
            ' The log entry records the class and method name, the exception message and the raw
            ' URL of the current web request, together with the exception object.
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            ' Runs on every exit from the Try, after either commit or rollback, and releases the
            ' connection and command.
            objSQLConn.Close()
            objSQLCmd.Dispose()
            objSQLConn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Reverses a block: TSC_PRINTED goes back to 'N', and the unblocking user, reason and time are
    ''' recorded in RESULTPRINTBLOCK with status 'N'. The arguments mean the same as in
    ''' SaveBlockPrint, except that FrmVerification has no default here. Neither path filters on
    ''' TSC_CHECKED.
    ''' </summary>
    Public Function SaveUpdateUnBlockPrint(ByVal Pd_CODE As Object, ByVal BmcSlno As Object, ByVal BmcCnt As Object, ByVal testPD_CODE As Object, ByVal PtNo As Object, ByVal chkAll As Boolean, ByVal usCode As String, ByVal Reason As String, ByVal Mode As Char, ByVal DbVeri As Boolean, ByVal FrmVerification As Char)


        Dim objAppSettings As New AppSettings

        Dim objSQLConn As New System.Data.OleDb.OleDbConnection
        Dim objSQLCmd As New System.Data.OleDb.OleDbCommand
        Dim objSqlTrans As OleDbTransaction

        Dim strSQL As String = ""
        objSQLConn.ConnectionString = objAppSettings.GetConnectionString()
        objSQLConn.Open()
        objSQLCmd.Connection = objSQLConn
        objSqlTrans = objSQLConn.BeginTransaction()
        objSQLCmd.Transaction = objSqlTrans
        Try
            ' Batch mode over BmcSlno: only tests currently blocked (TSC_PRINTED = 'B') are
            ' selected and reset.
            If chkAll = True Then
                ' As in SaveBlockPrint, the keys are captured before the update, because
                ' afterwards the rows no longer have TSC_PRINTED = 'B'.
                strSQL = " select pd_code, TSC_PDCODESUB,BMC_CNT from testresult where  "
                strSQL = strSQL & "  BMC_SLNO =?  "
                strSQL &= " and nvl(TSC_ENTERED,'N') <> 'N'  and nvl(TSC_PRINTED,'N')='B'  "
                Dim DT As New DataTable
                objSQLCmd.CommandText = strSQL
                objSQLCmd.Parameters.Clear()
                objSQLCmd.Parameters.Add("?", OleDbType.VarChar).Value = BmcSlno.ToString.Trim
                Using Dr As OleDb.OleDbDataReader = objSQLCmd.ExecuteReader()
                    DT.Load(Dr)
                End Using
                ' Uses the same WHERE clause as the select, so the rows reset to 'N' are exactly
                ' those in DT.
                strSQL = " Update testresult set TSC_PRINTED ='N' Where "
                strSQL = strSQL & "  BMC_SLNO =?  "
                strSQL &= " and nvl(TSC_ENTERED,'N') <> 'N'   and nvl(TSC_PRINTED,'N')='B'   "
                objSQLCmd.CommandText = strSQL
                objSQLCmd.Parameters.Clear()
                objSQLCmd.Parameters.Add("?", OleDbType.VarChar).Value = BmcSlno.ToString.Trim
                Dim UpdateCount As Integer = objSQLCmd.ExecuteNonQuery()
                ' No audit writes happen when nothing was blocked for this BmcSlno; the call still
                ' commits and returns True.
                If UpdateCount > 0 Then
                    If DT.Rows.Count > 0 Then

                        For Each DRow As DataRow In DT.Rows
                            Dim ResultPrintBlockCount As Integer = 0
                            strSQL = " SELECT COUNT (*) FROM RESULTPRINTBLOCK WHERE BMC_SLNO = ? AND BMC_CNT = ? AND PD_CODE = ? AND TSC_PDCODESUB = ? "
                            objSQLCmd.CommandText = strSQL
                            objSQLCmd.Parameters.Clear()
                            objSQLCmd.Parameters.Add("?", OleDbType.VarChar).Value = BmcSlno.ToString.Trim
                            objSQLCmd.Parameters.Add("?", OleDbType.VarChar).Value = DRow("BMC_CNT").ToString.Trim
                            objSQLCmd.Parameters.Add("?", OleDbType.VarChar).Value = DRow("Pd_CODE").ToString.Trim
                            objSQLCmd.Parameters.Add("?", OleDbType.VarChar).Value = DRow("TSC_PDCODESUB").ToString.Trim
                            ResultPrintBlockCount = objSQLCmd.ExecuteScalar()

                            Dim DBParamREASON As New System.Data.OleDb.OleDbParameter("?", System.Data.OleDb.OleDbType.VarChar)

                            DBParamREASON.Value = Reason
                            objSQLCmd.Parameters.Clear()
                            ' For an existing audit row, the status becomes 'N' and the unblock
                            ' reason, user and sysdate are filled in. The original block reason,
                            ' user and date stay unchanged.
                            If ResultPrintBlockCount > 0 Then
                                strSQL = "  update  RESULTPRINTBLOCK set RBC_STATUS='N',RBC_UNBLOCKREASON=?,RBC_UNBLOCKUSCODE=?,RBD_UNBLOCKDATE=sysdate WHERE BMC_SLNO = ? AND BMC_CNT = ? AND PD_CODE = ? AND TSC_PDCODESUB = ? "
                                ' The parameter order matches the SET list and then the WHERE
                                ' list: Reason, usCode, then the four keys.
                                objSQLCmd.Parameters.Add(DBParamREASON)
                                objSQLCmd.Parameters.Add("?", OleDbType.VarChar).Value = usCode.Trim
                                objSQLCmd.Parameters.Add("?", OleDbType.VarChar).Value = BmcSlno.ToString.Trim
                                objSQLCmd.Parameters.Add("?", OleDbType.VarChar).Value = DRow("BMC_CNT").ToString.Trim
                                objSQLCmd.Parameters.Add("?", OleDbType.VarChar).Value = DRow("Pd_CODE").ToString.Trim
                                objSQLCmd.Parameters.Add("?", OleDbType.VarChar).Value = DRow("TSC_PDCODESUB").ToString
                            Else
                                ' When a blocked test has no audit row, one is created here. Both
                                ' the block and unblock user are usCode, both dates are sysdate,
                                ' RBC_REASON is the fixed text 'Insert From UnBlock', and Reason
                                ' goes into RBC_UNBLOCKREASON.
                                strSQL = " INSERT INTO ""RESULTPRINTBLOCK"" (""BMC_SLNO"", "
                                strSQL &= "                                ""BMC_CNT"", "
                                strSQL &= "                                ""PD_CODE"", "
                                strSQL &= "                                ""TSC_PDCODESUB"", "
                                strSQL &= "                                ""RBC_STATUS"", "
                                strSQL &= "                                ""RBC_BLOCKUSCODE"", "
                                strSQL &= "                                ""RBD_BLOCKDATE"", "
                                strSQL &= "                                ""RBC_REASON"", "
                                strSQL &= "                                ""RBC_UNBLOCKUSCODE"", "
                                strSQL &= "                                ""RBD_UNBLOCKDATE"", "
                                strSQL &= "                                ""RBC_UNBLOCKREASON"") "
                                strSQL &= "     VALUES (?, "
                                strSQL &= "             ?, "
                                strSQL &= "             ?, "
                                strSQL &= "             ?, "
                                strSQL &= "             " & "'N', "
                                strSQL &= "             ?, "
                                strSQL &= "             " & "sysdate, "
                                strSQL &= "             " & "'Insert From UnBlock', "
                                strSQL &= "               ?, "
                                strSQL &= "             " & "sysdate, "
                                strSQL &= "             ?) "
                                objSQLCmd.Parameters.Add("?", OleDbType.VarChar).Value = BmcSlno.ToString.Trim
                                objSQLCmd.Parameters.Add("?", OleDbType.VarChar).Value = DRow("BMC_CNT").ToString.Trim
                                objSQLCmd.Parameters.Add("?", OleDbType.VarChar).Value = DRow("Pd_CODE").ToString.Trim
                                objSQLCmd.Parameters.Add("?", OleDbType.VarChar).Value = DRow("TSC_PDCODESUB").ToString.Trim
                                ' usCode is added twice, once for RBC_BLOCKUSCODE and once for
                                ' RBC_UNBLOCKUSCODE; DBParamREASON, added last, fills
                                ' RBC_UNBLOCKREASON.
                                objSQLCmd.Parameters.Add("?", OleDbType.VarChar).Value = usCode.Trim
                                objSQLCmd.Parameters.Add("?", OleDbType.VarChar).Value = usCode.Trim
                                objSQLCmd.Parameters.Add(DBParamREASON)
                            End If
                            objSQLCmd.CommandText = strSQL
                            objSQLCmd.ExecuteNonQuery()

                        Next
                    End If
                End If

            Else
                ' Single-test unblock matches only on the four keys and the entered state. There
                ' is no TSC_PRINTED = 'B' condition, so the flag becomes 'N' whatever it was
                ' before.
                strSQL = " Update testresult set TSC_PRINTED ='N' Where "
                strSQL = strSQL & "  BMC_SLNO =? And TSC_PDCODESUB=? "
                strSQL = strSQL & " and  BMC_CNT =? And PD_CODE =?  "
                strSQL &= " and nvl(TSC_ENTERED,'N') <> 'N'    "
                objSQLCmd.CommandText = strSQL
                objSQLCmd.Parameters.Clear()
                objSQLCmd.Parameters.Add("?", OleDbType.VarChar).Value = BmcSlno.ToString.Trim
                objSQLCmd.Parameters.Add("?", OleDbType.VarChar).Value = testPD_CODE.ToString.Trim
                objSQLCmd.Parameters.Add("?", OleDbType.VarChar).Value = BmcCnt.ToString.Trim
                objSQLCmd.Parameters.Add("?", OleDbType.VarChar).Value = Pd_CODE.ToString.Trim
                ' As in the block path, the audit upsert below runs whether or not this update
                ' matched a row.
                Dim UpdateCount As Integer = objSQLCmd.ExecuteNonQuery()
                Dim UpdateResultPrintBlockCount As Integer = 0


                strSQL = " SELECT COUNT (*) FROM RESULTPRINTBLOCK WHERE BMC_SLNO = ? AND BMC_CNT = ? AND PD_CODE = ? AND TSC_PDCODESUB = ? "
                objSQLCmd.CommandText = strSQL
                objSQLCmd.Parameters.Clear()
                objSQLCmd.Parameters.Add("?", OleDbType.VarChar).Value = BmcSlno.ToString.Trim
                objSQLCmd.Parameters.Add("?", OleDbType.VarChar).Value = BmcCnt.ToString.Trim
                objSQLCmd.Parameters.Add("?", OleDbType.VarChar).Value = Pd_CODE.ToString.Trim
                objSQLCmd.Parameters.Add("?", OleDbType.VarChar).Value = testPD_CODE.ToString.Trim
                UpdateResultPrintBlockCount = objSQLCmd.ExecuteScalar()

                Dim DBParamREASON As New System.Data.OleDb.OleDbParameter("?", System.Data.OleDb.OleDbType.VarChar)

                DBParamREASON.Value = Reason
                objSQLCmd.Parameters.Clear()
                ' Same update-or-insert choice as the batch loop, keyed from the arguments rather
                ' than from DT.
                If UpdateResultPrintBlockCount > 0 Then
                    strSQL = "  update  RESULTPRINTBLOCK set RBC_STATUS='N',RBC_UNBLOCKREASON=?,RBC_UNBLOCKUSCODE=?,RBD_UNBLOCKDATE=sysdate WHERE BMC_SLNO = ? AND BMC_CNT = ? AND PD_CODE = ? AND TSC_PDCODESUB = ? "
                    objSQLCmd.Parameters.Add(DBParamREASON)
                    objSQLCmd.Parameters.Add("?", OleDbType.VarChar).Value = usCode.Trim
                    objSQLCmd.Parameters.Add("?", OleDbType.VarChar).Value = BmcSlno.ToString.Trim
                    objSQLCmd.Parameters.Add("?", OleDbType.VarChar).Value = BmcCnt.ToString.Trim
                    objSQLCmd.Parameters.Add("?", OleDbType.VarChar).Value = Pd_CODE.ToString.Trim
                    objSQLCmd.Parameters.Add("?", OleDbType.VarChar).Value = testPD_CODE.ToString.Trim
                Else
                    ' Row for a test with no audit history: usCode fills both user columns, both
                    ' dates come from sysdate, and Reason becomes the unblock reason.
                    strSQL = " INSERT INTO RESULTPRINTBLOCK (BMC_SLNO, "
                    strSQL &= "                                BMC_CNT, "
                    strSQL &= "                                PD_CODE, "
                    strSQL &= "                                TSC_PDCODESUB, "
                    strSQL &= "                                RBC_STATUS, "
                    strSQL &= "                                RBC_BLOCKUSCODE, "
                    strSQL &= "                                RBD_BLOCKDATE, "
                    strSQL &= "                                RBC_REASON, "
                    strSQL &= "                                RBC_UNBLOCKUSCODE, "
                    strSQL &= "                                RBD_UNBLOCKDATE, "
                    strSQL &= "                                RBC_UNBLOCKREASON) "
                    strSQL &= "     VALUES (?, "
                    strSQL &= "             ?, "
                    strSQL &= "             ?, "
                    strSQL &= "             ?, "
                    strSQL &= "             " & "'N', "
                    strSQL &= "             ?, "
                    strSQL &= "             " & "sysdate, "
                    strSQL &= "              " & "'Insert From UnBlock', "
                    strSQL &= "               ?, "
                    strSQL &= "             " & "sysdate, "
                    strSQL &= "             ?) "
                    objSQLCmd.Parameters.Add("?", OleDbType.VarChar).Value = BmcSlno.ToString.Trim
                    objSQLCmd.Parameters.Add("?", OleDbType.VarChar).Value = BmcCnt.ToString.Trim
                    objSQLCmd.Parameters.Add("?", OleDbType.VarChar).Value = Pd_CODE.ToString.Trim
                    objSQLCmd.Parameters.Add("?", OleDbType.VarChar).Value = testPD_CODE.ToString.Trim
                    objSQLCmd.Parameters.Add("?", OleDbType.VarChar).Value = usCode.Trim
                    objSQLCmd.Parameters.Add("?", OleDbType.VarChar).Value = usCode.Trim
                    objSQLCmd.Parameters.Add(DBParamREASON)
                End If
                objSQLCmd.CommandText = strSQL
                objSQLCmd.ExecuteNonQuery()
            End If

            ' Commit makes the flag reset and the audit change visible together.
            objSqlTrans.Commit()
            Return True

        Catch ex As Exception
            ' Rollback discards both the TESTRESULT reset and the RESULTPRINTBLOCK change. The
            ' failure is then logged the same way as in SaveBlockPrint and False is returned.
            objSqlTrans.Rollback()
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            ' Runs after commit or rollback on every exit from the Try and releases the connection
            ' and command.
            objSQLConn.Close()
            objSQLCmd.Dispose()
            objSQLConn.Dispose()
        End Try

    End Function

End Class
