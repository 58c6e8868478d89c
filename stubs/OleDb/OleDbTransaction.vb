' Stands in for: System.Data.OleDb.OleDbTransaction (see OracleStandIn.StandInTransaction).
Imports Npgsql
Imports OracleStandIn

Namespace Global.System.Data.OleDb

    Public NotInheritable Class OleDbTransaction
        Inherits StandInTransaction

        ''' <summary>
        ''' Wraps a PostgreSQL transaction through Npgsql, where the library class wraps the OLE DB
        ''' provider's own transaction.
        ''' </summary>
        Friend Sub New(conn As OleDbConnection, pg As NpgsqlTransaction, level As IsolationLevel)
            MyBase.New(conn, pg, level)
        End Sub

    End Class

End Namespace
