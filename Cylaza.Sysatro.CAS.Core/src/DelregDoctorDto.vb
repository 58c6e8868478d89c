''' <summary>
''' Extends DTO with a single Docode string, which starts as Nothing.
''' </summary>
Public Class DelregDoctorDto
    Inherits DTO
    Public Property Docode As String
End Class
