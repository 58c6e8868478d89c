' Holds three lab-result data-access methods, each opening its own OleDb connection from the
' AppSettings connection string, disposing it in Finally, and logging any exception through
' SaveTextToFile. SaveOutsideSampleMarking takes a batch of verify DTOs and, in one transaction,
' writes an APPLOG audit row and then flags the matching TESTRESULT row as tested outside, per
' item. CheckLabResultVerifiedAndPrinted counts TESTRESULT rows of a sample that are both checked
' and printed for a set of sub codes. GetImmunologyNormValue finds the status whose value range
' holds a result, trying sample-specific ranges before the general ones.
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class LabResultDAL

    ''' <summary>
    ''' Returns True only after every item's insert and update have committed; an empty list commits
    ''' an empty transaction and still returns True. Any exception, including a null list or a null
    ''' DTO field hit by Trim, rolls back the whole batch and returns False.
    ''' </summary>
    Public Function SaveOutsideSampleMarking(ByVal lbVerDToList As List(Of LabResultVerifyDTO)) As Boolean

        Dim mySet As AppSettings = New AppSettings
        Dim cn As System.Data.OleDb.OleDbConnection = New OleDb.OleDbConnection
        Dim cmd As New System.Data.OleDb.OleDbCommand()
        Dim trans As System.Data.OleDb.OleDbTransaction = Nothing
        Dim clsCommonFunctions As New ClassDbFunctions()
        Dim strSQL As String = ""

        Try
            Try
                cn.ConnectionString = mySet.GetConnectionString()
                cn.Open()
                cmd.Connection = cn
                ' One transaction for the whole list, so the audit rows and TESTRESULT updates of
                ' all items are kept or discarded together.
                trans = cn.BeginTransaction
                cmd.Transaction = trans

                For Each lbitem As LabResultVerifyDTO In lbVerDToList
                    With lbitem
                        ' OS account of the running process, written to apc_osuser alongside the
                        ' host name.
                        Dim sUserName As String = System.Environment.UserName

                        ' OleDb binds by position, not name. The nine "?" markers below must
                        ' receive parameters in column order: docno, docdate, before, PT_NO,
                        ' US_CODE, reason, MHCODE, machine, osuser. Module, type, action,
                        ' after-text and modulefrom are literals.
                        strSQL = "insert INTO APPLOG ( APC_MODULE ,"
                        strSQL = strSQL & " APD_DATE ,"
                        strSQL = strSQL & " APC_DOCNO ,"
                        strSQL = strSQL & " APD_DOCDATE ,"
                        strSQL = strSQL & " APC_TYPE ,"
                        strSQL = strSQL & " APC_BEFORE , "
                        strSQL = strSQL & " APC_ACTION ,"
                        strSQL = strSQL & " APC_AFTER ,"
                        strSQL = strSQL & " PT_NO ,"
                        strSQL = strSQL & " US_CODE ,"
                        strSQL = strSQL & " APC_REASON ,"
                        strSQL = strSQL & " APC_MHCODE ,"
                        strSQL = strSQL & " apc_machine ,"
                        strSQL = strSQL & " apc_osuser ,"
                        strSQL = strSQL & " apc_modulefrom ) VALUES "
                        strSQL = strSQL & "( "
                        strSQL = strSQL & "  'LR' ,"
                        strSQL = strSQL & " SYSDATE ,"
                        strSQL = strSQL & "? ,"
                        ' The to_date mask expects a 12-hour time with an AM/PM marker, which
                        ' matches the "hh:mm:ss tt" format string passed to GetDateString at the
                        ' second parameter.
                        strSQL = strSQL & "to_date(?,'dd/MM/yyyy hh:mi:ss am') ,"
                        strSQL = strSQL & "'SAMPLE OUTSIDE MARK' ,"
                        strSQL = strSQL & "? ,"
                        strSQL = strSQL & "'C' ,"
                        strSQL = strSQL & "'Sample Cancelled' ,"
                        strSQL = strSQL & "? ,"
                        strSQL = strSQL & "? ,"
                        strSQL = strSQL & " ? ,"
                        strSQL = strSQL & "? ,"
                        strSQL = strSQL & "?, "
                        strSQL = strSQL & "?, "
                        strSQL = strSQL & "'labresult.web||Ver. 15.')  "

                        cmd.CommandText = strSQL
                        ' The same command object is reused for both statements and for every
                        ' item, so parameters must be cleared each time or they would pile up and
                        ' shift positions.
                        cmd.Parameters.Clear()
                        ' Only BmcSlno is null-guarded here; the other fields are trimmed
                        ' directly.
                        cmd.Parameters.AddWithValue("?", If(.BmcSlno, ""))
                        cmd.Parameters.AddWithValue("?", New ClassDbFunctions().GetDateString(.BmDate, "dd/MM/yyyy hh:mm:ss tt"))
                        ' The APC_BEFORE text combines the sample number and product description,
                        ' e.g. "Cancelled Sample No.(S1) of Glucose".
                        cmd.Parameters.AddWithValue("?", "Cancelled Sample No.(" & .SmcSlno.Trim & ") of " & .ProDescription.Trim)
                        cmd.Parameters.AddWithValue("?", .PtNo.Trim)
                        cmd.Parameters.AddWithValue("?", .UserCode.Trim)
                        ' Single quotes are stripped from the reason, and the same cleaned reason
                        ' becomes the TESTRESULT remarks below.
                        cmd.Parameters.AddWithValue("?", .CancelReason.Trim.Replace("'", ""))
                        cmd.Parameters.AddWithValue("?", .MultiHospitalCode.Trim)
                        cmd.Parameters.AddWithValue("?", System.Net.Dns.GetHostName)
                        cmd.Parameters.AddWithValue("?", sUserName.Trim)
                        cmd.ExecuteNonQuery()

                        ' The row is matched on five key columns; if none matches, the update
                        ' affects zero rows without error and the loop moves on.
                        strSQL = "   UPDATE TESTRESULT"
                        strSQL = strSQL & " SET "
                        strSQL = strSQL & "   TSC_TESTOUTSIDE          = 'Y',"
                        strSQL = strSQL & "   TSC_TESTOUTSIDEREMARKS   = ? "
                        strSQL = strSQL & " WHERE BMC_SLNO     = ?"
                        strSQL = strSQL & " AND BMC_CNT        = ?"
                        strSQL = strSQL & " AND PD_CODE         = ?"
                        strSQL = strSQL & " AND TSC_PDCODESUB   = ?"

                        cmd.CommandText = strSQL
                        cmd.Parameters.Clear()
                        cmd.Parameters.AddWithValue("?", .CancelReason.Trim.Replace("'", ""))
                        cmd.Parameters.AddWithValue("?", .BmcSlno.Trim)
                        cmd.Parameters.AddWithValue("?", .BmcCnt.Trim)
                        cmd.Parameters.AddWithValue("?", .PdCode.Trim)
                        cmd.Parameters.AddWithValue("?", .PdCodeSub.Trim)
                        cmd.ExecuteNonQuery()

                    End With
                Next
                trans.Commit()
                cn.Close()
                Return True
            Catch ex As Exception
                ' trans is still Nothing when the failure happened before BeginTransaction, e.g.
                ' when Open failed, so there is nothing to roll back.
                If trans IsNot Nothing Then trans.Rollback()
                mySet.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
                Return False
            End Try
        Finally
            ' Runs on both the success and failure paths; Close above is reached only on success.
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the count as a string, e.g. "0" or "3", and Nothing on any exception. pdSubCode
    ''' carries several sub codes joined by "','", so "A1','B2" becomes two bind values.
    ''' </summary>
    Public Function CheckLabResultVerifiedAndPrinted(ByVal bmcslno As String, ByVal pdSubCode As String) As String

        Dim mySet As AppSettings = New AppSettings
        Dim dt As New DataTable()
        Dim cmd As New System.Data.OleDb.OleDbCommand
        Dim cn As System.Data.OleDb.OleDbConnection = New OleDb.OleDbConnection
        Dim strSQL As String = ""
        Dim objValue As String = ""
        Try
            cn.ConnectionString = mySet.GetConnectionString()
            cn.Open()
            sClinicalUser = mySet.GetClinicalUser
            cmd.Connection = cn

            ' A null pdSubCode becomes one empty string, so at least one marker is always
            ' generated.
            Dim subCodes As String() = If(pdSubCode, "").Split(New String() {"','"}, StringSplitOptions.None)
            ' One "?" per sub code, e.g. two codes give "?,?" inside the IN list.
            Dim markers As String = String.Join(",", Enumerable.Repeat("?", subCodes.Length).ToArray())

            strSQL = "SELECT count(*) FROM TESTRESULT WHERE "
            strSQL = strSQL & "  bmc_slno=? and " & "TSC_pdcodeSub in (" & markers & ") "
            ' nvl treats a null flag as 'N', so only rows with both tsc_checked and tsc_printed
            ' equal to 'Y' are counted.
            strSQL = strSQL & " and nvl(tsc_checked,'N')='Y' " & " and nvl(tsc_printed,'N')='Y' "
            cmd.CommandText = strSQL
            ' The sample number must be added before the sub codes to match the marker order in
            ' the SQL.
            cmd.Parameters.AddWithValue("?", If(bmcslno, ""))
            For Each subCode As String In subCodes
                cmd.Parameters.AddWithValue("?", subCode)
            Next
            ' count(*) always yields one row, so ExecuteScalar returns a number that CStr turns
            ' into text.
            objValue = CStr(cmd.ExecuteScalar())
            Return objValue

        Catch ex As Exception
            mySet.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Fetches Immunology normValue
    ''' </summary>
    Public Function GetImmunologyNormValue(ByVal rslt As String, ByVal pdcode As String, Optional ByVal GType As String = "G", Optional ByVal BmcSlno As String = "", Optional ByVal BmcCnt As String = "") As DataTable
        Dim mySet As AppSettings = New AppSettings()
        Dim cmd As New System.Data.OleDb.OleDbCommand()
        Dim cn As System.Data.OleDb.OleDbConnection = New OleDb.OleDbConnection()
        Dim strSQL As String = "" : Dim dt As New DataTable : Dim dt1 As New DataTable

        Try
            cn.ConnectionString = mySet.GetConnectionString()
            cn.Open()
            cmd.Connection = cn

            ' The sample-specific table is consulted only when both the sample number and the
            ' count are given; otherwise dt stays empty and the general lookup runs.
            If BmcSlno <> "" And BmcCnt <> "" Then
                strSQL = "select NRC_ABPANSTATUS from testresultimmunorm"
                strSQL = strSQL & "  where BMC_SLNO=? AND BMC_CNT=? "
                ' Rows of type 'G' always qualify, plus those of the requested type. With the
                ' default GType of "G", only 'G' rows match.
                strSQL = strSQL & "  AND TSC_PDCODESUB=? AND NVL_TYPE in ('G',?) "
                ' BETWEEN is inclusive, so a result equal to either bound falls inside the range.
                strSQL = strSQL & " AND ? between NRN_VAL_FROM  and  NRN_VAL_TO"
                cmd.CommandText = strSQL
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("?", BmcSlno)
                cmd.Parameters.AddWithValue("?", BmcCnt)
                cmd.Parameters.AddWithValue("?", If(pdcode, ""))
                cmd.Parameters.AddWithValue("?", If(GType, ""))
                cmd.Parameters.AddWithValue("?", If(rslt, ""))
                Using da = cmd.ExecuteReader
                    dt.Load(da)
                End Using
            End If

            ' Falls back to the general norm table when the sample-specific query was skipped or
            ' found no range.
            If IsNothing(dt) Or dt.Rows.Count = 0 Then

                strSQL = "select NRC_ABPANSTATUS "
                strSQL = strSQL & "  from  immunologynormvalue where PD_CODE =? and NVL_TYPE in ('G',?) "
                strSQL = strSQL & " AND ? between NRN_VAL_FROM  and  NRN_VAL_TO"
                cmd.CommandText = strSQL
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("?", If(pdcode, ""))
                cmd.Parameters.AddWithValue("?", If(GType, ""))
                cmd.Parameters.AddWithValue("?", If(rslt, ""))
                Using da = cmd.ExecuteReader
                    ' Loads into the same DataTable, which is empty at this point, so only
                    ' general-table rows are returned.
                    dt.Load(da)
                End Using
            End If
            ' An empty table means no range contains the result.
            Return dt

        Catch ex As Exception
            mySet.SaveTextToFile("LabResultDAL ; Method Name : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & ", Exception Name: " & ex.Message & " Exception Source : " & ex.Source, Nothing, "", "")
            ' On error Nothing is returned, so callers can tell it apart from "no range found".
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function
End Class
