''' <summary>
''' Flat record extending DTO that carries the codes, serials, dates, quantity, rate and approval
''' flags of one procedure line; nothing is computed, so for example no total is derived from Rate
''' and quantity. Quantity and pRN_QTY both read and write the single field _pRN_QTY: setting
''' Quantity = 3 makes pRN_QTY return 3, and the reverse also holds. ApprChangeFromInsuarnce and
''' sInsured start as "N", and CallFrom starts as an empty string. Every other string starts as
''' Nothing, and the two DateTime fields start as DateTime.MinValue.
''' </summary>
Public Class GraphicalRadiologyDto
    Inherits DTO
    Private _PRSlno As String
    Private _PE_SLNO As String
    Private _PT_NO As String
    Private _VSC_SLNO As String
    Private _DO_CODE As String
    Private _PRC_CODE As String
    Private _PE_CODE As String
    Private _PO_CODE As String
    Private _PD_CODE As String
    Private _PR_SLNO As String
    Private _BMC_SLNO As String
    Private _INC_SLNO As String
    Private _PE_REMARKS As String
    Private _VSD_DATE As DateTime
    Private _PRC_DISTINCTPDCODE As String
    Private _SC_APPROVALREQ As String
    Private _INS_MARK As String
    Private _PRC_MODULE As String
    Private _SC_APPROVALREQMAXLIMIT As String
    Private _PRD_DATE As DateTime
    Private _lb_CODE As String
    Private _ou_code As String

    Private _pRN_QTY As Double
    Private _ProcedureName As String
    Private _Rate As Double
    Private _ApprovalRequired As String
    Private _ItemSlno As Integer
    Private _INS_SLNO As String
    Private _OpnKey As Long
    Private _Instructions As String
    Private _PecDesc As String
    Private _FutureReq As String
    Private _direction As String
    Private _AppReqrequest As String
    Private _ApprChangeFromInsuarnce As String = "N"
    Private _ApprovalStatus As String
    Private _sInsured As String = "N"
    Private _Order As Integer
    Private _CallFrom As String = ""

    Public Property PRSlno() As String
        Set(value As String)
            _PRSlno = value
        End Set
        Get
            Return _PRSlno
        End Get
    End Property

    Public Property PE_SLNO() As String
        Set(value As String)
            _PE_SLNO = value
        End Set
        Get
            Return _PE_SLNO
        End Get
    End Property

    Public Property PT_NO() As String
        Get
            Return _PT_NO
        End Get
        Set(value As String)
            _PT_NO = Value
        End Set
    End Property

    Public Property VSC_SLNO() As String
        Set(value As String)
            _VSC_SLNO = value
        End Set
        Get
            Return _VSC_SLNO
        End Get
    End Property

    Public Property DO_CODE() As String
        Set(value As String)
            _DO_CODE = value
        End Set
        Get
            Return _DO_CODE
        End Get
    End Property

    Public Property PRC_CODE() As String
        Get
            Return _PRC_CODE
        End Get
        Set(value As String)
            _PRC_CODE = value
        End Set
    End Property

    Public Property PE_CODE() As String
        Get
            Return _PE_CODE
        End Get
        Set(value As String)
            _PE_CODE = value
        End Set
    End Property

    Public Property PO_CODE() As String
        Get
            Return _PO_CODE
        End Get
        Set(value As String)
            _PO_CODE = Value
        End Set
    End Property

    Public Property PD_CODE() As String
        Get
            Return _PD_CODE
        End Get
        Set(value As String)
            _PD_CODE = value
        End Set
    End Property

    Public Property PR_SLNO() As String
        Set(value As String)
            _PR_SLNO = value
        End Set
        Get
            Return _PR_SLNO
        End Get
    End Property

    Public Property BMC_SLNO() As String
        Set(value As String)
            _BMC_SLNO = value
        End Set
        Get
            Return _BMC_SLNO
        End Get
    End Property

    Public Property INC_SLNO() As String
        Set(value As String)
            _INC_SLNO = Value
        End Set
        Get
            Return _INC_SLNO
        End Get
    End Property

    Public Property PE_REMARKS() As String
        Set(value As String)
            _PE_REMARKS = Value
        End Set
        Get
            Return _PE_REMARKS
        End Get
    End Property

    Public Property VSD_DATE() As DateTime
        Set(value As DateTime)
            _VSD_DATE = value
        End Set
        Get
            Return _VSD_DATE
        End Get
    End Property

    Public Property PRC_DISTINCTPDCODE() As String
        Get
            Return _PRC_DISTINCTPDCODE
        End Get
        Set(value As String)
            _PRC_DISTINCTPDCODE = value
        End Set
    End Property

    Public Property SC_APPROVALREQ() As String
        Get
            Return _SC_APPROVALREQ
        End Get
        Set(value As String)
            _SC_APPROVALREQ = value
        End Set
    End Property

    Public Property INS_MARK() As String
        Set(value As String)
            _INS_MARK = value
        End Set
        Get
            Return _INS_MARK
        End Get
    End Property

    Public Property PRC_MODULE() As String
        Set(value As String)
            _PRC_MODULE = value
        End Set
        Get
            Return _PRC_MODULE
        End Get
    End Property

    Public Property SC_APPROVALREQMAXLIMIT() As String
        Set(value As String)
            _SC_APPROVALREQMAXLIMIT = value
        End Set
        Get
            Return _SC_APPROVALREQMAXLIMIT
        End Get
    End Property


    Public Property PRD_DATE() As DateTime
        Set(value As DateTime)
            _PRD_DATE = value
        End Set
        Get
            Return _PRD_DATE
        End Get
    End Property


    Public Property lb_CODE() As String
        Set(value As String)
            _lb_CODE = value
        End Set
        Get
            Return _lb_CODE
        End Get
    End Property


    Public Property ou_code() As String
        Set(value As String)
            _ou_code = value
        End Set
        Get
            Return _ou_code
        End Get
    End Property

    Public Property pRN_QTY() As Double
        Set(value As Double)
            _pRN_QTY = value
        End Set
        Get
            Return _pRN_QTY
        End Get
    End Property

    ''' <summary>
    ''' The ordered quantity; the same value as pRN_QTY.
    ''' </summary>
    Public Property Quantity() As Double
        Set(value As Double)
            _pRN_QTY = value
        End Set
        Get
            Return _pRN_QTY
        End Get
    End Property

    Public Property ProcedureName() As String
        Set(value As String)
            _ProcedureName = value
        End Set
        Get
            Return _ProcedureName
        End Get
    End Property

    Public Property Rate() As Double
        Set(value As Double)
            _Rate = value
        End Set
        Get
            Return _Rate
        End Get
    End Property

    Public Property ApprovalRequired() As String
        Set(value As String)
            _ApprovalRequired = value
        End Set
        Get
            Return _ApprovalRequired
        End Get
    End Property

    Public Property ItemSlno() As Integer
        Set(value As Integer)
            _ItemSlno = value
        End Set
        Get
            Return _ItemSlno
        End Get
    End Property

    Public Property INS_SLNO() As String
        Get
            Return _INS_SLNO
        End Get
        Set(value As String)
            _INS_SLNO = value
        End Set
    End Property

    Public Property OpnKey() As Long
        Get
            Return _OpnKey
        End Get
        Set(value As Long)
            _OpnKey = value
        End Set
    End Property

    Public Property Instructions() As String
        Get
            Return _Instructions
        End Get
        Set(value As String)
            _Instructions = Value
        End Set
    End Property

    Public Property PecDesc() As String
        Set(value As String)
            _PecDesc = value
        End Set
        Get
            Return _PecDesc
        End Get
    End Property

    Public Property FutureReq() As String
        Set(value As String)
            _FutureReq = value
        End Set
        Get
            Return _FutureReq
        End Get
    End Property

    Public Property direction() As String
        Set(value As String)
            _direction = value
        End Set
        Get
            Return _direction
        End Get
    End Property

    Public Property AppReqrequest() As String
        Set(value As String)
            _AppReqrequest = value
        End Set
        Get
            Return _AppReqrequest
        End Get
    End Property

    Public Property ApprChangeFromInsuarnce() As String
        Set(value As String)
            _ApprChangeFromInsuarnce = value
        End Set
        Get
            Return _ApprChangeFromInsuarnce
        End Get
    End Property

    Public Property ApprovalStatus() As String
        Set(value As String)
            _ApprovalStatus = value
        End Set
        Get
            Return _ApprovalStatus
        End Get
    End Property

    Public Property sInsured() As String
        Set(value As String)
            _sInsured = value
        End Set
        Get
            Return _sInsured
        End Get
    End Property

    Public Property Order() As Integer
        Set(value As Integer)
            _Order = value
        End Set
        Get
            Return _Order
        End Get
    End Property

    Public Property CallFrom() As String
        Set(value As String)
            _CallFrom = value
        End Set
        Get
            Return _CallFrom
        End Get
    End Property

End Class
