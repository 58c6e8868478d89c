''' <summary>
''' Carries a single code on the DTO base, defaulting to an empty string.
''' </summary>
Public Class ICDSDto
    Inherits DTO


    Public Property Ic_code() As String = ""

End Class
