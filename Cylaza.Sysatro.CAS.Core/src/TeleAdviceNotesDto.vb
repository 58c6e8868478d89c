''' <summary>
''' Carries one tele-advice note for a patient, with empty-string defaults. CallDate and PresDate
''' stay at DateTime.MinValue until assigned.
''' </summary>
Public Class TeleAdviceNotesDto
    Inherits DTO
    Public Property OpKey As String = ""
    Public Property PtNo As String = ""
    Public Property CallDate As DateTime
    Public Property PresDate As DateTime
    Public Property StrAdvice As String = ""
    Public Property DocCode As String = ""
    Public Property DocName As String = ""
    Public Property DeptCode As String = ""
    Public Property DeptName As String = ""
    Public Property AdvType As String = ""

End Class
