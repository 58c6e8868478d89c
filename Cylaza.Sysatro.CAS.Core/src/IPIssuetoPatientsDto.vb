''' <summary>
''' Holds one mutable set of values for an issue record: text codes and flags, Decimal money and
''' rate fields, Integer counts and Date fields. Each sits behind a plain property whose getter
''' returns the backing field and whose setter stores the incoming value unchanged. No member
''' computes, validates, rounds or cross-checks anything, so totals, tax splits, balances and
''' quantities stay exactly as the caller last wrote them, and callers must keep related fields
''' consistent themselves. No field here is Shared and no call order is required. An instance is
''' usable straight after construction, with its starting values taken only from the field
''' initializers, and the class is sealed, so its shape is fixed to these members plus what DTO
''' supplies.
''' </summary>
Public NotInheritable Class IPIssuetoPatientsDto
    Inherits DTO
    ''' <summary>
    ''' The constructor adds nothing to the implicit parameterless base call, so the starting state
    ''' comes only from the field initializers: String fields without one start as Nothing, Decimal
    ''' and Integer fields as 0, and Date fields as Date.MinValue.
    ''' </summary>
    Public Sub New()
    End Sub
    ''' <summary>
    ''' No initializer, so the value is Nothing until a caller assigns it. Calling an instance
    ''' method such as Trim on it before then throws NullReferenceException, while VB's = operator
    ''' treats Nothing and "" as equal.
    ''' </summary>
    Private _PT_NO As String
    ''' <summary>
    ''' The setter accepts any string, including Nothing, "" and padded text, with no trimming,
    ''' length limit or duplicate check, so whatever the caller passes is what later readers get
    ''' back.
    ''' </summary>
    Public Property PT_NO() As String
        Get
            Return _PT_NO
        End Get
        Set(ByVal value As String)
            _PT_NO = value
        End Set
    End Property

    ''' <summary>
    ''' Like most String fields here it starts as Nothing rather than String.Empty, so a freshly
    ''' built instance can carry a mix of Nothing and "" across its text fields.
    ''' </summary>
    Private _DO_CODE As String
    Public Property DO_CODE() As String
        Get
            Return _DO_CODE
        End Get
        Set(ByVal value As String)
            _DO_CODE = value
        End Set
    End Property

    ''' <summary>
    ''' Nothing links this value to any other field; changing it does not clear or update related
    ''' codes.
    ''' </summary>
    Private _BMC_ISSUEDPERSON As String
    Public Property BMC_ISSUEDPERSON() As String
        Get
            Return _BMC_ISSUEDPERSON
        End Get
        Set(ByVal value As String)
            _BMC_ISSUEDPERSON = value
        End Set
    End Property

    Private _BMC_SURGERY As String
    Public Property BMC_SURGERY() As String
        Get
            Return _BMC_SURGERY
        End Get
        Set(ByVal value As String)
            _BMC_SURGERY = value
        End Set
    End Property

    ''' <summary>
    ''' Starts as Nothing; no lookup or format check happens on assignment, so an unknown or
    ''' misspelled code is stored as is.
    ''' </summary>
    Private _SR_CODE As String
    Public Property SR_CODE() As String
        Get
            Return _SR_CODE
        End Get
        Set(ByVal value As String)
            _SR_CODE = value
        End Set
    End Property

    Private _BMC_CACR As String
    Public Property BMC_CACR() As String
        Get
            Return _BMC_CACR
        End Get
        Set(ByVal value As String)
            _BMC_CACR = value
        End Set
    End Property

    Private _BMC_IPOP As String
    Public Property BMC_IPOP() As String
        Get
            Return _BMC_IPOP
        End Get
        Set(ByVal value As String)
            _BMC_IPOP = value
        End Set
    End Property

    Private _SA_CODE As String
    Public Property SA_CODE() As String
        Get
            Return _SA_CODE
        End Get
        Set(ByVal value As String)
            _SA_CODE = value
        End Set
    End Property

    Private _CU_CODE As String
    Public Property CU_CODE() As String
        Get
            Return _CU_CODE
        End Get
        Set(ByVal value As String)
            _CU_CODE = value
        End Set
    End Property

    ''' <summary>
    ''' Decimal holds base-10 values exactly, so 0.1 plus 0.2 stays 0.3 here, unlike Double. No
    ''' range is enforced: negative values or values above 100 are stored unchanged.
    ''' </summary>
    Private _BMN_DISPER As Decimal
    Public Property BMN_DISPER() As Decimal
        Get
            Return _BMN_DISPER
        End Get
        Set(ByVal value As Decimal)
            _BMN_DISPER = value
        End Set
    End Property

    Private _OU_CODE As String
    Public Property OU_CODE() As String
        Get
            Return _OU_CODE
        End Get
        Set(ByVal value As String)
            _OU_CODE = value
        End Set
    End Property

    Private _BD_CODE As String
    Public Property BD_CODE() As String
        Get
            Return _BD_CODE
        End Get
        Set(ByVal value As String)
            _BD_CODE = value
        End Set
    End Property

    Private _BM_NO As String
    Public Property BM_NO() As String
        Get
            Return _BM_NO
        End Get
        Set(ByVal value As String)
            _BM_NO = value
        End Set
    End Property

    Private _PC_CNTRCODE As String
    Public Property PC_CNTRCODE() As String
        Get
            Return _PC_CNTRCODE
        End Get
        Set(ByVal value As String)
            _PC_CNTRCODE = value
        End Set
    End Property

    ''' <summary>
    ''' Nothing here derives this amount from the line-level fields further down; the caller sets it
    ''' directly.
    ''' </summary>
    Private _BMN_GRAMT As Decimal
    Public Property BMN_GRAMT() As Decimal
        Get
            Return _BMN_GRAMT
        End Get
        Set(ByVal value As Decimal)
            _BMN_GRAMT = value
        End Set
    End Property


    ''' <summary>
    ''' Independent of the other amount fields. Setting this does not recompute it from any other
    ''' amount, and changing another amount later does not update it.
    ''' </summary>
    Private _BMN_NETAMT As Decimal
    Public Property BMN_NETAMT() As Decimal
        Get
            Return _BMN_NETAMT
        End Get
        Set(ByVal value As Decimal)
            _BMN_NETAMT = value
        End Set
    End Property

    ''' <summary>
    ''' A String flag with no allowed-value check, so any text is kept. Starting as Nothing, it
    ''' differs from BDC_CANCEL, which starts as String.Empty.
    ''' </summary>
    Private _BMC_CANCEL As String
    Public Property BMC_CANCEL() As String
        Get
            Return _BMC_CANCEL
        End Get
        Set(ByVal value As String)
            _BMC_CANCEL = value
        End Set
    End Property

    Private _BMC_CLOSE As String
    Public Property BMC_CLOSE() As String
        Get
            Return _BMC_CLOSE
        End Get
        Set(ByVal value As String)
            _BMC_CLOSE = value
        End Set
    End Property

    ''' <summary>
    ''' The explicit = 0 matches the Decimal default, so it changes nothing at run time; the same
    ''' holds for every other Decimal field initialized to 0 below.
    ''' </summary>
    Private _BMN_COLLECTED As Decimal = 0
    Public Property BMN_COLLECTED() As Decimal
        Get
            Return _BMN_COLLECTED
        End Get
        Set(ByVal value As Decimal)
            _BMN_COLLECTED = value
        End Set
    End Property


    ''' <summary>
    ''' Stored as given; nothing here keeps it in step with BMN_COLLECTED, BMN_NETAMT or
    ''' BMN_OUTSTAND, so, for example, setting BMN_NETAMT to 500 and BMN_COLLECTED to 200 leaves
    ''' this field at whatever was last assigned, not 300.
    ''' </summary>
    Private _BMN_BALANCE As Decimal = 0
    Public Property BMN_BALANCE() As Decimal
        Get
            Return _BMN_BALANCE
        End Get
        Set(ByVal value As Decimal)
            _BMN_BALANCE = value
        End Set
    End Property

    Private _BMN_ADJPAID As Decimal = 0
    Public Property BMN_ADJPAID() As Decimal
        Get
            Return _BMN_ADJPAID
        End Get
        Set(ByVal value As Decimal)
            _BMN_ADJPAID = value
        End Set
    End Property

    Private _BMN_ADJRECV As Decimal = 0
    Public Property BMN_ADJRECV() As Decimal
        Get
            Return _BMN_ADJRECV
        End Get
        Set(ByVal value As Decimal)
            _BMN_ADJRECV = value
        End Set
    End Property

    ''' <summary>
    ''' Kept separately from BMN_DISPER. Neither property sets the other, so a caller that changes
    ''' one must update the other itself.
    ''' </summary>
    Private _BMN_DISAMT As Decimal = 0
    Public Property BMN_DISAMT() As Decimal
        Get
            Return _BMN_DISAMT
        End Get
        Set(ByVal value As Decimal)
            _BMN_DISAMT = value
        End Set
    End Property

    Private _BMC_PATIENT As String
    Public Property BMC_PATIENT() As String
        Get
            Return _BMC_PATIENT
        End Get
        Set(ByVal value As String)
            _BMC_PATIENT = value
        End Set
    End Property

    ''' <summary>
    ''' Negative values are accepted; the setter performs no sign check.
    ''' </summary>
    Private _BMN_OUTSTAND As Decimal = 0
    Public Property BMN_OUTSTAND() As Decimal
        Get
            Return _BMN_OUTSTAND
        End Get
        Set(ByVal value As Decimal)
            _BMN_OUTSTAND = value
        End Set
    End Property

    Private _IP_NO As String
    Public Property IP_NO() As String
        Get
            Return _IP_NO
        End Get
        Set(ByVal value As String)
            _IP_NO = value
        End Set
    End Property

    Private _BMC_FINYEAR As String
    Public Property BMC_FINYEAR() As String
        Get
            Return _BMC_FINYEAR
        End Get
        Set(ByVal value As String)
            _BMC_FINYEAR = value
        End Set
    End Property

    ''' <summary>
    ''' Initialized to String.Empty, so unlike the earlier String fields this one is never Nothing
    ''' on a new instance unless a caller assigns Nothing.
    ''' </summary>
    Private _MRC_SLNO As String = String.Empty
    Public Property MRC_SLNO() As String
        Get
            Return _MRC_SLNO
        End Get
        Set(ByVal value As String)
            _MRC_SLNO = value
        End Set
    End Property

    ''' <summary>
    ''' Typed String, not Date, so any text is stored without parsing or culture conversion;
    ''' contrast BMD_DATE, which holds a real Date.
    ''' </summary>
    Private _BMD_CANDATE As String = String.Empty
    Public Property BMD_CANDATE() As String
        Get
            Return _BMD_CANDATE
        End Get
        Set(ByVal value As String)
            _BMD_CANDATE = value
        End Set
    End Property

    ''' <summary>
    ''' Starts as String.Empty; the same applies to DA_CODE and DC_CODE below.
    ''' </summary>
    Private _DMC_SLNO As String = String.Empty
    Public Property DMC_SLNO() As String
        Get
            Return _DMC_SLNO
        End Get
        Set(ByVal value As String)
            _DMC_SLNO = value
        End Set
    End Property

    Private _DA_CODE As String = String.Empty
    Public Property DA_CODE() As String
        Get
            Return _DA_CODE
        End Get
        Set(ByVal value As String)
            _DA_CODE = value
        End Set
    End Property

    Private _DC_CODE As String = String.Empty
    Public Property DC_CODE() As String
        Get
            Return _DC_CODE
        End Get
        Set(ByVal value As String)
            _DC_CODE = value
        End Set
    End Property

    ''' <summary>
    ''' Back to a field with no initializer: starts as Nothing.
    ''' </summary>
    Private _SC_CODE As String
    Public Property SC_CODE() As String
        Get
            Return _SC_CODE
        End Get
        Set(ByVal value As String)
            _SC_CODE = value
        End Set
    End Property

    ''' <summary>
    ''' Independent of RPN_FINALPTPAYABLE and RPN_TOTCOPAYMENT; no subtraction or sum between them
    ''' happens in this class.
    ''' </summary>
    Private _RPN_PTPAYABLE As Decimal = 0
    Public Property RPN_PTPAYABLE() As Decimal
        Get
            Return _RPN_PTPAYABLE
        End Get
        Set(ByVal value As Decimal)
            _RPN_PTPAYABLE = value
        End Set
    End Property

    ''' <summary>
    ''' A stored figure, not a sum of RPN_COPAYMENT values; the class holds a single RPN_COPAYMENT
    ''' of its own and never adds anything up.
    ''' </summary>
    Private _RPN_TOTCOPAYMENT As Decimal = 0
    Public Property RPN_TOTCOPAYMENT() As Decimal
        Get
            Return _RPN_TOTCOPAYMENT
        End Get
        Set(ByVal value As Decimal)
            _RPN_TOTCOPAYMENT = value
        End Set
    End Property

    ''' <summary>
    ''' BMN_CREDIT, BMN_CASH, BMN_CHEQUE and BMN_CARD are separate Decimals. Nothing checks that
    ''' they add up to any total, so values of 100, 50, 0 and 0 sit alongside any BMN_NETAMT the
    ''' caller chose.
    ''' </summary>
    Private _BMN_CREDIT As Decimal = 0
    Public Property BMN_CREDIT() As Decimal
        Get
            Return _BMN_CREDIT
        End Get
        Set(ByVal value As Decimal)
            _BMN_CREDIT = value
        End Set
    End Property

    Private _BMN_CASH As Decimal = 0
    Public Property BMN_CASH() As Decimal
        Get
            Return _BMN_CASH
        End Get
        Set(ByVal value As Decimal)
            _BMN_CASH = value
        End Set
    End Property

    Private _BMN_CHEQUE As Decimal = 0
    Public Property BMN_CHEQUE() As Decimal
        Get
            Return _BMN_CHEQUE
        End Get
        Set(ByVal value As Decimal)
            _BMN_CHEQUE = value
        End Set
    End Property

    Private _BMN_CARD As Decimal = 0
    Public Property BMN_CARD() As Decimal
        Get
            Return _BMN_CARD
        End Get
        Set(ByVal value As Decimal)
            _BMN_CARD = value
        End Set
    End Property

    ''' <summary>
    ''' The Ch and Cr pairs here (SALETAXCH/SALETAXCR, CESSCH/CESSCR) are four unrelated stores;
    ''' none is computed from another or from TXN_SALPER or Cessper.
    ''' </summary>
    Private _BMN_SALETAXCH As Decimal = 0
    Public Property BMN_SALETAXCH() As Decimal
        Get
            Return _BMN_SALETAXCH
        End Get
        Set(ByVal value As Decimal)
            _BMN_SALETAXCH = value
        End Set
    End Property

    Private _BMN_CESSCH As Decimal = 0
    Public Property BMN_CESSCH() As Decimal
        Get
            Return _BMN_CESSCH
        End Get
        Set(ByVal value As Decimal)
            _BMN_CESSCH = value
        End Set
    End Property

    Private _BMN_SALETAXCR As Decimal = 0
    Public Property BMN_SALETAXCR() As Decimal
        Get
            Return _BMN_SALETAXCR
        End Get
        Set(ByVal value As Decimal)
            _BMN_SALETAXCR = value
        End Set
    End Property

    Private _BMN_CESSCR As Decimal = 0
    Public Property BMN_CESSCR() As Decimal
        Get
            Return _BMN_CESSCR
        End Get
        Set(ByVal value As Decimal)
            _BMN_CESSCR = value
        End Set
    End Property

    ''' <summary>
    ''' Stored as given; RPN_PTPAYABLE and RPN_COPAYMENT are not consulted to derive it.
    ''' </summary>
    Private _RPN_FINALPTPAYABLE As Decimal = 0
    Public Property RPN_FINALPTPAYABLE() As Decimal
        Get
            Return _RPN_FINALPTPAYABLE
        End Get
        Set(ByVal value As Decimal)
            _RPN_FINALPTPAYABLE = value
        End Set
    End Property

    ''' <summary>
    ''' Starts as Nothing. MCC_BATCHRQD does not make this field required, since no setter checks
    ''' another field.
    ''' </summary>
    Private _ITC_BATCHNO As String
    Public Property ITC_BATCHNO() As String
        Get
            Return _ITC_BATCHNO
        End Get
        Set(ByVal value As String)
            _ITC_BATCHNO = value
        End Set
    End Property


    ''' <summary>
    ''' Integer range is -2,147,483,648 to 2,147,483,647. With VB's default overflow checking, a
    ''' caller computing a larger quantity gets an OverflowException before the setter runs.
    ''' </summary>
    Private _BDN_QTY As Integer
    Public Property BDN_QTY() As Integer
        Get
            Return _BDN_QTY
        End Get
        Set(ByVal value As Integer)
            _BDN_QTY = value
        End Set
    End Property


    ''' <summary>
    ''' Separate from BDN_QTY and ITN_STRIP; nothing converts between whole and loose counts here.
    ''' </summary>
    Private _BDN_LOOSE As Integer
    Public Property BDN_LOOSE() As Integer
        Get
            Return _BDN_LOOSE
        End Get
        Set(ByVal value As Integer)
            _BDN_LOOSE = value
        End Set
    End Property


    ''' <summary>
    ''' If a caller assigns a Double to this Decimal under Option Strict Off, VB converts it
    ''' implicitly, so any binary rounding in the Double is carried in before storage.
    ''' </summary>
    Private _ITN_MRP As Decimal
    Public Property ITN_MRP() As Decimal
        Get
            Return _ITN_MRP
        End Get
        Set(ByVal value As Decimal)
            _ITN_MRP = value
        End Set
    End Property


    Private _IT_CODE As String
    Public Property IT_CODE() As String
        Get
            Return _IT_CODE
        End Get
        Set(ByVal value As String)
            _IT_CODE = value
        End Set
    End Property


    ''' <summary>
    ''' Date is a value type, so an unset expiry reads as Date.MinValue, never Nothing; callers
    ''' testing for "no date" must compare with Date.MinValue.
    ''' </summary>
    Private _ITD_EXPDATE As Date
    Public Property ITD_EXPDATE() As Date
        Get
            Return _ITD_EXPDATE
        End Get
        Set(ByVal value As Date)
            _ITD_EXPDATE = value
        End Set
    End Property


    ''' <summary>
    ''' Same default as ITD_EXPDATE: Date.MinValue until assigned.
    ''' </summary>
    Private _ITD_DOCDT As Date
    Public Property ITD_DOCDT() As Date
        Get
            Return _ITD_DOCDT
        End Get
        Set(ByVal value As Date)
            _ITD_DOCDT = value
        End Set
    End Property

    Private _ITC_DOCTYPE As String
    Public Property ITC_DOCTYPE() As String
        Get
            Return _ITC_DOCTYPE
        End Get
        Set(ByVal value As String)
            _ITC_DOCTYPE = value
        End Set
    End Property

    Private _ITN_PRATE As Decimal
    Public Property ITN_PRATE() As Decimal
        Get
            Return _ITN_PRATE
        End Get
        Set(ByVal value As Decimal)
            _ITN_PRATE = value
        End Set
    End Property


    ''' <summary>
    ''' Assigning a Decimal here under Option Strict Off uses VB's banker's rounding: 2.5 becomes 2
    ''' and 3.5 becomes 4.
    ''' </summary>
    Private _ITN_STRIP As Integer
    Public Property ITN_STRIP() As Integer
        Get
            Return _ITN_STRIP
        End Get
        Set(ByVal value As Integer)
            _ITN_STRIP = value
        End Set
    End Property

    Private _ITC_SLNO As String
    Public Property ITC_SLNO() As String
        Get
            Return _ITC_SLNO
        End Get
        Set(ByVal value As String)
            _ITC_SLNO = value
        End Set
    End Property


    Private _SU_CODE As String
    Public Property SU_CODE() As String
        Get
            Return _SU_CODE
        End Get
        Set(ByVal value As String)
            _SU_CODE = value
        End Set
    End Property


    ''' <summary>
    ''' No check that this is positive; 0 is the default, so any caller dividing by it must guard
    ''' against zero.
    ''' </summary>
    Private _ITN_PACK As Integer
    Public Property ITN_PACK() As Integer
        Get
            Return _ITN_PACK
        End Get
        Set(ByVal value As Integer)
            _ITN_PACK = value
        End Set
    End Property

    Private _TX_CODE As String
    Public Property TX_CODE() As String
        Get
            Return _TX_CODE
        End Get
        Set(ByVal value As String)
            _TX_CODE = value
        End Set
    End Property


    Private _ITC_DOCNO As String
    Public Property ITC_DOCNO() As String
        Get
            Return _ITC_DOCNO
        End Get
        Set(ByVal value As String)
            _ITC_DOCNO = value
        End Set
    End Property


    ''' <summary>
    ''' A String flag whose allowed values are not restricted; MCC_BATCHRQD below behaves the same
    ''' way.
    ''' </summary>
    Private _MCC_STOCKABLE As String
    Public Property MCC_STOCKABLE() As String
        Get
            Return _MCC_STOCKABLE
        End Get
        Set(ByVal value As String)
            _MCC_STOCKABLE = value
        End Set
    End Property


    Private _MCC_BATCHRQD As String
    Public Property MCC_BATCHRQD() As String
        Get
            Return _MCC_BATCHRQD
        End Get
        Set(ByVal value As String)
            _MCC_BATCHRQD = value
        End Set
    End Property


    ''' <summary>
    ''' Stored only; no tax amount in this class is computed from it.
    ''' </summary>
    Private _TXN_SALPER As Decimal
    Public Property TXN_SALPER() As Decimal
        Get
            Return _TXN_SALPER
        End Get
        Set(ByVal value As Decimal)
            _TXN_SALPER = value
        End Set
    End Property


    ''' <summary>
    ''' Kept apart from BDN_TOTAMOUNT. Neither is derived from BDN_QTY times ITN_MRP, so a quantity
    ''' of 3 at a price of 10 does not set 30 anywhere.
    ''' </summary>
    Private _BDN_AMOUNT As Decimal
    Public Property BDN_AMOUNT() As Decimal
        Get
            Return _BDN_AMOUNT
        End Get
        Set(ByVal value As Decimal)
            _BDN_AMOUNT = value
        End Set
    End Property

    Private _ITC_PURTYPE As String
    Public Property ITC_PURTYPE() As String
        Get
            Return _ITC_PURTYPE
        End Get
        Set(ByVal value As String)
            _ITC_PURTYPE = value
        End Set
    End Property

    Private _ITC_MRPTYPE As String
    Public Property ITC_MRPTYPE() As String
        Get
            Return _ITC_MRPTYPE
        End Get
        Set(ByVal value As String)
            _ITC_MRPTYPE = value
        End Set
    End Property

    ''' <summary>
    ''' Decimal here while BDN_QTY is Integer, so fractional return quantities such as 1.5 are kept
    ''' exactly, though no rule ties them to the issued quantity.
    ''' </summary>
    Private _BDN_RETQTY As Decimal
    Public Property BDN_RETQTY() As Decimal
        Get
            Return _BDN_RETQTY
        End Get
        Set(ByVal value As Decimal)
            _BDN_RETQTY = value
        End Set
    End Property

    ''' <summary>
    ''' Decimal like BDN_RETQTY, whereas BDN_LOOSE is Integer.
    ''' </summary>
    Private _BDN_RETLOS As Decimal
    Public Property BDN_RETLOS() As Decimal
        Get
            Return _BDN_RETLOS
        End Get
        Set(ByVal value As Decimal)
            _BDN_RETLOS = value
        End Set
    End Property

    ''' <summary>
    ''' One of three MRP-related Decimals (ITN_MRP, this one, ITN_ORIGINALMRP); none is copied into
    ''' another by this class.
    ''' </summary>
    Private _ITN_ACTMRP As Decimal
    Public Property ITN_ACTMRP() As Decimal
        Get
            Return _ITN_ACTMRP
        End Get
        Set(ByVal value As Decimal)
            _ITN_ACTMRP = value
        End Set
    End Property

    ''' <summary>
    ''' String, so leading zeros and non-numeric text survive; ordering these values sorts as text,
    ''' where "10" comes before "9".
    ''' </summary>
    Private _BDN_SLNO As String
    Public Property BDN_SLNO() As String
        Get
            Return _BDN_SLNO
        End Get
        Set(ByVal value As String)
            _BDN_SLNO = value
        End Set
    End Property

    ''' <summary>
    ''' Starts at 0, as every Decimal does.
    ''' </summary>
    Private _ITN_ORIGINALMRP As Decimal = 0
    Public Property ITN_ORIGINALMRP() As Decimal
        Get
            Return _ITN_ORIGINALMRP
        End Get
        Set(ByVal value As Decimal)
            _ITN_ORIGINALMRP = value
        End Set
    End Property

    ''' <summary>
    ''' Stored only; RPN_COPAYMENT is not computed from it.
    ''' </summary>
    Private _RPN_COPAYMENTPER As Decimal
    Public Property RPN_COPAYMENTPER() As Decimal
        Get
            Return _RPN_COPAYMENTPER
        End Get
        Set(ByVal value As Decimal)
            _RPN_COPAYMENTPER = value
        End Set
    End Property

    Private _RPN_COPAYMENT As Decimal
    Public Property RPN_COPAYMENT() As Decimal
        Get
            Return _RPN_COPAYMENT
        End Get
        Set(ByVal value As Decimal)
            _RPN_COPAYMENT = value
        End Set
    End Property

    Private _RPC_SCHEME As String
    Public Property RPC_SCHEME() As String
        Get
            Return _RPC_SCHEME
        End Get
        Set(ByVal value As String)
            _RPC_SCHEME = value
        End Set
    End Property

    ''' <summary>
    ''' The explicit = Nothing is the same as no initializer, so this field starts as Nothing like
    ''' the other uninitialized strings.
    ''' </summary>
    Private _PDN_BARCODE As String = Nothing
    Public Property PDN_BARCODE() As String
        Get
            Return _PDN_BARCODE
        End Get
        Set(ByVal value As String)
            _PDN_BARCODE = value
        End Set
    End Property

    ''' <summary>
    ''' A String flag with no value check; PBN_ITN_BREAKQTY below is not validated against it.
    ''' </summary>
    Private _PBC_ITC_BREAKABLE As String
    Public Property PBC_ITC_BREAKABLE() As String
        Get
            Return _PBC_ITC_BREAKABLE
        End Get
        Set(ByVal value As String)
            _PBC_ITC_BREAKABLE = value
        End Set
    End Property

    ''' <summary>
    ''' Integer with default 0 and no lower bound enforced.
    ''' </summary>
    Private _PBN_ITN_BREAKQTY As Integer
    Public Property PBN_ITN_BREAKQTY() As Integer
        Get
            Return _PBN_ITN_BREAKQTY
        End Get
        Set(ByVal value As Integer)
            _PBN_ITN_BREAKQTY = value
        End Set
    End Property


    ''' <summary>
    ''' Separate from the Ch and Cr tax fields above and the GST fields below; nothing sums them
    ''' into this value.
    ''' </summary>
    Private _BMN_SALETAX As Decimal = 0
    Public Property BMN_SALETAX() As Decimal
        Get
            Return _BMN_SALETAX
        End Get
        Set(ByVal value As Decimal)
            _BMN_SALETAX = value
        End Set
    End Property

    Private _BMN_CESS As Decimal = 0
    Public Property BMN_CESS() As Decimal
        Get
            Return _BMN_CESS
        End Get
        Set(ByVal value As Decimal)
            _BMN_CESS = value
        End Set
    End Property

    ''' <summary>
    ''' Starts as String.Empty, so reading it on a new instance never gives Nothing.
    ''' </summary>
    Private _HOC_PTNAME As String = String.Empty
    Public Property HOC_PTNAME() As String
        Get
            Return _HOC_PTNAME
        End Get
        Set(ByVal value As String)
            _HOC_PTNAME = value
        End Set
    End Property

    ''' <summary>
    ''' A real Date, unlike BMD_CANDATE; unassigned it reads as Date.MinValue.
    ''' </summary>
    Private _BMD_DATE As Date
    Public Property BMD_DATE() As Date
        Get
            Return _BMD_DATE
        End Get
        Set(ByVal value As Date)
            _BMD_DATE = value
        End Set
    End Property

    Private _INS_SLNO As String = String.Empty
    Public Property INS_SLNO() As String
        Get
            Return _INS_SLNO
        End Get
        Set(ByVal value As String)
            _INS_SLNO = value
        End Set
    End Property

    ''' <summary>
    ''' The field has no As clause, so it is typed Object and starts holding an empty string.
    ''' </summary>
    Private _BMC_SLNO = String.Empty
    ''' <summary>
    ''' Typed Object, so any value can be stored. After assigning 5, the getter returns a boxed
    ''' Integer, not "5", so callers expecting text must convert.
    ''' </summary>
    Public Property BMC_SLNO() As Object
        Get
            Return _BMC_SLNO
        End Get
        Set(ByVal value As Object)
            _BMC_SLNO = value
        End Set
    End Property

    ''' <summary>
    ''' Starts as String.Empty, while BMC_CANCEL starts as Nothing, so code comparing the two with
    ''' String.Equals sees them as different on a new instance.
    ''' </summary>
    Private _BDC_CANCEL As String = String.Empty
    Public Property BDC_CANCEL() As String
        Get
            Return _BDC_CANCEL
        End Get
        Set(ByVal value As String)
            _BDC_CANCEL = value
        End Set
    End Property

    ''' <summary>
    ''' Uninitialized strings from here down start as Nothing.
    ''' </summary>
    Private _BMC_PINHOUSE As String

    Public Property BMC_PINHOUSE() As String
        Get
            Return _BMC_PINHOUSE
        End Get
        Set(ByVal value As String)
            _BMC_PINHOUSE = value
        End Set
    End Property

    Private _BMC_PTCODE As String

    Public Property BMC_PTCODE() As String
        Get
            Return _BMC_PTCODE
        End Get
        Set(ByVal value As String)
            _BMC_PTCODE = value
        End Set
    End Property

    Private _PTC_SEX As String

    Public Property PTC_SEX() As String
        Get
            Return _PTC_SEX
        End Get
        Set(ByVal value As String)
            _PTC_SEX = value
        End Set
    End Property

    Private _BMC_MODULE As String

    Public Property BMC_MODULE() As String
        Get
            Return _BMC_MODULE
        End Get
        Set(ByVal value As String)
            _BMC_MODULE = value
        End Set
    End Property

    Private _BMC_MCHINE As String

    Public Property BMC_MCHINE() As String
        Get
            Return _BMC_MCHINE
        End Get
        Set(ByVal value As String)
            _BMC_MCHINE = value
        End Set
    End Property
    Private _BMC_OSUSER As String

    Public Property BMC_OSUSER() As String
        Get
            Return _BMC_OSUSER
        End Get
        Set(ByVal value As String)
            _BMC_OSUSER = value
        End Set
    End Property
    Private _BMC_LOADD1 As String

    Public Property BMC_LOADD1() As String
        Get
            Return _BMC_LOADD1
        End Get
        Set(ByVal value As String)
            _BMC_LOADD1 = value
        End Set
    End Property
    Private _BMC_LOADD2 As String

    Public Property BMC_LOADD2() As String
        Get
            Return _BMC_LOADD2
        End Get
        Set(ByVal value As String)
            _BMC_LOADD2 = value
        End Set
    End Property
    ''' <summary>
    ''' Integer that starts at 0 and changes only when a caller assigns it; nothing in this class
    ''' reads it or maps its values to meanings.
    ''' </summary>
    Private _ListDbState As Integer = 0
    Public Property ListDbState() As Integer
        Get
            Return _ListDbState
        End Get
        Set(ByVal value As Integer)
            _ListDbState = value
        End Set
    End Property

    ''' <summary>
    ''' Initialized to 0 and never summed from BDN_AMOUNT or the tax fields.
    ''' </summary>
    Private _BDN_TOTAMOUNT As Decimal = 0
    Public Property BDN_TOTAMOUNT() As Decimal
        Get
            Return _BDN_TOTAMOUNT
        End Get
        Set(ByVal value As Decimal)
            _BDN_TOTAMOUNT = value
        End Set
    End Property

    ''' <summary>
    ''' Line-level counterpart stored apart from BMN_SALETAXCH; neither updates the other.
    ''' </summary>
    Private _BDN_SALETAXCH As Decimal = 0
    Public Property BDN_SALETAXCH() As Decimal
        Get
            Return _BDN_SALETAXCH
        End Get
        Set(ByVal value As Decimal)
            _BDN_SALETAXCH = value
        End Set
    End Property

    Private _BDN_SALETAXCR As Decimal = 0
    Public Property BDN_SALETAXCR() As Decimal
        Get
            Return _BDN_SALETAXCR
        End Get
        Set(ByVal value As Decimal)
            _BDN_SALETAXCR = value
        End Set
    End Property
    ''' <summary>
    ''' String while the related rate and amount fields below are Decimal, so this holds text only.
    ''' </summary>
    Private _BMC_GST As String
    Public Property BMC_GST() As String
        Get
            Return _BMC_GST
        End Get
        Set(ByVal value As String)
            _BMC_GST = value
        End Set
    End Property
    ''' <summary>
    ''' String like BMC_GST; stored as given with no parsing.
    ''' </summary>
    Private _BMC_TaxNet As String
    Public Property BMC_TaxNet() As String
        Get
            Return _BMC_TaxNet
        End Get
        Set(ByVal value As String)
            _BMC_TaxNet = value
        End Set
    End Property
    ''' <summary>
    ''' BMC_sgst, BMC_cgst, their Total and Per fields are six independent Decimals. Setting a rate
    ''' of 9 does not fill in any amount or total.
    ''' </summary>
    Private _BMC_sgst As Decimal = 0
    Public Property BMC_sgst() As Decimal
        Get
            Return _BMC_sgst
        End Get
        Set(ByVal value As Decimal)
            _BMC_sgst = value
        End Set
    End Property
    Private _BMC_cgst As Decimal = 0
    Public Property BMC_cgst() As Decimal
        Get
            Return _BMC_cgst
        End Get
        Set(ByVal value As Decimal)
            _BMC_cgst = value
        End Set
    End Property
    ''' <summary>
    ''' Not accumulated from BMC_sgst; a caller summing several records must add them and assign the
    ''' result.
    ''' </summary>
    Private _BMC_sgstTotal As Decimal = 0
    Public Property BMC_sgstTotal() As Decimal
        Get
            Return _BMC_sgstTotal
        End Get
        Set(ByVal value As Decimal)
            _BMC_sgstTotal = value
        End Set
    End Property
    Private _BMC_cgstTotal As Decimal = 0
    Public Property BMC_cgstTotal() As Decimal
        Get
            Return _BMC_cgstTotal
        End Get
        Set(ByVal value As Decimal)
            _BMC_cgstTotal = value
        End Set
    End Property
    ''' <summary>
    ''' No range check; any Decimal is kept, including negatives.
    ''' </summary>
    Private _BMC_sgstPer As Decimal = 0
    Public Property BMC_sgstPer() As Decimal
        Get
            Return _BMC_sgstPer
        End Get
        Set(ByVal value As Decimal)
            _BMC_sgstPer = value
        End Set
    End Property
    Private _BMC_cgstPer As Decimal = 0
    Public Property BMC_cgstPer() As Decimal
        Get
            Return _BMC_cgstPer
        End Get
        Set(ByVal value As Decimal)
            _BMC_cgstPer = value
        End Set
    End Property
    ''' <summary>
    ''' The four split fields and their four tot counterparts from here on have no initializer, but
    ''' as Decimals they still start at 0.
    ''' </summary>
    Private _BMC_Taxsplit1Ch As Decimal
    Public Property BMC_Taxsplit1Ch() As Decimal
        Get
            Return _BMC_Taxsplit1Ch
        End Get
        Set(ByVal value As Decimal)
            _BMC_Taxsplit1Ch = value
        End Set
    End Property
    Private _BMC_Taxsplit1Cr As Decimal
    Public Property BMC_Taxsplit1Cr() As Decimal
        Get
            Return _BMC_Taxsplit1Cr
        End Get
        Set(ByVal value As Decimal)
            _BMC_Taxsplit1Cr = value
        End Set
    End Property
    Private _BMC_Taxsplit2Ch As Decimal
    Public Property BMC_Taxsplit2Ch() As Decimal
        Get
            Return _BMC_Taxsplit2Ch
        End Get
        Set(ByVal value As Decimal)
            _BMC_Taxsplit2Ch = value
        End Set
    End Property
    Private _BMC_Taxsplit2Cr As Decimal
    Public Property BMC_Taxsplit2Cr() As Decimal
        Get
            Return _BMC_Taxsplit2Cr
        End Get
        Set(ByVal value As Decimal)
            _BMC_Taxsplit2Cr = value
        End Set
    End Property
    ''' <summary>
    ''' Not a sum of BMC_Taxsplit1Ch; the class keeps no collection to total over.
    ''' </summary>
    Private _BMC_totTaxsplit1Ch As Decimal
    Public Property BMC_totTaxsplit1Ch() As Decimal
        Get
            Return _BMC_totTaxsplit1Ch
        End Get
        Set(ByVal value As Decimal)
            _BMC_totTaxsplit1Ch = value
        End Set
    End Property
    Private _BMC_totTaxsplit1Cr As Decimal
    Public Property BMC_totTaxsplit1Cr() As Decimal
        Get
            Return _BMC_totTaxsplit1Cr
        End Get
        Set(ByVal value As Decimal)
            _BMC_totTaxsplit1Cr = value
        End Set
    End Property
    Private _BMC_totTaxsplit2Ch As Decimal
    Public Property BMC_totTaxsplit2Ch() As Decimal
        Get
            Return _BMC_totTaxsplit2Ch
        End Get
        Set(ByVal value As Decimal)
            _BMC_totTaxsplit2Ch = value
        End Set
    End Property
    Private _BMC_totTaxsplit2Cr As Decimal
    Public Property BMC_totTaxsplit2Cr() As Decimal
        Get
            Return _BMC_totTaxsplit2Cr
        End Get
        Set(ByVal value As Decimal)
            _BMC_totTaxsplit2Cr = value
        End Set
    End Property
    ''' <summary>
    ''' Stored apart from TX_CODE; the two may hold different values, since neither setter copies
    ''' into the other.
    ''' </summary>
    Private _ACTTX_CODE As String
    Public Property ACTTX_CODE() As String
        Get
            Return _ACTTX_CODE
        End Get
        Set(ByVal value As String)
            _ACTTX_CODE = value
        End Set
    End Property
    ''' <summary>
    ''' Decimal with default 0; no cess amount field is computed from it.
    ''' </summary>
    Private _Cessper As Decimal
    Public Property Cessper() As Decimal
        Get
            Return _Cessper
        End Get
        Set(ByVal value As Decimal)
            _Cessper = value
        End Set
    End Property

    ''' <summary>
    ''' Starts as Nothing like the other uninitialized strings.
    ''' </summary>
    Private _Vsc_Slno As String
    Public Property Vsc_Slno() As String
        Get
            Return _Vsc_Slno
        End Get
        Set(ByVal value As String)
            _Vsc_Slno = value
        End Set
    End Property
End Class
