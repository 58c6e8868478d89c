''' <summary>
''' Gathers the values of one record into plain read/write properties, each storing exactly what it
''' is given in its own private field. Only AN_CODE and PO_CODE are Long, and only AN_DATE,
''' AN_TIMEFROM and AN_TIMETO are Date. Every other field is a string, including VSC_SLNO and
''' BLOODLOSS. DURSURGERY and DURANAESTHASIA keep their amounts apart from DURSURGERY_UNIT and
''' DURANAESTHASIA_UNIT, so reading a duration needs both fields of the pair, and neither field is
''' checked. AN_TIMEFROM is never compared with AN_TIMETO or AN_DATE. Unset strings read as Nothing
''' and unset numbers as 0.
''' </summary>
Public NotInheritable Class AnasthesiaRecordDto
    Inherits DTO

#Region "Variables"
    Private _AN_CODE As Long
    Private _PT_NO As String
    Private _IP_NO As String
    Private _OPIP As String
    Private _VSC_SLNO As String
    Private _DO_CODE As String
    Private _DP_CODE As String
    Private _US_CODE As String
    Private _AN_DATE As Date
    Private _ORNO As String
    Private _NPOSTATUS As String
    Private _PHSTATUS As String
    Private _AN_TIMEFROM As Date
    Private _AN_TIMETO As Date
    Private _INCISION As String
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
    Private _LARYNGOSCOPY As String
    Private _AIRWAY_PACK As String
    Private _REGIONAL_DETAILS As String
    Private _BLOODLOSS As String
    Private _DURSURGERY As String
    Private _DURANAESTHASIA As String
    Private _SPECIALINSTRUCT As String
    Private _INTRAOP_INVEST As String
    Private _INTRAOP_COURSE As String
    Private _DURSURGERY_UNIT As String
    Private _DURANAESTHASIA_UNIT As String
    Private _BLOOD_UNIT As String
    Private _AN_MEDICINE As String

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

    Public Property PT_NO() As String
        Get
            Return _PT_NO
        End Get
        Set(ByVal value As String)
            _PT_NO = value
        End Set
    End Property

    Public Property IP_NO() As String
        Get
            Return _IP_NO
        End Get
        Set(ByVal value As String)
            _IP_NO = value
        End Set
    End Property

    Public Property OPIP() As String
        Get
            Return _OPIP
        End Get
        Set(ByVal value As String)
            _OPIP = value
        End Set
    End Property

    Public Property VSC_SLNO() As String
        Get
            Return _VSC_SLNO
        End Get
        Set(ByVal value As String)
            _VSC_SLNO = value
        End Set
    End Property

    Public Property DO_CODE() As String
        Get
            Return _DO_CODE
        End Get
        Set(ByVal value As String)
            _DO_CODE = value
        End Set
    End Property

    Public Property DP_CODE() As String
        Get
            Return _DP_CODE
        End Get
        Set(ByVal value As String)
            _DP_CODE = value
        End Set
    End Property

    Public Property US_CODE() As String
        Get
            Return _US_CODE
        End Get
        Set(ByVal value As String)
            _US_CODE = value
        End Set
    End Property

    Public Property AN_DATE() As Date
        Get
            Return _AN_DATE
        End Get
        Set(ByVal value As Date)
            _AN_DATE = value
        End Set
    End Property

    Public Property ORNO() As String
        Get
            Return _ORNO
        End Get
        Set(ByVal value As String)
            _ORNO = value
        End Set
    End Property

    Public Property NPOSTATUS() As String
        Get
            Return _NPOSTATUS
        End Get
        Set(ByVal value As String)
            _NPOSTATUS = value
        End Set
    End Property

    Public Property PHSTATUS() As String
        Get
            Return _PHSTATUS
        End Get
        Set(ByVal value As String)
            _PHSTATUS = value
        End Set
    End Property

    Public Property AN_TIMEFROM() As Date
        Get
            Return _AN_TIMEFROM
        End Get
        Set(ByVal value As Date)
            _AN_TIMEFROM = value
        End Set
    End Property

    Public Property AN_TIMETO() As Date
        Get
            Return _AN_TIMETO
        End Get
        Set(ByVal value As Date)
            _AN_TIMETO = value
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

    Public Property LARYNGOSCOPY() As String
        Get
            Return _LARYNGOSCOPY
        End Get
        Set(ByVal value As String)
            _LARYNGOSCOPY = value
        End Set
    End Property

    Public Property AIRWAY_PACK() As String
        Get
            Return _AIRWAY_PACK
        End Get
        Set(ByVal value As String)
            _AIRWAY_PACK = value
        End Set
    End Property

    Public Property REGIONAL_DETAILS() As String
        Get
            Return _REGIONAL_DETAILS
        End Get
        Set(ByVal value As String)
            _REGIONAL_DETAILS = value
        End Set
    End Property

    Public Property BLOODLOSS() As String
        Get
            Return _BLOODLOSS
        End Get
        Set(ByVal value As String)
            _BLOODLOSS = value
        End Set
    End Property

    Public Property DURSURGERY() As String
        Get
            Return _DURSURGERY
        End Get
        Set(ByVal value As String)
            _DURSURGERY = value
        End Set
    End Property

    Public Property DURANAESTHASIA() As String
        Get
            Return _DURANAESTHASIA
        End Get
        Set(ByVal value As String)
            _DURANAESTHASIA = value
        End Set
    End Property

    Public Property SPECIALINSTRUCT() As String
        Get
            Return _SPECIALINSTRUCT
        End Get
        Set(ByVal value As String)
            _SPECIALINSTRUCT = value
        End Set
    End Property

    Public Property INTRAOP_INVEST() As String
        Get
            Return _INTRAOP_INVEST
        End Get
        Set(ByVal value As String)
            _INTRAOP_INVEST = value
        End Set
    End Property

    Public Property INTRAOP_COURSE() As String
        Get
            Return _INTRAOP_COURSE
        End Get
        Set(ByVal value As String)
            _INTRAOP_COURSE = value
        End Set
    End Property

    Public Property DURSURGERY_UNIT() As String
        Get
            Return _DURSURGERY_UNIT
        End Get
        Set(ByVal value As String)
            _DURSURGERY_UNIT = value
        End Set
    End Property

    Public Property DURANAESTHASIA_UNIT() As String
        Get
            Return _DURANAESTHASIA_UNIT
        End Get
        Set(ByVal value As String)
            _DURANAESTHASIA_UNIT = value
        End Set
    End Property

    Public Property BLOOD_UNIT() As String
        Get
            Return _BLOOD_UNIT
        End Get
        Set(ByVal value As String)
            _BLOOD_UNIT = value
        End Set
    End Property

    Public Property AN_MEDICINE() As String
        Get
            Return _AN_MEDICINE
        End Get
        Set(ByVal value As String)
            _AN_MEDICINE = value
        End Set
    End Property
#End Region

End Class
