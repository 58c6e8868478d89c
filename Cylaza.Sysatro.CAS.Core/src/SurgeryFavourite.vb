' Sealed DTO subclass that links a Favourite value to srCode, DoCode and MhCode strings.
Imports Cylaza.Sysatro.CAS.Infrastructure

Public NotInheritable Class SurgeryFavourite : Inherits DTO
    Public Property Favourite As String
    Public Property srCode As String
    Public Property DoCode As String
    Public Property MhCode As String
End Class
