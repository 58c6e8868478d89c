''' <summary>
''' 	MsStoreIssue business object (ORM persistent class)
''' </summary>
Public NotInheritable Class StoreIssueDetailDTO
    Inherits DTO
    ''' <summary>
    ''' Every String field here starts as "", so a new instance returns empty text rather than
    ''' Nothing from each String property until it is set. The setters store whatever they receive,
    ''' including Nothing, with no trimming or validation.
    ''' </summary>
    Private _ITC_BATCHNO As String = ""
    ''' <summary>
    ''' There is no initializer, so an expiry date that was never set reads as DateTime.MinValue.
    ''' Code reading it cannot tell that apart from a stored minimum value.
    ''' </summary>
    Private _ITD_EXPDATE As DateTime
    ''' <summary>
    ''' The quantity is kept as text, so any arithmetic needs the caller to parse it first. The ""
    ''' default makes a plain Double.Parse throw a FormatException, so empty input needs a check or
    ''' TryParse.
    ''' </summary>
    Private _SIN_QTY As String = ""
    ''' <summary>
    ''' ITN_MRP is a String while ITN_ORIGINALMRP below is a Double. To compare them, the caller
    ''' converts this one first, for example "12.50" parsed to 12.5 against a stored 12.5.
    ''' </summary>
    Private _ITN_MRP As String = ""
    Private _IT_CODE As String = ""
    Private _ITC_DOCTYPE As String = ""
    ''' <summary>
    ''' Like ITD_EXPDATE, this date reads as DateTime.MinValue until it is assigned.
    ''' </summary>
    Private _ITD_DOCDT As DateTime
    ''' <summary>
    ''' ITN_PRATE, ITN_STRIP and ITN_PACK are text as well. None of them is derived from another
    ''' inside this class.
    ''' </summary>
    Private _ITN_PRATE As String = ""
    Private _ITN_STRIP As String = ""
    Private _ITC_SLNO As String = ""
    Private _ITC_DOCNO As String = ""
    Private _SU_CODE As String = ""
    Private _ITN_PACK As String = ""
    Private _TX_CODE As String = ""

    Private _ITC_PURTYPE As String = ""
    Private _ITC_MRPTYPE As String = ""
    Private _SIC_ITCSLNO As String = ""
    Private _SIN_ORDER As String = ""
    ''' <summary>
    ''' This is the only Double field in the class, and it is 0 until assigned.
    ''' </summary>
    Private _ITN_ORIGINALMRP As Double
    Private _PDN_BARCODE As String = ""
    Private _Detailstype As String = ""
    ''' <summary>
    ''' SIC_DESTSTCODE and SIC_DESTMHCODE also exist on StoreIssueMasterDto. They are separate
    ''' fields, so setting them on the master leaves each detail's copy unchanged unless the caller
    ''' copies them across.
    ''' </summary>
    Private _SIC_DESTSTCODE As String = ""
    Private _SIC_DESTMHCODE As String = ""
    Private _SMC_ISSITCODE As String = ""
    Private _SMN_QTY As String = ""
    ''' <summary>
    ''' SRC_SLNO is a plain string with no link, kept here, to any StoreRequisitionDto or
    ''' StoreRequisItem instance.
    ''' </summary>
    Private _SRC_SLNO As String = ""

    ''' <summary>
    ''' SIC_UOMTYPE and SIN_UOMQTY are stored independently of SIN_QTY. Nothing in this class
    ''' converts one quantity into the other.
    ''' </summary>
    Private _SIC_UOMTYPE As String = ""
    Private _SIN_UOMQTY As String = ""

    Public Property ITC_BATCHNO As String
        Get
            Return _ITC_BATCHNO
        End Get
        Set(value As String)
            _ITC_BATCHNO = value
        End Set
    End Property

    ''' <summary>
    ''' Getter and setter pass the DateTime straight through, so its Kind and time-of-day are kept
    ''' exactly as supplied.
    ''' </summary>
    Public Property ITD_EXPDATE As DateTime
        Get
            Return _ITD_EXPDATE
        End Get
        Set(value As DateTime)
            _ITD_EXPDATE = value
        End Set
    End Property

    Public Property SIN_QTY As String
        Get
            Return _SIN_QTY
        End Get
        Set(value As String)
            _SIN_QTY = value
        End Set
    End Property

    Public Property ITN_MRP As String
        Get
            Return _ITN_MRP
        End Get
        Set(value As String)
            _ITN_MRP = value
        End Set
    End Property

    Public Property IT_CODE As String
        Get
            Return _IT_CODE
        End Get
        Set(value As String)
            _IT_CODE = value
        End Set
    End Property

    Public Property ITC_DOCTYPE As String
        Get
            Return _ITC_DOCTYPE
        End Get
        Set(value As String)
            _ITC_DOCTYPE = value
        End Set
    End Property

    Public Property ITD_DOCDT As DateTime
        Get
            Return _ITD_DOCDT
        End Get
        Set(value As DateTime)
            _ITD_DOCDT = value
        End Set
    End Property

    Public Property ITN_PRATE As String
        Get
            Return _ITN_PRATE
        End Get
        Set(value As String)
            _ITN_PRATE = value
        End Set
    End Property

    Public Property ITN_STRIP As String
        Get
            Return _ITN_STRIP
        End Get
        Set(value As String)
            _ITN_STRIP = value
        End Set
    End Property

    Public Property ITC_SLNO As String
        Get
            Return _ITC_SLNO
        End Get
        Set(value As String)
            _ITC_SLNO = value
        End Set
    End Property

    Public Property ITC_DOCNO As String
        Get
            Return _ITC_DOCNO
        End Get
        Set(value As String)
            _ITC_DOCNO = value
        End Set
    End Property

    Public Property SU_CODE As String
        Get
            Return _SU_CODE
        End Get
        Set(value As String)
            _SU_CODE = value
        End Set
    End Property

    Public Property ITN_PACK As String
        Get
            Return _ITN_PACK
        End Get
        Set(value As String)
            _ITN_PACK = value
        End Set
    End Property

    Public Property TX_CODE As String
        Get
            Return _TX_CODE
        End Get
        Set(value As String)
            _TX_CODE = value
        End Set
    End Property


    Public Property ITC_PURTYPE As String
        Get
            Return _ITC_PURTYPE
        End Get
        Set(value As String)
            _ITC_PURTYPE = value
        End Set
    End Property

    Public Property ITC_MRPTYPE As String
        Get
            Return _ITC_MRPTYPE
        End Get
        Set(value As String)
            _ITC_MRPTYPE = value
        End Set
    End Property

    Public Property SIC_ITCSLNO As String
        Get
            Return _SIC_ITCSLNO
        End Get
        Set(value As String)
            _SIC_ITCSLNO = value
        End Set
    End Property

    Public Property SIN_ORDER As String
        Get
            Return _SIN_ORDER
        End Get
        Set(value As String)
            _SIN_ORDER = value
        End Set
    End Property

    ''' <summary>
    ''' Because this property is typed Double, a caller holding the value as text, as with ITN_MRP,
    ''' must convert it before assigning.
    ''' </summary>
    Public Property ITN_ORIGINALMRP As Double
        Get
            Return _ITN_ORIGINALMRP
        End Get
        Set(value As Double)
            _ITN_ORIGINALMRP = value
        End Set
    End Property

    Public Property PDN_BARCODE As String
        Get
            Return _PDN_BARCODE
        End Get
        Set(value As String)
            _PDN_BARCODE = value
        End Set
    End Property

    ''' <summary>
    ''' Detailstype accepts any text, and no set of allowed values is checked here.
    ''' </summary>
    Public Property Detailstype As String
        Get
            Return _Detailstype
        End Get
        Set(value As String)
            _Detailstype = value
        End Set
    End Property
    Public Property SIC_DESTSTCODE As String
        Get
            Return _SIC_DESTSTCODE
        End Get
        Set(value As String)
            _SIC_DESTSTCODE = value
        End Set
    End Property
    Public Property SIC_DESTMHCODE As String
        Get
            Return _SIC_DESTMHCODE
        End Get
        Set(value As String)
            _SIC_DESTMHCODE = value
        End Set
    End Property
    Public Property SMC_ISSITCODE As String
        Get
            Return _SMC_ISSITCODE
        End Get
        Set(value As String)
            _SMC_ISSITCODE = value
        End Set
    End Property
    ''' <summary>
    ''' SMN_QTY is text like SIN_QTY. The two are not kept in step by this class.
    ''' </summary>
    Public Property SMN_QTY As String
        Get
            Return _SMN_QTY
        End Get
        Set(value As String)
            _SMN_QTY = value
        End Set
    End Property
    Public Property SRC_SLNO As String
        Get
            Return _SRC_SLNO
        End Get
        Set(value As String)
            _SRC_SLNO = value
        End Set
    End Property


    Public Property SIC_UOMTYPE As String
        Get
            Return _SIC_UOMTYPE
        End Get
        Set(value As String)
            _SIC_UOMTYPE = value
        End Set
    End Property
    Public Property SIN_UOMQTY As String
        Get
            Return _SIN_UOMQTY
        End Get
        Set(value As String)
            _SIN_UOMQTY = value
        End Set
    End Property
End Class
