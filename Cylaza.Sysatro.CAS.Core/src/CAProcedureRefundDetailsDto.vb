''' <summary>
''' Carries one flat record of string, Decimal and Date values as read/write properties, each backed
''' by a private field that its getter returns and its setter overwrites unchanged. The class has no
''' constructor, validation or computed members, so no value is checked against, or derived from,
''' any other. The field initializers set the starting state of every new instance, and the default
''' state reads differently for each type, as the field comments below note.
''' </summary>
Public Class CAProcedureRefundDetailsDto

#Region "Properties"
    ''' <summary>
    ''' The Decimal fields have no initializer, so they start at zero; a stored zero cannot be told
    ''' apart from an amount that was never assigned.
    ''' </summary>
    Private _RPN_GROAMT As Decimal
    ''' <summary>
    ''' With no initializer this Date starts at Date.MinValue rather than Nothing, so code that must
    ''' detect an unset date has to compare against Date.MinValue.
    ''' </summary>
    Private _RFD_DATE As Date
    ''' <summary>
    ''' Every String field starts as "" so an unpopulated instance never returns Nothing; the
    ''' setters do not keep this rule, because assigning Nothing stores Nothing.
    ''' </summary>
    Private _RFC_SLNO As String = ""
    Private _RPC_CNT As String = ""
    Private _RPC_SLNO As String = ""
    Private _PT_NO As String = ""
    Private _RPC_CODE As String = ""
    Private _DO_CODE As String = ""
    Private _PD_CODE As String = ""
    Private _RFC_PATIENT As String = ""
    Private _RPN_DISPER As Decimal
    Private _RPN_DISAMT As Decimal
    ''' <summary>
    ''' _RPN_NETAMT is held on its own: nothing here computes it from _RPN_GROAMT, _RPN_DISPER or
    ''' _RPN_DISAMT, so a caller that changes one of them must update the others itself.
    ''' </summary>
    Private _RPN_NETAMT As Decimal
    Private _RFC_CANCEL As String = ""
    Private _US_CODE As String = ""
    Private _RPC_SCHEME As String = ""
    Private _RPN_RTDEDUCT As Decimal
    Private _RPN_RTCOPAYMENT As Decimal
    Private _MH_CODE As String = ""
#End Region

#Region "Get/Set Properties"
    ''' <summary>
    ''' Like every setter in this class, it stores the value exactly as given, with no rounding,
    ''' sign check or range check; assigning -5.125 stores -5.125.
    ''' </summary>
    Public Property RPN_GROAMT() As Decimal
        Get
            Return _RPN_GROAMT
        End Get
        Set(ByVal value As Decimal)
            _RPN_GROAMT = value
        End Set
    End Property
    ''' <summary>
    ''' The setter keeps the whole Date value, time of day included, so comparing two of these
    ''' values compares their times as well as their days.
    ''' </summary>
    Public Property RFD_DATE() As Date
        Get
            Return _RFD_DATE
        End Get
        Set(ByVal value As Date)
            _RFD_DATE = value
        End Set
    End Property
    Public Property RFC_SLNO() As String
        Get
            Return _RFC_SLNO
        End Get
        Set(ByVal value As String)
            _RFC_SLNO = value
        End Set
    End Property
    Public Property RPC_CNT() As String
        Get
            Return _RPC_CNT
        End Get
        Set(ByVal value As String)
            _RPC_CNT = value
        End Set
    End Property
    Public Property RPC_SLNO() As String
        Get
            Return _RPC_SLNO
        End Get
        Set(ByVal value As String)
            _RPC_SLNO = value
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
    Public Property RPC_CODE() As String
        Get
            Return _RPC_CODE
        End Get
        Set(ByVal value As String)
            _RPC_CODE = value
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
    Public Property PD_CODE() As String
        Get
            Return _PD_CODE
        End Get
        Set(ByVal value As String)
            _PD_CODE = value
        End Set
    End Property
    Public Property RFC_PATIENT() As String
        Get
            Return _RFC_PATIENT
        End Get
        Set(ByVal value As String)
            _RFC_PATIENT = value
        End Set
    End Property
    ''' <summary>
    ''' Any Decimal is accepted, and nothing in this class bounds it or applies it to another
    ''' amount.
    ''' </summary>
    Public Property RPN_DISPER() As Decimal
        Get
            Return _RPN_DISPER
        End Get
        Set(ByVal value As Decimal)
            _RPN_DISPER = value
        End Set
    End Property
    Public Property RPN_DISAMT() As Decimal
        Get
            Return _RPN_DISAMT
        End Get
        Set(ByVal value As Decimal)
            _RPN_DISAMT = value
        End Set
    End Property
    Public Property RPN_NETAMT() As Decimal
        Get
            Return _RPN_NETAMT
        End Get
        Set(ByVal value As Decimal)
            _RPN_NETAMT = value
        End Set
    End Property
    Public Property RFC_CANCEL() As String
        Get
            Return _RFC_CANCEL
        End Get
        Set(ByVal value As String)
            _RFC_CANCEL = value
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
    Public Property RPC_SCHEME() As String
        Get
            Return _RPC_SCHEME
        End Get
        Set(ByVal value As String)
            _RPC_SCHEME = value
        End Set
    End Property
    Public Property RPN_RTDEDUCT() As Decimal
        Get
            Return _RPN_RTDEDUCT
        End Get
        Set(ByVal value As Decimal)
            _RPN_RTDEDUCT = value
        End Set
    End Property
    Public Property RPN_RTCOPAYMENT() As Decimal
        Get
            Return _RPN_RTCOPAYMENT
        End Get
        Set(ByVal value As Decimal)
            _RPN_RTCOPAYMENT = value
        End Set
    End Property
    ''' <summary>
    ''' This and the other string codes are compared or looked up nowhere in this class, so an empty
    ''' or unknown code is stored like any other.
    ''' </summary>
    Public Property MH_CODE() As String
        Get
            Return _MH_CODE
        End Get
        Set(ByVal value As String)
            _MH_CODE = value
        End Set
    End Property
#End Region
End Class
