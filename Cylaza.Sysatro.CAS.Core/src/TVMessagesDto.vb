''' <summary>
''' Property bag for one message entry. Tsn_SLNO is a Double defaulting to 0, TscStatus defaults to
''' "Y", and the text fields start empty. The three Date properties have no initializer, so they
''' hold Date's default value until set. MultiClinics and Displays start as Nothing, so a caller
''' must create each list before adding items.
''' </summary>
Public Class TVMessagesDto

    Public Property Tsn_SLNO() As Double = 0
    Public Property MhCode() As String = ""
    Public Property TscTextMessage() As String = ""
    Public Property Tsc_MsgType() As String = ""
    Public Property TscStatus() As Char = "Y"
    Public Property UserCode() As String = ""
    Public Property Tsc_Date() As Date
    Public Property PeriodFrom() As Date
    Public Property PeriodTo() As Date
    Public Property SheduleType() As String = ""
    Public Property DisplayedIn() As String = ""
    Public Property TSC_FILETYPE() As String = ""
    Public Property TSC_FILELINK() As String = ""
    Public Property TSC_FILENAME() As String = ""

    Public Property MultiClinics() As List(Of TVMulticlinicsDto)

    Public Property Displays() As List(Of TVSpecificDisplaysDto)

End Class
