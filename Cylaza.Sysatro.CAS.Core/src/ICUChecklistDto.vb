' Holds one checklist-style set of text entries together with identifiers and a single date, each
' as a private field behind a plain read-write property. Getters and setters only move values in
' and out, and no member validates, links or computes. What a caller stores is therefore exactly
' what is read back. Unlike the other record classes in this set, it has ICD_DATE without an
' ICD_TIME member and ends with ICN_NO instead of an *_SLNO string. Instances share no state, so
' no call order is needed.
Imports System
Public Class ICUChecklistDto

    Private _IP_NO As String
    Public Property IP_NO() As String
        Get
            Return _IP_NO
        End Get
        Set(ByVal Value As String)
            _IP_NO = Value
        End Set
    End Property
    Private _DO_CODE As String
    Public Property DO_CODE() As String
        Get
            Return _DO_CODE
        End Get
        Set(ByVal Value As String)
            _DO_CODE = Value
        End Set
    End Property
    ''' <summary>
    ''' This is the record's only date. With no separate time member, two entries on the same day
    ''' differ here only if the Date values themselves carry different time parts. Left unset, it
    ''' reads back as Date.MinValue.
    ''' </summary>
    Private _ICD_DATE As Date
    Public Property ICD_DATE() As Date
        Get
            Return _ICD_DATE
        End Get
        Set(ByVal Value As Date)
            _ICD_DATE = Value
        End Set
    End Property
    ''' <summary>
    ''' Every checklist entry from Bath down to Glucometer is a String rather than a Boolean. Any
    ''' text, including an empty string or Nothing, is stored as given, and no member maps a value
    ''' to done or not done.
    ''' </summary>
    Private _Bath As String
    Public Property Bath() As String
        Get
            Return _Bath
        End Get
        Set(ByVal Value As String)
            _Bath = Value
        End Set
    End Property
    Private _Foleycare As String
    Public Property Foleycare() As String
        Get
            Return _Foleycare
        End Get
        Set(ByVal Value As String)
            _Foleycare = Value
        End Set
    End Property
    Private _Backrub As String
    Public Property Backrub() As String
        Get
            Return _Backrub
        End Get
        Set(ByVal Value As String)
            _Backrub = Value
        End Set
    End Property
    Private _IVTubingChange As String
    Public Property IVTubingChange() As String
        Get
            Return _IVTubingChange
        End Get
        Set(ByVal Value As String)
            _IVTubingChange = Value
        End Set
    End Property
    Private _SiteCare As String
    Public Property SiteCare() As String
        Get
            Return _SiteCare
        End Get
        Set(ByVal Value As String)
            _SiteCare = Value
        End Set
    End Property
    Private _Trachcare As String
    Public Property Trachcare() As String
        Get
            Return _Trachcare
        End Get
        Set(ByVal Value As String)
            _Trachcare = Value
        End Set
    End Property
    Private _Labwork As String
    Public Property Labwork() As String
        Get
            Return _Labwork
        End Get
        Set(ByVal Value As String)
            _Labwork = Value
        End Set
    End Property
    ''' <summary>
    ''' The equipment-related entries from ArterialLine to Glucometer are independent of one
    ''' another. Setting one never clears or implies another, so a partly filled checklist is a
    ''' valid state for this object.
    ''' </summary>
    Private _ArterialLine As String
    Public Property ArterialLine() As String
        Get
            Return _ArterialLine
        End Get
        Set(ByVal Value As String)
            _ArterialLine = Value
        End Set
    End Property
    Private _Tansducer As String
    Public Property Tansducer() As String
        Get
            Return _Tansducer
        End Get
        Set(ByVal Value As String)
            _Tansducer = Value
        End Set
    End Property
    Private _Equipment As String
    Public Property Equipment() As String
        Get
            Return _Equipment
        End Get
        Set(ByVal Value As String)
            _Equipment = Value
        End Set
    End Property
    Private _IVpump As String
    Public Property IVpump() As String
        Get
            Return _IVpump
        End Get
        Set(ByVal Value As String)
            _IVpump = Value
        End Set
    End Property
    Private _Pressuremonitor As String
    Public Property Pressuremonitor() As String
        Get
            Return _Pressuremonitor
        End Get
        Set(ByVal Value As String)
            _Pressuremonitor = Value
        End Set
    End Property
    Private _NonInvasive As String
    Public Property NonInvasive() As String
        Get
            Return _NonInvasive
        End Get
        Set(ByVal Value As String)
            _NonInvasive = Value
        End Set
    End Property
    ''' <summary>
    ''' BloodPressure and Temperature are strings as well, so a reading like "120/80" is kept whole.
    ''' Splitting it into two numbers or checking its range has to happen outside this class.
    ''' </summary>
    Private _BloodPressure As String
    Public Property BloodPressure() As String
        Get
            Return _BloodPressure
        End Get
        Set(ByVal Value As String)
            _BloodPressure = Value
        End Set
    End Property
    Private _Temperature As String
    Public Property Temperature() As String
        Get
            Return _Temperature
        End Get
        Set(ByVal Value As String)
            _Temperature = Value
        End Set
    End Property
    Private _CardiacOutput As String
    Public Property CardiacOutput() As String
        Get
            Return _CardiacOutput
        End Get
        Set(ByVal Value As String)
            _CardiacOutput = Value
        End Set
    End Property
    Private _Iabp As String
    Public Property Iabp() As String
        Get
            Return _Iabp
        End Get
        Set(ByVal Value As String)
            _Iabp = Value
        End Set
    End Property
    Private _Glucometer As String
    Public Property Glucometer() As String
        Get
            Return _Glucometer
        End Get
        Set(ByVal Value As String)
            _Glucometer = Value
        End Set
    End Property
    ''' <summary>
    ''' PT_NO and US_CODE repeat the identifier pattern of the other classes: plain text with no
    ''' format or uniqueness check.
    ''' </summary>
    Private _PT_NO As String
    Public Property PT_NO() As String
        Get
            Return _PT_NO
        End Get
        Set(ByVal Value As String)
            _PT_NO = Value
        End Set
    End Property
    Private _US_CODE As String
    Public Property US_CODE() As String
        Get
            Return _US_CODE
        End Get
        Set(ByVal Value As String)
            _US_CODE = Value
        End Set
    End Property
    ''' <summary>
    ''' ICN_NO is the last member and is also plain text. The object does not generate it or check
    ''' it for repeats, so whoever builds the record must supply it.
    ''' </summary>
    Private _ICN_NO As String
    Public Property ICN_NO() As String
        Get
            Return _ICN_NO
        End Get
        Set(ByVal Value As String)
            _ICN_NO = Value
        End Set
    End Property

End Class
