' Stands in for: System.Data.OleDb.OleDbType (the members the code uses, with their real values)
' and System.Data.OleDb.OleDbSchemaGuid.Tables.
Namespace Global.System.Data.OleDb

    Public Enum OleDbType
        [Integer] = 3
        [Date] = 7
        IUnknown = 13
        [Decimal] = 14
        Binary = 128
        [Char] = 129
        Numeric = 131
        VarChar = 200
        LongVarChar = 201
        VarWChar = 202
    End Enum

    Public NotInheritable Class OleDbSchemaGuid
        Public Shared ReadOnly Tables As New Guid("c8b52229-5cf3-11ce-ade5-00aa0044773d")
    End Class

End Namespace
