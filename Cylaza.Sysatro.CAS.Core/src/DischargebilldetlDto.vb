''' <summary>
''' Extends the DTO base type with a flat set of read/write properties, each backed by one private
''' field, with no logic beyond storing and returning values. Every field is a String except
''' DMD_DATE, which is a DateTime. The constructor puts an empty string into each String field, so a
''' fresh instance returns "" rather than Nothing from those properties, while DMD_DATE stays at
''' DateTime.MinValue until assigned. No property reads or updates another, so whatever fills an
''' instance must keep related values consistent, such as DSN_TOTTAX and the DSN_TAXSPLIT fields,
''' and must parse any numeric text itself.
''' </summary>
Public Class DischargebilldetlDto
    Inherits DTO

#Region "Declaration"

    ''' <summary>
    ''' Like every String field here, these start as "" from the constructor and their setters
    ''' accept any text, including Nothing; nothing checks length, format or uniqueness.
    ''' </summary>
    Private _DMC_SLNO As String
    Private _PC_CODE As String
    Private _DM_NO As String

    ''' <summary>
    ''' Numeric-looking values are kept as text, so "10" and "10.00" are different stored values,
    ''' and any arithmetic needs an explicit conversion by the caller that also copes with the ""
    ''' default.
    ''' </summary>
    Private _DSN_DSPER As String
    Private _DSN_DISCOUNT As String

    ''' <summary>
    ''' This field is not set by the constructor, so an instance where it was never assigned cannot
    ''' be told apart from one explicitly given DateTime.MinValue.
    ''' </summary>
    Private _DMD_DATE As DateTime
    Private _DMC_CACR As String
    Private _DSN_SERVICE As String
    Private _DSN_ROOM As String
    Private _DSN_SURGERY As String
    Private _DSN_NURSING As String
    Private _DSC_CANCEL As String
    Private _DSC_PATIENT As String
    Private _DSN_VISIT As String
    Private _DSC_DESC As String
    Private _DSN_OTHER As String
    Private _DSN_NOTINSURED As String
    Private _RPN_COPAYMENT As String
    Private _DSN_PTPAYABLE As String
    Private _DSN_RETGROSS As String
    Private _DSN_RETDIS As String
    Private _DSN_SERVICEAPPAMT As String
    Private _DSN_NONINSSALETAX As String
    Private _DSN_NONINSCESS As String

    ''' <summary>
    ''' These two pair with _DSN_NONINSSALETAX and _DSN_NONINSCESS only by name; the class keeps all
    ''' four separately and never sums or compares them.
    ''' </summary>
    Private _DSN_INSSALETAX As String
    Private _DSN_INSCESS As String

    ''' <summary>
    ''' These two amounts are independent, so setting _DSN_PACKAGEADJAMT does not change
    ''' _DSN_PACKAGEAMT or any other field.
    ''' </summary>
    Private _DSN_PACKAGEAMT As String
    Private _DSN_PACKAGEADJAMT As String

    Private _DSC_MHCODE As String
    ''' <summary>
    ''' _DSN_TOTTAX is stored text, not a total computed from the split fields below: after
    ''' DSN_TAXSPLIT1CH = "5" and DSN_TAXSPLIT2CH = "5", DSN_TOTTAX still returns whatever was last
    ''' assigned to it, which is "" on a new instance.
    ''' </summary>
    Private _DSN_TOTTAX As String
    Private _DSN_COPAYTAXCH As String
    Private _DSN_TAXSPLIT1CH As String
    Private _DSN_TAXSPLIT2CH As String
    Private _DSN_TAXSPLIT1CR As String
    Private _DSN_TAXSPLIT2CR As String
    ''' <summary>
    ''' The three PK_ fields are separate from _PC_CODE despite the similar name; changing one never
    ''' affects the others.
    ''' </summary>
    Private _PK_CODE As String
    Private _PK_STATUS As String
    Private _PK_REMARKS As String
#End Region

#Region "Constructor"
    ''' <summary>
    ''' VB calls the parameterless DTO base constructor implicitly before these assignments, which
    ''' then run in declaration order with DMD_DATE skipped; a String field added later needs its
    ''' own line here or it will start as Nothing instead of "".
    ''' </summary>
    Sub New()
        _DMC_SLNO = ""
        _PC_CODE = ""
        _DM_NO = ""

        _DSN_DSPER = ""
        _DSN_DISCOUNT = ""

        _DMC_CACR = ""

        _DSN_SERVICE = ""
        _DSN_ROOM = ""
        _DSN_SURGERY = ""
        _DSN_NURSING = ""

        _DSC_CANCEL = ""

        _DSC_PATIENT = ""
        _DSN_VISIT = ""
        _DSC_DESC = ""
        _DSN_OTHER = ""
        _DSN_NOTINSURED = ""

        _RPN_COPAYMENT = ""


        _DSN_PTPAYABLE = ""
        _DSN_RETGROSS = ""
        _DSN_RETDIS = ""
        _DSN_SERVICEAPPAMT = ""
        _DSN_NONINSSALETAX = ""
        _DSN_NONINSCESS = ""
        _DSN_INSSALETAX = ""
        _DSN_INSCESS = ""

        _DSN_PACKAGEAMT = ""
        _DSN_PACKAGEADJAMT = ""
        _DSC_MHCODE = ""
        _DSN_TOTTAX = ""
        _DSN_COPAYTAXCH = ""
        _DSN_TAXSPLIT1CH = ""
        _DSN_TAXSPLIT2CH = ""
        _DSN_TAXSPLIT1CR = ""
        _DSN_TAXSPLIT2CR = ""
        ' These three assignments go through the property setters instead of the backing fields.
        ' With the current setters the effect is the same, but any logic placed in those setters
        ' also runs during construction, after every other field has already been set to "".
        PK_CODE = ""
        PK_STATUS = ""
        PK_REMARKS = ""
    End Sub
