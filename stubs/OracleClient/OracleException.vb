' Stands in for: System.Data.OracleClient.OracleException, raised by the stand-ins when PostgreSQL
' refuses a statement or it can't be translated; the message names the statement.
Imports System.Data.Common

Namespace Global.System.Data.OracleClient

    Public NotInheritable Class OracleException
        Inherits DbException

        Friend Sub New(message As String, inner As Exception)
            MyBase.New(message, inner)
        End Sub

    End Class

End Namespace
