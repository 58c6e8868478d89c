''' <summary>
''' DTO-derived holder with no initialisers. Its String properties start as Nothing, and both Date
''' properties start at Date's default value.
''' </summary>
Public Class CentralLinePatientsDto
    Inherits DTO
    Property SerialNo As String
    Property InsertDate As Date
    Property RemoveDate As Date
    Property MhCode As String
    Property UsCode As String
    Property PtNo As String
    Property IpNo As String
    Property DoCode As String
    Property CallFrom As String
End Class
