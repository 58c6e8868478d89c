' Stands in for: System.Data.OracleClient.OracleDataAdapter (DbDataAdapter's own Fill and Update,
' run through the OracleCommand stand-ins).
Imports System.Data.Common

Namespace Global.System.Data.OracleClient

    Public NotInheritable Class OracleDataAdapter
        Inherits DbDataAdapter

        Public Sub New()
        End Sub

    End Class

End Namespace
