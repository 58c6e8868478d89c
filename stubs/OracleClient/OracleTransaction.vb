' Stands in for: System.Data.OracleClient.OracleTransaction (see OracleStandIn.StandInTransaction).
Imports Npgsql
Imports OracleStandIn

Namespace Global.System.Data.OracleClient

    Public NotInheritable Class OracleTransaction
        Inherits StandInTransaction

        ''' <summary>
        ''' Wraps a PostgreSQL transaction through Npgsql, where the library class wraps an Oracle
        ''' client transaction.
        ''' </summary>
        Friend Sub New(conn As OracleConnection, pg As NpgsqlTransaction, level As IsolationLevel)
            MyBase.New(conn, pg, level)
        End Sub

    End Class

End Namespace
