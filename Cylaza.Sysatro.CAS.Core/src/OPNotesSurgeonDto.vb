''' <summary>
''' Row type for OperationNotesDto.OPNotesSurgeonList, declaring the same five properties as
''' OPNotesAssistDto.
''' </summary>
Public NotInheritable Class OPNotesSurgeonDto
    Inherits DTO
    Public Property slno() As Integer
    Public Property asst_code() As [String]
    Public Property asst_name() As [String]
    Public Property SURGASST() As Integer
    Public Property us_code() As [String]
End Class
