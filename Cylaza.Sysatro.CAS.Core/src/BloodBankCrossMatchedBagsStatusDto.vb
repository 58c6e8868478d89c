''' <summary>
''' Groups bag status rows in ListForStatusUpdation alongside a RequestCode and an EndRequest
''' string.
''' </summary>
Public NotInheritable Class BloodBankCrossMatchedBagsStatusDto 
    Public Property ListForStatusUpdation() As List(Of BloodBankCrossMatchedBagsStatusDetailsDto)
    Public Property EndRequest() As String
    Public Property RequestCode() As String

End Class
