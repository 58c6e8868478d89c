' Exception that signals a diet booking clash; the parameterless constructor supplies a default
' message, the others pass the caller's message and inner exception through.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer


Public Class InPatDietBookingBLLException_DietScheduled
    Inherits Exception

    Public Sub New()
        MyBase.New("Diet Already Scheduled")
    End Sub

    Public Sub New(ByVal msg As String)
        MyBase.New(msg)
    End Sub

    Public Sub New(ByVal msg As String, ByVal inner As Exception)
        MyBase.New(msg, inner)
    End Sub
End Class
