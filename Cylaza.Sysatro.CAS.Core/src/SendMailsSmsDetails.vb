' Carries one outgoing notification that holds both an email (addresses, subject, body,
' attachment) and an SMS (mobile number, message), plus creation and send timestamps.
Imports System

Public NotInheritable Class SendMailsSmsDetails

    Public Property EMID() As Integer
    Public Property DoctorEmail() As String
    Public Property UserEmail() As String
    Public Property EmailTo() As String
    Public Property EmailCc() As String
    Public Property EmailBcc() As String
    Public Property EmailSubject() As String
    ''' <summary>
    ''' EmailSend and SmsFlag are free strings, and nothing here restricts their values.
    ''' </summary>
    Public Property EmailSend() As String
    Public Property EmailBody() As String
    Public Property EmailFrom() As String
    Public Property MobileNo() As String
    Public Property Message() As String
    Public Property SmsFlag() As String
    Public Property CreatedDate() As DateTime
    Public Property Remarks() As String
    Public Property SendDate() As DateTime
    Public Property MHCode() As String
    Public Property Attachement() As String

End Class
