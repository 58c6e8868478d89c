''' <summary>
''' Wraps a list of CSSDMarkingDetailsDto entries, each exposing public fields with KitReturn
''' starting at "N" and the other fields at empty text or 0. The itemlist property starts as Nothing
''' and must be assigned before use.
''' </summary>
Public NotInheritable Class CSSDReturnKitMarkingDto
    Private _itemlist As List(Of CSSDMarkingDetailsDto)
    Public Property itemlist() As List(Of CSSDMarkingDetailsDto)
        Set(ByVal value As List(Of CSSDMarkingDetailsDto))
            _itemlist = value
        End Set
        Get
            Return _itemlist
        End Get
    End Property
End Class
Public NotInheritable Class CSSDMarkingDetailsDto
    Public KitReturn As Char = "N"
    Public RetOucode As String = ""
    Public RetUscode As String = ""
    Public DEC_SLNO As String = ""
    Public DEN_AMOUNT As Double = 0
End Class
