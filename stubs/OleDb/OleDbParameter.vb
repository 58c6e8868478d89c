' Stands in for: System.Data.OleDb.OleDbParameter and OleDbParameterCollection.
Imports OracleStandIn

Namespace Global.System.Data.OleDb

    Public NotInheritable Class OleDbParameter
        Inherits StandInParameter

        Public Property OleDbType As OleDbType = OleDbType.VarWChar

        Public Sub New()
        End Sub

        ''' <summary>
        ''' The real constructor infers OleDbType from the value; here it stays VarWChar.
        ''' </summary>
        Public Sub New(name As String, value As Object)
            ParameterName = name
            Me.Value = value
        End Sub

        Public Sub New(name As String, dataType As OleDbType)
            ParameterName = name
            OleDbType = dataType
        End Sub

        Public Sub New(name As String, dataType As OleDbType, size As Integer, sourceColumn As String)
            Me.New(name, dataType)
            Me.Size = size
            Me.SourceColumn = sourceColumn
        End Sub

        Friend Overrides ReadOnly Property IsDate As Boolean
            Get
                Return OleDbType = OleDbType.Date
            End Get
        End Property

        Friend Overrides ReadOnly Property IsCursor As Boolean
            Get
                Return OleDbType = OleDbType.IUnknown
            End Get
        End Property

    End Class

    Public NotInheritable Class OleDbParameterCollection
        Inherits StandInParameterCollection

        Friend Sub New()
        End Sub

        Public Overloads Function Add(value As OleDbParameter) As OleDbParameter
            ' Unlike the real collection, this adds null, or a parameter already held by another
            ' collection, without throwing.
            Items.Add(value)
            Return value
        End Function

        Public Overloads Function Add(parameterName As String, oleDbType As OleDbType) As OleDbParameter
            Return Add(New OleDbParameter(parameterName, oleDbType))
        End Function

        Public Overloads Function Add(parameterName As String, oleDbType As OleDbType, size As Integer, sourceColumn As String) As OleDbParameter
            Return Add(New OleDbParameter(parameterName, oleDbType, size, sourceColumn))
        End Function

        Public Function AddWithValue(parameterName As String, value As Object) As OleDbParameter
            Return Add(New OleDbParameter(parameterName, value))
        End Function

    End Class

End Namespace
