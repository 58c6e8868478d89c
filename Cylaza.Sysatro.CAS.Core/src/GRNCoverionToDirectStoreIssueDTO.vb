''' <summary>
''' A plain data holder with no logic. Each String property starts as an empty string, so none is
''' Nothing until a caller assigns it.
''' </summary>
Public Class GRNCoverionToDirectStoreIssueDTO
    Public Property OuCode As String = ""
    Public Property SIC_DESTSTCODE As String = ""
    ''' <summary>
    ''' This is a Char with no initializer, so it holds Chr(0) until set, unlike the empty-string
    ''' defaults around it.
    ''' </summary>
    Public Property OucType As Char
    Public Property GrcSlno As String = ""
    Public Property PucSlno As String = ""
    Public Property StCode As String = ""
    Public Property IssuedBy As String = ""
    Public Property ReceivedBy As String = ""
    Public Property MhCode As String = ""
    Public Property UsCode As String = ""
    Public Property DestMhCode As String = ""
    Public Property ManualIndent As String = ""
End Class
