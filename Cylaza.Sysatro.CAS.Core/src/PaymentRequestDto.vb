''' <summary>
''' A plain property bag with no defaults: its strings start as Nothing, and ReqAmount and BkSlno
''' start as 0.
''' </summary>
Public Class PaymentRequestDto
    Public Property Ptno As String
    Public Property Ipno As String
    Public Property ReqAmount As Double
    Public Property Remarks As String
    Public Property ReqDate As String
    Public Property ReqType As String
    Public Property BkSlno As Long
End Class
