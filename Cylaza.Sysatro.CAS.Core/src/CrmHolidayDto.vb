''' <summary>
''' Holiday entry with its date, description, code and user code, plus an Integer flag and a year
''' held as a string.
''' </summary>
Public Class CrmHolidayDto
    Public Property HOD_DATE As DateTime
    Public Property HOC_DESC As String
    Public Property HOC_MHCODE As String
    Public Property US_CODE As String
    Public Property flag As Integer
    Public Property year As String
End Class
