''' <summary>
''' Extends the DTO base type with a flat bag of read/write properties, each a direct pass-through
''' to one private field, with no methods, validation or calculations. Every field is a String
''' except stdate, enddate and dischargeDate, which are DateTime. The constructor sets each String
''' field to "" and leaves the three DateTime fields at DateTime.MinValue, so a new instance never
''' returns Nothing unless a caller stores it. Several names look alike, such as pcode and pccode,
''' rmcoccupby and occupBy, rdndays, drndays, nursdays and days, and the Tax group. Each still has
''' its own storage, and any relation between them, such as Tottax against the split amounts, is
''' left to the code that fills the object.
''' </summary>
Public Class RoomRentdetlDto
    Inherits DTO

#Region "Declaration"
    ''' <summary>
    ''' Each String field holds plain text with no numeric type behind it. A caller that needs a
    ''' number must parse it and handle the "" default; for example, rdndays on a fresh instance
    ''' reads "" rather than "0".
    ''' </summary>
    Private _drslno As String
    Private _ipno As String
    Private _pcode As String
    Private _discountperc As String
    Private _coperc As String
    Private _rpcscheme As String
    Private _rdnamount As String
    Private _rmslno As String
    ''' <summary>
    ''' _rmcoccupby and _occupBy further down are separate fields: assigning occupBy = "X" leaves
    ''' rmcoccupby at its previous value, so code that expects them to agree must set both.
    ''' </summary>
    Private _rmcoccupby As String
    Private _bdcode As String
    Private _rtcode As String
    ''' <summary>
    ''' _pccode is independent of _pcode above and _pkcode below; each property reads and writes
    ''' only its own field.
    ''' </summary>
    Private _pccode As String
    Private _rccode As String
    Private _order As String
    Private _pkcode As String
    ''' <summary>
    ''' _minhourtaken, _minhour, _rmchour, _hourrate and _bcdhour are separate text slots. None is
    ''' derived from _stdate or _enddate, so any hour figure must be computed outside this class and
    ''' stored here explicitly.
    ''' </summary>
    Private _minhourtaken As String
    Private _minhour As String
    Private _rmchour As String
    Private _mhcode As String
    Private _hospitalamt As String
    Private _rentsharetype As String
    Private _dccode As String
    Private _rdndays As String
    ''' <summary>
    ''' _docshperc, like _discountperc and _coperc, is plain text with no range check. "12.5" is
    ''' returned as "12.5", and nothing here stops a caller from storing "150" or a negative figure.
    ''' </summary>
    Private _docshperc As String
    Private _netamt As String
    Private _insinfo As String
    Private _hourrate As String
    Private _modifier As String
    Private _disamt As String
    Private _copayamt As String
    Private _rdnrefdays As String
    ''' <summary>
    ''' _rdnrefdays and _rdnrefnetamt are kept apart from _rdndays and _netamt, so updating one pair
    ''' never touches the other.
    ''' </summary>
    Private _rdnrefnetamt As String
    Private _days As String
    Private _remarks As String
    Private _cptcode As String
    Private _actvityid As String
    Private _dmccancel As String
    Private _drsPackage As String
    Private _dmccacr As String
    ''' <summary>
    ''' These three DateTime fields are the only fields the constructor leaves alone. Nothing orders
    ''' or compares them, so any relation between the three values is up to the caller.
    ''' </summary>
    Private _stdate As DateTime
    Private _enddate As DateTime
    Private _dischargeDate As DateTime
    ''' <summary>
    ''' _rent and _nursamt are independent text values; setting either does not recompute _netamt,
    ''' _hospitalamt or any other field.
    ''' </summary>
    Private _rent As String
    Private _nursdays As String
    Private _nursamt As String
    Private _drndays As String
    Private _bcdhour As String
    Private _occupBy As String
    Private _Taxcode As String
    Private _Taxper As String
    Private _Tottax As String
    Private _Tottaxch As String
    Private _Tottaxcr As String
    ''' <summary>
    ''' _Taxonnet is text like the rest, so whatever value a caller stores is returned verbatim, and
    ''' this class makes no decision based on it.
    ''' </summary>
    Private _Taxonnet As String
    Private _Taxsplitper As String
    Private _Taxsplit1 As String
    Private _Taxsplit2 As String
    Private _Taxsplit1ch As String
    Private _Taxsplit2ch As String
    Private _Taxsplit1cr As String
    Private _Taxsplit2cr As String
#End Region

