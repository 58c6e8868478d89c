''' <summary>
''' Holds one List(Of LLDamageEntrylist) in a plain property, and that list stays Nothing until a
''' caller assigns one.
''' </summary>
Public Class LLDamageEntryDto
    Public Property ItemList() As List(Of LLDamageEntrylist)
        Get
            Return _ItemList
        End Get
        Set(ByVal value As List(Of LLDamageEntrylist))
            _ItemList = value
        End Set
    End Property
    Private _ItemList As List(Of LLDamageEntrylist)
End Class
