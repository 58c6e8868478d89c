''' <summary>
''' Holds one code string that starts empty rather than Nothing.
''' </summary>
Public Class AminitiesDto
    Public Property AmCode As String = ""

End Class
