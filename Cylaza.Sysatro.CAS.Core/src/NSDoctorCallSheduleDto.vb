''' <summary>
''' Holds one schedule entry; DocRank and Repeatdays are Integers defaulting to zero.
''' </summary>
Public Class NSDoctorCallSheduleDto

    Public Sub New()
    End Sub
    Public Property DoCode() As String = ""
    Public Property DocRank() As Integer
    Public Property ScheduleDate() As DateTime
    Public Property Repeatdays() As Integer = 0
End Class
