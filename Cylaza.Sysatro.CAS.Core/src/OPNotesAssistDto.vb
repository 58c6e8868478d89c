''' <summary>
''' Row type for OperationNotesDto.OPNotesAssistList, declaring the same five properties as
''' OPNotesSurgeonDto.
''' </summary>
Public NotInheritable Class OPNotesAssistDto
    Inherits DTO
    Public Property slno() As Integer
    Public Property asst_code() As [String]
    Public Property asst_name() As [String]
    Public Property SURGASST() As Integer
    Public Property us_code() As [String]
End Class
