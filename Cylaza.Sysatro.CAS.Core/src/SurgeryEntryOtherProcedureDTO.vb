''' <summary>
''' Carries one line's pricing, quantity, tax and status values as independent properties with no
''' computed members. Every Double field starts at 0.0 and the two Char fields start at "N". The
''' Date and String fields start unset, so an object built with the default constructor is a
''' zero-value line until a caller fills it. No property reads or updates another: the class never
''' derives Amount, the tax totals or the co-pay values from other fields. Whoever sets one of them
''' must also set every value that depends on it.
''' </summary>
Public Class SurgeryEntryOtherProcedureDTO

    Public Sub New()

    End Sub
    Private _PdCode As String
    Public Property PdCode() As String
        Get
            ' Visual Basic identifiers are case-insensitive, so _pdcode here and in the setter
            ' refer to the _PdCode field declared above.
            Return _pdcode
        End Get
        Set(ByVal value As String)
            _pdcode = Value
        End Set
    End Property

    ''' <summary>
    ''' A Date field with no initializer holds the Date type's default, Date.MinValue, rather than
    ''' Nothing, so an unassigned range cannot be told apart from one deliberately set to that
    ''' value.
    ''' </summary>
    Private _PD_USED_FROM As Date
    Public Property PD_USED_FROM() As Date
        Get
            Return _PD_USED_FROM
        End Get
        Set(ByVal value As Date)
            _PD_USED_FROM = Value
        End Set
    End Property

    Private _PD_USED_TO As Date
    Public Property PD_USED_TO() As Date
        Get
            Return _PD_USED_TO
        End Get
        Set(ByVal value As Date)
            _PD_USED_TO = Value
        End Set
    End Property

    ''' <summary>
    ''' Qty, Rate and Amount are stored separately. For example, setting Qty to 2 and Rate to 150
    ''' leaves Amount at 0 until it is assigned as well.
    ''' </summary>
    Private _Qty As Double = 0.0
    Public Property Qty() As Double
        Get
            Return _Qty
        End Get
        Set(ByVal value As Double)
            _Qty = Value
        End Set
    End Property

    Private _Rate As Double = 0.0
    Public Property Rate() As Double
        Get
            Return _Rate
        End Get
        Set(ByVal value As Double)
            _Rate = Value
        End Set
    End Property

    Private _Amount As Double = 0.0
    Public Property Amount() As Double
        Get
            Return _Amount
        End Get
        Set(ByVal value As Double)
            _Amount = Value
        End Set
    End Property

    Private _DiscountAmount As Double = 0.0
    Public Property DiscountAmount() As Double
        Get
            Return _DiscountAmount
        End Get
        Set(ByVal value As Double)
            _DiscountAmount = Value
        End Set
    End Property

    ''' <summary>
    ''' Starts as "N", but the setter accepts any Char, so other values appear only if a caller
    ''' passes them.
    ''' </summary>
    Private _Hourly As Char = "N"
    Public Property Hourly() As Char
        Get
            Return _Hourly
        End Get
        Set(ByVal value As Char)
            _Hourly = Value
        End Set
    End Property

    Private _HourlyRate As Double = 0.0
    Public Property HourlyRate() As Double
        Get
            Return _HourlyRate
        End Get
        Set(ByVal value As Double)
            _HourlyRate = Value
        End Set
    End Property

    Private _Hours As Double = 0.0
    Public Property Hours() As Double
        Get
            Return _Hours
        End Get
        Set(ByVal value As Double)
            _Hours = Value
        End Set
    End Property

    Private _CoPayPercent As Double = 0.0
    Public Property CoPayPercent() As Double
        Get
            Return _CoPayPercent
        End Get
        Set(ByVal value As Double)
            _CoPayPercent = Value
        End Set
    End Property

    Private _CoPayAmount As Double = 0.0
    Public Property CoPayAmount() As Double
        Get
            Return _CoPayAmount
        End Get
        Set(ByVal value As Double)
            _CoPayAmount = Value
        End Set
    End Property

    Private _Scheme As Char = "N"
    Public Property Scheme() As Char
        Get
            Return _Scheme
        End Get
        Set(ByVal value As Char)
            _Scheme = Value
        End Set
    End Property

    Private _OperPercent As Double = 0.0
    Public Property OperPercent() As Double
        Get
            Return _OperPercent
        End Get
        Set(ByVal value As Double)
            _OperPercent = Value
        End Set
    End Property

    ''' <summary>
    ''' Saved and Removed both start as False; they are plain flags, and setting one has no effect
    ''' on the other.
    ''' </summary>
    Private _Saved As Boolean
    Public Property Saved() As Boolean
        Get
            Return _Saved
        End Get
        Set(ByVal value As Boolean)
            _Saved = Value
        End Set
    End Property

    Private _Removed As Boolean
    Public Property Removed() As Boolean
        Get
            Return _Removed
        End Get
        Set(ByVal value As Boolean)
            _Removed = Value
        End Set
    End Property

    ''' <summary>
    ''' Besides PdCode, taxcode is the only String field here, and it starts as Nothing.
    ''' </summary>
    Private _taxcode As String
    Public Property taxcode() As String
        Get
            Return _taxcode
        End Get
        Set(ByVal value As String)
            _taxcode = Value
        End Set
    End Property

    ''' <summary>
    ''' taxper and the tottax fields are independent, so tottax is not recalculated when taxper or
    ''' Amount changes.
    ''' </summary>
    Private _taxper As Double = 0.0
    Public Property taxper() As Double
        Get
            Return _taxper
        End Get
        Set(ByVal value As Double)
            _taxper = Value
        End Set
    End Property

    Private _tottax As Double = 0.0
    Public Property tottax() As Double
        Get
            Return _tottax
        End Get
        Set(ByVal value As Double)
            _tottax = Value
        End Set
    End Property

    Private _tottaxch As Double = 0.0
    Public Property tottaxch() As Double
        Get
            Return _tottaxch
        End Get
        Set(ByVal value As Double)
            _tottaxch = Value
        End Set
    End Property

    Private _tottaxcr As Double = 0.0
    Public Property tottaxcr() As Double
        Get
            Return _tottaxcr
        End Get
        Set(ByVal value As Double)
            _tottaxcr = Value
        End Set
    End Property

    Private _SplitPer As Double = 0.0
    Public Property SplitPer() As Double
        Get
            Return _SplitPer
        End Get
        Set(ByVal value As Double)
            _SplitPer = Value
        End Set
    End Property

    ''' <summary>
    ''' The Cgst and Sgst groups each hold a value plus CH and CR variants as separate fields. All
    ''' of them start at 0.0, and none is derived from tottax or SplitPer.
    ''' </summary>
    Private _Cgst As Double = 0.0
    Public Property Cgst() As Double
        Get
            Return _Cgst
        End Get
        Set(ByVal value As Double)
            _Cgst = Value
        End Set
    End Property

    Private _CgstCH As Double = 0.0
    Public Property CgstCH() As Double
        Get
            Return _CgstCH
        End Get
        Set(ByVal value As Double)
            _CgstCH = Value
        End Set
    End Property

    Private _CgstCR As Double = 0.0
    Public Property CgstCR() As Double
        Get
            Return _CgstCR
        End Get
        Set(ByVal value As Double)
            _CgstCR = Value
        End Set
    End Property

    Private _Sgst As Double = 0.0
    Public Property Sgst() As Double
        Get
            Return _Sgst
        End Get
        Set(ByVal value As Double)
            _Sgst = Value
        End Set
    End Property

    Private _SgstCH As Double = 0.0
    Public Property SgstCH() As Double
        Get
            Return _SgstCH
        End Get
        Set(ByVal value As Double)
            _SgstCH = Value
        End Set
    End Property

    Private _SgstCR As Double = 0.0
    Public Property SgstCR() As Double
        Get
            Return _SgstCR
        End Get
        Set(ByVal value As Double)
            _SgstCR = Value
        End Set
    End Property

End Class
