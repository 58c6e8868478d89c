' Stands in for: what OleDbCommand and OracleCommand share. Translates the Oracle SQL (OracleSql),
' binds the parameters (PgBridge.ToPg) and runs it through Npgsql. A stored procedure's name runs
' as SELECT name(...) (with a return value), SELECT * FROM name(...) (returning a cursor) or
' CALL/SELECT. Inside a transaction each command runs after a savepoint, so that a failing
' statement is undone alone, as in Oracle. A statement that can't be translated or that
' PostgreSQL refuses raises the provider's exception, naming the statement.
Imports System.Data.Common
Imports Npgsql

Namespace Global.OracleStandIn

    Public MustInherit Class StandInCommand
        Inherits DbCommand

        Private _text As String = ""
        Private _conn As StandInConnection
        Private _tran As StandInTransaction
        Private _block As Boolean

        Friend MustOverride ReadOnly Property Style As BindStyle
        Friend MustOverride ReadOnly Property Params As StandInParameterCollection
        Friend MustOverride Function NewReader() As StandInDataReader

        Public Overrides Property CommandTimeout As Integer = 30
        Public Overrides Property CommandType As CommandType = CommandType.Text
        Public Overrides Property DesignTimeVisible As Boolean = True
        Public Overrides Property UpdatedRowSource As UpdateRowSource = UpdateRowSource.Both

        Public Overrides Property CommandText As String
            Get
                Return _text
            End Get
            Set(value As String)
                _text = If(value, "")
            End Set
        End Property

        Protected Overrides Property DbConnection As DbConnection
            Get
                Return _conn
            End Get
            Set(value As DbConnection)
                _conn = DirectCast(value, StandInConnection)
            End Set
        End Property

        Protected Overrides Property DbTransaction As DbTransaction
            Get
                Return _tran
            End Get
            Set(value As DbTransaction)
                _tran = DirectCast(value, StandInTransaction)
            End Set
        End Property

        Protected Overrides ReadOnly Property DbParameterCollection As DbParameterCollection
            Get
                Return Params
            End Get
        End Property

        ' Required by DbCommand, not called by the code: each statement is sent whole and read to
        ' the end before Execute returns, so there is nothing to prepare or cancel.
        Public Overrides Sub Prepare()
        End Sub

        Public Overrides Sub Cancel()
        End Sub

        Public Overrides Function ExecuteNonQuery() As Integer
            Dim affected = Run(CommandBehavior.Default).RecordsAffected
            Return If(_block, 1, affected)   ' a PL/SQL block that ran counts as one row (LabResultDAL.UpdateLabResultFromInterface takes >= 1 as done); PostgreSQL's CALL counts none
        End Function

        ''' <summary>First column of the first row; Nothing when there is no row.</summary>
        Public Overrides Function ExecuteScalar() As Object
            Return Run(CommandBehavior.Default).FirstValue()
        End Function

        Protected Overrides Function ExecuteDbDataReader(behavior As CommandBehavior) As DbDataReader
            Dim r = Run(behavior)
            If (behavior And CommandBehavior.CloseConnection) <> 0 Then r.CloseConnection = _conn
            Return r
        End Function

        Private Function Run(behavior As CommandBehavior) As StandInDataReader
            If _conn Is Nothing Then Throw New InvalidOperationException("The command has no Connection.")
            Dim tran = _conn.Current
            If tran IsNot Nothing AndAlso Not tran.IsOpen Then tran = Nothing
            Dim ret = Params.Items.FirstOrDefault(Function(p) p.Direction = ParameterDirection.ReturnValue)
            Dim sent As New List(Of String)
            Try
                Dim commands = Statements(ret)
                sent.AddRange(commands.Select(Function(c) c.CommandText))
                Using batch As New NpgsqlBatch(_conn.Pg)
                    batch.Timeout = CommandTimeout
                    If tran IsNot Nothing Then
                        If tran.HasSavepoint Then batch.BatchCommands.Add(New NpgsqlBatchCommand("RELEASE SAVEPOINT oracle_statement"))
                        batch.BatchCommands.Add(New NpgsqlBatchCommand("SAVEPOINT oracle_statement"))
                        tran.HasSavepoint = False
                    End If
                    For Each bc In commands
                        batch.BatchCommands.Add(bc)
                    Next
                    Dim reader = NewReader()
                    Try
                        Using r = batch.ExecuteReader(behavior And Not CommandBehavior.CloseConnection)
                            reader.Load(r)
                        End Using
                    Catch ex As PostgresException When tran IsNot Nothing AndAlso tran.IsOpen
                        Using undo As New NpgsqlCommand("ROLLBACK TO SAVEPOINT oracle_statement", _conn.Pg)
                            undo.ExecuteNonQuery()
                        End Using
                        tran.HasSavepoint = True
                        Throw
                    End Try
                    If tran IsNot Nothing Then tran.HasSavepoint = True
                    If ret IsNot Nothing AndAlso Not ret.IsCursor Then
                        ret.Value = If(reader.FirstValue(), DBNull.Value)
                    End If
                    Return reader
                End Using
            Catch ex As NotSupportedException
                Throw _conn.Fail("Can't translate for PostgreSQL (" & ex.Message & "): " & _text, ex)
            Catch ex As NpgsqlException
                Throw _conn.Fail(ex.Message & " -- statement: " & _text & " -- sent: " & String.Join("; ", sent), ex)
            End Try
        End Function

        ''' <summary>The statements to send, with the parameters bound to their binds.</summary>
        Private Function Statements(ret As StandInParameter) As List(Of NpgsqlBatchCommand)
            Dim inputs = Params.Items.Where(Function(p) p.Direction <> ParameterDirection.ReturnValue).ToList()
            Dim tr As PgTranslation
            Dim bound As New List(Of StandInParameter)
            ' Oracle's providers put "(" & the parameters & ")" after a procedure's name only when it has
            ' parameters, so a name that already carries its arguments, name('a', b), runs as it stands.
            Dim argsInText = CommandType = CommandType.StoredProcedure AndAlso inputs.Count = 0 AndAlso _text.TrimEnd().EndsWith(")")
            If CommandType = CommandType.StoredProcedure AndAlso Not argsInText Then
                tr = New PgTranslation()
                Dim st As New PgStatement()
                Dim args = String.Join(", ", Enumerable.Range(1, inputs.Count).Select(Function(k) "$" & k))
                If ret Is Nothing Then
                    st.ProcName = _text.Trim()
                    st.Sql = st.ProcName & "(" & args & ")"
                ElseIf ret.IsCursor Then
                    st.Sql = "SELECT * FROM " & _text.Trim() & "(" & args & ")"
                Else
                    st.Sql = "SELECT " & _text.Trim() & "(" & args & ")"
                End If
                For k = 0 To inputs.Count - 1 : st.Slots.Add(k) : Next
                tr.Statements.Add(st)
                bound = inputs
            Else
                OracleSql.HasColumn = Function(t, c) PgBridge.HasColumn(_conn.Pg, t, c)
                Dim text = _text
                If argsInText Then text = If(ret Is Nothing, "BEGIN " & _text & "; END;", If(ret.IsCursor, "SELECT * FROM ", "SELECT ") & _text)
                tr = OracleSql.Translate(text, Style)
                If Style = BindStyle.Positional Then
                    If inputs.Count < tr.BindCount Then Throw New NotSupportedException("the statement has " & tr.BindCount & " binds and the command " & inputs.Count & " parameters")
                    bound = inputs.GetRange(0, tr.BindCount)
                Else
                    For Each name In tr.BindNames
                        Dim i = Params.IndexOf(name)
                        If i < 0 Then Throw New NotSupportedException("no parameter for :" & name)
                        bound.Add(Params.Items(i))
                    Next
                End If
            End If
            _block = tr.IsBlock
            Dim res As New List(Of NpgsqlBatchCommand)
            For Each st In tr.Statements
                Dim sql = st.Sql
                If st.ProcName IsNot Nothing Then sql = PgBridge.CallVerb(_conn.Pg, st.ProcName) & " " & sql
                Dim bc As New NpgsqlBatchCommand(sql)
                For Each slot In st.Slots
                    bc.Parameters.Add(PgBridge.ToPg(bound(slot).Value, bound(slot).IsDate))
                Next
                res.Add(bc)
            Next
            Return res
        End Function

    End Class

End Namespace