#End Region

#Region "Property"
    ''' <summary>
    ''' Each property below follows one pattern: Get returns the backing field unchanged, and Set
    ''' stores the incoming value verbatim, with no trimming, validation or event. A value read back
    ''' is exactly the one last written, so " A " stays " A ".
    ''' </summary>
    Public Property DMC_SLNO() As String
        Get
            Return (_DMC_SLNO)
        End Get
        Set(ByVal Value As String)
            _DMC_SLNO = Value
        End Set
    End Property

    Public Property PC_CODE() As String
        Get
            Return (_PC_CODE)
        End Get
        Set(ByVal Value As String)
            _PC_CODE = Value
        End Set
    End Property

    Public Property DM_NO() As String
        Get
            Return (_DM_NO)
        End Get
        Set(ByVal Value As String)
            _DM_NO = Value
        End Set
    End Property


    Public Property DSN_DSPER() As String
        Get
            Return (_DSN_DSPER)
        End Get
        Set(ByVal Value As String)
            _DSN_DSPER = Value
        End Set
    End Property

    Public Property DSN_DISCOUNT() As String
        Get
            Return (_DSN_DISCOUNT)
        End Get
        Set(ByVal Value As String)
            _DSN_DISCOUNT = Value
        End Set
    End Property

    ''' <summary>
    ''' The setter takes a DateTime, so callers holding text must convert it before assigning; this
    ''' property can never hold Nothing.
    ''' </summary>
    Public Property DMD_DATE() As DateTime
        Get
            Return (_DMD_DATE)
        End Get
        Set(ByVal Value As DateTime)
            _DMD_DATE = Value
        End Set
    End Property

    Public Property DMC_CACR() As String
        Get
            Return (_DMC_CACR)
        End Get
        Set(ByVal Value As String)
            _DMC_CACR = Value
        End Set
    End Property

    Public Property DSN_SERVICE() As String
        Get
            Return (_DSN_SERVICE)
        End Get
        Set(ByVal Value As String)
            _DSN_SERVICE = Value
        End Set
    End Property

    Public Property DSN_ROOM() As String
        Get
            Return (_DSN_ROOM)
        End Get
        Set(ByVal Value As String)
            _DSN_ROOM = Value
        End Set
    End Property

    Public Property DSN_SURGERY() As String
        Get
            Return (_DSN_SURGERY)
        End Get
        Set(ByVal Value As String)
            _DSN_SURGERY = Value
        End Set
    End Property

    Public Property DSN_NURSING() As String
        Get
            Return (_DSN_NURSING)
        End Get
        Set(ByVal Value As String)
            _DSN_NURSING = Value
        End Set
    End Property

    Public Property DSC_CANCEL() As String
        Get
            Return (_DSC_CANCEL)
        End Get
        Set(ByVal Value As String)
            _DSC_CANCEL = Value
        End Set
    End Property

    Public Property DSC_PATIENT() As String
        Get
            Return (_DSC_PATIENT)
        End Get
        Set(ByVal Value As String)
            _DSC_PATIENT = Value
        End Set
    End Property

    Public Property DSN_VISIT() As String
        Get
            Return (_DSN_VISIT)
        End Get
        Set(ByVal Value As String)
            _DSN_VISIT = Value
        End Set
    End Property

    Public Property DSC_DESC() As String
        Get
            Return (_DSC_DESC)
        End Get
        Set(ByVal Value As String)
            _DSC_DESC = Value
        End Set
    End Property

    Public Property DSN_OTHER() As String
        Get
            Return (_DSN_OTHER)
        End Get
        Set(ByVal Value As String)
            _DSN_OTHER = Value
        End Set
    End Property

    Public Property DSN_NOTINSURED() As String
        Get
            Return (_DSN_NOTINSURED)
        End Get
        Set(ByVal Value As String)
            _DSN_NOTINSURED = Value
        End Set
    End Property

    Public Property RPN_COPAYMENT() As String
        Get
            Return (_RPN_COPAYMENT)
        End Get
        Set(ByVal Value As String)
            _RPN_COPAYMENT = Value
        End Set
    End Property

    Public Property DSN_PTPAYABLE() As String
        Get
            Return (_DSN_PTPAYABLE)
        End Get
        Set(ByVal Value As String)
            _DSN_PTPAYABLE = Value
        End Set
    End Property

    Public Property DSN_RETGROSS() As String
        Get
            Return (_DSN_RETGROSS)
        End Get
        Set(ByVal Value As String)
            _DSN_RETGROSS = Value
        End Set
    End Property

    Public Property DSN_RETDIS() As String
        Get
            Return (_DSN_RETDIS)
        End Get
        Set(ByVal Value As String)
            _DSN_RETDIS = Value
        End Set
    End Property

    Public Property DSN_SERVICEAPPAMT() As String
        Get
            Return (_DSN_SERVICEAPPAMT)
        End Get
        Set(ByVal Value As String)
            _DSN_SERVICEAPPAMT = Value
        End Set
    End Property

    Public Property DSN_NONINSSALETAX() As String
        Get
            Return (_DSN_NONINSSALETAX)
        End Get
        Set(ByVal Value As String)
            _DSN_NONINSSALETAX = Value
        End Set
    End Property

    Public Property DSN_NONINSCESS() As String
        Get
            Return (_DSN_NONINSCESS)
        End Get
        Set(ByVal Value As String)
            _DSN_NONINSCESS = Value
        End Set
    End Property

    Public Property DSN_INSSALETAX() As String
        Get
            Return (_DSN_INSSALETAX)
        End Get
        Set(ByVal Value As String)
            _DSN_INSSALETAX = Value
        End Set
    End Property

    Public Property DSN_INSCESS() As String
        Get
            Return (_DSN_INSCESS)
        End Get
        Set(ByVal Value As String)
            _DSN_INSCESS = Value
        End Set
    End Property

    Public Property DSN_PACKAGEAMT() As String
        Get
            Return (_DSN_PACKAGEAMT)
        End Get
        Set(ByVal Value As String)
            _DSN_PACKAGEAMT = Value
        End Set
    End Property

    Public Property DSN_PACKAGEADJAMT() As String
        Get
            Return (_DSN_PACKAGEADJAMT)
        End Get
        Set(ByVal Value As String)
            _DSN_PACKAGEADJAMT = Value
        End Set
    End Property

    Public Property DSC_MHCODE() As String
        Get
            Return (_DSC_MHCODE)
        End Get
        Set(ByVal Value As String)
            _DSC_MHCODE = Value
        End Set
    End Property

    Public Property DSN_TOTTAX() As String
        Get
            Return (_DSN_TOTTAX)
        End Get
        Set(ByVal Value As String)
            _DSN_TOTTAX = Value
        End Set
    End Property

    ''' <summary>
    ''' DSN_COPAYTAXCH is stored text with no tie in code to RPN_COPAYMENT; changing RPN_COPAYMENT
    ''' leaves it as it was.
    ''' </summary>
    Public Property DSN_COPAYTAXCH() As String
        Get
            Return (_DSN_COPAYTAXCH)
        End Get
        Set(ByVal Value As String)
            _DSN_COPAYTAXCH = Value
        End Set
    End Property

    ''' <summary>
    ''' The four split properties (1CH, 2CH, 1CR, 2CR) are separate slots, and nothing here requires
    ''' the CH and CR values to match or to add up to anything.
    ''' </summary>
    Public Property DSN_TAXSPLIT1CH() As String
        Get
            Return (_DSN_TAXSPLIT1CH)
        End Get
        Set(ByVal Value As String)
            _DSN_TAXSPLIT1CH = Value
        End Set
    End Property

    Public Property DSN_TAXSPLIT2CH() As String
        Get
            Return (_DSN_TAXSPLIT2CH)
        End Get
        Set(ByVal Value As String)
            _DSN_TAXSPLIT2CH = Value
        End Set
    End Property

    Public Property DSN_TAXSPLIT1CR() As String
        Get
            Return (_DSN_TAXSPLIT1CR)
        End Get
        Set(ByVal Value As String)
            _DSN_TAXSPLIT1CR = Value
        End Set
    End Property

    Public Property DSN_TAXSPLIT2CR() As String
        Get
            Return (_DSN_TAXSPLIT2CR)
        End Get
        Set(ByVal Value As String)
            _DSN_TAXSPLIT2CR = Value
        End Set
    End Property

    Public Property PK_CODE() As String
        Get
            Return (_PK_CODE)
        End Get
        Set(ByVal Value As String)
            _PK_CODE = Value
        End Set
    End Property

    Public Property PK_STATUS() As String
        Get
            Return (_PK_STATUS)
        End Get
        Set(ByVal Value As String)
            _PK_STATUS = Value
        End Set
    End Property

    ''' <summary>
    ''' PK_REMARKS has no length limit or trimming here, so leading and trailing spaces are kept
    ''' exactly as given.
    ''' </summary>
    Public Property PK_REMARKS() As String
        Get
            Return (_PK_REMARKS)
        End Get
        Set(ByVal Value As String)
            _PK_REMARKS = Value
        End Set
    End Property

#End Region

End Class
