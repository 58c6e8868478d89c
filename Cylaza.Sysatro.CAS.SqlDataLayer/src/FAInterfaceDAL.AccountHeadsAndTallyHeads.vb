' Reads and writes rows of the acc_accounts table over OleDb, matching account heads by
' description and mh_code. Each public method opens its own connection from
' AppSettings.GetConnectionString, works through one or more FAAccountHeadDto values, and disposes
' the command and connection in Finally. The two methods that add accounts take an exclusive table
' lock inside a transaction before reading max(nacc_code)+1, so the new code and its insert happen
' under one lock until commit. The import and lookup methods return DataTables of heads with no
' exact match. The first three methods log and rethrow on error, while the last two log and return
' False.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Web

Public Class FAInterfaceDAL

    ''' <summary>
    ''' Inserts every head whose exact description and mh_code pair is absent, all in one
    ''' transaction, and returns True after commit. A duplicate later in the list finds the row
    ''' inserted earlier in the same transaction, so its count is 1 and it is skipped.
    ''' </summary>
    Public Function SaveAccountHeads(ByVal accountHeads As List(Of FAAccountHeadDto)) As Boolean
        Dim _AppSettings As New AppSettings()
        Dim _DataTable As New DataTable
        Dim oleconn As New OleDbConnection, _Transaction As OleDb.OleDbTransaction
        Dim olecmd As New OleDbCommand(), strcmd As String = ""

        Dim _isExists As Integer
        Try
            oleconn.ConnectionString = _AppSettings.GetConnectionString
            oleconn.Open()
            olecmd.Connection = oleconn
            _Transaction = oleconn.BeginTransaction()
            olecmd.Transaction = _Transaction
            For Each _accmap As FAAccountHeadDto In accountHeads
                strcmd = "Select count(*) from acc_accounts where CACC_DESC=? and mh_code = ?"
                olecmd.CommandText = strcmd
                olecmd.Parameters.Clear()
                ' OleDb binds ? placeholders by position, not by name, so parameters must be added
                ' in the same order as the placeholders in the SQL.
                olecmd.Parameters.AddWithValue("CACC_DESC", _accmap.AccountName)
                ' A Nothing mhcode is replaced with "" so the parameter always has a value.
                olecmd.Parameters.AddWithValue("MH_CODE", If(_accmap.mhcode, ""))
                _isExists = olecmd.ExecuteScalar()
                If _isExists = 0 Then
                    ' The lock lasts until commit or rollback, so no other session holding the
                    ' same lock can read the same max(nacc_code) before this insert. It is taken
                    ' again for each new head within the same transaction.
                    olecmd.CommandText = "LOCK TABLE acc_accounts IN EXCLUSIVE MODE"
                    olecmd.Parameters.Clear()
                    olecmd.ExecuteNonQuery()
                    ' NVL makes an empty table start at 1. If the highest code is 41, the new row
                    ' gets 42.
                    strcmd = " Select nvl(max(nacc_code),0)+1 from acc_accounts"
                    olecmd.CommandText = strcmd
                    olecmd.Parameters.Clear()
                    Dim AccCode As Long = olecmd.ExecuteScalar
                    If AccCode > 0 Then
                        ' The code is concatenated into the SQL as a numeric literal, while the
                        ' description and mh_code are still bound as parameters.
                        strcmd = " insert into acc_accounts (NACC_CODE, CACC_DESC, NACC_ACTIVE,MH_CODE) " & "values(" & AccCode & ",?,1,?) "
                        olecmd.CommandText = strcmd
                        olecmd.Parameters.Clear()
                        olecmd.Parameters.AddWithValue("CACC_DESC", _accmap.AccountName)
                        olecmd.Parameters.AddWithValue("MH_CODE", If(_accmap.mhcode, ""))
                        olecmd.ExecuteNonQuery()
                    End If
                End If

            Next
            ' A single commit means either all new heads are stored or, through the rollback in
            ' Catch, none are.
            _Transaction.Commit()
            oleconn.Close()
            Return True

        Catch ex As Exception
            ' The log message reads HttpContext.Current.Request.RawUrl, so this handler assumes it
            ' runs inside an HTTP request.
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " " & "Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex)
            If oleconn.State = ConnectionState.Open Then
                ' The state check guards the rollback. If Open failed, no transaction was started
                ' and _Transaction is still Nothing.
                If _Transaction IsNot Nothing Then _Transaction.Rollback()
            End If
            ' Oracle errors, recognised by "ORA-" in the message, are rethrown unchanged with
            ' their stack. Any other error is wrapped in an Exception with message "INVALID" and
            ' the original as InnerException.
            If ex.Message.IndexOf("ORA-") >= 0 Then
                Throw
            Else
                Throw New Exception("INVALID", ex)
            End If
        Finally
            olecmd.Dispose()
            oleconn.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' For each head with no exact match, finds an existing description in the same mh_code that
    ''' contains the trimmed name and records the pairing. The method returns the table of pairings.
    ''' NACC_CODE is added as a column but not filled here.
    ''' </summary>
    Public Function ImportTallyHeads(ByVal accountHeads As List(Of FAAccountHeadDto))
        Dim _AppSettings As New AppSettings()
        Dim _DataTable As New DataTable
        Dim oleconn As New OleDbConnection, _Transaction As OleDb.OleDbTransaction
        Dim olecmd As New OleDbCommand(), strcmd As String = ""
        Dim _dr As DataRow
        Dim _DtImportAccounts As New DataTable
        Dim _isExists As Integer
        Try
            oleconn.ConnectionString = _AppSettings.GetConnectionString
            oleconn.Open()
            olecmd.Connection = oleconn
            _Transaction = oleconn.BeginTransaction()
            olecmd.Transaction = _Transaction

            _DtImportAccounts.Columns.Add("NACC_CODE")
            _DtImportAccounts.Columns.Add("CACC_DESC")
            _DtImportAccounts.Columns.Add("CACC_CHARCOUNT")
            _DtImportAccounts.Columns.Add("TALLY_DESC")
            _DtImportAccounts.Columns.Add("TALLY_CHARCOUNT")
            _DtImportAccounts.Clear()
            For Each _accmap As FAAccountHeadDto In accountHeads
                strcmd = "Select count(*) from acc_accounts where CACC_DESC=? "
                strcmd &= "and mh_code = ?"
                olecmd.CommandText = strcmd
                olecmd.Parameters.Clear()
                olecmd.Parameters.AddWithValue("CACC_DESC", _accmap.AccountName)
                olecmd.Parameters.AddWithValue("MH_CODE", If(_accmap.mhcode, ""))
                _isExists = olecmd.ExecuteScalar()
                If _isExists = 0 Then
                    ' ExecuteScalar returns only the first column of the first row. If "Rent" is
                    ' contained in both "Office Rent" and "Rent Advance", only one is returned,
                    ' and with no ORDER BY the database row order decides which.
                    strcmd = "select CACC_DESC from acc_accounts where CACC_DESC like '%' || ? || '%' "
                    strcmd &= "and mh_code = ?"
                    olecmd.CommandText = strcmd
                    olecmd.Parameters.Clear()
                    olecmd.Parameters.AddWithValue("CACC_DESC", _accmap.AccountName.Trim)
                    olecmd.Parameters.AddWithValue("MH_CODE", If(_accmap.mhcode, ""))
                    Dim AccCode As String = olecmd.ExecuteScalar
                    ' ExecuteScalar returns Nothing when no row matches, so this test decides
                    ' between a pairing and no pairing.
                    If Not IsDBNull(AccCode) AndAlso AccCode IsNot Nothing Then
                        _dr = _DtImportAccounts.NewRow
                        _dr.Item("CACC_DESC") = AccCode
                        ' Single quotes are doubled in TALLY_DESC, and its count is taken after
                        ' doubling. "Owner's Capital" (15 characters) is stored as "Owner''s
                        ' Capital" with count 16.
                        _dr.Item("CACC_CHARCOUNT") = AccCode.ToString.Length
                        _dr.Item("TALLY_DESC") = _accmap.AccountName.Replace("'", "''")
                        _dr.Item("TALLY_CHARCOUNT") = _accmap.AccountName.Replace("'", "''").Length
                        _DtImportAccounts.Rows.Add(_dr)
                    Else
                        strcmd = " Select nvl(max(nacc_code),0)+1 from acc_accounts"
                        olecmd.CommandText = strcmd
                        olecmd.Parameters.Clear()
                        Dim AccCode1 As Long = olecmd.ExecuteScalar
                        If AccCode1 > 0 Then
                        End If
                    End If
                End If
            Next
            _Transaction.Commit()
            oleconn.Close()
            Return _DtImportAccounts
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " " & "Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex)
            If oleconn.State = ConnectionState.Open Then
                If _Transaction IsNot Nothing Then _Transaction.Rollback()
            End If
            If ex.Message.IndexOf("ORA-") >= 0 Then
                Throw
            Else
                Throw New Exception("INVALID", ex)
            End If
        Finally
            olecmd.Dispose()
            oleconn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns a one-column table of names that have no exact, case-sensitive description match for
    ''' their mh_code, in input order. Repeated input names give repeated rows. No transaction is
    ''' begun, and _Transaction stays Nothing.
    ''' </summary>
    Public Function GetTallyHeadsNotInAccounts(ByVal accountHeads As List(Of FAAccountHeadDto), Optional SearchVal As String = "")
        Dim _AppSettings As New AppSettings()
        Dim _DataTable As New DataTable
        Dim oleconn As New OleDbConnection, _Transaction As OleDb.OleDbTransaction
        Dim olecmd As New OleDbCommand(), strcmd As String = ""
        Dim _dr As DataRow
        Dim _DtTallyAccounts As New DataTable
        Dim _isExists As Integer
        Try
            oleconn.ConnectionString = _AppSettings.GetConnectionString
            oleconn.Open()
            olecmd.Connection = oleconn

            _DtTallyAccounts.Columns.Add("TALLY_DESC")
            _DtTallyAccounts.Clear()
            For Each _accmap As FAAccountHeadDto In accountHeads
                strcmd = "Select count(*) from acc_accounts where CACC_DESC=? "
                strcmd &= "and mh_code = ?"
                olecmd.CommandText = strcmd
                olecmd.Parameters.Clear()
                olecmd.Parameters.AddWithValue("CACC_DESC", _accmap.AccountName)
                olecmd.Parameters.AddWithValue("MH_CODE", If(_accmap.mhcode, ""))
                _isExists = olecmd.ExecuteScalar()
                If _isExists = 0 Then
                    _dr = _DtTallyAccounts.NewRow
                    ' Names are quote-doubled the same way as TALLY_DESC in ImportTallyHeads, so
                    ' both tables hold names in the same form.
                    _dr.Item("TALLY_DESC") = _accmap.AccountName.Replace("'", "''")
                    _DtTallyAccounts.Rows.Add(_dr)
                End If
            Next

            Return _DtTallyAccounts
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " " & "Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex)
            ' Because _Transaction is never assigned in this method, this rollback does not run.
            If oleconn.State = ConnectionState.Open AndAlso _Transaction IsNot Nothing Then
                _Transaction.Rollback()
            End If
            If ex.Message.IndexOf("ORA-") >= 0 Then
                Throw
            Else
                Throw New Exception("INVALID", ex)
            End If
        Finally
            olecmd.Dispose()
            oleconn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Saves one head. A non-empty AccountCode renames the row with that code and mh_code, and
    ''' anything else inserts a new row with the next code. It returns True after commit and False
    ''' on any exception.
    ''' </summary>
    Public Function SaveTallyAccountHeads(ByVal _FAAccountMappingDto As FAAccountHeadDto) As Boolean
        Dim _AppSettings As New AppSettings
        Dim _dt As New DataTable
        Dim _oleconn As New OleDbConnection
        Dim _olecmd As New OleDbCommand
        Dim _tr As OleDb.OleDbTransaction
        Dim strcmd As String = ""
        Dim nacc_code As Integer
        Try
            _oleconn.ConnectionString = _AppSettings.GetConnectionString
            _oleconn.Open()
            _olecmd.Connection = _oleconn
            _tr = _oleconn.BeginTransaction()
            _olecmd.Transaction = _tr

            ' The lock and the max+1 read run in both branches, though only the insert uses
            ' nacc_code.
            _olecmd.CommandText = "LOCK TABLE ACC_ACCOUNTS IN EXCLUSIVE MODE"
            _olecmd.ExecuteNonQuery()
            strcmd = "SELECT NVL(MAX(NACC_CODE), 0) + 1 FROM ACC_ACCOUNTS "

            _olecmd.CommandText = strcmd
            nacc_code = _olecmd.ExecuteScalar()
            ' In VB, Nothing = "" is True, so a Nothing AccountCode also takes the insert branch.
            If _FAAccountMappingDto.AccountCode <> "" Then
                strcmd = "UPDATE ACC_ACCOUNTS SET CACC_DESC = ? WHERE NACC_CODE = ? and MH_CODE =? "
                _olecmd.CommandText = strcmd
                _olecmd.Parameters.Clear()
                _olecmd.Parameters.AddWithValue("CACC_DESC", If(_FAAccountMappingDto.AccountName, ""))
                ' ExecuteNonQuery's row count is ignored. An AccountCode and mh_code pair that
                ' matches no row changes nothing and the method still returns True.
                _olecmd.Parameters.AddWithValue("NACC_CODE", _FAAccountMappingDto.AccountCode)
                _olecmd.Parameters.AddWithValue("MH_CODE", If(_FAAccountMappingDto.mhcode, ""))
                _olecmd.ExecuteNonQuery()
            Else
                strcmd = " insert into acc_accounts (NACC_CODE, CACC_DESC, NACC_ACTIVE,MH_CODE) "
                strcmd &= "values(" & nacc_code & ",?,1,?) "
                _olecmd.CommandText = strcmd
                _olecmd.Parameters.Clear()
                _olecmd.Parameters.AddWithValue("CACC_DESC", _FAAccountMappingDto.AccountName)
                _olecmd.Parameters.AddWithValue("MH_CODE", If(_FAAccountMappingDto.mhcode, ""))
                _olecmd.ExecuteNonQuery()
            End If

            _tr.Commit()
            _oleconn.Close()
            Return True
        Catch ex As Exception
            ' The exception is logged with a fixed prefix and swallowed, so callers see only
            ' False.
            _AppSettings.SaveTextToFile("FAInterfaceDAL SaveBankMapping:" & ex.Message)
            Return False
        Finally
            _olecmd.Dispose()
            _oleconn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Compares descriptions case-insensitively by applying UPPER to both sides, so "cash" matches
    ''' "CASH" in the same mh_code. No row makes ExecuteScalar return Nothing, and Nothing &lt;&gt;
    ''' "" is False, so the result is False. Errors also return False, so callers cannot tell a
    ''' failure from a missing account.
    ''' </summary>
    Public Function CheckTallyAccountExistance(ByVal _FAAccountMappingDto As FAAccountHeadDto) As Boolean
        Dim _AppSettings As New AppSettings
        Dim _dt As New DataTable
        Dim _oleconn As New OleDbConnection
        Dim _olecmd As New OleDbCommand
        Dim _tr As OleDb.OleDbTransaction
        Dim strcmd As String = ""
        Dim strResult As String
        Try
            _oleconn.ConnectionString = _AppSettings.GetConnectionString
            _oleconn.Open()
            _olecmd.Connection = _oleconn
            _tr = _oleconn.BeginTransaction()
            _olecmd.Transaction = _tr

            strcmd = "SELECT CACC_DESC FROM ACC_ACCOUNTS WHERE UPPER(CACC_DESC) = UPPER(?) "
            strcmd &= "and MH_CODE=?"
            _olecmd.CommandText = strcmd
            _olecmd.Parameters.Clear()
            _olecmd.Parameters.AddWithValue("CACC_DESC", If(_FAAccountMappingDto.AccountName, ""))
            _olecmd.Parameters.AddWithValue("MH_CODE", If(_FAAccountMappingDto.mhcode, ""))
            strResult = _olecmd.ExecuteScalar()
            If strResult <> "" Then
                Return True

            End If

            Return False
        Catch ex As Exception
            _AppSettings.SaveTextToFile("FAInterfaceDAL SaveBankMapping:" & ex.Message)
            Return False
        Finally
            _olecmd.Dispose()
            _oleconn.Dispose()
        End Try
    End Function
End Class
