''' <summary>
''' Holds one detail line for the lists in StoreReturnMedMasterDTO. A line carries item and supplier
''' codes, a batch, quantities, several price values, document identifiers, tax values, two Boolean
''' flags and barcode text. It is a NotInheritable subclass of DTO. No field has an initialiser, so
''' on a new instance strings read Nothing, Decimal and Integer fields read 0, dates read
''' Date.MinValue and the flags read False. The class computes nothing itself; for example, Amount
''' is not derived from Qty and a rate.
''' </summary>
Public NotInheritable Class StoreReturnDetMEDDTO
    Inherits DTO

    ''' <summary>
    ''' The identity fields here and below start as Nothing. Code reading ItName, SuCode and the
    ''' others must allow for that on a line not yet filled.
    ''' </summary>
    Private _ItCode As String
    Public Property ItCode() As String
        Get
            Return _ItCode
        End Get
        Set(ByVal value As String)
            _ItCode = value
        End Set
    End Property

    Private _ItName As String
    Public Property ItName() As String
        Get
            Return _ItName
        End Get
        Set(ByVal value As String)
            _ItName = value
        End Set
    End Property

    Private _SuCode As String
    Public Property SuCode() As String
        Get
            Return _SuCode
        End Get
        Set(ByVal value As String)
            _SuCode = value
        End Set
    End Property

    Private _OuCode As String
    Public Property OuCode() As String
        Get
            Return _OuCode
        End Get
        Set(ByVal value As String)
            _OuCode = value
        End Set
    End Property

    Private _OucStock As String
    Public Property OucStock() As String
        Get
            Return _OucStock
        End Get
        Set(ByVal value As String)
            _OucStock = value
        End Set
    End Property

    Private _Batchno As String
    Public Property Batchno() As String
        Get
            Return _Batchno
        End Get
        Set(ByVal value As String)
            _Batchno = value
        End Set
    End Property

    ''' <summary>
    ''' A Decimal, so fractional quantities are kept exactly. Nothing checks that the value is
    ''' positive or that it stays within Qoh.
    ''' </summary>
    Private _Qty As Decimal
    Public Property Qty() As Decimal
        Get
            Return _Qty
        End Get
        Set(ByVal value As Decimal)
            _Qty = value
        End Set
    End Property

    Private _PurType As String
    Public Property PurType() As String
        Get
            Return _PurType
        End Get
        Set(ByVal value As String)
            _PurType = value
        End Set
    End Property


    ''' <summary>
    ''' PRate, ActMarp, OrginalMrp and Mrp are four independent Decimal values. No setter keeps any
    ''' of them equal to, or bounded by, another.
    ''' </summary>
    Private _PRate As Decimal
    Public Property PRate() As Decimal
        Get
            Return _PRate
        End Get
        Set(ByVal value As Decimal)
            _PRate = value
        End Set
    End Property

    Private _DocType As String
    Public Property DocType() As String
        Get
            Return _DocType
        End Get
        Set(ByVal value As String)
            _DocType = value
        End Set
    End Property

    Private _ActMarp As Decimal
    Public Property ActMarp() As Decimal
        Get
            Return _ActMarp
        End Get
        Set(ByVal value As Decimal)
            _ActMarp = value
        End Set
    End Property

    Private _OrginalMrp As Decimal
    Public Property OrginalMrp() As Decimal
        Get
            Return _OrginalMrp
        End Get
        Set(ByVal value As Decimal)
            _OrginalMrp = value
        End Set
    End Property

    Private _Mrp As Decimal
    Public Property Mrp() As Decimal
        Get
            Return _Mrp
        End Get
        Set(ByVal value As Decimal)
            _Mrp = value
        End Set
    End Property


    ''' <summary>
    ''' DocDate is a Date, while DocDt further down is a String. Setting one does not update the
    ''' other, so code that reads both must fill both.
    ''' </summary>
    Private _DocDate As Date
    Public Property DocDate() As Date
        Get
            Return _DocDate
        End Get
        Set(ByVal value As Date)
            _DocDate = value
        End Set
    End Property

    Private _DocNo As String
    Public Property DocNo() As String
        Get
            Return _DocNo
        End Get
        Set(ByVal value As String)
            _DocNo = value
        End Set
    End Property

    Private _MrpType As String
    Public Property MrpType() As String
        Get
            Return _MrpType
        End Get
        Set(ByVal value As String)
            _MrpType = value
        End Set
    End Property


    ''' <summary>
    ''' Unlike the Decimal Qty, this is an Integer and holds whole numbers only. A value from a
    ''' decimal source must be rounded before assignment.
    ''' </summary>
    Private _StripQty As Integer
    Public Property StripQty() As Integer
        Get
            Return _StripQty
        End Get
        Set(ByVal value As Integer)
            _StripQty = value
        End Set
    End Property


    Private _ItcSlno As String
    Public Property ItcSlno() As String
        Get
            Return _ItcSlno
        End Get
        Set(ByVal value As String)
            _ItcSlno = value
        End Set
    End Property


    ''' <summary>
    ''' Stockable and BatchRqd are text rather than Boolean. Any string, including Nothing, is
    ''' accepted, and callers decide which values count as set.
    ''' </summary>
    Private _Stockable As String
    Public Property Stockable() As String
        Get
            Return _Stockable
        End Get
        Set(ByVal value As String)
            _Stockable = value
        End Set
    End Property


    Private _BatchRqd As String
    Public Property BatchRqd() As String
        Get
            Return _BatchRqd
        End Get
        Set(ByVal value As String)
            _BatchRqd = value
        End Set
    End Property

    ''' <summary>
    ''' An unset value is Date.MinValue, not Nothing. A missing expiry looks like that date unless
    ''' the caller checks for it.
    ''' </summary>
    Private _ExpDate As Date
    Public Property ExpDate() As Date
        Get
            Return _ExpDate
        End Get
        Set(ByVal value As Date)
            _ExpDate = value
        End Set
    End Property


    ''' <summary>
    ''' Stored as given; the class never compares it with Qty.
    ''' </summary>
    Private _Qoh As Decimal
    Public Property Qoh() As Decimal
        Get
            Return _Qoh
        End Get
        Set(ByVal value As Decimal)
            _Qoh = value
        End Set
    End Property

    ''' <summary>
    ''' Not calculated here. For example, with Qty 3 and PRate 10.50 this still reads 0 until a
    ''' caller assigns 31.50 or whatever total it computes.
    ''' </summary>
    Private _Amount As Decimal
    Public Property Amount() As Decimal
        Get
            Return _Amount
        End Get
        Set(ByVal value As Decimal)
            _Amount = value
        End Set
    End Property

    ''' <summary>
    ''' Kept as a String, although the other quantities are numeric. Using it needs a conversion,
    ''' which fails at that point on non-numeric text.
    ''' </summary>
    Private _PackQty As String
    Public Property PackQty() As String
        Get
            Return _PackQty
        End Get
        Set(ByVal value As String)
            _PackQty = value
        End Set
    End Property

    Private _TaxCode As String
    Public Property TaxCode() As String
        Get
            Return _TaxCode
        End Get
        Set(ByVal value As String)
            _TaxCode = value
        End Set
    End Property

    ''' <summary>
    ''' Also a String, so a percentage such as "5" must be parsed before it is used in arithmetic.
    ''' </summary>
    Private _TaxSalPer As String
    Public Property TaxSalPer() As String
        Get
            Return _TaxSalPer
        End Get
        Set(ByVal value As String)
            _TaxSalPer = value
        End Set
    End Property

    ''' <summary>
    ''' Saved and Removed are plain Boolean flags, both False on a new instance. Nothing here stops
    ''' both from being True at once.
    ''' </summary>
    Private _Saved As Boolean
    Public Property Saved() As Boolean
        Get
            Return _Saved
        End Get
        Set(ByVal value As Boolean)
            _Saved = value
        End Set
    End Property

    Private _Removed As Boolean
    Public Property Removed() As Boolean
        Get
            Return _Removed
        End Get
        Set(ByVal value As Boolean)
            _Removed = value
        End Set
    End Property


    Private _Barcode As String
    Public Property Barcode() As String
        Get
            Return _Barcode
        End Get
        Set(ByVal value As String)
            _Barcode = value
        End Set
    End Property

    Private _SicSlno As String
    Public Property SicSlno() As String
        Get
            Return _SicSlno
        End Get
        Set(ByVal value As String)
            _SicSlno = value
        End Set
    End Property

    Private _DocDt As String
    Public Property DocDt() As String
        Get
            Return _DocDt
        End Get
        Set(ByVal value As String)
            _DocDt = value
        End Set
    End Property

    ''' <summary>
    ''' Free text; the class enforces no allowed values.
    ''' </summary>
    Private _Smccancel As String
    Public Property Smccancel() As String
        Get
            Return _Smccancel
        End Get
        Set(ByVal value As String)
            _Smccancel = value
        End Set
    End Property

    ''' <summary>
    ''' refnumber here and refnum in the master record are separate fields. Copying between them is
    ''' left to callers.
    ''' </summary>
    Private _refnumber As String
    Public Property refnumber() As String
        Get
            Return _refnumber
        End Get
        Set(ByVal value As String)
            _refnumber = value
        End Set
    End Property

End Class
