' Stands in for: what OleDbDataReader and OracleDataReader share. The rows are read from Npgsql
' at once, so that the connection is free for the next command while the code still reads (the
' providers allow that; Npgsql does not). Column names PostgreSQL folded to lower case come back
' in upper case as Oracle gives them; numbers come back as Decimal, as Oracle's NUMBER does.
Imports System.Data.Common
Imports Npgsql

Namespace Global.OracleStandIn

    Public MustInherit Class StandInDataReader
        Inherits DbDataReader

        Private NotInheritable Class Result
            Public Names() As String
            Public Types() As Type
            Public TypeNames() As String
            Public ReadOnly Rows As New List(Of Object())
        End Class

        Private ReadOnly _results As New List(Of Result)
        Private _res As Integer
        Private _row As Integer = -1
        Private _closed As Boolean
        Private _affected As Integer = -1
        Friend CloseConnection As DbConnection

        Friend Sub Load(r As NpgsqlDataReader)
            Do
                Dim n = r.FieldCount
                If n = 0 Then Continue Do
                Dim res As New Result()
                ReDim res.Names(n - 1), res.Types(n - 1), res.TypeNames(n - 1)
                For i = 0 To n - 1
                    Dim name = r.GetName(i)
                    res.Names(i) = If(name = name.ToLowerInvariant(), name.ToUpperInvariant(), name)
                    res.Types(i) = PgBridge.FromPgType(r.GetFieldType(i))
                    res.TypeNames(i) = r.GetDataTypeName(i)
                Next
                While r.Read()
                    Dim values(n - 1) As Object
                    For i = 0 To n - 1
                        values(i) = PgBridge.FromPg(r.GetValue(i))
                    Next
                    res.Rows.Add(values)
                End While
                _results.Add(res)
            Loop While r.NextResult()
            _affected = r.RecordsAffected
            If _results.Count = 0 Then _results.Add(New Result With {.Names = New String() {}, .Types = New Type() {}, .TypeNames = New String() {}})
        End Sub

        ''' <summary>First column of the first row, Nothing when there is none (ExecuteScalar).</summary>
        Friend Function FirstValue() As Object
            Dim r = _results(0)
            If r.Names.Length = 0 OrElse r.Rows.Count = 0 Then Return Nothing
            Return r.Rows(0)(0)
        End Function

        Private ReadOnly Property Cur As Result
            Get
                Return _results(_res)
            End Get
        End Property

        Public Overrides ReadOnly Property Depth As Integer
            Get
                Return 0
            End Get
        End Property

        Public Overrides ReadOnly Property FieldCount As Integer
            Get
                Return Cur.Names.Length
            End Get
        End Property

        Public Overrides ReadOnly Property HasRows As Boolean
            Get
                Return Cur.Rows.Count > 0
            End Get
        End Property

        Public Overrides ReadOnly Property IsClosed As Boolean
            Get
                Return _closed
            End Get
        End Property

        Public Overrides ReadOnly Property RecordsAffected As Integer
            Get
                Return _affected
            End Get
        End Property

        Default Public Overrides ReadOnly Property Item(ordinal As Integer) As Object
            Get
                Return GetValue(ordinal)
            End Get
        End Property

        Default Public Overrides ReadOnly Property Item(name As String) As Object
            Get
                Return GetValue(GetOrdinal(name))
            End Get
        End Property

        Public Overrides Function Read() As Boolean
            If _closed Then Throw New InvalidOperationException("The reader is closed.")
            If _row < Cur.Rows.Count Then _row += 1
            Return _row < Cur.Rows.Count
        End Function

        Public Overrides Function NextResult() As Boolean
            ' No closed-reader check is made here, so NextResult still moves on after Close,
            ' unlike the providers, which throw InvalidOperationException on a closed reader.
            If _res + 1 >= _results.Count Then Return False
            _res += 1
            _row = -1
            Return True
        End Function

        Public Overrides Sub Close()
            _closed = True
            If CloseConnection IsNot Nothing Then CloseConnection.Close()
        End Sub

        Public Overrides Function GetName(ordinal As Integer) As String
            Return Cur.Names(ordinal)
        End Function

        Public Overrides Function GetOrdinal(name As String) As Integer
            Dim i = Array.IndexOf(Cur.Names, name)
            If i < 0 Then i = Array.FindIndex(Cur.Names, Function(x) String.Equals(x, name, StringComparison.OrdinalIgnoreCase))
            If i < 0 Then Throw New IndexOutOfRangeException(name)
            Return i
        End Function

        Public Overrides Function GetFieldType(ordinal As Integer) As Type
            Return Cur.Types(ordinal)
        End Function

        Public Overrides Function GetDataTypeName(ordinal As Integer) As String
            Return Cur.TypeNames(ordinal)
        End Function

        Public Overrides Function GetValue(ordinal As Integer) As Object
            If _closed OrElse _row < 0 OrElse _row >= Cur.Rows.Count Then Throw New InvalidOperationException("No data exists for the row/column.")
            Return Cur.Rows(_row)(ordinal)
        End Function

        Public Overrides Function GetValues(values() As Object) As Integer
            Dim n = Math.Min(values.Length, FieldCount)
            For i = 0 To n - 1
                values(i) = GetValue(i)
            Next
            Return n
        End Function

        Public Overrides Function IsDBNull(ordinal As Integer) As Boolean
            Return TypeOf GetValue(ordinal) Is DBNull
        End Function

        ''' <summary>The value, or InvalidCastException for NULL, as the providers do.</summary>
        Private Function NotNull(ordinal As Integer) As Object
            Dim v = GetValue(ordinal)
            If TypeOf v Is DBNull Then Throw New InvalidCastException("Column " & GetName(ordinal) & " is NULL.")
            Return v
        End Function

        Public Overrides Function GetString(ordinal As Integer) As String
            ' This typed getter and the ones after it convert any non-NULL value through Convert.
            ' For example, a Decimal 5 gives "5" here, where the providers throw
            ' InvalidCastException when the column is of another type.
            Return Convert.ToString(NotNull(ordinal))
        End Function

        Public Overrides Function GetDecimal(ordinal As Integer) As Decimal
            Return Convert.ToDecimal(NotNull(ordinal))
        End Function

        Public Overrides Function GetDouble(ordinal As Integer) As Double
            Return Convert.ToDouble(NotNull(ordinal))
        End Function

        Public Overrides Function GetFloat(ordinal As Integer) As Single
            Return Convert.ToSingle(NotNull(ordinal))
        End Function

        Public Overrides Function GetInt16(ordinal As Integer) As Short
            Return Convert.ToInt16(NotNull(ordinal))
        End Function

        Public Overrides Function GetInt32(ordinal As Integer) As Integer
            Return Convert.ToInt32(NotNull(ordinal))
        End Function

        Public Overrides Function GetInt64(ordinal As Integer) As Long
            Return Convert.ToInt64(NotNull(ordinal))
        End Function

        Public Overrides Function GetBoolean(ordinal As Integer) As Boolean
            Return Convert.ToBoolean(NotNull(ordinal))
        End Function

        Public Overrides Function GetByte(ordinal As Integer) As Byte
            Return Convert.ToByte(NotNull(ordinal))
        End Function

        Public Overrides Function GetChar(ordinal As Integer) As Char
            Return Convert.ToString(NotNull(ordinal))(0)
        End Function

        Public Overrides Function GetDateTime(ordinal As Integer) As DateTime
            Return Convert.ToDateTime(NotNull(ordinal))
        End Function

        Public Overrides Function GetGuid(ordinal As Integer) As Guid
            Return DirectCast(NotNull(ordinal), Guid)
        End Function

        Public Overrides Function GetBytes(ordinal As Integer, dataOffset As Long, buffer() As Byte, bufferOffset As Integer, length As Integer) As Long
            Dim data = DirectCast(NotNull(ordinal), Byte())
            If buffer Is Nothing Then Return data.Length
            Dim n = CInt(Math.Max(0, Math.Min(length, data.Length - dataOffset)))
            Array.Copy(data, dataOffset, buffer, bufferOffset, n)
            Return n
        End Function

        Public Overrides Function GetChars(ordinal As Integer, dataOffset As Long, buffer() As Char, bufferOffset As Integer, length As Integer) As Long
            Dim data = Convert.ToString(NotNull(ordinal)).ToCharArray()
            If buffer Is Nothing Then Return data.Length
            Dim n = CInt(Math.Max(0, Math.Min(length, data.Length - dataOffset)))
            Array.Copy(data, dataOffset, buffer, bufferOffset, n)
            Return n
        End Function

        Public Overrides Function GetEnumerator() As IEnumerator
            Return New DbEnumerator(Me)
        End Function

        ''' <summary>Name, ordinal, size and type of each column: what DataTable.Load and Fill read.</summary>
        Public Overrides Function GetSchemaTable() As DataTable
            ' The schema table has only these five columns, with ColumnSize always -1 and
            ' AllowDBNull always True. The providers' schema tables also carry columns such as
            ' NumericPrecision, NumericScale, IsKey and BaseTableName, which code reading them
            ' gets as missing here.
            Dim t As New DataTable("SchemaTable")
            t.Columns.Add("ColumnName", GetType(String))
            t.Columns.Add("ColumnOrdinal", GetType(Integer))
            t.Columns.Add("ColumnSize", GetType(Integer))
            t.Columns.Add("DataType", GetType(Type))
            t.Columns.Add("AllowDBNull", GetType(Boolean))
            For i = 0 To FieldCount - 1
                t.Rows.Add(GetName(i), i, -1, GetFieldType(i), True)
            Next
            Return t
        End Function

    End Class

End Namespace
