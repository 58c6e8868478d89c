' Stands in for: what OleDbConnection and OracleConnection share. Holds an NpgsqlConnection to
' PostgreSQL in the Oracle server's place; the two provider classes add their typed members.
Imports System.Data.Common
Imports Npgsql

Namespace Global.OracleStandIn

    Public MustInherit Class StandInConnection
        Inherits DbConnection

        Friend ReadOnly Pg As New NpgsqlConnection()
        Friend Current As StandInTransaction
        Private _text As String = ""
        Private _unsupported As String

        Friend MustOverride Function Fail(message As String, inner As Exception) As Exception
        Friend MustOverride Function NewTransaction(pg As NpgsqlTransaction, level As IsolationLevel) As StandInTransaction

        Public Overrides Property ConnectionString As String
            Get
                Return _text
            End Get
            Set(value As String)
                _text = If(value, "")
                Pg.ConnectionString = PgBridge.MapConnectionString(_text, _unsupported)
            End Set
        End Property

        Public Overrides ReadOnly Property Database As String
            Get
                Return Pg.Database
            End Get
        End Property

        Public Overrides ReadOnly Property DataSource As String
            Get
                Return Pg.DataSource
            End Get
        End Property

        Public Overrides ReadOnly Property ServerVersion As String
            Get
                ' This returns the PostgreSQL server's version string, not an Oracle version as
                ' the Oracle providers give.
                Return Pg.ServerVersion
            End Get
        End Property

        Public Overrides ReadOnly Property State As ConnectionState
            Get
                Return Pg.State
            End Get
        End Property

        Public Overrides Sub ChangeDatabase(databaseName As String)
            Pg.ChangeDatabase(databaseName)
        End Sub

        Public Overrides Sub Open()
            If _unsupported IsNot Nothing Then Throw Fail(_unsupported, Nothing)
            Try
                Pg.Open()
            Catch ex As NpgsqlException
                Throw Fail(ex.Message, ex)
            End Try
        End Sub

        Public Overrides Sub Close()
            Current = Nothing
            Pg.Close()
        End Sub

        Protected Overrides Function BeginDbTransaction(isolationLevel As IsolationLevel) As DbTransaction
            Current = NewTransaction(Pg.BeginTransaction(isolationLevel), isolationLevel)
            Return Current
        End Function

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then
                Current = Nothing
                Pg.Close()   ' as the providers: a disposed connection may be given its string and opened again
            End If
            MyBase.Dispose(disposing)
        End Sub

    End Class

End Namespace
