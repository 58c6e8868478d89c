' Stands in for: System.Data.OracleClient.OracleConnection, on PostgreSQL through Npgsql.
' Takes an Npgsql connection string, or an OracleClient one (see PgBridge.MapConnectionString).
Imports System.Data.Common
Imports Npgsql
Imports OracleStandIn

Namespace Global.System.Data.OracleClient

    Public NotInheritable Class OracleConnection
        Inherits StandInConnection

        ''' <summary>
        ''' Unlike the real class, no constructor here takes a connection string.
        ''' </summary>
        Public Sub New()
        End Sub

        Public Shadows Function BeginTransaction() As OracleTransaction
            Return DirectCast(MyBase.BeginTransaction(), OracleTransaction)
        End Function

        Protected Overrides Function CreateDbCommand() As DbCommand
            Return New OracleCommand() With {.Connection = Me}
        End Function

        Friend Overrides Function Fail(message As String, inner As Exception) As Exception
            Return New OracleException(message, inner)
        End Function

        Friend Overrides Function NewTransaction(pg As NpgsqlTransaction, level As IsolationLevel) As StandInTransaction
            Return New OracleTransaction(Me, pg, level)
        End Function

    End Class

End Namespace
