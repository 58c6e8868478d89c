''' <summary>
''' Groups settings held as strings: the four code and name properties start as Nothing, and the
''' other seven start with one-letter values, five "N", timeBasokenBase "T" and Standby "Y".
''' </summary>
Public Class CasParameters
    Public Property hocode As String
    Public Property hospitalNAme As String
    Public Property counterCode As String
    Public Property counterName As String
    Public Property smsResults As String = "N"
    Public Property canccellationRemarks As String = "N"
    Public Property showAminities As String = "N"
    Public Property timeFormat As String = "N"
    Public Property timeBasokenBase As String = "T"
    Public Property CollectFees As String = "N"
    Public Property Standby As String = "Y"

End Class
