' Stores, checks and reads signature records in a table whose name is the clinical-user prefix
' from AppSettings followed by "signature". Each public method opens its own OleDb connection from
' AppSettings. SaveSignature and ChangePassword run inside a transaction that commits on success
' and rolls back in the catch. Both load the table into a DataTable, edit one row and let an
' OleDbDataAdapter send it back through a hand-built command. Both call ValidateUser before
' changing an existing record, so a wrong password aborts the write. Every failure is logged with
' the method name and request URL, then rethrown.
Imports Cylaza.Sysatro.CAS.Core
Public Class SignatureDAL
    ''' <summary>
    ''' Table-name prefix, reassigned from AppSettings.GetClinicalUser at the start of each public
    ''' method, so it holds the value from the latest call on this instance.
    ''' </summary>
    Dim sClinicalUser As String
    ''' <summary>
    ''' Replaces SIG and US_CODE on the row for DOCODE, or inserts a new row when none exists. It
    ''' returns True after commit; any failure rolls back and throws, so False is never returned.
    ''' </summary>
    Public Function SaveSignature(ByVal _SigDTO As SignatureDto) As Boolean
        Dim objAppsettings As New AppSettings
        Dim _dataAdapter As Data.OleDb.OleDbDataAdapter
        Dim _Transact As OleDb.OleDbTransaction
        Dim objConnection As New OleDb.OleDbConnection
        Dim objCommand As New OleDb.OleDbCommand
        _dataAdapter = New Data.OleDb.OleDbDataAdapter
        Dim strSql As String = ""
        Dim objClsDbFunctions As New ClassDbFunctions
        Try
            sClinicalUser = objAppsettings.GetClinicalUser
            objConnection.ConnectionString = objAppsettings.GetConnectionString
            objCommand.Connection = objConnection
            objConnection.Open()
            ' The transaction is attached to the command before anything executes, because ADO.NET
            ' rejects commands on a connection with a pending transaction unless they carry it.
            _Transact = objConnection.BeginTransaction
            objCommand.Transaction = _Transact
            strSql = "Select * from " & sClinicalUser & "signature "

            ' The whole table is loaded so the adapter has a row it can mark Modified or Added;
            ' Update sends only rows whose state changed.
            Dim _dttable As New Data.DataTable("dtSignature")
            objCommand.CommandText = strSql
            Using _Oledr As OleDb.OleDbDataReader = objCommand.ExecuteReader()
                _dttable.Load(_Oledr)
            End Using
            ' The count picks the update or the insert path. Doubling single quotes keeps DOCODE
            ' inside the SQL literal, e.g. O'K becomes 'O''K'.
            strSql = "SELECT count(*)  FROM " & sClinicalUser & " signature WHERE DO_CODE ='" & Replace(_SigDTO.DOCODE, "'", "''") & "'"
            objCommand.CommandText = strSql
            Dim nCount As Integer = CType(objCommand.ExecuteScalar(), Integer)
            If nCount > 0 Then
                Dim _dr As Data.DataRow
                ' ValidateUser throws on an unknown code or a wrong password, and that exception
                ' reaches the catch and rolls back. Its returned DTO is discarded.
                ValidateUser(_SigDTO.DOCODE, _SigDTO.Password)
                strSql = " Update " & sClinicalUser & "signature" & " SET  "
                ' OleDb placeholders are positional, so parameters must be added in the order of
                ' the ? marks: SIG, then US_CODE. EDDATE takes the database's sysdate.
                strSql = (strSql & " SIG=?,  US_CODE=?,  EDDATE=sysdate ") + " Where DO_CODE='" + Replace(_SigDTO.DOCODE, "'", "''") + "'"
                objCommand.CommandText = strSql
                ' SourceColumn lets the adapter fill each parameter from the edited row's current
                ' value during Update.
                objCommand.Parameters.Add(New OleDb.OleDbParameter("SIG", OleDb.OleDbType.Binary, Integer.MaxValue, "SIG"))
                objCommand.Parameters.Add(New OleDb.OleDbParameter("US_CODE", OleDb.OleDbType.Char, 4, "US_CODE"))
                _dataAdapter.UpdateCommand = objCommand
                ' Filters the loaded rows by the same quoted code and takes the first match.
                _dr = _dttable.Select("DO_CODE='" & Replace(_SigDTO.DOCODE, "'", "''") & "'", "").FirstOrDefault
                With _dr
                    .Item("SIG") = _SigDTO.Signatute
                    .Item("US_CODE") = _SigDTO.UserCode
                End With
                ' Only the edited row is Modified, so the adapter runs UpdateCommand once, for
                ' that row.
                _dataAdapter.Update(_dttable)
            Else

                strSql = "INSERT INTO " & sClinicalUser & "signature "
                strSql = strSql & "(DO_CODE, SIG ,US_CODE ,EDDATE ,SIG_PASS ,DSC_MHCODE  ) "
                strSql = strSql + " VALUES(?, ? ,? ,sysdate ,? ,? )"
                objCommand.CommandText = strSql
                ' Clearing leaves exactly the five parameters added below, in placeholder order:
                ' DO_CODE, SIG, US_CODE, SIG_PASS, DSC_MHCODE.
                objCommand.Parameters.Clear()
                objCommand.Parameters.Add(New OleDb.OleDbParameter("DO_CODE", OleDb.OleDbType.Char, 4, "DO_CODE"))
                objCommand.Parameters.Add(New OleDb.OleDbParameter("SIG", OleDb.OleDbType.Binary, Integer.MaxValue, "SIG"))
                objCommand.Parameters.Add(New OleDb.OleDbParameter("US_CODE", OleDb.OleDbType.Char, 4, "US_CODE"))
                objCommand.Parameters.Add(New OleDb.OleDbParameter("SIG_PASS", OleDb.OleDbType.VarChar, 10, "SIG_PASS"))
                objCommand.Parameters.Add(New OleDb.OleDbParameter("DSC_MHCODE", OleDb.OleDbType.Char, 2, "DSC_MHCODE"))
                _dataAdapter.InsertCommand = objCommand
                Dim _dr As Data.DataRow = _dttable.NewRow()

                With _dr
                    .Item("DO_CODE") = _SigDTO.DOCODE
                    .Item("SIG") = _SigDTO.Signatute
                    .Item("US_CODE") = _SigDTO.UserCode
                    ' The password is trimmed before ClassDbFunctions.EncriptPass encodes it.
                    ' DSC_MHCODE comes from the current web session's HoCode entry, so this path
                    ' needs an HTTP context.
                    .Item("SIG_PASS") = objClsDbFunctions.EncriptPass(Trim(_SigDTO.Password))
                    .Item("DSC_MHCODE") = Web.HttpContext.Current.Session("HoCode")
                End With

                ' Adding the row marks it Added, so Update runs InsertCommand for this row alone.
                _dttable.Rows.Add(_dr)
                _dataAdapter.Update(_dttable)
            End If
            _Transact.Commit()
            objConnection.Close()
            Return True
        Catch ex As Exception
            ' _Transact is still Nothing when the failure came before BeginTransaction, hence the
            ' check.
            If _Transact IsNot Nothing Then _Transact.Rollback()
            ' The log entry carries the class, method and request URL. The rethrown exception
            ' keeps only the message text.
            Call objAppsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name _
             & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message _
             & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception(ex.Message)
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Shifts each character code by ten: mode "E" adds, and any other mode subtracts. For example,
    ''' "AB" encodes to "KL" and "KL" decodes back to "AB"; an empty input returns an empty string.
    ''' </summary>
    Private Function Encript(ByVal sPassword As String,
   Optional ByVal sMode As String = "E") As String

        Dim intIter As Integer
        Dim strTmp As String

        strTmp = ""

        For intIter = 1 To Len(sPassword)
            If sMode = "E" Then
                strTmp = strTmp & Chr(Asc(Mid(sPassword, intIter, 1)) + 10)
            Else
                strTmp = strTmp & Chr(Asc(Mid(sPassword, intIter, 1)) - 10)
            End If
        Next intIter
        Return (strTmp)
    End Function
    ''' <summary>
    ''' Reads the row for DOCODE and returns it with the decoded password. It throws "Invalid User"
    ''' when no row exists and "Invalid Password" when the decoded value differs from Password.
    ''' </summary>
    Public Function ValidateUser(ByVal DOCODE As String, ByVal Password As String) As SignatureDto
        Dim objAppsettings As New AppSettings
        Dim objConnection As New OleDb.OleDbConnection
        Dim objCommand As New OleDb.OleDbCommand
        Dim _sigDTO As New SignatureDto
        Dim strSql As String = ""
        Try
            sClinicalUser = objAppsettings.GetClinicalUser
            objConnection.ConnectionString = objAppsettings.GetConnectionString
            objConnection.Open()
            objCommand.Connection = objConnection
            strSql = "SELECT DO_CODE, SIG, US_CODE, EDDATE, SIG_PASS, DSC_MHCODE   FROM " & sClinicalUser & " signature WHERE DO_CODE ='" & Replace(DOCODE, "'", "''") & "'"

            objCommand.CommandText = strSql
            Using drSignature As OleDb.OleDbDataReader = objCommand.ExecuteReader()
                If drSignature.HasRows Then
                    ' Every matching row is checked, and the DTO ends up holding the last row's
                    ' values.
                    Do While drSignature.Read()
                        _sigDTO.DOCODE = drSignature.GetString(0)
                        _sigDTO.UserCode = drSignature.GetString(2)
                        ' IIf evaluates both branches. A NULL SIG_PASS has empty text, so either
                        ' branch yields an empty string; a real value is trimmed and decoded with
                        ' Encript in mode "D".
                        _sigDTO.Password = IIf(drSignature.IsDBNull(4), "", Encript(drSignature.GetValue(4).ToString().Trim() & "", "D"))
                        ' The comparison ignores case but trims only the stored side. For example,
                        ' a stored "abc " matches an input of "ABC", while an input of "abc " does
                        ' not match.
                        If _sigDTO.Password.Trim().ToUpper <> Password.ToUpper Then
                            Throw New Exception("Invalid Password")
                        End If
                    Loop
                Else
                    Throw New Exception("Invalid User")
                End If
            End Using

            objConnection.Close()
            Return _sigDTO
        Catch ex As Exception
            Call objAppsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name _
             & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message _
             & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception(ex.Message)
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Checks OldPassword through ValidateUser, then rewrites US_CODE, EDDATE and SIG_PASS for
    ''' DOCODE inside a transaction. It returns True or throws.
    ''' </summary>
    Public Function ChangePassword(ByVal _SigDTO As SignatureDto) As Boolean
        Dim objAppsettings As New AppSettings
        Dim _dataAdapter As Data.OleDb.OleDbDataAdapter
        Dim _Transact As OleDb.OleDbTransaction
        Dim objConnection As New OleDb.OleDbConnection
        Dim objCommand As New OleDb.OleDbCommand
        _dataAdapter = New Data.OleDb.OleDbDataAdapter
        Dim strSql As String = ""
        Dim objClsDbFunctions As New ClassDbFunctions
        Try
            sClinicalUser = objAppsettings.GetClinicalUser
            objConnection.ConnectionString = objAppsettings.GetConnectionString
            objCommand.Connection = objConnection
            objConnection.Open()
            _Transact = objConnection.BeginTransaction
            objCommand.Transaction = _Transact

            strSql = "Select * from " & sClinicalUser & "signature "

            Dim _dttable As New Data.DataTable("dtSignature")
            objCommand.CommandText = strSql
            Using _Oledr As OleDb.OleDbDataReader = objCommand.ExecuteReader()
                _dttable.Load(_Oledr)
            End Using
            ' ValidateUser opens its own connection outside this transaction. A wrong old password
            ' or an unknown code throws there, and the catch rolls back.
            Dim _SigDtoTmp As SignatureDto = ValidateUser(_SigDTO.DOCODE, _SigDTO.OldPassword)

            ' An empty DOCODE on the returned DTO is treated as an unknown user.
            If Not String.IsNullOrEmpty(_SigDtoTmp.DOCODE) Then
                Dim _dr As Data.DataRow
                strSql = " Update " & sClinicalUser & "signature" & " SET  "
                ' The placeholder order, US_CODE then SIG_PASS, matches the order of the Add calls
                ' below.
                strSql = (strSql & "   US_CODE=?,  EDDATE=sysdate, SIG_PASS =? ") + " Where DO_CODE='" + Replace(_SigDTO.DOCODE, "'", "''") + "'"
                objCommand.CommandText = strSql
                objCommand.Parameters.Add(New OleDb.OleDbParameter("US_CODE", OleDb.OleDbType.Char, 4, "US_CODE"))
                objCommand.Parameters.Add(New OleDb.OleDbParameter("SIG_PASS", OleDb.OleDbType.VarChar, 10, "SIG_PASS"))

                _dataAdapter.UpdateCommand = objCommand
                _dr = _dttable.Select("DO_CODE='" & Replace(_SigDTO.DOCODE, "'", "''") & "'", "").FirstOrDefault

                With _dr
                    .Item("US_CODE") = _SigDTO.UserCode
                    ' The new password is trimmed and then encoded with EncriptPass, as on the
                    ' insert path.
                    .Item("SIG_PASS") = objClsDbFunctions.EncriptPass(Trim(_SigDTO.Password))
                End With
                _dataAdapter.Update(_dttable)
            Else
                Throw New Exception("Invalid User")
            End If
            _Transact.Commit()
            objConnection.Close()
            Return True
        Catch ex As Exception
            If _Transact IsNot Nothing Then _Transact.Rollback()
            Call objAppsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name _
             & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message _
             & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception(ex.Message)
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Returns a DataTable holding only the SIG column for rows matching docode; it is empty when
    ''' no row matches.
    ''' </summary>
    Public Function GetDoctorSignature(ByVal docode As String) As System.Data.DataTable
        Dim objAppsettings As New AppSettings
        Dim objConnection As New OleDb.OleDbConnection
        Dim objCommand As New OleDb.OleDbCommand
        Dim dt As New System.Data.DataTable
        Dim strSql As String = ""
        Try
            objConnection.ConnectionString = objAppsettings.GetConnectionString
            objConnection.Open()
            sClinicalUser = objAppsettings.GetClinicalUser
            objCommand.Connection = objConnection
            strSql = "Select SIG From " & sClinicalUser & "SIGNATURE where  do_code='" & Replace(docode, "'", "''") & "'"
            objCommand.CommandText = strSql
            Using dr As OleDb.OleDbDataReader = objCommand.ExecuteReader
                dt.Load(dr)
            End Using
            objConnection.Close()
            Return dt
        Catch ex As Exception
            Call objAppsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name _
                & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message _
                & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Unlike the other methods, this one wraps the original exception as InnerException
            ' under a fixed message.
            Throw New Exception("Failed to get SignatureDAL.", ex)
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function

End Class
