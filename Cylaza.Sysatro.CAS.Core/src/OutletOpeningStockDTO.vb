''' <summary>
''' Holds the values for one opening-stock line: supplier, batch, expiry, quantities, rates, MRP,
''' tax code, document reference and location codes, plus two Boolean flags, Saved and Removed.
''' Every property is a direct pass-through with no checks. Strings start as "", numbers as 0,
''' Booleans as False, Char fields as ChrW(0) and DateTime fields as DateTime.MinValue. As a result,
''' an unset number, character or date cannot be told from an explicit one by its value alone.
''' </summary>
Public Class OutletOpeningStockDTO
   
    Public Property SupplierCode() As String
        Get
            Return _SupplierCode
        End Get
        Set(ByVal value As String)
            _SupplierCode = value
        End Set
    End Property
    Private _SupplierCode As String = ""

    Public Property BatchNo() As String
        Get
            Return _BatchNo
        End Get
        Set(ByVal value As String)
            _BatchNo = value
        End Set
    End Property
    Private _BatchNo As String = ""
   
    ''' <summary>
    ''' With no initializer this reads DateTime.MinValue until set, so a test such as ExpDate &lt;
    ''' Date.Today is True for a line whose expiry was never filled in.
    ''' </summary>
    Public Property ExpDate() As DateTime
        Get
            Return _ExpDate
        End Get
        Set(ByVal value As DateTime)
            _ExpDate = value
        End Set
    End Property
    Private _ExpDate As DateTime
    
    Public Property Qty() As Double
        Get
            Return _Qty
        End Get
        Set(ByVal value As Double)
            _Qty = value
        End Set
    End Property
    Private _Qty As Double = 0
    
    Public Property LooseQty() As Double
        Get
            Return _LooseQty
        End Get
        Set(ByVal value As Double)
            _LooseQty = value
        End Set
    End Property
    Private _LooseQty As Double = 0
   
    ''' <summary>
    ''' PurType, MrpType, DocType, Flag and BatchReqd each hold a single Char that starts as
    ''' ChrW(0). Comparing an unset one to "" is False, because ChrW(0) becomes a one-character
    ''' string. Under Option Strict Off, assigning "AB" stores only "A"c.
    ''' </summary>
    Public Property PurType() As Char
        Get
            Return _PurType
        End Get
        Set(ByVal value As Char)
            _PurType = value
        End Set
    End Property
    Private _PurType As Char
   
    Public Property PurRate() As Double
        Get
            Return _PurRate
        End Get
        Set(ByVal value As Double)
            _PurRate = value
        End Set
    End Property
    Private _PurRate As Double = 0
   
    Public Property MrpType() As Char
        Get
            Return _MrpType
        End Get
        Set(ByVal value As Char)
            _MrpType = value
        End Set
    End Property
    Private _MrpType As Char
    
    ''' <summary>
    ''' Mrp is Decimal while PurRate and OrgMrp are Double. An expression such as Mrp - OrgMrp is
    ''' therefore evaluated in Double, losing Decimal's exact fractional digits.
    ''' </summary>
    Public Property Mrp() As Decimal
        Get
            Return _Mrp
        End Get
        Set(ByVal value As Decimal)
            _Mrp = value
        End Set
    End Property
    Private _Mrp As Decimal = 0
    
    Public Property OrgMrp() As Double
        Get
            Return _OrgMrp
        End Get
        Set(ByVal value As Double)
            _OrgMrp = value
        End Set
    End Property
    Private _OrgMrp As Double = 0
    
    Public Property TaxCode() As String
        Get
            Return _TaxCode
        End Get
        Set(ByVal value As String)
            _TaxCode = value
        End Set
    End Property
    Private _TaxCode As String = ""
    ''' <summary>
    ''' ITN_STRIP and ITN_PACK are Integer, so fractional counts cannot be stored. Under Option
    ''' Strict Off, assigning 3.5 rounds half to even and stores 4.
    ''' </summary>
    Public Property ITN_STRIP() As Integer
        Get
            Return _ITN_STRIP
        End Get
        Set(ByVal value As Integer)
            _ITN_STRIP = value
        End Set
    End Property
    Private _ITN_STRIP As Integer = 0
  
    Public Property ITC_DOCNO() As String
        Get
            Return _ITC_DOCNO
        End Get
        Set(ByVal value As String)
            _ITC_DOCNO = value
        End Set
    End Property
    Private _ITC_DOCNO As String = ""
  
    Public Property ITC_SLNO() As String
        Get
            Return _ITC_SLNO
        End Get
        Set(ByVal value As String)
            _ITC_SLNO = value
        End Set
    End Property
    Private _ITC_SLNO As String = ""
  
    Public Property ITN_PACK() As Integer
        Get
            Return _ITN_PACK
        End Get
        Set(ByVal value As Integer)
            _ITN_PACK = value
        End Set
    End Property
    Private _ITN_PACK As Integer = 0
   
    Public Property ItemCode() As String
        Get
            Return _ItemCode
        End Get
        Set(ByVal value As String)
            _ItemCode = value
        End Set
    End Property
    Private _ItemCode As String = ""
    
    ''' <summary>
    ''' DocDate is a DateTime here and, like ExpDate, starts as DateTime.MinValue until the caller
    ''' sets it.
    ''' </summary>
    Public Property DocDate() As DateTime
        Get
            Return _DocDate
        End Get
        Set(ByVal value As DateTime)
            _DocDate = value
        End Set
    End Property
    Private _DocDate As DateTime
    
    Public Property DocType() As Char
        Get
            Return _DocType
        End Get
        Set(ByVal value As Char)
            _DocType = value
        End Set
    End Property
    Private _DocType As Char
   
    Public Property SlNo() As String
        Get
            Return _SlNo
        End Get
        Set(ByVal value As String)
            _SlNo = value
        End Set
    End Property
    Private _SlNo As String = ""
    
    Public Property Flag() As Char
        Get
            Return _Flag
        End Get
        Set(ByVal value As Char)
            _Flag = value
        End Set
    End Property
    Private _Flag As Char
   
    Public Property BatchReqd() As Char
        Get
            Return _BatchReqd
        End Get
        Set(ByVal value As Char)
            _BatchReqd = value
        End Set
    End Property
    Private _BatchReqd As Char

   
    ''' <summary>
    ''' StoreCode, OuCode and HoCode all start as "", so an empty code means the caller never
    ''' assigned one.
    ''' </summary>
    Public Property StoreCode() As String
        Get
            Return _StoreCode
        End Get
        Set(ByVal value As String)
            _StoreCode = value
        End Set
    End Property
    Private _StoreCode As String = ""
   
    Public Property OuCode() As String
        Get
            Return _OuCode
        End Get
        Set(ByVal value As String)
            _OuCode = value
        End Set
    End Property
    Private _OuCode As String = ""

   
    Public Property HoCode() As String
        Get
            Return _HoCode
        End Get
        Set(ByVal value As String)
            _HoCode = value
        End Set
    End Property
    Private _HoCode As String = ""
    
    ''' <summary>
    ''' Saved and Removed are independent Booleans that both start False. Nothing stops both being
    ''' True at once, so callers must decide how that combination is treated.
    ''' </summary>
    Public Property Saved() As Boolean
        Get
            Return _Saved
        End Get
        Set(ByVal value As Boolean)
            _Saved = value
        End Set
    End Property
    Private _Saved As Boolean

   
    Public Property Removed() As Boolean
        Get
            Return _Removed
        End Get
        Set(ByVal value As Boolean)
            _Removed = value
        End Set
    End Property
    Private _Removed As Boolean
End Class
