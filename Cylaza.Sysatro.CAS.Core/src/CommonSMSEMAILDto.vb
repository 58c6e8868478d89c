''' <summary>
''' Gathers mobile, email, subject, message and related codes as strings that all start empty;
''' nothing here checks them or keeps Comm_SendType and Comm_SendTo to the values noted beside them.
''' </summary>
Public Class CommonSMSEMAILDto
    Public Property Comm_Mobile As String = ""
    Public Property Comm_Email As String = ""
    Public Property Comm_Subject As String = ""
    Public Property Comm_Message As String = ""
    Public Property Comm_Flag As String = ""
    Public Property Comm_Module As String = ""
    Public Property Comm_Remarks As String = ""
    Public Property Comm_MhCode As String = ""
    Public Property Comm_UsCode As String = ""
    Public Property Comm_PtNo As String = ""
    Public Property Comm_SendType As String = "" 'single/Multi
    Public Property Comm_SendTo As String = "" 'SMS/Email
    Public Property Comm_Recipient As String = ""
    Public Property Comm_BillNo As String = ""
End Class
