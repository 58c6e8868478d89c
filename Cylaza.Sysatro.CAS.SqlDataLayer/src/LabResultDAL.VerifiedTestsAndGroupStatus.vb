' Reads verified lab test results for bills and changes their checking status. The two readers
' build one SQL query over TESTRESULT joined to the billing tables. They add a filter for each
' non-blank argument and bind its values as positional OleDb "?" parameters, and InListParameters
' expands a "','"-separated list into one marker per value. The updater works inside one
' transaction: it loads the entered sub-test rows for a bill and its test groups, then marks each
' row checked or unchecked. If any single update touches no row, the whole batch is rolled back.
' Errors caught in each public method's Try block are logged through AppSettings.SaveTextToFile,
' and the method returns Nothing instead of throwing.
Imports System.Data.OleDb
Imports System.Collections.Generic
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.SqlClient
Imports System.Reflection
Imports System.Web

Partial Public Class LabResultDAL

#Region "Public Function"
    ''' <summary>
    ''' Returns checked test results joined to their bill detail rows, matched on serial number,
    ''' count and test code. OleDb binds "?" parameters by position, so each filter adds its
    ''' parameters at the moment its SQL fragment is appended. That keeps the parameter order the
    ''' same as the marker order in the text. On any error the result is Nothing rather than an
    ''' empty table.
    ''' </summary>
    Public Function GetVerifiedTestUsingSlno(ByVal BmcSlno As String, ByVal PdCode As String, ByVal MhCode As String, _
                                             Optional ByVal ptno As String = "", Optional ByVal pdCodeSub As String = "", _
                                             Optional ByVal dFromDate As Date = Nothing, Optional ByVal dToDate As Date = Nothing, _
                                             Optional sendWhatsapp As Boolean = False) As DataTable
        Dim objAppSettings As New AppSettings
        Dim objConnection As New OleDbConnection
        Dim objCommand As New OleDb.OleDbCommand
        Dim resultTable As DataTable = New DataTable
        Dim sqlstr As String = ""
        Dim DocCode As String = ""
        Try
            objConnection.ConnectionString = objAppSettings.GetConnectionString
            objConnection.Open()
            objCommand.Connection = objConnection
            sqlstr = " SELECT TESTRESULT.BMC_SLNO        BmcSlno,  "
            sqlstr = sqlstr & "       BILLDETL.BM_NO             BmNo,  "
            sqlstr = sqlstr & "       BILLDETL.BMC_CNT           BmcCnt,  "
            sqlstr = sqlstr & "       TESTRESULT.PD_CODE         PdCode,  "
            sqlstr = sqlstr & "       TESTRESULT.TSC_PDCODESUB   PdSubCode,  "
            sqlstr = sqlstr & "       TESTRESULT.PDC_TESTREPTYPE REPTYPE,  "
            sqlstr = sqlstr & "       TESTRESULT.PG_CODE         PGCODE,  "
            sqlstr = sqlstr & "       TESTRESULT.SMC_SLNO        SMC_SLNO,  "
            sqlstr = sqlstr & "       TESTRESULT.PT_NO         PTNO,  "
            sqlstr = sqlstr & "       NVL(TESTRESULT.TSC_RESULTHIDE,'N') TSC_RESULTHIDE,TESTRESULT.BMD_COLL  "
            sqlstr = sqlstr & "FROM   TESTRESULT,  "
            sqlstr = sqlstr & "       BILLDETL  "
            sqlstr = sqlstr & "WHERE  TESTRESULT.BMC_SLNO = BILLDETL.BMC_SLNO  "
            sqlstr = sqlstr & "       AND TESTRESULT.BMC_CNT = BILLDETL.BMC_CNT"
            sqlstr = sqlstr & "       AND TESTRESULT.PD_CODE = BILLDETL.PD_CODE  "

            ' A blank BmcSlno drops this filter, so rows are not limited to particular bills.
            If BmcSlno.Trim() <> "" Then
                sqlstr = sqlstr & "       AND TESTRESULT.BMC_SLNO IN (" & InListParameters(objCommand, BmcSlno) & ")  "
            End If
            ' Always applied. NVL makes a null TSC_CHECKED count as 'N', so only rows explicitly
            ' marked 'Y' come back.
            sqlstr = sqlstr + "       AND NVL(TESTRESULT.TSC_CHECKED, 'N') = 'Y'  "

            If PdCode <> "" Then
                sqlstr = sqlstr & "       AND TESTRESULT.PD_CODE IN (" & InListParameters(objCommand, PdCode) & ")  "
            End If
            If pdCodeSub.Trim() <> "" Then
                sqlstr = sqlstr & "       AND TESTRESULT.TSC_PDCODESUB IN (" & InListParameters(objCommand, pdCodeSub) & ")  "
                ' A Date compared with Nothing tests for the default value. In this method the
                ' collection date range is applied only when a sub-test code filter is also given.
                If dFromDate <> Nothing Then
                    ' Both bounds are formatted with the invariant culture as day/month/year text,
                    ' so the range covers the whole of the from day (00:00:00) through the whole
                    ' of the to day (23:59:59).
                    sqlstr = sqlstr & "   AND TESTRESULT.BMD_COLL BETWEEN TO_DATE ('" & dFromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00',  'dd/MM/yyyy hh24:mi:ss') "
                    sqlstr = sqlstr & "  AND TO_DATE ('" & dToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59',   'dd/MM/yyyy hh24:mi:ss') "
                End If
            End If
            If ptno.Trim() <> "" Then
                sqlstr = sqlstr & "       AND TESTRESULT.PT_NO=? "
                objCommand.Parameters.AddWithValue("?", ptno)
            End If
            ' Always added last, so the hospital code is always the final bound parameter. A
            ' Nothing MhCode binds an empty string.
            sqlstr = sqlstr & "       AND TESTRESULT.TSC_MHCODE=? "
            objCommand.Parameters.AddWithValue("?", If(MhCode, ""))

            objCommand.CommandText = sqlstr

            ' DataTable.Load takes its columns from the reader, so the aliases in the SELECT
            ' (BmcSlno, BmNo, PTNO and so on) become the column names callers read.
            Using StringReader As OleDbDataReader = objCommand.ExecuteReader()
                resultTable.Load(StringReader)
            End Using
            objConnection.Close()
            Return resultTable
        Catch ex As Exception
            ' Building the log message reads HttpContext.Current.Request, so this path expects to
            ' run inside a web request.
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Same result shape as GetVerifiedTestUsingSlno, but it also joins BILLMAST so rows can be
    ''' filtered by the mobile number and financial year stored on the bill master. Parameters are
    ''' still bound positionally in the order their fragments are appended.
    ''' </summary>
    Public Function GetVerifiedTestUsingSlnoWithoutMRD(ByVal BmcSlno As String, ByVal PdCode As String, ByVal MhCode As String, _
                                             Optional ByVal ptno As String = "", Optional ByVal pdCodeSub As String = "", _
                                             Optional ByVal dFromDate As Date = Nothing, Optional ByVal dToDate As Date = Nothing, _
                                              Optional ByVal MobileNo As String = "", Optional ByVal finYear As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim objConnection As New OleDbConnection
        Dim objCommand As New OleDb.OleDbCommand
        Dim resultTable As DataTable = New DataTable
        Dim sqlstr As String = ""
        Dim DocCode As String = ""
        Try
            objConnection.ConnectionString = objAppSettings.GetConnectionString
            objConnection.Open()
            objCommand.Connection = objConnection
            sqlstr = " SELECT TESTRESULT.BMC_SLNO        BmcSlno,  "
            sqlstr = sqlstr & "       BILLDETL.BM_NO             BmNo,  "
            sqlstr = sqlstr & "       BILLDETL.BMC_CNT           BmcCnt,  "
            sqlstr = sqlstr & "       TESTRESULT.PD_CODE         PdCode,  "
            sqlstr = sqlstr & "       TESTRESULT.TSC_PDCODESUB   PdSubCode,  "
            sqlstr = sqlstr & "       TESTRESULT.PDC_TESTREPTYPE REPTYPE,  "
            sqlstr = sqlstr & "       TESTRESULT.PG_CODE         PGCODE,  "
            sqlstr = sqlstr & "       TESTRESULT.SMC_SLNO        SMC_SLNO,  "
            sqlstr = sqlstr & "       TESTRESULT.PT_NO         PTNO,  "
            sqlstr = sqlstr & "       NVL(TESTRESULT.TSC_RESULTHIDE,'N') TSC_RESULTHIDE,TESTRESULT.BMD_COLL  "
            sqlstr = sqlstr & "FROM   TESTRESULT,  "
            sqlstr = sqlstr & "       BILLDETL,BILLMAST  "
            sqlstr = sqlstr & "WHERE  TESTRESULT.BMC_SLNO = BILLDETL.BMC_SLNO  "
            sqlstr = sqlstr & "       AND BILLDETL.PD_CODE = BILLDETL.PD_CODE  "
            sqlstr = sqlstr & "       AND BILLDETL.BMC_SLNO = BILLMAST.BMC_SLNO  "
            sqlstr = sqlstr & "       AND TESTRESULT.BMC_CNT = BILLDETL.BMC_CNT"
            sqlstr = sqlstr & "       AND TESTRESULT.PD_CODE = BILLDETL.PD_CODE  "
            ' The emptiness test uses the untrimmed value, but the trimmed value is bound. A value
            ' of only spaces therefore still adds the filter, with an empty string.
            If MobileNo <> "" Then
                sqlstr = sqlstr & "       AND BILLMAST.BMC_MOBILENO  = ?"
                objCommand.Parameters.AddWithValue("?", MobileNo.Trim())
            End If

            If finYear <> "" Then
                sqlstr = sqlstr & "       AND BILLMAST.BMC_FINYEAR  = ?"
                objCommand.Parameters.AddWithValue("?", finYear.Trim())
            End If

            If BmcSlno.Trim() <> "" Then
                sqlstr = sqlstr & "       AND TESTRESULT.BMC_SLNO IN (" & InListParameters(objCommand, BmcSlno) & ")  "
            End If
            sqlstr = sqlstr + "       AND NVL(TESTRESULT.TSC_CHECKED, 'N') = 'Y'  "

            If PdCode <> "" Then
                sqlstr = sqlstr & "       AND TESTRESULT.PD_CODE IN (" & InListParameters(objCommand, PdCode) & ")  "
            End If
            If pdCodeSub.Trim() <> "" Then
                ' The sub-code list is split by InListParameters, so several codes must be joined
                ' with "','" and have no outer quotes.
                sqlstr = sqlstr & "       AND TESTRESULT.TSC_PDCODESUB IN (" & InListParameters(objCommand, pdCodeSub) & ")  "
                If dFromDate <> Nothing Then
                    sqlstr = sqlstr & "   AND TESTRESULT.BMD_COLL BETWEEN TO_DATE ('" & dFromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00',  'dd/MM/yyyy hh24:mi:ss') "
                    sqlstr = sqlstr & "  AND TO_DATE ('" & dToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59',   'dd/MM/yyyy hh24:mi:ss') "
                End If
            End If

            If ptno.Trim() <> "" Then
                sqlstr = sqlstr & "       AND TESTRESULT.PT_NO=? "
                objCommand.Parameters.AddWithValue("?", ptno)
            End If

            ' Applies the collection date range whenever a from date is given, whether or not a
            ' sub-test code was supplied. Date literals are embedded in the text, so they add no
            ' parameters and don't shift the positional order.
            If (dFromDate <> Nothing) Then
                sqlstr = sqlstr & "   AND TESTRESULT.BMD_COLL BETWEEN TO_DATE ('" & dFromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00',  'dd/MM/yyyy hh24:mi:ss') "
                sqlstr = sqlstr & "  AND TO_DATE ('" & dToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59',   'dd/MM/yyyy hh24:mi:ss') "
            End If
            ' Added after every optional filter, so the hospital code binds to the last marker.
            sqlstr = sqlstr & "       AND TESTRESULT.TSC_MHCODE=? "
            objCommand.Parameters.AddWithValue("?", If(MhCode, ""))

            objCommand.CommandText = sqlstr

            Using StringReader As OleDbDataReader = objCommand.ExecuteReader()
                resultTable.Load(StringReader)
            End Using
            objConnection.Close()
            Return resultTable
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Method to update the checking status of the entered test results
    ''' </summary>
    ''' <param name="BmcSlno">Bill Master slno</param>
    ''' <returns>comma-separated sub test codes that were updated, or Nothing on failure</returns>
    Public Function UpdateAllTestGroupResultSatus(ByVal BmcSlno As String, ByVal Type As String, ByVal Dbl As String, ByVal Provis As String, ByVal PgCodes As String, ByVal PdCodes As String, ByVal BmcCnt As String)
        ' Opens the connection and starts the transaction, then runs each step on one shared
        ' command. The command's parameters are cleared after each statement so the next
        ' positional binding starts empty. A Type of "C" marks the selected sub-tests as checked,
        ' and any other Type clears their check. The result is a comma-joined list of the sub-test
        ' codes changed, an empty string when none were changed, or Nothing after a rollback.
        Dim objAppSettings As New AppSettings
        Dim objConnection As New OleDbConnection
        Dim objCommand As New OleDbCommand
        Dim objTransaction As OleDbTransaction
        Dim Sqlstr As String = ""
        Dim DocCode As String = ""
        Dim obj
        obj = New Object
        objConnection.ConnectionString = objAppSettings.GetConnectionString
        objConnection.Open()
        objCommand.Connection = objConnection
        objTransaction = objConnection.BeginTransaction
        objCommand.Transaction = objTransaction
        Try
            ' Finds the doctor code of the logged-in user from the session's UserCode. A missing
            ' user row or a null do_code both leave DocCode as an empty string, which is then
            ' stored as the checking doctor.
            Sqlstr = "select do_code from users where us_code = ? "
            objCommand.CommandText = Sqlstr
            objCommand.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("UserCode")))
            obj = objCommand.ExecuteScalar()
            objCommand.Parameters.Clear()
            If Not IsNothing(obj) Then
                If Not IsDBNull(obj) Then
                    DocCode = obj
                Else
                    DocCode = ""
                End If
            Else
                DocCode = ""
            End If

            Dim objLabParSetDTO As LABParameterSettingDTO = New LABParameterSettingDTO
            objLabParSetDTO = GetLabParameter(HttpContext.Current.Session("HoCode"), HttpContext.Current.Session("OutletCode"))

            ' Normalises the group list into a quoted SQL list. For example, "P1,P2," loses any
            ' quotes and its trailing comma, then becomes 'P1','P2'. The list is placed directly
            ' into the SQL text rather than bound as parameters.
            PgCodes = "'" + PgCodes.Replace("'", "").TrimEnd(",").Replace(",", "','") + "'"


            ' Loads the entered sub-tests ('Y' or 'J') for one bill, test code and count within
            ' the chosen groups. Each row is joined to PRODESCRIPTION through its sub-test code to
            ' get the double-verification flag.
            Sqlstr = " SELECT testresult.*,nvl(PRODESCRIPTION.pdc_viewinchecking,'N') pdc_viewinchecking,PRODESCRIPTION.PDC_FORMULA,PRODESCRIPTION.PDC_NORMTYPE,nvl(testresult.tsc_entered,'N') tsc_entered,nvl(PDC_DOUBLEVERIFICATION,'N') PDC_DOUBLEVERIFICATION,nvl(TSC_CHECKED,'N') TSC_CHECKED "
            Sqlstr = Sqlstr & "  FROM testresult,PRODESCRIPTION "
            Sqlstr = Sqlstr & "         where testresult.bmc_slno =? "
            Sqlstr = Sqlstr & "       AND testresult.PD_CODE=? and testresult.bmc_cnt=? and "
            Sqlstr = Sqlstr & " testresult.TSC_PDCODESUB=PRODESCRIPTION.PD_CODE and (tsc_entered='Y' or tsc_entered='J')   "
            Sqlstr = Sqlstr & " and testresult.pg_code in (" & PgCodes.Trim & ")"


            objCommand.CommandText = Sqlstr
            objCommand.Parameters.AddWithValue("?", BmcSlno.Trim)
            objCommand.Parameters.AddWithValue("?", PdCodes.Trim)
            objCommand.Parameters.AddWithValue("?", If(BmcCnt, ""))
            Dim oDtb As DataTable = New DataTable : Dim StrMsg As String
            Using oDr As OleDbDataReader = objCommand.ExecuteReader
                oDtb.Load(oDr)
            End Using
            objCommand.Parameters.Clear()
            StrMsg = ""
            ' Each row becomes its own UPDATE keyed by serial number, count, test code and
            ' sub-test code, all run inside the same transaction.
            For Each oRow In oDtb.Rows
                If Type = "C" Then
                    ' For tests that need double verification, only rows whose TSC_CHECKED is "F"
                    ' are promoted to 'Y'. Rows holding any other value are skipped and don't
                    ' appear in the returned list.
                    If oRow("PDC_DOUBLEVERIFICATION") = "Y" Then
                        If Convert.ToString(oRow("TSC_CHECKED")) = "F" Then
                            Sqlstr = " UPDATE TESTRESULT "
                            Sqlstr = Sqlstr & " SET"
                            Sqlstr = Sqlstr & " TSC_CHECKED = 'Y', "
                            Sqlstr = Sqlstr & " TSC_ENTERED = 'Y', "
                            Sqlstr = Sqlstr & " TSD_CHECKDATE =sysdate, "
                            Sqlstr = Sqlstr & " TSC_CHEKUSCODE = ?, "
                            Sqlstr = Sqlstr & " TSC_CHEKDOCODE = ? "
                            Sqlstr = Sqlstr & " WHERE    BMC_SLNO = ? "
                            Sqlstr = Sqlstr & " AND BMC_CNT = ? "
                            Sqlstr = Sqlstr & " AND PD_CODE = ? "
                            ' The tsc_entered condition repeats the SELECT's rule. If a row's
                            ' entry flag changed after it was read, no row matches and the throw
                            ' below rolls back the whole batch.
                            Sqlstr = Sqlstr & " AND TSC_PDCODESUB = ?  and tsc_entered in ('Y','J')"

                            objCommand.CommandText = Sqlstr
                            ' Parameter order follows the markers: checking user, doctor code,
                            ' then the four key columns.
                            objCommand.Parameters.AddWithValue("?", Convert.ToString(System.Web.HttpContext.Current.Session("UserCode")))
                            objCommand.Parameters.AddWithValue("?", DocCode)
                            objCommand.Parameters.AddWithValue("?", oRow("BMC_SLNO"))
                            objCommand.Parameters.AddWithValue("?", oRow("BMC_CNT"))
                            objCommand.Parameters.AddWithValue("?", oRow("PD_CODE"))
                            objCommand.Parameters.AddWithValue("?", oRow("TSC_PDCODESUB"))
                            Dim affectedrows As Integer
                            affectedrows = objCommand.ExecuteNonQuery()
                            objCommand.Parameters.Clear()
                            ' A zero row count is treated as a failure. The exception jumps to the
                            ' Catch, which rolls back every update already made in this call.
                            If affectedrows <= 0 Then
                                Throw New Exception("test Result Not Updated")
                            End If
                            ' Codes are collected with a leading comma, which is stripped once the
                            ' loop ends.
                            StrMsg = StrMsg & "," & oRow("TSC_PDCODESUB")
                        End If

                    Else
                        ' Tests without double verification are marked checked on every pass,
                        ' whatever their current TSC_CHECKED value.
                        Sqlstr = " UPDATE TESTRESULT "
                        Sqlstr = Sqlstr & " SET"
                        Sqlstr = Sqlstr & " TSC_CHECKED = 'Y', "
                        Sqlstr = Sqlstr & " TSC_ENTERED = 'Y', "
                        Sqlstr = Sqlstr & " TSD_CHECKDATE =sysdate, "
                        Sqlstr = Sqlstr & " TSC_CHEKUSCODE = ?, "
                        Sqlstr = Sqlstr & " TSC_CHEKDOCODE = ? "
                        Sqlstr = Sqlstr & " WHERE    BMC_SLNO = ? "
                        Sqlstr = Sqlstr & " AND BMC_CNT = ? "
                        Sqlstr = Sqlstr & " AND PD_CODE = ? "
                        Sqlstr = Sqlstr & " AND TSC_PDCODESUB = ?  and tsc_entered in ('Y','J')"

                        objCommand.CommandText = Sqlstr
                        objCommand.Parameters.AddWithValue("?", Convert.ToString(System.Web.HttpContext.Current.Session("UserCode")))
                        objCommand.Parameters.AddWithValue("?", DocCode)
                        objCommand.Parameters.AddWithValue("?", oRow("BMC_SLNO"))
                        objCommand.Parameters.AddWithValue("?", oRow("BMC_CNT"))
                        objCommand.Parameters.AddWithValue("?", oRow("PD_CODE"))
                        objCommand.Parameters.AddWithValue("?", oRow("TSC_PDCODESUB"))
                        Dim affectedrows As Integer
                        affectedrows = objCommand.ExecuteNonQuery()
                        objCommand.Parameters.Clear()
                        If affectedrows <= 0 Then
                            Throw New Exception("test Result Not Updated")
                        End If
                        StrMsg = StrMsg & "," & oRow("TSC_PDCODESUB")
                    End If

                Else
                    ' Any Type other than "C" reverses the check: the flag goes back to 'N' and
                    ' the check date, user and doctor are nulled. TSC_ENTERED is left as it is.
                    Sqlstr = " UPDATE TESTRESULT "
                    Sqlstr = Sqlstr & " SET"
                    Sqlstr = Sqlstr & " TSC_CHECKED = 'N', "
                    Sqlstr = Sqlstr & " TSD_CHECKDATE =NULL, "
                    Sqlstr = Sqlstr & " TSC_CHEKUSCODE =NULL,  "
                    Sqlstr = Sqlstr & " TSC_CHEKDOCODE = NULL "
                    Sqlstr = Sqlstr & " WHERE    BMC_SLNO = ? "
                    Sqlstr = Sqlstr & " AND BMC_CNT = ? "
                    Sqlstr = Sqlstr & " AND PD_CODE = ? "
                    Sqlstr = Sqlstr & " AND TSC_PDCODESUB = ? and tsc_entered in ('Y','J') "

                    objCommand.CommandText = Sqlstr
                    objCommand.Parameters.AddWithValue("?", oRow("BMC_SLNO"))
                    objCommand.Parameters.AddWithValue("?", oRow("BMC_CNT"))
                    objCommand.Parameters.AddWithValue("?", oRow("PD_CODE"))
                    objCommand.Parameters.AddWithValue("?", oRow("TSC_PDCODESUB"))
                    Dim affectedrows As Integer
                    affectedrows = objCommand.ExecuteNonQuery()
                    objCommand.Parameters.Clear()
                    If affectedrows <= 0 Then
                        Throw New Exception("Test Result Not Updated")
                    End If
                    StrMsg = StrMsg & "," & oRow("TSC_PDCODESUB")
                End If
            Next

            ' Commits only after every row updated successfully. An empty result table commits
            ' nothing and returns an empty string.
            objTransaction.Commit()
            If (StrMsg.Trim.Length > 0) Then
                ' Removes the leading comma. For example, ",S1,S2" becomes "S1,S2".
                obj = StrMsg.Trim.Remove(0, 1)
            Else
                obj = ""
            End If
            Return obj
        Catch ex As Exception
            ' Undoes all updates from this call, so a bill's sub-tests are never left partly
            ' checked.
            objTransaction.Rollback()
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Splits values on the exact sequence "','" and adds one positional parameter per piece,
    ''' returning the matching "?,?,..." text to put inside an IN list. For example, "A1','B2" adds
    ''' "A1" and "B2" and returns "?,?". Plain commas don't split, and outer quotes are not removed.
    ''' An empty string adds one empty parameter. Callers must use the returned text at the same
    ''' point in the SQL where the parameters were added.
    ''' </summary>
    Private Function InListParameters(ByVal command As OleDbCommand, ByVal values As String) As String
        Dim markers As New List(Of String)
        For Each value As String In values.Split(New String() {"','"}, StringSplitOptions.None)
            command.Parameters.AddWithValue("?", value)
            markers.Add("?")
        Next
        Return String.Join(",", markers.ToArray())
    End Function

End Class
