''' <summary>
''' Pairs a DR_SLNO with an IC_CODE and keeps OLD_IC_CODE alongside it. Strings start empty and
''' integers start at zero.
''' </summary>
Public Class DeathIcdDto
    Inherits DTO
    Public Property DR_SLNO As String = ""
    Public Property IC_CODE As String = ""
    Public Property OLD_IC_CODE As String = ""
    Public Property ICC_VERSION As String = ""
    Public Property ODN_REPORT As Integer
    Public Property PRIMARY As Integer

End Class
