''' <summary>
''' Attachment row keyed by an integer serial and a string ticket serial, holding the file name and
''' type. CAD_EDDATE is a DateTime, while the cancel date is stored as a String.
''' </summary>
Public Class crmTicketAttachments
    Public Property CA_SLNO As Integer
    Public Property CT_SLNO As String
    Public Property CAC_FILENAME As String
    Public Property CAC_FILETYPE As String
    Public Property US_CODE As String
    Public Property CAD_EDDATE As DateTime
    Public Property CAC_CANCELED As String
    Public Property CAD_CANCELDATE As String
    Public Property CAC_CANCELUSCODE As String
End Class
