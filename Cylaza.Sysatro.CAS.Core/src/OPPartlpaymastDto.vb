''' <summary>
''' Carries one record's values as a flat set of public properties, each backed by its own private
''' field, with no logic beyond storing and returning what is assigned. String fields start as empty
''' strings, while Date fields start at Date.MinValue because Date is a value type with no empty
''' state. Amounts and other non-date values are all held as String, so any arithmetic, parsing or
''' formatting happens in the code that fills or reads the object. No setter checks, derives or
''' updates another field, so properties can be assigned in any order.
''' </summary>
Public Class OPPartlpaymastDto
    Inherits DTO


    ''' <summary>
    ''' Because every String field here starts as "", a freshly created instance returns "" rather
    ''' than Nothing. String members such as Trim or Length can therefore be called on an untouched
    ''' property without a null check.
    ''' </summary>
    Private _CN_CODE As String = ""

    ''' <summary>
    ''' The setter stores whatever it receives, including Nothing, so the empty-string default holds
    ''' only until the first assignment. Code reading a property that may have been assigned from a
    ''' source yielding Nothing must still check for it.
    ''' </summary>
    Public Property CN_CODE() As String
        Get
            Return _CN_CODE
        End Get
        Set(ByVal value As String)
            _CN_CODE = value
        End Set
    End Property


    Private _CU_CODE As String = ""

    Public Property CU_CODE() As String
        Get
            Return _CU_CODE
        End Get
        Set(ByVal value As String)
            _CU_CODE = value
        End Set
    End Property


    Private _DA_CODE As String = ""

    Public Property DA_CODE() As String
        Get
            Return _DA_CODE
        End Get
        Set(ByVal value As String)
            _DA_CODE = value
        End Set
    End Property


    Private _DC_CODE As String = ""

    Public Property DC_CODE() As String
        Get
            Return _DC_CODE
        End Get
        Set(ByVal value As String)
            _DC_CODE = value
        End Set
    End Property


    ''' <summary>
    ''' A Date field has no initializer because Date is a value type: an unset instance reads back
    ''' as Date.MinValue, and assigning Nothing produces that same value. Callers that need to tell
    ''' "no date" from a real one must compare against Date.MinValue.
    ''' </summary>
    Private _EDDATE As Date

    ''' <summary>
    ''' Date is an immutable value type, so changing the stored value always means assigning a new
    ''' Date through this setter; nothing returned by the getter can alter the field.
    ''' </summary>
    Public Property EDDATE() As Date
        Get
            Return _EDDATE
        End Get
        Set(ByVal value As Date)
            _EDDATE = value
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


    Private _RCC_ACCNO As String = ""

    Public Property RCC_ACCNO() As String
        Get
            Return _RCC_ACCNO
        End Get
        Set(ByVal value As String)
            _RCC_ACCNO = value
        End Set
    End Property


    Private _RCC_BANK As String = ""

    Public Property RCC_BANK() As String
        Get
            Return _RCC_BANK
        End Get
        Set(ByVal value As String)
            _RCC_BANK = value
        End Set
    End Property


    ''' <summary>
    ''' This is held as String rather than a narrower type, so no particular set of values is
    ''' enforced. Comparisons must match the exact text written by the filling code, including case
    ''' and spaces, because the setter neither trims nor normalizes.
    ''' </summary>
    Private _RCC_BLACKLIST As String = ""

    Public Property RCC_BLACKLIST() As String
        Get
            Return _RCC_BLACKLIST
        End Get
        Set(ByVal value As String)
            _RCC_BLACKLIST = value
        End Set
    End Property


    Private _RCC_CANCEL As String = ""

    Public Property RCC_CANCEL() As String
        Get
            Return _RCC_CANCEL
        End Get
        Set(ByVal value As String)
            _RCC_CANCEL = value
        End Set
    End Property


    Private _RCC_CHKBOUNCE As String = ""

    Public Property RCC_CHKBOUNCE() As String
        Get
            Return _RCC_CHKBOUNCE
        End Get
        Set(ByVal value As String)
            _RCC_CHKBOUNCE = value
        End Set
    End Property


    Private _RCC_CHQDDNO As String = ""

    Public Property RCC_CHQDDNO() As String
        Get
            Return _RCC_CHQDDNO
        End Get
        Set(ByVal value As String)
            _RCC_CHQDDNO = value
        End Set
    End Property


    Private _RCC_CRNAME As String = ""

    Public Property RCC_CRNAME() As String
        Get
            Return _RCC_CRNAME
        End Get
        Set(ByVal value As String)
            _RCC_CRNAME = value
        End Set
    End Property


    Private _RCC_FINALREMARKS As String = ""

    Public Property RCC_FINALREMARKS() As String
        Get
            Return _RCC_FINALREMARKS
        End Get
        Set(ByVal value As String)
            _RCC_FINALREMARKS = value
        End Set
    End Property


    Private _RCC_FINALUSCODE As String = ""

    Public Property RCC_FINALUSCODE() As String
        Get
            Return _RCC_FINALUSCODE
        End Get
        Set(ByVal value As String)
            _RCC_FINALUSCODE = value
        End Set
    End Property


    ''' <summary>
    ''' Unlike its String neighbours in the RCC_ group, this property is a Date and defaults to
    ''' Date.MinValue instead of "". Code that treats every RCC_ property as text would get the
    ''' MinValue rendering here, not an empty string.
    ''' </summary>
    Private _RCC_FINDATE As Date

    Public Property RCC_FINDATE() As Date
        Get
            Return _RCC_FINDATE
        End Get
        Set(ByVal value As Date)
            _RCC_FINDATE = value
        End Set
    End Property


    Private _RCC_FINISH As String = ""

    Public Property RCC_FINISH() As String
        Get
            Return _RCC_FINISH
        End Get
        Set(ByVal value As String)
            _RCC_FINISH = value
        End Set
    End Property


    Private _RCC_FINREMARKS As String = ""

    Public Property RCC_FINREMARKS() As String
        Get
            Return _RCC_FINREMARKS
        End Get
        Set(ByVal value As String)
            _RCC_FINREMARKS = value
        End Set
    End Property


    Private _RCC_FINUSCODE As String = ""

    Public Property RCC_FINUSCODE() As String
        Get
            Return _RCC_FINUSCODE
        End Get
        Set(ByVal value As String)
            _RCC_FINUSCODE = value
        End Set
    End Property


    Private _RCC_FINYEAR As String = ""

    Public Property RCC_FINYEAR() As String
        Get
            Return _RCC_FINYEAR
        End Get
        Set(ByVal value As String)
            _RCC_FINYEAR = value
        End Set
    End Property


    Private _RCC_HOSBKCCODE As String = ""

    Public Property RCC_HOSBKCCODE() As String
        Get
            Return _RCC_HOSBKCCODE
        End Get
        Set(ByVal value As String)
            _RCC_HOSBKCCODE = value
        End Set
    End Property


    Private _RCC_LOCALDB As String = ""

    Public Property RCC_LOCALDB() As String
        Get
            Return _RCC_LOCALDB
        End Get
        Set(ByVal value As String)
            _RCC_LOCALDB = value
        End Set
    End Property


    Private _RCC_NEFTBANK As String = ""

    Public Property RCC_NEFTBANK() As String
        Get
            Return _RCC_NEFTBANK
        End Get
        Set(ByVal value As String)
            _RCC_NEFTBANK = value
        End Set
    End Property


    Private _RCC_NEFTREFNO As String = ""

    Public Property RCC_NEFTREFNO() As String
        Get
            Return _RCC_NEFTREFNO
        End Get
        Set(ByVal value As String)
            _RCC_NEFTREFNO = value
        End Set
    End Property


    ''' <summary>
    ''' Like the other RCC_ text values, this keeps exactly the string assigned. For example, "Y"
    ''' and "y" remain different values, because nothing here folds case.
    ''' </summary>
    Private _RCC_PARTIALPAY As String = ""

    Public Property RCC_PARTIALPAY() As String
        Get
            Return _RCC_PARTIALPAY
        End Get
        Set(ByVal value As String)
            _RCC_PARTIALPAY = value
        End Set
    End Property


    Private _RCC_PATIENTADVANCE As String = ""

    Public Property RCC_PATIENTADVANCE() As String
        Get
            Return _RCC_PATIENTADVANCE
        End Get
        Set(ByVal value As String)
            _RCC_PATIENTADVANCE = value
        End Set
    End Property


    Private _RCC_PTNO As String = ""

    Public Property RCC_PTNO() As String
        Get
            Return _RCC_PTNO
        End Get
        Set(ByVal value As String)
            _RCC_PTNO = value
        End Set
    End Property


    Private _RCC_SLNO As String = ""

    Public Property RCC_SLNO() As String
        Get
            Return _RCC_SLNO
        End Get
        Set(ByVal value As String)
            _RCC_SLNO = value
        End Set
    End Property


    Private _RCC_WITHDETAILS As String = ""

    Public Property RCC_WITHDETAILS() As String
        Get
            Return _RCC_WITHDETAILS
        End Get
        Set(ByVal value As String)
            _RCC_WITHDETAILS = value
        End Set
    End Property


    ''' <summary>
    ''' The RCD_ dates below are independent of one another. Nothing stops, for instance,
    ''' RCD_CHQDDDATE from being later than RCD_DATE; any ordering rule between them has to be
    ''' applied by the code that assigns them.
    ''' </summary>
    Private _RCD_CHQDDDATE As Date

    Public Property RCD_CHQDDDATE() As Date
        Get
            Return _RCD_CHQDDDATE
        End Get
        Set(ByVal value As Date)
            _RCD_CHQDDDATE = value
        End Set
    End Property


    Private _RCD_DATE As Date

    Public Property RCD_DATE() As Date
        Get
            Return _RCD_DATE
        End Get
        Set(ByVal value As Date)
            _RCD_DATE = value
        End Set
    End Property


    Private _RCD_DETLENTDATE As Date

    Public Property RCD_DETLENTDATE() As Date
        Get
            Return _RCD_DETLENTDATE
        End Get
        Set(ByVal value As Date)
            _RCD_DETLENTDATE = value
        End Set
    End Property


    Private _RCD_FINALDATE As Date

    Public Property RCD_FINALDATE() As Date
        Get
            Return _RCD_FINALDATE
        End Get
        Set(ByVal value As Date)
            _RCD_FINALDATE = value
        End Set
    End Property


    Private _RCD_NEFTDATE As Date

    Public Property RCD_NEFTDATE() As Date
        Get
            Return _RCD_NEFTDATE
        End Get
        Set(ByVal value As Date)
            _RCD_NEFTDATE = value
        End Set
    End Property


    ''' <summary>
    ''' This is the one RCD_-prefixed property typed String; the other five RCD_ properties are
    ''' Date. Code that handles that prefix as a group cannot assume a single type.
    ''' </summary>
    Private _RCD_PENDAMT As String = ""

    Public Property RCD_PENDAMT() As String
        Get
            Return _RCD_PENDAMT
        End Get
        Set(ByVal value As String)
            _RCD_PENDAMT = value
        End Set
    End Property


    Private _RCF_REMARKS As String = ""

    Public Property RCF_REMARKS() As String
        Get
            Return _RCF_REMARKS
        End Get
        Set(ByVal value As String)
            _RCF_REMARKS = value
        End Set
    End Property


    ''' <summary>
    ''' Amounts are stored as the exact text given, with no rounding or culture formatting applied,
    ''' so converting them is the caller's job. For example, "1250.50" reads back as "1250.50", not
    ''' 1250.5. Because the default is "", calling CDbl on an untouched amount throws
    ''' InvalidCastException, so test for an empty value before converting.
    ''' </summary>
    Private _RCN_AMOUNT As String = ""

    Public Property RCN_AMOUNT() As String
        Get
            Return _RCN_AMOUNT
        End Get
        Set(ByVal value As String)
            _RCN_AMOUNT = value
        End Set
    End Property


    ''' <summary>
    ''' This balance is not computed from RCN_AMOUNT or any other RCN_ value, and nothing keeps them
    ''' in step. Whoever fills the object must supply values that agree with each other.
    ''' </summary>
    Private _RCN_BALAMT As String = ""

    Public Property RCN_BALAMT() As String
        Get
            Return _RCN_BALAMT
        End Get
        Set(ByVal value As String)
            _RCN_BALAMT = value
        End Set
    End Property


    Private _RCN_CARD As String = ""

    Public Property RCN_CARD() As String
        Get
            Return _RCN_CARD
        End Get
        Set(ByVal value As String)
            _RCN_CARD = value
        End Set
    End Property


    ''' <summary>
    ''' Each RCN_ value is stored separately. Setting RCN_CASH to "500" and RCN_CARD to "300" leaves
    ''' RCN_AMOUNT at whatever was last assigned to it, because no setter sums or cross-checks them.
    ''' </summary>
    Private _RCN_CASH As String = ""

    Public Property RCN_CASH() As String
        Get
            Return _RCN_CASH
        End Get
        Set(ByVal value As String)
            _RCN_CASH = value
        End Set
    End Property


    Private _RCN_CHK As String = ""

    Public Property RCN_CHK() As String
        Get
            Return _RCN_CHK
        End Get
        Set(ByVal value As String)
            _RCN_CHK = value
        End Set
    End Property


    Private _RCN_DD As String = ""

    Public Property RCN_DD() As String
        Get
            Return _RCN_DD
        End Get
        Set(ByVal value As String)
            _RCN_DD = value
        End Set
    End Property


    Private _RCN_DISCOUNT As String = ""

    Public Property RCN_DISCOUNT() As String
        Get
            Return _RCN_DISCOUNT
        End Get
        Set(ByVal value As String)
            _RCN_DISCOUNT = value
        End Set
    End Property


    Private _RCN_DISPUT As String = ""

    Public Property RCN_DISPUT() As String
        Get
            Return _RCN_DISPUT
        End Get
        Set(ByVal value As String)
            _RCN_DISPUT = value
        End Set
    End Property


    Private _RCN_EDCESSTAX As String = ""

    Public Property RCN_EDCESSTAX() As String
        Get
            Return _RCN_EDCESSTAX
        End Get
        Set(ByVal value As String)
            _RCN_EDCESSTAX = value
        End Set
    End Property


    Private _RCN_ETCAMT As String = ""

    Public Property RCN_ETCAMT() As String
        Get
            Return _RCN_ETCAMT
        End Get
        Set(ByVal value As String)
            _RCN_ETCAMT = value
        End Set
    End Property


    Private _RCN_NEFT As String = ""

    Public Property RCN_NEFT() As String
        Get
            Return _RCN_NEFT
        End Get
        Set(ByVal value As String)
            _RCN_NEFT = value
        End Set
    End Property


    Private _RCN_PHCESS As String = ""

    Public Property RCN_PHCESS() As String
        Get
            Return _RCN_PHCESS
        End Get
        Set(ByVal value As String)
            _RCN_PHCESS = value
        End Set
    End Property


    Private _RCN_PHSALETAX As String = ""

    Public Property RCN_PHSALETAX() As String
        Get
            Return _RCN_PHSALETAX
        End Get
        Set(ByVal value As String)
            _RCN_PHSALETAX = value
        End Set
    End Property


    Private _RCN_PRINTCOPY As String = ""

    Public Property RCN_PRINTCOPY() As String
        Get
            Return _RCN_PRINTCOPY
        End Get
        Set(ByVal value As String)
            _RCN_PRINTCOPY = value
        End Set
    End Property


    Private _RCN_SERVICETAX As String = ""

    Public Property RCN_SERVICETAX() As String
        Get
            Return _RCN_SERVICETAX
        End Get
        Set(ByVal value As String)
            _RCN_SERVICETAX = value
        End Set
    End Property


    Private _RCN_SHEDCESSTAX As String = ""

    Public Property RCN_SHEDCESSTAX() As String
        Get
            Return _RCN_SHEDCESSTAX
        End Get
        Set(ByVal value As String)
            _RCN_SHEDCESSTAX = value
        End Set
    End Property


    Private _RCN_TDS As String = ""

    Public Property RCN_TDS() As String
        Get
            Return _RCN_TDS
        End Get
        Set(ByVal value As String)
            _RCN_TDS = value
        End Set
    End Property


    ''' <summary>
    ''' Because this is held as String, sorting or comparing such values works on text. "10" orders
    ''' before "9" unless the caller converts or pads them first.
    ''' </summary>
    Private _RC_NO As String = ""

    Public Property RC_NO() As String
        Get
            Return _RC_NO
        End Get
        Set(ByVal value As String)
            _RC_NO = value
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


    Private _RFC_BANK As String = ""

    Public Property RFC_BANK() As String
        Get
            Return _RFC_BANK
        End Get
        Set(ByVal value As String)
            _RFC_BANK = value
        End Set
    End Property


    Private _RFC_CHQDDNO As String = ""

    Public Property RFC_CHQDDNO() As String
        Get
            Return _RFC_CHQDDNO
        End Get
        Set(ByVal value As String)
            _RFC_CHQDDNO = value
        End Set
    End Property


    Private _RFC_CRNAME As String = ""

    Public Property RFC_CRNAME() As String
        Get
            Return _RFC_CRNAME
        End Get
        Set(ByVal value As String)
            _RFC_CRNAME = value
        End Set
    End Property


    Private _RFC_USER As String = ""

    Public Property RFC_USER() As String
        Get
            Return _RFC_USER
        End Get
        Set(ByVal value As String)
            _RFC_USER = value
        End Set
    End Property


    ''' <summary>
    ''' Like the RCD_ dates, RFD_CHQDDDATE and RFD_DATE are Date values. A record where they were
    ''' never set therefore cannot be told apart from one explicitly given Date.MinValue.
    ''' </summary>
    Private _RFD_CHQDDDATE As Date

    Public Property RFD_CHQDDDATE() As Date
        Get
            Return _RFD_CHQDDDATE
        End Get
        Set(ByVal value As Date)
            _RFD_CHQDDDATE = value
        End Set
    End Property


    Private _RFD_DATE As Date

    Public Property RFD_DATE() As Date
        Get
            Return _RFD_DATE
        End Get
        Set(ByVal value As Date)
            _RFD_DATE = value
        End Set
    End Property


    ''' <summary>
    ''' The RFN_ amounts match RCN_CARD, RCN_CASH, RCN_CHK and RCN_DD by suffix, but they are
    ''' separate storage. Writing to one group never changes the other, and the same empty-string
    ''' conversion caveat applies.
    ''' </summary>
    Private _RFN_CARD As String = ""

    Public Property RFN_CARD() As String
        Get
            Return _RFN_CARD
        End Get
        Set(ByVal value As String)
            _RFN_CARD = value
        End Set
    End Property


    Private _RFN_CASH As String = ""

    Public Property RFN_CASH() As String
        Get
            Return _RFN_CASH
        End Get
        Set(ByVal value As String)
            _RFN_CASH = value
        End Set
    End Property


    Private _RFN_CHK As String = ""

    Public Property RFN_CHK() As String
        Get
            Return _RFN_CHK
        End Get
        Set(ByVal value As String)
            _RFN_CHK = value
        End Set
    End Property


    Private _RFN_DD As String = ""

    Public Property RFN_DD() As String
        Get
            Return _RFN_DD
        End Get
        Set(ByVal value As String)
            _RFN_DD = value
        End Set
    End Property


    ''' <summary>
    ''' These setters impose no length limit or character check on the RPC_ text values, so a string
    ''' of any length is accepted and returned unchanged.
    ''' </summary>
    Private _RPC_DATATRANSFER As String = ""

    Public Property RPC_DATATRANSFER() As String
        Get
            Return _RPC_DATATRANSFER
        End Get
        Set(ByVal value As String)
            _RPC_DATATRANSFER = value
        End Set
    End Property


    Private _RPC_MACHINE As String = ""

    Public Property RPC_MACHINE() As String
        Get
            Return _RPC_MACHINE
        End Get
        Set(ByVal value As String)
            _RPC_MACHINE = value
        End Set
    End Property


    Private _RPC_MODULE As String = ""

    Public Property RPC_MODULE() As String
        Get
            Return _RPC_MODULE
        End Get
        Set(ByVal value As String)
            _RPC_MODULE = value
        End Set
    End Property


    Private _RPC_OSUSER As String = ""

    Public Property RPC_OSUSER() As String
        Get
            Return _RPC_OSUSER
        End Get
        Set(ByVal value As String)
            _RPC_OSUSER = value
        End Set
    End Property


    ''' <summary>
    ''' US_CODE sits outside the prefixed groups, alongside CN_CODE, CU_CODE and the other _CODE
    ''' properties at the top of the class. Like them, it defaults to "" and is stored unvalidated,
    ''' so an empty result means it was either never set or explicitly set to "".
    ''' </summary>
    Private _US_CODE As String = ""

    Public Property US_CODE() As String
        Get
            Return _US_CODE
        End Get
        Set(ByVal value As String)
            _US_CODE = value
        End Set
    End Property

End Class
