''' <summary>
''' Holds one advance payment record as a flat set of read/write properties: identifiers, a date, a
''' total plus separate cash, cheque and card amounts, cheque and card details, cancellation fields
''' and a group of code strings. Each property only reads or writes its own private backing field,
''' with no validation, conversion or cross-field logic, so the values are only as consistent as the
''' code that fills them. The constructor gives every String an empty string and every Double zero,
''' but it leaves the three DateTime fields at their default value. The class is sealed and derives
''' from DTO.
''' </summary>
Public NotInheritable Class OPAdvanceDto
    Inherits DTO
    Private _SLNO as String
    Private _AdvDate as DateTime
    Private _AdvNO as String
    Private _PT_NO as String
    Private _AdvDescription as String
    Private _TotAdvAmount as Double
    Private _AdvRefund as String
    Private _AdvType as String
    Private _CheqNo as String
    ''' <summary>
    ''' _CheqDate, like _AdvDate and _CardExpDate, is never assigned in the constructor, so on a new
    ''' object it holds DateTime.MinValue until a caller sets it; a check for "no date supplied" has
    ''' to compare against that value, because a DateTime cannot be Nothing.
    ''' </summary>
    Private _CheqDate As DateTime
    Private _Bank as String
    Private _Cancel as String
    Private _US_CODE as String
    Private _ARC_ENT as String
    Private _FinYear as String
    Private _CN_CODE as String
    ''' <summary>
    ''' _ARD_SETTLED is numeric and starts at zero, while most of the code-like fields around it are
    ''' strings that start empty.
    ''' </summary>
    Private _ARD_SETTLED as Double
    Private _Chqref as String
    Private _ARC_TRANSFER as String
    Private _BL_CODE as String
    Private _MH_CODE as String
    ''' <summary>
    ''' _EDDATE is kept as a String rather than a DateTime, so nothing here parses or checks its
    ''' format, and it starts as an empty string.
    ''' </summary>
    Private _EDDATE as String
    Private _Printed as String
    Private _PrintCopy as String
    Private _CardNo As String
    Private _CardName As String
    Private _CardExpDate As DateTime
    Private _AdvReciept As String
    ''' <summary>
    ''' The three per-method amounts are separate fields; nothing in this class sums them or
    ''' compares them with _TotAdvAmount, so a caller that changes one must adjust the others
    ''' itself.
    ''' </summary>
    Private _CashAmount As Double
    Private _CheqAmount As Double
    Private _CardAmount As Double
    Private _CCAuthCode as string
    Private _OPC_OP as String
    Private _OPC_IP as String
    Private _OPC_BILL as String
    Private _OPC_PHARM as String
    Private _Opc_Other as string
   Private _OU_CODE as string
    Private _OPC_IPCNCODE as string
    Private _OPC_BLCNCODE  As string
    Private _OPC_PHCNCODE  As string
    Private _Sw_Code  As string
    Private _Bp_Code  As string
    Private _Bkc_Code  As string
    Private _Opc_Banktranstype as string
    Private _ARC_SWBKCODE as string
    Private _ARC_CANREMARKS As String
    Private _ARC_CANUSCODE As String

    ''' <summary>
    ''' _OnlinePaymentKey is stored and returned exactly as given; the class neither creates nor
    ''' checks it.
    ''' </summary>
    Private _OnlinePaymentKey As String
    Private _Ip_No as String
    ''' <summary>
    ''' Sets every String field to an empty string and every Double field to zero, so a fresh object
    ''' never returns Nothing from a String property. The DateTime fields are skipped and keep their
    ''' default. A later Set with Nothing still stores Nothing, because no setter replaces it.
    ''' </summary>
    Public Sub New()
        _SLNO = ""
        _AdvNO = ""
        _PT_NO = ""
        _AdvDescription = ""
        _TotAdvAmount = 0
        _AdvRefund = ""
        _AdvType = ""
        _CheqNo = ""
        _Bank = ""
        _Cancel = ""
        _US_CODE = ""
        _ARC_ENT = ""
        _FinYear = ""
        _CN_CODE = ""
        _ARD_SETTLED = 0
        _Chqref = ""
        _ARC_TRANSFER = ""
        _BL_CODE = ""
        _MH_CODE = ""
        _EDDATE = ""
        _Printed = ""
        _PrintCopy = ""
        _CardNo = ""
        _CardName = ""
        _AdvReciept = ""
        _CashAmount = 0
        _CheqAmount = 0
        _CardAmount = 0
        _CCAuthCode = ""
        _OPC_OP = ""
        _OPC_IP = ""
        _OPC_BILL = ""
        _OPC_PHARM = ""
        _Opc_Other = ""
        _OU_CODE = ""
        _OPC_IPCNCODE = ""
        _OPC_BLCNCODE = ""
        _OPC_PHCNCODE = ""
        _Sw_Code = ""
        _Bp_Code = ""
        _Bkc_Code = ""
        _Opc_Banktranstype = ""
        _ARC_SWBKCODE = ""
        _ARC_CANREMARKS = ""
        _ARC_CANUSCODE = ""
        _OnlinePaymentKey = ""
        _Ip_No = ""
    End Sub

    ''' <summary>
    ''' Properties declared without an access modifier in a class are Public in Visual Basic. Every
    ''' property below follows the same pattern: Get returns the backing field and Set stores the
    ''' value unchanged, with no trimming, range check or change notification.
    ''' </summary>
    Property SLNO as String
        Get
            Return  _SLNO
        End Get
        Set(value as String)
            _SLNO = value
        End Set
    End Property

    Property AdvDate as DateTime
        Get
            Return  _AdvDate
        End Get
        Set(value as DateTime)
            _AdvDate = value
        End Set
    End Property

    Property AdvNO as String
        Get
            Return  _AdvNO
        End Get
        Set(value as String)
            _AdvNO = value
        End Set
    End Property

    Property PT_NO as String
        Get
            Return  _PT_NO
        End Get
        Set(value as String)
            _PT_NO = value
        End Set
    End Property

    Property AdvDescription as String
        Get
            Return  _AdvDescription
        End Get
        Set(value as String)
            _AdvDescription = value
        End Set
    End Property

    ''' <summary>
    ''' Amounts are held as Double, which is binary floating point, so 0.1 + 0.2 gives
    ''' 0.30000000000000004 rather than exactly 0.3; comparisons between totals and their parts
    ''' should allow for a small tolerance.
    ''' </summary>
    Property TotAdvAmount as Double
        Get
            Return  _TotAdvAmount
        End Get
        Set(value as Double)
            _TotAdvAmount = value
        End Set
    End Property

    Property AdvRefund as String
        Get
            Return  _AdvRefund
        End Get
        Set(value as String)
            _AdvRefund = value
        End Set
    End Property

    Property AdvType as String
        Get
            Return  _AdvType
        End Get
        Set(value as String)
            _AdvType = value
        End Set
    End Property

    Property CheqNo as String
        Get
            Return  _CheqNo
        End Get
        Set(value as String)
            _CheqNo = value
        End Set
    End Property

    ''' <summary>
    ''' Returns DateTime.MinValue until a cheque date is assigned, because the constructor leaves
    ''' the field unset.
    ''' </summary>
    Property CheqDate as DateTime
        Get
            Return  _CheqDate
        End Get
        Set(value as DateTime)
            _CheqDate = value
        End Set
    End Property

    Property Bank as String
        Get
            Return  _Bank
        End Get
        Set(value as String)
            _Bank = value
        End Set
    End Property

    Property Cancel as String
        Get
            Return  _Cancel
        End Get
        Set(value as String)
            _Cancel = value
        End Set
    End Property

    Property US_CODE as String
        Get
            Return  _US_CODE
        End Get
        Set(value as String)
            _US_CODE = value
        End Set
    End Property

    Property ARC_ENT as String
        Get
            Return  _ARC_ENT
        End Get
        Set(value as String)
            _ARC_ENT = value
        End Set
    End Property

    Property FinYear as String
        Get
            Return  _FinYear
        End Get
        Set(value as String)
            _FinYear = value
        End Set
    End Property

    Property CN_CODE as String
        Get
            Return  _CN_CODE
        End Get
        Set(value as String)
            _CN_CODE = value
        End Set
    End Property

    ''' <summary>
    ''' Accepts any Double, including negative values, so no limit against TotAdvAmount is applied
    ''' when it is set.
    ''' </summary>
    Property ARD_SETTLED as Double
        Get
            Return  _ARD_SETTLED
        End Get
        Set(value as Double)
            _ARD_SETTLED = value
        End Set
    End Property

    Property Chqref as String
        Get
            Return  _Chqref
        End Get
        Set(value as String)
            _Chqref = value
        End Set
    End Property

    Property ARC_TRANSFER as String
        Get
            Return  _ARC_TRANSFER
        End Get
        Set(value as String)
            _ARC_TRANSFER = value
        End Set
    End Property

    Property BL_CODE as String
        Get
            Return  _BL_CODE
        End Get
        Set(value as String)
            _BL_CODE = value
        End Set
    End Property

    Property MH_CODE as String
        Get
            Return  _MH_CODE
        End Get
        Set(value as String)
            _MH_CODE = value
        End Set
    End Property

    ''' <summary>
    ''' Returns whatever text was last assigned, which is empty on a new object; code that turns it
    ''' into a date must handle the empty case.
    ''' </summary>
    Property EDDATE as String
        Get
            Return  _EDDATE
        End Get
        Set(value as String)
            _EDDATE = value
        End Set
    End Property

    Property Printed as String
        Get
            Return  _Printed
        End Get
        Set(value as String)
            _Printed = value
        End Set
    End Property

    Property PrintCopy as String
        Get
            Return  _PrintCopy
        End Get
        Set(value as String)
            _PrintCopy = value
        End Set
    End Property

  ''' <summary>
  ''' Card number and card name are plain strings that start empty, and CardExpDate is set
  ''' independently of them.
  ''' </summary>
  Property CardNo As String
  Get
      Return _CardNo
  End Get
  Set(value As String)
      _CardNo = value
  End Set
 End Property
 Property CardName As String
  Get
      Return _CardName
  End Get
  Set(value As String)
      _CardName = value
  End Set
 End Property
 ''' <summary>
 ''' Like CheqDate, this reads DateTime.MinValue on a new object until it is set.
 ''' </summary>
 Property CardExpDate As DateTime
  Get
      Return _CardExpDate
  End Get
  Set(value As DateTime)
      _CardExpDate = value
  End Set
 End Property
 Property AdvReciept As String
  Get
      Return _AdvReciept
  End Get
  Set(value As String)
      _AdvReciept = value
  End Set
 End Property
 ''' <summary>
 ''' Example: with TotAdvAmount 1000, CashAmount 600 and CardAmount 400, CheqAmount stays 0 unless
 ''' it is set. The class stores each figure as given and never checks that 600 + 0 + 400 equals
 ''' 1000.
 ''' </summary>
 Property CashAmount As Double
  Get
      Return _CashAmount
  End Get
  Set(value As Double)
      _CashAmount = value
  End Set
 End Property
 Property CheqAmount As Double
  Get
      Return _CheqAmount
  End Get
  Set(value As Double)
      _CheqAmount = value
  End Set
 End Property
 Property CardAmount As Double
  Get
      Return _CardAmount
  End Get
  Set(value As Double)
      _CardAmount = value
  End Set
 End Property
    Property CCAuthCode as String
        Get
            Return _CCAuthCode
        End Get
        Set(value as String)
            _CCAuthCode = value
        End Set
    End Property
    Property OPC_OP as String
        Get
            Return _OPC_OP
        End Get
        Set(value as String)
            _OPC_OP = value
        End Set
    End Property
    Property OPC_IP as String
        Get
            Return _OPC_IP
        End Get
        Set(value as String)
            _OPC_IP = value
        End Set
    End Property
    Property OPC_BILL as String
        Get
            Return _OPC_BILL
        End Get
        Set(value as String)
            _OPC_BILL = value
        End Set
    End Property
    Property OPC_PHARM as String
        Get
            Return _OPC_PHARM
        End Get
        Set(value as String)
            _OPC_PHARM = value
        End Set
    End Property
    ''' <summary>
    ''' The getter and setter use the same field, _Opc_Other. The extra spaces before "as" in this
    ''' declaration have no effect.
    ''' </summary>
    Property Opc_Other  as string
        Get
            Return _Opc_Other 
        End Get
        Set(value as string)
            _Opc_Other  = value
        End Set
    End Property
    Property OU_CODE as String
        Get
            Return _OU_CODE
        End Get
        Set(value as String)
            _OU_CODE = value
        End Set
    End Property
    Property OPC_IPCNCODE as String
        Get
            Return _OPC_IPCNCODE
        End Get
        Set(value as String)
            _OPC_IPCNCODE = value
        End Set
    End Property
    Property OPC_BLCNCODE as String
        Get
            Return _OPC_BLCNCODE
        End Get
        Set(value as String)
            _OPC_BLCNCODE = value
        End Set
    End Property
    Property OPC_PHCNCODE as String
        Get
            Return _OPC_PHCNCODE
        End Get
        Set(value as String)
            _OPC_PHCNCODE = value
        End Set
    End Property
    ''' <summary>
    ''' Sw_Code, Bp_Code and Bkc_Code are independent strings; setting one does not change the
    ''' others or ARC_SWBKCODE.
    ''' </summary>
    Property Sw_Code  as String
        Get
            Return _Sw_Code 
        End Get
        Set(value as String)
            _Sw_Code  = value
        End Set
    End Property
    Property Bp_Code  as String
        Get
            Return _Bp_Code 
        End Get
        Set(value as String)
            _Bp_Code  = value
        End Set
    End Property
    Property Bkc_Code  as String
        Get
            Return _Bkc_Code 
        End Get
        Set(value as String)
            _Bkc_Code  = value
        End Set
    End Property
    Property Opc_Banktranstype as String
        Get
            Return _Opc_Banktranstype
        End Get
        Set(value as String)
            _Opc_Banktranstype = value
        End Set
    End Property
    Property ARC_SWBKCODE as String
        Get
            Return _ARC_SWBKCODE
        End Get
        Set(value as String)
            _ARC_SWBKCODE = value
        End Set
    End Property
    ''' <summary>
    ''' ARC_CANREMARKS, ARC_CANUSCODE and Cancel are plain text fields that start empty; setting
    ''' Cancel neither fills nor clears the other two.
    ''' </summary>
    Property ARC_CANREMARKS As String
        Get
            Return _ARC_CANREMARKS
        End Get
        Set(value As String)
            _ARC_CANREMARKS = value
        End Set
    End Property
    Property ARC_CANUSCODE As String
        Get
            Return _ARC_CANUSCODE
        End Get
        Set(value As String)
            _ARC_CANUSCODE = value
        End Set
    End Property
    Property OnlinePaymentKey As String
        Get
            Return _OnlinePaymentKey
        End Get
        Set(value As String)
            _OnlinePaymentKey = value
        End Set
    End Property

    ''' <summary>
    ''' Like every other String property, this starts as an empty string and can later hold Nothing
    ''' if a caller assigns it.
    ''' </summary>
    Property Ip_No as String
        Get
            Return _Ip_No
        End Get
        Set(value as String)
            _Ip_No = value
        End Set
    End Property
End Class
