''' <summary>
''' Mixes one Boolean, ZeroStock, with string flags that default to "N" and Int32 day counts that
''' default to zero. An unfilled instance therefore reads as ZeroStock False, each flag "N", each
''' count 0 and each code empty.
''' </summary>
Public Class IndentOutletSettingsDto
    Public Property OutletCode As String = ""
    Public Property OutletName As String = ""
    Public Property ZeroStock As Boolean = False
    Public Property OutletPriority As String = "N"
    Public Property OutletItemReq As String = "N"
    Public Property OutletDirectIssue As String = "N"
    Public Property OutletStockable As String = "N"
    Public Property OutletMedExpiry As Int32 = 0
    Public Property OutletReqDays As Int32 = 0
    Public Property OutletMultiReq As String = "N"
    Public Property OutletMhCode As String = ""
    Public Property countercode As String = ""
    Public Property OutletDirectConsumption As String = "N"
End Class
