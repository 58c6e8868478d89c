''' <summary>
''' Pairs doctor, speciality and procedure codes with display settings on the DTO base; both
''' Booleans start False and the String codes stay Nothing until set.
''' </summary>
Public Class DocLabResultsDto
    Inherits DTO

    Public Property DocProcdureCode As String
    Public Property SpecCode As String
    Public Property DocCode As String
    Public Property ProcCode As String
    Public Property ClinicalProCode As String

    Public Property Favourite As Boolean = False

    Public Property NickName As String
    Public Property SortOrder As Integer

    Public Property DefaultValue As Boolean = False

End Class
