''' <summary>
''' Holds one component line of a blood request, matched to its header by BloodRequestCode and
''' ordered by SortOrder.
''' </summary>
Public NotInheritable Class BloodBankBloodRequestDETAILSDto
    Public Property BloodRequestCode() As String
    Public Property SortOrder() As Integer
    Public Property Component() As String
    Public Property Type() As String
    Public Property Pints() As Integer
End Class
