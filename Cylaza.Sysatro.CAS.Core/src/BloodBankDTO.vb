''' <summary>
''' An empty class that declares no members and no base type.
''' </summary>
Public Class BloodBankDTO
End Class
