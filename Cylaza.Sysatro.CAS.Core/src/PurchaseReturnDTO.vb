#Region "Namespaces"
#End Region

''' <summary>
''' PurchaseReturnDTO is used to transfer the PurchaseReturn data.
''' </summary>
''' 
Public NotInheritable Class PurchaseReturnDTO : Inherits DTO

#Region "Fields..."

	''' <summary>
	''' The constructor gives starting values only to InterStateGST, the three GST amounts,
	''' RegisteredSupplier, BillDate and PucSlno. This field and the other strings through Prc_Type
	''' start as Nothing, so check for Nothing before using them.
	''' </summary>
	Private _MastSuCode As String

	Private _Narration As String

	Private _BillNo As String

	Private _PrcSlno As String

	Private _Prno As String

	''' <summary>
	''' The return's amount and tax are held as text, unlike the Decimal Amount and TaxAmt on each
	''' line. Totals must be parsed before any arithmetic and formatted when stored here.
	''' </summary>
	Private _PrnAmount As String

	Private _prnTax As String

	Private _FinYear As String

	Private _StCode As String

	Private _Prc_Type As String

	''' <summary>
	''' Under GST an inter-state supply is taxed as IGST and an intra-state one as CGST plus SGST.
	''' This flag and the three amounts below are set independently, and nothing here keeps them
	''' consistent.
	''' </summary>
	Private _InterStateGST As Boolean

	''' <summary>
	''' The header GST amounts are Double while line TaxAmt and Amount are Decimal. Putting a
	''' Decimal into these is a widening conversion; reading them back into Decimal is narrowing.
	''' </summary>
	Private _SGSTAMT As Double

	Private _CGSTAMT As Double

	Private _IGSTAMT As Double

	Private _RegisteredSupplier As String

	Private _BillDate As DateTime

	Private _PucSlno As String

	''' <summary>
	''' The list of PurchaseReturnDetailDTO.
	''' </summary>
	''' 
	Private _PurchaseRetDetl As List(Of PurchaseReturnDetlDTO)
#End Region
	''' <summary>
	''' New of PurchaseReturnDTO 
	''' </summary>
	''' 
	Public Sub New()
		' Restates the Boolean default, so a new return counts as intra-state until changed.
		InterStateGST = False
		' Nothing on a Double is 0, so all three GST amounts start at 0.
		SGSTAMT = Nothing
		CGSTAMT = Nothing
		IGSTAMT = Nothing
		' A new return is marked "N" rather than left Nothing, so RegisteredSupplier always yields
		' a string even when never set.
		RegisteredSupplier = "N"
		' Nothing on a DateTime gives DateTime.MinValue, so an unset bill date reads as 1 January
		' 0001.
		BillDate = Nothing
		' PucSlno starts as "" while PrcSlno stays Nothing, so the two need different empty
		' checks.
		PucSlno = ""
	End Sub
