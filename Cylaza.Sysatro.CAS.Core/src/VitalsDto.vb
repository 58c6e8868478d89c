' Holds one set of vital-sign readings, keyed by serial, patient and visit numbers, as a sealed
' class that inherits DTO and carries no logic of its own; callers set and read its
' auto-implemented properties directly.
#Region " Imported Namespace "
#End Region

Public NotInheritable Class VitalsDto
    Inherits DTO


    ''' <summary>
    ''' String properties such as this one start as Nothing, not as an empty string, until they are
    ''' assigned.
    ''' </summary>
    Public Property SerialNo() As String

    Public Property PatientNo() As String

    Public Property VisitNo() As String

    Public Property DoCode() As String

    ''' <summary>
    ''' DateTime is a value type, so an unset VitalDate reads as DateTime.MinValue rather than
    ''' Nothing.
    ''' </summary>
    Public Property VitalDate() As DateTime

    ''' <summary>
    ''' The explicit False matches the default Boolean value in VB.
    ''' </summary>
    Public Property haveDate() As Boolean = False

    ''' <summary>
    ''' Numeric properties default to zero, so a stored zero looks the same as a reading that was
    ''' never set.
    ''' </summary>
    Public Property Temperatue() As Double

    Public Property Pulse() As Integer

    Public Property Respiration() As Integer

    Public Property SBP() As Integer

    Public Property DBP() As Integer

    Public Property Weight() As Double

    Public Property Height() As Double

    Public Property HeadCircumference() As Double

    Public Property ApgarScore() As Double

    Public Property AbdominalGirth() As Double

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

    Public Property EWS() As Double

    Public Property OpnKey() As Integer

    ''' <summary>
    ''' Like VitalDate, an unset VisitDate reads as DateTime.MinValue.
    ''' </summary>
    Public Property VisitDate() As DateTime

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

    Public Property BSA() As Double

    Public Property DvcType() As String

    Public Property DvnOrder() As String

    ''' <summary>
    ''' Unlike the other strings, these three start as "N" instead of Nothing.
    ''' </summary>
    Public Property DvcOpActive() As String = "N"

    Public Property DvcIpActive() As String = "N"

    Public Property sZeroValue() As String = "N"

    Public Property FiO2() As Double

    Public Property PaO2() As Double

    Public Property GSCscore() As Double

End Class
