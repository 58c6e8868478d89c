''' <summary>
''' Models a purchase claim as a header object holding supplier, total, user, financial year, store
''' and head-office codes. The header also holds a list of PurchaseClaimDetailDTO lines, each
''' carrying item, batch, document, quantity, rate, tax and price values. The header exposes that
''' list through PurchaseClaimDetail, and each line keeps its own document and supplier fields, so
''' nothing here ties a line back to its header or checks that they agree. Every property is a
''' direct read or write of its field, and no total, tax or amount is derived. Only the detail class
''' has a constructor, which sets PurClaimRetType to O.
''' </summary>
Public NotInheritable Class PurchaseClaimDTO : Inherits DTO

#Region "Fields..."

        ''' <summary>
        ''' The header class has no constructor, so its String fields start as Nothing, its Char as
        ''' Chr(0) and its Decimal as 0 until set.
        ''' </summary>
        Private _PurClaimSlno As String
        Private _PurDocNo As String
        ''' <summary>
        ''' CreditOrCash is a single Char, so a longer String assigned through implicit conversion
        ''' keeps only its first character.
        ''' </summary>
        Private _CreditOrCash As Char
        Private _PurClaimDesc As String
        Private _SupplierCode As String
        ''' <summary>
        ''' The claim total is a Decimal held exactly as given, and nothing here sums the lines'
        ''' Amount values into it. For example, lines of 100.50 and 49.50 need the caller to set the
        ''' total to 150.00 itself.
        ''' </summary>
        Private _PurClaimTotalAmnt As Decimal
        Private _PurClaimUserCode As String
        Private _FinYear As String
        Private _StoreCode As String
        Private _HoCode As String

        ''' <summary>
        ''' The list field is never created in this class, so PurchaseClaimDetail returns Nothing on
        ''' a new instance, and lines can be added only after a list is assigned.
        ''' </summary>
        Private _PurchaseClaimDetail As List(Of PurchaseClaimDetailDTO)
#End Region

#Region "Properties"
    ''' <summary>
    ''' Comment for PurchaseClaimDTO PurClaimSlno
    ''' </summary>
    ''' 
    Public Property PurClaimSlno() As String
        Get
            Return _PurClaimSlno
        End Get
        Set(ByVal value As String)
            _PurClaimSlno = value
        End Set
    End Property
    ''' <summary>
    ''' Comment for PurchaseClaimDTO PurDocNo
    ''' </summary>
    ''' 
    Public Property PurDocNo() As String
        Get
            Return _PurDocNo
        End Get
        Set(ByVal value As String)
            _PurDocNo = value
        End Set
    End Property
    ''' <summary>
    ''' Comment for PurchaseClaimDTO CreditOrCash
    ''' </summary>
    ''' 
    Public Property CreditOrCash() As Char
        Get
            Return _CreditOrCash
        End Get
        Set(ByVal value As Char)
            _CreditOrCash = value
        End Set
    End Property
    ''' <summary>
    ''' Comment for PurchaseClaimDTO PurClaimDesc
    ''' </summary>
    ''' 
    Public Property PurClaimDesc() As String
        Get
            Return _PurClaimDesc
        End Get
        Set(ByVal value As String)
            _PurClaimDesc = value
        End Set
    End Property
    ''' <summary>
    ''' Comment for PurchaseClaimDTO SupplierCode
    ''' </summary>
    ''' 
    Public Property SupplierCode() As String
        Get
            Return _SupplierCode
        End Get
        Set(ByVal value As String)
            _SupplierCode = value
        End Set
    End Property
    ''' <summary>
    ''' Comment for PurchaseClaimDTO PurClaimTotalAmnt
    ''' </summary>
    ''' 
    Public Property PurClaimTotalAmnt() As Decimal
        Get
            Return _PurClaimTotalAmnt
        End Get
        Set(ByVal value As Decimal)
            _PurClaimTotalAmnt = value
        End Set
    End Property
    ''' <summary>
    ''' Comment for PurchaseClaimDTO PurClaimUserCode
    ''' </summary>
    ''' 
    Public Property PurClaimUserCode() As String
        Get
            Return _PurClaimUserCode
        End Get
        Set(ByVal value As String)
            _PurClaimUserCode = value
        End Set
    End Property
    ''' <summary>
    ''' Comment for PurchaseClaimDTO FinYear
    ''' </summary>
    ''' 
    Public Property FinYear() As String
        Get
            Return _FinYear
        End Get
        Set(ByVal value As String)
            _FinYear = value
        End Set
    End Property
    ''' <summary>
    ''' Comment for PurchaseClaimDTO StoreCode
    ''' </summary>
    ''' 
    Public Property StoreCode() As String
        Get
            Return _StoreCode
        End Get
        Set(ByVal value As String)
            _StoreCode = value
        End Set
    End Property
    ''' <summary>
    ''' Comment for PurchaseClaimDTO HoCode
    ''' </summary>
    ''' 
    Public Property HoCode() As String
        Get
            Return _HoCode
        End Get
        Set(ByVal value As String)
            _HoCode = value
        End Set
    End Property

    ''' <summary>
    ''' Get Set PurchaseClaimDetail
    ''' </summary>
    ''' 
    Public Property PurchaseClaimDetail() As List(Of PurchaseClaimDetailDTO)
        Get
            Return _PurchaseClaimDetail
        End Get
        Set(value As List(Of PurchaseClaimDetailDTO))
            ' The setter keeps the caller's list reference, so later Add or Remove calls on that
            ' list, or on the list the getter returns, change this claim's lines directly.
            _PurchaseClaimDetail = value
        End Set
    End Property
