''' <summary>
''' Holds the values for one detail line as plain read/write properties, with no validation, parsing
''' or computed members, so every value comes back exactly as it was set. Instances of this class
''' are gathered in the DetailsList of IndentsToConvert, which pairs them with supplier-level
''' amount, payment and date values. Codes and quantities are held as text, prices and rate as
''' Double, and the order date as a Date, so callers convert between text and numbers themselves.
''' Construction only runs the DTO base constructor, and no member depends on another, so properties
''' can be set in any order.
''' </summary>
Public NotInheritable Class IndentConversionDetailsDTO
    Inherits DTO

    ''' <summary>
    ''' Only chains to the DTO base constructor; the field initializers below supply the starting
    ''' values.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub
    ''' <summary>
    ''' Most string fields start as an empty string, so readers can compare or concatenate them
    ''' without a null check; _IndentNum and _ITNslno have no initializer and stay Nothing until
    ''' assigned.
    ''' </summary>
    Private _Category As String = "" ' ITM_CATCODE
    Private _Supplier As String = "" ' IT_MANSUPCODE
    Private _Item As String = "" ' ITN_SLNO
    Private _Store As String = "" ' STK_STORE_CODE
    Private _IndentNum As String ' ORC_NUM
    ''' <summary>
    ''' Although annotated like _Item, this is a separate field that starts as Nothing; setting Item
    ''' leaves ITNslno unchanged, and the reverse.
    ''' </summary>
    Private _ITNslno As String ' ITN_SLNO
    Private _QuotationNum As String = "" ' QU_NO
    Private _Tax As String = "" ' IT_TAXCODE
    ''' <summary>
    ''' Strip and pack quantities are text, so a caller doing arithmetic must parse them, and the
    ''' empty default is not a number.
    ''' </summary>
    Private _StripQty As String = "" ' ITM_STRIP_QTY
    Private _PurchaseType As String = "" ' QUN_PURTYPE
    Private _FreeType As String = "" ' QUN_FREE_TYPE
    ''' <summary>
    ''' MRP and OrgMRP both start at 0 and are independent; changing MRP does not touch OrgMRP, so a
    ''' caller that needs the original price must set it separately.
    ''' </summary>
    Private _MRP As Double = 0  ' QUN_MRP
    Private _OrgMRP As Double = 0  ' QUN_MRP
    Private _PackQty As String = ""  ' ITM_PACK_QTY
    Private _INCslno As String = ""  ' INC_SLNO
    ''' <summary>
    ''' PHQOH and QOH are both text stock figures held independently; nothing here keeps them in
    ''' step.
    ''' </summary>
    Private _PHQOH As String = ""  ' SURPLUSQTY
    Private _QOH As String = "" ' SURPLUSQTY
    Private _Reorder As String = "" ' ITN_REORDERQTY
    Private _OrderManual As String = "" ' ORN_MANUAL
    Private _Rate As Double = 0  ' INN_RATE
    ''' <summary>
    ''' With no initializer this stays at the Date default, midnight on 1 January of year 1, until
    ''' it is set; Date and DateTime are the same type, which is why the property below can expose
    ''' it as DateTime.
    ''' </summary>
    Private _ORDdate As Date  ' OR_DATE
    Private _quc_slno As String = "" ' Quotation ID
    ''' <summary>
    ''' Integer, unlike the text quantities, so it defaults to 0 and needs no parsing.
    ''' </summary>
    Private _ornfree As Integer ' Free quantity against the item
    Property Category() As String
        Get
            Return _Category
        End Get
        Set(ByVal Value As String)
            _Category = Value
        End Set
    End Property

    Property Supplier() As String
        Get
            Return _Supplier
        End Get
        Set(ByVal Value As String)
            _Supplier = Value
        End Set
    End Property

    Property Item() As String
        Get
            Return _Item
        End Get
        Set(ByVal Value As String)
            _Item = Value
        End Set
    End Property

    Property Store() As String
        Get
            Return _Store
        End Get
        Set(ByVal Value As String)
            _Store = Value
        End Set
    End Property

    Property IndentNum() As String
        Get
            Return _IndentNum
        End Get
        Set(ByVal Value As String)
            _IndentNum = Value
        End Set
    End Property

    Property ITNslno() As String
        Get
            Return _ITNslno
        End Get
        Set(ByVal Value As String)
            _ITNslno = Value
        End Set
    End Property

    Property QuotationNum() As String
        Get
            Return _QuotationNum
        End Get
        Set(ByVal Value As String)
            _QuotationNum = Value
        End Set
    End Property

    Property Tax() As String
        Get
            Return _Tax
        End Get
        Set(ByVal Value As String)
            _Tax = Value
        End Set
    End Property

    Property StripQty() As String
        Get
            Return _StripQty
        End Get
        Set(ByVal Value As String)
            _StripQty = Value
        End Set
    End Property

    Property PurchaseType() As String
        Get
            Return _PurchaseType
        End Get
        Set(ByVal Value As String)
            _PurchaseType = Value
        End Set
    End Property

    Property FreeType() As String
        Get
            Return _FreeType
        End Get
        Set(ByVal Value As String)
            _FreeType = Value
        End Set
    End Property

    Property MRP() As Double
        Get
            Return _MRP
        End Get
        Set(ByVal Value As Double)
            _MRP = Value
        End Set
    End Property

    Property OrgMRP() As Double
        Get
            Return _OrgMRP
        End Get
        Set(ByVal Value As Double)
            _OrgMRP = Value
        End Set
    End Property

    Property PackQty() As String
        Get
            Return _PackQty
        End Get
        Set(ByVal Value As String)
            _PackQty = Value
        End Set
    End Property

    Property INCslno() As String
        Get
            Return _INCslno
        End Get
        Set(ByVal Value As String)
            _INCslno = Value
        End Set
    End Property

    Property PHQOH() As String
        Get
            Return _PHQOH
        End Get
        Set(ByVal Value As String)
            _PHQOH = Value
        End Set
    End Property

    Property QOH() As String
        Get
            Return _QOH
        End Get
        Set(ByVal Value As String)
            _QOH = Value
        End Set
    End Property

    Property Reorder() As String
        Get
            Return _Reorder
        End Get
        Set(ByVal Value As String)
            _Reorder = Value
        End Set
    End Property

    Property OrderManual() As String
        Get
            Return _OrderManual
        End Get
        Set(ByVal Value As String)
            _OrderManual = Value
        End Set
    End Property

    Property Rate() As Double
        Get
            Return _Rate
        End Get
        Set(ByVal Value As Double)
            _Rate = Value
        End Set
    End Property

    Property ORDdate() As DateTime
        Get
            Return _ORDdate
        End Get
        Set(ByVal Value As DateTime)
            _ORDdate = Value
        End Set
    End Property

    Public Property quc_slno() As String
        Get
            Return _quc_slno
        End Get
        Set(ByVal value As String)
            _quc_slno = value
        End Set
    End Property

    Public Property ornfree() As Integer
        Get
            Return _ornfree
        End Get
        Set(ByVal value As Integer)
            _ornfree = value
        End Set
    End Property
End Class
