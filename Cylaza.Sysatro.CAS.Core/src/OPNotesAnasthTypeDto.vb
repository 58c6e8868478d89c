''' <summary>
''' Row type for OperationNotesDto.OPNotesAnasthTypeList, holding one AS_CODE per slno.
''' </summary>
Public NotInheritable Class OPNotesAnasthTypeDto
    Inherits DTO
    Public Property slno() As Integer
    Public Property AS_CODE() As [String]
    Public Property us_code() As [String]
End Class
