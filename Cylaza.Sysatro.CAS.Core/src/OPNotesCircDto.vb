''' <summary>
''' Row type for OperationNotesDto.OPNotesCircList, pairing CIRCULATINGCODE with CIRCULATINGENAME
''' per slno.
''' </summary>
Public NotInheritable Class OPNotesCircDto
    Inherits DTO
    Public Property slno() As Integer
    Public Property CIRCULATINGCODE() As [String]
    Public Property CIRCULATINGENAME() As [String]
    Public Property us_code() As [String]
End Class
