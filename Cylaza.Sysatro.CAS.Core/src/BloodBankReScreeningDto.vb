''' <summary>
''' Records one rescreening of a bag. Strings start as Nothing and ScreenDate starts as
''' Date.MinValue.
''' </summary>
Public NotInheritable Class BloodBankReScreeningDto
    Public Property BagNo As String
    Public Property ScreenDate As Date
    Public Property User As String
    Public Property ScreenedStatus As String
    Public Property Remarks As String
    Public Property IssuedStatus As String
End Class
