''' <summary>
''' One set of vital-sign readings for a visit, as plain properties: identifiers held as strings,
''' measurements as Double or Integer, and two dates. Numeric fields read 0 when unset, so a zero
''' reading and a missing one look the same here.
''' </summary>
Public Class ICUVitalSignsDto
    Inherits DTO

    Public Property SerialNo() As String
    Public Property PatientNo() As String
    Public Property VisitNo() As String
    Public Property DoCode() As String
    Public Property VitalDate() As Date
    ''' <summary>
    ''' VitalDate cannot hold Nothing and reads 1/1/0001 when unset; this Boolean, False by default,
    ''' sits beside it as a separate flag.
    ''' </summary>
    Public Property haveDate() As Boolean = False
    Public Property Temperatue() As Double
    Public Property Pulse() As Integer
    Public Property Respiration() As Integer
    Public Property SBP() As Integer
    Public Property DBP() As Integer
    Public Property Weight() As Double
    Public Property Height() As Double
    Public Property BMI() As Double
    Public Property HR() As Integer
    Public Property HeadC() As Double
    Public Property BirthWeight() As Double
    Public Property WC() As Double
    Public Property HipC() As Double
    Public Property MidArmC() As Double
    Public Property HeadNeckC() As Double
    Public Property SPO2() As Integer
    Public Property CRT() As Integer
    Public Property BGLevel() As Integer
    Public Property PainScore() As Double
    Public Property OpnKey() As Integer
    Public Property VisitDate() As Date
    Public Property ETCO2() As Double
    Public Property PCO2() As Double
    Public Property HCO3() As Double
    Public Property CVP() As Double
    Public Property pH() As Double
    Public Property FHS() As Double
    Public Property IpNo() As String
    Public Property DataFrom() As String
    Public Property VisitStatus() As String
    Public Property RBS() As Double
    Public Property BowelWash() As String
    ''' <summary>
    ''' Starts as an empty string, while SerialNo and the other string fields stay Nothing until
    ''' set.
    ''' </summary>
    Public Property VTSLNO() As String = ""

End Class
