''' <summary>
''' Models a store quotation as a header whose lines sit in DtoDetl, a list of StoreQuotationDetlDTO
''' created with the header, so it is not Nothing unless replaced. Each line carries quantity, rate,
''' discount, tax, MRP and net amount, plus Saved and Removed flags that start False.
''' </summary>
Public Class StoreQuotationDTO
    Public Property Quodate() As Date
    ''' <summary>
    ''' Strings without an initializer, such as SuCode, QuNo and FinYear, stay Nothing until
    ''' assigned.
    ''' </summary>
    Public Property SuCode() As String
    Public Property QuoType() As Char
    Public Property QuoRepDesc() As String = ""
    Public Property QuoExpiryDate() As Date
    ''' <summary>
    ''' CType on a one-letter string yields that character, so QuoCancel starts as N.
    ''' </summary>
    Public Property QuoCancel() As Char = CType("N", Char)
    Public Property QuoSlNo() As String
    Public Property QuNo() As String
    Public Property UserCode() As String
    Public Property FinYear() As String
    Public Property MhCode() As String
    Public Property StCode() As String
    Public Property EditReason() As String = ""
    Public Property TotalAmount() As Double = 0
    Public Property DtoDetl() As New List(Of StoreQuotationDetlDTO)()

End Class

Public Class StoreQuotationDetlDTO

    Public Property StrItemCode() As String
    Public Property PreItemCode() As String = ""
    Public Property NumQuantity() As Double = 0
    Public Property NumFreeQuantity() As Double = 0
    Public Property NumRate() As Double = 0
    Public Property StrTaxCode() As String = ""
    Public Property NumDiscpercent() As Double = 0
    Public Property NumDiscAmount() As Double = 0
    Public Property NumTaxAmount() As Double = 0
    ''' <summary>
    ''' This defaults to the character X in the same way.
    ''' </summary>
    Public Property CharTaxOnMRP() As Char = CType("X", Char)
    Public Property NumMrp() As Double = 0
    Public Property NumNetAmount() As Double = 0
    Public Property qtyType() As String
    Public Property freeType() As String
    Public Property Saved() As Boolean
    Public Property Removed() As Boolean
End Class
