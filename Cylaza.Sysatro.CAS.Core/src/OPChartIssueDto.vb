''' <summary>
''' Holds eleven string properties, each starting as an empty string so it stays non-Nothing unless
''' a caller assigns Nothing, and adds no methods to DTO.
''' </summary>
Public Class OPChartIssueDto
    Inherits DTO
    Public Property PTNO As String = ""
    Public Property RRCDESC As String = ""
    Public Property RRCCANCEL As String = ""
    Public Property USCODE As String = ""
    Public Property RRDDATE As String = ""
    Public Property RRSLNO As String = ""
    Public Property RRCREQBY As String = ""
    Public Property RRCCHATOUTSTATUS As String = ""
    Public Property OUCODE As String = ""
    Public Property RRCTAKEN As String = ""
    Public Property RRCMHCODE As String = ""


End Class
