' Stands in for: System.Data.OracleClient.OracleDataReader (see OracleStandIn.StandInDataReader).
Imports OracleStandIn

Namespace Global.System.Data.OracleClient

    Public NotInheritable Class OracleDataReader
        Inherits StandInDataReader

        Friend Sub New()
        End Sub

    End Class

End Namespace
