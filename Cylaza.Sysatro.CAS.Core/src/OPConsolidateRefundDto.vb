''' <summary>
''' Holds a flat set of values as independent read-write properties, with no methods, calculations
''' or checks of its own. Every property is backed by one private field of the same name with a
''' leading underscore. Its getter and setter touch only that field, so properties share no state
''' and can be set and read in any order. Most fields are strings, including those that hold
''' amounts; four hold Date values and one holds a Double. Because this is a class, an instance
''' passed to another method is shared by reference, so changes made there are seen by the caller.
''' </summary>
Public Class OPConsolidateRefundDto
    Inherits DTO
    ''' <summary>
    ''' Each String field is initialised to an empty string, so a new instance returns empty strings
    ''' rather than Nothing for any property that has not been set. A caller can still store Nothing
    ''' through a setter, so code that reads these values should not assume they are never Nothing.
    ''' </summary>
    Private _ROC_SLNO As String = ""
    Private _RO_NO As String = ""
    Private _ROC_CACR As String = ""
    ''' <summary>
    ''' Date fields have no initialiser and so start at Date.MinValue. The class keeps no separate
    ''' flag, so a caller that needs to tell an unset date from a real one has to compare against
    ''' that value.
    ''' </summary>
    Private _ROD_DATE As Date
    Private _ROC_CANCEL As String = ""
    ''' <summary>
    ''' Amounts are held as text, not numbers, so any arithmetic on them needs a conversion first.
    ''' An amount that was never set reads as an empty string rather than "0". Conversion code has
    ''' to handle that case as well as text that is not a number.
    ''' </summary>
    Private _RON_GROSS As String = ""
    Private _RON_DISCOUNT As String = ""
    Private _RON_NETAMT As String = ""
    Private _OPC_SLNO As String = ""
    Private _CN_CODE As String = ""
    Private _US_CODE As String = ""
    Private _ROC_FINYEAR As String = ""
    Private _RON_TOTDEDUCT As String = ""
    Private _RON_TOTCOPAYMENT As String = ""
    Private _RON_PTPAYABLE As String = ""
    Private _RON_CREDIT As String = ""
    Private _BL_CODE As String = ""
    Private _RON_CASH As String = ""
    Private _RON_CHEQUE As String = ""
    Private _RON_CARD As String = ""
    Private _ROC_CHQNO As String = ""
    ''' <summary>
    ''' Starts at Date.MinValue like the other Date fields. Nothing ties it to the string fields
    ''' beside it, so it can be set or left unset independently of them.
    ''' </summary>
    Private _ROD_CHQDATE As Date
    Private _ROC_ACCNO As String = ""
    Private _ROC_BANKNAME As String = ""
    Private _ROC_CARDNO As String = ""
    Private _ROC_CARDNAME As String = ""
    Private _ROD_EXPDATE As Date
    Private _OPC_REMARKS As String = ""
    Private _MH_CODE As String = ""
    Private _RFC_SLNO As String = ""
    Private _DetailsType As String = ""
    Private _RFC_CANCEL As String = ""
    Private _CREDIT_GIVEN As String = ""
    Private _PT_NO As String = ""
    Private _CU_CODE As String = ""
    ''' <summary>
    ''' Also defaults to Date.MinValue, whereas the string fields around it default to an empty
    ''' string, so a check for an unset value differs by type.
    ''' </summary>
    Private _FROM_DATE As Date
    ''' <summary>
    ''' These fields follow the same rules as the rest: plain strings that default to empty and are
    ''' stored and returned without any formatting or checks.
    ''' </summary>
    Private _trc_module As String = ""
    Private _trc_screen As String = ""
    Private _trc_pkslno As String = ""
    Private _trc_MACHINE As String = ""
    Private _trc_OSUSER As String = ""
    Private _trc_EDUSCODE As String = ""
    Private _trn_orasid As String = ""
    Private _trn_oraserial As String = ""
    Private _trn_cur_user As String = ""
    Private _billtype As String = ""
    Private _RON_TOTTAX As String = ""
    Private _RON_SALETAXCH As String = ""
    Private _RON_SALETAXCR As String = ""
    Private _RON_COPAYDED_CREDIT As String = ""
    Private _ROC_COPAYDED_SPLIT As String = ""
    Private _RON_CGST As String = ""
    Private _RON_SGST As String = ""
    Private _RON_TAXSPLIT1CH As String = ""
    Private _RON_TAXSPLIT2CH As String = ""
    Private _RON_TAXSPLIT1CR As String = ""
    Private _RON_TAXSPLIT2CR As String = ""
    ''' <summary>
    ''' The only numeric field. It defaults to 0, so, unlike the string amounts, an unset value
    ''' cannot be told apart from a real zero. Combining it with those amounts means converting the
    ''' strings to numbers first.
    ''' </summary>
    Private _RON_SALETAXCOPAYDED As Double
    Private _BKC_CODE As String = ""
    Private _SW_CODE As String = ""
    ''' <summary>
    ''' Each property follows this same shape. The getter returns the backing field unchanged, and
    ''' the setter stores the given value as is, with no trimming, validation or change
    ''' notification. Any assigned value, even Nothing, replaces the empty-string default.
    ''' </summary>
    Public Property ROC_SLNO() As String
        Get
            Return _ROC_SLNO
        End Get
        Set(ByVal Value As String)
            _ROC_SLNO = Value
        End Set
    End Property
    Public Property RO_NO() As String
        Get
            Return _RO_NO
        End Get
        Set(ByVal Value As String)
            _RO_NO = Value
        End Set
    End Property
    Public Property ROC_CACR() As String
        Get
            Return _ROC_CACR
        End Get
        Set(ByVal Value As String)
            _ROC_CACR = Value
        End Set
    End Property
    ''' <summary>
    ''' Date is a value type, so assigning Nothing here stores Date.MinValue rather than a null, and
    ''' reading back gives that value.
    ''' </summary>
    Public Property ROD_DATE() As Date
        Get
            Return _ROD_DATE
        End Get
        Set(ByVal Value As Date)
            _ROD_DATE = Value
        End Set
    End Property
    Public Property ROC_CANCEL() As String
        Get
            Return _ROC_CANCEL
        End Get
        Set(ByVal Value As String)
            _ROC_CANCEL = Value
        End Set
    End Property
    ''' <summary>
    ''' Setting one amount property never updates another. Whatever relation these values are meant
    ''' to have must be kept by the code that fills them.
    ''' </summary>
    Public Property RON_GROSS() As String
        Get
            Return _RON_GROSS
        End Get
        Set(ByVal Value As String)
            _RON_GROSS = Value
        End Set
    End Property
    Public Property RON_DISCOUNT() As String
        Get
            Return _RON_DISCOUNT
        End Get
        Set(ByVal Value As String)
            _RON_DISCOUNT = Value
        End Set
    End Property
    Public Property RON_NETAMT() As String
        Get
            Return _RON_NETAMT
        End Get
        Set(ByVal Value As String)
            _RON_NETAMT = Value
        End Set
    End Property
    Public Property OPC_SLNO() As String
        Get
            Return _OPC_SLNO
        End Get
        Set(ByVal Value As String)
            _OPC_SLNO = Value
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
    Public Property US_CODE() As String
        Get
            Return _US_CODE
        End Get
        Set(ByVal Value As String)
            _US_CODE = Value
        End Set
    End Property
    Public Property ROC_FINYEAR() As String
        Get
            Return _ROC_FINYEAR
        End Get
        Set(ByVal Value As String)
            _ROC_FINYEAR = Value
        End Set
    End Property
    Public Property RON_TOTDEDUCT() As String
        Get
            Return _RON_TOTDEDUCT
        End Get
        Set(ByVal Value As String)
            _RON_TOTDEDUCT = Value
        End Set
    End Property
    Public Property RON_TOTCOPAYMENT() As String
        Get
            Return _RON_TOTCOPAYMENT
        End Get
        Set(ByVal Value As String)
            _RON_TOTCOPAYMENT = Value
        End Set
    End Property
    Public Property RON_PTPAYABLE() As String
        Get
            Return _RON_PTPAYABLE
        End Get
        Set(ByVal Value As String)
            _RON_PTPAYABLE = Value
        End Set
    End Property
    Public Property RON_CREDIT() As String
        Get
            Return _RON_CREDIT
        End Get
        Set(ByVal Value As String)
            _RON_CREDIT = Value
        End Set
    End Property
    Public Property BL_CODE() As String
        Get
            Return _BL_CODE
        End Get
        Set(ByVal Value As String)
            _BL_CODE = Value
        End Set
    End Property
    ''' <summary>
    ''' These three amount properties are separate strings, and the class does not check that they
    ''' add up to any other amount.
    ''' </summary>
    Public Property RON_CASH() As String
        Get
            Return _RON_CASH
        End Get
        Set(ByVal Value As String)
            _RON_CASH = Value
        End Set
    End Property
    Public Property RON_CHEQUE() As String
        Get
            Return _RON_CHEQUE
        End Get
        Set(ByVal Value As String)
            _RON_CHEQUE = Value
        End Set
    End Property
    Public Property RON_CARD() As String
        Get
            Return _RON_CARD
        End Get
        Set(ByVal Value As String)
            _RON_CARD = Value
        End Set
    End Property
    Public Property ROC_CHQNO() As String
        Get
            Return _ROC_CHQNO
        End Get
        Set(ByVal Value As String)
            _ROC_CHQNO = Value
        End Set
    End Property
    ''' <summary>
    ''' Reads and writes a Date independently of the string fields stored with it. Setting those
    ''' strings does not fill in this date, which stays at Date.MinValue until it is assigned.
    ''' </summary>
    Public Property ROD_CHQDATE() As Date
        Get
            Return _ROD_CHQDATE
        End Get
        Set(ByVal Value As Date)
            _ROD_CHQDATE = Value
        End Set
    End Property
    Public Property ROC_ACCNO() As String
        Get
            Return _ROC_ACCNO
        End Get
        Set(ByVal Value As String)
            _ROC_ACCNO = Value
        End Set
    End Property
    Public Property ROC_BANKNAME() As String
        Get
            Return _ROC_BANKNAME
        End Get
        Set(ByVal Value As String)
            _ROC_BANKNAME = Value
        End Set
    End Property
    Public Property ROC_CARDNO() As String
        Get
            Return _ROC_CARDNO
        End Get
        Set(ByVal Value As String)
            _ROC_CARDNO = Value
        End Set
    End Property
    Public Property ROC_CARDNAME() As String
        Get
            Return _ROC_CARDNAME
        End Get
        Set(ByVal Value As String)
            _ROC_CARDNAME = Value
        End Set
    End Property
    Public Property ROD_EXPDATE() As Date
        Get
            Return _ROD_EXPDATE
        End Get
        Set(ByVal Value As Date)
            _ROD_EXPDATE = Value
        End Set
    End Property
    Public Property OPC_REMARKS() As String
        Get
            Return _OPC_REMARKS
        End Get
        Set(ByVal Value As String)
            _OPC_REMARKS = Value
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
    Public Property RFC_SLNO() As String
        Get
            Return _RFC_SLNO
        End Get
        Set(ByVal Value As String)
            _RFC_SLNO = Value
        End Set
    End Property
    Public Property DetailsType() As String
        Get
            Return _DetailsType
        End Get
        Set(ByVal Value As String)
            _DetailsType = Value
        End Set
    End Property
    ''' <summary>
    ''' Stored as free text; the class does not limit it to any set of values. Whatever marker a
    ''' caller writes must match what the code reading it expects.
    ''' </summary>
    Public Property RFC_CANCEL() As String
        Get
            Return _RFC_CANCEL
        End Get
        Set(ByVal Value As String)
            _RFC_CANCEL = Value
        End Set
    End Property
    Public Property CREDIT_GIVEN() As String
        Get
            Return _CREDIT_GIVEN
        End Get
        Set(ByVal Value As String)
            _CREDIT_GIVEN = Value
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
    Public Property CU_CODE() As String
        Get
            Return _CU_CODE
        End Get
        Set(ByVal Value As String)
            _CU_CODE = Value
        End Set
    End Property
    ''' <summary>
    ''' Only a stored value: the property applies no range check, so any Date, including
    ''' Date.MinValue, is accepted.
    ''' </summary>
    Public Property FROM_DATE() As Date
        Get
            Return _FROM_DATE
        End Get
        Set(ByVal Value As Date)
            _FROM_DATE = Value
        End Set
    End Property
    ''' <summary>
    ''' Like the other string properties, these accept text of any length and content; no limit or
    ''' format is enforced here.
    ''' </summary>
    Public Property trc_module() As String
        Get
            Return _trc_module
        End Get
        Set(ByVal Value As String)
            _trc_module = Value
        End Set
    End Property
    Public Property trc_screen() As String
        Get
            Return _trc_screen
        End Get
        Set(ByVal Value As String)
            _trc_screen = Value
        End Set
    End Property
    Public Property trc_pkslno() As String
        Get
            Return _trc_pkslno
        End Get
        Set(ByVal Value As String)
            _trc_pkslno = Value
        End Set
    End Property
    Public Property trc_MACHINE() As String
        Get
            Return _trc_MACHINE
        End Get
        Set(ByVal Value As String)
            _trc_MACHINE = Value
        End Set
    End Property
    Public Property trc_OSUSER() As String
        Get
            Return _trc_OSUSER
        End Get
        Set(ByVal Value As String)
            _trc_OSUSER = Value
        End Set
    End Property
    Public Property trc_EDUSCODE() As String
        Get
            Return _trc_EDUSCODE
        End Get
        Set(ByVal Value As String)
            _trc_EDUSCODE = Value
        End Set
    End Property
    Public Property trn_orasid() As String
        Get
            Return _trn_orasid
        End Get
        Set(ByVal Value As String)
            _trn_orasid = Value
        End Set
    End Property
    Public Property trn_oraserial() As String
        Get
            Return _trn_oraserial
        End Get
        Set(ByVal Value As String)
            _trn_oraserial = Value
        End Set
    End Property
    Public Property trn_cur_user() As String
        Get
            Return _trn_cur_user
        End Get
        Set(ByVal Value As String)
            _trn_cur_user = Value
        End Set
    End Property
    ''' <summary>
    ''' A plain string with no list of allowed values, so any text, including an empty string, is
    ''' accepted.
    ''' </summary>
    Public Property billtype() As String
        Get
            Return _billtype
        End Get
        Set(ByVal Value As String)
            _billtype = Value
        End Set
    End Property
    Public Property RON_TOTTAX() As String
        Get
            Return _RON_TOTTAX
        End Get
        Set(ByVal Value As String)
            _RON_TOTTAX = Value
        End Set
    End Property
    Public Property RON_SALETAXCH() As String
        Get
            Return _RON_SALETAXCH
        End Get
        Set(ByVal Value As String)
            _RON_SALETAXCH = Value
        End Set
    End Property
    Public Property RON_SALETAXCR() As String
        Get
            Return _RON_SALETAXCR
        End Get
        Set(ByVal Value As String)
            _RON_SALETAXCR = Value
        End Set
    End Property
    Public Property RON_COPAYDED_CREDIT() As String
        Get
            Return _RON_COPAYDED_CREDIT
        End Get
        Set(ByVal Value As String)
            _RON_COPAYDED_CREDIT = Value
        End Set
    End Property
    Public Property ROC_COPAYDED_SPLIT() As String
        Get
            Return _ROC_COPAYDED_SPLIT
        End Get
        Set(ByVal Value As String)
            _ROC_COPAYDED_SPLIT = Value
        End Set
    End Property
    ''' <summary>
    ''' These properties are independent strings and no total is computed from them. Storing the
    ''' parts does not change any total property, and setting a total does not change the parts.
    ''' </summary>
    Public Property RON_CGST() As String
        Get
            Return _RON_CGST
        End Get
        Set(ByVal Value As String)
            _RON_CGST = Value
        End Set
    End Property
    Public Property RON_SGST() As String
        Get
            Return _RON_SGST
        End Get
        Set(ByVal Value As String)
            _RON_SGST = Value
        End Set
    End Property
    Public Property RON_TAXSPLIT1CH() As String
        Get
            Return _RON_TAXSPLIT1CH
        End Get
        Set(ByVal Value As String)
            _RON_TAXSPLIT1CH = Value
        End Set
    End Property
    Public Property RON_TAXSPLIT2CH() As String
        Get
            Return _RON_TAXSPLIT2CH
        End Get
        Set(ByVal Value As String)
            _RON_TAXSPLIT2CH = Value
        End Set
    End Property
    Public Property RON_TAXSPLIT1CR() As String
        Get
            Return _RON_TAXSPLIT1CR
        End Get
        Set(ByVal Value As String)
            _RON_TAXSPLIT1CR = Value
        End Set
    End Property
    Public Property RON_TAXSPLIT2CR() As String
        Get
            Return _RON_TAXSPLIT2CR
        End Get
        Set(ByVal Value As String)
            _RON_TAXSPLIT2CR = Value
        End Set
    End Property
    ''' <summary>
    ''' The Double is returned and stored directly, so values such as NaN or infinity pass through
    ''' unchanged, and no rounding is applied.
    ''' </summary>
    Public Property RON_SALETAXCOPAYDED() As Double
        Get
            Return _RON_SALETAXCOPAYDED
        End Get
        Set(ByVal Value As Double)
            _RON_SALETAXCOPAYDED = Value
        End Set
    End Property
    Public Property BKC_CODE() As String
        Get
            Return _BKC_CODE
        End Get
        Set(ByVal Value As String)
            _BKC_CODE = Value
        End Set
    End Property
    ''' <summary>
    ''' Last of the properties and built the same way. Adding a new value means adding a private
    ''' field and a property of this same shape, because nothing in this class generates them.
    ''' </summary>
    Public Property SW_CODE() As String
        Get
            Return _SW_CODE
        End Get
        Set(ByVal Value As String)
            _SW_CODE = Value
        End Set
    End Property
End Class
