''' <summary>
''' Row type for OperationNotesDto.OPNotesanasthList, pairing aneasth_code with aneasth_name per
''' slno.
''' </summary>
Public NotInheritable Class OPNotesAnasthDto
    Inherits DTO
    Public Property slno() As Integer
    Public Property aneasth_code() As [String]
    Public Property aneasth_name() As [String]
    Public Property us_code() As [String]
End Class
