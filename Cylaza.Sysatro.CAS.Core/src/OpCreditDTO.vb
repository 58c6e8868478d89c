''' <summary>
''' Groups two DateTime fields, two Double fields starting at 0.0, and strings starting as Nothing.
''' </summary>
Public Class OpCreditDTO

    Public fromdate As DateTime
    Public Todate As DateTime
    Public CreditLimit As Double = 0.0
    Public CustomerCode As String
    Public PatientNo As String
    Public Property Remarks As String
    Public beforecreditlimit As Double = 0.0

End Class
