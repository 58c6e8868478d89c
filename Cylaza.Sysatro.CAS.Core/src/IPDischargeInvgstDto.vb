''' <summary>
''' Holds one record of sixteen values behind plain read-write properties that store and return each
''' value unchanged, with no validation, derivation or ordering logic. Dsslno and IPno have the same
''' names and types as the first two properties of IPDischargeDto, but nothing in either class links
''' a record of one to a record of the other. Any such matching is left to the code that fills them.
''' </summary>
Public Class IPDischargeInvgstDto
    Private _Dsslno As Long
    Private _IPno As String
    Private _BMC_SLNO As String
    ''' <summary>
    ''' _BMC_CNT is held as text, so any arithmetic on it needs parsing by the caller. An unset
    ''' value reads Nothing, not "0".
    ''' </summary>
    Private _BMC_CNT As String
    Private _PD_CODE As String
    Private _TSC_PDCODESUB As String
    ''' <summary>
    ''' _TGN_NO and _PDN_ORDER are Integers that read 0 until set. Nothing here sorts or compares by
    ''' _PDN_ORDER, so the order of a list of these objects is whatever the caller builds.
    ''' </summary>
    Private _TGN_NO As Integer
    Private _PDC_REPTYPE As String
    Private _PGC_DESC As String
    Private _PG_CODE As String
    ''' <summary>
    ''' The _TESTGROUP pair sits beside _PGC_DESC and _PG_CODE as separate fields. Setting one pair
    ''' leaves the other pair unchanged, so the two can hold different values.
    ''' </summary>
    Private _PGC_DESC_TESTGROUP As String
    Private _PG_CODE_TESTGROUP As String
    ''' <summary>
    ''' _BMD_COLL is a DateTime, so when unset it reads DateTime.MinValue rather than Nothing.
    ''' Callers that show or compare it must allow for that value.
    ''' </summary>
    Private _BMD_COLL As DateTime
    Private _PDN_ORDER As Integer
    Private _TestType As String
    ''' <summary>
    ''' _ImpIvstgn is free text stored as given. No length or content checks are made.
    ''' </summary>
    Private _ImpIvstgn As String

    Public Property Dsslno() As Long
        Get
            Return _Dsslno
        End Get
        Set(ByVal value As Long)
            _Dsslno = value
        End Set
    End Property
    Public Property IPno() As String
        Get
            Return _IPno
        End Get
        Set(ByVal value As String)
            _IPno = value
        End Set
    End Property
    Public Property BMC_SLNO() As String
        Get
            Return _BMC_SLNO
        End Get
        Set(ByVal value As String)
            _BMC_SLNO = value
        End Set
    End Property
    Public Property BMC_CNT() As String
        Get
            Return _BMC_CNT
        End Get
        Set(ByVal value As String)
            _BMC_CNT = value
        End Set
    End Property
    Public Property PD_CODE() As String
        Get
            Return _PD_CODE
        End Get
        Set(ByVal value As String)
            _PD_CODE = value
        End Set
    End Property
    Public Property TSC_PDCODESUB() As String
        Get
            Return _TSC_PDCODESUB
        End Get
        Set(ByVal value As String)
            _TSC_PDCODESUB = value
        End Set
    End Property
    Public Property TGN_NO() As Integer
        Get
            Return _TGN_NO
        End Get
        Set(ByVal value As Integer)
            _TGN_NO = value
        End Set
    End Property
    Public Property PDC_REPTYPE() As String
        Get
            Return _PDC_REPTYPE
        End Get
        Set(ByVal value As String)
            _PDC_REPTYPE = value
        End Set
    End Property
    Public Property PGC_DESC() As String
        Get
            Return _PGC_DESC
        End Get
        Set(ByVal value As String)
            _PGC_DESC = value
        End Set
    End Property
    Public Property PG_CODE() As String
        Get
            Return _PG_CODE
        End Get
        Set(ByVal value As String)
            _PG_CODE = value
        End Set
    End Property
    Public Property PGC_DESC_TESTGROUP() As String
        Get
            Return _PGC_DESC_TESTGROUP
        End Get
        Set(ByVal value As String)
            _PGC_DESC_TESTGROUP = value
        End Set
    End Property
    Public Property PG_CODE_TESTGROUP() As String
        Get
            Return _PG_CODE_TESTGROUP
        End Get
        Set(ByVal value As String)
            _PG_CODE_TESTGROUP = value
        End Set
    End Property
    Public Property BMD_COLL() As DateTime
        Get
            Return _BMD_COLL
        End Get
        Set(ByVal value As DateTime)
            _BMD_COLL = value
        End Set
    End Property
    Public Property PDN_ORDER() As Integer
        Get
            Return _PDN_ORDER
        End Get
        Set(ByVal value As Integer)
            _PDN_ORDER = value
        End Set
    End Property
    Public Property TestType() As String
        Get
            Return _TestType
        End Get
        Set(ByVal value As String)
            _TestType = value
        End Set
    End Property
    ''' <summary>
    ''' This is the last property. A new value would follow the same pattern of a private field plus
    ''' a pass-through property, since the class has no other members that need updating.
    ''' </summary>
    Public Property ImpIvstgn() As String
        Get
            Return _ImpIvstgn
        End Get
        Set(ByVal value As String)
            _ImpIvstgn = value
        End Set
    End Property

End Class
