''' <summary>
''' Holds one set of bill-edit values as plain strings, on top of whatever DTO supplies. Each
''' property is a bare get/set over a private backing field. None of them validates, converts or
''' raises change notices, so callers parse and check the values themselves. Every string field
''' starts as "" rather than Nothing, so a value never set reads back as "". The billEditDtoList
''' property lets one instance carry more instances of the same shape, and it starts as Nothing.
''' </summary>
Public Class BillEditDto
    Inherits DTO
    ''' <summary>
    ''' These amount-like values are kept as text, so "", "12.50" and any non-numeric string are
    ''' stored alike; turning them into numbers is up to whoever reads them.
    ''' </summary>
    Private _BMN_GROAMT As String = ""
    Public Property BMN_GROAMT() As String
        Get
            Return Me._BMN_GROAMT
        End Get
        Set(ByVal value As String)
            Me._BMN_GROAMT = value
        End Set
    End Property
    Private _BMN_NETAMT As String = ""
    Public Property BMN_NETAMT() As String
        Get
            Return Me._BMN_NETAMT
        End Get
        Set(ByVal value As String)
            Me._BMN_NETAMT = value
        End Set
    End Property
    Private _BMN_DISPER As String = ""
    Public Property BMN_DISPER() As String
        Get
            Return Me._BMN_DISPER
        End Get
        Set(ByVal value As String)
            Me._BMN_DISPER = value
        End Set
    End Property
    Private _BMN_DISAMT As String = ""
    Public Property BMN_DISAMT() As String
        Get
            Return Me._BMN_DISAMT
        End Get
        Set(ByVal value As String)
            Me._BMN_DISAMT = value
        End Set
    End Property

    ''' <summary>
    ''' The setter stores whatever string it is given, including Nothing, which then replaces the ""
    ''' default for later readers.
    ''' </summary>
    Private _RPN_PTPAYABLE As String = ""
    Public Property RPN_PTPAYABLE() As String
        Get
            Return Me._RPN_PTPAYABLE
        End Get
        Set(ByVal value As String)
            Me._RPN_PTPAYABLE = value
        End Set
    End Property

    Private _RPN_TOTCOPAYMENT As String = ""
    Public Property RPN_TOTCOPAYMENT() As String
        Get
            Return Me._RPN_TOTCOPAYMENT
        End Get
        Set(ByVal value As String)
            Me._RPN_TOTCOPAYMENT = value
        End Set
    End Property

    Private _RPN_COPAYMENT As String = ""
    Public Property RPN_COPAYMENT() As String
        Get
            Return Me._RPN_COPAYMENT
        End Get
        Set(ByVal value As String)
            Me._RPN_COPAYMENT = value
        End Set
    End Property

    Private _BMN_CREDIT As String = ""
    Public Property BMN_CREDIT() As String
        Get
            Return Me._BMN_CREDIT
        End Get
        Set(ByVal value As String)
            Me._BMN_CREDIT = value
        End Set
    End Property
    Private _BMN_COLLECTED As String = ""
    Public Property BMN_COLLECTED() As String
        Get
            Return Me._BMN_COLLECTED
        End Get
        Set(ByVal value As String)
            Me._BMN_COLLECTED = value
        End Set
    End Property
    ''' <summary>
    ''' Any flag-like meaning of this value rests on what callers agree to store, because the class
    ''' accepts any text here.
    ''' </summary>
    Private _BMC_RECEDITED As String = ""
    Public Property BMC_RECEDITED() As String
        Get
            Return Me._BMC_RECEDITED
        End Get
        Set(ByVal value As String)
            Me._BMC_RECEDITED = value
        End Set
    End Property
    Private _BMC_SLNO As String = ""
    Public Property BMC_SLNO() As String
        Get
            Return Me._BMC_SLNO
        End Get
        Set(ByVal value As String)
            Me._BMC_SLNO = value
        End Set
    End Property
    Private _MH_CODE As String = ""
    Public Property MH_CODE() As String
        Get
            Return Me._MH_CODE
        End Get
        Set(ByVal value As String)
            Me._MH_CODE = value
        End Set
    End Property
    ''' <summary>
    ''' Pt_no and MH_CODE are stored verbatim, with no trimming, padding or case change.
    ''' </summary>
    Private _Pt_no As String = ""
    Public Property Pt_no() As String
        Get
            Return Me._Pt_no
        End Get
        Set(ByVal value As String)
            Me._Pt_no = value
        End Set
    End Property

    ''' <summary>
    ''' The class keeps no link between this value and the others, so keeping them consistent falls
    ''' to the code that fills the object.
    ''' </summary>
    Private _APC_BEFORE As String = ""
    Public Property APC_BEFORE() As String
        Get
            Return Me._APC_BEFORE
        End Get
        Set(ByVal value As String)
            Me._APC_BEFORE = value
        End Set
    End Property

    ''' <summary>
    ''' Nothing initializes this field, so it reads Nothing until a list is assigned. Callers must
    ''' create and set a list before adding rows. The getter hands out the stored reference, so
    ''' items added through it change this instance's list.
    ''' </summary>
    Private _billEditDtoList As List(Of BillEditDto)
    Public Property billEditDtoList() As List(Of BillEditDto)
        Get
            Return Me._billEditDtoList
        End Get
        Set(ByVal value As List(Of BillEditDto))
            Me._billEditDtoList = value
        End Set
    End Property
End Class
