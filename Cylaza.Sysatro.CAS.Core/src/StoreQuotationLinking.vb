''' <summary>
''' Holds one row of quotation, supplier, item, order and indent values as plain read/write
''' properties: codes, two rates, order and indent dates, reorder levels, stock figures, order and
''' indent quantities, a free quantity and a discount percentage. No member is computed and nothing
''' ties one property to another, so every value comes back exactly as set. It does not inherit DTO
''' and has no explicit constructor, so the field initializers alone set the starting values.
''' </summary>
Public Class StoreQuotationLinking

    Private _QU_NO As String = "" 'PK  'NF ' Bug-6237
    Property QU_NO() As String
        Get
            Return _QU_NO
        End Get
        Set(ByVal Value As String)
            _QU_NO = Value
        End Set
    End Property

    Private _SU_CODE As String = "" ' Bug-6237
    Property SU_CODE() As String
        Get
            Return _SU_CODE
        End Get
        Set(ByVal Value As String)
            _SU_CODE = Value
        End Set
    End Property

    ''' <summary>
    ''' INN_RATE and PDN_RATE are independent Double rates starting at 0; neither is derived from
    ''' the other or from DisPer.
    ''' </summary>
    Private _INN_RATE As Double = 0 ' Bug-6237
    Property INN_RATE() As Double
        Get
            Return _INN_RATE
        End Get
        Set(ByVal Value As Double)
            _INN_RATE = Value
        End Set
    End Property
    Private _INC_SLNO As String = "" ' Bug-6237
    Property INC_SLNO() As String
        Get
            Return _INC_SLNO
        End Get
        Set(ByVal Value As String)
            _INC_SLNO = Value
        End Set
    End Property

    Private _IT_CODE As String = "" ' Bug-6237
    Property IT_CODE() As String
        Get
            Return _IT_CODE
        End Get
        Set(ByVal Value As String)
            _IT_CODE = Value
        End Set
    End Property

    ''' <summary>
    ''' Integer here, while IndentConversionDetailsDTO and PORequestAuthorizationDto hold a serial
    ''' of this name as text, so callers copying between them must convert, and a non-numeric serial
    ''' cannot be stored here.
    ''' </summary>
    Private _ITN_SLNO As Integer = 0 ' Bug-6237
    Property ITN_SLNO() As Integer
        Get
            Return _ITN_SLNO
        End Get
        Set(ByVal Value As Integer)
            _ITN_SLNO = Value
        End Set
    End Property

    Private _PDN_RATE As Double = 0 ' Bug-6237
    Property PDN_RATE() As Double
        Get
            Return _PDN_RATE
        End Get
        Set(ByVal Value As Double)
            _PDN_RATE = Value
        End Set
    End Property

    ''' <summary>
    ''' No initializer, so OR_DATE and IndDate below both read as the Date minimum, 1 January of
    ''' year 1, until set.
    ''' </summary>
    Private _OR_DATE As Date 'PK 'NF ' Bug-6237
    Property OR_DATE() As Date
        Get
            Return _OR_DATE
        End Get
        Set(ByVal Value As Date)
            _OR_DATE = Value
        End Set
    End Property

    ''' <summary>
    ''' IN_NO and ORN_MANUAL are Integer and default to 0, so a stored 0 cannot be told apart from a
    ''' value never set.
    ''' </summary>
    Private _IN_NO As Integer = 0 'PK' NF  ' Bug-6237
    Property IN_NO() As Integer
        Get
            Return _IN_NO
        End Get
        Set(ByVal Value As Integer)
            _IN_NO = Value
        End Set
    End Property

    Private _ORN_MANUAL As Integer = 0 'PK 'NF  ' Bug-6237
    Property ORN_MANUAL() As Integer
        Get
            Return _ORN_MANUAL
        End Get
        Set(ByVal Value As Integer)
            _ORN_MANUAL = Value
        End Set
    End Property

    ''' <summary>
    ''' The initializer converts the numeric literal 0 to String, so this starts as the text "0"
    ''' rather than as an empty string like the other text fields.
    ''' </summary>
    Private _IND_FINYEAR As String = 0 'PK 'NF  ' Bug-6237
    Property IND_FINYEAR() As String
        Get
            Return _IND_FINYEAR
        End Get
        Set(ByVal Value As String)
            _IND_FINYEAR = Value
        End Set
    End Property

    Private _INC_POAUTHMARK As String = "" 'PK 'NF  ' Bug-6237
    Property INC_POAUTHMARK() As String
        Get
            Return _INC_POAUTHMARK
        End Get
        Set(ByVal Value As String)
            _INC_POAUTHMARK = Value
        End Set
    End Property

    Private _ORC_MHCODE As String = "" 'PK 'NF  ' Bug-6237
    Property ORC_MHCODE() As String
        Get
            Return _ORC_MHCODE
        End Get
        Set(ByVal Value As String)
            _ORC_MHCODE = Value
        End Set
    End Property

    Private _StCode As String = "" 'PK 'NF  ' Bug-6237
    Property StCode() As String
        Get
            Return _StCode
        End Get
        Set(ByVal Value As String)
            _StCode = Value
        End Set
    End Property

    '' Added for Bug-6237
    Private _OrderQty As Integer = 0
    ''' <summary>
    ''' OrderQty and InnQty hold whole numbers only, while the level and stock figures below are
    ''' Double.
    ''' </summary>
    Property OrderQty() As Integer
        Get
            Return _OrderQty
        End Get
        Set(ByVal Value As Integer)
            _OrderQty = Value
        End Set
    End Property
    '' Added for Bug-6237
    Private _InnQty As Integer = 0
    Property InnQty() As Integer
        Get
            Return _InnQty
        End Get
        Set(ByVal Value As Integer)
            _InnQty = Value
        End Set
    End Property

    Private _IndDate As Date 'PK 'NF  ' Bug-6237
    Property IndDate() As Date
        Get
            Return _IndDate
        End Get
        Set(ByVal Value As Date)
            _IndDate = Value
        End Set
    End Property


    ''' <summary>
    ''' The literal 00 is simply zero; all four level fields and the stock fields start at 0.
    ''' </summary>
    Private _ITN_REMINLVL As Double = 00 'PK 'NF  ' Bug-6237
    Property ITN_REMINLVL() As Double
        Get
            Return _ITN_REMINLVL
        End Get
        Set(ByVal Value As Double)
            _ITN_REMINLVL = Value
        End Set
    End Property

    Private _ITN_REMEDLVL As Double = 0 'PK  'NF   ' Bug-6237
    Property ITN_REMEDLVL() As Double
        Get
            Return _ITN_REMEDLVL
        End Get
        Set(ByVal Value As Double)
            _ITN_REMEDLVL = Value
        End Set
    End Property

    Private _ITN_REMAXLVL As Double = 0 'PK 'NF  ' Bug-6237
    Property ITN_REMAXLVL() As Double
        Get
            Return _ITN_REMAXLVL
        End Get
        Set(ByVal Value As Double)
            _ITN_REMAXLVL = Value
        End Set
    End Property

    Private _ITN_REORDERQTY As Double = 0  'PK   'NF '   ' Bug-6237
    Property ITN_REORDERQTY() As Double
        Get
            Return _ITN_REORDERQTY
        End Get
        Set(ByVal Value As Double)
            _ITN_REORDERQTY = Value
        End Set
    End Property

    ''' <summary>
    ''' ITN_QOH, PHA_STOCK and ORN_QOH are separate stock figures; setting one leaves the others
    ''' unchanged.
    ''' </summary>
    Private _ITN_QOH As Double = 0 'PK 'NF ' Bug-6237
    Property ITN_QOH() As Double
        Get
            Return _ITN_QOH
        End Get
        Set(ByVal Value As Double)
            _ITN_QOH = Value
        End Set
    End Property

    Private _PHA_STOCK As Double = 0 'PK 'NF ' Bug-6237
    Property PHA_STOCK() As Double
        Get
            Return _PHA_STOCK
        End Get
        Set(ByVal Value As Double)
            _PHA_STOCK = Value
        End Set
    End Property

    Private _ORN_QOH As Double = 0 'PK 'NF ' Bug-6237
    Property ORN_QOH() As Double
        Get
            Return _ORN_QOH
        End Get
        Set(ByVal Value As Double)
            _ORN_QOH = Value
        End Set
    End Property
    ''' <summary>
    ''' Double here, while the free-quantity property in IndentConversionDetailsDTO is an Integer,
    ''' so copying this value there cannot keep a fractional part.
    ''' </summary>
    Private _ORNfree As Double = 0
    Property ORNfree() As Double
        Get
            Return _ORNfree
        End Get
        Set(ByVal Value As Double)
            _ORNfree = Value
        End Set
    End Property
    ''' <summary>
    ''' Stored as given, with no range check.
    ''' </summary>
    Private _DisPer As Double = 0 'PK 'NF ' Bug-6237
    Property DisPer() As Double
        Get
            Return _DisPer
        End Get
        Set(ByVal Value As Double)
            _DisPer = Value
        End Set
    End Property

    ''' <summary>
    ''' Starts empty like the other text keys; QU_NO and QUC_SLNO are separate fields and setting
    ''' one does not change the other.
    ''' </summary>
    Private _QUC_SLNO As String = "" 'PK 'NF ' Bug-6237
    Property QUC_SLNO() As String
        Get
            Return _QUC_SLNO
        End Get
        Set(ByVal Value As String)
            _QUC_SLNO = Value
        End Set
    End Property

End Class
