''' <summary>
''' Holds one call record as plain properties; Strings default to empty, while CallDate and CallTime
''' are separate DateTime values left at DateTime.MinValue until set.
''' </summary>
Public Class NSDoctorCallDetailsDto

    Public Sub New()
    End Sub

    Public Property DoCode() As String = ""
    Public Property DepCode() As String = ""
    Public Property CallDate() As DateTime
    Public Property CallTime() As DateTime
    Public Property CallStatus() As String = ""
    Public Property CallPurpose() As String = ""
    ''' <summary>
    ''' A String, not a Boolean.
    ''' </summary>
    Public Property IsCallAttended() As String = ""
    Public Property PatientNo() As String = ""
    Public Property IPNo() As String = ""
    Public Property VisitNo() As String = ""
End Class
