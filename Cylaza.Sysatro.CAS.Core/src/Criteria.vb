''' <summary>
''' Collects filter items in insertion order for callers to read back; Add stores each field, value
''' and operator string as given, without checks or duplicate removal.
''' </summary>
Public Class CriteriaItem
    Public Property Field As String
    Public Property Operators As String ' And/Or
    Public Property FieldValue As Object
    Public Property LinkOperators As String '=,Between,AndAlso,OrAlso,BetAndAlso,BetOrAlso,BetEqual,And,Or,<=,>=
End Class
Public Class Criteria
    Private _CriteriaItems As New List(Of CriteriaItem)
    Public Sub Add(ByVal Field As String, Operators As String, ByVal FieldValue As Object, ByVal LinkOperator As String)
        Dim cItem As New CriteriaItem
        cItem.Field = Field
        cItem.Operators = Operators
        cItem.FieldValue = FieldValue
        cItem.LinkOperators = LinkOperator
        _CriteriaItems.Add(cItem)
    End Sub
    ''' <summary>
    ''' Returns the list itself, not a copy, so later Add or Clear calls show through an earlier
    ''' result.
    ''' </summary>
    Public Function GetCriteria() As IEnumerable(Of CriteriaItem)
        Return _CriteriaItems
    End Function
    Public Sub Clear()
        _CriteriaItems.Clear()
    End Sub
    Public Function Count() As Integer
        Return _CriteriaItems.Count
    End Function
End Class
