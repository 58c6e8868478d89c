''' <summary>
''' Holds six string fields that start empty and two Date fields, PgdEntDate and PgdEdtDate, which
''' read as Date.MinValue until set.
''' </summary>
Public Class PedigreeDto : Inherits DTO
    Public Property PgnSlNo As String = ""
    Public Property PgdEntDate As Date
    Public Property PtNo As String = ""
    Public Property VscSlNo As String = ""
    Public Property IpNo As String = ""
    Public Property DoCode As String = ""
    Public Property PgcDet As String = ""
    Public Property PgdEdtDate As Date
End Class
