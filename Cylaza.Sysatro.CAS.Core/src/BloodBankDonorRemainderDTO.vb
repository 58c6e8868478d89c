''' <summary>
''' Pairs a mobile number with message text, both starting as empty strings.
''' </summary>
Public Class BloodBankDonorRemainderDTO
    Public Sub New()
        Mobile = ""
        SMSText = ""
    End Sub
    Public Property Mobile As String
    Public Property SMSText As String
End Class
