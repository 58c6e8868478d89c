''' <summary>
''' Holds one pair of public string fields, both initialised empty rather than Nothing.
''' </summary>
Public Class EclaimSettingsDto
    Public PARAMID As String = ""
    Public PARAMVALUE As String = ""
End Class
