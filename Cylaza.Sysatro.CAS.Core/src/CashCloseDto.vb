''' <summary>
''' Extends DTO with a list of DenominationDto entries and a start date.
''' </summary>
Public NotInheritable Class CashCloseDto
    Inherits DTO

    Public Property DenomintionList As List(Of DenominationDto)
    Public Property StartDate As DateTime
End Class
