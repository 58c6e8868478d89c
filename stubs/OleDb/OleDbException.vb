' Stands in for: System.Data.OleDb.OleDbException, raised by the stand-ins when PostgreSQL
' refuses a statement or it can't be translated; the message names the statement.
Imports System.Data.Common

Namespace Global.System.Data.OleDb

    Public NotInheritable Class OleDbException
        Inherits DbException

        Friend Sub New(message As String, inner As Exception)
            MyBase.New(message, inner)
        End Sub

    End Class

End Namespace
