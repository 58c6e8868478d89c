''' <summary>
''' A plain record of one delivery: keys, when it was delivered, to and by whom, and type and mode
''' text.
''' </summary>
Public Class ResultDelivery
    Public Property BMCSlno As String = ""
    Public Property BMCcnt As String = ""
    Public Property PGcode As String = ""
    Public Property PDcode As String = ""
    Public Property PDcodeSub As String = ""
    ''' <summary>
    ''' A non-Nullable date, so an unset value is DateTime.MinValue.
    ''' </summary>
    Public Property DeliveredTime As DateTime
    Public Property DeliveredTo As String = ""
    Public Property DeliveredBy As String = ""
    Public Property TSCtype As String = ""
    Public Property TSCtransmode As String = ""
End Class

''' <summary>
''' Holds a list of ResultDelivery items ready to be delivered
''' </summary>
Public Class ReadyToDeliverResults
    ''' <summary>
    ''' The list is created with the object, so items can be added at once.
    ''' </summary>
    Public Property ListItems As New List(Of ResultDelivery)
End Class
