''' <summary>
''' Holds one stock adjustment row as plain read/write properties: stock serial and date, supplier
''' and item codes, document, batch and expiry details, quantity, purchase and MRP figures, strip
''' and pack sizes, tax, user, store codes, barcode and several stock-on-hand figures. The
''' constructor zeroes the Double members, and every other member keeps its language default until a
''' caller assigns it. No member is computed from another, so any comparison between Qoh, BcQoh and
''' PhysicalStock must be done by the caller. It stands alone, with no base class.
''' </summary>
Public Class StoreStockAdjustmentDto


    ''' <summary>
    ''' Assigns 0.0 through the property setters to Qty, PurRate, Mrp, OrgMrp, Strip, Pack, Qoh,
    ''' BcQoh, PhysicalStock and ACTPRATE, which are all of the Double members; strings, dates and
    ''' Barcode are not touched here.
    ''' </summary>
    Sub New()
        Qty = 0.0
        PurRate = 0.0
        Mrp = 0.0
        OrgMrp = 0.0
        Strip = 0.0
        Pack = 0.0
        Qoh = 0.0
        BcQoh = 0.0
        PhysicalStock = 0.0
        ACTPRATE = 0.0

    End Sub


    ''' <summary>
    ''' Text fields, including this one, have no initializer and read as Nothing until set, so
    ''' callers that concatenate or compare them must allow for that.
    ''' </summary>
    Private _StockSlNo As String
#Region "Properties"


    Public Property StockSlNo() As String
        Get
            Return _StockSlNo
        End Get
        Set(ByVal Value As String)
            _StockSlNo = Value
        End Set
    End Property


    ''' <summary>
    ''' Date fields such as this one, ItemDocDate and ItemExpDate default to DateTime.MinValue,
    ''' which a caller cannot tell apart from a minimum date set on purpose.
    ''' </summary>
    Private _StdDate As DateTime
    Public Property StdDate() As DateTime
        Get
            Return _StdDate
        End Get
        Set(ByVal Value As DateTime)
            _StdDate = Value
        End Set
    End Property


    Private _SupplierCode As String
    Public Property SupplierCode() As String
        Get
            Return Me._SupplierCode
        End Get
        Set(ByVal Value As String)
            Me._SupplierCode = Value
        End Set
    End Property


    Private _ItemCode As String
    Public Property ItemCode() As String
        Get
            Return Me._ItemCode
        End Get
        Set(ByVal Value As String)
            Me._ItemCode = Value
        End Set
    End Property

    Private _ItemType As String
    Public Property ItemType() As String
        Get
            Return Me._ItemType
        End Get
        Set(ByVal Value As String)
            Me._ItemType = Value
        End Set
    End Property


    Private _ItemDocNo As String
    Public Property ItemDocNo() As String
        Get
            Return Me._ItemDocNo
        End Get
        Set(ByVal Value As String)
            Me._ItemDocNo = Value
        End Set
    End Property


    Private _ItemDocType As String
    Public Property ItemDocType() As String
        Get
            Return Me._ItemDocType
        End Get
        Set(ByVal Value As String)
            Me._ItemDocType = Value
        End Set
    End Property


    Private _ItemSlNo As String
    Public Property ItemSlNo() As String
        Get
            Return Me._ItemSlNo
        End Get
        Set(ByVal Value As String)
            Me._ItemSlNo = Value
        End Set
    End Property


    Private _ItemDocDate As DateTime
    Public Property ItemDocDate() As DateTime
        Get
            Return Me._ItemDocDate
        End Get
        Set(ByVal Value As DateTime)
            Me._ItemDocDate = Value
        End Set
    End Property


    Private _ItemBatchNo As String
    Public Property ItemBatchNo() As String
        Get
            Return Me._ItemBatchNo
        End Get
        Set(ByVal Value As String)
            Me._ItemBatchNo = Value
        End Set
    End Property

    Private _ItemExpDate As DateTime
    Public Property ItemExpDate() As DateTime
        Get
            Return Me._ItemExpDate
        End Get
        Set(ByVal Value As DateTime)
            Me._ItemExpDate = Value
        End Set
    End Property


    Private _ItcNew As String
    Public Property ItcNew() As String
        Get
            Return Me._ItcNew
        End Get
        Set(ByVal Value As String)
            Me._ItcNew = Value
        End Set
    End Property

    ''' <summary>
    ''' Qty accepts any Double, so negative or fractional values are stored as given.
    ''' </summary>
    Private _Qty As Double
    Public Property Qty() As Double
        Get
            Return Me._Qty
        End Get
        Set(ByVal Value As Double)
            Me._Qty = Value
        End Set
    End Property

    ''' <summary>
    ''' PurType and MrpType are free text, with no allowed-value check here.
    ''' </summary>
    Private _PurType As String
    Public Property PurType() As String
        Get
            Return Me._PurType
        End Get
        Set(ByVal Value As String)
            Me._PurType = Value
        End Set
    End Property


    Private _PurRate As Double
    Public Property PurRate() As Double
        Get
            Return Me._PurRate
        End Get
        Set(ByVal Value As Double)
            Me._PurRate = Value
        End Set
    End Property


    Private _MrpType As String
    Public Property MrpType() As String
        Get
            Return Me._MrpType
        End Get
        Set(ByVal Value As String)
            Me._MrpType = Value
        End Set
    End Property


    Private _Mrp As Double
    Public Property Mrp() As Double
        Get
            Return Me._Mrp
        End Get
        Set(ByVal Value As Double)
            Me._Mrp = Value
        End Set
    End Property


    ''' <summary>
    ''' Mrp and OrgMrp are kept separately; changing Mrp leaves OrgMrp as it was.
    ''' </summary>
    Private _OrgMrp As Double
    Public Property OrgMrp() As Double
        Get
            Return Me._OrgMrp
        End Get
        Set(ByVal Value As Double)
            Me._OrgMrp = Value
        End Set
    End Property

    ''' <summary>
    ''' Strip and Pack are Double here, although IndentConversionDetailsDTO holds its strip and pack
    ''' quantities as text, so values moved between the two classes need parsing.
    ''' </summary>
    Private _Strip As Double

    Public Property Strip() As Double
        Get
            Return Me._Strip
        End Get
        Set(ByVal Value As Double)
            Me._Strip = Value
        End Set
    End Property


    Private _Pack As Double
    Public Property Pack() As Double
        Get
            Return Me._Pack
        End Get
        Set(ByVal Value As Double)
            Me._Pack = Value
        End Set
    End Property


    Private _TaxCode As String
    Public Property TaxCode() As String
        Get
            Return Me._TaxCode
        End Get
        Set(ByVal Value As String)
            Me._TaxCode = Value
        End Set
    End Property


    Private _UserCode As String
    Public Property UserCode() As String
        Get
            Return Me._UserCode
        End Get
        Set(ByVal Value As String)
            Me._UserCode = Value
        End Set
    End Property


    Private _StcDesc As String
    Public Property StcDesc() As String
        Get
            Return Me._StcDesc
        End Get
        Set(ByVal Value As String)
            Me._StcDesc = Value
        End Set
    End Property


    ''' <summary>
    ''' StcCancel is text rather than Boolean, so any flag value is stored as given.
    ''' </summary>
    Private _StcCancel As String
    Public Property StcCancel() As String
        Get
            Return Me._StcCancel
        End Get
        Set(ByVal Value As String)
            Me._StcCancel = Value
        End Set
    End Property


    ''' <summary>
    ''' StCode and StkStoreCode are separate text fields; neither is derived from the other.
    ''' </summary>
    Private _StCode As String
    Public Property StCode() As String
        Get
            Return Me._StCode
        End Get
        Set(ByVal Value As String)
            Me._StCode = Value
        End Set
    End Property


    ''' <summary>
    ''' Int32 limits the barcode to whole numbers up to 2,147,483,647, so longer numeric codes,
    ''' codes with letters and leading zeros cannot be held; it starts at 0 because the constructor
    ''' does not set it.
    ''' </summary>
    Private _Barcode As Int32
    Public Property Barcode() As Int32
        Get
            Return Me._Barcode
        End Get
        Set(ByVal Value As Int32)
            Me._Barcode = Value
        End Set
    End Property


    ''' <summary>
    ''' Qoh, BcQoh and PhysicalStock are three independent Doubles; none is recalculated when
    ''' another changes.
    ''' </summary>
    Private _Qoh As Double
    Public Property Qoh() As Double
        Get
            Return Me._Qoh
        End Get
        Set(ByVal Value As Double)
            Me._Qoh = Value
        End Set
    End Property


    Private _BcQoh As Double
    Public Property BcQoh() As Double
        Get
            Return Me._BcQoh
        End Get
        Set(ByVal Value As Double)
            Me._BcQoh = Value
        End Set
    End Property


    Private _MhCode As String
    Public Property MhCode() As String
        Get
            Return Me._MhCode
        End Get
        Set(ByVal Value As String)
            Me._MhCode = Value
        End Set
    End Property


    Private _StkStoreCode As String
    Public Property StkStoreCode() As String
        Get
            Return Me._StkStoreCode
        End Get
        Set(ByVal Value As String)
            Me._StkStoreCode = Value
        End Set
    End Property


    Private _PhysicalStock As Double
    Public Property PhysicalStock() As Double
        Get
            Return Me._PhysicalStock
        End Get
        Set(ByVal Value As Double)
            Me._PhysicalStock = Value
        End Set
    End Property


    ''' <summary>
    ''' ACTPRATE is separate from PurRate and starts at 0.0 from the constructor.
    ''' </summary>
    Private _ACTPRATE As Double
    Public Property ACTPRATE() As Double
        Get
            Return Me._ACTPRATE
        End Get
        Set(ByVal Value As Double)
            Me._ACTPRATE = Value
        End Set
    End Property

#End Region
End Class
