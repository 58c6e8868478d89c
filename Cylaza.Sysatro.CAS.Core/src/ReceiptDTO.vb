''' <summary>
''' Holds one receipt's values as private backing fields, each exposed through a read/write property
''' that stores and returns its value with no checks, conversion or side effects. The parameterless
''' constructor runs first and sets most String members to "" and most Decimal members to 0, so a
''' fresh instance mostly shows empty values rather than Nothing. No member reads another. Totals,
''' tax splits, payment parts, flag pairs and similar-looking identifiers therefore stay consistent
''' only if the code that fills the object keeps them so. It inherits DTO, and no base member is
''' used here.
''' </summary>
Public Class ReceiptDTO
    Inherits DTO
    ''' <summary>
    ''' The constructor never assigns this field, so it keeps the DateTime default,
    ''' DateTime.MinValue (1 January of year 1), until a caller sets Rpd_Date. The same holds for
    ''' every DateTime field in this class.
    ''' </summary>
    Private _Rpd_Date As DateTime
    ''' <summary>
    ''' This field and the other String fields below start as Nothing at the field level. The
    ''' constructor replaces them with "" before any outside code can read them.
    ''' </summary>
    Private _Rpc_SlNo As String
    Private _Rpc_Cacr As String
    Private _Rpc_Ent As String
    Private _Cn_Code As String
    Private _Pt_No As String
    Private _Ptc_Name As String
    ''' <summary>
    ''' This is a String, unlike the Decimal Rpn_ fields around it, so any arithmetic needs a parse
    ''' by the caller. The constructor's "" makes Decimal.Parse throw FormatException, so a TryParse
    ''' or an empty check is needed first.
    ''' </summary>
    Private _RPN_QTY As String
    Private _Cu_Code As String
    ''' <summary>
    ''' This is the first of the Decimal fields. Decimal keeps base-10 digits exactly, so adding 0.1
    ''' ten times gives exactly 1.0, whereas Double would drift slightly.
    ''' </summary>
    Private _Rpn_GroAmt As Decimal
    Private _Rpn_DisAmt As Decimal
    ''' <summary>
    ''' Nothing here computes this from _Rpn_GroAmt and _Rpn_DisAmt. Setting Rpn_GroAmt to 100 and
    ''' Rpn_DisAmt to 10 leaves Rpn_NetAmt at 0 until it is set itself.
    ''' </summary>
    Private _Rpn_NetAmt As Decimal
    Private _Rpn_Refund As Decimal
    Private _Rpn_Collected As Decimal
    Private _Rpn_AdjPaid As Decimal
    Private _Rpn_AdjReceived As Decimal
    ''' <summary>
    ''' The type allows any Decimal, so nothing limits it to 0 through 100. A value of 150 or -5 is
    ''' kept as given.
    ''' </summary>
    Private _Rpn_DisPerc As Decimal
    ''' <summary>
    ''' This and _Rpn_OutStand accept negative numbers; no sign is enforced anywhere in the class.
    ''' </summary>
    Private _Rpn_Balance As Decimal
    Private _Rpn_OutStand As Decimal
    Private _Us_Code As String
    Private _Rpc_Cancel As String
    Private _Bl_Code As String
    Private _Do_Code As String
    Private _Rpc_Patient As String
    Private _Rpc_FinYear As String
    Private _Rpc_Type As String
    Private _Rpc_CollPrint As String
    Private _Rpc_CashType As String
    Private _Rpc_Name As String
    Private _Rpc_AccNo As String
    ''' <summary>
    ''' This field is not touched by the constructor either. It reads DateTime.MinValue on a new
    ''' instance, even though the neighbouring Rpc_ strings read "".
    ''' </summary>
    Private _Rpd_ChqDate As DateTime
    ''' <summary>
    ''' This is stored apart from _rp_no, declared further down. Writing one never changes the
    ''' other.
    ''' </summary>
    Private _Rpc_No As String
    ''' <summary>
    ''' This is kept separately from _vsclno. The two are never synchronised by this class.
    ''' </summary>
    Private _Vsc_SlNo As String
    Private _Sa_Code As String
    Private _Ins_SlNo As String
    Private _Sc_Code As String
    ''' <summary>
    ''' This is a Decimal, while _Rpn_Deduct and _Rpn_DeductPer further down are Strings. Reading
    ''' them together needs a conversion on the String side.
    ''' </summary>
    Private _Rpn_TotDeduct As Decimal
    Private _Rpn_TotCoPayment As Decimal
    Private _Rpn_PtPayable As Decimal
    Private _Rpn_Credit As Decimal
    ''' <summary>
    ''' _Rpn_Cash, _Rpn_Cheque, _Rpn_Card and _Rpn_Credit are independent. Nothing here adds them up
    ''' or compares the sum with _Rpn_Collected or _Rpn_NetAmt.
    ''' </summary>
    Private _Rpn_Cash As Decimal
    Private _Rpn_Cheque As Decimal
    Private _Rpn_Card As Decimal
    Private _Rpc_EmpCode As String
    Private _Cmt_Code As String
    Private _Rpc_CardNo As String
    Private _Rpc_CardName As String
    ''' <summary>
    ''' This stays at DateTime.MinValue until set, like the other dates.
    ''' </summary>
    Private _Rpd_ExpiryDate As DateTime
    Private _Mh_Code As String
    Private _Rpc_Machine As String
    Private _Rpc_OsUser As String
    Private _Rpc_Module As String
    Private _Rpc_InHouse As String
    Private _Rpc_OpdCode As String
    Private _Rpc_CardAppCode As String
    Private _Rpc_CcAuthCode As String
    ''' <summary>
    ''' This is separate from _Rpn_Cash and _Rpn_Collected. Setting any one of the three leaves the
    ''' others unchanged.
    ''' </summary>
    Private _Rpn_CollectedCash As Decimal
    Private _Rpn_BalanceCashReturn As Decimal
    Private _Rpc_CanRemark As String
    Private _Rpc_userRemark As String
    ''' <summary>
    ''' This is a second Decimal alongside _Rpn_Card. The two are never kept equal by this class.
    ''' </summary>
    Private _CardAmt As Decimal
    Private _Rpc_Coperbasedon As String
    Private _Rpc_MaxLmtbasedon As String
    Private _Rpc_Cnt As String
    Private _Pd_Code As String
    Private _Rpc_Scheme As String
    ''' <summary>
    ''' Four String fields, this one through _Rpn_CopaymentPer, hold text even though Decimal fields
    ''' with similar names (_Rpn_TotDeduct, _Rpn_TotCoPayment) exist. Callers must parse them and
    ''' handle the starting "".
    ''' </summary>
    Private _Rpn_DeductPer As String
    Private _Rpn_Deduct As String
    Private _Rpn_Copayment As String
    Private _Rpn_CopaymentPer As String
    Private _Dc_Code As String
    ''' <summary>
    ''' This is the only Integer field. The constructor sets it to 0, which matches the type default
    ''' anyway.
    ''' </summary>
    Private _slno As Integer
    Private _Rpc_Code As String
    Private _Rpc_PtCode As String
    Private _Da_Code As String
    Private _firstname As String
    Private _middlename As String
    Private _lastname As String
    Private _sessioncode As String
    Private _tokenno As String
    ''' <summary>
    ''' This is independent of _Rpc_SlNo declared near the top. Each keeps whatever was last
    ''' assigned to it.
    ''' </summary>
    Private _rpcslno As String
    Private _vsclno As String
    ''' <summary>
    ''' This is a separate store from _Rpc_No. A caller that fills only one of them leaves the other
    ''' at "".
    ''' </summary>
    Private _rp_no As String
    Private _roomcode As String
    ''' <summary>
    ''' _IsEdited, _IsRemoved and _IsSaved are skipped by the constructor, so they read False from
    ''' the Boolean default. They are unrelated to the String fields _Edited, _Removed and _Saved
    ''' below.
    ''' </summary>
    Private _IsEdited As Boolean
    Private _IsRemoved As Boolean
    Private _IsSaved As Boolean
    ''' <summary>
    ''' This is the one String field the constructor does not set, so it stays Nothing. Calling
    ''' .Trim or .Length on Emergency without a null check throws NullReferenceException.
    ''' </summary>
    Private _emergency As String
    ''' <summary>
    ''' The constructor sets this to True, which makes it the only Boolean that starts True on a new
    ''' instance.
    ''' </summary>
    Private _IsDoctor As Boolean
    ''' <summary>
    ''' This and _Rpn_Actual are not listed in the constructor. They still read 0 because that is
    ''' the Decimal default.
    ''' </summary>
    Private _Rpn_Rate As Decimal
    Private _Rpn_Actual As Decimal
    Private _PUN_SLNO As String
    Private _mem_SLNO As String
    Private _APBK_BKSLNO As String
    Private _IsPortalRegistration As String
    Private _Portalpackage As String
    ''' <summary>
    ''' _VSD_APPTIME and _VSD_TOAPPTIME are not compared, so the second may hold an earlier time
    ''' than the first.
    ''' </summary>
    Private _VSD_APPTIME As DateTime
    Private _VSD_TOAPPTIME As DateTime
    Private _BookDate As DateTime
    Private _DefOutlet As String
    Private _DefDoctor As String
    Private _PackageCode As String
    Private _RefDoctor As String
    Private _RefDoctorcode As String
    Private _RPD_COLLDATE As DateTime
    Private _RPC_COLLUSCODE As String
    Private _RPC_COLLCNCODE As String
    Private _PC_CODE As String
    ''' <summary>
    ''' _INS_OPCOPAYPER, _INS_IPCOPAYPER and _INC_EXCLUDELIMIT are Strings that start as "". Any
    ''' numeric use needs parsing by the caller.
    ''' </summary>
    Private _INS_OPCOPAYPER As String
    Private _INS_IPCOPAYPER As String
    Private _INC_EXCLUDELIMIT As String
    ''' <summary>
    ''' _Saved, _Removed and _Edited are String counterparts that start as "". They never change
    ''' when IsSaved, IsRemoved or IsEdited change.
    ''' </summary>
    Private _Saved As String
    Private _Removed As String
    Private _Edited As String
    ''' <summary>
    ''' This is stored apart from _Rpn_Credit. Both start at 0 and move only when each is set.
    ''' </summary>
    Private _Rpn_Actcredit As Decimal
    Private _Rpc_Banktranstype As String
    Private _Bp_Code As String
    Private _Bkc_Code As String
    Private _Sw_Code As String
    Private _Rpc_Staffcredit As String
    Private _Rpc_Custapprovalno As String
    ''' <summary>
    ''' This date has no link to _Rpc_Custapprovalno. A number can be present while this still reads
    ''' DateTime.MinValue.
    ''' </summary>
    Private _Rpd_Custapprovaldt As DateTime
    ''' <summary>
    ''' The constructor sets this to "N", which makes it the only String that starts non-empty.
    ''' </summary>
    Private _VstFeeFlag As String
    Private _Rpc_Taxonnet As String
    Private _Rpc_Taxcode As String
    ''' <summary>
    ''' No tax field is derived from the others. With Rpn_Taxper at 5 and Rpn_NetAmt at 100,
    ''' Rpn_Tottax still reads 0 until it is assigned.
    ''' </summary>
    Private _Rpn_Taxper As Decimal
    Private _Rpn_Taxsplitper As Decimal
    Private _Rpn_Tottax As Decimal
    Private _Rpn_Tottaxcr As Decimal
    Private _Rpn_Tottaxch As Decimal
    ''' <summary>
    ''' _Rpn_Taxsplit1 plus _Rpn_Taxsplit2 is not checked against _Rpn_Tottax. The same goes for the
    ''' ch and cr variants against _Rpn_Tottaxch and _Rpn_Tottaxcr.
    ''' </summary>
    Private _Rpn_Taxsplit1 As Decimal
    Private _Rpn_Taxsplit2 As Decimal
    Private _Rpn_Taxsplit1ch As Decimal
    Private _Rpn_Taxsplit2ch As Decimal
    Private _Rpn_Taxsplit1cr As Decimal
    Private _Rpn_Taxsplit2cr As Decimal
    ''' <summary>
    ''' The constructor sets this to False explicitly, which is the same as the type default.
    ''' </summary>
    Private _bIsAddedFeeEdit As Boolean
    Private _KioskPtNo As String
    Private _SignatureFileName As String
    ''' <summary>
    ''' This flag is independent of _SignatureFileName. It can be True while the file name is still
    ''' "".
    ''' </summary>
    Private _IsSigned As Boolean
    Private _Advance As Decimal
    Private _Applog_Remark As String
    Private _BillnoPrefix As String
    Private _Opc_Key As String
    ''' <summary>
    ''' This is separate from _Sw_Code and _Bkc_Code. Setting it leaves both of them unchanged.
    ''' </summary>
    Private _Rpc_swbkcode As String

    ''' <summary>
    ''' The base DTO constructor runs before these lines, because VB inserts an implicit
    ''' MyBase.New() call. The assignments go through the public properties rather than the fields.
    ''' With the current pass-through setters the effect is the same, but any logic placed in a
    ''' setter also runs during construction.
    ''' </summary>
    Public Sub New()
        ' The String properties are set to "" so that callers can concatenate or compare them
        ' without first checking for Nothing.
        Rpc_SlNo = ""
        Rpc_Cacr = ""
        Rpc_Ent = ""
        Cn_Code = ""
        Pt_No = ""
        Ptc_Name = ""
        RPN_QTY = ""
        Cu_Code = ""
        ' The Decimal properties are set to 0 one by one, although 0 is already their default.
        ' Rpn_Rate and Rpn_Actual are left out and read 0 all the same.
        Rpn_GroAmt = 0
        Rpn_DisAmt = 0
        Rpn_NetAmt = 0
        Rpn_Refund = 0
        Rpn_Collected = 0
        Rpn_AdjPaid = 0
        Rpn_AdjReceived = 0
        Rpn_DisPerc = 0
        Rpn_Balance = 0
        Rpn_OutStand = 0
        Us_Code = ""
        Rpc_Cancel = ""
        Bl_Code = ""
        Do_Code = ""
        Rpc_Patient = ""
        Rpc_FinYear = ""
        Rpc_Type = ""
        Rpc_CollPrint = ""
        Rpc_CashType = ""
        Rpc_Name = ""
        Rpc_AccNo = ""
        Rpc_No = ""
        Vsc_SlNo = ""
        Sa_Code = ""
        Ins_SlNo = ""
        Sc_Code = ""
        Rpn_TotDeduct = 0
        Rpn_TotCoPayment = 0
        Rpn_PtPayable = 0
        Rpn_Credit = 0
        Rpn_Cash = 0
        Rpn_Cheque = 0
        Rpn_Card = 0
        Rpc_EmpCode = ""
        Cmt_Code = ""
        Rpc_CardNo = ""
        Rpc_CardName = ""
        Mh_Code = ""
        Rpc_Machine = ""
        Rpc_OsUser = ""
        Rpc_Module = ""
        Rpc_InHouse = ""
        Rpc_OpdCode = ""
        Rpc_CardAppCode = ""
        Rpc_CcAuthCode = ""
        Rpn_CollectedCash = 0
        Rpn_BalanceCashReturn = 0
        Rpc_CanRemark = ""
        Rpc_userRemark = ""
        CardAmt = 0
        Rpc_Coperbasedon = ""
        Rpc_MaxLmtbasedon = ""
        Rpc_Cnt = ""
        Pd_Code = ""
        Rpc_Scheme = ""
        Rpn_DeductPer = ""
        Rpn_Deduct = ""
        Rpn_Copayment = ""
        Rpn_CopaymentPer = ""
        Dc_Code = ""
        ' This is an Integer, so it takes 0 rather than "" like the surrounding identifiers.
        slno = 0
        Rpc_Code = ""
        Rpc_PtCode = ""
        Da_Code = ""
        firstname = ""
        middlename = ""
        lastname = ""
        sessioncode = ""
        tokenno = ""
        rpcslno = ""
        vsclno = ""
        rp_no = ""
        roomcode = ""
        ' Unlike every other Boolean here, a new instance reports True. Code that means a
        ' non-doctor receipt must set False itself.
        IsDoctor = True
        PUN_SLNO = ""
        mem_SLNO = ""
        APBK_BKSLNO = ""
        IsPortalRegistration = ""
        Portalpackage = ""
        DefOutlet = ""
        DefDoctor = ""
        PackageCode = ""
        RefDoctor = ""
        RefDoctorcode = ""
        RPC_COLLUSCODE = ""
        RPC_COLLCNCODE = ""
        PC_CODE = ""
        INS_OPCOPAYPER = ""
        INS_IPCOPAYPER = ""
        INC_EXCLUDELIMIT = ""
        Saved = ""
        Removed = ""
        Edited = ""
        Rpn_Actcredit = 0
        Rpc_Banktranstype = ""
        Bp_Code = ""
        Bkc_Code = ""
        Sw_Code = ""
        Rpc_Staffcredit = ""
        Rpc_Custapprovalno = ""
        ' This starts at "N" rather than "". A check for an empty VstFeeFlag is therefore never
        ' true on an untouched instance.
        VstFeeFlag = "N"
        Rpc_Taxonnet = ""
        Rpc_Taxcode = ""
        Rpn_Taxper = 0
        Rpn_Taxsplitper = 0
        Rpn_Tottax = 0
        Rpn_Tottaxcr = 0
        Rpn_Tottaxch = 0
        Rpn_Taxsplit1 = 0
        Rpn_Taxsplit2 = 0
        Rpn_Taxsplit1ch = 0
        Rpn_Taxsplit2ch = 0
        Rpn_Taxsplit1cr = 0
        Rpn_Taxsplit2cr = 0
        ' This is an explicit False that matches the Boolean default. IsEdited, IsRemoved and
        ' IsSaved get the same value without being listed.
        bIsAddedFeeEdit = False
        KioskPtNo = ""
        SignatureFileName = ""
        IsSigned = False
        Advance = 0
        Applog_Remark = ""
        BillnoPrefix = ""
        Opc_Key = ""
        ' After this line, the members still at type defaults are the eight DateTime properties,
        ' the three Is* flags, Rpn_Rate, Rpn_Actual and Emergency, which is Nothing.
        Rpc_swbkcode = ""
    End Sub

    ''' <summary>
    ''' DateTime is a value type, so the getter hands back a copy. Assigning Nothing in VB stores
    ''' DateTime.MinValue, not a null.
    ''' </summary>
    Public Property Rpd_Date() As DateTime
        Get
            Return _Rpd_Date
        End Get
        Set(ByVal Value As DateTime)
            _Rpd_Date = Value
        End Set
    End Property

    ''' <summary>
    ''' There is no trimming or null check. Assigning Nothing here makes the getter return Nothing
    ''' instead of the constructor's "", and the same applies to every String property in the class.
    ''' </summary>
    Public Property Rpc_SlNo() As String
        Get
            Return _Rpc_SlNo
        End Get
        Set(ByVal Value As String)
            _Rpc_SlNo = Value
        End Set
    End Property

    Public Property Rpc_Cacr() As String
        Get
            Return _Rpc_Cacr
        End Get
        Set(ByVal Value As String)
            _Rpc_Cacr = Value
        End Set
    End Property

    Public Property Rpc_Ent() As String
        Get
            Return _Rpc_Ent
        End Get
        Set(ByVal Value As String)
            _Rpc_Ent = Value
        End Set
    End Property

    Public Property Cn_Code() As String
        Get
            Return _Cn_Code
        End Get
        Set(ByVal Value As String)
            _Cn_Code = Value
        End Set
    End Property

    Public Property Pt_No() As String
        Get
            Return _Pt_No
        End Get
        Set(ByVal Value As String)
            _Pt_No = Value
        End Set
    End Property

    Public Property Ptc_Name() As String
        Get
            Return _Ptc_Name
        End Get
        Set(ByVal Value As String)
            _Ptc_Name = Value
        End Set
    End Property

    ''' <summary>
    ''' This accepts any text, including non-numeric strings. Validation of a quantity, if needed,
    ''' happens outside this class.
    ''' </summary>
    Public Property RPN_QTY() As String
        Get
            Return _RPN_QTY
        End Get
        Set(ByVal Value As String)
            _RPN_QTY = Value
        End Set
    End Property

    Public Property Cu_Code() As String
        Get
            Return _Cu_Code
        End Get
        Set(ByVal Value As String)
            _Cu_Code = Value
        End Set
    End Property

    ''' <summary>
    ''' Setting this does not touch Rpn_DisAmt, Rpn_DisPerc or Rpn_NetAmt. With Rpn_GroAmt at 200
    ''' and Rpn_DisPerc at 10, Rpn_DisAmt still reads 0 until it is set too.
    ''' </summary>
    Public Property Rpn_GroAmt() As Decimal
        Get
            Return _Rpn_GroAmt
        End Get
        Set(ByVal Value As Decimal)
            _Rpn_GroAmt = Value
        End Set
    End Property

    Public Property Rpn_DisAmt() As Decimal
        Get
            Return _Rpn_DisAmt
        End Get
        Set(ByVal Value As Decimal)
            _Rpn_DisAmt = Value
        End Set
    End Property

    ''' <summary>
    ''' This getter returns only what was stored. It does not compute Rpn_GroAmt minus Rpn_DisAmt.
    ''' </summary>
    Public Property Rpn_NetAmt() As Decimal
        Get
            Return _Rpn_NetAmt
        End Get
        Set(ByVal Value As Decimal)
            _Rpn_NetAmt = Value
        End Set
    End Property

    Public Property Rpn_Refund() As Decimal
        Get
            Return _Rpn_Refund
        End Get
        Set(ByVal Value As Decimal)
            _Rpn_Refund = Value
        End Set
    End Property

    Public Property Rpn_Collected() As Decimal
        Get
            Return _Rpn_Collected
        End Get
        Set(ByVal Value As Decimal)
            _Rpn_Collected = Value
        End Set
    End Property

    Public Property Rpn_AdjPaid() As Decimal
        Get
            Return _Rpn_AdjPaid
        End Get
        Set(ByVal Value As Decimal)
            _Rpn_AdjPaid = Value
        End Set
    End Property

    Public Property Rpn_AdjReceived() As Decimal
        Get
            Return _Rpn_AdjReceived
        End Get
        Set(ByVal Value As Decimal)
            _Rpn_AdjReceived = Value
        End Set
    End Property

    ''' <summary>
    ''' There is no range check, so the percentage is whatever the caller supplied.
    ''' </summary>
    Public Property Rpn_DisPerc() As Decimal
        Get
            Return _Rpn_DisPerc
        End Get
        Set(ByVal Value As Decimal)
            _Rpn_DisPerc = Value
        End Set
    End Property

    ''' <summary>
    ''' Negative values pass through unchanged, both here and in Rpn_OutStand.
    ''' </summary>
    Public Property Rpn_Balance() As Decimal
        Get
            Return _Rpn_Balance
        End Get
        Set(ByVal Value As Decimal)
            _Rpn_Balance = Value
        End Set
    End Property

    Public Property Rpn_OutStand() As Decimal
        Get
            Return _Rpn_OutStand
        End Get
        Set(ByVal Value As Decimal)
            _Rpn_OutStand = Value
        End Set
    End Property

    Public Property Us_Code() As String
        Get
            Return _Us_Code
        End Get
        Set(ByVal Value As String)
            _Us_Code = Value
        End Set
    End Property

    Public Property Rpc_Cancel() As String
        Get
            Return _Rpc_Cancel
        End Get
        Set(ByVal Value As String)
            _Rpc_Cancel = Value
        End Set
    End Property

    Public Property Bl_Code() As String
        Get
            Return _Bl_Code
        End Get
        Set(ByVal Value As String)
            _Bl_Code = Value
        End Set
    End Property

    Public Property Do_Code() As String
        Get
            Return _Do_Code
        End Get
        Set(ByVal Value As String)
            _Do_Code = Value
        End Set
    End Property

    Public Property Rpc_Patient() As String
        Get
            Return _Rpc_Patient
        End Get
        Set(ByVal Value As String)
            _Rpc_Patient = Value
        End Set
    End Property

    Public Property Rpc_FinYear() As String
        Get
            Return _Rpc_FinYear
        End Get
        Set(ByVal Value As String)
            _Rpc_FinYear = Value
        End Set
    End Property

    Public Property Rpc_Type() As String
        Get
            Return _Rpc_Type
        End Get
        Set(ByVal Value As String)
            _Rpc_Type = Value
        End Set
    End Property

    Public Property Rpc_CollPrint() As String
        Get
            Return _Rpc_CollPrint
        End Get
        Set(ByVal Value As String)
            _Rpc_CollPrint = Value
        End Set
    End Property

    Public Property Rpc_CashType() As String
        Get
            Return _Rpc_CashType
        End Get
        Set(ByVal Value As String)
            _Rpc_CashType = Value
        End Set
    End Property

    Public Property Rpc_Name() As String
        Get
            Return _Rpc_Name
        End Get
        Set(ByVal Value As String)
            _Rpc_Name = Value
        End Set
    End Property

    Public Property Rpc_AccNo() As String
        Get
            Return _Rpc_AccNo
        End Get
        Set(ByVal Value As String)
            _Rpc_AccNo = Value
        End Set
    End Property

    ''' <summary>
    ''' This reads DateTime.MinValue until assigned. Code that formats it without a check shows year
    ''' 1.
    ''' </summary>
    Public Property Rpd_ChqDate() As DateTime
        Get
            Return _Rpd_ChqDate
        End Get
        Set(ByVal Value As DateTime)
            _Rpd_ChqDate = Value
        End Set
    End Property

    ''' <summary>
    ''' This is independent of rp_no. Both start as "" and change only through their own setters.
    ''' </summary>
    Public Property Rpc_No() As String
        Get
            Return _Rpc_No
        End Get
        Set(ByVal Value As String)
            _Rpc_No = Value
        End Set
    End Property

    Public Property Vsc_SlNo() As String
        Get
            Return _Vsc_SlNo
        End Get
        Set(ByVal Value As String)
            _Vsc_SlNo = Value
        End Set
    End Property

    Public Property Sa_Code() As String
        Get
            Return _Sa_Code
        End Get
        Set(ByVal Value As String)
            _Sa_Code = Value
        End Set
    End Property

    Public Property Ins_SlNo() As String
        Get
            Return _Ins_SlNo
        End Get
        Set(ByVal Value As String)
            _Ins_SlNo = Value
        End Set
    End Property

    Public Property Sc_Code() As String
        Get
            Return _Sc_Code
        End Get
        Set(ByVal Value As String)
            _Sc_Code = Value
        End Set
    End Property

    ''' <summary>
    ''' This Decimal sits beside the String Rpn_Deduct and Rpn_DeductPer. No property converts
    ''' between them.
    ''' </summary>
    Public Property Rpn_TotDeduct() As Decimal
        Get
            Return _Rpn_TotDeduct
        End Get
        Set(ByVal Value As Decimal)
            _Rpn_TotDeduct = Value
        End Set
    End Property

    Public Property Rpn_TotCoPayment() As Decimal
        Get
            Return _Rpn_TotCoPayment
        End Get
        Set(ByVal Value As Decimal)
            _Rpn_TotCoPayment = Value
        End Set
    End Property

    ''' <summary>
    ''' This is a stored value only. No getter here derives it from Rpn_NetAmt, Rpn_TotDeduct or
    ''' Rpn_TotCoPayment.
    ''' </summary>
    Public Property Rpn_PtPayable() As Decimal
        Get
            Return _Rpn_PtPayable
        End Get
        Set(ByVal Value As Decimal)
            _Rpn_PtPayable = Value
        End Set
    End Property

    Public Property Rpn_Credit() As Decimal
        Get
            Return _Rpn_Credit
        End Get
        Set(ByVal Value As Decimal)
            _Rpn_Credit = Value
        End Set
    End Property

    ''' <summary>
    ''' Rpn_Cash, Rpn_Cheque, Rpn_Card and Rpn_Credit can add up to more or less than Rpn_Collected.
    ''' This class accepts any combination.
    ''' </summary>
    Public Property Rpn_Cash() As Decimal
        Get
            Return _Rpn_Cash
        End Get
        Set(ByVal Value As Decimal)
            _Rpn_Cash = Value
        End Set
    End Property

    Public Property Rpn_Cheque() As Decimal
        Get
            Return _Rpn_Cheque
        End Get
        Set(ByVal Value As Decimal)
            _Rpn_Cheque = Value
        End Set
    End Property

    Public Property Rpn_Card() As Decimal
        Get
            Return _Rpn_Card
        End Get
        Set(ByVal Value As Decimal)
            _Rpn_Card = Value
        End Set
    End Property

    Public Property Rpc_EmpCode() As String
        Get
            Return _Rpc_EmpCode
        End Get
        Set(ByVal Value As String)
            _Rpc_EmpCode = Value
        End Set
    End Property

    Public Property Cmt_Code() As String
        Get
            Return _Cmt_Code
        End Get
        Set(ByVal Value As String)
            _Cmt_Code = Value
        End Set
    End Property

    Public Property Rpc_CardNo() As String
        Get
            Return _Rpc_CardNo
        End Get
        Set(ByVal Value As String)
            _Rpc_CardNo = Value
        End Set
    End Property

    Public Property Rpc_CardName() As String
        Get
            Return _Rpc_CardName
        End Get
        Set(ByVal Value As String)
            _Rpc_CardName = Value
        End Set
    End Property

    ''' <summary>
    ''' The expiry date is not compared with Rpd_Date or any other date here.
    ''' </summary>
    Public Property Rpd_ExpiryDate() As DateTime
        Get
            Return _Rpd_ExpiryDate
        End Get
        Set(ByVal Value As DateTime)
            _Rpd_ExpiryDate = Value
        End Set
    End Property

    Public Property Mh_Code() As String
        Get
            Return _Mh_Code
        End Get
        Set(ByVal Value As String)
            _Mh_Code = Value
        End Set
    End Property

    Public Property Rpc_Machine() As String
        Get
            Return _Rpc_Machine
        End Get
        Set(ByVal Value As String)
            _Rpc_Machine = Value
        End Set
    End Property

    Public Property Rpc_OsUser() As String
        Get
            Return _Rpc_OsUser
        End Get
        Set(ByVal Value As String)
            _Rpc_OsUser = Value
        End Set
    End Property

    Public Property Rpc_Module() As String
        Get
            Return _Rpc_Module
        End Get
        Set(ByVal Value As String)
            _Rpc_Module = Value
        End Set
    End Property

    Public Property Rpc_InHouse() As String
        Get
            Return _Rpc_InHouse
        End Get
        Set(ByVal Value As String)
            _Rpc_InHouse = Value
        End Set
    End Property

    Public Property Rpc_OpdCode() As String
        Get
            Return _Rpc_OpdCode
        End Get
        Set(ByVal Value As String)
            _Rpc_OpdCode = Value
        End Set
    End Property

    Public Property Rpc_CardAppCode() As String
        Get
            Return _Rpc_CardAppCode
        End Get
        Set(ByVal Value As String)
            _Rpc_CardAppCode = Value
        End Set
    End Property

    Public Property Rpc_CcAuthCode() As String
        Get
            Return _Rpc_CcAuthCode
        End Get
        Set(ByVal Value As String)
            _Rpc_CcAuthCode = Value
        End Set
    End Property

    ''' <summary>
    ''' This is kept apart from Rpn_Cash and Rpn_BalanceCashReturn. No subtraction between them
    ''' happens in this class.
    ''' </summary>
    Public Property Rpn_CollectedCash() As Decimal
        Get
            Return _Rpn_CollectedCash
        End Get
        Set(ByVal Value As Decimal)
            _Rpn_CollectedCash = Value
        End Set
    End Property

    Public Property Rpn_BalanceCashReturn() As Decimal
        Get
            Return _Rpn_BalanceCashReturn
        End Get
        Set(ByVal Value As Decimal)
            _Rpn_BalanceCashReturn = Value
        End Set
    End Property

    Public Property Rpc_CanRemark() As String
        Get
            Return _Rpc_CanRemark
        End Get
        Set(ByVal Value As String)
            _Rpc_CanRemark = Value
        End Set
    End Property

    Public Property Rpc_userRemark() As String
        Get
            Return _Rpc_userRemark
        End Get
        Set(ByVal Value As String)
            _Rpc_userRemark = Value
        End Set
    End Property

    ''' <summary>
    ''' This is a second card amount alongside Rpn_Card. Writers that set only one leave the other
    ''' at 0.
    ''' </summary>
    Public Property CardAmt() As Decimal
        Get
            Return _CardAmt
        End Get
        Set(ByVal Value As Decimal)
            _CardAmt = Value
        End Set
    End Property

    Public Property Rpc_Coperbasedon() As String
        Get
            Return _Rpc_Coperbasedon
        End Get
        Set(ByVal Value As String)
            _Rpc_Coperbasedon = Value
        End Set
    End Property

    Public Property Rpc_MaxLmtbasedon() As String
        Get
            Return _Rpc_MaxLmtbasedon
        End Get
        Set(ByVal Value As String)
            _Rpc_MaxLmtbasedon = Value
        End Set
    End Property

    Public Property Rpc_Cnt() As String
        Get
            Return _Rpc_Cnt
        End Get
        Set(ByVal Value As String)
            _Rpc_Cnt = Value
        End Set
    End Property

    Public Property Pd_Code() As String
        Get
            Return _Pd_Code
        End Get
        Set(ByVal Value As String)
            _Pd_Code = Value
        End Set
    End Property

    Public Property Rpc_Scheme() As String
        Get
            Return _Rpc_Scheme
        End Get
        Set(ByVal Value As String)
            _Rpc_Scheme = Value
        End Set
    End Property

    ''' <summary>
    ''' This is a text value. Decimal.Parse on the constructor's "" throws FormatException, so use
    ''' Decimal.TryParse or check for empty first, and the same applies to Rpn_Deduct, Rpn_Copayment
    ''' and Rpn_CopaymentPer.
    ''' </summary>
    Public Property Rpn_DeductPer() As String
        Get
            Return _Rpn_DeductPer
        End Get
        Set(ByVal Value As String)
            _Rpn_DeductPer = Value
        End Set
    End Property

    Public Property Rpn_Deduct() As String
        Get
            Return _Rpn_Deduct
        End Get
        Set(ByVal Value As String)
            _Rpn_Deduct = Value
        End Set
    End Property

    Public Property Rpn_Copayment() As String
        Get
            Return _Rpn_Copayment
        End Get
        Set(ByVal Value As String)
            _Rpn_Copayment = Value
        End Set
    End Property

    Public Property Rpn_CopaymentPer() As String
        Get
            Return _Rpn_CopaymentPer
        End Get
        Set(ByVal Value As String)
            _Rpn_CopaymentPer = Value
        End Set
    End Property

    Public Property Dc_Code() As String
        Get
            Return _Dc_Code
        End Get
        Set(ByVal Value As String)
            _Dc_Code = Value
        End Set
    End Property

    ''' <summary>
    ''' This is the only Integer property. It starts at 0, and any Integer value, including
    ''' negatives, is stored.
    ''' </summary>
    Public Property slno() As Integer
        Get
            Return _slno
        End Get
        Set(ByVal value As Integer)
            _slno = value
        End Set
    End Property

    Public Property Rpc_Code() As String
        Get
            Return _Rpc_Code
        End Get
        Set(ByVal Value As String)
            _Rpc_Code = Value
        End Set
    End Property

    Public Property Rpc_PtCode() As String
        Get
            Return _Rpc_PtCode
        End Get
        Set(ByVal Value As String)
            _Rpc_PtCode = Value
        End Set
    End Property

    Public Property Da_Code() As String
        Get
            Return _Da_Code
        End Get
        Set(ByVal Value As String)
            _Da_Code = Value
        End Set
    End Property

    Public Property firstname() As String
        Get
            Return _firstname
        End Get
        Set(ByVal Value As String)
            _firstname = Value
        End Set
    End Property

    Public Property middlename() As String
        Get
            Return _middlename
        End Get
        Set(ByVal Value As String)
            _middlename = Value
        End Set
    End Property

    Public Property lastname() As String
        Get
            Return _lastname
        End Get
        Set(ByVal Value As String)
            _lastname = Value
        End Set
    End Property

    Public Property sessioncode() As String
        Get
            Return _sessioncode
        End Get
        Set(ByVal Value As String)
            _sessioncode = Value
        End Set
    End Property

    Public Property tokenno() As String
        Get
            Return _tokenno
        End Get
        Set(ByVal Value As String)
            _tokenno = Value
        End Set
    End Property

    ''' <summary>
    ''' This is separate from Rpc_SlNo. Keeping both equal is up to the caller.
    ''' </summary>
    Public Property rpcslno() As String
        Get
            Return _rpcslno
        End Get
        Set(ByVal Value As String)
            _rpcslno = Value
        End Set
    End Property

    ''' <summary>
    ''' This is separate from Vsc_SlNo. Writing one leaves the other as it was.
    ''' </summary>
    Public Property vsclno() As String
        Get
            Return _vsclno
        End Get
        Set(ByVal Value As String)
            _vsclno = Value
        End Set
    End Property

    Public Property rp_no() As String
        Get
            Return _rp_no
        End Get
        Set(ByVal Value As String)
            _rp_no = Value
        End Set
    End Property

    Public Property roomcode() As String
        Get
            Return _roomcode
        End Get
        Set(ByVal Value As String)
            _roomcode = Value
        End Set
    End Property

    ''' <summary>
    ''' This reads False on a new instance because the constructor skips it. It is unrelated to the
    ''' String property Edited.
    ''' </summary>
    Public Property IsEdited() As Boolean
        Get
            Return _IsEdited
        End Get
        Set(ByVal Value As Boolean)
            _IsEdited = Value
        End Set
    End Property

    ''' <summary>
    ''' This starts False and has no tie to the String property Removed.
    ''' </summary>
    Public Property IsRemoved() As Boolean
        Get
            Return _IsRemoved
        End Get
        Set(ByVal Value As Boolean)
            _IsRemoved = Value
        End Set
    End Property

    ''' <summary>
    ''' This starts False and is independent of the String property Saved.
    ''' </summary>
    Public Property IsSaved() As Boolean
        Get
            Return _IsSaved
        End Get
        Set(ByVal Value As Boolean)
            _IsSaved = Value
        End Set
    End Property

    ''' <summary>
    ''' This returns Nothing until assigned, because the constructor leaves it out. Callers should
    ''' test for Nothing before using String members on the result.
    ''' </summary>
    Public Property emergency() As String
        Get
            Return _emergency
        End Get
        Set(ByVal Value As String)
            _emergency = Value
        End Set
    End Property

    ''' <summary>
    ''' This starts True, set in the constructor, and keeps that value until a caller sets it to
    ''' False.
    ''' </summary>
    Public Property IsDoctor() As Boolean
        Get
            Return _IsDoctor
        End Get
        Set(ByVal Value As Boolean)
            _IsDoctor = Value
        End Set
    End Property

    ''' <summary>
    ''' This is not set in the constructor, yet it reads 0 from the Decimal default. Rpn_Actual
    ''' behaves the same way.
    ''' </summary>
    Public Property Rpn_Rate() As Decimal
        Get
            Return _Rpn_Rate
        End Get
        Set(ByVal Value As Decimal)
            _Rpn_Rate = Value
        End Set
    End Property

    Public Property Rpn_Actual() As Decimal
        Get
            Return _Rpn_Actual
        End Get
        Set(ByVal Value As Decimal)
            _Rpn_Actual = Value
        End Set
    End Property

    Public Property PUN_SLNO() As String
        Get
            Return _PUN_SLNO
        End Get
        Set(ByVal Value As String)
            _PUN_SLNO = Value
        End Set
    End Property

    Public Property mem_SLNO() As String
        Get
            Return _mem_SLNO
        End Get
        Set(ByVal Value As String)
            _mem_SLNO = Value
        End Set
    End Property

    Public Property APBK_BKSLNO() As String
        Get
            Return _APBK_BKSLNO
        End Get
        Set(ByVal Value As String)
            _APBK_BKSLNO = Value
        End Set
    End Property

    Public Property IsPortalRegistration() As String
        Get
            Return _IsPortalRegistration
        End Get
        Set(ByVal Value As String)
            _IsPortalRegistration = Value
        End Set
    End Property

    Public Property Portalpackage() As String
        Get
            Return _Portalpackage
        End Get
        Set(ByVal Value As String)
            _Portalpackage = Value
        End Set
    End Property
 
    ''' <summary>
    ''' This starts at DateTime.MinValue. No check keeps it earlier than VSD_TOAPPTIME.
    ''' </summary>
    Public Property VSD_APPTIME() As DateTime
        Get
            Return _VSD_APPTIME
        End Get
        Set(ByVal Value As DateTime)
            _VSD_APPTIME = Value
        End Set
    End Property
    
    ''' <summary>
    ''' This is not compared with VSD_APPTIME, so an end time before the start time is stored as
    ''' given.
    ''' </summary>
    Public Property VSD_TOAPPTIME() As DateTime
        Get
            Return _VSD_TOAPPTIME
        End Get
        Set(ByVal Value As DateTime)
            _VSD_TOAPPTIME = Value
        End Set
    End Property

    ''' <summary>
    ''' This reads DateTime.MinValue on a new instance, like the other dates.
    ''' </summary>
    Public Property BookDate() As DateTime
        Get
            Return _BookDate
        End Get
        Set(ByVal Value As DateTime)
            _BookDate = Value
        End Set
    End Property

    Public Property DefOutlet() As String
        Get
            Return _DefOutlet
        End Get
        Set(ByVal Value As String)
            _DefOutlet = Value
        End Set
    End Property

    Public Property DefDoctor() As String
        Get
            Return _DefDoctor
        End Get
        Set(ByVal Value As String)
            _DefDoctor = Value
        End Set
    End Property

    Public Property PackageCode() As String
        Get
            Return _PackageCode
        End Get
        Set(ByVal Value As String)
            _PackageCode = Value
        End Set
    End Property

    Public Property RefDoctor() As String
        Get
            Return _RefDoctor
        End Get
        Set(ByVal Value As String)
            _RefDoctor = Value
        End Set
    End Property

    Public Property RefDoctorcode() As String
        Get
            Return _RefDoctorcode
        End Get
        Set(ByVal Value As String)
            _RefDoctorcode = Value
        End Set
    End Property

    ''' <summary>
    ''' The collection date stays at DateTime.MinValue even while RPC_COLLUSCODE and RPC_COLLCNCODE
    ''' hold "".
    ''' </summary>
    Public Property RPD_COLLDATE() As DateTime
        Get
            Return _RPD_COLLDATE
        End Get
        Set(ByVal Value As DateTime)
            _RPD_COLLDATE = Value
        End Set
    End Property
    
    Public Property RPC_COLLUSCODE() As String
        Get
            Return _RPC_COLLUSCODE
        End Get
        Set(ByVal Value As String)
            _RPC_COLLUSCODE = Value
        End Set
    End Property
    
    Public Property RPC_COLLCNCODE() As String
        Get
            Return _RPC_COLLCNCODE
        End Get
        Set(ByVal Value As String)
            _RPC_COLLCNCODE = Value
        End Set
    End Property
    
    Public Property PC_CODE() As String
        Get
            Return _PC_CODE
        End Get
        Set(ByVal Value As String)
            _PC_CODE = Value
        End Set
    End Property
    
    ''' <summary>
    ''' Text only, like INS_IPCOPAYPER and INC_EXCLUDELIMIT. Parse before any numeric use.
    ''' </summary>
    Public Property INS_OPCOPAYPER() As String
        Get
            Return _INS_OPCOPAYPER
        End Get
        Set(ByVal Value As String)
            _INS_OPCOPAYPER = Value
        End Set
    End Property
    
    Public Property INS_IPCOPAYPER() As String
        Get
            Return _INS_IPCOPAYPER
        End Get
        Set(ByVal Value As String)
            _INS_IPCOPAYPER = Value
        End Set
    End Property
    
    Public Property INC_EXCLUDELIMIT() As String
        Get
            Return _INC_EXCLUDELIMIT
        End Get
        Set(ByVal Value As String)
            _INC_EXCLUDELIMIT = Value
        End Set
    End Property
    ''' <summary>
    ''' This String starts as "". Setting IsSaved does not change it, and setting it does not change
    ''' IsSaved.
    ''' </summary>
    Public Property Saved() As String
        Get
            Return _Saved
        End Get
        Set(ByVal Value As String)
            _Saved = Value
        End Set
    End Property
    
    Public Property Removed() As String
        Get
            Return _Removed
        End Get
        Set(ByVal Value As String)
            _Removed = Value
        End Set
    End Property
    
    Public Property Edited() As String
        Get
            Return _Edited
        End Get
        Set(ByVal Value As String)
            _Edited = Value
        End Set
    End Property

    ''' <summary>
    ''' This is kept apart from Rpn_Credit. Each holds only its own last assigned value.
    ''' </summary>
    Public Property Rpn_Actcredit() As Decimal
        Get
            Return _Rpn_Actcredit
        End Get
        Set(ByVal Value As Decimal)
            _Rpn_Actcredit = Value
        End Set
    End Property

    Public Property Rpc_Banktranstype() As String
        Get
            Return _Rpc_Banktranstype
        End Get
        Set(ByVal Value As String)
            _Rpc_Banktranstype = Value
        End Set
    End Property

    Public Property Bp_Code() As String
        Get
            Return _Bp_Code
        End Get
        Set(ByVal Value As String)
            _Bp_Code = Value
        End Set
    End Property

    Public Property Bkc_Code() As String
        Get
            Return _Bkc_Code
        End Get
        Set(ByVal Value As String)
            _Bkc_Code = Value
        End Set
    End Property

    Public Property Sw_Code() As String
        Get
            Return _Sw_Code
        End Get
        Set(ByVal Value As String)
            _Sw_Code = Value
        End Set
    End Property

    Public Property Rpc_Staffcredit() As String
        Get
            Return _Rpc_Staffcredit
        End Get
        Set(ByVal Value As String)
            _Rpc_Staffcredit = Value
        End Set
    End Property

    Public Property Rpc_Custapprovalno() As String
        Get
            Return _Rpc_Custapprovalno
        End Get
        Set(ByVal Value As String)
            _Rpc_Custapprovalno = Value
        End Set
    End Property

    ''' <summary>
    ''' This date reads DateTime.MinValue until set, regardless of whether Rpc_Custapprovalno holds
    ''' a value.
    ''' </summary>
    Public Property Rpd_Custapprovaldt() As DateTime
        Get
            Return _Rpd_Custapprovaldt
        End Get
        Set(ByVal Value As DateTime)
            _Rpd_Custapprovaldt = Value
        End Set
    End Property

    ''' <summary>
    ''' The getter returns "N" on a new instance, not "". Code that treats "" as unset will not see
    ''' this property as unset.
    ''' </summary>
    Public Property VstFeeFlag() As String
        Get
            Return _VstFeeFlag
        End Get
        Set(ByVal Value As String)
            _VstFeeFlag = Value
        End Set
    End Property

    Public Property Rpc_Taxonnet() As String
        Get
            Return _Rpc_Taxonnet
        End Get
        Set(ByVal Value As String)
            _Rpc_Taxonnet = Value
        End Set
    End Property

    Public Property Rpc_Taxcode() As String
        Get
            Return _Rpc_Taxcode
        End Get
        Set(ByVal Value As String)
            _Rpc_Taxcode = Value
        End Set
    End Property

    ''' <summary>
    ''' There is no range check, and setting this does not recompute Rpn_Tottax or any split.
    ''' </summary>
    Public Property Rpn_Taxper() As Decimal
        Get
            Return _Rpn_Taxper
        End Get
        Set(ByVal Value As Decimal)
            _Rpn_Taxper = Value
        End Set
    End Property

    Public Property Rpn_Taxsplitper() As Decimal
        Get
            Return _Rpn_Taxsplitper
        End Get
        Set(ByVal Value As Decimal)
            _Rpn_Taxsplitper = Value
        End Set
    End Property

    ''' <summary>
    ''' This is not derived from Rpn_Tottaxcr and Rpn_Tottaxch. If those hold 3 and 2, this still
    ''' reads 0 until it is set itself.
    ''' </summary>
    Public Property Rpn_Tottax() As Decimal
        Get
            Return _Rpn_Tottax
        End Get
        Set(ByVal Value As Decimal)
            _Rpn_Tottax = Value
        End Set
    End Property

    Public Property Rpn_Tottaxcr() As Decimal
        Get
            Return _Rpn_Tottaxcr
        End Get
        Set(ByVal Value As Decimal)
            _Rpn_Tottaxcr = Value
        End Set
    End Property

    Public Property Rpn_Tottaxch() As Decimal
        Get
            Return _Rpn_Tottaxch
        End Get
        Set(ByVal Value As Decimal)
            _Rpn_Tottaxch = Value
        End Set
    End Property

    ''' <summary>
    ''' Rpn_Taxsplit1 and Rpn_Taxsplit2 are stored on their own, and nothing checks that they add up
    ''' to Rpn_Tottax.
    ''' </summary>
    Public Property Rpn_Taxsplit1() As Decimal
        Get
            Return _Rpn_Taxsplit1
        End Get
        Set(ByVal Value As Decimal)
            _Rpn_Taxsplit1 = Value
        End Set
    End Property

    Public Property Rpn_Taxsplit2() As Decimal
        Get
            Return _Rpn_Taxsplit2
        End Get
        Set(ByVal Value As Decimal)
            _Rpn_Taxsplit2 = Value
        End Set
    End Property
 
    ''' <summary>
    ''' These ch and cr splits are plain stores. Splitting Rpn_Tottaxch or Rpn_Tottaxcr into them is
    ''' left to the caller.
    ''' </summary>
    Public Property Rpn_Taxsplit1ch() As Decimal
        Get
            Return _Rpn_Taxsplit1ch
        End Get
        Set(ByVal Value As Decimal)
            _Rpn_Taxsplit1ch = Value
        End Set
    End Property

    Public Property Rpn_Taxsplit2ch() As Decimal
        Get
            Return _Rpn_Taxsplit2ch
        End Get
        Set(ByVal Value As Decimal)
            _Rpn_Taxsplit2ch = Value
        End Set
    End Property

    Public Property Rpn_Taxsplit1cr() As Decimal
        Get
            Return _Rpn_Taxsplit1cr
        End Get
        Set(ByVal Value As Decimal)
            _Rpn_Taxsplit1cr = Value
        End Set
    End Property

    Public Property Rpn_Taxsplit2cr() As Decimal
        Get
            Return _Rpn_Taxsplit2cr
        End Get
        Set(ByVal Value As Decimal)
            _Rpn_Taxsplit2cr = Value
        End Set
    End Property

    ''' <summary>
    ''' This starts False via the constructor and has no effect on any other member of this class.
    ''' </summary>
    Public Property bIsAddedFeeEdit() As Boolean
        Get
            Return _bIsAddedFeeEdit
        End Get
        Set(ByVal Value As Boolean)
            _bIsAddedFeeEdit = Value
        End Set
    End Property

    Public Property KioskPtNo() As String
        Get
            Return _KioskPtNo
        End Get
        Set(ByVal Value As String)
            _KioskPtNo = Value
        End Set
    End Property


    ''' <summary>
    ''' This starts as "". The class neither checks that a file exists nor sets IsSigned when this
    ''' is filled.
    ''' </summary>
    Public Property SignatureFileName() As String
        Get
            Return _SignatureFileName
        End Get
        Set(ByVal Value As String)
            _SignatureFileName = Value
        End Set
    End Property

    ''' <summary>
    ''' This is independent of SignatureFileName, so True with an empty file name is accepted.
    ''' </summary>
    Public Property IsSigned() As Boolean
        Get
            Return _IsSigned
        End Get
        Set(ByVal value As Boolean)
            _IsSigned = value
        End Set
    End Property
    ''' <summary>
    ''' This starts at 0. It is not subtracted from or added to any other amount here.
    ''' </summary>
    Public Property Advance() As Decimal
        Get
            Return _Advance
        End Get
        Set(ByVal value As Decimal)
            _Advance = value
        End Set
    End Property
    ''' <summary>
    ''' This is free text with no length limit in this class.
    ''' </summary>
    Public Property Applog_Remark() As String
        Get
            Return _Applog_Remark
        End Get
        Set(ByVal value As String)
            _Applog_Remark = value
        End Set
    End Property
    ''' <summary>
    ''' This starts as "" and is never combined with a number inside this class.
    ''' </summary>
    Public Property BillnoPrefix() As String
        Get
            Return _BillnoPrefix
        End Get
        Set(ByVal Value As String)
            _BillnoPrefix = Value
        End Set
    End Property

    Public Property Opc_Key() As String
        Get
            Return _Opc_Key
        End Get
        Set(ByVal Value As String)
            _Opc_Key = Value
        End Set
    End Property

    ''' <summary>
    ''' This starts as "" and is stored apart from Sw_Code and Bkc_Code, so setting it leaves those
    ''' unchanged.
    ''' </summary>
    Public Property Rpc_swbkcode() As String
        Get
            Return _Rpc_swbkcode
        End Get
        Set(ByVal Value As String)
            _Rpc_swbkcode = Value
        End Set
    End Property

End Class
