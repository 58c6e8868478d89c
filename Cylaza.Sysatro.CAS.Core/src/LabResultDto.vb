''' <summary>
''' Adds sample, request and procedure text fields to DTO, each starting as Nothing.
''' </summary>
Public Class LabResultDto
    Inherits DTO
    Public Property SampleCollected As String
    Public Property RequestNo As String
    Public Property ProcedureCode As String
End Class