#End Region

End Class
    ''' <summary>
    ''' Each instance is one claim line. Its Decimal quantities and amounts start at 0, its Date
    ''' fields at Date.MinValue, and its Char fields other than PurClaimRetType at Chr(0).
    ''' </summary>
    Public Class PurchaseClaimDetailDTO : Inherits DTO
#Region "Fields..."

        Private _ItemCode As String
        Private _DetSupplierCode As String
        ''' <summary>
        ''' Strip, Pack, Qty and SetQty are separate Decimal values, and this class does not convert
        ''' between them or relate them to each other.
        ''' </summary>
        Private _Strip As Decimal
        Private _Pack As Decimal
        Private _BatchNo As String
        ''' <summary>
        ''' ExpDate and DocDate are value-type Dates, so an unset one reads Date.MinValue, and a
        ''' check for a missing date must compare against that value.
        ''' </summary>
        Private _ExpDate As Date
        Private _DocNo As String
        Private _DocDate As Date
        ''' <summary>
        ''' DocType is a Char here but a String in BarcodePrintingItems. A Char converts to String
        ''' without loss, while converting the other way keeps only one character.
        ''' </summary>
        Private _DocType As Char
        Private _ItemSlno As String
        Private _Qty As Decimal
        Private _Rate As Decimal
        ''' <summary>
        ''' PCNSTVAL, TaxPercent, TaxAmount and Amount are stored independently, and no setter
        ''' recomputes TaxAmount or Amount when Qty, Rate or TaxPercent changes.
        ''' </summary>
        Private _PCNSTVAL As Decimal
        Private _TaxPercent As Decimal
        Private _TaxAmount As Decimal
        Private _Amount As Decimal
        Private _TaxCode As String
        ''' <summary>
        ''' Mrp, PurchaseRate and OriginalMrp are Decimal, unlike the Double prices in
        ''' BarcodePrintingItems, so copying them there converts to binary floating point and can
        ''' lose exact decimal digits.
        ''' </summary>
        Private _Mrp As Decimal
        Private _PurchaseRate As Decimal
        ''' <summary>
        ''' MrpType and PurchaseType are Char codes with no allowed set enforced, and their default
        ''' is Chr(0), not a letter.
        ''' </summary>
        Private _MrpType As Char
        Private _PurchaseType As Char
        Private _SetQty As Decimal
        Private _BarCode As String
        Private _OriginalMrp As Decimal
        Private _PurClaimRetType As Char
        ''' <summary>
        ''' Qoh and BcQoh are separate Decimal values with no relation enforced between them or to
        ''' Qty, so a line may hold a Qty larger than either.
        ''' </summary>
        Private _Qoh As Decimal
        Private _BcQoh As Decimal

        ''' <summary>
        ''' Saved and Removed are plain Boolean flags that start False. Nothing in this class reads
        ''' them, and setting both to True at once is not prevented.
        ''' </summary>
        Private _Saved As Boolean
        Private _Removed As Boolean
#End Region

        ''' <summary>
        ''' A line built without setting PurClaimRetType reads O rather than Chr(0), while every
        ''' other field keeps its type's default; for example, Qty reads 0.
        ''' </summary>
        Public Sub New()
            ' The c suffix makes "O" a Char literal, which matches the property type without a
            ' String-to-Char conversion.
            PurClaimRetType = "O"c
        End Sub

#Region "Properties"
    ''' <summary>
    ''' Comment for PurchaseClaimDetailDTO ItemCode
    ''' </summary>
    ''' 
    Public Property ItemCode() As String
        Get
            Return _ItemCode
        End Get
        Set(ByVal value As String)
            _ItemCode = value
        End Set
    End Property
    ''' <summary>
    ''' Comment for PurchaseClaimDetailDTO DetSupplierCode
    ''' </summary>
    ''' 
    Public Property DetSupplierCode() As String
        Get
            Return _DetSupplierCode
        End Get
        Set(ByVal value As String)
            _DetSupplierCode = value
        End Set
    End Property
    ''' <summary>
    ''' Comment for PurchaseClaimDetailDTO Strip
    ''' </summary>
    ''' 
    Public Property Strip() As Decimal
        Get
            Return _Strip
        End Get
        Set(ByVal value As Decimal)
            _Strip = value
        End Set
    End Property
    ''' <summary>
    ''' Comment for PurchaseClaimDetailDTO Pack
    ''' </summary>
    ''' 
    Public Property Pack() As Decimal
        Get
            Return _Pack
        End Get
        Set(ByVal value As Decimal)
            _Pack = value
        End Set
    End Property
    ''' <summary>
    ''' Comment for PurchaseClaimDetailDTO BatchNo
    ''' </summary>
    ''' 
    Public Property BatchNo() As String
        Get
            Return _BatchNo
        End Get
        Set(ByVal value As String)
            _BatchNo = value
        End Set
    End Property
    ''' <summary>
    ''' Comment for PurchaseClaimDetailDTO ExpDate
    ''' </summary>
    ''' 
    Public Property ExpDate() As Date
        Get
            Return _ExpDate
        End Get
        Set(ByVal value As Date)
            _ExpDate = value
        End Set
    End Property
    ''' <summary>
    ''' Comment for PurchaseClaimDetailDTO DocNo
    ''' </summary>
    ''' 
    Public Property DocNo() As String
        Get
            Return _DocNo
        End Get
        Set(ByVal value As String)
            _DocNo = value
        End Set
    End Property
    ''' <summary>
    ''' Comment for PurchaseClaimDetailDTO DocDate
    ''' </summary>
    ''' 
    Public Property DocDate() As Date
        Get
            Return _DocDate
        End Get
        Set(ByVal value As Date)
            _DocDate = value
        End Set
    End Property
    ''' <summary>
    ''' Comment for PurchaseClaimDetailDTO DocType
    ''' </summary>
    ''' 
    Public Property DocType() As Char
        Get
            Return _DocType
        End Get
        Set(ByVal value As Char)
            _DocType = value
        End Set
    End Property
    ''' <summary>
    ''' Comment for PurchaseClaimDetailDTO ItemSlno
    ''' </summary>
    ''' 
    Public Property ItemSlno() As String
        Get
            Return _ItemSlno
        End Get
        Set(ByVal value As String)
            _ItemSlno = value
        End Set
    End Property
    ''' <summary>
    ''' Comment for PurchaseClaimDetailDTO Qty
    ''' </summary>
    ''' 
    Public Property Qty() As Decimal
        Get
            Return _Qty
        End Get
        Set(ByVal value As Decimal)
            _Qty = value
        End Set
    End Property
    ''' <summary>
    ''' Comment for PurchaseClaimDetailDTO Rate
    ''' </summary>
    ''' 
    Public Property Rate() As Decimal
        Get
            Return _Rate
        End Get
        Set(ByVal value As Decimal)
            _Rate = value
        End Set
    End Property
    ''' <summary>
    ''' Comment for PurchaseClaimDetailDTO PCNSTVAL
    ''' </summary>
    ''' 
    Public Property PCNSTVAL() As Decimal
        Get
            Return _PCNSTVAL
        End Get
        Set(ByVal value As Decimal)
            _PCNSTVAL = value
        End Set
    End Property
    ''' <summary>
    ''' Comment for PurchaseClaimDetailDTO TaxPercent
    ''' </summary>
    ''' 
    Public Property TaxPercent() As Decimal
        Get
            Return _TaxPercent
        End Get
        Set(ByVal value As Decimal)
            _TaxPercent = value
        End Set
    End Property
    ''' <summary>
    ''' Comment for PurchaseClaimDetailDTO TaxAmount
    ''' </summary>
    ''' 
    Public Property TaxAmount() As Decimal
        Get
            Return _TaxAmount
        End Get
        Set(ByVal value As Decimal)
            _TaxAmount = value
        End Set
    End Property
    ''' <summary>
    ''' Comment for PurchaseClaimDetailDTO Amount
    ''' </summary>
    ''' 
    Public Property Amount() As Decimal
        Get
            Return _Amount
        End Get
        Set(ByVal value As Decimal)
            _Amount = value
        End Set
    End Property
    ''' <summary>
    ''' Comment for PurchaseClaimDetailDTO TaxCode
    ''' </summary>
    ''' 
    Public Property TaxCode() As String
        Get
            Return _TaxCode
        End Get
        Set(ByVal value As String)
            _TaxCode = value
        End Set
    End Property
    ''' <summary>
    ''' Comment for PurchaseClaimDetailDTO Mrp
    ''' </summary>
    ''' 
    Public Property Mrp() As Decimal
        Get
            Return _Mrp
        End Get
        Set(ByVal value As Decimal)
            _Mrp = value
        End Set
    End Property
    ''' <summary>
    ''' Comment for PurchaseClaimDetailDTO PurchaseRate
    ''' </summary>
    ''' 
    Public Property PurchaseRate() As Decimal
        Get
            Return _PurchaseRate
        End Get
        Set(ByVal value As Decimal)
            _PurchaseRate = value
        End Set
    End Property
    ''' <summary>
    ''' Comment for PurchaseClaimDetailDTO MrpType
    ''' </summary>
    ''' 
    Public Property MrpType() As Char
        Get
            Return _MrpType
        End Get
        Set(ByVal value As Char)
            _MrpType = value
        End Set
    End Property
    ''' <summary>
    ''' Comment for PurchaseClaimDetailDTO PurchaseType
    ''' </summary>
    ''' 
    Public Property PurchaseType() As Char
        Get
            Return _PurchaseType
        End Get
        Set(ByVal value As Char)
            _PurchaseType = value
        End Set
    End Property
    ''' <summary>
    ''' Comment for PurchaseClaimDetailDTO SetQty
    ''' </summary>
    ''' 
    Public Property SetQty() As Decimal
        Get
            Return _SetQty
        End Get
        Set(ByVal value As Decimal)
            _SetQty = value
        End Set
    End Property

    ''' <summary>
    ''' Comment for PurchaseClaimDetailDTO Barcode
    ''' </summary>
    ''' 
    Public Property BarCode() As String
        Get
            Return _BarCode
        End Get
        Set(ByVal value As String)
            _BarCode = value
        End Set
    End Property
    ''' <summary>
    ''' Comment for PurchaseClaimDetailDTO OriginalMrp
    ''' </summary>
    ''' 
    Public Property OriginalMrp() As Decimal
        Get
            Return _OriginalMrp
        End Get
        Set(ByVal value As Decimal)
            _OriginalMrp = value
        End Set
    End Property
    ''' <summary>
    ''' Comment for PurchaseClaimDetailDTO PurClaimRetType
    ''' </summary>
    ''' 
    Public Property PurClaimRetType() As Char
        Get
            Return _PurClaimRetType
        End Get
        Set(ByVal value As Char)
            ' The setter overwrites the constructor's O with any Char, including Chr(0), without
            ' checking it against a set of codes.
            _PurClaimRetType = value
        End Set
    End Property

    Public Property Qoh() As Decimal
        Get
            Return _Qoh
        End Get
        Set(value As Decimal)
            ' Negative values are accepted for both Qoh and BcQoh, and nothing here clamps them to
            ' zero.
            _Qoh = value
        End Set
    End Property

    Public Property BcQoh() As Decimal
        Get
            Return _BcQoh
        End Get
        Set(value As Decimal)
            _BcQoh = value
        End Set
    End Property

    ''' <summary>
    ''' Get set property for Saved
    ''' </summary>
    ''' 
    Public Property Saved() As Boolean
        Get
            Return _Saved
        End Get
        Set(value As Boolean)
            ' Setting Saved changes only this flag; it does not clear Removed or touch any other
            ' field.
            _Saved = value
        End Set
    End Property
    ''' <summary>
    ''' Get set property for Removed
    ''' </summary>
    ''' 
    Public Property Removed() As Boolean
        Get
            Return _Removed
        End Get
        Set(value As Boolean)
            ' Removed, like Saved, is only a stored flag. Marking a line removed does not take it
            ' out of the header's PurchaseClaimDetail list, so code that walks the list must test
            ' this flag.
            _Removed = value
        End Set
    End Property
#End Region
End Class
