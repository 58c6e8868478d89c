''' <summary>
''' Carries one rate and MRP edit as plain values with no behaviour, keeping the previous and
''' current values side by side as text in PrevValue and CurrValue.
''' </summary>
Public Class RateEditingDto
    Public Property ExpDate() As Date
    Public Property PurType() As Char = CType("", Char)
    Public Property PurRate() As Double = 0
    Public Property MrpType() As Char = CType("", Char)
    Public Property Mrp() As Double = 0
    Public Property OriginalMrp() As Double = 0
    Public Property TaxCode() As String = ""
    Public Property ItemDocNo() As String = ""
    Public Property DocDate() As String = ""
    Public Property DocType() As Char = CType("", Char)
    Public Property SlNo() As String = ""
    Public Property PrevValue() As String = ""
    Public Property CurrValue() As String = ""
End Class
