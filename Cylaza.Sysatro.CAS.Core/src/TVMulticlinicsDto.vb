''' <summary>
''' Wraps a single string, defaulting to empty, as the element type of TVMessagesDto.MultiClinics.
''' </summary>
Public Class TVMulticlinicsDto

    Public Property Clinics() As String = ""

End Class