#Region "Constructor"
    ''' <summary>
    ''' VB runs the parameterless DTO base constructor implicitly first. Each String field is then
    ''' assigned directly through its backing field, so no property setter code runs during
    ''' construction.
    ''' </summary>
    Sub New()
        _drslno = ""
        _ipno = ""
        _pcode = ""
        _discountperc = ""
        _coperc = ""
        _rpcscheme = ""
        _rdnamount = ""
        _rmslno = ""
        _rmcoccupby = ""
        _bdcode = ""
        _rtcode = ""
        _pccode = ""
        _rccode = ""
        _order = ""
        _pkcode = ""
        _minhourtaken = ""
        _minhour = ""
        _rmchour = ""
        _mhcode = ""
        _hospitalamt = ""
        _rentsharetype = ""
        _dccode = ""
        _rdndays = ""
        _docshperc = ""
        _netamt = ""
        _insinfo = ""
        _hourrate = ""
        _modifier = ""
        _disamt = ""
        _copayamt = ""
        _rdnrefdays = ""
        _rdnrefnetamt = ""
        _days = ""
        _remarks = ""
        _cptcode = ""
        _actvityid = ""
        _dmccancel = ""
        _drsPackage = ""
        _dmccacr = ""
        _rent = ""
        _nursdays = ""
        _nursamt = ""
        _drndays = ""
        _bcdhour = ""
        _occupBy = ""
        _Taxcode = ""
        _Taxper = ""
        _Tottax = ""
        _Tottaxch = ""
        _Tottaxcr = ""
        _Taxonnet = ""
        _Taxsplitper = ""
        _Taxsplit1 = ""
        _Taxsplit2 = ""
        _Taxsplit1ch = ""
        _Taxsplit2ch = ""
        _Taxsplit1cr = ""
        ' This block follows the field declarations with the three DateTime fields skipped. A
        ' String field added later needs a line here or it will start as Nothing instead of "".
        _Taxsplit2cr = ""
    End Sub
#End Region

#Region "Property"
    ''' <summary>
    ''' Every property below is a plain pass-through: Get returns the field as stored, and Set
    ''' overwrites it with the given value, including Nothing. VB names are case-insensitive, so
    ''' drslno, DRSLNO and Drslno all reach this same member.
    ''' </summary>
    Public Property drslno() As String
        Get
            Return (_drslno)
        End Get
        Set(ByVal Value As String)
            _drslno = Value
        End Set
    End Property

    Public Property ipno() As String
        Get
            Return (_ipno)
        End Get
        Set(ByVal Value As String)
            _ipno = Value
        End Set
    End Property

    Public Property pcode() As String
        Get
            Return (_pcode)
        End Get
        Set(ByVal Value As String)
            _pcode = Value
        End Set
    End Property

    ''' <summary>
    ''' Because discountperc is text, "10" and "10.0" are different stored values even though they
    ''' parse to the same number; comparing the raw property is a string comparison.
    ''' </summary>
    Public Property discountperc() As String
        Get
            Return (_discountperc)
        End Get
        Set(ByVal Value As String)
            _discountperc = Value
        End Set
    End Property

    Public Property coperc() As String
        Get
            Return (_coperc)
        End Get
        Set(ByVal Value As String)
            _coperc = Value
        End Set
    End Property

    Public Property rpcscheme() As String
        Get
            Return (_rpcscheme)
        End Get
        Set(ByVal Value As String)
            _rpcscheme = Value
        End Set
    End Property

    Public Property rdnamount() As String
        Get
            Return (_rdnamount)
        End Get
        Set(ByVal Value As String)
            _rdnamount = Value
        End Set
    End Property

    Public Property rmslno() As String
        Get
            Return (_rmslno)
        End Get
        Set(ByVal Value As String)
            _rmslno = Value
        End Set
    End Property

    Public Property rmcoccupby() As String
        Get
            Return (_rmcoccupby)
        End Get
        Set(ByVal Value As String)
            _rmcoccupby = Value
        End Set
    End Property

    Public Property bdcode() As String
        Get
            Return (_bdcode)
        End Get
        Set(ByVal Value As String)
            _bdcode = Value
        End Set
    End Property

    Public Property rtcode() As String
        Get
            Return (_rtcode)
        End Get
        Set(ByVal Value As String)
            _rtcode = Value
        End Set
    End Property

    Public Property pccode() As String
        Get
            Return (_pccode)
        End Get
        Set(ByVal Value As String)
            _pccode = Value
        End Set
    End Property

    Public Property rccode() As String
        Get
            Return (_rccode)
        End Get
        Set(ByVal Value As String)
            _rccode = Value
        End Set
    End Property

    ''' <summary>
    ''' order is stored as text, so if instances are sorted by it as a string with ordinal
    ''' comparison, "10" comes before "9"; convert it to a number first to get numeric order.
    ''' </summary>
    Public Property order() As String
        Get
            Return (_order)
        End Get
        Set(ByVal Value As String)
            _order = Value
        End Set
    End Property

    Public Property pkcode() As String
        Get
            Return (_pkcode)
        End Get
        Set(ByVal Value As String)
            _pkcode = Value
        End Set
    End Property

    Public Property minhourtaken() As String
        Get
            Return (_minhourtaken)
        End Get
        Set(ByVal Value As String)
            _minhourtaken = Value
        End Set
    End Property

    Public Property minhour() As String
        Get
            Return (_minhour)
        End Get
        Set(ByVal Value As String)
            _minhour = Value
        End Set
    End Property

    Public Property rmchour() As String
        Get
            Return (_rmchour)
        End Get
        Set(ByVal Value As String)
            _rmchour = Value
        End Set
    End Property

    Public Property mhcode() As String
        Get
            Return (_mhcode)
        End Get
        Set(ByVal Value As String)
            _mhcode = Value
        End Set
    End Property

    Public Property hospitalamt() As String
        Get
            Return (_hospitalamt)
        End Get
        Set(ByVal Value As String)
            _hospitalamt = Value
        End Set
    End Property

    Public Property rentsharetype() As String
        Get
            Return (_rentsharetype)
        End Get
        Set(ByVal Value As String)
            _rentsharetype = Value
        End Set
    End Property

    Public Property dccode() As String
        Get
            Return (_dccode)
        End Get
        Set(ByVal Value As String)
            _dccode = Value
        End Set
    End Property

    Public Property rdndays() As String
        Get
            Return (_rdndays)
        End Get
        Set(ByVal Value As String)
            _rdndays = Value
        End Set
    End Property

    Public Property docshperc() As String
        Get
            Return (_docshperc)
        End Get
        Set(ByVal Value As String)
            _docshperc = Value
        End Set
    End Property

    Public Property netamt() As String
        Get
            Return (_netamt)
        End Get
        Set(ByVal Value As String)
            _netamt = Value
        End Set
    End Property

    Public Property insinfo() As String
        Get
            Return (_insinfo)
        End Get
        Set(ByVal Value As String)
            _insinfo = Value
        End Set
    End Property

    Public Property hourrate() As String
        Get
            Return (_hourrate)
        End Get
        Set(ByVal Value As String)
            _hourrate = Value
        End Set
    End Property

    Public Property modifier() As String
        Get
            Return (_modifier)
        End Get
        Set(ByVal Value As String)
            _modifier = Value
        End Set
    End Property

    Public Property disamt() As String
        Get
            Return (_disamt)
        End Get
        Set(ByVal Value As String)
            _disamt = Value
        End Set
    End Property

    Public Property copayamt() As String
        Get
            Return (_copayamt)
        End Get
        Set(ByVal Value As String)
            _copayamt = Value
        End Set
    End Property

    Public Property rdnrefdays() As String
        Get
            Return (_rdnrefdays)
        End Get
        Set(ByVal Value As String)
            _rdnrefdays = Value
        End Set
    End Property

    Public Property rdnrefnetamt() As String
        Get
            Return (_rdnrefnetamt)
        End Get
        Set(ByVal Value As String)
            _rdnrefnetamt = Value
        End Set
    End Property

    Public Property days() As String
        Get
            Return (_days)
        End Get
        Set(ByVal Value As String)
            _days = Value
        End Set
    End Property

    Public Property remarks() As String
        Get
            Return (_remarks)
        End Get
        Set(ByVal Value As String)
            _remarks = Value
        End Set
    End Property

    Public Property cptcode() As String
        Get
            Return (_cptcode)
        End Get
        Set(ByVal Value As String)
            _cptcode = Value
        End Set
    End Property

    Public Property actvityid() As String
        Get
            Return (_actvityid)
        End Get
        Set(ByVal Value As String)
            _actvityid = Value
        End Set
    End Property

    ''' <summary>
    ''' dmccancel and dmccacr are strings, not Booleans or enums, so any test against particular
    ''' values is a string comparison done by callers. Under VB's default Option Compare Binary, "A"
    ''' and "a" are different.
    ''' </summary>
    Public Property dmccancel() As String
        Get
            Return (_dmccancel)
        End Get
        Set(ByVal Value As String)
            _dmccancel = Value
        End Set
    End Property

    Public Property drsPackage() As String
        Get
            Return (_drsPackage)
        End Get
        Set(ByVal Value As String)
            _drsPackage = Value
        End Set
    End Property

    Public Property dmccacr() As String
        Get
            Return (_dmccacr)
        End Get
        Set(ByVal Value As String)
            _dmccacr = Value
        End Set
    End Property

    ''' <summary>
    ''' This property takes and returns a DateTime, so unlike the text properties it never holds
    ''' Nothing. An unassigned value reads as DateTime.MinValue, the same as an explicit assignment
    ''' of that value.
    ''' </summary>
    Public Property stdate() As DateTime
        Get
            Return (_stdate)
        End Get
        Set(ByVal Value As DateTime)
            _stdate = Value
        End Set
    End Property

    Public Property enddate() As DateTime
        Get
            Return (_enddate)
        End Get
        Set(ByVal Value As DateTime)
            _enddate = Value
        End Set
    End Property

    ''' <summary>
    ''' dischargeDate is stored independently of stdate and enddate; setting it neither checks nor
    ''' adjusts them.
    ''' </summary>
    Public Property dischargeDate() As DateTime
        Get
            Return (_dischargeDate)
        End Get
        Set(ByVal Value As DateTime)
            _dischargeDate = Value
        End Set
    End Property

    Public Property rent() As String
        Get
            Return (_rent)
        End Get
        Set(ByVal Value As String)
            _rent = Value
        End Set
    End Property

    Public Property nursdays() As String
        Get
            Return (_nursdays)
        End Get
        Set(ByVal Value As String)
            _nursdays = Value
        End Set
    End Property

    Public Property nursamt() As String
        Get
            Return (_nursamt)
        End Get
        Set(ByVal Value As String)
            _nursamt = Value
        End Set
    End Property

    Public Property drndays() As String
        Get
            Return (_drndays)
        End Get
        Set(ByVal Value As String)
            _drndays = Value
        End Set
    End Property

    Public Property bcdhour() As String
        Get
            Return (_bcdhour)
        End Get
        Set(ByVal Value As String)
            _bcdhour = Value
        End Set
    End Property

    Public Property occupBy() As String
        Get
            Return (_occupBy)
        End Get
        Set(ByVal Value As String)
            _occupBy = Value
        End Set
    End Property

    Public Property Taxcode() As String
        Get
            Return (_Taxcode)
        End Get
        Set(ByVal Value As String)
            _Taxcode = Value
        End Set
    End Property

    Public Property Taxper() As String
        Get
            Return (_Taxper)
        End Get
        Set(ByVal Value As String)
            _Taxper = Value
        End Set
    End Property

    ''' <summary>
    ''' Tottax is not derived from the split properties. With Taxsplit1 = "9" and Taxsplit2 = "9",
    ''' Tottax still returns its own stored value, which is "" on a new instance, not "18".
    ''' </summary>
    Public Property Tottax() As String
        Get
            Return (_Tottax)
        End Get
        Set(ByVal Value As String)
            _Tottax = Value
        End Set
    End Property

    Public Property Tottaxch() As String
        Get
            Return (_Tottaxch)
        End Get
        Set(ByVal Value As String)
            _Tottaxch = Value
        End Set
    End Property

    Public Property Tottaxcr() As String
        Get
            Return (_Tottaxcr)
        End Get
        Set(ByVal Value As String)
            _Tottaxcr = Value
        End Set
    End Property

    Public Property Taxonnet() As String
        Get
            Return (_Taxonnet)
        End Get
        Set(ByVal Value As String)
            _Taxonnet = Value
        End Set
    End Property

    Public Property Taxsplitper() As String
        Get
            Return (_Taxsplitper)
        End Get
        Set(ByVal Value As String)
            _Taxsplitper = Value
        End Set
    End Property

    ''' <summary>
    ''' Taxsplit1 and Taxsplit2 are not constrained by Taxsplitper or Taxper; setting Taxsplitper =
    ''' "50" leaves both splits unchanged.
    ''' </summary>
    Public Property Taxsplit1() As String
        Get
            Return (_Taxsplit1)
        End Get
        Set(ByVal Value As String)
            _Taxsplit1 = Value
        End Set
    End Property

    Public Property Taxsplit2() As String
        Get
            Return (_Taxsplit2)
        End Get
        Set(ByVal Value As String)
            _Taxsplit2 = Value
        End Set
    End Property

    Public Property Taxsplit1ch() As String
        Get
            Return (_Taxsplit1ch)
        End Get
        Set(ByVal Value As String)
            _Taxsplit1ch = Value
        End Set
    End Property

    Public Property Taxsplit2ch() As String
        Get
            Return (_Taxsplit2ch)
        End Get
        Set(ByVal Value As String)
            _Taxsplit2ch = Value
        End Set
    End Property

    Public Property Taxsplit1cr() As String
        Get
            Return (_Taxsplit1cr)
        End Get
        Set(ByVal Value As String)
            _Taxsplit1cr = Value
        End Set
    End Property

    ''' <summary>
    ''' This is the last of the CH/CR split properties. None of Taxsplit1ch, Taxsplit2ch,
    ''' Taxsplit1cr and Taxsplit2cr is kept in step with Tottaxch or Tottaxcr, so any totals must be
    ''' set alongside the splits.
    ''' </summary>
    Public Property Taxsplit2cr() As String
        Get
            Return (_Taxsplit2cr)
        End Get
        Set(ByVal Value As String)
            _Taxsplit2cr = Value
        End Set
    End Property

#End Region

End Class
