''' <summary>
''' The one or two values (date and/or time text) that a police-intimation option shows.
''' </summary>
Public Class PIoptionDataDto
    Public Property PIoptData1 As String = ""
    Public Property PIoptData2 As String = ""
End Class
