''' <summary>
''' Holds three text values, each starting empty, with no logic.
''' </summary>
Public Class ClinicalsummaryTransDto
    Public Property ClinicSummaryText As String = ""
    Public Property ColumnName As String = ""
    Public Property textmode As String = ""
End Class
