''' <summary>
''' The element type of CashCloseDto's DenomintionList, holding a serial, a type character, a
''' decimal value, currency and coin counts, and adUserCode.
''' </summary>
Public Class DenominationDto
    Inherits DTO

    Public Property DenominationSerial As Integer

    Public Property DenominatioType As Char

    Public Property DenominationValue As Decimal
    Public Property NoOfCurrency As Integer
    Public Property NoOfCoin As Integer
    Public Property adUserCode As String
End Class
