''' <summary>
''' Holds the values of one detail row as public read-write properties over private fields, with no
''' logic beyond storing and returning what callers assign. Most strings start empty, numbers at 0,
''' dates at Date.MinValue and the SAVED and REMOVED flags at False. GRC_CANCEL, ITC_FLAG and
''' GRC_OFFERITEM start with a non-blank letter, so a new instance already carries those values.
''' Related figures, such as tax percentages and tax amounts or quantities and free quantities, are
''' stored independently; nothing here derives one from another, so whoever fills the object must
''' keep them consistent.
''' </summary>
Public Class TemporaryGrnDetailsDTO

    ''' <summary>
    ''' String fields here are initialized to an empty string instead of being left as Nothing, so
    ''' string methods can be called on a fresh instance without a Nothing check.
    ''' </summary>
    Private _GRC_SLNO As String = ""
    Property GRC_SLNO() As String
        Get
            Return Me._GRC_SLNO
        End Get
        Set(ByVal value As String)
            Me._GRC_SLNO = value
        End Set
    End Property

    Private _GR_NO As String = ""
    Property GR_NO() As String
        Get
            Return Me._GR_NO
        End Get
        Set(ByVal value As String)
            Me._GR_NO = value
        End Set
    End Property

    ''' <summary>
    ''' A Date initialized with Nothing holds Date.MinValue, which is what GRD_DATE, ExpDate or
    ''' GRD_DOCDT return until assigned; no range or ordering between these dates is checked.
    ''' </summary>
    Private _GRD_DATE As Date = Nothing
    Property GRD_DATE() As Date
        Get
            Return Me._GRD_DATE
        End Get
        Set(ByVal value As Date)
            Me._GRD_DATE = value
        End Set
    End Property

    Private _ItemCode As String = ""
    Property ItemCode() As String
        Get
            Return Me._ItemCode
        End Get
        Set(ByVal value As String)
            Me._ItemCode = value
        End Set
    End Property

    Private _ItemDesc As String = ""
    Property ItemDesc() As String
        Get
            Return Me._ItemDesc
        End Get
        Set(ByVal value As String)
            Me._ItemDesc = value
        End Set
    End Property

    ''' <summary>
    ''' BatchRequired is a single Char with no check on which characters are allowed; whatever a
    ''' caller stores is returned as is.
    ''' </summary>
    Private _BatchRequired As Char = ""
    Property BatchRequired() As Char
        Get
            Return Me._BatchRequired
        End Get
        Set(ByVal value As Char)
            Me._BatchRequired = value
        End Set
    End Property

    Private _GRC_TYPE As Char = ""
    Property GRC_TYPE() As Char
        Get
            Return Me._GRC_TYPE
        End Get
        Set(ByVal value As Char)
            Me._GRC_TYPE = value
        End Set
    End Property

    ''' <summary>
    ''' Strip and Pack are Integers, so where implicit narrowing is allowed a fractional Double
    ''' assigned to them rounds to the nearest whole number with ties to even, e.g. 2.5 becomes 2
    ''' and 3.5 becomes 4.
    ''' </summary>
    Private _Strip As Integer = 0
    Property Strip() As Integer
        Get
            Return Me._Strip
        End Get
        Set(ByVal value As Integer)
            Me._Strip = value
        End Set
    End Property

    Private _Pack As Integer = 0
    Property Pack() As Integer
        Get
            Return Me._Pack
        End Get
        Set(ByVal value As Integer)
            Me._Pack = value
        End Set
    End Property

    Private _ITC_SLNO As String = ""
    Property ITC_SLNO() As String
        Get
            Return Me._ITC_SLNO
        End Get
        Set(ByVal value As String)
            Me._ITC_SLNO = value
        End Set
    End Property

    ''' <summary>
    ''' BatchNo and ExpDate are stored regardless of BatchRequired; the class does not tie them
    ''' together, so any rule linking them lives with the callers.
    ''' </summary>
    Private _BatchNo As String = ""
    Property BatchNo() As String
        Get
            Return Me._BatchNo
        End Get
        Set(ByVal value As String)
            Me._BatchNo = value
        End Set
    End Property

    Private _ExpDate As Date = Nothing
    Property ExpDate() As Date
        Get
            Return Me._ExpDate
        End Get
        Set(ByVal value As Date)
            Me._ExpDate = value
        End Set
    End Property

    Private _GRC_DOCNO As String = ""
    Property GRC_DOCNO() As String
        Get
            Return Me._GRC_DOCNO
        End Get
        Set(ByVal value As String)
            Me._GRC_DOCNO = value
        End Set
    End Property

    Private _GRD_DOCDT As Date = Nothing
    Property GRD_DOCDT() As Date
        Get
            Return Me._GRD_DOCDT
        End Get
        Set(ByVal value As Date)
            Me._GRD_DOCDT = value
        End Set
    End Property

    ''' <summary>
    ''' Quantities, rates and amounts use Double, so decimals such as 0.1 are held approximately;
    ''' totals over many rows can drift by tiny fractions and should be rounded before comparing or
    ''' displaying.
    ''' </summary>
    Private _GRN_QTY As Double = 0.0
    Property GRN_QTY() As Double
        Get
            Return Me._GRN_QTY
        End Get
        Set(ByVal value As Double)
            Me._GRN_QTY = value
        End Set
    End Property

    Private _GRN_FREE As Double = 0.0
    Property GRN_FREE() As Double
        Get
            Return Me._GRN_FREE
        End Get
        Set(ByVal value As Double)
            Me._GRN_FREE = value
        End Set
    End Property

    Private _GRN_RATE As Double = 0.0
    Property GRN_RATE() As Double
        Get
            Return Me._GRN_RATE
        End Get
        Set(ByVal value As Double)
            Me._GRN_RATE = value
        End Set
    End Property

    Private _ITN_MRP As Double = 0.0
    Property ITN_MRP() As Double
        Get
            Return Me._ITN_MRP
        End Get
        Set(ByVal value As Double)
            Me._ITN_MRP = value
        End Set
    End Property

    ''' <summary>
    ''' GRN_TAXPER and GRN_TAXAMT are independent; setting GRN_TAXPER to 12 leaves GRN_TAXAMT at
    ''' whatever it held before.
    ''' </summary>
    Private _GRN_TAXPER As Double = 0.0
    Property GRN_TAXPER() As Double
        Get
            Return Me._GRN_TAXPER
        End Get
        Set(ByVal value As Double)
            Me._GRN_TAXPER = value
        End Set
    End Property

    Private _GRN_TAXAMT As Double = 0.0
    Property GRN_TAXAMT() As Double
        Get
            Return Me._GRN_TAXAMT
        End Get
        Set(ByVal value As Double)
            Me._GRN_TAXAMT = value
        End Set
    End Property

    Private _GRN_MRKQTY As Double = 0.0
    Property GRN_MRKQTY() As Double
        Get
            Return Me._GRN_MRKQTY
        End Get
        Set(ByVal value As Double)
            Me._GRN_MRKQTY = value
        End Set
    End Property

    Private _GRN_MRKFREE As Double = 0.0
    Property GRN_MRKFREE() As Double
        Get
            Return Me._GRN_MRKFREE
        End Get
        Set(ByVal value As Double)
            Me._GRN_MRKFREE = value
        End Set
    End Property

    Private _TaxCode As String = ""
    Property TaxCode() As String
        Get
            Return Me._TaxCode
        End Get
        Set(ByVal value As String)
            Me._TaxCode = value
        End Set
    End Property

    ''' <summary>
    ''' Defaults to the letter N rather than blank, so code testing this field for N matches a fresh
    ''' row without anyone setting it.
    ''' </summary>
    Private _GRC_CANCEL As Char = "N"
    Property GRC_CANCEL() As Char
        Get
            Return Me._GRC_CANCEL
        End Get
        Set(ByVal value As Char)
            Me._GRC_CANCEL = value
        End Set
    End Property

    Private _MrpType As Char = ""
    Property MrpType() As Char
        Get
            Return Me._MrpType
        End Get
        Set(ByVal value As Char)
            Me._MrpType = value
        End Set
    End Property

    Private _PurType As Char = ""
    Property PurType() As Char
        Get
            Return Me._PurType
        End Get
        Set(ByVal value As Char)
            Me._PurType = value
        End Set
    End Property

    Private _FreeType As Char = ""
    Property FreeType() As Char
        Get
            Return Me._FreeType
        End Get
        Set(ByVal value As Char)
            Me._FreeType = value
        End Set
    End Property

    ''' <summary>
    ''' ITC_FLAG is the one Char field here defaulting to Y; a fresh instance returns Y, not a
    ''' blank.
    ''' </summary>
    Private _ITC_FLAG As Char = "Y"
    Property ITC_FLAG() As Char
        Get
            Return Me._ITC_FLAG
        End Get
        Set(ByVal value As Char)
            Me._ITC_FLAG = value
        End Set
    End Property

    Private _ITC_TMP As Char = ""
    Property ITC_TMP() As Char
        Get
            Return Me._ITC_TMP
        End Get
        Set(ByVal value As Char)
            Me._ITC_TMP = value
        End Set
    End Property

    Private _GRC_DOCTYPE As Char = ""
    Property GRC_DOCTYPE() As Char
        Get
            Return Me._GRC_DOCTYPE
        End Get
        Set(ByVal value As Char)
            Me._GRC_DOCTYPE = value
        End Set
    End Property

    ''' <summary>
    ''' GRN_ACTQTY and GRN_ACTFREE are Integer while GRN_QTY and GRN_FREE are Double, so copying
    ''' between them can lose a fractional part; no conversion happens inside this class.
    ''' </summary>
    Private _GRN_ACTQTY As Integer = 0
    Property GRN_ACTQTY() As Integer
        Get
            Return Me._GRN_ACTQTY
        End Get
        Set(ByVal value As Integer)
            Me._GRN_ACTQTY = value
        End Set
    End Property

    Private _GRN_ACTFREE As Integer = 0
    Property GRN_ACTFREE() As Integer
        Get
            Return Me._GRN_ACTFREE
        End Get
        Set(ByVal value As Integer)
            Me._GRN_ACTFREE = value
        End Set
    End Property

    Private _SupplierCode As String = ""
    Property SupplierCode() As String
        Get
            Return Me._SupplierCode
        End Get
        Set(ByVal value As String)
            Me._SupplierCode = value
        End Set
    End Property

    Private _StoreCode As String = ""
    Property StoreCode() As String
        Get
            Return Me._StoreCode
        End Get
        Set(ByVal value As String)
            Me._StoreCode = value
        End Set
    End Property

    ''' <summary>
    ''' Discount amount and percentage are likewise stored separately; neither is derived from the
    ''' other or from GRN_RATE.
    ''' </summary>
    Private _GRN_DISAMT As Double = 0.0
    Property GRN_DISAMT() As Double
        Get
            Return Me._GRN_DISAMT
        End Get
        Set(ByVal value As Double)
            Me._GRN_DISAMT = value
        End Set
    End Property

    Private _GRN_DISPER As Double = 0.0
    Property GRN_DISPER() As Double
        Get
            Return Me._GRN_DISPER
        End Get
        Set(ByVal value As Double)
            Me._GRN_DISPER = value
        End Set
    End Property

    ''' <summary>
    ''' ITN_ORIGINALMRP is stored apart from ITN_MRP; updating one leaves the other unchanged, so
    ''' the two can hold different numbers at once.
    ''' </summary>
    Private _ITN_ORIGINALMRP As Double = 0.0
    Property ITN_ORIGINALMRP() As Double
        Get
            Return Me._ITN_ORIGINALMRP
        End Get
        Set(ByVal value As Double)
            Me._ITN_ORIGINALMRP = value
        End Set
    End Property
    ''' <summary>
    ''' Same type and default 0 as PDN_BARCODE in BarCodeDTO, so the value copies between the two
    ''' classes without conversion.
    ''' </summary>
    Private _PDN_BARCODE As Integer = 0
    Property PDN_BARCODE As Integer
        Get
            Return Me._PDN_BARCODE
        End Get
        Set(ByVal value As Integer)
            Me._PDN_BARCODE = value
        End Set
    End Property
    ''' <summary>
    ''' GRN_QOH and GRN_BCQOH are plain stored numbers; the object does not refresh them when any
    ''' quantity field changes.
    ''' </summary>
    Private _GRN_QOH As Double = 0.0
    Property GRN_QOH() As Double
        Get
            Return Me._GRN_QOH
        End Get
        Set(ByVal value As Double)
            Me._GRN_QOH = value
        End Set
    End Property
    Private _GRN_BCQOH As Double = 0.0
    Property GRN_BCQOH() As Double
        Get
            Return Me._GRN_BCQOH
        End Get
        Set(ByVal value As Double)
            Me._GRN_BCQOH = value
        End Set
    End Property
    Private _HoCode As String = ""
    Property HoCode() As String
        Get
            Return Me._HoCode
        End Get
        Set(ByVal value As String)
            Me._HoCode = value
        End Set
    End Property
    ''' <summary>
    ''' GRC_TAXONMRP is an unrestricted Char; the class does not adjust any tax field based on it.
    ''' </summary>
    Private _GRC_TAXONMRP As Char = ""
    Property GRC_TAXONMRP() As Char
        Get
            Return Me._GRC_TAXONMRP
        End Get
        Set(ByVal value As Char)
            Me._GRC_TAXONMRP = value
        End Set
    End Property
    Private _GRC_OFFERITEM As Char = "N"
    Property GRC_OFFERITEM() As Char
        Get
            Return Me._GRC_OFFERITEM
        End Get
        Set(ByVal value As Char)
            Me._GRC_OFFERITEM = value
        End Set
    End Property
    ''' <summary>
    ''' SAVED and REMOVED start False and nothing in this class sets them, so a row stays False on
    ''' both until a caller assigns them.
    ''' </summary>
    Private _SAVED As Boolean = False
    Property SAVED() As Boolean
        Get
            Return Me._SAVED
        End Get
        Set(ByVal value As Boolean)
            Me._SAVED = value
        End Set
    End Property

    Private _REMOVED As Boolean = False
    Property REMOVED() As Boolean
        Get
            Return Me._REMOVED
        End Get
        Set(ByVal value As Boolean)
            Me._REMOVED = value
        End Set
    End Property
    ''' <summary>
    ''' GDN_CGSTPER, GDN_SGSTPER and GDN_IGSTPER are stored apart from GRN_TAXPER and from their
    ''' matching amount fields; no total or split is computed, so setting GDN_CGSTPER and
    ''' GDN_SGSTPER to 6 each leaves GRN_TAXPER unchanged.
    ''' </summary>
    Private _GDN_CGSTPER As Double = 0.0
    Property GDN_CGSTPER() As Double
        Get
            Return Me._GDN_CGSTPER
        End Get
        Set(ByVal value As Double)
            Me._GDN_CGSTPER = value
        End Set
    End Property
    Private _GDN_SGSTPER As Double = 0.0
    Property GDN_SGSTPER() As Double
        Get
            Return Me._GDN_SGSTPER
        End Get
        Set(ByVal value As Double)
            Me._GDN_SGSTPER = value
        End Set
    End Property
    Private _GDN_IGSTPER As Double = 0.0
    Property GDN_IGSTPER() As Double
        Get
            Return Me._GDN_IGSTPER
        End Get
        Set(ByVal value As Double)
            Me._GDN_IGSTPER = value
        End Set
    End Property
    Private _GDN_CGSTAMT As Double = 0.0
    Property GDN_CGSTAMT() As Double
        Get
            Return Me._GDN_CGSTAMT
        End Get
        Set(ByVal value As Double)
            Me._GDN_CGSTAMT = value
        End Set
    End Property
    Private _GDN_SGSTAMT As Double = 0.0
    Property GDN_SGSTAMT() As Double
        Get
            Return Me._GDN_SGSTAMT
        End Get
        Set(ByVal value As Double)
            Me._GDN_SGSTAMT = value
        End Set
    End Property
    Private _GDN_IGSTAMT As Double = 0.0
    Property GDN_IGSTAMT() As Double
        Get
            Return Me._GDN_IGSTAMT
        End Get
        Set(ByVal value As Double)
            Me._GDN_IGSTAMT = value
        End Set
    End Property
    ''' <summary>
    ''' GRC_IGSTBILL is a String, unlike the Char fields, so it can hold more than one character and
    ''' must be compared as a string.
    ''' </summary>
    Private _GRC_IGSTBILL As String = ""
    Property GRC_IGSTBILL() As String
        Get
            Return Me._GRC_IGSTBILL
        End Get
        Set(ByVal value As String)
            Me._GRC_IGSTBILL = value
        End Set
    End Property
    Private _ItemAlias As String = ""
    Property ItemAlias() As String
        Get
            Return Me._ItemAlias
        End Get
        Set(ByVal value As String)
            Me._ItemAlias = value
        End Set
    End Property
    ''' <summary>
    ''' ItemHSNcode is free text with no format or length check.
    ''' </summary>
    Private _ItemHSNcode As String = ""
    Property ItemHSNcode() As String
        Get
            Return Me._ItemHSNcode
        End Get
        Set(ByVal value As String)
            Me._ItemHSNcode = value
        End Set
    End Property

    Private _PONO As String = ""
    Property PONO() As String
        Get
            Return Me._PONO
        End Get
        Set(ByVal value As String)
            Me._PONO = value
        End Set
    End Property

    ''' <summary>
    ''' PODATE is a String rather than a Date, so it is kept exactly as assigned with no parsing or
    ''' validation; comparing or sorting it as a date requires the caller to parse it first.
    ''' </summary>
    Private _PODATE As String = ""
    Property PODATE() As String
        Get
            Return Me._PODATE
        End Get
        Set(ByVal value As String)
            Me._PODATE = value
        End Set
    End Property
End Class