#Region "Properties"
    ''' <summary>
    ''' Comment for PurchaseReturn MastSuCode
    ''' </summary>
    ''' 
	Public Property MastSuCode() As String
		Get
			Return _MastSuCode
		End Get
		Set(ByVal value As String)
			_MastSuCode = value
		End Set
	End Property
	''' <summary>
	''' Comment for PurchaseReturn Narration
	''' </summary>
	''' 
	Public Property Narration() As String
		Get
			Return _Narration
		End Get
		Set(ByVal value As String)
			_Narration = value
		End Set
	End Property
	''' <summary>
	''' Comment for PurchaseReturn BillNo
	''' </summary>
	''' 
	Public Property BillNo() As String
		Get
			Return _BillNo
		End Get
		Set(ByVal value As String)
			_BillNo = value
		End Set
	End Property
	''' <summary>
	''' Comment for PurchaseReturn PrcSlno
	''' </summary>
	''' 
	Public Property PrcSlno() As String
		Get
			Return _PrcSlno
		End Get
		Set(ByVal value As String)
			_PrcSlno = value
		End Set
	End Property
	''' <summary>
	''' Comment for PurchaseReturn Prno
	''' </summary>
	''' 
	Public Property Prno() As String
		Get
			Return _Prno
		End Get
		Set(ByVal value As String)
			_Prno = value
		End Set
	End Property
	''' <summary>
	''' Comment for PurchaseReturn PrnAmount
	''' </summary>
	''' 
	Public Property PrnAmount() As String
		Get
			Return _PrnAmount
		End Get
		Set(ByVal value As String)
			_PrnAmount = value
		End Set
	End Property
	''' <summary>
	''' Comment for PurchaseReturn prnTax
	''' </summary>
	''' 
	Public Property prnTax() As String
		Get
			Return _prnTax
		End Get
		Set(ByVal value As String)
			_prnTax = value
		End Set
	End Property
	''' <summary>
	''' Comment for PurchaseReturn FinYear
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
	''' Comment for PurchaseReturn StCode
	''' </summary>
	''' 
	Public Property StCode() As String
		Get
			Return _StCode
		End Get
		Set(ByVal value As String)
			_StCode = value
		End Set
	End Property
	''' <summary>
	''' Comment for PurchaseReturn Prc_Type
	''' </summary>
	''' 
	Public Property Prc_Type() As String
		Get
			Return _Prc_Type
		End Get
		Set(ByVal value As String)
			_Prc_Type = value
		End Set
	End Property
	''' <summary>
	''' Comment for PurchaseReturn InterStateGST
	''' </summary>
	''' 
	Public Property InterStateGST() As Boolean
		Get
			Return _InterStateGST
		End Get
		Set(ByVal value As Boolean)
			_InterStateGST = value
		End Set
	End Property
	''' <summary>
	''' Comment for PurchaseReturn SGSTAMT
	''' </summary>
	''' 
	Public Property SGSTAMT() As Double
		Get
			Return _SGSTAMT
		End Get
		Set(ByVal value As Double)
			_SGSTAMT = value
		End Set
	End Property
	''' <summary>
	''' Comment for PurchaseReturn CGSTAMT
	''' </summary>
	''' 
	Public Property CGSTAMT() As Double
		Get
			Return _CGSTAMT
		End Get
		Set(ByVal value As Double)
			_CGSTAMT = value
		End Set
	End Property
	''' <summary>
	''' Comment for PurchaseReturn IGSTAMT
	''' </summary>
	''' 
	Public Property IGSTAMT() As Double
		Get
			Return _IGSTAMT
		End Get
		Set(ByVal value As Double)
			_IGSTAMT = value
		End Set
	End Property
	''' <summary>
	''' Comment for PurchaseReturn RegisteredSupplier
	''' </summary>
	''' 
	Public Property RegisteredSupplier() As String
		Get
			Return _RegisteredSupplier
		End Get
		Set(ByVal value As String)
			_RegisteredSupplier = value
		End Set
	End Property
	''' <summary>
	''' Comment for PurchaseReturn BillDate
	''' </summary>
	''' 
	Public Property BillDate() As DateTime
		Get
			Return _BillDate
		End Get
		Set(ByVal value As DateTime)
			_BillDate = value
		End Set
	End Property
	''' <summary>
	''' Comment for PurchaseReturn PucSlno
	''' </summary>
	''' 
	Public Property PucSlno() As String
		Get
			Return _PucSlno
		End Get
		Set(ByVal value As String)
			_PucSlno = value
		End Set
	End Property
	''' <summary>
	''' Get set property for PurchaseRetDetl
	''' </summary>
	''' 
	Public Property PurchaseRetDetl() As List(Of PurchaseReturnDetlDTO)
		Get
			' The constructor never creates this list, so it returns Nothing until one is
			' assigned. Add lines only after setting a list.
			Return _PurchaseRetDetl
		End Get
		Set(value As List(Of PurchaseReturnDetlDTO))
			_PurchaseRetDetl = value
		End Set
	End Property
#End Region
End Class
    ''' <summary>
    ''' One line of a purchase return. Quantities, rates and MRPs are Decimal, but the fields from
    ''' Cratio through Iamt are Double. Strings stay Nothing and dates stay DateTime.MinValue until
    ''' set.
    ''' </summary>
    Public Class PurchaseReturnDetlDTO : Inherits DTO
