''' <summary>
''' Declares its properties explicitly Public. ProcMark is the only non-String value, and it starts
''' False.
''' </summary>
Public Class NurseProcRequestDto
    Public Property ProcUsCode As String
    Public Property ProcNurseRemarks As String
    Public Property ProcBmcSlno As String
    Public Property ProcPdCode As String
    Public Property ProcMark As Boolean
End Class
