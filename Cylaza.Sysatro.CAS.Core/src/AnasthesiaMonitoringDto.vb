''' <summary>
''' Holds one timed entry as read/write properties, each passing straight through to its own private
''' field with no validation or conversion. AN_CODE, Slno and PO_CODE are Long, TimeFrom and TimeTo
''' are Date, and URINE is Double. Every other reading, including ECG, NIBP, PULSE and TIDALVOLUME,
''' is kept as free text, so callers must parse any numbers themselves. Nothing compares TimeFrom
''' with TimeTo, so an entry whose TimeTo is earlier than TimeFrom is kept as given. Unset numbers
''' read as 0, unset dates as the Date default, and unset strings as Nothing.
''' </summary>
Public NotInheritable Class AnasthesiaMonitoringDto
    Inherits DTO

#Region "Variables"
    Private _AN_CODE As Long
    Private _Slno As Long
    Private _TimeFrom As Date
    Private _TimeTo As Date
    Private _Medication As String
    Private _INCISION As String
    Private _CLOSURE As String
    Private _ECG As String
    Private _NIBP As String
    Private _ARTBP As String
    Private _PULSE As String
    Private _PNS As String
    Private _VENTILATOR As String
    Private _TIDALVOLUME As String
    Private _FREQUENCY As String
    Private _PO_CODE As Long
    Private _FLUIDS As String
    Private _TORNIQUET As String
    Private _URINE As Double
#End Region

#Region "Properties"
    Public Property AN_CODE() As Long
        Get
            Return _AN_CODE
        End Get
        Set(ByVal value As Long)
            _AN_CODE = value
        End Set
    End Property

    Public Property Slno() As Long
        Get
            Return _Slno
        End Get
        Set(ByVal value As Long)
            _Slno = value
        End Set
    End Property

    Public Property TimeFrom() As Date
        Get
            Return _TimeFrom
        End Get
        Set(ByVal value As Date)
            _TimeFrom = value
        End Set
    End Property

    Public Property TimeTo() As Date
        Get
            Return _TimeTo
        End Get
        Set(ByVal value As Date)
            _TimeTo = value
        End Set
    End Property

    Public Property Medication() As String
        Get
            Return _Medication
        End Get
        Set(ByVal value As String)
            _Medication = value
        End Set
    End Property

    Public Property INCISION() As String
        Get
            Return _INCISION
        End Get
        Set(ByVal value As String)
            _INCISION = value
        End Set
    End Property

    Public Property CLOSURE() As String
        Get
            Return _CLOSURE
        End Get
        Set(ByVal value As String)
            _CLOSURE = value
        End Set
    End Property

    Public Property ECG() As String
        Get
            Return _ECG
        End Get
        Set(ByVal value As String)
            _ECG = value
        End Set
    End Property

    Public Property NIBP() As String
        Get
            Return _NIBP
        End Get
        Set(ByVal value As String)
            _NIBP = value
        End Set
    End Property

    Public Property ARTBP() As String
        Get
            Return _ARTBP
        End Get
        Set(ByVal value As String)
            _ARTBP = value
        End Set
    End Property

    Public Property PULSE() As String
        Get
            Return _PULSE
        End Get
        Set(ByVal value As String)
            _PULSE = value
        End Set
    End Property

    Public Property PNS() As String
        Get
            Return _PNS
        End Get
        Set(ByVal value As String)
            _PNS = value
        End Set
    End Property

    Public Property VENTILATOR() As String
        Get
            Return _VENTILATOR
        End Get
        Set(ByVal value As String)
            _VENTILATOR = value
        End Set
    End Property

    Public Property TIDALVOLUME() As String
        Get
            Return _TIDALVOLUME
        End Get
        Set(ByVal value As String)
            _TIDALVOLUME = value
        End Set
    End Property

    Public Property FREQUENCY() As String
        Get
            Return _FREQUENCY
        End Get
        Set(ByVal value As String)
            _FREQUENCY = value
        End Set
    End Property

    Public Property PO_CODE() As Long
        Get
            Return _PO_CODE
        End Get
        Set(ByVal value As Long)
            _PO_CODE = value
        End Set
    End Property

    Public Property FLUIDS() As String
        Get
            Return _FLUIDS
        End Get
        Set(ByVal value As String)
            _FLUIDS = value
        End Set
    End Property

    Public Property TORNIQUET() As String
        Get
            Return _TORNIQUET
        End Get
        Set(ByVal value As String)
            _TORNIQUET = value
        End Set
    End Property

    Public Property URINE() As Double
        Get
            Return _URINE
        End Get
        Set(ByVal value As Double)
            _URINE = value
        End Set
    End Property
#End Region

End Class
