''' <summary>
''' Holds one flat record of values that other code fills in and reads back. Each public property
''' only reads or overwrites its own private backing field, with no validation, conversion or
''' calculation. Most values are strings that start as empty text. The payment amounts RFN_CASH,
''' RFN_CHEQUE, RFN_CARD, cheque, card and a few others are Decimal starting at zero, the tax and
''' cess figures are Double starting at 0.0, and the date fields start at Date's default value. No
''' property reads or changes another, so callers may set them in any order and must keep related
''' values consistent themselves.
''' </summary>
Public Class LabRefundDto
    Inherits DTO
    ''' <summary>
    ''' Every String backing field starts as empty text, so a new instance never returns Nothing
    ''' from a getter. That holds only until a caller assigns Nothing, because each setter stores
    ''' exactly what it is given.
    ''' </summary>
    Private _RFC_CACR As String = ""
    ''' <summary>
    ''' Every property in the class follows this pattern: the getter returns the field and the
    ''' setter overwrites it. Nothing is trimmed, upper-cased or length-checked, so any column size
    ''' or format limits must be enforced before assignment.
    ''' </summary>
    Public Property RFC_CACR() As String
        Get
            Return _RFC_CACR
        End Get
        Set(ByVal value As String)
            _RFC_CACR = value
        End Set
    End Property
    ''' <summary>
    ''' RFC_SLNO and BMC_SLNO are separate text fields, and nothing links one to the other.
    ''' </summary>
    Private _RFC_SLNO As String = ""
    Public Property RFC_SLNO() As String
        Get
            Return _RFC_SLNO
        End Get
        Set(ByVal value As String)
            _RFC_SLNO = value
        End Set
    End Property
    Private _BMC_SLNO As String = ""
    Public Property BMC_SLNO() As String
        Get
            Return _BMC_SLNO
        End Get
        Set(ByVal value As String)
            _BMC_SLNO = value
        End Set
    End Property
    ''' <summary>
    ''' RFN_GROAMT, RFN_DISAMT and RFN_NETAMT are plain text, and the class never derives any of
    ''' them from the others. Setting the first two to "500" and "50" leaves RFN_NETAMT as "" until
    ''' it is assigned.
    ''' </summary>
    Private _RFN_GROAMT As String = ""
    Public Property RFN_GROAMT() As String
        Get
            Return _RFN_GROAMT
        End Get
        Set(ByVal value As String)
            _RFN_GROAMT = value
        End Set
    End Property
    Private _RFN_DISAMT As String = ""
    Public Property RFN_DISAMT() As String
        Get
            Return _RFN_DISAMT
        End Get
        Set(ByVal value As String)
            _RFN_DISAMT = value
        End Set
    End Property
    Private _RFN_NETAMT As String = ""
    Public Property RFN_NETAMT() As String
        Get
            Return _RFN_NETAMT
        End Get
        Set(ByVal value As String)
            _RFN_NETAMT = value
        End Set
    End Property
    ''' <summary>
    ''' The value is kept as free text, so no particular year format is imposed or checked here.
    ''' </summary>
    Private _RFC_FINYEAR As String = ""
    Public Property RFC_FINYEAR() As String
        Get
            Return _RFC_FINYEAR
        End Get
        Set(ByVal value As String)
            _RFC_FINYEAR = value
        End Set
    End Property
    ''' <summary>
    ''' RFC_PATIENT, RFC_PTCODE and PTNO are three independent fields. Assigning one never fills the
    ''' others.
    ''' </summary>
    Private _RFC_PATIENT As String = ""
    Public Property RFC_PATIENT() As String
        Get
            Return _RFC_PATIENT
        End Get
        Set(ByVal value As String)
            _RFC_PATIENT = value
        End Set
    End Property
    Private _DMC_SLNO As String = ""
    Public Property DMC_SLNO() As String
        Get
            Return _DMC_SLNO
        End Get
        Set(ByVal value As String)
            _DMC_SLNO = value
        End Set
    End Property
    ''' <summary>
    ''' RC_CODE, US_CODE, OU_CODE, RF_NO and CN_CODE are compared as text wherever they are used, so
    ''' "01" and "1" are different values. Leading zeros survive because nothing converts them to
    ''' numbers.
    ''' </summary>
    Private _RC_CODE As String = ""
    Public Property RC_CODE() As String
        Get
            Return _RC_CODE
        End Get
        Set(ByVal value As String)
            _RC_CODE = value
        End Set
    End Property
    ''' <summary>
    ''' This is text, not a Boolean. Code that tests it has to compare against the exact string
    ''' convention used by whoever sets it.
    ''' </summary>
    Private _RFC_CANCEL As String = ""
    Public Property RFC_CANCEL() As String
        Get
            Return _RFC_CANCEL
        End Get
        Set(ByVal value As String)
            _RFC_CANCEL = value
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
    Private _OU_CODE As String = ""
    Public Property OU_CODE() As String
        Get
            Return _OU_CODE
        End Get
        Set(ByVal value As String)
            _OU_CODE = value
        End Set
    End Property
    Private _RF_NO As String = ""
    Public Property RF_NO() As String
        Get
            Return _RF_NO
        End Get
        Set(ByVal value As String)
            _RF_NO = value
        End Set
    End Property
    ''' <summary>
    ''' New Date yields the structure's default, Date.MinValue at midnight. In Visual Basic,
    ''' comparing a Date to Nothing tests for that same default, so either check detects an
    ''' unassigned value.
    ''' </summary>
    Private _RFD_DATE As New Date
    Public Property RFD_DATE() As Date
        Get
            Return _RFD_DATE
        End Get
        Set(ByVal value As Date)
            _RFD_DATE = value
        End Set
    End Property
    Private _CN_CODE As String = ""
    Public Property CN_CODE() As String
        Get
            Return _CN_CODE
        End Get
        Set(ByVal value As String)
            _CN_CODE = value
        End Set
    End Property

    ''' <summary>
    ''' Like the other flag-style fields, this is stored as whatever text the caller supplies.
    ''' </summary>
    Private _RFC_COLLPRINT As String = ""
    Public Property RFC_COLLPRINT() As String
        Get
            Return _RFC_COLLPRINT
        End Get
        Set(ByVal value As String)
            _RFC_COLLPRINT = value
        End Set
    End Property
    ''' <summary>
    ''' RPN_RTPTPAYABLE, RPN_RTTOTCOPAYMENT and BMN_RTCREDIT hold text, so any arithmetic needs an
    ''' explicit parse. Their default "" makes Decimal.Parse throw FormatException, so callers must
    ''' handle empty text separately.
    ''' </summary>
    Private _RPN_RTPTPAYABLE As String = ""
    Public Property RPN_RTPTPAYABLE() As String
        Get
            Return _RPN_RTPTPAYABLE
        End Get
        Set(ByVal value As String)
            _RPN_RTPTPAYABLE = value
        End Set
    End Property
    Private _RPN_RTTOTCOPAYMENT As String = ""
    Public Property RPN_RTTOTCOPAYMENT() As String
        Get
            Return _RPN_RTTOTCOPAYMENT
        End Get
        Set(ByVal value As String)
            _RPN_RTTOTCOPAYMENT = value
        End Set
    End Property
    Private _BMN_RTCREDIT As String = ""
    Public Property BMN_RTCREDIT() As String
        Get
            Return _BMN_RTCREDIT
        End Get
        Set(ByVal value As String)
            _BMN_RTCREDIT = value
        End Set
    End Property
    ''' <summary>
    ''' RFN_CASH is Decimal, so sums are exact in base ten. For example, 100.10 plus RFN_CHEQUE 0
    ''' plus RFN_CARD 50.25 gives exactly 150.35. No total is computed here; callers add these
    ''' themselves.
    ''' </summary>
    Private _RFN_CASH As Decimal = 0D
    Public Property RFN_CASH() As Decimal
        Get
            Return _RFN_CASH
        End Get
        Set(ByVal value As Decimal)
            _RFN_CASH = value
        End Set
    End Property
    Private _RFN_CHEQUE As Decimal = 0D
    Public Property RFN_CHEQUE() As Decimal
        Get
            Return _RFN_CHEQUE
        End Get
        Set(ByVal value As Decimal)
            _RFN_CHEQUE = value
        End Set
    End Property
    ''' <summary>
    ''' Cheque number stays as text, so leading zeros and non-digit characters are kept exactly as
    ''' entered.
    ''' </summary>
    Private _RFC_CHQNO As String = ""
    Public Property RFC_CHQNO() As String
        Get
            Return _RFC_CHQNO
        End Get
        Set(ByVal value As String)
            _RFC_CHQNO = value
        End Set
    End Property
    ''' <summary>
    ''' Starts at Date.MinValue like the other Date fields, so an unset cheque date is
    ''' indistinguishable from an explicitly assigned default.
    ''' </summary>
    Private _RFD_CHQDATE As New Date
    Public Property RFD_CHQDATE() As Date
        Get
            Return _RFD_CHQDATE
        End Get
        Set(ByVal value As Date)
            _RFD_CHQDATE = value
        End Set
    End Property
    Private _RFC_ACCNO As String = ""
    Public Property RFC_ACCNO() As String
        Get
            Return _RFC_ACCNO
        End Get
        Set(ByVal value As String)
            _RFC_ACCNO = value
        End Set
    End Property
    Private _RFC_BANKNAME As String = ""
    Public Property RFC_BANKNAME() As String
        Get
            Return _RFC_BANKNAME
        End Get
        Set(ByVal value As String)
            _RFC_BANKNAME = value
        End Set
    End Property
    ''' <summary>
    ''' RFN_CARD is the third Decimal payment amount alongside RFN_CASH and RFN_CHEQUE. Nothing here
    ''' checks that the three add up to any other field.
    ''' </summary>
    Private _RFN_CARD As Decimal = 0D
    Public Property RFN_CARD() As Decimal
        Get
            Return _RFN_CARD
        End Get
        Set(ByVal value As Decimal)
            _RFN_CARD = value
        End Set
    End Property
    Private _RFC_CARDNO As String = ""
    Public Property RFC_CARDNO() As String
        Get
            Return _RFC_CARDNO
        End Get
        Set(ByVal value As String)
            _RFC_CARDNO = value
        End Set
    End Property
    Private _RFC_CARDNAME As String = ""
    Public Property RFC_CARDNAME() As String
        Get
            Return _RFC_CARDNAME
        End Get
        Set(ByVal value As String)
            _RFC_CARDNAME = value
        End Set
    End Property
    ''' <summary>
    ''' The whole Date value, including its time part, is stored without truncation.
    ''' </summary>
    Private _RFD_EXPDATE As New Date
    Public Property RFD_EXPDATE() As Date
        Get
            Return _RFD_EXPDATE
        End Get
        Set(ByVal value As Date)
            _RFD_EXPDATE = value
        End Set
    End Property
    Private _RFC_CU_CODE As String = ""
    Public Property RFC_CU_CODE() As String
        Get
            Return _RFC_CU_CODE
        End Get
        Set(ByVal value As String)
            _RFC_CU_CODE = value
        End Set
    End Property
    Private _MH_CODE As String = ""
    Public Property MH_CODE() As String
        Get
            Return _MH_CODE
        End Get
        Set(ByVal value As String)
            _MH_CODE = value
        End Set
    End Property
    ''' <summary>
    ''' RFC_MACHINE and RFC_OSUSER are never filled in automatically. They stay empty unless a
    ''' caller assigns them.
    ''' </summary>
    Private _RFC_MACHINE As String = ""
    Public Property RFC_MACHINE() As String
        Get
            Return _RFC_MACHINE
        End Get
        Set(ByVal value As String)
            _RFC_MACHINE = value
        End Set
    End Property
    Private _RFC_OSUSER As String = ""
    Public Property RFC_OSUSER() As String
        Get
            Return _RFC_OSUSER
        End Get
        Set(ByVal value As String)
            _RFC_OSUSER = value
        End Set
    End Property
    Private _RFC_MODULE As String = ""
    Public Property RFC_MODULE() As String
        Get
            Return _RFC_MODULE
        End Get
        Set(ByVal value As String)
            _RFC_MODULE = value
        End Set
    End Property
    ''' <summary>
    ''' RPN_RTTOTDEDUCT is text like the other RPN_ fields, so the same parse-before-arithmetic rule
    ''' applies.
    ''' </summary>
    Private _RPN_RTTOTDEDUCT As String = ""
    Public Property RPN_RTTOTDEDUCT() As String
        Get
            Return _RPN_RTTOTDEDUCT
        End Get
        Set(ByVal value As String)
            _RPN_RTTOTDEDUCT = value
        End Set
    End Property
    Private _RFC_INHOUSE As String = ""
    Public Property RFC_INHOUSE() As String
        Get
            Return _RFC_INHOUSE
        End Get
        Set(ByVal value As String)
            _RFC_INHOUSE = value
        End Set
    End Property
    Private _RFC_PTCODE As String = ""
    Public Property RFC_PTCODE() As String
        Get
            Return _RFC_PTCODE
        End Get
        Set(ByVal value As String)
            _RFC_PTCODE = value
        End Set
    End Property
    ''' <summary>
    ''' Visual Basic is case-insensitive, so BillCategory in source binds to this member.
    ''' Case-sensitive lookups, such as Type.GetProperty with default binding flags, need the exact
    ''' lower-case name billcategory.
    ''' </summary>
    Private _billcategory As String = ""
    Public Property billcategory() As String
        Get
            Return _billcategory
        End Get
        Set(ByVal value As String)
            _billcategory = value
        End Set
    End Property
    Private _RFC_CONSOLIDATE As String = ""
    Public Property RFC_CONSOLIDATE() As String
        Get
            Return _RFC_CONSOLIDATE
        End Get
        Set(ByVal value As String)
            _RFC_CONSOLIDATE = value
        End Set
    End Property
    ''' <summary>
    ''' PTNO has no prefix like its neighbours, but it behaves the same: independent text with an
    ''' empty default.
    ''' </summary>
    Private _PTNO As String = ""
    Public Property PTNO() As String
        Get
            Return _PTNO
        End Get
        Set(ByVal value As String)
            _PTNO = value
        End Set
    End Property
    Private _RFC_REMARKS As String = ""
    Public Property RFC_REMARKS() As String
        Get
            Return _RFC_REMARKS
        End Get
        Set(ByVal value As String)
            _RFC_REMARKS = value
        End Set
    End Property
    Private _RFC_TYPE As String = ""
    Public Property RFC_TYPE() As String
        Get
            Return _RFC_TYPE
        End Get
        Set(ByVal value As String)
            _RFC_TYPE = value
        End Set
    End Property
    Private _blcode As String = ""
    Public Property blcode() As String
        Get
            Return _blcode
        End Get
        Set(ByVal value As String)
            _blcode = value
        End Set
    End Property
    Private _insslno As String = ""
    Public Property insslno() As String
        Get
            Return _insslno
        End Get
        Set(ByVal value As String)
            _insslno = value
        End Set
    End Property

    ''' <summary>
    ''' vscslno and issettled are text. issettled is not converted to a Boolean, so its meaning
    ''' depends entirely on the string the caller stores.
    ''' </summary>
    Private _vscslno As String = ""
    Public Property vscslno() As String
        Get
            Return _vscslno
        End Get
        Set(ByVal value As String)
            _vscslno = value
        End Set
    End Property
    Private _issettled As String = ""
    Public Property issettled() As String
        Get
            Return _issettled
        End Get
        Set(ByVal value As String)
            _issettled = value
        End Set
    End Property

    ''' <summary>
    ''' This is the only String field here whose default is "0" rather than empty text. Parsing a
    ''' fresh instance's value therefore yields 0 instead of throwing.
    ''' </summary>
    Private _creditLimitAmount As String = "0"
    Public Property creditLimitAmount() As String
        Get
            Return _creditLimitAmount
        End Get
        Set(ByVal value As String)
            _creditLimitAmount = value
        End Set
    End Property

    ''' <summary>
    ''' Bp_Code, Bkc_Code and Bmc_Banktranstype are independent text fields with empty defaults.
    ''' </summary>
    Private _Bp_Code As String = ""
    Public Property Bp_Code() As String
        Get
            Return _Bp_Code
        End Get
        Set(ByVal value As String)
            _Bp_Code = value
        End Set
    End Property

    Private _Bkc_Code As String = ""
    Public Property Bkc_Code() As String
        Get
            Return _Bkc_Code
        End Get
        Set(ByVal value As String)
            _Bkc_Code = value
        End Set
    End Property
    Private _Bmc_Banktranstype As String = ""
    Public Property Bmc_Banktranstype() As String
        Get
            Return _Bmc_Banktranstype
        End Get
        Set(ByVal value As String)
            _Bmc_Banktranstype = value
        End Set
    End Property

    ''' <summary>
    ''' BMC_CNT holds text, so a count stored here must be parsed before any numeric comparison.
    ''' </summary>
    Private _BMC_CNT As String = ""
    Public Property BMC_CNT() As String
        Get
            Return _BMC_CNT
        End Get
        Set(ByVal value As String)
            _BMC_CNT = value
        End Set
    End Property

    Private _PD_CODE As String = ""
    Public Property PD_CODE() As String
        Get
            Return _PD_CODE
        End Get
        Set(ByVal value As String)
            _PD_CODE = value
        End Set
    End Property
    Private _LB_CODE As String = ""
    Public Property LB_CODE() As String
        Get
            Return _LB_CODE
        End Get
        Set(ByVal value As String)
            _LB_CODE = value
        End Set
    End Property
    ''' <summary>
    ''' PDN_RATE, PDN_QTY and RFN_QTY are text. With "12.5" and "2", the expression PDN_RATE &amp;
    ''' PDN_QTY gives "12.52", and so does + between two Strings. They must be parsed to get 25.
    ''' </summary>
    Private _PDN_RATE As String = ""
    Public Property PDN_RATE() As String
        Get
            Return _PDN_RATE
        End Get
        Set(ByVal value As String)
            _PDN_RATE = value
        End Set
    End Property
    Private _PDN_QTY As String = ""
    Public Property PDN_QTY() As String
        Get
            Return _PDN_QTY
        End Get
        Set(ByVal value As String)
            _PDN_QTY = value
        End Set
    End Property

    Private _RFN_QTY As String = ""
    Public Property RFN_QTY() As String
        Get
            Return _RFN_QTY
        End Get
        Set(ByVal value As String)
            _RFN_QTY = value
        End Set
    End Property

    ''' <summary>
    ''' BMN_DISPER is text, and no range is enforced, so any string is accepted as it stands.
    ''' </summary>
    Private _BMN_DISPER As String = ""
    Public Property BMN_DISPER() As String
        Get
            Return _BMN_DISPER
        End Get
        Set(ByVal value As String)
            _BMN_DISPER = value
        End Set
    End Property

    ''' <summary>
    ''' RPC_SCHEME, RPN_RTCOPAYMENT and RPN_RTDEDUCT are all text. The two RPN_ values need parsing
    ''' before arithmetic, just like RPN_RTTOTDEDUCT.
    ''' </summary>
    Private _RPC_SCHEME As String = ""
    Public Property RPC_SCHEME() As String
        Get
            Return _RPC_SCHEME
        End Get
        Set(ByVal value As String)
            _RPC_SCHEME = value
        End Set
    End Property

    Private _RPN_RTCOPAYMENT As String = ""
    Public Property RPN_RTCOPAYMENT() As String
        Get
            Return _RPN_RTCOPAYMENT
        End Get
        Set(ByVal value As String)
            _RPN_RTCOPAYMENT = value
        End Set
    End Property

    Private _RPN_RTDEDUCT As String = ""
    Public Property RPN_RTDEDUCT() As String
        Get
            Return _RPN_RTDEDUCT
        End Get
        Set(ByVal value As String)
            _RPN_RTDEDUCT = value
        End Set
    End Property

    ''' <summary>
    ''' RFC_IPOPPKCODE and RFC_IPOPPACKAGE are stored separately, and neither is checked against the
    ''' other.
    ''' </summary>
    Private _RFC_IPOPPKCODE As String = ""
    Public Property RFC_IPOPPKCODE() As String
        Get
            Return _RFC_IPOPPKCODE
        End Get
        Set(ByVal value As String)
            _RFC_IPOPPKCODE = value
        End Set
    End Property

    Private _RFC_IPOPPACKAGE As String = ""
    Public Property RFC_IPOPPACKAGE() As String
        Get
            Return _RFC_IPOPPACKAGE
        End Get
        Set(ByVal value As String)
            _RFC_IPOPPACKAGE = value
        End Set
    End Property

    ''' <summary>
    ''' discPatient is text with an empty default, and nothing else in the class reads it.
    ''' </summary>
    Private _discPatient As String = ""
    Public Property discPatient() As String
        Get
            Return _discPatient
        End Get
        Set(ByVal value As String)
            _discPatient = value
        End Set
    End Property

    ''' <summary>
    ''' cuuentdiscountamt and prevdiscountamt are Decimal and never compared or subtracted here.
    ''' With 30 and 20 assigned, any difference of 10 has to be computed by the caller.
    ''' </summary>
    Private _cuuentdiscountamt As Decimal = 0D
    Public Property cuuentdiscountamt() As Decimal
        Get
            Return _cuuentdiscountamt
        End Get
        Set(ByVal value As Decimal)
            _cuuentdiscountamt = value
        End Set
    End Property

    Private _prevdiscountamt As Decimal = 0D
    Public Property prevdiscountamt() As Decimal
        Get
            Return _prevdiscountamt
        End Get
        Set(ByVal value As Decimal)
            _prevdiscountamt = value
        End Set
    End Property

    ''' <summary>
    ''' finalptpayable is text while the discount amounts beside it are Decimal. Combining them
    ''' requires converting this value first.
    ''' </summary>
    Private _finalptpayable As String = ""
    Public Property finalptpayable() As String
        Get
            Return _finalptpayable
        End Get
        Set(ByVal value As String)
            _finalptpayable = value
        End Set
    End Property

    Private _bank As String = ""
    Public Property bank() As String
        Get
            Return _bank
        End Get
        Set(ByVal value As String)
            _bank = value
        End Set
    End Property
    ''' <summary>
    ''' cheque and card are separate fields from RFN_CHEQUE and RFN_CARD. Setting one pair leaves
    ''' the other at its own value, 0 by default.
    ''' </summary>
    Private _cheque As Decimal = 0D
    Public Property cheque() As Decimal
        Get
            Return _cheque
        End Get
        Set(ByVal value As Decimal)
            _cheque = value
        End Set
    End Property
    Private _card As Decimal = 0D
    Public Property card() As Decimal
        Get
            Return _card
        End Get
        Set(ByVal value As Decimal)
            _card = value
        End Set
    End Property
    ''' <summary>
    ''' This field has no initializer, but a Decimal field defaults to 0 anyway, so it starts the
    ''' same as the fields initialized with 0D.
    ''' </summary>
    Private _pcollectedcash As Decimal
    Public Property pcollectedcash() As Decimal
        Get
            Return _pcollectedcash
        End Get
        Set(ByVal value As Decimal)
            _pcollectedcash = value
        End Set
    End Property
    ''' <summary>
    ''' ccauthcode is kept as text exactly as supplied.
    ''' </summary>
    Private _ccauthcode As String = ""
    Public Property ccauthcode() As String
        Get
            Return _ccauthcode
        End Get
        Set(ByVal value As String)
            _ccauthcode = value
        End Set
    End Property
    ''' <summary>
    ''' BalanceCashReturn is only stored, never calculated from the payment fields.
    ''' </summary>
    Private _BalanceCashReturn As Decimal = 0D

    Public Property BalanceCashReturn() As Decimal
        Get
            Return _BalanceCashReturn
        End Get

        Set(ByVal value As Decimal)
            _BalanceCashReturn = value
        End Set
    End Property

    Private _bmcName As String = ""
    Public Property bmcName() As String
        Get
            Return _bmcName
        End Get
        Set(ByVal value As String)
            _bmcName = value
        End Set
    End Property

    ''' <summary>
    ''' bmcCardNo and bmcCardName are independent of RFC_CARDNO and RFC_CARDNAME. Filling one pair
    ''' does not copy into the other.
    ''' </summary>
    Private _bmcCardNo As String = ""
    Public Property bmcCardNo() As String
        Get
            Return _bmcCardNo
        End Get
        Set(ByVal value As String)
            _bmcCardNo = value
        End Set
    End Property

    Private _bmcCardName As String = ""
    Public Property bmcCardName() As String
        Get
            Return _bmcCardName
        End Get
        Set(ByVal value As String)
            _bmcCardName = value
        End Set
    End Property

    ''' <summary>
    ''' bmc_cancel and bmc_canceluser are separate from RFC_CANCEL. Nothing keeps these cancel
    ''' values in step.
    ''' </summary>
    Private _bmc_cancel As String = ""
    Public Property bmc_cancel() As String
        Get
            Return _bmc_cancel
        End Get
        Set(ByVal value As String)
            _bmc_cancel = value
        End Set
    End Property

    Private _bmc_canceluser As String = ""
    Public Property bmc_canceluser() As String
        Get
            Return _bmc_canceluser
        End Get
        Set(ByVal value As String)
            _bmc_canceluser = value
        End Set
    End Property
    ''' <summary>
    ''' collectiondate starts at Date.MinValue, so an unassigned collection date reads as that
    ''' default.
    ''' </summary>
    Private _collectiondate As New Date
    Public Property collectiondate() As Date
        Get
            Return _collectiondate
        End Get
        Set(ByVal value As Date)
            _collectiondate = value
        End Set
    End Property
    ''' <summary>
    ''' collectedusercode and collectedcountercode are free text with empty defaults.
    ''' </summary>
    Private _collectedusercode As String = ""
    Public Property collectedusercode() As String
        Get
            Return _collectedusercode
        End Get
        Set(ByVal value As String)
            _collectedusercode = value
        End Set
    End Property
    Private _collectedcountercode As String = ""
    Public Property collectedcountercode() As String
        Get
            Return _collectedcountercode
        End Get
        Set(ByVal value As String)
            _collectedcountercode = value
        End Set
    End Property
    ''' <summary>
    ''' The tax and cess fields from here on are Double, which is binary floating point. For
    ''' example, 0.1 + 0.2 gives 0.30000000000000004. Mixing them with the Decimal payment fields
    ''' needs an explicit conversion such as CDec, and that conversion carries any such residue.
    ''' </summary>
    Private _RFN_TOTTAXMast As Double = 0.0
    Public Property RFN_TOTTAXMast() As Double
        Get
            Return _RFN_TOTTAXMast
        End Get
        Set(ByVal value As Double)
            _RFN_TOTTAXMast = value
        End Set
    End Property

    Private _RFN_TOTTAXCHMast As Double = 0.0
    Public Property RFN_TOTTAXCHMast() As Double
        Get
            Return _RFN_TOTTAXCHMast
        End Get
        Set(ByVal value As Double)
            _RFN_TOTTAXCHMast = value
        End Set
    End Property

    Private _RFN_TOTTAXCRMast As Double = 0.0
    Public Property RFN_TOTTAXCRMast() As Double
        Get
            Return _RFN_TOTTAXCRMast
        End Get
        Set(ByVal value As Double)
            _RFN_TOTTAXCRMast = value
        End Set
    End Property
    ''' <summary>
    ''' RFC_TAXONNET and RFC_TAXCODE are text. Whatever value RFC_TAXONNET holds, the class computes
    ''' no tax from it.
    ''' </summary>
    Private _RFC_TAXONNET As String = ""
    Public Property RFC_TAXONNET() As String
        Get
            Return _RFC_TAXONNET
        End Get
        Set(ByVal value As String)
            _RFC_TAXONNET = value
        End Set
    End Property
    Private _RFC_TAXCODE As String = ""
    Public Property RFC_TAXCODE() As String
        Get
            Return _RFC_TAXCODE
        End Get
        Set(ByVal value As String)
            _RFC_TAXCODE = value
        End Set
    End Property
    ''' <summary>
    ''' RFN_TAXPER accepts any Double, including negative values or values above 100, because there
    ''' is no range check.
    ''' </summary>
    Private _RFN_TAXPER As Double = 0.0
    Public Property RFN_TAXPER() As Double
        Get
            Return _RFN_TAXPER
        End Get
        Set(ByVal value As Double)
            _RFN_TAXPER = value
        End Set
    End Property

    ''' <summary>
    ''' RFN_TOTTAX, RFN_TOTTAXCH and RFN_TOTTAXCR, like their Mast counterparts above, are stored
    ''' independently. Nothing here keeps any sum or ratio among them.
    ''' </summary>
    Private _RFN_TOTTAX As Double = 0.0
    Public Property RFN_TOTTAX() As Double
        Get
            Return _RFN_TOTTAX
        End Get
        Set(ByVal value As Double)
            _RFN_TOTTAX = value
        End Set
    End Property

    Private _RFN_TOTTAXCH As Double = 0.0
    Public Property RFN_TOTTAXCH() As Double
        Get
            Return _RFN_TOTTAXCH
        End Get
        Set(ByVal value As Double)
            _RFN_TOTTAXCH = value
        End Set
    End Property

    Private _RFN_TOTTAXCR As Double = 0.0
    Public Property RFN_TOTTAXCR() As Double
        Get
            Return _RFN_TOTTAXCR
        End Get
        Set(ByVal value As Double)
            _RFN_TOTTAXCR = value
        End Set
    End Property

    ''' <summary>
    ''' The split values are not derived from RFN_TAXSPLITPER. With RFN_TOTTAX at 18 and
    ''' RFN_TAXSPLITPER at 50, RFN_TAXSPLIT1 and RFN_TAXSPLIT2 still read 0.0 until assigned.
    ''' </summary>
    Private _RFN_TAXSPLITPER As Double = 0.0
    Public Property RFN_TAXSPLITPER() As Double
        Get
            Return _RFN_TAXSPLITPER
        End Get
        Set(ByVal value As Double)
            _RFN_TAXSPLITPER = value
        End Set
    End Property

    Private _RFN_TAXSPLIT1 As Double = 0.0
    Public Property RFN_TAXSPLIT1() As Double
        Get
            Return _RFN_TAXSPLIT1
        End Get
        Set(ByVal value As Double)
            _RFN_TAXSPLIT1 = value
        End Set
    End Property

    Private _RFN_TAXSPLIT2 As Double = 0.0
    Public Property RFN_TAXSPLIT2() As Double
        Get
            Return _RFN_TAXSPLIT2
        End Get
        Set(ByVal value As Double)
            _RFN_TAXSPLIT2 = value
        End Set
    End Property

    ''' <summary>
    ''' The CH and CR split fields follow the same rule: each holds only what a caller assigns.
    ''' </summary>
    Private _RFN_TAXSPLIT1CH As Double = 0.0
    Public Property RFN_TAXSPLIT1CH() As Double
        Get
            Return _RFN_TAXSPLIT1CH
        End Get
        Set(ByVal value As Double)
            _RFN_TAXSPLIT1CH = value
        End Set
    End Property

    Private _RFN_TAXSPLIT2CH As Double = 0.0
    Public Property RFN_TAXSPLIT2CH() As Double
        Get
            Return _RFN_TAXSPLIT2CH
        End Get
        Set(ByVal value As Double)
            _RFN_TAXSPLIT2CH = value
        End Set
    End Property
    Private _RFN_TAXSPLIT1CR As Double = 0.0
    Public Property RFN_TAXSPLIT1CR() As Double
        Get
            Return _RFN_TAXSPLIT1CR
        End Get
        Set(ByVal value As Double)
            _RFN_TAXSPLIT1CR = value
        End Set
    End Property
    Private _RFN_TAXSPLIT2CR As Double = 0.0
    Public Property RFN_TAXSPLIT2CR() As Double
        Get
            Return _RFN_TAXSPLIT2CR
        End Get
        Set(ByVal value As Double)
            _RFN_TAXSPLIT2CR = value
        End Set
    End Property

    ''' <summary>
    ''' The cess fields mirror the tax fields, with Mast, ch and cr variants, each stored
    ''' independently with a 0.0 default.
    ''' </summary>
    Private _Rfn_Totcessmast As Double = 0.0
    Public Property Rfn_Totcessmast() As Double
        Get
            Return _Rfn_Totcessmast
        End Get
        Set(ByVal value As Double)
            _Rfn_Totcessmast = value
        End Set
    End Property

    Private _Rfn_Totcesschmast As Double = 0.0
    Public Property Rfn_Totcesschmast() As Double
        Get
            Return _Rfn_Totcesschmast
        End Get
        Set(ByVal value As Double)
            _Rfn_Totcesschmast = value
        End Set
    End Property

    Private _Rfn_Totcesscrmast As Double = 0.0
    Public Property Rfn_Totcesscrmast() As Double
        Get
            Return _Rfn_Totcesscrmast
        End Get
        Set(ByVal value As Double)
            _Rfn_Totcesscrmast = value
        End Set
    End Property

    ''' <summary>
    ''' Rfn_Cessper has no range check and is not used here to compute Rfn_Totcess or its variants.
    ''' </summary>
    Private _Rfn_Cessper As Double = 0.0
    Public Property Rfn_Cessper() As Double
        Get
            Return _Rfn_Cessper
        End Get
        Set(ByVal value As Double)
            _Rfn_Cessper = value
        End Set
    End Property


    ''' <summary>
    ''' Rfn_Totcess, Rfn_Totcessch and Rfn_Totcesscr are plain stored Doubles, and nothing here
    ''' relates them to each other.
    ''' </summary>
    Private _Rfn_Totcess As Double = 0.0
    Public Property Rfn_Totcess() As Double
        Get
            Return _Rfn_Totcess
        End Get
        Set(ByVal value As Double)
            _Rfn_Totcess = value
        End Set
    End Property

    Private _Rfn_Totcessch As Double = 0.0
    Public Property Rfn_Totcessch() As Double
        Get
            Return _Rfn_Totcessch
        End Get
        Set(ByVal value As Double)
            _Rfn_Totcessch = value
        End Set
    End Property

    Private _Rfn_Totcesscr As Double = 0.0
    Public Property Rfn_Totcesscr() As Double
        Get
            Return _Rfn_Totcesscr
        End Get
        Set(ByVal value As Double)
            _Rfn_Totcesscr = value
        End Set
    End Property

    ''' <summary>
    ''' Sw_Code is independent text with an empty default, like the other code fields.
    ''' </summary>
    Private _Sw_Code As String = ""
    Public Property Sw_Code() As String
        Get
            Return _Sw_Code
        End Get
        Set(ByVal value As String)
            _Sw_Code = value
        End Set
    End Property


End Class
