''' <summary>
''' One drug schedule (dosage frequency) of the frequency master: its code, description, status
''' and the times of day its doses fall on (FREQMAST and FREQDETL).
''' </summary>
Public Class DrugSchedulesDto
    Inherits DTO
    ''' <summary>
    ''' FM_CODE; 0 for a schedule not saved yet.
    ''' </summary>
    Public Property ScheduleCode As Double
    Public Property ScheduleDesc As String = ""
    Public Property Status As String = "Y"
    ''' <summary>
    ''' The dose times, FMNTime with its description FMCDesc (FMCode and ITCode are not used).
    ''' </summary>
    Public Property ScheduleTimes As New List(Of IPFreqDetl)
End Class