#Region "Fields..."

        Private _ItCode As String
        Private _SuCode As String
        Private _Batchno As String
        ''' <summary>
        ''' Qty and FreeQty are held apart, and the class keeps no combined figure.
        ''' </summary>
        Private _Qty As Decimal
        Private _FreeQty As Decimal
        Private _PurType As String
        Private _PRNSTVAL As Decimal
        Private _PRate As Decimal
        Private _TaxPer As Decimal
        Private _TaxAmt As Decimal
        Private _DocType As String
        ''' <summary>
        ''' ActMarp, Mrp and OriginalMrp are separate values. Setting one does not change the
        ''' others.
        ''' </summary>
        Private _ActMarp As Decimal
        Private _Mrp As Decimal
        Private _DocDate As DateTime
        Private _DocNo As String
        Private _MrpType As String
        ''' <summary>
        ''' StripQty is an Integer and PackQty a String, so a pack count must be parsed before any
        ''' arithmetic with StripQty.
        ''' </summary>
        Private _StripQty As Integer
        Private _ItcSlno As String
        ''' <summary>
        ''' Stockable and BatchRqd are strings, not Booleans, so each reader compares them as text.
        ''' </summary>
        Private _Stockable As String
        Private _BatchRqd As String
        ''' <summary>
        ''' An unset expiry reads as DateTime.MinValue, which sorts before every real date.
        ''' </summary>
        Private _ExpDate As DateTime
        Private _Qoh As Decimal
        ''' <summary>
        ''' Amount is stored, not derived from Qty and PRate, so it holds whatever was last
        ''' assigned.
        ''' </summary>
        Private _Amount As Decimal
        Private _PackQty As String
        Private _TaxCode As String
        ''' <summary>
        ''' TaxSalPer is text while TaxPer is Decimal, and the two are not linked.
        ''' </summary>
        Private _TaxSalPer As String
        Private _OriginalMrp As Decimal
        ''' <summary>
        ''' Saved and Removed are independent flags that both start False. Nothing here stops both
        ''' being True at once.
        ''' </summary>
        Private _Saved As Boolean
        Private _Removed As Boolean
        Private _Barcode As String
        Private _RtnType As String
        Private _Cratio As Double
        Private _Sratio As Double
        Private _Cper As Double
        Private _Sper As Double
        ''' <summary>
        ''' Iper and Iamt sit beside Cper, Camt, Sper and Samt. Each of the six is set on its own,
        ''' with no check between them.
        ''' </summary>
        Private _Iper As Double
        Private _Camt As Double
        Private _Samt As Double
        Private _Iamt As Double
#End Region
        ''' <summary>
        ''' Assigns the same 0 these Double fields already hold. No other field gets a starting
        ''' value.
        ''' </summary>
        Public Sub New()
            Cratio = Nothing
            Sratio = Nothing
            Cper = Nothing
            Sper = Nothing
            Iper = Nothing
            Camt = Nothing
            Samt = Nothing
            Iamt = Nothing
        End Sub
