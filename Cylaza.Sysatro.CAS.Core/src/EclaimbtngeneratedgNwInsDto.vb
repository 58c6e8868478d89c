''' <summary>
''' Sealed pair of codes, each Nothing until set, listed in SubComponents.
''' </summary>
Public NotInheritable Class EclaimbtngeneratedgNwInsDto
    Public Property Pocode As String
    Public Property Incode As String
End Class
