' Stands in for: System.Data.OracleClient.OracleParameter and OracleParameterCollection.
Imports OracleStandIn

Namespace Global.System.Data.OracleClient

    Public NotInheritable Class OracleParameter
        Inherits StandInParameter

        Public Property OracleType As OracleType = OracleType.VarChar

        Public Sub New()
        End Sub

        Public Sub New(name As String, oracleType As OracleType)
            ParameterName = name
            Me.OracleType = oracleType
        End Sub

        Public Sub New(name As String, oracleType As OracleType, size As Integer, srcColumn As String)
            Me.New(name, oracleType)
            Me.Size = size
            SourceColumn = srcColumn
        End Sub

        Friend Overrides ReadOnly Property IsDate As Boolean
            Get
                Return False
            End Get
        End Property

        Friend Overrides ReadOnly Property IsCursor As Boolean
            Get
                Return OracleType = OracleType.Cursor
            End Get
        End Property

    End Class

    Public NotInheritable Class OracleParameterCollection
        Inherits StandInParameterCollection

        Friend Sub New()
        End Sub

        Public Overloads Function Add(value As OracleParameter) As OracleParameter
            ' Unlike the real collection, null is added without throwing.
            Items.Add(value)
            Return value
        End Function

        Public Overloads Function Add(parameterName As String, dataType As OracleType) As OracleParameter
            Return Add(New OracleParameter(parameterName, dataType))
        End Function

        Public Function AddWithValue(parameterName As String, value As Object) As OracleParameter
            ' The real AddWithValue infers OracleType from the value; here it stays at the VarChar
            ' default.
            Return Add(New OracleParameter() With {.ParameterName = parameterName, .Value = value})
        End Function

    End Class

End Namespace
