''' <summary>
''' Standalone property bag with no logic. Every string starts as empty text, EcnNo starts at 0, and
''' CallDate and CallTime start at the Date default.
''' </summary>
Public Class NurseCallLogDto
    Public Property EcnNo As Integer
    Public Property CallDate As Date
    Public Property CallTime As Date
    Public Property CallType As String = ""
    Public Property Calledperson As String = ""
    Public Property Purpose As String = ""
    Public Property Remarks As String = ""
    Public Property RoutedTo As String = ""
    Public Property RoutedType As String = ""
    Public Property DpCode As String = ""
    Public Property UserCode As String = ""

End Class
