' Carries one timed vitals entry as plain properties; the class only stores its flags and never
' checks them.
Option Strict Off
Option Explicit On
Public NotInheritable Class TransfusionMultiVitalsDto
    Public Property Hour() As Integer
    Public Property Minute() As Integer
    Public Property Temp() As Integer
    Public Property Sbp() As Integer
    Public Property Dbp() As Integer
    ''' <summary>
    ''' Pulse and Resp are strings, unlike the integer readings above.
    ''' </summary>
    Public Property Pulse() As String
    Public Property Resp() As String
    Public Property Observation() As String
    Public Property Remarks() As String
    Public Property Nr_slno() As String
    Public Property Removed() As Boolean
    Public Property Saved() As Boolean
    Public Property edited() As Boolean

End Class
