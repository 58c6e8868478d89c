' Stands in for: System.Data.OracleClient.OracleType (the members the code uses, with their real values).
Namespace Global.System.Data.OracleClient

    Public Enum OracleType
        [Char] = 3
        Cursor = 5
        Number = 13
        VarChar = 22
    End Enum

End Namespace
