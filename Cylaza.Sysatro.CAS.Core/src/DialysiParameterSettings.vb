''' <summary>
''' Min and Max limits for each reading. Every limit is a Double that starts at 0, so an
''' unconfigured pair runs from 0 to 0, and no setter checks that Min is not above Max.
''' </summary>
Public Class DialysiParameterSettings : Inherits DTO
    ''' <summary>
    ''' The Temprature pair holds its bounds as Doubles, so fractional limits such as 35.5 and 37.5
    ''' are stored as set. Only a pair with both values assigned describes a usable band.
    ''' </summary>
    Private _TempratureMin As Double
    Private _TempratureMax As Double
    ''' <summary>
    ''' Pulse, Respiration, SBP and DBP limits are Doubles, although HDPostAssessment keeps those
    ''' readings as Integers. The Integer widens when compared, so with a PulseMax of 100.5 a
    ''' reading of 100 compares below it and 101 above it.
    ''' </summary>
    Private _PulseMax As Double
    ''' <summary>
    ''' PulseMin is declared after PulseMax, but the order has no effect. Each field is read and
    ''' written only through its own property.
    ''' </summary>
    Private _PulseMin As Double
    Private _RespirationMax As Double
    Private _RespirationMin As Double
    Private _SBPMax As Double
    Private _SBPMin As Double
    Private _DBPMax As Double
    Private _DBPMin As Double
    ''' <summary>
    ''' Weight limits accept fractional values, so a band from 55.5 to 80.25 keeps both decimals.
    ''' </summary>
    Private _WeightMax As Double
    Private _WeightMin As Double
    ''' <summary>
    ''' The BF, VP and AP pairs follow the same pattern: two Doubles with no link between them.
    ''' Setting only a Max of 300 leaves the Min at 0, so the band runs from 0 to 300.
    ''' </summary>
    Private _BFMax As Double
    Private _BFMin As Double
    Private _VPMax As Double
    Private _VPMin As Double
    Private _APMax As Double
    Private _APMin As Double
    ''' <summary>
    ''' Oucode has no initializer and is Nothing until set, unlike the numeric limits, which default
    ''' to 0.
    ''' </summary>
    Private _Oucode As String
    ''' <summary>
    ''' Every property below passes straight through: the getter returns its field and the setter
    ''' stores the value unchanged, with no rounding, range check or event.
    ''' </summary>
    Public Property TempratureMin() As Double
        Get
            Return _TempratureMin
        End Get
        Set(ByVal value As Double)
            ' Negative, NaN and infinite values are stored as given. A NaN limit makes every
            ' less-than and greater-than comparison against it False, so a reading is then neither
            ' below nor above that bound.
            _TempratureMin = value
        End Set
    End Property
    Public Property TempratureMax() As Double
        Get
            Return _TempratureMax
        End Get
        Set(ByVal value As Double)
            _TempratureMax = value
        End Set
    End Property
    ''' <summary>
    ''' Setting PulseMax to 90 while PulseMin keeps its default 0 gives a band of 0 to 90. Setting
    ''' PulseMin to 95 afterwards gives 95 to 90. That is stored without complaint and leaves no
    ''' reading inside both bounds.
    ''' </summary>
    Public Property PulseMax() As Double
        Get
            Return _PulseMax
        End Get
        Set(ByVal value As Double)
            _PulseMax = value
        End Set
    End Property
    Public Property PulseMin() As Double
        Get
            Return _PulseMin
        End Get
        Set(ByVal value As Double)
            _PulseMin = value
        End Set
    End Property
    Public Property RespirationMax() As Double
        Get
            Return _RespirationMax
        End Get
        Set(ByVal value As Double)
            _RespirationMax = value
        End Set
    End Property
    Public Property RespirationMin() As Double
        Get
            Return _RespirationMin
        End Get
        Set(ByVal value As Double)
            _RespirationMin = value
        End Set
    End Property
    ''' <summary>
    ''' The SBP and DBP pairs are independent of each other, and nothing ties SBPMin to DBPMax or to
    ''' any other limit.
    ''' </summary>
    Public Property SBPMax() As Double
        Get
            Return _SBPMax
        End Get
        Set(ByVal value As Double)
            _SBPMax = value
        End Set
    End Property
    Public Property SBPMin() As Double
        Get
            Return _SBPMin
        End Get
        Set(ByVal value As Double)
            _SBPMin = value
        End Set
    End Property
    Public Property DBPMax() As Double
        Get
            Return _DBPMax
        End Get
        Set(ByVal value As Double)
            _DBPMax = value
        End Set
    End Property
    Public Property DBPMin() As Double
        Get
            Return _DBPMin
        End Get
        Set(ByVal value As Double)
            _DBPMin = value
        End Set
    End Property
    Public Property WeightMax() As Double
        Get
            Return _WeightMax
        End Get
        Set(ByVal value As Double)
            _WeightMax = value
        End Set
    End Property
    Public Property WeightMin() As Double
        Get
            Return _WeightMin
        End Get
        Set(ByVal value As Double)
            _WeightMin = value
        End Set
    End Property
    Public Property BFMax() As Double
        Get
            Return _BFMax
        End Get
        Set(ByVal value As Double)
            _BFMax = value
        End Set
    End Property
    Public Property BFMin() As Double
        Get
            Return _BFMin
        End Get
        Set(ByVal value As Double)
            _BFMin = value
        End Set
    End Property
    Public Property VPMax() As Double
        Get
            Return _VPMax
        End Get
        Set(ByVal value As Double)
            _VPMax = value
        End Set
    End Property
    Public Property VPMin() As Double
        Get
            Return _VPMin
        End Get
        Set(ByVal value As Double)
            _VPMin = value
        End Set
    End Property
    Public Property APMax() As Double
        Get
            Return _APMax
        End Get
        Set(ByVal value As Double)
            _APMax = value
        End Set
    End Property
    Public Property APMin() As Double
        Get
            Return _APMin
        End Get
        Set(ByVal value As Double)
            _APMin = value
        End Set
    End Property
    ''' <summary>
    ''' Oucode is the only String member. Its setter stores Nothing, an empty string or any text
    ''' unchanged, so code that reads it must allow for Nothing when no value was assigned.
    ''' </summary>
    Public Property Oucode() As String
        Get
            Return _Oucode
        End Get
        Set(ByVal value As String)
            _Oucode = value
        End Set
    End Property
End Class
