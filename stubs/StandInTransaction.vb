' Stands in for: what OleDbTransaction and OracleTransaction share, over an NpgsqlTransaction.
' Oracle undoes only the statement that fails and the transaction goes on; PostgreSQL would
' abort the whole transaction, so each statement in a transaction runs after a savepoint
' (see StandInCommand) and a failure rolls back to it.
Imports System.Data.Common
Imports Npgsql

Namespace Global.OracleStandIn

    Public MustInherit Class StandInTransaction
        Inherits DbTransaction

        Friend ReadOnly Pg As NpgsqlTransaction
        Friend ReadOnly Conn As StandInConnection
        Friend HasSavepoint As Boolean
        Private ReadOnly _level As IsolationLevel

        Friend Sub New(conn As StandInConnection, pg As NpgsqlTransaction, level As IsolationLevel)
            Me.Conn = conn
            Me.Pg = pg
            _level = level
        End Sub

        Friend ReadOnly Property IsOpen As Boolean
            Get
                Return Pg.Connection IsNot Nothing
            End Get
        End Property

        Protected Overrides ReadOnly Property DbConnection As DbConnection
            Get
                Return If(IsOpen, Conn, Nothing)
            End Get
        End Property

        Public Overrides ReadOnly Property IsolationLevel As IsolationLevel
            Get
                Return _level
            End Get
        End Property

        Public Overrides Sub Commit()
            Try
                Pg.Commit()
            Catch ex As NpgsqlException
                Throw Conn.Fail(ex.Message, ex)
            Finally
                If Conn.Current Is Me Then Conn.Current = Nothing
            End Try
        End Sub

        Public Overrides Sub Rollback()
            Try
                Pg.Rollback()
            Finally
                If Conn.Current Is Me Then Conn.Current = Nothing
            End Try
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then
                If Conn.Current Is Me Then Conn.Current = Nothing
                Pg.Dispose()
            End If
            MyBase.Dispose(disposing)
        End Sub

    End Class

End Namespace
