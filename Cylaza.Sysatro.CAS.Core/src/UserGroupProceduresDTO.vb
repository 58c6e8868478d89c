''' <summary>
''' Pairs a text PGCode with an integer UGCode; PGCode starts as Nothing.
''' </summary>
Public Class UserGroupProceduresDTO
    Inherits DTO
    Public Property PGCode As String
    Public Property UGCode As Integer
End Class