#Region "Properties"
        ''' <summary>
        ''' Comment for PurchaseReturnDetlDTO ItCode
        ''' </summary>
        ''' 
        Public Property ItCode() As String
            Get
                Return _ItCode
            End Get
            Set(ByVal value As String)
                _ItCode = value
            End Set
        End Property
        ''' <summary>
        ''' Comment for PurchaseReturnDetlDTO SuCode
        ''' </summary>
        ''' 
        Public Property SuCode() As String
            Get
                Return _SuCode
            End Get
            Set(ByVal value As String)
                _SuCode = value
            End Set
        End Property
        ''' <summary>
        ''' Comment for PurchaseReturnDetlDTO Batchno
        ''' </summary>
        ''' 
        Public Property Batchno() As String
            Get
                Return _Batchno
            End Get
            Set(ByVal value As String)
                _Batchno = value
            End Set
        End Property
        ''' <summary>
        ''' Comment for PurchaseReturnDetlDTO Qty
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
        ''' Comment for PurchaseReturnDetlDTO FreeQty
        ''' </summary>
        ''' 
        Public Property FreeQty() As Decimal
            Get
                Return _FreeQty
            End Get
            Set(ByVal value As Decimal)
                _FreeQty = value
            End Set
        End Property
        ''' <summary>
        ''' Comment for PurchaseReturnDetlDTO PurType
        ''' </summary>
        ''' 
        Public Property PurType() As String
            Get
                Return _PurType
            End Get
            Set(ByVal value As String)
                _PurType = value
            End Set
        End Property
        ''' <summary>
        ''' Comment for PurchaseReturnDetlDTO PRNSTVAL
        ''' </summary>
        ''' 
        Public Property PRNSTVAL() As Decimal
            Get
                Return _PRNSTVAL
            End Get
            Set(ByVal value As Decimal)
                _PRNSTVAL = value
            End Set
        End Property
        ''' <summary>
        ''' Comment for PurchaseReturnDetlDTO PRate
        ''' </summary>
        ''' 
        Public Property PRate() As Decimal
            Get
                Return _PRate
            End Get
            Set(ByVal value As Decimal)
                _PRate = value
            End Set
        End Property
        ''' <summary>
        ''' Comment for PurchaseReturnDetlDTO TaxPer
        ''' </summary>
        ''' 
        Public Property TaxPer() As Decimal
            Get
                Return _TaxPer
            End Get
            Set(ByVal value As Decimal)
                _TaxPer = value
            End Set
        End Property
        ''' <summary>
        ''' Comment for PurchaseReturnDetlDTO TaxAmt
        ''' </summary>
        ''' 
        Public Property TaxAmt() As Decimal
            Get
                Return _TaxAmt
            End Get
            Set(ByVal value As Decimal)
                _TaxAmt = value
            End Set
        End Property
        ''' <summary>
        ''' Comment for PurchaseReturnDetlDTO DocType
        ''' </summary>
        ''' 
        Public Property DocType() As String
            Get
                Return _DocType
            End Get
            Set(ByVal value As String)
                _DocType = value
            End Set
        End Property
        ''' <summary>
        ''' Comment for PurchaseReturnDetlDTO ActMarp
        ''' </summary>
        ''' 
        Public Property ActMarp() As Decimal
            Get
                Return _ActMarp
            End Get
            Set(ByVal value As Decimal)
                _ActMarp = value
            End Set
        End Property
        ''' <summary>
        ''' Comment for PurchaseReturnDetlDTO Mrp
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
        ''' Comment for PurchaseReturnDetlDTO DocDate
        ''' </summary>
        ''' 
        Public Property DocDate() As DateTime
            Get
                Return _DocDate
            End Get
            Set(ByVal value As DateTime)
                _DocDate = value
            End Set
        End Property
        ''' <summary>
        ''' Comment for PurchaseReturnDetlDTO DocNo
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
        ''' Comment for PurchaseReturnDetlDTO MrpType
        ''' </summary>
        ''' 
        Public Property MrpType() As String
            Get
                Return _MrpType
            End Get
            Set(ByVal value As String)
                _MrpType = value
            End Set
        End Property
        ''' <summary>
        ''' Comment for PurchaseReturnDetlDTO StripQty
        ''' </summary>
        ''' 
        Public Property StripQty() As Integer
            Get
                Return _StripQty
            End Get
            Set(ByVal value As Integer)
                _StripQty = value
            End Set
        End Property
        ''' <summary>
        ''' Comment for PurchaseReturnDetlDTO ItcSlno
        ''' </summary>
        ''' 
        Public Property ItcSlno() As String
            Get
                Return _ItcSlno
            End Get
            Set(ByVal value As String)
                _ItcSlno = value
            End Set
        End Property
        ''' <summary>
        ''' Comment for PurchaseReturnDetlDTO Stockable
        ''' </summary>
        ''' 
        Public Property Stockable() As String
            Get
                Return _Stockable
            End Get
            Set(ByVal value As String)
                _Stockable = value
            End Set
        End Property
        ''' <summary>
        ''' Comment for PurchaseReturnDetlDTO BatchRqd
        ''' </summary>
        ''' 
        Public Property BatchRqd() As String
            Get
                Return _BatchRqd
            End Get
            Set(ByVal value As String)
                _BatchRqd = value
            End Set
        End Property
        ''' <summary>
        ''' Comment for PurchaseReturnDetlDTO ExpDate
        ''' </summary>
        ''' 
        Public Property ExpDate() As DateTime
            Get
                Return _ExpDate
            End Get
            Set(ByVal value As DateTime)
                _ExpDate = value
            End Set
        End Property
        ''' <summary>
        ''' Comment for PurchaseReturnDetlDTO Qoh
        ''' </summary>
        ''' 
        Public Property Qoh() As Decimal
            Get
                Return _Qoh
            End Get
            Set(ByVal value As Decimal)
                _Qoh = value
            End Set
        End Property
        ''' <summary>
        ''' Comment for PurchaseReturnDetlDTO Amount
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
        ''' Comment for PurchaseReturnDetlDTO PackQty
        ''' </summary>
        ''' 
        Public Property PackQty() As String
            Get
                Return _PackQty
            End Get
            Set(ByVal value As String)
                _PackQty = value
            End Set
        End Property
        ''' <summary>
        ''' Comment for PurchaseReturnDetlDTO TaxCode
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
        ''' Comment for PurchaseReturnDetlDTO TaxSalPer
        ''' </summary>
        ''' 
        Public Property TaxSalPer() As String
            Get
                Return _TaxSalPer
            End Get
            Set(ByVal value As String)
                _TaxSalPer = value
            End Set
        End Property
        ''' <summary>
        ''' Comment for PurchaseReturnDetlDTO OriginalMrp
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
        ''' Get set property for Saved
        ''' </summary>
        ''' 
        Public Property Saved() As Boolean
            Get
                Return _Saved
            End Get
            Set(ByVal value As Boolean)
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
            Set(ByVal value As Boolean)
                _Removed = value
            End Set
        End Property
        ''' <summary>
        ''' Comment for PurchaseReturnDetlDTO Barcode
        ''' </summary>
        ''' 
        Public Property Barcode() As String
            Get
                Return _Barcode
            End Get
            Set(ByVal value As String)
                _Barcode = value
            End Set
        End Property
        ''' <summary>
        ''' Comment for PurchaseReturnDetlDTO RtnType
        ''' </summary>
        ''' 
        Public Property RtnType() As String
            Get
                Return _RtnType
            End Get
            Set(ByVal value As String)
                _RtnType = value
            End Set
        End Property
        ''' <summary>
        ''' Comment for PurchaseReturnDetlDTO Cratio
        ''' </summary>
        ''' 
        Public Property Cratio() As Double
            Get
                Return _Cratio
            End Get
            Set(ByVal value As Double)
                _Cratio = value
            End Set
        End Property
        ''' <summary>
        ''' Comment for PurchaseReturnDetlDTO Sratio
        ''' </summary>
        ''' 
        Public Property Sratio() As Double
            Get
                Return _Sratio
            End Get
            Set(ByVal value As Double)
                _Sratio = value
            End Set
        End Property
        ''' <summary>
        ''' Comment for PurchaseReturnDetlDTO Cper
        ''' </summary>
        ''' 
        Public Property Cper() As Double
            Get
                Return _Cper
            End Get
            Set(ByVal value As Double)
                _Cper = value
            End Set
        End Property
        ''' <summary>
        ''' Comment for PurchaseReturnDetlDTO Sper
        ''' </summary>
        ''' 
        Public Property Sper() As Double
            Get
                Return _Sper
            End Get
            Set(ByVal value As Double)
                _Sper = value
            End Set
        End Property
        ''' <summary>
        ''' Comment for PurchaseReturnDetlDTO Iper
        ''' </summary>
        ''' 
        Public Property Iper() As Double
            Get
                Return _Iper
            End Get
            Set(ByVal value As Double)
                _Iper = value
            End Set
        End Property
        ''' <summary>
        ''' Comment for PurchaseReturnDetlDTO Camt
        ''' </summary>
        ''' 
        Public Property Camt() As Double
            Get
                Return _Camt
            End Get
            Set(ByVal value As Double)
                _Camt = value
            End Set
        End Property
        ''' <summary>
        ''' Comment for PurchaseReturnDetlDTO Samt
        ''' </summary>
        ''' 
        Public Property Samt() As Double
            Get
                Return _Samt
            End Get
            Set(ByVal value As Double)
                _Samt = value
            End Set
        End Property
        ''' <summary>
        ''' Comment for PurchaseReturnDetlDTO Iamt
        ''' </summary>
        ''' 
        Public Property Iamt() As Double
            Get
                Return _Iamt
            End Get
            Set(ByVal value As Double)
                _Iamt = value
            End Set
        End Property
#End Region
    End Class
