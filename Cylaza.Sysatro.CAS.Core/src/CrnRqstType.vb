''' <summary>
''' Request type whose code and description default to empty strings and whose status defaults to
''' "Y".
''' </summary>
Public Class CrnRqstType
    Public Property CRC_STATUS As Char = "Y"
    Public Property CRC_DESC As String = ""
    Public Property CR_CODE As String = ""
End Class
