''' <summary>
''' Adds no members to DTO, so an instance carries only what DTO itself defines.
''' </summary>
Public Class TheaterDTO
    Inherits DTO

End Class
