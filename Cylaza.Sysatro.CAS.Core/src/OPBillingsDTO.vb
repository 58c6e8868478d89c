''' <summary>
''' Carries the values of one receipt and has no behaviour beyond the defaults set in New. Most
''' amounts are String and only the tax members and the advance are Double. A caller must convert
''' the string amounts before any arithmetic and must not assume the two groups share a format.
''' </summary>
Public Class OPBillingsDTO
    Inherits DTO
    ''' <summary>
    ''' _BL_CODE and _RPC_TYPE share one String declaration, so changing the type of only one of
    ''' them means splitting this line. Like every String field here, both hold Nothing from the
    ''' runtime default until New assigns "" to them through their properties.
    ''' </summary>
    Private _BL_CODE, _RPC_TYPE As String
    Private _PT_NO As String
    Private _SA_CODE As String
    Private _PTC_NAME As String
    Private _RPC_CACR As String
    Private _CU_CODE As String
    ''' <summary>
    ''' _DO_CODE and _RPN_NETAMT share one String declaration. Changing the type of either means
    ''' splitting this line first.
    ''' </summary>
    Private _DO_CODE, _RPN_NETAMT As String
    ''' <summary>
    ''' Date is a value type, so this field can never hold Nothing. Assigning Nothing to RPD_DATE
    ''' stores Date.MinValue, the same value an untouched instance already carries, so after that
    ''' assignment the two cases cannot be told apart.
    ''' </summary>
    Private _RPD_DATE As Date
    Private _RP_NO As String
    Private _RPC_ENT As String
    Private _CN_CODE As String
    Private _RPC_SLNO As String
    ''' <summary>
    ''' All six amounts on this line share one String declaration. Giving any of them a numeric type
    ''' means splitting the declaration, and the matching "" default in New would then no longer
    ''' compile under Option Strict.
    ''' </summary>
    Private _RPN_GROAMT, _RPN_DISAMT, _RPN_REFUND, _RPN_COLLECTED, _RPN_ADJPAID, _RPN_ADJRECV As String
    ''' <summary>
    ''' _RPC_CANCEL shares this String declaration with two amount fields. Retyping _RPN_BALANCE or
    ''' _RPN_OUTSTAND as a number means splitting the line so that _RPC_CANCEL keeps its String type
    ''' and its "" default in New still compiles.
    ''' </summary>
    Private _RPN_BALANCE, _RPN_OUTSTAND, _RPC_CANCEL As String
    Private _US_CODE As String
    Private _RPC_PATIENT As String
    Private _RPC_FINYEAR As String
    Private _RPC_WESTBILL As String
    Private _RPC_COLLPRINT As String
    Private _RPC_CASHTYPE As String
    Private _RPC_NAME As String
    Private _RPC_ACCNO As String
    ''' <summary>
    ''' _RPD_CHQDATE and _RPD_EXPDATE are Date fields declared among String fields. Their
    ''' Date.MinValue default differs from the "" their String neighbours receive, so an emptiness
    ''' check written for one kind does not work for the other.
    ''' </summary>
    Private _RPD_CHQDATE As Date
    Private _RPC_CARDNO As String
    Private _RPD_EXPDATE As Date
    Private _RPC_CARDNAME As String
    Private _RPC_NO As String
    Private _VSC_SLNO As String
    Private _RPN_TOTDEDUCT As String
    Private _RPN_TOTCOPAYMENT As String
    Private _RPN_PTPAYABLE As String
    Private _RPN_CREDIT As String
    Private _RPN_CASH As String
    Private _RPN_CARD As String
    Private _RPN_CHEQUE As String
    Private _INS_SLNO As String
    Private _SC_CODE As String
    Private _RPN_ROUND As String
    Private _RPC_ESIBILLNO As String
    Private _RPC_ESINO As String
    ''' <summary>
    ''' _RPD_ESIADMOPDATE and _RPD_ESIDISDATE are String, not Date, unlike the other RPD fields.
    ''' Date.Parse on their "" default throws FormatException, while Date.TryParse returns False and
    ''' leaves its output at Date.MinValue, so TryParse is the one that copes with an unset value.
    ''' </summary>
    Private _RPD_ESIADMOPDATE As String
    Private _RPD_ESIDISDATE As String
    Private _MH_CODE As String
    Private _RPC_MACHINE As String
    Private _RPC_OSUSER As String
    Private _RPC_MODULE As String
    Private _RPC_INHOUSE As String
    Private _RPC_PTCODE As String
    Private _RPC_CCAUTHCODE As String
    Private _RPC_CARDAPPCODE As String
    Private _RPN_COLLEDCASH As String
    Private _RPN_BALANCECASHRETURN As String
    Private _RPC_CANREMARKS As String
    ''' <summary>
    ''' _RPD_EDDATE is a Date that New never assigns. Date.MinValue is earlier than every other
    ''' Date, so when receipts are ordered by this field the unset ones always come first.
    ''' </summary>
    Private _RPD_EDDATE As Date
    Private _RPC_COPERBASEDON As String
    Private _RPN_ACTCREDIT As String
    ''' <summary>
    ''' _RPD_COLLDATE keeps both a day and a time of day. Two values on the same day but at
    ''' different times compare unequal with =, so compare the .Date parts when only the day
    ''' matters.
    ''' </summary>
    Private _RPD_COLLDATE As Date
    Private _RPC_COLLUSCODE As String
    Private _RPC_COLLCNCODE As String
    Private _Rpc_Banktranstype As String
    Private _Bp_Code As String
    Private _Bkc_Code As String
    Private _Sw_Code As String
    ''' <summary>
    ''' From here to _RPN_ADVANCE every field is Double except _RPC_TAXONNET. A Double setter
    ''' accepts negatives, NaN and the infinities without complaint, and NaN = NaN is False, so a
    ''' NaN that gets in makes every equality check on it fail.
    ''' </summary>
    Private _RPN_TOTTAX As Double
    Private _RPN_TOTTAXCH As Double
    Private _RPN_TOTTAXCR As Double
    ''' <summary>
    ''' _RPC_TAXONNET sits among the Double tax fields but is a String. Moving it into a numeric
    ''' declaration would make its "" default in New fail, at compile time under Option Strict On or
    ''' as InvalidCastException at run time otherwise.
    ''' </summary>
    Private _RPC_TAXONNET As String
    Private _RPN_TAXSPLIT1 As Double
    Private _RPN_TAXSPLIT2 As Double
    Private _RPN_TAXSPLIT1CH As Double
    Private _RPN_TAXSPLIT2CH As Double
    Private _RPN_TAXSPLIT1CR As Double
    Private _RPN_TAXSPLIT2CR As Double
    ''' <summary>
    ''' _RPN_ADVANCE is a Double while the cash, card and cheque amounts are Strings, so combining
    ''' them needs an explicit conversion. With RPN_CASH = "100" and RPN_ADVANCE = 50,
    ''' CDbl(RPN_CASH) + RPN_ADVANCE gives 150, once the "" case has been handled.
    ''' </summary>
    Private _RPN_ADVANCE As Double
    Private _Rpc_Staffcredit As String
    Private _Rpc_EmpCode As String

    ''' <summary>
    ''' Every String member is set to "" and every Double to 0, so a fresh instance never returns
    ''' Nothing for them. The Date members are not set here and keep the Date default of 1 January
    ''' 0001 at midnight (Date.MinValue). Compare against Date.MinValue to tell an unset date from a
    ''' real one.
    ''' </summary>
    Public Sub New()
        ' The defaults are assigned through the public properties, not the backing fields. With
        ' the present plain setters this makes no difference. But any check added to a setter
        ' later will also run during construction, once for each of these empty or zero values.
        BL_CODE = ""
        RPC_TYPE = ""
        PT_NO = ""
        SA_CODE = ""
        PTC_NAME = ""
        RPC_CACR = ""
        CU_CODE = ""
        DO_CODE = ""
        ' An amount that has not been set is the empty string, not "0". CDbl("") throws
        ' InvalidCastException and Double.Parse("") throws FormatException, so any reader that
        ' converts these amounts must treat "" as zero itself.
        RPN_NETAMT = ""
        ' RP_NO and the other text fields receive "" rather than Nothing, so on a fresh instance
        ' String.IsNullOrEmpty and a plain = "" test give the same answer.
        RP_NO = ""
        RPC_ENT = ""
        CN_CODE = ""
        RPC_SLNO = ""
        RPN_GROAMT = ""
        RPN_DISAMT = ""
        RPN_REFUND = ""
        RPN_COLLECTED = ""
        RPN_ADJPAID = ""
        RPN_ADJRECV = ""
        RPN_BALANCE = ""
        RPN_OUTSTAND = ""
        RPC_CANCEL = ""
        US_CODE = ""
        RPC_PATIENT = ""
        RPC_FINYEAR = ""
        RPC_WESTBILL = ""
        RPC_COLLPRINT = ""
        RPC_CASHTYPE = ""
        RPC_NAME = ""
        RPC_ACCNO = ""
        RPC_CARDNO = ""
        RPC_CARDNAME = ""
        RPC_NO = ""
        VSC_SLNO = ""
        RPN_TOTDEDUCT = ""
        RPN_TOTCOPAYMENT = ""
        RPN_PTPAYABLE = ""
        RPN_CREDIT = ""
        RPN_CASH = ""
        RPN_CARD = ""
        RPN_CHEQUE = ""
        INS_SLNO = ""
        SC_CODE = ""
        RPN_ROUND = ""
        RPC_ESIBILLNO = ""
        RPC_ESINO = ""
        ' These two are strings that default to "", unlike the other RPD members, which are Date.
        ' Nothing here parses or validates them, so their text format is whatever the caller
        ' writes.
        RPD_ESIADMOPDATE = ""
        RPD_ESIDISDATE = ""
        MH_CODE = ""
        RPC_MACHINE = ""
        RPC_OSUSER = ""
        RPC_MODULE = ""
        RPC_INHOUSE = ""
        RPC_PTCODE = ""
        RPC_CCAUTHCODE = ""
        RPC_CARDAPPCODE = ""
        RPN_COLLEDCASH = ""
        RPN_BALANCECASHRETURN = ""
        RPC_CANREMARKS = ""
        RPC_COPERBASEDON = ""
        RPN_ACTCREDIT = ""
        RPC_COLLUSCODE = ""
        RPC_COLLCNCODE = ""
        Rpc_Banktranstype = ""
        Bp_Code = ""
        Bkc_Code = ""
        Sw_Code = ""
        ' The tax totals, tax splits and advance are Double and start at 0 rather than "". Double
        ' sums carry binary rounding: 0.1 + 0.2 gives 0.30000000000000004. Round to the required
        ' decimals before comparing or totalling them.
        RPN_TOTTAX = 0
        RPN_TOTTAXCH = 0
        RPN_TOTTAXCR = 0
        ' This is the only String assignment in the numeric block. It must stay "" and not 0,
        ' because Option Strict On rejects an implicit Integer to String conversion.
        RPC_TAXONNET = ""
        RPN_TAXSPLIT1 = 0
        RPN_TAXSPLIT2 = 0
        RPN_TAXSPLIT1CH = 0
        RPN_TAXSPLIT2CH = 0
        RPN_TAXSPLIT1CR = 0
        RPN_TAXSPLIT2CR = 0
        RPN_ADVANCE = 0
        Rpc_Staffcredit = ""
        ' A new member needs a field, a property and a default line here. A String member left out
        ' of New stays Nothing, so callers relying on the "" default would get Nothing for it.
        Rpc_EmpCode = ""
    End Sub

    ''' <summary>
    ''' Each property is a plain pass-through, so a setter stores Nothing as readily as text and the
    ''' getter then returns Nothing despite the "" set in New. In VB, BL_CODE = "" is True for both
    ''' Nothing and "", but BL_CODE.Length or BL_CODE.Trim() throws NullReferenceException on
    ''' Nothing.
    ''' </summary>
    Public Property BL_CODE() As String
        Get
            Return _BL_CODE
        End Get
        Set(ByVal Value As String)
            _BL_CODE = Value
        End Set
    End Property
    Public Property RPC_TYPE() As String
        Get
            Return _RPC_TYPE
        End Get
        Set(ByVal Value As String)
            _RPC_TYPE = Value
        End Set
    End Property
    Public Property PT_NO() As String
        Get
            Return _PT_NO
        End Get
        Set(ByVal Value As String)
            _PT_NO = Value
        End Set
    End Property
    Public Property SA_CODE() As String
        Get
            Return _SA_CODE
        End Get
        Set(ByVal Value As String)
            _SA_CODE = Value
        End Set
    End Property
    Public Property PTC_NAME() As String
        Get
            Return _PTC_NAME
        End Get
        Set(ByVal Value As String)
            _PTC_NAME = Value
        End Set
    End Property
    Public Property RPC_CACR() As String
        Get
            Return _RPC_CACR
        End Get
        Set(ByVal Value As String)
            _RPC_CACR = Value
        End Set
    End Property
    Public Property CU_CODE() As String
        Get
            Return _CU_CODE
        End Get
        Set(ByVal Value As String)
            _CU_CODE = Value
        End Set
    End Property
    Public Property DO_CODE() As String
        Get
            Return _DO_CODE
        End Get
        Set(ByVal Value As String)
            _DO_CODE = Value
        End Set
    End Property
    ''' <summary>
    ''' Conversion rules matter for this and the other String amounts. Val("1,250.00") returns 1,
    ''' because Val stops at the comma, and Val("") returns 0. CDbl and Double.Parse follow the
    ''' current culture, so "12.50" is read as 1250 where the comma is the decimal separator and the
    ''' period groups digits.
    ''' </summary>
    Public Property RPN_NETAMT() As String
        Get
            Return _RPN_NETAMT
        End Get
        Set(ByVal Value As String)
            _RPN_NETAMT = Value
        End Set
    End Property
    ''' <summary>
    ''' New leaves this at Date.MinValue, so a receipt whose date was never assigned still carries 1
    ''' January 0001 rather than Nothing.
    ''' </summary>
    Public Property RPD_DATE() As Date
        Get
            Return _RPD_DATE
        End Get
        Set(ByVal Value As Date)
            _RPD_DATE = Value
        End Set
    End Property
    Public Property RP_NO() As String
        Get
            Return _RP_NO
        End Get
        Set(ByVal Value As String)
            _RP_NO = Value
        End Set
    End Property
    Public Property RPC_ENT() As String
        Get
            Return _RPC_ENT
        End Get
        Set(ByVal Value As String)
            _RPC_ENT = Value
        End Set
    End Property
    Public Property CN_CODE() As String
        Get
            Return _CN_CODE
        End Get
        Set(ByVal Value As String)
            _CN_CODE = Value
        End Set
    End Property
    ''' <summary>
    ''' RPC_SLNO is stored as text, so leading zeros survive and "007" and "7" are different values.
    ''' Ordering by this property compares character by character, which puts "10" before "9".
    ''' </summary>
    Public Property RPC_SLNO() As String
        Get
            Return _RPC_SLNO
        End Get
        Set(ByVal Value As String)
            _RPC_SLNO = Value
        End Set
    End Property
    ''' <summary>
    ''' RPN_GROAMT, RPN_DISAMT and RPN_NETAMT are stored independently. No setter derives one from
    ''' the others, so a caller that changes one is responsible for keeping the rest consistent.
    ''' </summary>
    Public Property RPN_GROAMT() As String
        Get
            Return _RPN_GROAMT
        End Get
        Set(ByVal Value As String)
            _RPN_GROAMT = Value
        End Set
    End Property
    Public Property RPN_DISAMT() As String
        Get
            Return _RPN_DISAMT
        End Get
        Set(ByVal Value As String)
            _RPN_DISAMT = Value
        End Set
    End Property
    Public Property RPN_REFUND() As String
        Get
            Return _RPN_REFUND
        End Get
        Set(ByVal Value As String)
            _RPN_REFUND = Value
        End Set
    End Property
    Public Property RPN_COLLECTED() As String
        Get
            Return _RPN_COLLECTED
        End Get
        Set(ByVal Value As String)
            _RPN_COLLECTED = Value
        End Set
    End Property
    Public Property RPN_ADJPAID() As String
        Get
            Return _RPN_ADJPAID
        End Get
        Set(ByVal Value As String)
            _RPN_ADJPAID = Value
        End Set
    End Property
    Public Property RPN_ADJRECV() As String
        Get
            Return _RPN_ADJRECV
        End Get
        Set(ByVal Value As String)
            _RPN_ADJRECV = Value
        End Set
    End Property
    ''' <summary>
    ''' RPN_BALANCE is a String, so comparing two balances with &lt; or &gt; compares text. "9" &gt;
    ''' "10" is True because "9" sorts after "1". Convert both sides to numbers before any
    ''' comparison.
    ''' </summary>
    Public Property RPN_BALANCE() As String
        Get
            Return _RPN_BALANCE
        End Get
        Set(ByVal Value As String)
            _RPN_BALANCE = Value
        End Set
    End Property
    Public Property RPN_OUTSTAND() As String
        Get
            Return _RPN_OUTSTAND
        End Get
        Set(ByVal Value As String)
            _RPN_OUTSTAND = Value
        End Set
    End Property
    ''' <summary>
    ''' RPC_CANCEL takes any text. Under the default Option Compare Binary the = operator is
    ''' case-sensitive, so "a" and "A" are different values for any check made against it.
    ''' </summary>
    Public Property RPC_CANCEL() As String
        Get
            Return _RPC_CANCEL
        End Get
        Set(ByVal Value As String)
            _RPC_CANCEL = Value
        End Set
    End Property
    Public Property US_CODE() As String
        Get
            Return _US_CODE
        End Get
        Set(ByVal Value As String)
            _US_CODE = Value
        End Set
    End Property
    Public Property RPC_PATIENT() As String
        Get
            Return _RPC_PATIENT
        End Get
        Set(ByVal Value As String)
            _RPC_PATIENT = Value
        End Set
    End Property
    Public Property RPC_FINYEAR() As String
        Get
            Return _RPC_FINYEAR
        End Get
        Set(ByVal Value As String)
            _RPC_FINYEAR = Value
        End Set
    End Property
    Public Property RPC_WESTBILL() As String
        Get
            Return _RPC_WESTBILL
        End Get
        Set(ByVal Value As String)
            _RPC_WESTBILL = Value
        End Set
    End Property
    Public Property RPC_COLLPRINT() As String
        Get
            Return _RPC_COLLPRINT
        End Get
        Set(ByVal Value As String)
            _RPC_COLLPRINT = Value
        End Set
    End Property
    Public Property RPC_CASHTYPE() As String
        Get
            Return _RPC_CASHTYPE
        End Get
        Set(ByVal Value As String)
            _RPC_CASHTYPE = Value
        End Set
    End Property
    Public Property RPC_NAME() As String
        Get
            Return _RPC_NAME
        End Get
        Set(ByVal Value As String)
            _RPC_NAME = Value
        End Set
    End Property
    Public Property RPC_ACCNO() As String
        Get
            Return _RPC_ACCNO
        End Get
        Set(ByVal Value As String)
            _RPC_ACCNO = Value
        End Set
    End Property
    ''' <summary>
    ''' Like the other Date members this is never set in New. It keeps Date.MinValue unless the
    ''' caller assigns a cheque date.
    ''' </summary>
    Public Property RPD_CHQDATE() As Date
        Get
            Return _RPD_CHQDATE
        End Get
        Set(ByVal Value As Date)
            _RPD_CHQDATE = Value
        End Set
    End Property
    ''' <summary>
    ''' The card text is stored exactly as given. No length or character check is made, so spaces or
    ''' dashes in it reach every reader unchanged.
    ''' </summary>
    Public Property RPC_CARDNO() As String
        Get
            Return _RPC_CARDNO
        End Get
        Set(ByVal Value As String)
            _RPC_CARDNO = Value
        End Set
    End Property
    ''' <summary>
    ''' Stays at Date.MinValue unless the caller assigns it, because New does not touch Date
    ''' members.
    ''' </summary>
    Public Property RPD_EXPDATE() As Date
        Get
            Return _RPD_EXPDATE
        End Get
        Set(ByVal Value As Date)
            _RPD_EXPDATE = Value
        End Set
    End Property
    Public Property RPC_CARDNAME() As String
        Get
            Return _RPC_CARDNAME
        End Get
        Set(ByVal Value As String)
            _RPC_CARDNAME = Value
        End Set
    End Property
    Public Property RPC_NO() As String
        Get
            Return _RPC_NO
        End Get
        Set(ByVal Value As String)
            _RPC_NO = Value
        End Set
    End Property
    Public Property VSC_SLNO() As String
        Get
            Return _VSC_SLNO
        End Get
        Set(ByVal Value As String)
            _VSC_SLNO = Value
        End Set
    End Property
    Public Property RPN_TOTDEDUCT() As String
        Get
            Return _RPN_TOTDEDUCT
        End Get
        Set(ByVal Value As String)
            _RPN_TOTDEDUCT = Value
        End Set
    End Property
    Public Property RPN_TOTCOPAYMENT() As String
        Get
            Return _RPN_TOTCOPAYMENT
        End Get
        Set(ByVal Value As String)
            _RPN_TOTCOPAYMENT = Value
        End Set
    End Property
    Public Property RPN_PTPAYABLE() As String
        Get
            Return _RPN_PTPAYABLE
        End Get
        Set(ByVal Value As String)
            _RPN_PTPAYABLE = Value
        End Set
    End Property
    Public Property RPN_CREDIT() As String
        Get
            Return _RPN_CREDIT
        End Get
        Set(ByVal Value As String)
            _RPN_CREDIT = Value
        End Set
    End Property
    ''' <summary>
    ''' RPN_CASH, RPN_CARD, RPN_CHEQUE and RPN_CREDIT are separate strings, each stored as given.
    ''' Nothing here checks that they add up to any total.
    ''' </summary>
    Public Property RPN_CASH() As String
        Get
            Return _RPN_CASH
        End Get
        Set(ByVal Value As String)
            _RPN_CASH = Value
        End Set
    End Property
    ''' <summary>
    ''' Because RPN_CASH and RPN_CARD are both Strings, RPN_CASH + RPN_CARD concatenates. With "100"
    ''' and "50" it yields "10050", not 150, so convert each operand to a number before adding them.
    ''' </summary>
    Public Property RPN_CARD() As String
        Get
            Return _RPN_CARD
        End Get
        Set(ByVal Value As String)
            _RPN_CARD = Value
        End Set
    End Property
    Public Property RPN_CHEQUE() As String
        Get
            Return _RPN_CHEQUE
        End Get
        Set(ByVal Value As String)
            _RPN_CHEQUE = Value
        End Set
    End Property
    Public Property INS_SLNO() As String
        Get
            Return _INS_SLNO
        End Get
        Set(ByVal Value As String)
            _INS_SLNO = Value
        End Set
    End Property
    Public Property SC_CODE() As String
        Get
            Return _SC_CODE
        End Get
        Set(ByVal Value As String)
            _SC_CODE = Value
        End Set
    End Property
    ''' <summary>
    ''' RPN_ROUND can carry a sign like any other amount string. A leading minus survives
    ''' conversion, so Val("-0.40") gives -0.4 and adding it lowers a total rather than raising it.
    ''' </summary>
    Public Property RPN_ROUND() As String
        Get
            Return _RPN_ROUND
        End Get
        Set(ByVal Value As String)
            _RPN_ROUND = Value
        End Set
    End Property
    Public Property RPC_ESIBILLNO() As String
        Get
            Return _RPC_ESIBILLNO
        End Get
        Set(ByVal Value As String)
            _RPC_ESIBILLNO = Value
        End Set
    End Property
    Public Property RPC_ESINO() As String
        Get
            Return _RPC_ESINO
        End Get
        Set(ByVal Value As String)
            _RPC_ESINO = Value
        End Set
    End Property
    ''' <summary>
    ''' No check ties this text to RPD_ESIDISDATE. A caller that needs the second to be no earlier
    ''' than the first must parse both and compare them itself.
    ''' </summary>
    Public Property RPD_ESIADMOPDATE() As String
        Get
            Return _RPD_ESIADMOPDATE
        End Get
        Set(ByVal Value As String)
            _RPD_ESIADMOPDATE = Value
        End Set
    End Property
    Public Property RPD_ESIDISDATE() As String
        Get
            Return _RPD_ESIDISDATE
        End Get
        Set(ByVal Value As String)
            _RPD_ESIDISDATE = Value
        End Set
    End Property
    Public Property MH_CODE() As String
        Get
            Return _MH_CODE
        End Get
        Set(ByVal Value As String)
            _MH_CODE = Value
        End Set
    End Property
    Public Property RPC_MACHINE() As String
        Get
            Return _RPC_MACHINE
        End Get
        Set(ByVal Value As String)
            _RPC_MACHINE = Value
        End Set
    End Property
    Public Property RPC_OSUSER() As String
        Get
            Return _RPC_OSUSER
        End Get
        Set(ByVal Value As String)
            _RPC_OSUSER = Value
        End Set
    End Property
    Public Property RPC_MODULE() As String
        Get
            Return _RPC_MODULE
        End Get
        Set(ByVal Value As String)
            _RPC_MODULE = Value
        End Set
    End Property
    Public Property RPC_INHOUSE() As String
        Get
            Return _RPC_INHOUSE
        End Get
        Set(ByVal Value As String)
            _RPC_INHOUSE = Value
        End Set
    End Property
    Public Property RPC_PTCODE() As String
        Get
            Return _RPC_PTCODE
        End Get
        Set(ByVal Value As String)
            _RPC_PTCODE = Value
        End Set
    End Property
    Public Property RPC_CCAUTHCODE() As String
        Get
            Return _RPC_CCAUTHCODE
        End Get
        Set(ByVal Value As String)
            _RPC_CCAUTHCODE = Value
        End Set
    End Property
    Public Property RPC_CARDAPPCODE() As String
        Get
            Return _RPC_CARDAPPCODE
        End Get
        Set(ByVal Value As String)
            _RPC_CARDAPPCODE = Value
        End Set
    End Property
    Public Property RPN_COLLEDCASH() As String
        Get
            Return _RPN_COLLEDCASH
        End Get
        Set(ByVal Value As String)
            _RPN_COLLEDCASH = Value
        End Set
    End Property
    ''' <summary>
    ''' No setter derives RPN_BALANCECASHRETURN from RPN_COLLEDCASH or from any other amount. Each
    ''' is stored as given, and keeping them consistent is up to the caller.
    ''' </summary>
    Public Property RPN_BALANCECASHRETURN() As String
        Get
            Return _RPN_BALANCECASHRETURN
        End Get
        Set(ByVal Value As String)
            _RPN_BALANCECASHRETURN = Value
        End Set
    End Property
    Public Property RPC_CANREMARKS() As String
        Get
            Return _RPC_CANREMARKS
        End Get
        Set(ByVal Value As String)
            _RPC_CANREMARKS = Value
        End Set
    End Property
    Public Property RPD_EDDATE() As Date
        Get
            Return _RPD_EDDATE
        End Get
        Set(ByVal Value As Date)
            _RPD_EDDATE = Value
        End Set
    End Property
    Public Property RPC_COPERBASEDON() As String
        Get
            Return _RPC_COPERBASEDON
        End Get
        Set(ByVal Value As String)
            _RPC_COPERBASEDON = Value
        End Set
    End Property
    Public Property RPN_ACTCREDIT() As String
        Get
            Return _RPN_ACTCREDIT
        End Get
        Set(ByVal Value As String)
            _RPN_ACTCREDIT = Value
        End Set
    End Property
    Public Property RPD_COLLDATE() As Date
        Get
            Return _RPD_COLLDATE
        End Get
        Set(ByVal Value As Date)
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
    ''' <summary>
    ''' VB identifiers ignore case, so Rpc_Banktranstype and RPC_BANKTRANSTYPE name the same member,
    ''' and a new property differing from an existing one only in case will not compile. Reflection
    ''' lookups such as Type.GetProperty are case-sensitive by default and need the exact spelling
    ''' used here.
    ''' </summary>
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
    ''' <summary>
    ''' Each tax setter stores only its own value. No total is recomputed from the split members, so
    ''' whoever changes a split must also update any total that depends on it.
    ''' </summary>
    Public Property RPN_TOTTAX() As Double
        Get
            Return _RPN_TOTTAX
        End Get
        Set(ByVal Value As Double)
            _RPN_TOTTAX = Value
        End Set
    End Property
    ''' <summary>
    ''' RPN_TOTTAXCH is stored apart from RPN_TOTTAX and RPN_TOTTAXCR, and no setter links the
    ''' three. Comparing two of these Doubles with = is exact, so values that differ only in the
    ''' last binary digit compare unequal. Comparing their difference against a small tolerance
    ''' avoids that.
    ''' </summary>
    Public Property RPN_TOTTAXCH() As Double
        Get
            Return _RPN_TOTTAXCH
        End Get
        Set(ByVal Value As Double)
            _RPN_TOTTAXCH = Value
        End Set
    End Property
    Public Property RPN_TOTTAXCR() As Double
        Get
            Return _RPN_TOTTAXCR
        End Get
        Set(ByVal Value As Double)
            _RPN_TOTTAXCR = Value
        End Set
    End Property
    ''' <summary>
    ''' RPC_TAXONNET is the only String among the tax members. CBool("") throws
    ''' InvalidCastException, so reading its "" default as a Boolean fails, and the text has to be
    ''' tested directly.
    ''' </summary>
    Public Property RPC_TAXONNET() As String
        Get
            Return _RPC_TAXONNET
        End Get
        Set(ByVal Value As String)
            _RPC_TAXONNET = Value
        End Set
    End Property
    Public Property RPN_TAXSPLIT1() As Double
        Get
            Return _RPN_TAXSPLIT1
        End Get
        Set(ByVal Value As Double)
            _RPN_TAXSPLIT1 = Value
        End Set
    End Property
    Public Property RPN_TAXSPLIT2() As Double
        Get
            Return _RPN_TAXSPLIT2
        End Get
        Set(ByVal Value As Double)
            _RPN_TAXSPLIT2 = Value
        End Set
    End Property
    Public Property RPN_TAXSPLIT1CH() As Double
        Get
            Return _RPN_TAXSPLIT1CH
        End Get
        Set(ByVal Value As Double)
            _RPN_TAXSPLIT1CH = Value
        End Set
    End Property
    Public Property RPN_TAXSPLIT2CH() As Double
        Get
            Return _RPN_TAXSPLIT2CH
        End Get
        Set(ByVal Value As Double)
            _RPN_TAXSPLIT2CH = Value
        End Set
    End Property
    Public Property RPN_TAXSPLIT1CR() As Double
        Get
            Return _RPN_TAXSPLIT1CR
        End Get
        Set(ByVal Value As Double)
            _RPN_TAXSPLIT1CR = Value
        End Set
    End Property
    Public Property RPN_TAXSPLIT2CR() As Double
        Get
            Return _RPN_TAXSPLIT2CR
        End Get
        Set(ByVal Value As Double)
            _RPN_TAXSPLIT2CR = Value
        End Set
    End Property
    ''' <summary>
    ''' Math.Round uses banker's rounding by default, so Math.Round(2.5) gives 2 and Math.Round(3.5)
    ''' gives 4. Pass MidpointRounding.AwayFromZero before storing a rounded advance here if halves
    ''' must always round away from zero.
    ''' </summary>
    Public Property RPN_ADVANCE() As Double
        Get
            Return _RPN_ADVANCE
        End Get
        Set(ByVal Value As Double)
            _RPN_ADVANCE = Value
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

    ''' <summary>
    ''' With "" as the only default and no separate flag, a value that was never set and one
    ''' explicitly set to "" look the same to any reader of this property.
    ''' </summary>
    Public Property Rpc_EmpCode() As String
        Get
            Return _Rpc_EmpCode
        End Get
        Set(ByVal Value As String)
            _Rpc_EmpCode = Value
        End Set
    End Property

End Class
