''' <summary>
''' Describes one bulk sale as header fields plus a list of per-bag detail rows. Only BmNo and
''' BmcSlno start as empty strings; the other strings and the list start as Nothing.
''' </summary>
Public NotInheritable Class BloodBankBulkSaleDTO
    Inherits DTO
    Public Sub New()
        BmNo = ""
        BmcSlno = ""
    End Sub
    Public Property Slno As String
    Public Property EntDate As Date
    Public Property Ltcode As String
    Public Property Remarks As String
    Public Property SuCode As String
    Public Property BagItemDetails As List(Of BloodBankBulkSaleDetailDTO)
    Public Property BmNo As String
    Public Property BmcSlno As String
End Class

''' <summary>
''' Removed and Saved are plain Booleans, so a row that was never set reads as neither removed nor
''' saved.
''' </summary>
Public NotInheritable Class BloodBankBulkSaleDetailDTO
    Inherits DTO
    Public Property BagNo As String
    Public Property Volume As Integer
    Public Property Removed As Boolean
    Public Property Saved As Boolean
End Class
