''' <summary>
''' Row type for OperationNotesDto.OPNotesScrubList, pairing SCRUBNURSECODE with SCRUBNURSENAME per
''' slno.
''' </summary>
Public NotInheritable Class OPNotesScrubDto
    Inherits DTO
    Public Property slno() As Integer
    Public Property SCRUBNURSECODE() As [String]
    Public Property SCRUBNURSENAME() As [String]
    Public Property us_code() As [String]
End Class
