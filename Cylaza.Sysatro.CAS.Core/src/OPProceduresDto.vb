''' <summary>
''' Holds one entry of ten values as read/write properties, each a direct wrapper over its own
''' private field with no validation. slno, OTNOTE_CODE and opn_SLNO are Integer and start at 0.
''' PT_NO, IP_NO, SR_CODE, DO_CODE, us_code, OpC_MHCODE and SR_SLNO are strings that start as
''' Nothing. SR_SLNO is text while slno and opn_SLNO are numbers, so comparing them needs a
''' conversion. SR_CODE and SR_SLNO are separate fields that nothing keeps consistent, and any
''' combination a caller sets is kept as given.
''' </summary>
Public NotInheritable Class OPProceduresDto
    Inherits DTO

#Region "Variables"
    Private _slno As Integer
    Private _OTNOTE_CODE As Integer
    Private _opn_SLNO As Integer
    Private _PT_NO As String
    Private _IP_NO As String
    Private _SR_CODE As String
    Private _DO_CODE As String
    Private _us_code As String
    Private _OpC_MHCODE As String
    Private _SR_SLNO As String
#End Region

#Region "Properties"
    Public Property slno() As Integer
        Get
            Return _slno
        End Get
        Set(ByVal value As Integer)
            _slno = value
        End Set
    End Property

    Public Property OTNOTE_CODE() As Integer
        Get
            Return _OTNOTE_CODE
        End Get
        Set(ByVal value As Integer)
            _OTNOTE_CODE = value
        End Set
    End Property

    Public Property opn_SLNO() As Integer
        Get
            Return _opn_SLNO
        End Get
        Set(ByVal value As Integer)
            _opn_SLNO = value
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

    Public Property SR_CODE() As String
        Get
            Return _SR_CODE
        End Get
        Set(ByVal value As String)
            _SR_CODE = value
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

    Public Property us_code() As String
        Get
            Return _us_code
        End Get
        Set(ByVal value As String)
            _us_code = value
        End Set
    End Property

    Public Property OpC_MHCODE() As String
        Get
            Return _OpC_MHCODE
        End Get
        Set(ByVal value As String)
            _OpC_MHCODE = value
        End Set
    End Property

    Public Property SR_SLNO() As String
        Get
            Return _SR_SLNO
        End Get
        Set(ByVal value As String)
            _SR_SLNO = value
        End Set
    End Property
#End Region

End Class
