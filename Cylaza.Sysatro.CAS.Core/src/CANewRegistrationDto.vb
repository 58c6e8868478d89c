''' <summary>
''' Two data-carrier classes, both deriving from DTO, hold values with no behaviour of their own.
''' EyeExamination exposes public fields directly, while CANewRegistrationDto keeps private backing
''' fields behind pass-through properties. Neither class validates, derives or links any value, so
''' whatever one caller assigns is exactly what another reads back. EyeExamination has no
''' constructor, so its String fields start as Nothing and its numeric and Boolean fields start at
''' zero and False. CANewRegistrationDto's constructor replaces most of those defaults with empty
''' strings and zero amounts, but leaves its DateTime fields, its three Is-flags and emergency at
''' their language defaults.
''' </summary>
Public Class EyeExamination
    Inherits DTO
    ''' <summary>
    ''' The identifying values come first and are all Strings, so codes and serials travel as text
    ''' with no format or length check; unset ones are Nothing, not empty.
    ''' </summary>
    Public PAT_TYPE As String
    Public PtNo As String
    Public VSC_Slno As String
    Public DoCode As String
    Public eye_code As String
    Public ipno As String
    ''' <summary>
    ''' The right-side block runs from here to RETINA_DIAG_RIGHT, and the left-side block below
    ''' mirrors it name for name with LEFT in place of RIGHT (RTYPE pairs with LTYPE). Any field
    ''' added to one side needs its twin on the other.
    ''' </summary>
    Public PL_RIGHT As String
    Public FCIMP_RIGHT As String
    Public FCIMP_VALUE_RIGHT As String
    Public HMCF_RIGHT As String
    Public VA_RIGHT_WG As String
    Public VA_RIGHT_WOG As String
    Public VA_RIGHT_WPH As String
    Public VA_RIGHT_WPG As String
    ''' <summary>
    ''' SPHRIGHT_PLUS is a String kept apart from the Double SP_RIGHT_VAL, and nothing in the class
    ''' ties the two together. Whoever fills one must fill the other to match, and the same holds
    ''' for the CYL and NEAR pairs below.
    ''' </summary>
    Public SPHRIGHT_PLUS As String
    Public SP_RIGHT_VAL As Double
    Public CYLRIGHT_PLUS As String
    Public CYL_RIGHT_VAL As Double
    ''' <summary>
    ''' The axis is a plain Double with no range check, so a negative or fractional value is stored
    ''' exactly as given.
    ''' </summary>
    Public CYL_RIGHT_AXIS As Double
    Public NEAR_RIGHT_PLUS As String
    Public RIGHT_NEAR As Double
    ''' <summary>
    ''' As a Double this reads 0 when never set, so an unset reading cannot be told apart from an
    ''' entered 0 by looking at the field alone.
    ''' </summary>
    Public IOP_RIGHT As Double
    Public ANT_RIGHT_STATUS As String
    Public ANT_RIGHT_REMARK As String
    ''' <summary>
    ''' RTYPE and RTYPE_SUB are free Strings; the class does not check that the sub value belongs to
    ''' the main one.
    ''' </summary>
    Public RTYPE As String
    Public RTYPE_SUB As String
    ''' <summary>
    ''' Both macula flags are declared inside the right-side block, including MACULALEFT. Each is a
    ''' Boolean that defaults to False, so an unset flag and an explicit False look the same.
    ''' </summary>
    Public MACULARIGHT As Boolean
    Public MACULALEFT As Boolean
    Public MACULA_DIAG_RIGHT As String
    Public VIT_HEMMORAGE_RIGHT As String
    Public RET_DETACHEMENT_RIGHT As String
    ''' <summary>
    ''' CUP_RIGHT and DISC_RIGHT are Integers, so only whole numbers fit. A fractional value
    ''' assigned from a Double is rounded by the conversion rather than kept.
    ''' </summary>
    Public CUP_RIGHT As Integer
    Public DISC_RIGHT As Integer
    Public RETINA_DIAG_RIGHT As String
    ''' <summary>
    ''' The left-side block starts here and mirrors the right-side fields with the same types, so
    ''' the same defaults apply: Nothing for Strings, 0 for Double and Integer.
    ''' </summary>
    Public PL_LEFT As String
    Public FCIMP_LEFT As String
    Public FCIMP_VALUE_LEFT As String
    Public HMCF_LEFT As String
    Public VA_LEFT_WG As String
    Public VA_LEFT_WOG As String
    Public VA_LEFT_WPH As String
    Public VA_LEFT_WPG As String
    Public SPHLEFT_PLUS As String
    Public SP_LEFT_VAL As Double
    Public CYLLEFT_PLUS As String
    Public CYL_LEFT_VAL As Double
    Public CYL_LEFT_AXIS As Double
    Public NEAR_LEFT_PLUS As String
    Public LEFT_NEAR As Double
    Public IOP_LEFT As Double
    Public ANT_LEFT_STATUS As String
    ''' <summary>
    ''' CUP_LEFT and DISC_LEFT are declared earlier in this block than their right twins are in
    ''' theirs. Access is by name, so the order changes nothing for code that reads the fields.
    ''' </summary>
    Public CUP_LEFT As Integer
    Public DISC_LEFT As Integer
    Public ANT_LEFT_REMARK As String
    Public MACULA_DIAG_LEFT As String
    Public VIT_HEMMORAGE_LEFT As String
    Public RET_DETACHEMENT_LEFT As String
    ''' <summary>
    ''' LTYPE and LTYPE_SUB are the left twins of RTYPE and RTYPE_SUB, again as unchecked Strings.
    ''' </summary>
    Public LTYPE As String
    Public LTYPE_SUB As String
    Public RETINA_DIAG_LEFT As String

End Class
''' <summary>
''' Unlike EyeExamination, every value here goes through a property, and the constructor gives most
''' Strings and amounts non-null starting values.
''' </summary>
Public Class CANewRegistrationDto
    Inherits DTO
    ''' <summary>
    ''' The constructor never assigns this field, so Rpd_Date reads DateTime.MinValue until a caller
    ''' sets it. The same applies to the other DateTime fields.
    ''' </summary>
    Private _Rpd_Date As DateTime
    Private _Rpc_SlNo As String
    Private _Rpc_Cacr As String
    Private _Rpc_Ent As String
    Private _Cn_Code As String
    Private _Pt_No As String
    Private _Ptc_Name As String
    Private _Cu_Code As String
    ''' <summary>
    ''' The Decimal amount fields start at zero and are independent: none is computed from another
    ''' inside this class.
    ''' </summary>
    Private _Rpn_GroAmt As Decimal
    Private _Rpn_DisAmt As Decimal
    Private _Rpn_NetAmt As Decimal
    Private _Rpn_Refund As Decimal
    Private _Rpn_Collected As Decimal
    Private _Rpn_AdjPaid As Decimal
    Private _Rpn_AdjReceived As Decimal
    Private _Rpn_DisPerc As Decimal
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
    ''' This DateTime is also left out of the constructor, so it reads MinValue when unset.
    ''' </summary>
    Private _Rpd_ChqDate As DateTime
    Private _Rpc_No As String
    ''' <summary>
    ''' _Vsc_SlNo and _vsclno further down are separate fields. Setting one leaves the other
    ''' untouched, so callers must agree on which one they read.
    ''' </summary>
    Private _Vsc_SlNo As String
    Private _Sa_Code As String
    Private _Ins_SlNo As String
    Private _Sc_Code As String
    ''' <summary>
    ''' _Rpn_TotDeduct and _Rpn_TotCoPayment are Decimals, while _Rpn_Deduct, _Rpn_Copayment and
    ''' _Rpn_CopaymentPer below are Strings; the two groups are not kept in step.
    ''' </summary>
    Private _Rpn_TotDeduct As Decimal
    Private _Rpn_TotCoPayment As Decimal
    Private _Rpn_PtPayable As Decimal
    Private _Rpn_Credit As Decimal
    Private _Rpn_Cash As Decimal
    Private _Rpn_Cheque As Decimal
    Private _Rpn_Card As Decimal
    Private _Rpc_EmpCode As String
    Private _Cmt_Code As String
    Private _Rpc_CardNo As String
    Private _Rpc_CardName As String
    ''' <summary>
    ''' Not set by the constructor, so it reads DateTime.MinValue until assigned.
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
    Private _Rpn_CollectedCash As Decimal
    Private _Rpn_BalanceCashReturn As Decimal
    Private _Rpc_CanRemark As String
    ''' <summary>
    ''' _CardAmt is stored separately from _Rpn_Card, and the class keeps no relation between them.
    ''' </summary>
    Private _CardAmt As Decimal
    Private _Rpc_Cnt As String
    Private _Pd_Code As String
    Private _Rpc_Scheme As String
    ''' <summary>
    ''' These three are typed as String, not Decimal, even though the totals above are numeric.
    ''' </summary>
    Private _Rpn_Deduct As String
    Private _Rpn_Copayment As String
    Private _Rpn_CopaymentPer As String
    Private _Dc_Code As String
    ''' <summary>
    ''' This is the only Integer in the class and starts at 0.
    ''' </summary>
    Private _slno As Integer
    Private _Rpc_Code As String
    Private _Rpc_PtCode As String
    Private _Da_Code As String
    Private _firstname As String
    Private _sessioncode As String
    Private _tokenno As String
    ''' <summary>
    ''' _rpcslno duplicates the shape of _Rpc_SlNo but is separate storage.
    ''' </summary>
    Private _rpcslno As String
    Private _vsclno As String
    Private _rp_no As String
    Private _roomcode As String
    ''' <summary>
    ''' The three Boolean flags are never set by the constructor or by any other setter, so they
    ''' stay False until a caller assigns them directly.
    ''' </summary>
    Private _IsEdited As Boolean
    Private _IsRemoved As Boolean
    Private _IsSaved As Boolean
    ''' <summary>
    ''' The constructor does not initialise _emergency, so it is Nothing, not an empty string, on a
    ''' new instance.
    ''' </summary>
    Private _emergency As String
    Private _PUN_SLNO As String
    Private _APBK_BKSLNO As String
    ''' <summary>
    ''' _IsPortalRegistration is a String flag rather than a Boolean, so tests on it must compare
    ''' text.
    ''' </summary>
    Private _IsPortalRegistration As String
    ''' <summary>
    ''' These two times are stored independently, with no check that one precedes the other.
    ''' </summary>
    Private _VSD_APPTIME As DateTime
    Private _VSD_TOAPPTIME As DateTime

    ''' <summary>
    ''' The constructor assigns through the properties, and the setters only store the value, so the
    ''' effect equals writing the fields directly. No setter reads another field, so the order of
    ''' these assignments carries no meaning.
    ''' </summary>
    Public Sub New()
        Me.Rpc_SlNo = ""
        Me.Rpc_Cacr = ""
        Me.Rpc_Ent = ""
        Me.Cn_Code = ""
        Me.Pt_No = ""
        Me.Ptc_Name = ""
        Me.Cu_Code = ""
        ' Amounts start at zero, so a fresh instance reports every total as 0 rather than as
        ' unknown.
        Me.Rpn_GroAmt = 0.0
        Me.Rpn_DisAmt = 0.0
        Me.Rpn_NetAmt = 0.0
        Me.Rpn_Refund = 0.0
        Me.Rpn_Collected = 0.0
        Me.Rpn_AdjPaid = 0.0
        Me.Rpn_AdjReceived = 0.0
        Me.Rpn_DisPerc = 0.0
        Me.Rpn_Balance = 0.0
        Me.Rpn_OutStand = 0.0
        Me.Us_Code = ""
        Me.Rpc_Cancel = ""
        Me.Bl_Code = ""
        Me.Do_Code = ""
        Me.Rpc_Patient = ""
        Me.Rpc_FinYear = ""
        Me.Rpc_Type = ""
        Me.Rpc_CollPrint = ""
        Me.Rpc_CashType = ""
        Me.Rpc_Name = ""
        Me.Rpc_AccNo = ""
        Me.Rpc_No = ""
        Me.Vsc_SlNo = ""
        Me.Sa_Code = ""
        Me.Ins_SlNo = ""
        Me.Sc_Code = ""
        Me.Rpn_TotDeduct = 0.0
        Me.Rpn_TotCoPayment = 0.0
        Me.Rpn_PtPayable = 0.0
        Me.Rpn_Credit = 0.0
        Me.Rpn_Cash = 0.0
        Me.Rpn_Cheque = 0.0
        Me.Rpn_Card = 0.0
        Me.Rpc_EmpCode = ""
        Me.Cmt_Code = ""
        Me.Rpc_CardNo = ""
        Me.Rpc_CardName = ""
        Me.Mh_Code = ""
        Me.Rpc_Machine = ""
        Me.Rpc_OsUser = ""
        Me.Rpc_Module = ""
        Me.Rpc_InHouse = ""
        Me.Rpc_OpdCode = ""
        Me.Rpc_CardAppCode = ""
        Me.Rpc_CcAuthCode = ""
        Me.Rpn_CollectedCash = 0.0
        Me.Rpn_BalanceCashReturn = 0.0
        Me.Rpc_CanRemark = ""
        Me.CardAmt = 0.0
        Me.Rpc_Cnt = ""
        Me.Pd_Code = ""
        Me.Rpc_Scheme = ""
        ' These three String amounts start empty, unlike the Decimal totals, so a numeric parse of
        ' them must handle the empty string they begin with.
        Me.Rpn_Deduct = ""
        Me.Rpn_Copayment = ""
        Me.Rpn_CopaymentPer = ""
        Me.Dc_Code = ""
        ' slno starts at 0, the same as its Integer default.
        Me.slno = 0
        Me.Rpc_Code = ""
        Me.Rpc_PtCode = ""
        Me.Da_Code = ""
        Me.firstname = ""
        Me.sessioncode = ""
        Me.tokenno = ""
        Me.rpcslno = ""
        Me.vsclno = ""
        Me.rp_no = ""
        Me.roomcode = ""
        Me.PUN_SLNO = ""
        Me.APBK_BKSLNO = ""
        ' The constructor ends without assigning emergency, the DateTime fields or the Is-flags,
        ' so those keep Nothing, MinValue and False.
        Me.IsPortalRegistration = ""
    End Sub
    ''' <summary>
    ''' Each property below is a plain get/set over its underscore field, with no validation,
    ''' conversion or change notice. Nothing, negative amounts and MinValue dates are all kept as
    ''' given.
    ''' </summary>
    Public Property Rpd_Date() As DateTime
        Get
            Return Me._Rpd_Date
        End Get
        Set(ByVal value As DateTime)
            Me._Rpd_Date = value
        End Set
    End Property
    ''' <summary>
    ''' Rpc_SlNo and rpcslno are distinct properties over distinct fields; writing one never updates
    ''' the other.
    ''' </summary>
    Public Property Rpc_SlNo() As String
        Get
            Return Me._Rpc_SlNo
        End Get
        Set(ByVal value As String)
            Me._Rpc_SlNo = value
        End Set
    End Property
    Public Property Rpc_Cacr() As String
        Get
            Return Me._Rpc_Cacr
        End Get
        Set(ByVal value As String)
            Me._Rpc_Cacr = value
        End Set
    End Property
    Public Property Rpc_Ent() As String
        Get
            Return Me._Rpc_Ent
        End Get
        Set(ByVal value As String)
            Me._Rpc_Ent = value
        End Set
    End Property
    Public Property Cn_Code() As String
        Get
            Return Me._Cn_Code
        End Get
        Set(ByVal value As String)
            Me._Cn_Code = value
        End Set
    End Property
    Public Property Pt_No() As String
        Get
            Return Me._Pt_No
        End Get
        Set(ByVal value As String)
            Me._Pt_No = value
        End Set
    End Property
    Public Property Ptc_Name() As String
        Get
            Return Me._Ptc_Name
        End Get
        Set(ByVal value As String)
            Me._Ptc_Name = value
        End Set
    End Property
    Public Property Cu_Code() As String
        Get
            Return Me._Cu_Code
        End Get
        Set(ByVal value As String)
            Me._Cu_Code = value
        End Set
    End Property
    ''' <summary>
    ''' The class enforces no link between gross, discount and net. For example, setting Rpn_GroAmt
    ''' to 100 and Rpn_DisAmt to 10 leaves Rpn_NetAmt at whatever it held, which is 0 on a new
    ''' instance.
    ''' </summary>
    Public Property Rpn_GroAmt() As Decimal
        Get
            Return Me._Rpn_GroAmt
        End Get
        Set(ByVal value As Decimal)
            Me._Rpn_GroAmt = value
        End Set
    End Property
    Public Property Rpn_DisAmt() As Decimal
        Get
            Return Me._Rpn_DisAmt
        End Get
        Set(ByVal value As Decimal)
            Me._Rpn_DisAmt = value
        End Set
    End Property
    Public Property Rpn_NetAmt() As Decimal
        Get
            Return Me._Rpn_NetAmt
        End Get
        Set(ByVal value As Decimal)
            Me._Rpn_NetAmt = value
        End Set
    End Property
    Public Property Rpn_Refund() As Decimal
        Get
            Return Me._Rpn_Refund
        End Get
        Set(ByVal value As Decimal)
            Me._Rpn_Refund = value
        End Set
    End Property
    Public Property Rpn_Collected() As Decimal
        Get
            Return Me._Rpn_Collected
        End Get
        Set(ByVal value As Decimal)
            Me._Rpn_Collected = value
        End Set
    End Property
    Public Property Rpn_AdjPaid() As Decimal
        Get
            Return Me._Rpn_AdjPaid
        End Get
        Set(ByVal value As Decimal)
            Me._Rpn_AdjPaid = value
        End Set
    End Property
    Public Property Rpn_AdjReceived() As Decimal
        Get
            Return Me._Rpn_AdjReceived
        End Get
        Set(ByVal value As Decimal)
            Me._Rpn_AdjReceived = value
        End Set
    End Property
    ''' <summary>
    ''' Rpn_DisPerc is stored independently of Rpn_DisAmt. A 10 percent entry does not change the
    ''' amount, and the reverse is also true.
    ''' </summary>
    Public Property Rpn_DisPerc() As Decimal
        Get
            Return Me._Rpn_DisPerc
        End Get
        Set(ByVal value As Decimal)
            Me._Rpn_DisPerc = value
        End Set
    End Property
    ''' <summary>
    ''' Rpn_Balance and Rpn_OutStand are plain stored values and are not recalculated when any other
    ''' amount changes.
    ''' </summary>
    Public Property Rpn_Balance() As Decimal
        Get
            Return Me._Rpn_Balance
        End Get
        Set(ByVal value As Decimal)
            Me._Rpn_Balance = value
        End Set
    End Property
    Public Property Rpn_OutStand() As Decimal
        Get
            Return Me._Rpn_OutStand
        End Get
        Set(ByVal value As Decimal)
            Me._Rpn_OutStand = value
        End Set
    End Property
    Public Property Us_Code() As String
        Get
            Return Me._Us_Code
        End Get
        Set(ByVal value As String)
            Me._Us_Code = value
        End Set
    End Property
    Public Property Rpc_Cancel() As String
        Get
            Return Me._Rpc_Cancel
        End Get
        Set(ByVal value As String)
            Me._Rpc_Cancel = value
        End Set
    End Property


    Public Property Bl_Code() As String
        Get
            Return Me._Bl_Code
        End Get
        Set(ByVal value As String)
            Me._Bl_Code = value
        End Set
    End Property
    Public Property Do_Code() As String
        Get
            Return Me._Do_Code
        End Get
        Set(ByVal value As String)
            Me._Do_Code = value
        End Set
    End Property
    Public Property Rpc_Patient() As String
        Get
            Return Me._Rpc_Patient
        End Get
        Set(ByVal value As String)
            Me._Rpc_Patient = value
        End Set
    End Property
    Public Property Rpc_FinYear() As String
        Get
            Return Me._Rpc_FinYear
        End Get
        Set(ByVal value As String)
            Me._Rpc_FinYear = value
        End Set
    End Property
    Public Property Rpc_Type() As String
        Get
            Return Me._Rpc_Type
        End Get
        Set(ByVal value As String)
            Me._Rpc_Type = value
        End Set
    End Property
    Public Property Rpc_CollPrint() As String
        Get
            Return Me._Rpc_CollPrint
        End Get
        Set(ByVal value As String)
            Me._Rpc_CollPrint = value
        End Set
    End Property
    Public Property Rpc_CashType() As String
        Get
            Return Me._Rpc_CashType
        End Get
        Set(ByVal value As String)
            Me._Rpc_CashType = value
        End Set
    End Property
    Public Property Rpc_Name() As String
        Get
            Return Me._Rpc_Name
        End Get
        Set(ByVal value As String)
            Me._Rpc_Name = value
        End Set
    End Property
    Public Property Rpc_AccNo() As String
        Get
            Return Me._Rpc_AccNo
        End Get
        Set(ByVal value As String)
            Me._Rpc_AccNo = value
        End Set
    End Property
    ''' <summary>
    ''' Returns DateTime.MinValue when never assigned, because the constructor skips it.
    ''' </summary>
    Public Property Rpd_ChqDate() As DateTime
        Get
            Return Me._Rpd_ChqDate
        End Get
        Set(ByVal value As DateTime)
            Me._Rpd_ChqDate = value
        End Set
    End Property
    Public Property Rpc_No() As String
        Get
            Return Me._Rpc_No
        End Get
        Set(ByVal value As String)
            Me._Rpc_No = value
        End Set
    End Property
    ''' <summary>
    ''' Vsc_SlNo and vsclno hold separate values, so a caller setting one and reading the other gets
    ''' the empty string from the constructor.
    ''' </summary>
    Public Property Vsc_SlNo() As String
        Get
            Return Me._Vsc_SlNo
        End Get
        Set(ByVal value As String)
            Me._Vsc_SlNo = value
        End Set
    End Property
    Public Property Sa_Code() As String
        Get
            Return Me._Sa_Code
        End Get
        Set(ByVal value As String)
            Me._Sa_Code = value
        End Set
    End Property
    Public Property Ins_SlNo() As String
        Get
            Return Me._Ins_SlNo
        End Get
        Set(ByVal value As String)
            Me._Ins_SlNo = value
        End Set
    End Property
    Public Property Sc_Code() As String
        Get
            Return Me._Sc_Code
        End Get
        Set(ByVal value As String)
            Me._Sc_Code = value
        End Set
    End Property
    ''' <summary>
    ''' Rpn_TotDeduct is a Decimal, while Rpn_Deduct further down is a String; the class does not
    ''' convert or sync between them.
    ''' </summary>
    Public Property Rpn_TotDeduct() As Decimal
        Get
            Return Me._Rpn_TotDeduct
        End Get
        Set(ByVal value As Decimal)
            Me._Rpn_TotDeduct = value
        End Set
    End Property
    Public Property Rpn_TotCoPayment() As Decimal
        Get
            Return Me._Rpn_TotCoPayment
        End Get
        Set(ByVal value As Decimal)
            Me._Rpn_TotCoPayment = value
        End Set
    End Property
    Public Property Rpn_PtPayable() As Decimal
        Get
            Return Me._Rpn_PtPayable
        End Get
        Set(ByVal value As Decimal)
            Me._Rpn_PtPayable = value
        End Set
    End Property

    ''' <summary>
    ''' The payment-split amounts are not summed or checked against Rpn_PtPayable or Rpn_NetAmt. For
    ''' example, Cash 50 and Card 30 against PtPayable 100 is stored as is.
    ''' </summary>
    Public Property Rpn_Credit() As Decimal
        Get
            Return Me._Rpn_Credit
        End Get
        Set(ByVal value As Decimal)
            Me._Rpn_Credit = value
        End Set
    End Property
    Public Property Rpn_Cash() As Decimal
        Get
            Return Me._Rpn_Cash
        End Get
        Set(ByVal value As Decimal)
            Me._Rpn_Cash = value
        End Set
    End Property
    Public Property Rpn_Cheque() As Decimal
        Get
            Return Me._Rpn_Cheque
        End Get
        Set(ByVal value As Decimal)
            Me._Rpn_Cheque = value
        End Set
    End Property
    Public Property Rpn_Card() As Decimal
        Get
            Return Me._Rpn_Card
        End Get
        Set(ByVal value As Decimal)
            Me._Rpn_Card = value
        End Set
    End Property
    Public Property Rpc_EmpCode() As String
        Get
            Return Me._Rpc_EmpCode
        End Get
        Set(ByVal value As String)
            Me._Rpc_EmpCode = value
        End Set
    End Property
    Public Property Cmt_Code() As String
        Get
            Return Me._Cmt_Code
        End Get
        Set(ByVal value As String)
            Me._Cmt_Code = value
        End Set
    End Property
    Public Property Rpc_CardNo() As String
        Get
            Return Me._Rpc_CardNo
        End Get
        Set(ByVal value As String)
            Me._Rpc_CardNo = value
        End Set
    End Property
    Public Property Rpc_CardName() As String
        Get
            Return Me._Rpc_CardName
        End Get
        Set(ByVal value As String)
            Me._Rpc_CardName = value
        End Set
    End Property
    ''' <summary>
    ''' The expiry date defaults to DateTime.MinValue, and no comparison with any other date is
    ''' made.
    ''' </summary>
    Public Property Rpd_ExpiryDate() As DateTime
        Get
            Return Me._Rpd_ExpiryDate
        End Get
        Set(ByVal value As DateTime)
            Me._Rpd_ExpiryDate = value
        End Set
    End Property
    Public Property Mh_Code() As String
        Get
            Return Me._Mh_Code
        End Get
        Set(ByVal value As String)
            Me._Mh_Code = value
        End Set
    End Property
    Public Property Rpc_Machine() As String
        Get
            Return Me._Rpc_Machine
        End Get
        Set(ByVal value As String)
            Me._Rpc_Machine = value
        End Set
    End Property
    Public Property Rpc_OsUser() As String
        Get
            Return Me._Rpc_OsUser
        End Get
        Set(ByVal value As String)
            Me._Rpc_OsUser = value
        End Set
    End Property
    Public Property Rpc_Module() As String
        Get
            Return Me._Rpc_Module
        End Get
        Set(ByVal value As String)
            Me._Rpc_Module = value
        End Set
    End Property
    Public Property Rpc_InHouse() As String
        Get
            Return Me._Rpc_InHouse
        End Get
        Set(ByVal value As String)
            Me._Rpc_InHouse = value
        End Set
    End Property
    Public Property Rpc_OpdCode() As String
        Get
            Return Me._Rpc_OpdCode
        End Get
        Set(ByVal value As String)
            Me._Rpc_OpdCode = value
        End Set
    End Property
    Public Property Rpc_CardAppCode() As String
        Get
            Return Me._Rpc_CardAppCode
        End Get
        Set(ByVal value As String)
            Me._Rpc_CardAppCode = value
        End Set
    End Property
    Public Property Rpc_CcAuthCode() As String
        Get
            Return Me._Rpc_CcAuthCode
        End Get
        Set(ByVal value As String)
            Me._Rpc_CcAuthCode = value
        End Set
    End Property
    ''' <summary>
    ''' Rpn_CollectedCash and Rpn_BalanceCashReturn are independent. Collecting 500 against a
    ''' payable of 420 does not set the return to 80; the caller must store it.
    ''' </summary>
    Public Property Rpn_CollectedCash() As Decimal
        Get
            Return Me._Rpn_CollectedCash
        End Get
        Set(ByVal value As Decimal)
            Me._Rpn_CollectedCash = value
        End Set
    End Property
    Public Property Rpn_BalanceCashReturn() As Decimal
        Get
            Return Me._Rpn_BalanceCashReturn
        End Get
        Set(ByVal value As Decimal)
            Me._Rpn_BalanceCashReturn = value
        End Set
    End Property
    Public Property Rpc_CanRemark() As String
        Get
            Return Me._Rpc_CanRemark
        End Get
        Set(ByVal value As String)
            Me._Rpc_CanRemark = value
        End Set
    End Property
    ''' <summary>
    ''' CardAmt is a second card-related Decimal, separate from Rpn_Card, and both start at 0.
    ''' </summary>
    Public Property CardAmt() As Decimal
        Get
            Return Me._CardAmt
        End Get
        Set(ByVal value As Decimal)
            Me._CardAmt = value
        End Set
    End Property

    Public Property Rpc_Cnt() As String
        Get
            Return Me._Rpc_Cnt
        End Get
        Set(ByVal value As String)
            Me._Rpc_Cnt = value
        End Set
    End Property

    Public Property Pd_Code() As String
        Get
            Return Me._Pd_Code
        End Get
        Set(ByVal value As String)
            Me._Pd_Code = value
        End Set
    End Property
    Public Property Rpc_Scheme() As String
        Get
            Return Me._Rpc_Scheme
        End Get
        Set(ByVal value As String)
            Me._Rpc_Scheme = value
        End Set
    End Property
    ''' <summary>
    ''' Rpn_Deduct, Rpn_Copayment and Rpn_CopaymentPer return Strings that start empty.
    ''' </summary>
    Public Property Rpn_Deduct() As String
        Get
            Return Me._Rpn_Deduct
        End Get
        Set(ByVal value As String)
            Me._Rpn_Deduct = value
        End Set
    End Property
    Public Property Rpn_Copayment() As String
        Get
            Return Me._Rpn_Copayment
        End Get
        Set(ByVal value As String)
            Me._Rpn_Copayment = value
        End Set
    End Property
    Public Property Rpn_CopaymentPer() As String
        Get
            Return Me._Rpn_CopaymentPer
        End Get
        Set(ByVal value As String)
            Me._Rpn_CopaymentPer = value
        End Set
    End Property
    Public Property Dc_Code() As String
        Get
            Return Me._Dc_Code
        End Get
        Set(ByVal value As String)
            Me._Dc_Code = value
        End Set
    End Property
    ''' <summary>
    ''' slno is an Integer, so values outside the Int32 range cannot be assigned.
    ''' </summary>
    Public Property slno() As Integer
        Get
            Return Me._slno
        End Get
        Set(ByVal value As Integer)
            Me._slno = value
        End Set
    End Property
    Public Property Rpc_Code() As String
        Get
            Return Me._Rpc_Code
        End Get
        Set(ByVal value As String)
            Me._Rpc_Code = value
        End Set
    End Property
    Public Property Rpc_PtCode() As String
        Get
            Return Me._Rpc_PtCode
        End Get
        Set(ByVal value As String)
            Me._Rpc_PtCode = value
        End Set
    End Property
    Public Property Da_Code() As String
        Get
            Return Me._Da_Code
        End Get
        Set(ByVal value As String)
            Me._Da_Code = value
        End Set
    End Property
    Public Property firstname() As String
        Get
            Return Me._firstname
        End Get
        Set(ByVal value As String)
            Me._firstname = value
        End Set
    End Property
    Public Property sessioncode() As String
        Get
            Return Me._sessioncode
        End Get
        Set(ByVal value As String)
            Me._sessioncode = value
        End Set
    End Property
    Public Property tokenno() As String
        Get
            Return Me._tokenno
        End Get
        Set(ByVal value As String)
            Me._tokenno = value
        End Set
    End Property

    Public Property rpcslno() As String
        Get
            Return Me._rpcslno
        End Get
        Set(ByVal value As String)
            Me._rpcslno = value
        End Set
    End Property


    ''' <summary>
    ''' vsclno is separate storage from Vsc_SlNo and starts empty.
    ''' </summary>
    Public Property vsclno() As String
        Get
            Return Me._vsclno
        End Get
        Set(ByVal value As String)
            Me._vsclno = value
        End Set
    End Property
    Public Property rp_no() As String
        Get
            Return Me._rp_no
        End Get
        Set(ByVal value As String)
            Me._rp_no = value
        End Set
    End Property

    Public Property roomcode() As String
        Get
            Return Me._roomcode
        End Get
        Set(ByVal value As String)
            Me._roomcode = value
        End Set
    End Property

    ''' <summary>
    ''' IsEdited is not raised when other properties change; it stays False until set explicitly.
    ''' </summary>
    Public Property IsEdited() As Boolean
        Get
            Return Me._IsEdited
        End Get
        Set(ByVal value As Boolean)
            Me._IsEdited = value
        End Set
    End Property

    ''' <summary>
    ''' IsRemoved is set only by a caller, and no other member reads it here.
    ''' </summary>
    Public Property IsRemoved() As Boolean
        Get
            Return Me._IsRemoved
        End Get
        Set(ByVal value As Boolean)
            Me._IsRemoved = value
        End Set
    End Property

    ''' <summary>
    ''' IsSaved defaults to False on every new instance, because the constructor leaves it alone.
    ''' </summary>
    Public Property IsSaved() As Boolean
        Get
            Return Me._IsSaved
        End Get
        Set(ByVal value As Boolean)
            Me._IsSaved = value
        End Set
    End Property

    ''' <summary>
    ''' Returns Nothing on a new instance unless assigned, because the constructor skips emergency.
    ''' </summary>
    Public Property emergency() As String
        Get
            Return Me._emergency
        End Get
        Set(ByVal value As String)
            Me._emergency = value
        End Set
    End Property

    Public Property PUN_SLNO() As String
        Get
            Return Me._PUN_SLNO
        End Get
        Set(ByVal value As String)
            Me._PUN_SLNO = value
        End Set
    End Property

    Public Property APBK_BKSLNO() As String
        Get
            Return Me._APBK_BKSLNO
        End Get
        Set(ByVal value As String)
            Me._APBK_BKSLNO = value
        End Set
    End Property
    ''' <summary>
    ''' IsPortalRegistration returns a String that starts empty, not a Boolean.
    ''' </summary>
    Public Property IsPortalRegistration() As String
        Get
            Return Me._IsPortalRegistration
        End Get
        Set(ByVal value As String)
            Me._IsPortalRegistration = value
        End Set
    End Property
    ''' <summary>
    ''' VSD_APPTIME and VSD_TOAPPTIME default to DateTime.MinValue. A to-time earlier than the
    ''' from-time, such as 10:00 to 09:30, is stored unchanged.
    ''' </summary>
    Public Property VSD_APPTIME() As DateTime
        Get
            Return Me._VSD_APPTIME
        End Get
        Set(ByVal value As DateTime)
            Me._VSD_APPTIME = value
        End Set
    End Property
    Public Property VSD_TOAPPTIME() As DateTime
        Get
            Return Me._VSD_TOAPPTIME
        End Get
        Set(ByVal value As DateTime)
            Me._VSD_TOAPPTIME = value
        End Set
    End Property
End Class
