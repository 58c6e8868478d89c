''' <summary>
''' Groups two text identifiers, four integer quantities, a remarks string and a second text
''' identifier into one NotInheritable record derived from DTO. Every field is initialised where it
''' is declared: strings to an empty string and integers to zero. A new instance therefore never
''' yields Nothing until a caller assigns it. The properties are plain pass-throughs with no
''' validation and no rules between fields.
''' </summary>
Public NotInheritable Class POPendingList
    Inherits DTO

    Private _POC_SLNO As String = ""
    Public Property POC_SLNO() As String
        Get
            Return _POC_SLNO
        End Get
        Set(ByVal value As String)
            _POC_SLNO = value
        End Set
    End Property

    Private _it_code As String = ""
    Public Property it_code() As String
        Get
            Return _it_code
        End Get
        Set(ByVal value As String)
            _it_code = value
        End Set
    End Property

    ''' <summary>
    ''' Quantities are 32-bit Integers, so they cannot hold fractions. A caller converting from a
    ''' decimal source must round first. Negative values are accepted as given.
    ''' </summary>
    Private _pon_rereqqty As Integer = 0
    Public Property pon_rereqqty() As Integer
        Get
            Return _pon_rereqqty
        End Get
        Set(ByVal value As Integer)
            _pon_rereqqty = value
        End Set
    End Property

    Private _pon_rereqfree As Integer = 0
    Public Property pon_rereqfree() As Integer
        Get
            Return _pon_rereqfree
        End Get
        Set(ByVal value As Integer)
            _pon_rereqfree = value
        End Set
    End Property

    ''' <summary>
    ''' This pair of integers is independent of the pair above. The class computes no difference or
    ''' total between them.
    ''' </summary>
    Private _PDN_SUPQTY As Integer = 0
    Public Property PDN_SUPQTY() As Integer
        Get
            Return _PDN_SUPQTY
        End Get
        Set(ByVal value As Integer)
            _PDN_SUPQTY = value
        End Set
    End Property

    Private _PDN_SUPFRQTY As Integer = 0
    Public Property PDN_SUPFRQTY() As Integer
        Get
            Return _PDN_SUPFRQTY
        End Get
        Set(ByVal value As Integer)
            _PDN_SUPFRQTY = value
        End Set
    End Property

    Private _REMARKS As String = ""
    Public Property REMARKS() As String
        Get
            Return _REMARKS
        End Get
        Set(ByVal value As String)
            _REMARKS = value
        End Set
    End Property

    ''' <summary>
    ''' Starts empty like the other identifiers, and no code here links its value to POC_SLNO.
    ''' </summary>
    Private _POC_INCSLNO As String = ""
    Public Property POC_INCSLNO() As String
        Get
            Return _POC_INCSLNO
        End Get
        Set(ByVal value As String)
            _POC_INCSLNO = value
        End Set
    End Property

End Class
