''' <summary>
''' Hold one dental entry as a flat record of properties, each passing straight through to its
''' backing field with no checks or side effects. The record combines identifiers, a date,
''' quantities, a rate and an ordering value with approval flags and tooth, surface and coordinate
''' text. Unlike the category DTO it inherits from nothing. Unset fields keep their type defaults:
''' Nothing for strings and zero for numbers.
''' </summary>
Public Class DentalGraphicalDto
    Private _po_slno As String
    Public Property po_slno() As String
        Get
            Return _po_slno
        End Get
        Set(value As String)
            _po_slno = value
        End Set
    End Property
    Private _pr_slno As String
    Public Property pr_slno() As String
        Get
            Return _pr_slno
        End Get
        Set(value As String)
            _pr_slno = value
        End Set
    End Property
    Private _inc_slno As String
    Public Property inc_slno() As String
        Get
            Return _inc_slno
        End Get
        Set(value As String)
            _inc_slno = value
        End Set
    End Property
    ''' <summary>
    ''' DateTime is a value type, so an unset date reads DateTime.MinValue rather than Nothing. Code
    ''' that tests for a missing date must compare against that value.
    ''' </summary>
    Private _pod_date As DateTime
    Public Property pod_date() As DateTime
        Get
            Return _pod_date
        End Get
        Set(value As DateTime)
            _pod_date = value
        End Set
    End Property
    Private _pt_no As String
    Public Property pt_no() As String
        Get
            Return _pt_no
        End Get
        Set(value As String)
            _pt_no = value
        End Set
    End Property
    Private _vsc_slno As String
    Public Property vsc_slno() As String
        Get
            Return _vsc_slno
        End Get
        Set(value As String)
            _vsc_slno = value
        End Set
    End Property
    Private _do_code As String
    Public Property do_code() As String
        Get
            Return _do_code
        End Get
        Set(value As String)
            _do_code = value
        End Set
    End Property
    ''' <summary>
    ''' opn_key, pd_slno and pon_qty are Long, while the other serial and code fields are strings,
    ''' so values moved between them need explicit conversion.
    ''' </summary>
    Private _opn_key As Long
    Public Property opn_key() As Long
        Get
            Return _opn_key
        End Get
        Set(value As Long)
            _opn_key = value
        End Set
    End Property
    Private _poc_pdcode As String
    Public Property poc_pdcode() As String
        Get
            Return _poc_pdcode
        End Get
        Set(value As String)
            _poc_pdcode = value
        End Set
    End Property
    Private _pd_slno As Long
    Public Property pd_slno() As Long
        Get
            Return _pd_slno
        End Get
        Set(value As Long)
            _pd_slno = value
        End Set
    End Property
    Private _pd_code As String
    Public Property pd_code() As String
        Get
            Return _pd_code
        End Get
        Set(value As String)
            _pd_code = value
        End Set
    End Property
    Private _pon_qty As Long
    Public Property pon_qty() As Long
        Get
            Return _pon_qty
        End Get
        Set(value As Long)
            _pon_qty = value
        End Set
    End Property
    Private _poc_Remarks As String
    Public Property poc_Remarks() As String
        Get
            Return _poc_Remarks
        End Get
        Set(value As String)
            _poc_Remarks = value
        End Set
    End Property
    Private _lb_CODE As String
    Public Property lb_CODE() As String
        Get
            Return _lb_CODE
        End Get
        Set(value As String)
            _lb_CODE = value
        End Set
    End Property
    Private _Approvalrequired As String
    Public Property Approvalrequired() As String
        Get
            Return _Approvalrequired
        End Get
        Set(value As String)
            _Approvalrequired = value
        End Set
    End Property
    Private _ApprovalStatus As String
    Public Property ApprovalStatus() As String
        Get
            Return _ApprovalStatus
        End Get
        Set(value As String)
            _ApprovalStatus = value
        End Set
    End Property
    ''' <summary>
    ''' ToothNo, Surfaces and Coords are raw text. No format is enforced here, so any parsing falls
    ''' to the code that reads them.
    ''' </summary>
    Private _ToothNo As String
    Public Property ToothNo() As String
        Get
            Return _ToothNo
        End Get
        Set(value As String)
            _ToothNo = value
        End Set
    End Property

    Private _Surfaces As String
    Public Property Surfaces() As String
        Get
            Return _Surfaces
        End Get
        Set(value As String)
            _Surfaces = value
        End Set
    End Property

    Private _Coords As String
    Public Property Coords() As String
        Get
            Return _Coords
        End Get
        Set(value As String)
            _Coords = value
        End Set
    End Property

    Private _AppReqrequest As String
    Public Property AppReqrequest() As String
        Get
            Return _AppReqrequest
        End Get
        Set(value As String)
            _AppReqrequest = value
        End Set
    End Property

    ''' <summary>
    ''' This is the only field with an initializer. A new instance reads "N" until a caller sets it,
    ''' while Approvalrequired, ApprovalStatus and AppReqrequest start as Nothing.
    ''' </summary>
    Private _ApprChangeFromInsuarnce As String = "N"
    Public Property ApprChangeFromInsuarnce() As String
        Get
            Return _ApprChangeFromInsuarnce
        End Get
        Set(value As String)
            _ApprChangeFromInsuarnce = value
        End Set
    End Property
    ''' <summary>
    ''' Rate is a Double, so amounts carry binary floating-point rounding: for example 0.1 plus 0.2
    ''' gives 0.30000000000000004, not exactly 0.3.
    ''' </summary>
    Private _Rate As Double
    Public Property Rate() As Double
        Get
            Return _Rate
        End Get
        Set(value As Double)
            _Rate = value
        End Set
    End Property

    ''' <summary>
    ''' PdnOrder defaults to 0, so unset entries all share order 0 and cannot be told apart from
    ''' entries explicitly set to 0.
    ''' </summary>
    Private _PdnOrder As Integer
    Public Property PdnOrder() As Integer
        Get
            Return _PdnOrder
        End Get
        Set(value As Integer)
            _PdnOrder = value
        End Set
    End Property
    ''' <summary>
    ''' ResultSlno is text like the other string serial fields, and no link to any other property is
    ''' enforced here.
    ''' </summary>
    Private _ResultSlno As String
    Public Property ResultSlno() As String
        Get
            Return _ResultSlno
        End Get
        Set(value As String)
            _ResultSlno = value
        End Set
    End Property
End Class
