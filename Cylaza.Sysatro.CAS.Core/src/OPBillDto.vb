''' <summary>
''' Holds one flat record that callers fill and read back: string codes and identifiers, Double
''' amounts such as OPN_GROSS, OPN_DISCOUNT and OPN_NETAMT, the
''' OPN_CASH/OPN_CHEQUE/OPN_CARD/OPN_CREDIT split, three Date values, and a set of machine, user,
''' session and trc_/trn_ tracking strings. Each public property wraps one private backing field and
''' only stores or returns it, so no property reads or changes another and no total is worked out
''' here. Because the constructor seeds the defaults, a new instance returns "" or 0.0 rather than
''' Nothing. Values pass from whoever builds the instance to whoever reads it, and the class keeps
''' no rule tying them together.
''' </summary>
Public Class OPBillDto
    Inherits DTO
    ''' <summary>
    ''' Sets every String property to "" and every Double to 0.0 through the property setters, so a
    ''' new instance can be read or concatenated without a Nothing check. OPD_DATE, OPD_CHQDATE and
    ''' OPD_EXPDATE are not assigned here and keep the Date default, 1 January 0001 00:00:00
    ''' (Date.MinValue), until a caller sets them. Any String property added later needs a line here
    ''' too, or it starts as Nothing.
    ''' </summary>
    Public Sub New()
        Me.OPC_SLNO = ""
        Me.OP_NO = ""
        Me.OPC_CACR = ""
        Me.FOLIO = ""
        Me.OP_VISTNO = ""
        Me.PT_NO = ""
        Me.CU_CODE = ""
        Me.DO_CODE = ""
        Me.OPN_OPRECIPT = 0.0
        Me.OPN_SURGERY = 0.0
        Me.OPN_BILLING = 0.0
        Me.OPN_PHARMACY = 0.0
        Me.OPN_GROSS = 0.0
        Me.OPN_DISCOUNT = 0.0
        Me.OPN_ADVANCE = 0.0
        Me.OPN_NETAMT = 0.0
        Me.OPN_RECVD = 0.0
        Me.OPN_CANCEL = ""
        Me.US_CODE = ""
        Me.OPC_DESC = ""
        Me.OPC_FINYEAR = ""
        Me.BL_CODE = ""
        Me.CN_CODE = ""
        Me.OPN_REFUND = 0.0
        Me.INS_SLNO = ""
        Me.SC_CODE = ""
        Me.RPN_TOTDEDUCT = 0.0
        Me.RPN_TOTCOPAYMENT = 0.0
        Me.RPN_PTPAYABLE = 0.0
        Me.OPN_CASH = 0.0
        Me.OPN_CHEQUE = 0.0
        Me.OPC_CHQNO = ""
        Me.OPC_ACCNO = ""
        Me.OPC_BANK = ""
        Me.OPN_CARD = 0.0
        Me.OPC_CARDNO = ""
        Me.OPC_CARDNAME = ""
        Me.OPN_CREDIT = 0.0
        ' RPN_ORGCOPAYMENT gets "" rather than 0.0 because its property is a String, unlike
        ' RPN_TOTCOPAYMENT above it. The same holds for OPN_COLLEDCASH and OPN_BALANCECASHRETURN.
        Me.RPN_ORGCOPAYMENT = ""
        Me.OPC_INSCLAME = ""
        Me.OPC_EMPCODE = ""
        Me.PN_BILLSL = ""
        Me.INS_OPAPPROVALCODE = ""
        Me.OPC_MACHINE = ""
        Me.OPC_OSUSER = ""
        Me.OPC_MODULE = ""
        Me.OPC_CARDAPPCODE = ""
        Me.OPN_COLLEDCASH = ""
        Me.OPN_BALANCECASHRETURN = ""
        Me.BMC_CCAUTHCODE = ""
        Me.opc_visitcompletion = ""
        Me.CLOSED_US_CODE = ""
        Me.opn_orasid = ""
        Me.opn_oraSERIAL = ""
        Me.VSC_SLNOUNIQ = ""
        Me.Cur_Machine = ""
        Me.trc_module = ""
        Me.trc_screen = ""
        Me.trc_pkslno = ""
        Me.trc_MACHINE = ""
        Me.trc_OSUSER = ""
        Me.trc_EDUSCODE = ""
        Me.trn_orasid = ""
        Me.trn_oraserial = ""
        Me.Vsc_Websessionid = ""
        Me.Cur_Websessionid = ""
        Me.OPREQ_CANCEL = ""
        Me.RRC_SLNO = ""
        Me.OPREQ_APC_REASON = ""
        Me.OPREQ_PTNO = ""
    End Sub
    ''' <summary>
    ''' Every backing field follows this pattern: it is private, read only by its own getter and
    ''' written only by its own setter, which the constructor also goes through. Identifiers like
    ''' this one are Strings, so "00123" keeps its leading zeros and values compare as text, not
    ''' numbers: "9" sorts after "10".
    ''' </summary>
    Private _OPC_SLNO As String
    ''' <summary>
    ''' The setter stores whatever it is given, with no trimming, length check or Nothing check. A
    ''' caller can therefore replace the "" default with Nothing, and later readers have to allow
    ''' for that.
    ''' </summary>
    Public Property OPC_SLNO() As String
        Get
            Return _OPC_SLNO
        End Get
        Set(ByVal value As String)
            _OPC_SLNO = value
        End Set
    End Property

    Private _OP_NO As String
    Public Property OP_NO() As String
        Get
            Return _OP_NO
        End Get
        Set(ByVal value As String)
            _OP_NO = value
        End Set
    End Property

    Private _FOLIO As String
    Public Property FOLIO() As String
        Get
            Return _FOLIO
        End Get
        Set(ByVal value As String)
            _FOLIO = value
        End Set
    End Property

    Private _OPC_CACR As String
    Public Property OPC_CACR() As String
        Get
            Return _OPC_CACR
        End Get
        Set(ByVal value As String)
            _OPC_CACR = value
        End Set
    End Property

    ''' <summary>
    ''' Date is a value type, so OPD_DATE can never hold Nothing. Assigning Nothing in Visual Basic
    ''' stores Date.MinValue instead, and that is also what an unset instance returns. Code that
    ''' treats "no date" as a case has to test for Date.MinValue.
    ''' </summary>
    Private _OPD_DATE As Date
    Public Property OPD_DATE() As Date
        Get
            Return _OPD_DATE
        End Get
        Set(ByVal value As Date)
            _OPD_DATE = value
        End Set
    End Property

    Private _OP_VISTNO As String
    Public Property OP_VISTNO() As String
        Get
            Return _OP_VISTNO
        End Get
        Set(ByVal value As String)
            _OP_VISTNO = value
        End Set
    End Property

    Private _PT_NO As String
    Public Property PT_NO() As String
        Get
            Return _PT_NO
        End Get
        Set(ByVal value As String)
            _PT_NO = value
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
    ''' Amounts are Double, which is binary floating point: adding 0.1 and 0.2 gives
    ''' 0.30000000000000004. Totals built from these properties therefore compare reliably only
    ''' after rounding, for example with Math.Round(value, 2).
    ''' </summary>
    Private _OPN_OPRECIPT As Double
    Public Property OPN_OPRECIPT() As Double
        Get
            Return _OPN_OPRECIPT
        End Get
        Set(ByVal value As Double)
            _OPN_OPRECIPT = value
        End Set
    End Property

    Private _OPN_SURGERY As Double
    Public Property OPN_SURGERY() As Double
        Get
            Return _OPN_SURGERY
        End Get
        Set(ByVal value As Double)
            _OPN_SURGERY = value
        End Set
    End Property

    Private _OPN_BILLING As Double
    Public Property OPN_BILLING() As Double
        Get
            Return _OPN_BILLING
        End Get
        Set(ByVal value As Double)
            _OPN_BILLING = value
        End Set
    End Property

    Private _OPN_PHARMACY As Double
    Public Property OPN_PHARMACY() As Double
        Get
            Return _OPN_PHARMACY
        End Get
        Set(ByVal value As Double)
            _OPN_PHARMACY = value
        End Set
    End Property

    ''' <summary>
    ''' OPN_GROSS is stored exactly as given. Nothing here adds OPN_OPRECIPT, OPN_SURGERY,
    ''' OPN_BILLING and OPN_PHARMACY into it, so each keeps whatever the caller set, even if they
    ''' disagree.
    ''' </summary>
    Private _OPN_GROSS As Double
    Public Property OPN_GROSS() As Double
        Get
            Return _OPN_GROSS
        End Get
        Set(ByVal value As Double)
            _OPN_GROSS = value
        End Set
    End Property

    Private _OPN_DISCOUNT As Double
    Public Property OPN_DISCOUNT() As Double
        Get
            Return _OPN_DISCOUNT
        End Get
        Set(ByVal value As Double)
            _OPN_DISCOUNT = value
        End Set
    End Property

    Private _OPN_ADVANCE As Double
    Public Property OPN_ADVANCE() As Double
        Get
            Return _OPN_ADVANCE
        End Get
        Set(ByVal value As Double)
            _OPN_ADVANCE = value
        End Set
    End Property

    ''' <summary>
    ''' OPN_NETAMT is just as independent: setting OPN_GROSS to 500 and OPN_DISCOUNT to 50 leaves
    ''' OPN_NETAMT at 0.0 until a caller assigns 450 or another value itself.
    ''' </summary>
    Private _OPN_NETAMT As Double
    Public Property OPN_NETAMT() As Double
        Get
            Return _OPN_NETAMT
        End Get
        Set(ByVal value As Double)
            _OPN_NETAMT = value
        End Set
    End Property

    Private _OPN_RECVD As Double
    Public Property OPN_RECVD() As Double
        Get
            Return _OPN_RECVD
        End Get
        Set(ByVal value As Double)
            _OPN_RECVD = value
        End Set
    End Property

    ''' <summary>
    ''' OPN_CANCEL is a String starting at "", even though it shares the OPN_ prefix with the Double
    ''' amounts. Whatever marker a caller puts here is matched as text, letter case and spaces
    ''' included.
    ''' </summary>
    Private _OPN_CANCEL As String
    Public Property OPN_CANCEL() As String
        Get
            Return _OPN_CANCEL
        End Get
        Set(ByVal value As String)
            _OPN_CANCEL = value
        End Set
    End Property

    Private _US_CODE As String
    Public Property US_CODE() As String
        Get
            Return _US_CODE
        End Get
        Set(ByVal value As String)
            _US_CODE = value
        End Set
    End Property

    Private _OPC_DESC As String
    Public Property OPC_DESC() As String
        Get
            Return _OPC_DESC
        End Get
        Set(ByVal value As String)
            _OPC_DESC = value
        End Set
    End Property

    Private _OPC_FINYEAR As String
    Public Property OPC_FINYEAR() As String
        Get
            Return _OPC_FINYEAR
        End Get
        Set(ByVal value As String)
            _OPC_FINYEAR = value
        End Set
    End Property

    Private _BL_CODE As String
    Public Property BL_CODE() As String
        Get
            Return _BL_CODE
        End Get
        Set(ByVal value As String)
            _BL_CODE = value
        End Set
    End Property

    Private _CN_CODE As String
    Public Property CN_CODE() As String
        Get
            Return _CN_CODE
        End Get
        Set(ByVal value As String)
            _CN_CODE = value
        End Set
    End Property

    Private _OPN_REFUND As Double
    Public Property OPN_REFUND() As Double
        Get
            Return _OPN_REFUND
        End Get
        Set(ByVal value As Double)
            _OPN_REFUND = value
        End Set
    End Property

    Private _INS_SLNO As String
    Public Property INS_SLNO() As String
        Get
            Return _INS_SLNO
        End Get
        Set(ByVal value As String)
            _INS_SLNO = value
        End Set
    End Property

    Private _SC_CODE As String
    Public Property SC_CODE() As String
        Get
            Return _SC_CODE
        End Get
        Set(ByVal value As String)
            _SC_CODE = value
        End Set
    End Property

    Private _RPN_TOTDEDUCT As Double
    Public Property RPN_TOTDEDUCT() As Double
        Get
            Return _RPN_TOTDEDUCT
        End Get
        Set(ByVal value As Double)
            _RPN_TOTDEDUCT = value
        End Set
    End Property

    Private _RPN_TOTCOPAYMENT As Double
    Public Property RPN_TOTCOPAYMENT() As Double
        Get
            Return _RPN_TOTCOPAYMENT
        End Get
        Set(ByVal value As Double)
            _RPN_TOTCOPAYMENT = value
        End Set
    End Property

    ''' <summary>
    ''' RPN_PTPAYABLE is not derived from RPN_TOTDEDUCT or RPN_TOTCOPAYMENT; all three are separate
    ''' stored numbers.
    ''' </summary>
    Private _RPN_PTPAYABLE As Double
    Public Property RPN_PTPAYABLE() As Double
        Get
            Return _RPN_PTPAYABLE
        End Get
        Set(ByVal value As Double)
            _RPN_PTPAYABLE = value
        End Set
    End Property

    ''' <summary>
    ''' The OPN_CASH, OPN_CHEQUE, OPN_CARD and OPN_CREDIT split is not checked against OPN_RECVD or
    ''' OPN_NETAMT. For example, 300 cash plus 200 card with OPN_RECVD left at 0.0 is a state the
    ''' object accepts.
    ''' </summary>
    Private _OPN_CASH As Double
    Public Property OPN_CASH() As Double
        Get
            Return _OPN_CASH
        End Get
        Set(ByVal value As Double)
            _OPN_CASH = value
        End Set
    End Property

    Private _OPN_CHEQUE As Double
    Public Property OPN_CHEQUE() As Double
        Get
            Return _OPN_CHEQUE
        End Get
        Set(ByVal value As Double)
            _OPN_CHEQUE = value
        End Set
    End Property

    Private _OPC_CHQNO As String
    Public Property OPC_CHQNO() As String
        Get
            Return _OPC_CHQNO
        End Get
        Set(ByVal value As String)
            _OPC_CHQNO = value
        End Set
    End Property

    ''' <summary>
    ''' OPD_CHQDATE starts as Date.MinValue even when no cheque data is present, because the
    ''' constructor sets OPC_CHQNO to "" but leaves this date alone.
    ''' </summary>
    Private _OPD_CHQDATE As Date
    Public Property OPD_CHQDATE() As Date
        Get
            Return _OPD_CHQDATE
        End Get
        Set(ByVal value As Date)
            _OPD_CHQDATE = value
        End Set
    End Property

    Private _OPC_ACCNO As String
    Public Property OPC_ACCNO() As String
        Get
            Return _OPC_ACCNO
        End Get
        Set(ByVal value As String)
            _OPC_ACCNO = value
        End Set
    End Property

    Private _OPC_BANK As String
    Public Property OPC_BANK() As String
        Get
            Return _OPC_BANK
        End Get
        Set(ByVal value As String)
            _OPC_BANK = value
        End Set
    End Property

    Private _OPN_CARD As Double
    Public Property OPN_CARD() As Double
        Get
            Return _OPN_CARD
        End Get
        Set(ByVal value As Double)
            _OPN_CARD = value
        End Set
    End Property

    ''' <summary>
    ''' OPD_EXPDATE follows the same rule: unset means Date.MinValue, never Nothing.
    ''' </summary>
    Private _OPD_EXPDATE As Date
    Public Property OPD_EXPDATE() As Date
        Get
            Return _OPD_EXPDATE
        End Get
        Set(ByVal value As Date)
            _OPD_EXPDATE = value
        End Set
    End Property

    Private _OPC_CARDNO As String
    Public Property OPC_CARDNO() As String
        Get
            Return _OPC_CARDNO
        End Get
        Set(ByVal value As String)
            _OPC_CARDNO = value
        End Set
    End Property

    Private _OPC_CARDNAME As String
    Public Property OPC_CARDNAME() As String
        Get
            Return _OPC_CARDNAME
        End Get
        Set(ByVal value As String)
            _OPC_CARDNAME = value
        End Set
    End Property

    Private _OPN_CREDIT As Double
    Public Property OPN_CREDIT() As Double
        Get
            Return _OPN_CREDIT
        End Get
        Set(ByVal value As Double)
            _OPN_CREDIT = value
        End Set
    End Property

    ''' <summary>
    ''' RPN_ORGCOPAYMENT is a String while RPN_TOTCOPAYMENT is a Double, so arithmetic with it needs
    ''' a parse such as Double.TryParse. The "" default makes that parse return False, so the empty
    ''' case needs its own branch.
    ''' </summary>
    Private _RPN_ORGCOPAYMENT As String
    Public Property RPN_ORGCOPAYMENT() As String
        Get
            Return _RPN_ORGCOPAYMENT
        End Get
        Set(ByVal value As String)
            _RPN_ORGCOPAYMENT = value
        End Set
    End Property

    Private _OPC_INSCLAME As String
    Public Property OPC_INSCLAME() As String
        Get
            Return _OPC_INSCLAME
        End Get
        Set(ByVal value As String)
            _OPC_INSCLAME = value
        End Set
    End Property

    Private _OPC_EMPCODE As String
    Public Property OPC_EMPCODE() As String
        Get
            Return _OPC_EMPCODE
        End Get
        Set(ByVal value As String)
            _OPC_EMPCODE = value
        End Set
    End Property

    Private _PN_BILLSL As String
    Public Property PN_BILLSL() As String
        Get
            Return _PN_BILLSL
        End Get
        Set(ByVal value As String)
            _PN_BILLSL = value
        End Set
    End Property

    Private _INS_OPAPPROVALCODE As String
    Public Property INS_OPAPPROVALCODE() As String
        Get
            Return _INS_OPAPPROVALCODE
        End Get
        Set(ByVal value As String)
            _INS_OPAPPROVALCODE = value
        End Set
    End Property

    Private _OPC_MACHINE As String
    Public Property OPC_MACHINE() As String
        Get
            Return _OPC_MACHINE
        End Get
        Set(ByVal value As String)
            _OPC_MACHINE = value
        End Set
    End Property

    Private _OPC_OSUSER As String
    Public Property OPC_OSUSER() As String
        Get
            Return _OPC_OSUSER
        End Get
        Set(ByVal value As String)
            _OPC_OSUSER = value
        End Set
    End Property

    Private _OPC_MODULE As String
    Public Property OPC_MODULE() As String
        Get
            Return _OPC_MODULE
        End Get
        Set(ByVal value As String)
            _OPC_MODULE = value
        End Set
    End Property

    Private _OPC_CARDAPPCODE As String
    Public Property OPC_CARDAPPCODE() As String
        Get
            Return _OPC_CARDAPPCODE
        End Get
        Set(ByVal value As String)
            _OPC_CARDAPPCODE = value
        End Set
    End Property

    ''' <summary>
    ''' OPN_COLLEDCASH and OPN_BALANCECASHRETURN, below, are also Strings that start at "". The
    ''' class never relates them to OPN_CASH or to each other.
    ''' </summary>
    Private _OPN_COLLEDCASH As String
    Public Property OPN_COLLEDCASH() As String
        Get
            Return _OPN_COLLEDCASH
        End Get
        Set(ByVal value As String)
            _OPN_COLLEDCASH = value
        End Set
    End Property

    Private _OPN_BALANCECASHRETURN As String
    Public Property OPN_BALANCECASHRETURN() As String
        Get
            Return _OPN_BALANCECASHRETURN
        End Get
        Set(ByVal value As String)
            _OPN_BALANCECASHRETURN = value
        End Set
    End Property

    Private _BMC_CCAUTHCODE As String
    Public Property BMC_CCAUTHCODE() As String
        Get
            Return _BMC_CCAUTHCODE
        End Get
        Set(ByVal value As String)
            _BMC_CCAUTHCODE = value
        End Set
    End Property

    Private _opc_visitcompletion As String
    Public Property opc_visitcompletion() As String
        Get
            Return _opc_visitcompletion
        End Get
        Set(ByVal value As String)
            _opc_visitcompletion = value
        End Set
    End Property

    Private _CLOSED_US_CODE As String
    Public Property CLOSED_US_CODE() As String
        Get
            Return _CLOSED_US_CODE
        End Get
        Set(ByVal value As String)
            _CLOSED_US_CODE = value
        End Set
    End Property

    ''' <summary>
    ''' Visual Basic names are case-insensitive, so opn_orasid and a new OPN_ORASID could not both
    ''' exist. A property added later has to differ in more than letter case from every name here,
    ''' including the mixed-case opn_, trc_, trn_ and Vsc_ names.
    ''' </summary>
    Private _opn_orasid As String
    Public Property opn_orasid() As String
        Get
            Return _opn_orasid
        End Get
        Set(ByVal value As String)
            _opn_orasid = value
        End Set
    End Property

    Private _opn_oraSERIAL As String
    Public Property opn_oraSERIAL() As String
        Get
            Return _opn_oraSERIAL
        End Get
        Set(ByVal value As String)
            _opn_oraSERIAL = value
        End Set
    End Property

    Private _VSC_SLNOUNIQ As String
    Public Property VSC_SLNOUNIQ() As String
        Get
            Return _VSC_SLNOUNIQ
        End Get
        Set(ByVal value As String)
            _VSC_SLNOUNIQ = value
        End Set
    End Property

    ''' <summary>
    ''' Cur_Machine, OPC_MACHINE and trc_MACHINE are three separate fields. Setting one leaves the
    ''' others at "" or at whatever value they last received.
    ''' </summary>
    Private _Cur_Machine As String
    Public Property Cur_Machine() As String
        Get
            Return _Cur_Machine
        End Get
        Set(ByVal value As String)
            _Cur_Machine = value
        End Set
    End Property

    ''' <summary>
    ''' The trc_ group (module, screen, pkslno, MACHINE, OSUSER, EDUSCODE) and the trn_ pair are
    ''' plain strings. They have no link to the OPC_ or opn_ fields with similar names, so filling
    ''' one set does not fill the other.
    ''' </summary>
    Private _trc_module As String
    Public Property trc_module() As String
        Get
            Return _trc_module
        End Get
        Set(ByVal value As String)
            _trc_module = value
        End Set
    End Property

    Private _trc_screen As String
    Public Property trc_screen() As String
        Get
            Return _trc_screen
        End Get
        Set(ByVal value As String)
            _trc_screen = value
        End Set
    End Property

    Private _trc_pkslno As String
    Public Property trc_pkslno() As String
        Get
            Return _trc_pkslno
        End Get
        Set(ByVal value As String)
            _trc_pkslno = value
        End Set
    End Property

    Private _trc_MACHINE As String
    Public Property trc_MACHINE() As String
        Get
            Return _trc_MACHINE
        End Get
        Set(ByVal value As String)
            _trc_MACHINE = value
        End Set
    End Property

    Private _trc_OSUSER As String
    Public Property trc_OSUSER() As String
        Get
            Return _trc_OSUSER
        End Get
        Set(ByVal value As String)
            _trc_OSUSER = value
        End Set
    End Property

    Private _trc_EDUSCODE As String
    Public Property trc_EDUSCODE() As String
        Get
            Return _trc_EDUSCODE
        End Get
        Set(ByVal value As String)
            _trc_EDUSCODE = value
        End Set
    End Property

    ''' <summary>
    ''' trn_orasid and trn_oraserial are kept apart from opn_orasid and opn_oraSERIAL. Any copying
    ''' from one pair to the other is left to the caller.
    ''' </summary>
    Private _trn_orasid As String
    Public Property trn_orasid() As String
        Get
            Return _trn_orasid
        End Get
        Set(ByVal value As String)
            _trn_orasid = value
        End Set
    End Property

    Private _trn_oraserial As String
    Public Property trn_oraserial() As String
        Get
            Return _trn_oraserial
        End Get
        Set(ByVal value As String)
            _trn_oraserial = value
        End Set
    End Property

    Private _Vsc_Websessionid As String
    Public Property Vsc_Websessionid() As String
        Get
            Return _Vsc_Websessionid
        End Get
        Set(ByVal value As String)
            _Vsc_Websessionid = value
        End Set
    End Property

    ''' <summary>
    ''' Vsc_Websessionid and Cur_Websessionid are stored separately, and no code here compares them.
    ''' Any check that the two match belongs to callers.
    ''' </summary>
    Private _Cur_Websessionid As String
    Public Property Cur_Websessionid() As String
        Get
            Return _Cur_Websessionid
        End Get
        Set(ByVal value As String)
            _Cur_Websessionid = value
        End Set
    End Property

    ''' <summary>
    ''' OPREQ_CANCEL, RRC_SLNO, OPREQ_APC_REASON and OPREQ_PTNO close the class. OPREQ_PTNO is
    ''' independent of PT_NO, so the two may hold different values at the same time.
    ''' </summary>
    Private _OPREQ_CANCEL As String
    Public Property OPREQ_CANCEL() As String
        Get
            Return _OPREQ_CANCEL
        End Get
        Set(ByVal value As String)
            _OPREQ_CANCEL = value
        End Set
    End Property

    Private _RRC_SLNO As String
    Public Property RRC_SLNO() As String
        Get
            Return _RRC_SLNO
        End Get
        Set(ByVal value As String)
            _RRC_SLNO = value
        End Set
    End Property

    Private _OPREQ_APC_REASON As String
    Public Property OPREQ_APC_REASON() As String
        Get
            Return _OPREQ_APC_REASON
        End Get
        Set(ByVal value As String)
            _OPREQ_APC_REASON = value
        End Set
    End Property

    Private _OPREQ_PTNO As String
    Public Property OPREQ_PTNO() As String
        Get
            Return _OPREQ_PTNO
        End Get
        Set(ByVal value As String)
            _OPREQ_PTNO = value
        End Set
    End Property

End Class
