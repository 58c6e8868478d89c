''' <summary>
''' Holds one scoring setting row, keyed by SFN_SLNO, that shares the DPN_SLNO Integer with
''' DisbeticPassport and also carries a DPC_DESC string. It stores a minimum and a maximum for each
''' of five bands numbered 0 to 4 but does no lookup itself. Nothing here checks that a minimum is
''' below its maximum, or that bands neither overlap nor leave gaps. Any classification against
''' these bounds is left to callers.
''' </summary>
Public Class SOFAScoreSettings
    Private _SFN_SLNO As Integer
    Public Property SFN_SLNO() As Integer
        Get
            Return _SFN_SLNO
        End Get
        Set(ByVal value As Integer)
            _SFN_SLNO = value
        End Set
    End Property

    Private _DPN_SLNO As Integer
    Public Property DPN_SLNO() As Integer
        Get
            Return _DPN_SLNO
        End Get
        Set(ByVal value As Integer)
            _DPN_SLNO = value
        End Set
    End Property

    Private _DPC_DESC As String = ""
    Public Property DPC_DESC() As String
        Get
            Return _DPC_DESC
        End Get
        Set(ByVal value As String)
            _DPC_DESC = value
        End Set
    End Property

    Private _SFN_0MIN As String
    Public Property SFN_0MIN() As String
        Get
            Return _SFN_0MIN
        End Get
        Set(ByVal value As String)
            _SFN_0MIN = value
        End Set
    End Property
    ''' <summary>
    ''' Bounds are Decimal, so fractional limits are kept exactly. On a fresh instance every Decimal
    ''' bound is 0 and SFN_0MIN is Nothing, so an unconfigured row has all bands collapsed onto the
    ''' value 0.
    ''' </summary>
    Private _SFN_0MAX As Decimal
    Public Property SFN_0MAX() As Decimal
        Get
            Return _SFN_0MAX
        End Get
        Set(ByVal value As Decimal)
            _SFN_0MAX = value
        End Set
    End Property

    ''' <summary>
    ''' Whether a bound is inclusive is not fixed here. For example, with SFN_1MAX = 2 and SFN_2MIN
    ''' = 2, a value of 2 fits both bands unless the caller picks one.
    ''' </summary>
    Private _SFN_1MIN As Decimal
    Public Property SFN_1MIN() As Decimal
        Get
            Return _SFN_1MIN
        End Get
        Set(ByVal value As Decimal)
            _SFN_1MIN = value
        End Set
    End Property
    Private _SFN_1MAX As Decimal
    Public Property SFN_1MAX() As Decimal
        Get
            Return _SFN_1MAX
        End Get
        Set(ByVal value As Decimal)
            _SFN_1MAX = value
        End Set
    End Property

    Private _SFN_2MIN As Decimal
    Public Property SFN_2MIN() As Decimal
        Get
            Return _SFN_2MIN
        End Get
        Set(ByVal value As Decimal)
            _SFN_2MIN = value
        End Set
    End Property
    Private _SFN_2MAX As Decimal
    Public Property SFN_2MAX() As Decimal
        Get
            Return _SFN_2MAX
        End Get
        Set(ByVal value As Decimal)
            _SFN_2MAX = value
        End Set
    End Property
    Private _SFN_3MIN As Decimal
    Public Property SFN_3MIN() As Decimal
        Get
            Return _SFN_3MIN
        End Get
        Set(ByVal value As Decimal)
            _SFN_3MIN = value
        End Set
    End Property
    Private _SFN_3MAX As Decimal
    Public Property SFN_3MAX() As Decimal
        Get
            Return _SFN_3MAX
        End Get
        Set(ByVal value As Decimal)
            _SFN_3MAX = value
        End Set
    End Property
    Private _SFN_4MIN As Decimal
    Public Property SFN_4MIN() As Decimal
        Get
            Return _SFN_4MIN
        End Get
        Set(ByVal value As Decimal)
            _SFN_4MIN = value
        End Set
    End Property
    Private _SFN_4MAX As Decimal
    Public Property SFN_4MAX() As Decimal
        Get
            Return _SFN_4MAX
        End Get
        Set(ByVal value As Decimal)
            _SFN_4MAX = value
        End Set
    End Property

    ''' <summary>
    ''' Nothing fills this in automatically; it stays Date.MinValue until a caller assigns it.
    ''' </summary>
    Private _SFD_ENTDATE As Date
    Public Property SFD_ENTDATE() As Date
        Get
            Return _SFD_ENTDATE
        End Get
        Set(ByVal value As Date)
            _SFD_ENTDATE = value
        End Set
    End Property

    Private _US_CODE As String = ""
    Public Property US_CODE() As String
        Get
            Return _US_CODE
        End Get
        Set(ByVal value As String)
            _US_CODE = value
        End Set
    End Property
End Class
