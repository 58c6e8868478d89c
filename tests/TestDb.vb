Imports System.Collections.Generic
Imports System.Configuration
Imports System.Data
Imports Npgsql

''' <summary>
''' The tests' own access to the local PostgreSQL database: empties the tables a test uses, puts in
''' the rows it needs and reads back what the code wrote. Values go in as parameters ($1, $2, ...).
''' Also starts the request the way a page would, with the session of a logged-in user.
''' </summary>
Public Module TestDb

    Public Sub StartPage(Optional ByVal hoCode As String = "01", Optional ByVal userCode As String = "ADMN")
        WebHost.StartRequest(New Dictionary(Of String, Object) From {
            {"HoCode", hoCode}, {"UserCode", userCode}, {"UserName", "ADMIN"}, {"CentralHospital", hoCode}, {"OutletCode", "01"}})
    End Sub

    Public Sub Empty(ParamArray tables() As String)
        Exec("TRUNCATE " & String.Join(", ", tables))
    End Sub

    Public Sub Exec(ByVal sql As String, ParamArray values() As Object)
        Using cn As New NpgsqlConnection(ConfigurationManager.AppSettings("ConnString")), cmd As New NpgsqlCommand(sql, cn)
            For Each value In values
                cmd.Parameters.Add(New NpgsqlParameter With {.Value = If(value, DBNull.Value)})
            Next
            cn.Open()
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    Public Function Rows(ByVal sql As String, ParamArray values() As Object) As DataTable
        Dim table As New DataTable
        Using cn As New NpgsqlConnection(ConfigurationManager.AppSettings("ConnString")), cmd As New NpgsqlCommand(sql, cn)
            For Each value In values
                cmd.Parameters.Add(New NpgsqlParameter With {.Value = If(value, DBNull.Value)})
            Next
            cn.Open()
            Using reader = cmd.ExecuteReader()
                table.Load(reader)
            End Using
        End Using
        Return table
    End Function

End Module
