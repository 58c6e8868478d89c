''' <summary>
''' Carries one summary entry inheriting DTO; EnterDate's Nothing initializer yields
''' DateTime.MinValue, and USCode onward lack initializers, so their strings start as Nothing and
''' numbers as zero.
''' </summary>
Public Class ClinicalSummaryDto
    Inherits DTO
    Public Property Description As String = ""
    Public Property ColumnName As String = ""
    Public Property DisplayDesc As String = ""
    Public Property EnterDate As DateTime = Nothing
    Public Property USCode As String
    Public Property CVSLNO As String
    Public Property TRSLNO As String
    Public Property IPNO As String
    Public Property OPNKEY As Long
    Public Property DOCODE As String
    Public Property SlNo As Integer
    Public Property Status As String
    Public Property PatientNo As String


End Class
