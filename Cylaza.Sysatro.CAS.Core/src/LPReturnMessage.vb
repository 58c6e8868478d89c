''' <summary>
''' Wraps a single message string, initialized empty rather than Nothing.
''' </summary>
Public Class LPReturnMessage
    Public Property message As String = ""
End Class
