' Reads and maintains product categories (PROCATEGORY) and bill heads (DISBILLHEADMAST), where
' each head is linked to categories through DISBILLHEADDETL. Every public method sets the shared
' connection's string, opens it, points the shared command at it, runs its SQL and disposes both
' command and connection in Finally. The three write methods run all their statements in one
' transaction on the shared _oleDbTrans field, commit it, and roll it back on error. Failures
' never reach the caller: each catch block writes the method name, message and current request URL
' through _appSetting.SaveTextToFile, then returns Nothing, False or 0.
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core
Public Class IPHeadDAL
    ''' <summary>
    ''' Supplies the connection string at the start of each method and the log writer used in each
    ''' catch block.
    ''' </summary>
    Private _appSetting As New AppSettings
    ''' <summary>
    ''' The connection and command are shared by all methods and are disposed in every Finally
    ''' block.
    ''' </summary>
    Private _sqlCon As New OleDbConnection
    Private _oleDbCommand As New OleDbCommand
    Private _genFunction As New ClassDbFunctions
    ''' <summary>
    ''' Set only by the three write methods; their catch blocks check its Connection, which is no
    ''' longer set once the transaction has committed or rolled back.
    ''' </summary>
    Dim _oleDbTrans As OleDbTransaction
    Dim _dt As New DataTable
    ''' <summary>
    ''' Holds the SQL text for checkmultipleheadername only; the other methods use a local sqlstr.
    ''' </summary>
    Dim ssql As String = ""
    ''' <summary>
    ''' Maps Nothing to DBNull.Value so an unset DTO property is sent as SQL NULL; an OleDb
    ''' parameter whose value is Nothing is not sent as NULL. Any other string passes through
    ''' unchanged.
    ''' </summary>
    Private Function DbValue(ByVal value As String) As Object
        If value Is Nothing Then
            Return DBNull.Value
        End If
        Return value
    End Function
    ''' <summary>
    ''' Returns every PROCATEGORY row with code, description, alias and display order, sorted by
    ''' PCN_ORDER ascending, or Nothing after logging a failure.
    ''' </summary>
    Public Function getfixedhead() As DataTable
        Dim sqlstr As String = ""
        Dim dt As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _oleDbCommand.Connection = _sqlCon
            sqlstr = "  SELECT ""PROCATEGORY"".""PC_CODE"", "
            sqlstr = sqlstr & "         ""PROCATEGORY"".""PCC_DESC"", "
            sqlstr = sqlstr & "         ""PROCATEGORY"".""PCC_ALIAS"", "
            sqlstr = sqlstr & "         ""PROCATEGORY"".""PCN_ORDER"" "
            sqlstr = sqlstr & "    FROM ""PROCATEGORY"" "
            sqlstr = sqlstr & "ORDER BY ""PROCATEGORY"".""PCN_ORDER"" ASC "
            _oleDbCommand.CommandText = sqlstr
            ' The command is shared, so parameters left over from an earlier call are cleared even
            ' though this query takes none.
            _oleDbCommand.Parameters.Clear()
            Using dataReader = _oleDbCommand.ExecuteReader()
                dt.Load(dataReader)
            End Using
            Return dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " ," & " Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _oleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Writes each entry's PCN_ORDER onto the PROCATEGORY row with the same PC_CODE, all in one
    ''' transaction, so either every order changes or none does. An empty list commits nothing and
    ''' returns True, and an entry whose code matches no row updates zero rows without raising an
    ''' error.
    ''' </summary>
    Public Function getsavefixedhead(ByVal listfixed As List(Of Core.FixedHeadDTO)) As Boolean
        Dim result As Boolean = False
        Dim sqlstr As String = ""
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _oleDbCommand.Connection = _sqlCon
            ' OleDb requires the command's Transaction to match the connection's pending
            ' transaction, so both steps must stay together before any command runs.
            _oleDbTrans = _sqlCon.BeginTransaction
            _oleDbCommand.Transaction = _oleDbTrans
            For Each obj In listfixed
                With obj
                    ' Placeholders are positional: OleDb binds parameters in the order they are
                    ' added, so the order value must be added before the code.
                    sqlstr = " UPDATE ""PROCATEGORY"" SET ""PCN_ORDER"" = ? WHERE ""PC_CODE"" = ?   "
                    _oleDbCommand.CommandText = sqlstr
                    _oleDbCommand.Parameters.Clear()
                    _oleDbCommand.Parameters.AddWithValue("?", DbValue(.PCN_ORDER))
                    _oleDbCommand.Parameters.AddWithValue("?", DbValue(.PC_CODE))
                    result = _oleDbCommand.ExecuteNonQuery()
                End With
            Next
            _oleDbTrans.Commit()
            _sqlCon.Close()

            Return True
        Catch ex As Exception
            ' Rolls back only a transaction that was begun and has not yet completed, so a failure
            ' after Commit, for example in Close, does not try to roll back again.
            If _oleDbTrans IsNot Nothing AndAlso _oleDbTrans.Connection IsNot Nothing Then _oleDbTrans.Rollback()
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " ," & " Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            _oleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists all bill heads with their status shown as text: DECODE turns 'Y' into 'Active' and any
    ''' other value, NULL included, into 'Inactive'. Rows sort by hd_order, then by INITCAP of the
    ''' name, so names that differ only in letter case sort side by side.
    ''' </summary>
    Public Function getheader() As DataTable
        Dim sqlstr As String = ""
        Dim dt As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _oleDbCommand.Connection = _sqlCon
            sqlstr = " select hd_code, hd_name, hd_order,hd_eddate,decode(hd_status,'Y','Active','Inactive')hd_status from disbillheadmast order by  hd_order,INITCAP(hd_name)  asc "
            _oleDbCommand.CommandText = sqlstr
            _oleDbCommand.Parameters.Clear()
            Using dataReader = _oleDbCommand.ExecuteReader()
                dt.Load(dataReader)
            End Using
            Return dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " ," & " Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _oleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns active categories only; NVL treats a NULL status as 'N', so such rows are left out.
    ''' A blank or whitespace-only search lists them all by description. Otherwise the untrimmed
    ''' input is uppercased, single quotes are doubled, and the result is matched as a substring of
    ''' PCC_DESC as stored. If searchval is Nothing, Trim raises an error and the method returns
    ''' Nothing.
    ''' </summary>
    Public Function getprocategory(ByVal searchval As String) As DataTable
        Dim sqlstr As String = ""
        Dim dt As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _oleDbCommand.Connection = _sqlCon
            ' Oracle assigns rownum before ORDER BY is applied, so Slno follows fetch order rather
            ' than the sorted position.
            sqlstr = "  SELECT  rownum Slno, PROCATEGORY.PC_CODE,PROCATEGORY.PCC_DESC  FROM PROCATEGORY     where  nvl(PROCATEGORY.PCC_STATUS,'N') = 'Y'  "
            If (searchval.Trim <> "") Then
                sqlstr = sqlstr & " and PROCATEGORY.PCC_DESC like '%" & searchval.ToUpper.Replace("'", "''") & "%'"
                ' Sorts by where the text first occurs, so earlier matches come first: for "oil",
                ' "OIL SEEDS" (position 1) comes before "CRUDE OIL" (position 7). A search of "
                ' oil " is matched as '% OIL %', keeping its spaces.
                sqlstr = sqlstr & " ORDER BY instr(PROCATEGORY.PCC_DESC,'" & searchval.ToUpper.Replace("'", "''") & "'),PROCATEGORY.PCC_DESC   "
            Else
                sqlstr = sqlstr & " ORDER BY PROCATEGORY.PCC_DESC   "
            End If

            _oleDbCommand.CommandText = sqlstr
            _oleDbCommand.Parameters.Clear()
            Using dataReader = _oleDbCommand.ExecuteReader()
                dt.Load(dataReader)
            End Using
            Return dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " ," & " Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _oleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Inserts one head row, then one DISBILLHEADDETL row per list entry, all in a single
    ''' transaction, and returns True after commit. Each detail row takes HD_CODE from its own list
    ''' entry rather than from procategory, so callers must fill HD_CODE on every entry.
    ''' </summary>
    Public Function saveprocategoryhead(ByVal procategory As ProcategoryheadDto, ByVal prolist As List(Of ProcategoryheadDto)) As Boolean
        Dim result As Boolean = False
        Dim copy As Integer = 0
        Dim sqlstr As String = ""
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _oleDbCommand.Connection = _sqlCon
            _oleDbTrans = _sqlCon.BeginTransaction
            _oleDbCommand.Transaction = _oleDbTrans

            With procategory
                sqlstr = " INSERT INTO ""DISBILLHEADMAST"" ( ""HD_CODE"", "
                sqlstr = sqlstr & " ""HD_NAME"", "
                sqlstr = sqlstr & "  ""HD_ORDER"",  "
                sqlstr = sqlstr & "  ""HD_EDDATE"",  "
                sqlstr = sqlstr & "  ""HD_STATUS"" ) VALUES "
                sqlstr = sqlstr & "   ( ?, "
                sqlstr = sqlstr & "    ?, "
                sqlstr = sqlstr & "     ?, "
                sqlstr = sqlstr & "      ?, "
                sqlstr = sqlstr & "       ? ) "
                _oleDbCommand.CommandText = sqlstr
                _oleDbCommand.Parameters.Clear()
                _oleDbCommand.Parameters.AddWithValue("?", DbValue(.HD_CODE))
                _oleDbCommand.Parameters.AddWithValue("?", DbValue(.HD_NAME))
                _oleDbCommand.Parameters.AddWithValue("?", DbValue(.HD_ORDER))
                _oleDbCommand.Parameters.AddWithValue("?", DbValue(.HD_EDDATE))
                _oleDbCommand.Parameters.AddWithValue("?", DbValue(.HD_STATUS))
                ' copy keeps the head insert's row count; the detail loop below inserts only when
                ' it is exactly 1.
                copy = _oleDbCommand.ExecuteNonQuery()
            End With


            For Each obj In prolist
                With obj
                    If copy = 1 Then
                        sqlstr = " INSERT INTO ""DISBILLHEADDETL"" ( ""HD_CODE"", "
                        sqlstr = sqlstr & " ""PC_CODE"" ) VALUES "
                        sqlstr = sqlstr & "  ( ?,  "
                        sqlstr = sqlstr & "  ? ) "
                        _oleDbCommand.CommandText = sqlstr
                        _oleDbCommand.Parameters.Clear()
                        _oleDbCommand.Parameters.AddWithValue("?", DbValue(.HD_CODE))
                        _oleDbCommand.Parameters.AddWithValue("?", DbValue(.PC_CODE))
                        _oleDbCommand.ExecuteNonQuery()
                    End If

                End With
            Next
            ' An empty prolist still commits, leaving the head with no linked categories.
            _oleDbTrans.Commit()
            _sqlCon.Close()

            Return True
        Catch ex As Exception
            If _oleDbTrans IsNot Nothing AndAlso _oleDbTrans.Connection IsNot Nothing Then _oleDbTrans.Rollback()
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " ," & " Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            _oleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Builds the next head code for the first character of hdcode. It finds the highest existing
    ''' code with that first character, takes characters 2 to 4, adds one, left-pads the result to
    ''' three digits and puts the prefix in front. For example, prefix 'H' with a maximum of 'H007'
    ''' gives 7 + 1 = 8, so the result is 'H008'. With no matching rows, NVL supplies '0000', which
    ''' gives 'H001'.
    ''' </summary>
    Public Function gethdcode(ByVal hdcode As String) As String
        Dim sqlstr As String = ""
        Dim gnumber As String = ""
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _oleDbCommand.Connection = _sqlCon

            ' MAX compares codes as strings, which matches numeric order only while every code has
            ' exactly three digits after the prefix; LPAD always returns exactly three characters.
            sqlstr = " SELECT ? || LPAD ( To_Char ( To_Number ( SubStr ( NVL ( Max ( hd_Code ) , '0000' ) , 2 , 3 ) ) + 1 ) , 3 , '0' )  hdcode FROM DISBILLHEADMAST WHERE SubStr ( hd_Code , 1 , 1 ) =?  "
            _oleDbCommand.CommandText = sqlstr
            _oleDbCommand.Parameters.Clear()
            ' The same one-character prefix fills both placeholders: first the prefix in the
            ' result, then the WHERE filter. An empty hdcode makes Substring raise an error, so
            ' the method returns Nothing.
            _oleDbCommand.Parameters.AddWithValue("?", hdcode.Substring(0, 1))
            _oleDbCommand.Parameters.AddWithValue("?", hdcode.Substring(0, 1))
            gnumber = _oleDbCommand.ExecuteScalar

            Return gnumber
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " ," & " Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _oleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the categories linked to one head, joining the head, detail and category tables. A
    ''' head with no detail rows yields an empty table. PC_CODE appears twice, the second copy under
    ''' the alias oldpccode.
    ''' </summary>
    Public Function getdetl(ByVal hdcode As String) As DataTable
        Dim sqlstr As String = ""
        Dim dt As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _oleDbCommand.Connection = _sqlCon

            sqlstr = " select rownum Slno, disbillheadmast.hd_code,disbillheadmast.hd_name, disbillheadmast.hd_order,disbillheadmast.hd_status, PROCATEGORY.PC_CODE,PROCATEGORY.PC_CODE oldpccode,"
            sqlstr = sqlstr & "PROCATEGORY.PCC_DESC  "
            sqlstr = sqlstr & "from disbillheadmast , PROCATEGORY,DISBILLHEADDETL  "
            sqlstr = sqlstr & "where DISBILLHEADMAST.HD_CODE = DISBILLHEADDETL.HD_CODE   "
            sqlstr = sqlstr & "and DISBILLHEADDETL.PC_CODE = PROCATEGORY.PC_CODE  "
            sqlstr = sqlstr & "and  DISBILLHEADMAST.HD_CODE =? "
            _oleDbCommand.CommandText = sqlstr
            _oleDbCommand.Parameters.Clear()
            _oleDbCommand.Parameters.AddWithValue("?", DbValue(hdcode))
            Using dataReader = _oleDbCommand.ExecuteReader()
                dt.Load(dataReader)
            End Using
            _sqlCon.Close()
            Return dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " ," & " Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _oleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Updates the head's order and status, then replaces all of its detail rows with prolist, in
    ''' one transaction. The header UPDATE matches only when code, name and oldorderno all agree
    ''' with the stored row. Its row count is overwritten and never checked, so the detail rows are
    ''' replaced even if no head row matched.
    ''' </summary>
    Public Function editheader(ByVal procategory As ProcategoryheadDto, ByVal prolist As List(Of ProcategoryheadDto)) As Boolean
        Dim result As Boolean = False
        Dim copy As Integer = 0
        Dim sqlstr As String = ""
        Dim pcode As String = ""
        Dim paddress As String = ""
        Dim pstr As String = ""
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _oleDbCommand.Connection = _sqlCon
            _oleDbTrans = _sqlCon.BeginTransaction
            _oleDbCommand.Transaction = _oleDbTrans


            With procategory
                sqlstr = " UPDATE ""DISBILLHEADMAST"" SET ""HD_ORDER"" = ?,""HD_STATUS"" = ? WHERE ""HD_CODE"" = ? AND ""HD_NAME"" = ? AND ""HD_ORDER"" = ?  "
                _oleDbCommand.CommandText = sqlstr
                _oleDbCommand.Parameters.Clear()
                ' The parameter order must follow the placeholders in the text: new order, status,
                ' code, name, old order.
                _oleDbCommand.Parameters.AddWithValue("?", DbValue(.HD_ORDER))
                _oleDbCommand.Parameters.AddWithValue("?", DbValue(.HD_STATUS))
                _oleDbCommand.Parameters.AddWithValue("?", DbValue(.HD_CODE))
                _oleDbCommand.Parameters.AddWithValue("?", DbValue(.HD_NAME))
                _oleDbCommand.Parameters.AddWithValue("?", DbValue(.oldorderno))
                copy = _oleDbCommand.ExecuteNonQuery()

                ' Deletes by procategory.HD_CODE, while the inserts below use each entry's own
                ' HD_CODE.
                sqlstr = " DELETE FROM ""DISBILLHEADDETL"" WHERE ""HD_CODE"" = ?  "
                _oleDbCommand.CommandText = sqlstr
                _oleDbCommand.Parameters.Clear()
                _oleDbCommand.Parameters.AddWithValue("?", DbValue(.HD_CODE))
                copy = _oleDbCommand.ExecuteNonQuery()
            End With
            ' An empty prolist leaves the head with no linked categories after commit.
            For Each obj In prolist
                With obj
                    sqlstr = " INSERT INTO ""DISBILLHEADDETL"" ( ""HD_CODE"", ""PC_CODE"" ) VALUES ( ?, ? ) "
                    _oleDbCommand.CommandText = sqlstr
                    _oleDbCommand.Parameters.Clear()
                    _oleDbCommand.Parameters.AddWithValue("?", DbValue(.HD_CODE))
                    _oleDbCommand.Parameters.AddWithValue("?", DbValue(.PC_CODE))
                    copy = _oleDbCommand.ExecuteNonQuery()
                End With
            Next

            _oleDbTrans.Commit()
            _sqlCon.Close()

            Return True
        Catch ex As Exception
            If _oleDbTrans IsNot Nothing AndAlso _oleDbTrans.Connection IsNot Nothing Then _oleDbTrans.Rollback()
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " ," & " Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            _oleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Counts heads whose trimmed name equals the trimmed argument; the match is exact and
    ''' case-sensitive. A Nothing argument becomes NULL, which never compares equal, so the count is
    ''' 0. A failure also returns 0, the same value as no match.
    ''' </summary>
    Public Function checkmultipleheadername(ByVal headname As String) As Integer
        Dim result As Integer = 0
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _oleDbCommand.Connection = _sqlCon
            ssql = " select count ( *) from DISBILLHEADMAST where trim ( DISBILLHEADMAST.HD_NAME ) =trim ( ? )  "
            _oleDbCommand.CommandText = ssql
            _oleDbCommand.Parameters.Clear()
            _oleDbCommand.Parameters.AddWithValue("?", DbValue(headname))
            ' ExecuteScalar returns the count as an Object, which is converted implicitly to
            ' Integer.
            result = _oleDbCommand.ExecuteScalar
            Return result
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " ," & " Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return 0
        Finally
            _oleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the pc_code rows where the category is already linked to an active head ('Y'),
    ''' leaving out the head given in hdcode. An empty table means no other active head uses the
    ''' category.
    ''' </summary>
    Public Function checkcategory(ByVal hdcode As String, ByVal pccode As String) As DataTable
        Dim sqlstr As String = ""
        Dim dt As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _oleDbCommand.Connection = _sqlCon
            ' Parameters are cleared before the SQL is built, because they are added while the
            ' text is assembled.
            _oleDbCommand.Parameters.Clear()


            sqlstr = "   SELECT DISBILLHEADDETL.pc_code "
            sqlstr = sqlstr & "  FROM DISBILLHEADDETL, DISBILLHEADMAST "
            sqlstr = sqlstr & " WHERE     DISBILLHEADMAST.HD_CODE = DISBILLHEADDETL.HD_CODE "
            sqlstr = sqlstr & "       AND DISBILLHEADMAST.hd_status = 'Y' "
            ' In VB, Nothing equals "", so a Nothing hdcode also skips this filter, leaving
            ' pc_code as the only placeholder. When the filter is present, its parameter is added
            ' first because its placeholder comes first in the text.
            If (hdcode <> "") Then
                sqlstr = sqlstr & "       AND DISBILLHEADMAST.hd_code <> ? "
                _oleDbCommand.Parameters.AddWithValue("?", hdcode)
            End If
            sqlstr = sqlstr & "       AND DISBILLHEADDETL.pc_code = ? "
            _oleDbCommand.Parameters.AddWithValue("?", DbValue(pccode))
            _oleDbCommand.CommandText = sqlstr
            Using dataReader = _oleDbCommand.ExecuteReader()
                dt.Load(dataReader)
            End Using
            _sqlCon.Close()
            Return dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " ," & " Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _oleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

End Class
