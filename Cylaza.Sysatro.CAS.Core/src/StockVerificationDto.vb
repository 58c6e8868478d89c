''' <summary>
''' Holds one stock verification line: document and batch identity, dates, quantities, rates, MRP
''' values, store codes, the counted physical stock and an adjustment quantity. Properties only
''' store and return their fields, with no checks and no links between them. AdjQty is not computed
''' here from PhysicalStock or ItnQty, so whatever fills the object must set each value itself. The
''' class derives from DTO. Fields without initializers start as Nothing for strings, 0 for numbers
''' and Date.MinValue for the three dates.
''' </summary>
Public Class StockVerificationDto
    Inherits DTO

    ''' <summary>
    ''' The string keys start as Nothing, not as an empty string. Calling a string method such as
    ''' Trim on an unset key throws a NullReferenceException, so test these keys with
    ''' String.IsNullOrEmpty.
    ''' </summary>
    Dim _StcSlNo As String
    Dim _StAdjSlNo As String
    ''' <summary>
    ''' The three Date fields have no initializer. Because Date is a value type, an unset date reads
    ''' as Date.MinValue (1 January 0001, 00:00) rather than Nothing.
    ''' </summary>
    Dim _StdDate As Date
    Dim _OutletCode As String
    Dim _SupplierCode As String
    Dim _ItemCode As String
    Dim _ItcType As String
    Dim _ItcDocNo As String
    Dim _ItcDocType As String
    Dim _ItcSlNo As String
    Dim _ItdDocDate As Date
    Dim _ItcBatchNo As String
    Dim _ItdExpDate As Date
    Dim _ItcNew As String
    ''' <summary>
    ''' The quantity is a Double while the rates and MRP fields below are Decimal. In Visual Basic a
    ''' mixed expression such as ItnQty * ItnPRate widens the Decimal and is evaluated in Double, so
    ''' the result loses Decimal's exact base-ten arithmetic.
    ''' </summary>
    Dim _ItnQty As Double = 0
    Dim _ItcPurType As String
    Dim _ItnPRate As Decimal = 0
    Dim _ItcMrpType As String
    Dim _ItnMrp As Decimal = 0
    Dim _ItnOriginalMrp As Decimal = 0
    ''' <summary>
    ''' The strip and pack counts are whole numbers with a default of 0, and the class does not
    ''' relate them to ItnQty.
    ''' </summary>
    Dim _ItnStrip As Integer = 0
    Dim _ItnPack As Integer = 0
    Dim _TaxCode As String
    Dim _stcDesc As String
    ''' <summary>
    ''' The barcode is held as an Integer. Leading zeros are dropped, so "00123" becomes 123, and
    ''' values above 2,147,483,647 cannot be stored.
    ''' </summary>
    Dim _PdnBarCode As Integer
    Dim _MhCode As String
    ''' <summary>
    ''' Two separate store codes are kept here, and the class does not require them to match.
    ''' </summary>
    Dim _StkStoreCode As String
    Dim _StoreCode As String
    ''' <summary>
    ''' PhysicalStock and AdjQty are Decimal with no initializer, so both start at 0. Their type
    ''' differs from ItnQty, which is a Double.
    ''' </summary>
    Dim _PhysicalStock As Decimal
    Dim _AdjQty As Decimal
    Dim _From As String
    ''' <summary>
    ''' ACTPRATE is a Double stored alongside the Decimal ItnPRate. The two rates are kept
    ''' separately, and neither is derived from the other here.
    ''' </summary>
    Dim _ACTPRATE As Double = 0

    Public Property StcSlNo() As String
        Get
            Return _StcSlNo
        End Get
        Set(ByVal value As String)
            _StcSlNo = value
        End Set
    End Property
    Public Property StAdjSlNo() As String
        Get
            Return _StAdjSlNo
        End Get
        Set(ByVal value As String)
            _StAdjSlNo = value
        End Set
    End Property
    Public Property StdDate() As Date
        Get
            Return _StdDate
        End Get
        Set(ByVal value As Date)
            _StdDate = value
        End Set
    End Property
    Public Property OutletCode() As String
        Get
            Return _OutletCode
        End Get
        Set(ByVal value As String)
            _OutletCode = value
        End Set
    End Property
    Public Property SupplierCode() As String
        Get
            Return _SupplierCode
        End Get
        Set(ByVal value As String)
            _SupplierCode = value
        End Set
    End Property
    Public Property ItemCode() As String
        Get
            Return _ItemCode
        End Get
        Set(ByVal value As String)
            _ItemCode = value
        End Set
    End Property
    Public Property ItcType() As String
        Get
            Return _ItcType
        End Get
        Set(ByVal value As String)
            _ItcType = value
        End Set
    End Property
    Public Property ItcDocNo() As String
        Get
            Return _ItcDocNo
        End Get
        Set(ByVal value As String)
            _ItcDocNo = value
        End Set
    End Property
    Public Property ItcDocType() As String
        Get
            Return _ItcDocType
        End Get
        Set(ByVal value As String)
            _ItcDocType = value
        End Set
    End Property
    Public Property ItcSlNo() As String
        Get
            Return _ItcSlNo
        End Get
        Set(ByVal value As String)
            _ItcSlNo = value
        End Set
    End Property
    Public Property ItdDocDate() As Date
        Get
            Return _ItdDocDate
        End Get
        Set(ByVal value As Date)
            _ItdDocDate = value
        End Set
    End Property
    Public Property ItcBatchNo() As String
        Get
            Return _ItcBatchNo
        End Get
        Set(ByVal value As String)
            _ItcBatchNo = value
        End Set
    End Property
    Public Property ItdExpDate() As Date
        Get
            Return _ItdExpDate
        End Get
        Set(ByVal value As Date)
            _ItdExpDate = value
        End Set
    End Property
    Public Property ItcNew() As String
        Get
            Return _ItcNew
        End Get
        Set(ByVal value As String)
            _ItcNew = value
        End Set
    End Property
    Public Property ItnQty() As Double
        Get
            Return _ItnQty
        End Get
        Set(ByVal value As Double)
            _ItnQty = value
        End Set
    End Property
    Public Property ItcPurType() As String
        Get
            Return _ItcPurType
        End Get
        Set(ByVal value As String)
            _ItcPurType = value
        End Set
    End Property
    Public Property ItnPRate() As Decimal
        Get
            Return _ItnPRate
        End Get
        Set(ByVal value As Decimal)
            _ItnPRate = value
        End Set
    End Property
    Public Property ItcMrpType() As String
        Get
            Return _ItcMrpType
        End Get
        Set(ByVal value As String)
            _ItcMrpType = value
        End Set
    End Property
    Public Property ItnMrp() As Decimal
        Get
            Return _ItnMrp
        End Get
        Set(ByVal value As Decimal)
            _ItnMrp = value
        End Set
    End Property
    Public Property ItnOriginalMrp() As Decimal
        Get
            Return _ItnOriginalMrp
        End Get
        Set(ByVal value As Decimal)
            _ItnOriginalMrp = value
        End Set
    End Property
    Public Property ItnStrip() As Integer
        Get
            Return _ItnStrip
        End Get
        Set(ByVal value As Integer)
            _ItnStrip = value
        End Set
    End Property
    Public Property ItnPack() As Integer
        Get
            Return _ItnPack
        End Get
        Set(ByVal value As Integer)
            _ItnPack = value
        End Set
    End Property
    Public Property TaxCode() As String
        Get
            Return _TaxCode
        End Get
        Set(ByVal value As String)
            _TaxCode = value
        End Set
    End Property

    Public Property stcDesc() As String
        Get
            Return _stcDesc
        End Get
        Set(ByVal value As String)
            _stcDesc = value
        End Set
    End Property
    Public Property PdnBarCode() As Integer
        Get
            Return _PdnBarCode
        End Get
        Set(ByVal value As Integer)
            _PdnBarCode = value
        End Set
    End Property

    Public Property MhCode() As String
        Get
            Return _MhCode
        End Get
        Set(ByVal value As String)
            _MhCode = value
        End Set
    End Property

    Public Property StkStoreCode() As String
        Get
            Return _StkStoreCode
        End Get
        Set(ByVal value As String)
            _StkStoreCode = value
        End Set
    End Property

    Public Property StoreCode() As String
        Get
            Return _StoreCode
        End Get
        Set(ByVal value As String)
            _StoreCode = value
        End Set
    End Property

    Public Property PhysicalStock() As Decimal
        Get
            Return _PhysicalStock
        End Get
        Set(ByVal value As Decimal)
            _PhysicalStock = value
        End Set
    End Property
    Public Property AdjQty() As Decimal
        Get
            Return _AdjQty
        End Get
        Set(ByVal value As Decimal)
            _AdjQty = value
        End Set
    End Property
    Public Property From() As String
        Get
            Return _From
        End Get
        Set(ByVal value As String)
            _From = value
        End Set
    End Property
    Public Property ACTPRATE() As Double
        Get
            Return _ACTPRATE
        End Get
        Set(ByVal value As Double)
            _ACTPRATE = value
        End Set
    End Property
End Class
