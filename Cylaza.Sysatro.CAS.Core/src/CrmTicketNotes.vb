''' <summary>
''' A note tied to a ticket through its string serial number. IsCancelled defaults to "N".
''' PostedDate and CancelDate start as Nothing, which is Date.MinValue, until they are set.
''' </summary>
Public Class CrmTicketNotes
    Public Property NotesID As Integer
    Public Property TicketSlNo As String
    Public Property PostedDate As Date = Nothing
    Public Property UserCode As String
    Public Property TicketNotes As String
    Public Property IsCancelled As Char = "N"
    Public Property CancelUserCode As String
    Public Property CancelDate As Date = Nothing
End Class
