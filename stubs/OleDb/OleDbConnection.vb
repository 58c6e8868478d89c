' Stands in for: System.Data.OleDb.OleDbConnection (Oracle over OLE DB), on PostgreSQL through
' Npgsql. Takes an Npgsql connection string, or an OleDb one (see PgBridge.MapConnectionString).
Imports System.Data.Common
Imports Npgsql
Imports OracleStandIn

Namespace Global.System.Data.OleDb

    Public NotInheritable Class OleDbConnection
        Inherits StandInConnection

        Public Sub New()
        End Sub

        Public Shadows Function BeginTransaction() As OleDbTransaction
            Return DirectCast(MyBase.BeginTransaction(), OleDbTransaction)
        End Function

        ''' <summary>Only OleDbSchemaGuid.Tables without restrictions: the tables and views PostgreSQL shows.</summary>
        Public Function GetOleDbSchemaTable(schema As Guid, restrictions() As Object) As DataTable
            If schema <> OleDbSchemaGuid.Tables OrElse (restrictions IsNot Nothing AndAlso restrictions.Any(Function(r) r IsNot Nothing)) Then
                Throw New ArgumentException("Only OleDbSchemaGuid.Tables without restrictions is stood in for.")
            End If
            Dim cmd As New OleDbCommand() With {.Connection = Me}
            ' The real Tables rowset also has TABLE_GUID, DESCRIPTION, TABLE_PROPID, DATE_CREATED
            ' and DATE_MODIFIED columns; this stub returns only these four.
            cmd.CommandText = "SELECT table_catalog AS ""TABLE_CATALOG"", table_schema AS ""TABLE_SCHEMA"", table_name AS ""TABLE_NAME"", " &
                "CASE table_type WHEN 'BASE TABLE' THEN 'TABLE' ELSE table_type END AS ""TABLE_TYPE"" FROM information_schema.tables"
            Dim t As New DataTable()
            t.Load(cmd.ExecuteReader())
            Return t
        End Function

        Protected Overrides Function CreateDbCommand() As DbCommand
            Return New OleDbCommand() With {.Connection = Me}
        End Function

        Friend Overrides Function Fail(message As String, inner As Exception) As Exception
            Return New OleDbException(message, inner)
        End Function

        Friend Overrides Function NewTransaction(pg As NpgsqlTransaction, level As IsolationLevel) As StandInTransaction
            Return New OleDbTransaction(Me, pg, level)
        End Function

    End Class

End Namespace
