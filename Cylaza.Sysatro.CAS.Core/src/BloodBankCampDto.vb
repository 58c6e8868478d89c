''' <summary>
''' Holds one blood bank camp record keyed by a Long CampID, with date, place, address, remarks and
''' acting user.
''' </summary>
Public Class BloodBankCampDto
        Public Property CampID() As Long

    Public Property CampDate() As DateTime
    Public Property CampName() As String
    Public Property Place() As String
    Public Property Address() As String
    Public Property Remarks() As String
        Public Property User() As String

End Class
