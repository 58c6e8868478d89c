' Stands in for: what OleDbParameter/OracleParameter and their collections share. The values
' are sent by StandInCommand (see PgBridge.ToPg); the provider classes add their type enums.
Imports System.Data.Common

Namespace Global.OracleStandIn

    Public MustInherit Class StandInParameter
        Inherits DbParameter

        Private _name As String = ""
        Private _sourceColumn As String = ""

        ''' <summary>The provider's type is a date type: a string value is read as a date.</summary>
        Friend MustOverride ReadOnly Property IsDate As Boolean
        ''' <summary>The provider's type is a cursor: the function's rows are the result.</summary>
        Friend MustOverride ReadOnly Property IsCursor As Boolean

        Public Overrides Property DbType As DbType = DbType.String
        Public Overrides Property Direction As ParameterDirection = ParameterDirection.Input
        Public Overrides Property IsNullable As Boolean
        Public Overrides Property Size As Integer
        Public Overrides Property SourceColumnNullMapping As Boolean
        Public Overrides Property SourceVersion As DataRowVersion = DataRowVersion.Current
        Public Overrides Property Value As Object

        Public Overrides Property ParameterName As String
            Get
                Return _name
            End Get
            Set(value As String)
                _name = If(value, "")
            End Set
        End Property

        Public Overrides Property SourceColumn As String
            Get
                Return _sourceColumn
            End Get
            Set(value As String)
                _sourceColumn = If(value, "")
            End Set
        End Property

        Public Overrides Sub ResetDbType()
            DbType = DbType.String
        End Sub

    End Class

    Public MustInherit Class StandInParameterCollection
        Inherits DbParameterCollection

        Friend ReadOnly Items As New List(Of StandInParameter)

        Public Overrides ReadOnly Property Count As Integer
            Get
                Return Items.Count
            End Get
        End Property

        Public Overrides ReadOnly Property SyncRoot As Object
            Get
                Return Items
            End Get
        End Property

        Public Overrides Function Add(value As Object) As Integer
            ' Nothing is added as a null item, and a parameter that is already in another
            ' collection is added again. The providers throw ArgumentNullException and
            ' ArgumentException for these.
            Items.Add(DirectCast(value, StandInParameter))
            Return Items.Count - 1
        End Function

        Public Overrides Sub AddRange(values As Array)
            For Each v In values
                Add(v)
            Next
        End Sub

        Public Overrides Sub Clear()
            Items.Clear()
        End Sub

        Public Overrides Function Contains(value As Object) As Boolean
            Return IndexOf(value) >= 0
        End Function

        Public Overrides Function Contains(value As String) As Boolean
            Return IndexOf(value) >= 0
        End Function

        Public Overrides Sub CopyTo(array As Array, index As Integer)
            DirectCast(Items, ICollection).CopyTo(array, index)
        End Sub

        Public Overrides Function GetEnumerator() As IEnumerator
            Return Items.GetEnumerator()
        End Function

        Protected Overrides Function GetParameter(index As Integer) As DbParameter
            Return Items(index)
        End Function

        Protected Overrides Function GetParameter(parameterName As String) As DbParameter
            Dim i = IndexOf(parameterName)
            If i < 0 Then Throw New IndexOutOfRangeException("No parameter named " & parameterName)
            Return Items(i)
        End Function

        Public Overrides Function IndexOf(value As Object) As Integer
            Return Items.IndexOf(TryCast(value, StandInParameter))
        End Function

        ''' <summary>By name, case-insensitive, a leading : not counted.</summary>
        Public Overrides Function IndexOf(parameterName As String) As Integer
            Dim name = If(parameterName, "").TrimStart(":"c)
            Return Items.FindIndex(Function(p) String.Equals(p.ParameterName.TrimStart(":"c), name, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Overrides Sub Insert(index As Integer, value As Object)
            Items.Insert(index, DirectCast(value, StandInParameter))
        End Sub

        Public Overrides Sub Remove(value As Object)
            ' A parameter that is not in the collection is ignored here. The providers throw
            ' ArgumentException.
            Items.Remove(DirectCast(value, StandInParameter))
        End Sub

        Public Overrides Sub RemoveAt(index As Integer)
            Items.RemoveAt(index)
        End Sub

        Public Overrides Sub RemoveAt(parameterName As String)
            ' An unknown name gives index -1, so List.RemoveAt throws ArgumentOutOfRangeException.
            ' The providers throw IndexOutOfRangeException here.
            Items.RemoveAt(IndexOf(parameterName))
        End Sub

        Protected Overrides Sub SetParameter(index As Integer, value As DbParameter)
            Items(index) = DirectCast(value, StandInParameter)
        End Sub

        Protected Overrides Sub SetParameter(parameterName As String, value As DbParameter)
            ' An unknown name gives index -1, and the list setter throws
            ' ArgumentOutOfRangeException where the providers throw IndexOutOfRangeException.
            Items(IndexOf(parameterName)) = DirectCast(value, StandInParameter)
        End Sub

    End Class

End Namespace
