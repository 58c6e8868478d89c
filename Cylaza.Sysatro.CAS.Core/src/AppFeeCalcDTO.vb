''' <summary>
''' Pairs a date with a doctor string, and neither has a default value.
''' </summary>
Public Class AppFeeCalcDTO

    Public Property RequiredDate As Date
    Public Property Doctor As String
End Class
