' Stands in for: the part of the OleDb/OracleClient providers that talks to the Oracle server.
' Shared by the stand-ins in this folder: connection strings, bind values and result values
' between the code's Oracle-shaped expectations and Npgsql (PostgreSQL).
Imports System.Collections.Concurrent
Imports System.Data.Common
Imports System.Globalization
Imports Npgsql
Imports NpgsqlTypes

Namespace Global.OracleStandIn

    Friend Module PgBridge

        ''' <summary>
        ''' An Npgsql connection string passes as it is. An OleDb/OracleClient one (it has Provider or
        ''' Data Source) loses Provider and keeps what maps: Data Source host[:port][/database],
        ''' User Id, Password. A provider other than Oracle's sets unsupported.
        ''' </summary>
        Public Function MapConnectionString(text As String, ByRef unsupported As String) As String
            unsupported = Nothing
            If String.IsNullOrWhiteSpace(text) Then Return ""
            Dim b As New DbConnectionStringBuilder() With {.ConnectionString = text}
            If Not b.ContainsKey("Provider") AndAlso Not b.ContainsKey("Data Source") Then Return text
            Dim provider = If(b.ContainsKey("Provider"), CStr(b("Provider")), "")
            If provider <> "" AndAlso provider.IndexOf("ora", StringComparison.OrdinalIgnoreCase) < 0 Then
                unsupported = "The OLE DB provider '" & provider & "' is not available here; only Oracle's, which runs on PostgreSQL."
                Return ""
            End If
            Dim pg As New NpgsqlConnectionStringBuilder()
            If b.ContainsKey("Data Source") Then
                Dim ds = CStr(b("Data Source")).Trim().TrimStart("/"c)
                Dim slash = ds.IndexOf("/"c)
                If slash >= 0 Then
                    pg.Database = ds.Substring(slash + 1)
                    ds = ds.Substring(0, slash)
                End If
                Dim colon = ds.IndexOf(":"c)
                If colon >= 0 Then
                    pg.Port = Integer.Parse(ds.Substring(colon + 1), CultureInfo.InvariantCulture)
                    ds = ds.Substring(0, colon)
                End If
                pg.Host = ds
            End If
            If b.ContainsKey("User Id") Then pg.Username = CStr(b("User Id"))
            If b.ContainsKey("Password") Then pg.Password = CStr(b("Password"))
            Return pg.ConnectionString
        End Function

        ''' <summary>
        ''' A bind value as PostgreSQL should see it. Strings and numbers go as text of unknown type,
        ''' so that PostgreSQL types them from where they stand, as it does a literal (Oracle converts
        ''' '5' and 5 alike). "" goes as NULL, as Oracle stores it. Dates go as timestamps to the second; a string
        ''' bound as a date is read as a date first, as the providers do.
        ''' </summary>
        Public Function ToPg(value As Object, isDate As Boolean) As NpgsqlParameter
            Dim p As New NpgsqlParameter()
            If isDate AndAlso TypeOf value Is String AndAlso CStr(value) <> "" Then value = Convert.ToDateTime(value, CultureInfo.CurrentCulture)
            If value Is Nothing OrElse TypeOf value Is DBNull OrElse (TypeOf value Is String AndAlso CStr(value) = "") Then
                p.NpgsqlDbType = NpgsqlDbType.Unknown
                p.Value = DBNull.Value
            ElseIf TypeOf value Is DateTime Then
                p.NpgsqlDbType = NpgsqlDbType.Timestamp
                Dim d = CDate(value)
                p.Value = DateTime.SpecifyKind(d.AddTicks(-(d.Ticks Mod TimeSpan.TicksPerSecond)), DateTimeKind.Unspecified)   ' Oracle's DATE keeps whole seconds
            ElseIf TypeOf value Is Byte() Then
                p.NpgsqlDbType = NpgsqlDbType.Bytea
                p.Value = value
            Else
                If TypeOf value Is [Enum] Then value = Convert.ToInt64(value, CultureInfo.InvariantCulture)
                p.NpgsqlDbType = NpgsqlDbType.Unknown
                p.Value = Convert.ToString(value, CultureInfo.InvariantCulture)
            End If
            Return p
        End Function

        ''' <summary>Oracle's NUMBER comes back as Decimal, whatever PostgreSQL's numeric type.</summary>
        Public Function FromPg(value As Object) As Object
            If TypeOf value Is Integer OrElse TypeOf value Is Long OrElse TypeOf value Is Short Then Return Convert.ToDecimal(value, CultureInfo.InvariantCulture)
            If TypeOf value Is Double OrElse TypeOf value Is Single Then
                Dim d = Convert.ToDouble(value, CultureInfo.InvariantCulture)
                If Not Double.IsNaN(d) AndAlso Not Double.IsInfinity(d) AndAlso Math.Abs(d) < 7.9E+28 Then Return Convert.ToDecimal(d)
            End If
            Return value
        End Function

        Public Function FromPgType(t As Type) As Type
            If t Is GetType(Integer) OrElse t Is GetType(Long) OrElse t Is GetType(Short) OrElse t Is GetType(Double) OrElse t Is GetType(Single) Then Return GetType(Decimal)
            Return t
        End Function

        Private ReadOnly Verbs As New ConcurrentDictionary(Of String, String)
        Private ReadOnly Columns As New ConcurrentDictionary(Of String, Boolean)

        ''' <summary>Whether a table on the search path has the column (the catalog, as Oracle reads it).</summary>
        Public Function HasColumn(conn As NpgsqlConnection, table As String, column As String) As Boolean
            If table = "" Then Return False
            Dim key = conn.ConnectionString & "|" & table.ToLowerInvariant() & "|" & column.ToLowerInvariant()
            Dim found As Boolean
            If Columns.TryGetValue(key, found) Then Return found
            Using cmd As New NpgsqlCommand("SELECT count(*) FROM pg_attribute a JOIN pg_class c ON c.oid = a.attrelid " &
                                           "WHERE c.relname = $1 AND a.attname = $2 AND a.attnum > 0 AND NOT a.attisdropped AND pg_table_is_visible(c.oid)", conn)
                cmd.Parameters.Add(New NpgsqlParameter() With {.NpgsqlDbType = NpgsqlDbType.Text, .Value = table.ToLowerInvariant()})
                cmd.Parameters.Add(New NpgsqlParameter() With {.NpgsqlDbType = NpgsqlDbType.Text, .Value = column.ToLowerInvariant()})
                found = CLng(cmd.ExecuteScalar()) > 0
            End Using
            Columns(key) = found
            Return found
        End Function

        ''' <summary>CALL for a procedure, SELECT for a function (Oracle calls both the same way).</summary>
        Public Function CallVerb(conn As NpgsqlConnection, name As String) As String
            Dim key = conn.ConnectionString & "|" & name
            Dim verb As String = Nothing
            If Verbs.TryGetValue(key, verb) Then Return verb
            Dim parts = name.Split("."c).Select(Function(x) If(x.StartsWith(""""), x.Trim(""""c), x.ToLowerInvariant())).ToArray()
            Using cmd As New NpgsqlCommand("SELECT p.prokind FROM pg_proc p JOIN pg_namespace n ON n.oid = p.pronamespace " &
                                           "WHERE p.proname = $1 AND (($2 = '' AND pg_function_is_visible(p.oid)) OR n.nspname = $2) LIMIT 1", conn)
                cmd.Parameters.Add(New NpgsqlParameter() With {.NpgsqlDbType = NpgsqlDbType.Text, .Value = parts(parts.Length - 1)})
                cmd.Parameters.Add(New NpgsqlParameter() With {.NpgsqlDbType = NpgsqlDbType.Text, .Value = If(parts.Length > 1, parts(parts.Length - 2), "")})
                Dim kind = cmd.ExecuteScalar()
                If kind Is Nothing Then Return "CALL"   ' not there: CALL's error names it
                verb = If(CStr(kind) = "p", "CALL", "SELECT")
            End Using
            Verbs(key) = verb
            Return verb
        End Function

    End Module

End Namespace
