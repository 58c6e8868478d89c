''' <summary>
''' Carries a return header, with its item rows in RetStoreItem. That list is created empty, so
''' StoreNewReturnItem entries can be added at once. RetDate takes DateTime.Now when the object is
''' constructed, while StoreRetFromDate and StoreRetToDate stay at Date.MinValue until set. Every
''' other member is a string that defaults to empty, StoreRetAmount included.
''' </summary>
Public Class StoreNewReturnDto

    Public Property outletCode As String = ""
    Public Property StoreRetBy As String = ""
    Public Property StoreCode As String = ""
    Public Property PharmCode As String = ""
    Public Property SrCode As String = ""
    Public Property RetDate As DateTime = DateTime.Now
    Public Property StoreRetSlno As String = ""
    Public Property UserCode As String = ""
    Public Property StoreCancel As String = ""
    Public Property StoreRetFinYear As String = ""
    Public Property StoreRetAmount As String = ""
    Public Property RetStoreItem As List(Of StoreNewReturnItem) = New List(Of StoreNewReturnItem)
    Public Property StoreRetFromDate As DateTime
    Public Property StoreRetToDate As DateTime
    Public Property StoreRetSmNo As String = ""
    Public Property StoreRetUser As String = ""
    Public Property StoreRetSmcSlno As String = ""
    Public Property OutStockable As String = ""
    Public Property SrRetCanReason As String = ""
    Public Property ReceivedBy As String = ""
    Public Property sEntryRemarks As String = ""
End Class
