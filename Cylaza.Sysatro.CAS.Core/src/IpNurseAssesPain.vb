''' <summary>
''' Plain mutable record for one pain entry, gathered in NsipassessmentDto.LstIpNursePain; it does
''' not inherit DTO.
''' </summary>
Public Class IpNurseAssesPain

    Public Property NCHCode As Integer
    Public Property IPN_SLNO As Integer
    Public Property NpIntensity As String
    Public Property NpFrequency As String
    Public Property NpLocation As String
    Public Property NpDuration As String
    Public Property NPRadiation As String
    Public Property NACode As Integer
    Public Property IPN_ORDER As Integer
    Public Property NPD_DATE As Date
    Public Property UserCode As String
    Public Property NpINTERVENTION As String
    Public Property NPD_AddDATE As Date
    ''' <summary>
    ''' Only this property has an initializer, so the other Strings start as Nothing and the
    ''' Integers and Dates start at zero and Date.MinValue.
    ''' </summary>
    Public Property ipncntlist As String = ""

End Class
