''' <summary>
''' Wraps a list of stock adjustment rows, each a StockAdjItemList carrying store, item, batch,
''' document, quantity, rate and pack values for one entry. StockAdjustmentDto only exposes the
''' list, which starts empty. Each StockAdjItemList property is a plain backing field with no
''' validation or cross-field logic. Quantities and rates are Double and two dates are DateTime,
''' while the remaining values are strings, some of which sit beside typed fields with related names
''' without being kept in sync.
''' </summary>
Public Class StockAdjustmentDto


    ''' <summary>
    ''' The getter returns the list itself, so callers append rows to it directly. The setter swaps
    ''' in whatever list it is given, including Nothing.
    ''' </summary>
    Private _stockAdj As List(Of StockAdjItemList) = New List(Of StockAdjItemList)

    Public Property stockAdj() As List(Of StockAdjItemList)
        Get
            Return _stockAdj
        End Get
        Set(ByVal value As List(Of StockAdjItemList))
            _stockAdj = value
        End Set
    End Property

End Class


''' <summary>
''' Despite its name, each instance is a single adjustment row, and StockAdjustmentDto.stockAdj
''' holds many of them.
''' </summary>
Public Class StockAdjItemList
    Private _StoreCode As String = ""
    Public Property StoreCode() As String
        Get
            Return _StoreCode
        End Get
        Set(ByVal value As String)
            _StoreCode = value
        End Set
    End Property


    ''' <summary>
    ''' Double fields start at 0 when unset, so a reader cannot tell a zero quantity from one that
    ''' was never assigned.
    ''' </summary>
    Private _PhyStock As Double
    Public Property PhyStock() As Double
        Get
            Return _PhyStock
        End Get

        Set(ByVal value As Double)
            _PhyStock = value
        End Set

    End Property


    ''' <summary>
    ''' LooseStock is stored independently of PhyStock, and neither value is derived from the other.
    ''' </summary>
    Private _LooseStock As Double
    Public Property LooseStock() As Double

        Get
            Return _LooseStock
        End Get

        Set(ByVal value As Double)
            _LooseStock = value
        End Set

    End Property


    Private _ItcType As String = ""
    Public Property ItcType() As String

        Get
            Return _ItcType
        End Get

        Set(ByVal value As String)
            _ItcType = value
        End Set

    End Property


    Private _Slno As String = ""
    Public Property Slno() As String

        Get
            Return _Slno
        End Get

        Set(ByVal value As String)
            _Slno = value
        End Set

    End Property


    Private _SuppCode As String = ""
    Public Property SuppCode() As String

        Get
            Return _SuppCode
        End Get

        Set(ByVal value As String)
            _SuppCode = value
        End Set

    End Property


    Private _ItemCode As String = ""
    Public Property ItemCode() As String

        Get
            Return _ItemCode
        End Get

        Set(ByVal value As String)
            _ItemCode = value
        End Set

    End Property


    ''' <summary>
    ''' RemPhyQty and PhyQty, like RemLooseQty and LooseQty, are stored side by side with no
    ''' arithmetic linking them. Any relation between them is computed by the caller.
    ''' </summary>
    Private _RemPhyQty As Double
    Public Property RemPhyQty() As Double

        Get
            Return _RemPhyQty
        End Get

        Set(ByVal value As Double)
            _RemPhyQty = value
        End Set

    End Property


    Private _PhyQty As Double
    Public Property PhyQty() As Double

        Get
            Return _PhyQty
        End Get

        Set(ByVal value As Double)
            _PhyQty = value
        End Set

    End Property

    Private _RemLooseQty As Double
    Public Property RemLooseQty() As Double

        Get
            Return _RemLooseQty
        End Get

        Set(ByVal value As Double)
            _RemLooseQty = value
        End Set

    End Property


    Private _LooseQty As Double
    Public Property LooseQty() As Double

        Get
            Return _LooseQty
        End Get

        Set(ByVal value As Double)
            _LooseQty = value
        End Set

    End Property


    Private _StcDesc As String = ""
    Public Property StcDesc() As String

        Get
            Return _StcDesc
        End Get

        Set(ByVal value As String)
            _StcDesc = value
        End Set

    End Property


    ''' <summary>
    ''' Breakable is a string while BreakQty is a Double, and the two are not checked against each
    ''' other.
    ''' </summary>
    Private _Breakable As String = ""
    Public Property Breakable() As String

        Get
            Return _Breakable
        End Get

        Set(ByVal value As String)
            _Breakable = value
        End Set

    End Property

    Private _BreakQty As Double
    Public Property BreakQty() As Double

        Get
            Return _BreakQty
        End Get

        Set(ByVal value As Double)
            _BreakQty = value
        End Set

    End Property


    Private _Batch As String = ""
    Public Property Batch() As String

        Get
            Return _Batch
        End Get

        Set(ByVal value As String)
            _Batch = value
        End Set

    End Property


    Private _Doctype As String = ""
    Public Property Doctype() As String

        Get
            Return _Doctype
        End Get

        Set(ByVal value As String)
            _Doctype = value
        End Set

    End Property


    Private _Docno As String = ""
    Public Property Docno() As String

        Get
            Return _Docno
        End Get

        Set(ByVal value As String)
            _Docno = value
        End Set

    End Property


    Private _ItcSlno As String = ""
    Public Property ItcSlno() As String

        Get
            Return _ItcSlno
        End Get

        Set(ByVal value As String)
            _ItcSlno = value
        End Set

    End Property


    ''' <summary>
    ''' ExpiryDate stays at DateTime.MinValue until set. The separate string ItemExpiryDate is not
    ''' updated when this changes, and this is not updated when it changes.
    ''' </summary>
    Private _ExpiryDate As DateTime
    Public Property ExpiryDate() As DateTime

        Get
            Return _ExpiryDate
        End Get

        Set(ByVal value As DateTime)
            _ExpiryDate = value
        End Set

    End Property


    ''' <summary>
    ''' PurRate and ACTPRATE, like ItemMrp and OrgMRP, are separate fields, so setting one leaves
    ''' its counterpart unchanged.
    ''' </summary>
    Private _PurRate As Double
    Public Property PurRate() As Double

        Get
            Return _PurRate
        End Get

        Set(ByVal value As Double)
            _PurRate = value
        End Set

    End Property


    Private _ItemMrp As Double
    Public Property ItemMrp() As Double

        Get
            Return _ItemMrp
        End Get

        Set(ByVal value As Double)
            _ItemMrp = value
        End Set

    End Property


    Private _ItcNew As String = ""
    Public Property ItcNew() As String

        Get
            Return _ItcNew
        End Get

        Set(ByVal value As String)
            _ItcNew = value
        End Set

    End Property

    Private _Purtype As String = ""

    Public Property Purtype() As String

        Get
            Return _Purtype
        End Get

        Set(ByVal value As String)
            _Purtype = value
        End Set

    End Property


    Private _MrpType As String = ""
    Public Property MrpType() As String

        Get
            Return _MrpType
        End Get

        Set(ByVal value As String)
            _MrpType = value
        End Set

    End Property


    ''' <summary>
    ''' ItnStrip and ItnPack are strings while the quantities are Double, so using them in
    ''' arithmetic requires a conversion by the caller.
    ''' </summary>
    Private _ItnStrip As String = ""
    Public Property ItnStrip() As String

        Get
            Return _ItnStrip
        End Get

        Set(ByVal value As String)
            _ItnStrip = value
        End Set

    End Property


    Private _ItnPack As String = ""
    Public Property ItnPack() As String

        Get
            Return _ItnPack
        End Get

        Set(ByVal value As String)
            _ItnPack = value
        End Set

    End Property

    ''' <summary>
    ''' Docdt also defaults to DateTime.MinValue when the caller never assigns it.
    ''' </summary>
    Private _Docdt As DateTime
    Public Property Docdt() As DateTime

        Get
            Return _Docdt
        End Get

        Set(ByVal value As DateTime)
            _Docdt = value
        End Set

    End Property


    ''' <summary>
    ''' Unlike the string fields above, this field and the next three have no initializer, so their
    ''' getters return Nothing until set. Code that calls string methods on them must check for
    ''' Nothing first.
    ''' </summary>
    Private _TxCode As String
    Public Property TxCode() As String

        Get
            Return _TxCode
        End Get

        Set(ByVal value As String)
            _TxCode = value
        End Set

    End Property


    Private _ItemExpiryDate As String
    Public Property ItemExpiryDate() As String

        Get
            Return _ItemExpiryDate
        End Get

        Set(ByVal value As String)
            _ItemExpiryDate = value
        End Set

    End Property


    ''' <summary>
    ''' ITNQOH and ITNLQOH are text, whereas PhyStock and LooseStock hold similar-looking figures as
    ''' Double. Nothing converts between them.
    ''' </summary>
    Private _ITNQOH As String
    Public Property ITNQOH() As String

        Get
            Return _ITNQOH
        End Get

        Set(ByVal value As String)
            _ITNQOH = value
        End Set

    End Property


    Private _ITNLQOH As String
    Public Property ITNLQOH() As String

        Get
            Return _ITNLQOH
        End Get

        Set(ByVal value As String)
            _ITNLQOH = value
        End Set

    End Property


    Private _OrgMRP As Double
    Public Property OrgMRP() As Double

        Get
            Return _OrgMRP
        End Get

        Set(ByVal value As Double)
            _OrgMRP = value
        End Set

    End Property

    ''' <summary>
    ''' The explicit 0.0 initializer matches the default value a Double field would get anyway.
    ''' </summary>
    Private _ACTPRATE As Double = 0.0

    Public Property ACTPRATE() As Double

        Get
            Return _ACTPRATE
        End Get

        Set(ByVal value As Double)
            _ACTPRATE = value
        End Set

    End Property

End Class
