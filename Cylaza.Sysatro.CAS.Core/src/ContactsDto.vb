''' <summary>
''' Holds one contact record inheriting DTO; none of the properties has an initializer, so the
''' strings start as Nothing and both integer codes as zero.
''' </summary>
Public Class ContactsDto
    Inherits DTO
    Public Property ContactCode As Integer
    Public Property ContactGroupCode As Integer
    Public Property ContactName As String
    Public Property ContacatPerson As String
    Public Property ContactPhone As String
    Public Property ContactMobile As String
    Public Property ContactEmail As String
    Public Property ContactLocation As String
    Public Property ConatctAddress As String
    Public Property ContactAltPerson As String
    Public Property ContactStatus As String
End Class
