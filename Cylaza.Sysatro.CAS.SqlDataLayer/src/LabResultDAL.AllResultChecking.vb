' Marks the laboratory test results of one sample as pre-verified, checked or unchecked inside a
' single OLE DB transaction, and reads back the results that have passed checking. Each update
' method first looks up the session user's do_code. It then loads the testresult rows joined to
' PRODESCRIPTION for the sample number and a comma-separated list of sub codes, and issues one
' UPDATE per row whose entered flag is Y or J. AddCodeParameters turns the code list into
' positional placeholders on the shared command, and those parameters are cleared before the
' UPDATEs reuse it. The update methods return the touched sub codes joined by commas, "" when
' nothing qualified, or Nothing after a rollback.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Collections.Generic
Imports System.Data.OracleClient
Imports System.Web
Partial Public Class LabResultDAL
    ''' <summary>
    ''' Moves every entered result (tsc_entered Y or J) of the sample into first-check state 'F'. It
    ''' stamps the check and first-check user and date with the session user and sysdate, resets
    ''' TSC_ENTERED to 'Y' (so 'J' becomes 'Y') and clears the provisional-result user and date.
    ''' Rows for sub codes X and Y give "X,Y".
    ''' </summary>
    Public Function UpdateAllPreVerification(ByVal BmcSlno As String, ByVal Type As String, ByVal DblVeri As Char, _
                            ByVal ProResult As Char, ByVal Pg_Code As String, ByVal pdCodes As String) As String
        Dim objAppSettings As New AppSettings
        Dim conn As New Data.OleDb.OleDbConnection
        Dim scmd As New System.Data.OleDb.OleDbCommand
        Dim sqlTrans As Data.OleDb.OleDbTransaction
        Dim sqlString As String = ""
        Dim intRowsUpdated As Integer
        Dim dtLabParamSetting As LABParameterSettingDTO
        Dim varData As Object
        Dim sCode As String = ""
        Dim dtLabPara As DataTable
        Dim sRetCodes As String
        varData = New Object()

        conn.ConnectionString = objAppSettings.GetConnectionString
        conn.Open()
        scmd.Connection = conn
        ' The connection is opened and the transaction begun before the Try, so an exception at
        ' this point reaches the caller instead of being logged and turned into Nothing.
        sqlTrans = conn.BeginTransaction
        scmd.Transaction = sqlTrans

        Try

            sqlString = "select do_code from users where us_code = '" & HttpContext.Current.Session("UserCode") & "' "

            scmd.CommandText = sqlString
            varData = scmd.ExecuteScalar()
            ' ExecuteScalar gives Nothing when the user has no row and DBNull when do_code is
            ' null; both cases fall back to "", which is then written into TSC_CHEKDOCODE.
            If Not IsNothing(varData) Then
                If Not IsDBNull(varData) Then
                    sCode = varData
                Else
                    sCode = ""
                End If
            Else
                sCode = ""
            End If

            dtLabParamSetting = New LABParameterSettingDTO()

            dtLabParamSetting = GetLabParameter(HttpContext.Current.Session("HoCode"), HttpContext.Current.Session("OutletCode"))

            ' The nvl wrappers turn null flags into 'N', so the string comparisons in the loop
            ' always see a character value rather than DBNull.
            sqlString = " SELECT testresult.*,nvl(PRODESCRIPTION.pdc_viewinchecking,'N') pdc_viewinchecking,PRODESCRIPTION.PDC_FORMULA,PRODESCRIPTION.PDC_NORMTYPE,nvl(testresult.tsc_entered,'N') tsc_entered,nvl(PDC_DOUBLEVERIFICATION,'N') PDC_DOUBLEVERIFICATION,nvl(TSC_CHECKED,'N') TSC_CHECKED "
            sqlString &= "  FROM testresult,PRODESCRIPTION "
            sqlString &= "         where testresult.bmc_slno ='" & BmcSlno.Trim.Replace("'", "''") & "' "
            ' The sub codes go in as positional "?" parameters, while the sample number is inlined
            ' with its quotes doubled. These are therefore the only placeholders in the query, and
            ' OLE DB binds them in the order they were added.
            sqlString &= "       AND testresult.TSC_PDCODESUB in (" & AddCodeParameters(scmd, pdCodes) & ") and testresult.TSC_PDCODESUB=PRODESCRIPTION.PD_CODE "
            scmd.CommandText = sqlString
            dtLabPara = New DataTable
            Using oDr As OleDbDataReader = scmd.ExecuteReader
                dtLabPara.Load(oDr)
            End Using
            ' The same command object runs the UPDATEs below, which contain no placeholders, so
            ' the code parameters are dropped here.
            scmd.Parameters.Clear()

            sRetCodes = ""
            For Each iRow In dtLabPara.Rows
                ' Rows whose result was never entered are skipped and left out of the returned
                ' list.
                If iRow("tsc_entered") = "Y" Or iRow("tsc_entered") = "J" Then


                    sqlString = " UPDATE TESTRESULT "
                        sqlString &= "SET "
                    sqlString &= "TSC_CHECKED = 'F', "
                    sqlString &= "TSD_CHECKDATE =sysdate, "
                    sqlString &= "TSC_CHEKUSCODE = '" & HttpContext.Current.Session("UserCode") & "', "
                    sqlString &= " TSC_CHEKDOCODE = '" & sCode & "', "
                    sqlString &= "TSC_ENTERED = 'Y', "
                    sqlString &= "TSC_PROVRESULT_USCODE = NULL,"
                    sqlString &= "TSD_PROVRESULT_DATE = NULL,"
                    sqlString &= "TSC_FCHECKUSCODE = '" & HttpContext.Current.Session("UserCode") & "', "
                    ' The WHERE clause matches on all four key columns of the loaded row, so each
                    ' statement targets exactly that row.
                    sqlString &= "TSD_FCHECKDATE = sysdate " & " WHERE    BMC_SLNO = '" & iRow("BMC_SLNO") & "' "
                    sqlString &= " AND BMC_CNT = '" & iRow("BMC_CNT") & "' "
                    sqlString &= " AND PD_CODE = '" & iRow("PD_CODE") & "' "
                    sqlString &= " AND TSC_PDCODESUB = '" & iRow("TSC_PDCODESUB") & "' "
                    scmd.CommandText = sqlString

                    ' An UPDATE affecting zero rows counts as failure: the exception jumps to the
                    ' Catch, which rolls back every row already updated for this sample.
                    intRowsUpdated = scmd.ExecuteNonQuery()
                    If intRowsUpdated <= 0 Then
                        Throw New System.Exception("test Result Not Updated")
                    End If
                    sRetCodes &= "," & iRow("TSC_PDCODESUB")
                End If

            Next
            ' The commit is reached only after every qualifying row has been updated.
            sqlTrans.Commit()
            If sRetCodes.Trim.Length > 0 Then

                ' Each code was appended with a leading comma, so removing the first character
                ' turns ",A,B" into "A,B".
                Return (sRetCodes.Trim.Remove(0, 1))
            Else
                Return ""
            End If

        Catch ex As Exception
            ' The rollback undoes all updates of this call. The failure is then logged with the
            ' method name, message and request URL, and Nothing is returned so callers can tell
            ' failure apart from "" (nothing qualified).
            sqlTrans.Rollback()
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            scmd.Dispose()
            conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' With Type "C", marks the entered results of the sample as checked 'Y' and stamps the user,
    ''' do_code and sysdate. Any other Type reverts them to unchecked 'N' and nulls the check date,
    ''' user and do_code. It returns the updated sub codes in the same form as
    ''' UpdateAllPreVerification.
    ''' </summary>
    Public Function UpdateALLResultChecking(ByVal BmcSlno As String, ByVal Type As String, ByVal DblVeri As Char, _
                            ByVal ProResult As Char, ByVal Pg_Code As String, ByVal pdCodes As String) As String
        Dim objAppSettings As New AppSettings
        Dim conn As New Data.OleDb.OleDbConnection
        Dim scmd As New System.Data.OleDb.OleDbCommand
        Dim sqlTrans As Data.OleDb.OleDbTransaction
        Dim sqlString As String = ""
        Dim intRowsUpdated As Integer
        Dim dtLabParamSetting As LABParameterSettingDTO
        Dim varData As Object
        Dim sCode As String = ""
        Dim dtLabPara As DataTable
        Dim sRetCodes As String
        varData = New Object()

        conn.ConnectionString = objAppSettings.GetConnectionString
        conn.Open()
        scmd.Connection = conn
        sqlTrans = conn.BeginTransaction
        scmd.Transaction = sqlTrans

        Try


            sqlString = "select do_code from users where us_code = '" & HttpContext.Current.Session("UserCode") & "' "

            scmd.CommandText = sqlString
            varData = scmd.ExecuteScalar()
            If Not IsNothing(varData) Then
                If Not IsDBNull(varData) Then
                    sCode = varData
                Else
                    sCode = ""
                End If
            Else
                sCode = ""
            End If

            dtLabParamSetting = New LABParameterSettingDTO()

            dtLabParamSetting = GetLabParameter(HttpContext.Current.Session("HoCode"), HttpContext.Current.Session("OutletCode"))
            sqlString = " SELECT testresult.*,nvl(PRODESCRIPTION.pdc_viewinchecking,'N') pdc_viewinchecking,PRODESCRIPTION.PDC_FORMULA,PRODESCRIPTION.PDC_NORMTYPE,nvl(testresult.tsc_entered,'N') tsc_entered,nvl(PDC_DOUBLEVERIFICATION,'N') PDC_DOUBLEVERIFICATION,nvl(TSC_CHECKED,'N') TSC_CHECKED "
            sqlString &= "  FROM testresult,PRODESCRIPTION "
            sqlString &= "         where testresult.bmc_slno ='" & BmcSlno.Trim.Replace("'", "''") & "' "
            sqlString &= "       AND testresult.TSC_PDCODESUB in (" & AddCodeParameters(scmd, pdCodes) & ") and testresult.TSC_PDCODESUB=PRODESCRIPTION.PD_CODE "
            scmd.CommandText = sqlString
            dtLabPara = New DataTable
            Using oDr As OleDbDataReader = scmd.ExecuteReader
                dtLabPara.Load(oDr)
            End Using
            scmd.Parameters.Clear()
            sRetCodes = ""
            For Each iRow In dtLabPara.Rows
                If iRow("tsc_entered") = "Y" Or iRow("tsc_entered") = "J" Then


                    If Type = "C" Then

                        ' A parameter that needs double verification is confirmed only when its
                        ' result already stands at 'F', the state set by UpdateAllPreVerification.
                        ' For example, with PDC_DOUBLEVERIFICATION 'Y' and TSC_CHECKED 'N', no
                        ' UPDATE runs and the code is missing from the returned list.
                        If iRow("PDC_DOUBLEVERIFICATION") = "Y" Then
                            If iRow("TSC_CHECKED") = "F" Then
                                    sqlString = " UPDATE TESTRESULT "
                                    sqlString &= " SET"
                                    sqlString &= " TSC_CHECKED = 'Y', "
                                    sqlString &= " TSC_ENTERED = 'Y', "
                                    sqlString &= " TSD_CHECKDATE =sysdate, "
                                    sqlString &= " TSC_CHEKUSCODE = '" & HttpContext.Current.Session("UserCode") & "', "
                                sqlString &= " TSC_CHEKDOCODE = '" & sCode & "' " & " WHERE    BMC_SLNO = '" & iRow("BMC_SLNO") & "' "
                                sqlString &= " AND BMC_CNT = '" & iRow("BMC_CNT") & "' "
                                sqlString &= " AND PD_CODE = '" & iRow("PD_CODE") & "' "
                                ' The tsc_entered filter repeats the loop's test in SQL. If a
                                ' row's stored flag no longer matches, the update affects zero
                                ' rows and the whole call rolls back.
                                sqlString &= " AND TSC_PDCODESUB = '" & iRow("TSC_PDCODESUB") & "'  and tsc_entered in ('Y','J')"
                                scmd.CommandText = sqlString
                                intRowsUpdated = scmd.ExecuteNonQuery()
                                If intRowsUpdated <= 0 Then
                                    Throw New System.Exception("test Result Not Updated")
                                End If
                                sRetCodes &= "," & iRow("TSC_PDCODESUB")
                            End If
                        Else
                            ' Without double verification the result goes straight to 'Y',
                            ' whatever its current TSC_CHECKED value, including 'F'.
                            sqlString = " UPDATE TESTRESULT "
                            sqlString &= " SET"
                            sqlString &= " TSC_CHECKED = 'Y', "
                            sqlString &= " TSC_ENTERED = 'Y', "
                            sqlString &= " TSD_CHECKDATE =sysdate, "
                            sqlString &= " TSC_CHEKUSCODE = '" & HttpContext.Current.Session("UserCode") & "', "
                            sqlString &= " TSC_CHEKDOCODE = '" & sCode & "' " & " WHERE    BMC_SLNO = '" & iRow("BMC_SLNO") & "' "
                            sqlString &= " AND BMC_CNT = '" & iRow("BMC_CNT") & "' "
                            sqlString &= " AND PD_CODE = '" & iRow("PD_CODE") & "' "
                            sqlString &= " AND TSC_PDCODESUB = '" & iRow("TSC_PDCODESUB") & "'  and tsc_entered in ('Y','J')"
                            scmd.CommandText = sqlString
                            intRowsUpdated = scmd.ExecuteNonQuery()
                            If intRowsUpdated <= 0 Then
                                Throw New System.Exception("test Result Not Updated")
                            End If
                            sRetCodes &= "," & iRow("TSC_PDCODESUB")
                        End If
                    Else

                        ' Every Type other than "C", including an empty one, unchecks the row.
                        ' TSC_ENTERED and the first-check user and date written by
                        ' UpdateAllPreVerification are left as they are.
                        sqlString = " UPDATE TESTRESULT "
                        sqlString &= " SET"
                        sqlString &= " TSC_CHECKED = 'N', "
                        sqlString &= " TSD_CHECKDATE =NULL, "
                        sqlString &= " TSC_CHEKUSCODE =NULL,  "
                        sqlString &= " TSC_CHEKDOCODE = NULL  "
                        sqlString &= " WHERE    BMC_SLNO = '" & iRow("BMC_SLNO") & "' "
                        sqlString &= " AND BMC_CNT = '" & iRow("BMC_CNT") & "' "
                        sqlString &= " AND PD_CODE = '" & iRow("PD_CODE") & "' "
                        sqlString &= " AND TSC_PDCODESUB = '" & iRow("TSC_PDCODESUB") & "' and tsc_entered in ('Y','J') "
                        scmd.CommandText = sqlString

                        intRowsUpdated = scmd.ExecuteNonQuery()
                        If intRowsUpdated <= 0 Then
                            Throw New System.Exception("Test Result Not Updated")
                        End If
                        sRetCodes &= "," & iRow("TSC_PDCODESUB")


                    End If
                End If


            Next
            ' As in the pre-verification method, the commit is reached only if no row failed to
            ' update.
            sqlTrans.Commit()
            If sRetCodes.Trim.Length > 0 Then

                Return (sRetCodes.Trim.Remove(0, 1))
            Else
                Return ""
            End If

        Catch ex As Exception
            ' Same rollback-and-log path as the pre-verification method: Nothing signals failure
            ' and "" signals that no row qualified.
            sqlTrans.Rollback()
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            scmd.Dispose()
            conn.Dispose()
        End Try


    End Function
    ''' <summary>
    ''' Splits the codes on commas and trims each item. When an item is wrapped in single quotes, it
    ''' strips that one pair and turns doubled inner quotes into single ones, then adds one
    ''' parameter per item and returns the matching "?" list. Example: "'A1', 'B''2'" adds the
    ''' values A1 and B'2 and returns "?,?". Blank items are kept, so "" still adds one empty-valued
    ''' parameter and returns "?". The names pdcode1, pdcode2 and so on are only labels, because OLE
    ''' DB binds by position.
    ''' </summary>
    Private Function AddCodeParameters(ByVal cmd As OleDbCommand, ByVal codes As String) As String
        Dim placeholders As New List(Of String)
        For Each sItem As String In codes.Split(","c)
            Dim sValue As String = sItem.Trim()
            ' The length check stops a lone "'" from being treated as a quoted empty value; it is
            ' passed through unchanged instead.
            If sValue.Length >= 2 AndAlso sValue.StartsWith("'") AndAlso sValue.EndsWith("'") Then
                sValue = sValue.Substring(1, sValue.Length - 2).Replace("''", "'")
            End If
            placeholders.Add("?")
            cmd.Parameters.AddWithValue("pdcode" & placeholders.Count, sValue)
        Next
        Return String.Join(",", placeholders.ToArray())
    End Function
    ''' <summary>
    ''' Returns the sample's results for the given sub codes that are entered 'Y' and checked 'Y' or
    ''' 'P'. Each row is joined to billmast for BM_NO and to prodescription for the report type,
    ''' with null print and hide flags shown as 'N'. Returns Nothing on any error. The method only
    ''' reads data, so it opens no transaction.
    ''' </summary>
    Public Function GetSelectedResultFromVerification(ByVal BmcSlno As String, ByVal pdCodes As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim scmd As New OleDb.OleDbCommand
        Dim conn As New System.Data.OleDb.OleDbConnection
        Dim dtResult As New DataTable
        Dim strSql As String = ""
        Dim sAccCond As String = ""
        Try
            conn.ConnectionString = objAppSettings.GetConnectionString
            conn.Open()
            sClinicalUser = objAppSettings.GetClinicalUser
            scmd.Connection = conn
                 strSql = " SELECT TESTRESULT.*, billmast.BM_NO, prodescription.PDC_REPTYPE,nvl(TESTRESULT.tsc_printed,'N') tsc_printed ,nvl(TESTRESULT.tsc_resulthide,'N') tsc_resulthideParam "
                strSql &= "  FROM TESTRESULT, billmast, prodescription "
                strSql &= " WHERE TESTRESULT.BMC_SLNO = BILLMAST.BMC_SLNO "
                strSql &= "       AND TESTRESULT.TSC_PDCODESUB = prodescription.pd_code "
                strSql &= "         and testresult.bmc_slno ='" & BmcSlno.Trim.Replace("'", "''") & "' "
                ' Unlike the update methods, this filter accepts only an entered flag of 'Y'; rows
                ' still marked 'J' or only pre-verified at 'F' are not returned.
                strSql &= "       AND testresult.TSC_PDCODESUB in (" & AddCodeParameters(scmd, pdCodes) & ") and TESTRESULT.TSC_ENTERED='Y' and ( TESTRESULT.TSC_CHECKED='Y' OR TESTRESULT.TSC_CHECKED='P') "
            scmd.CommandText = strSql
            ' Load copies the rows into the DataTable before the reader closes, so the returned
            ' table stays usable after the connection is disposed.
            Using oDr As OleDbDataReader = (scmd.ExecuteReader)
                dtResult.Load(oDr)
            End Using
            ' On the success path the connection is closed before returning; the Finally block
            ' disposes the command and connection on both paths.
            conn.Close()
            Return dtResult
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            scmd.Dispose()
            conn.Dispose()
        End Try
    End Function
    
End Class
