''' <summary>
''' Holds one bag number, set to an empty string when constructed.
''' </summary>
Public Class BloodBankBagRescreeningDto
    Public Property BagNo As String
    Public Sub New()
        BagNo = ""
    End Sub
End Class
