' Stands in for: System.Data.OleDb.OleDbDataReader (see OracleStandIn.StandInDataReader).
Imports OracleStandIn

Namespace Global.System.Data.OleDb

    Public NotInheritable Class OleDbDataReader
        Inherits StandInDataReader

        Friend Sub New()
        End Sub

    End Class

End Namespace
