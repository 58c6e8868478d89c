''' <summary>
''' Extends DTO with a single NR_SLNO string, which starts as Nothing.
''' </summary>
Public Class DelregNurseDto
    Inherits DTO
    Public Property NR_SLNO As String
End Class
