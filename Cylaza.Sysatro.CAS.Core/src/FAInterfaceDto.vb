''' <summary>
''' Groups interface posting settings into one sealed DTO subclass: Int32 codes, a set of Boolean
''' switches, one Double threshold and one string code. Every property is a direct get/set over its
''' private field with no range checks, so zero, negative or unknown numbers are stored as given and
''' must be checked by the consuming code. Defaults follow the type: Int32 fields start at 0,
''' roundlimit at 0.0 and MhCode at Nothing. The Booleans start False except three that are set to
''' True. Because 0 is also the unset value for every Int32 setting, a reader cannot tell "never
''' assigned" from an explicit 0.
''' </summary>
Public NotInheritable Class FAInterfaceDto : Inherits DTO
    ''' <summary>
    ''' slno, CustomerNschCode and SupplierNschCode start at 0, and no property enforces uniqueness
    ''' or a positive value.
    ''' </summary>
    Private _slno As Int32
    Private _CustomerNschCode As Int32
    Private _SupplierNschCode As Int32
    ''' <summary>
    ''' postcompli, blkposteddata and GRNstorebill have no initializer, so they start False. A fresh
    ''' instance has these switches off until a caller sets them.
    ''' </summary>
    Private _postcompli As Boolean
    Private _blkposteddata As Boolean
    Private _GRNstorebill As Boolean
    ''' <summary>
    ''' Consumptionpost and Indcardcollectionpost start True. Code that builds this object without
    ''' assigning them gets True for both, and copying from a source that leaves them out keeps
    ''' True, not False.
    ''' </summary>
    Private _Consumptionpost As Boolean = True
    Private _Indcardcollectionpost As Boolean = True

    ''' <summary>
    ''' Each Int32 field from here down to collshedcess holds a single value, and no relation is
    ''' enforced among them. Two fields may hold the same number, and nothing detects it.
    ''' </summary>
    Private _purOtherAdj As Int32
    Private _purOtherAdjcc As Int32
    Private _Purcrnoteac As Int32
    Private _Purcashdisac As Int32
    ''' <summary>
    ''' roundlimit is the only Double in the class, so it can carry a fraction such as 0.5 where
    ''' every other numeric setting is a whole Int32. A value like 0.1 is not stored exactly in a
    ''' Double, which matters when it is compared for equality.
    ''' </summary>
    Private _roundlimit As Double
    Private _roundac As Int32
    Private _creditdispute As Int32
    Private _creditdiscount As Int32
    Private _creditcollextra As Int32
    Private _credittds As Int32
    ''' <summary>
    ''' GstInSeparateAC and PurchaseTaxbased are set to False explicitly, the same as the Boolean
    ''' default, while ptaxseperation starts True. Code that resets an instance field by field has
    ''' to set ptaxseperation back to True to match a new object.
    ''' </summary>
    Private _GstInSeparateAC As Boolean = False
    Private _PurchaseTaxbased As Boolean = False
    Private _ptaxseperation As Boolean = True
    Private _ipcashtempac As Int32
    Private _extradis As Int32
    Private _tcsac As Int32
    Private _phnsac As Int32
    Private _servicetax As Int32
    Private _edcess As Int32
    Private _shedcess As Int32
    Private _Opadvance As Int32
    Private _opcashtempac As Int32
    Private _collservicetax As Int32
    Private _colledcess As Int32
    Private _collshedcess As Int32

    ''' <summary>
    ''' labipcrac and labopcrac behave like the other Int32 settings and start at 0.
    ''' </summary>
    Private _labipcrac As Int32
    Private _labopcrac As Int32
    ''' <summary>
    ''' MhCode is the only string field and has no initializer, so it reads Nothing, not an empty
    ''' string, until assigned.
    ''' </summary>
    Private _MhCode As String
    ''' <summary>
    ''' Property names keep the field casing, including lower-case ones such as slno. Because Visual
    ''' Basic ignores case in names, a new property that differs only in case would collide with an
    ''' existing one.
    ''' </summary>
    Public Property slno() As Int32
        Get
            Return _slno
        End Get
        Set(ByVal Value As Int32)
            _slno = Value
        End Set
    End Property
    Public Property CustomerNschCode() As Int32
        Get
            Return _CustomerNschCode
        End Get
        Set(ByVal Value As Int32)
            _CustomerNschCode = Value
        End Set
    End Property
    Public Property SupplierNschCode() As Int32
        Get
            Return _SupplierNschCode
        End Get
        Set(ByVal Value As Int32)
            _SupplierNschCode = Value
        End Set
    End Property
    Public Property postcompli() As Boolean
        Get
            Return _postcompli
        End Get
        Set(ByVal Value As Boolean)
            _postcompli = Value
        End Set
    End Property
    Public Property blkposteddata() As Boolean
        Get
            Return _blkposteddata
        End Get
        Set(ByVal Value As Boolean)
            _blkposteddata = Value
        End Set
    End Property
    Public Property GRNstorebill() As Boolean
        Get
            Return _GRNstorebill
        End Get
        Set(ByVal Value As Boolean)
            _GRNstorebill = Value
        End Set
    End Property
    Public Property Consumptionpost() As Boolean
        Get
            Return _Consumptionpost
        End Get
        Set(ByVal Value As Boolean)
            _Consumptionpost = Value
        End Set
    End Property
    Public Property Indcardcollectionpost() As Boolean
        Get
            Return _Indcardcollectionpost
        End Get
        Set(ByVal Value As Boolean)
            _Indcardcollectionpost = Value
        End Set
    End Property

    Public Property purOtherAdj() As Int32
        Get
            Return _purOtherAdj
        End Get
        Set(ByVal Value As Int32)
            _purOtherAdj = Value
        End Set
    End Property
    Public Property purOtherAdjcc() As Int32
        Get
            Return _purOtherAdjcc
        End Get
        Set(ByVal Value As Int32)
            _purOtherAdjcc = Value
        End Set
    End Property
     Public Property Purcrnoteac() As Int32
        Get
            Return _Purcrnoteac
        End Get
        Set(ByVal Value As Int32)
            _Purcrnoteac = Value
        End Set
    End Property
     Public Property Purcashdisac() As Int32
        Get
            Return _Purcashdisac
        End Get
        Set(ByVal Value As Int32)
            _Purcashdisac = Value
        End Set
    End Property
     ''' <summary>
     ''' The setter stores any Double without checking, including negative values, NaN and infinity.
     ''' </summary>
     Public Property roundlimit() As Double
        Get
            Return _roundlimit
        End Get
        Set(ByVal Value As Double)
            _roundlimit = Value
        End Set
    End Property
     Public Property roundac() As Int32
        Get
            Return _roundac
        End Get
        Set(ByVal Value As Int32)
            _roundac = Value
        End Set
    End Property
    Public Property creditdispute() As Int32
        Get
            Return _creditdispute
        End Get
        Set(ByVal Value As Int32)
            _creditdispute = Value
        End Set
    End Property
    Public Property creditdiscount() As Int32
        Get
            Return _creditdiscount
        End Get
        Set(ByVal Value As Int32)
            _creditdiscount = Value
        End Set
    End Property
    Public Property creditcollextra() As Int32
        Get
            Return _creditcollextra
        End Get
        Set(ByVal Value As Int32)
            _creditcollextra = Value
        End Set
    End Property
    Public Property credittds() As Int32
        Get
            Return _credittds
        End Get
        Set(ByVal Value As Int32)
            _credittds = Value
        End Set
    End Property
    ''' <summary>
    ''' This is a plain get/set, so changing the switch has no effect on any other property.
    ''' </summary>
    Public Property GstInSeparateAC() As Boolean
        Get
            Return _GstInSeparateAC
        End Get
        Set(ByVal Value As Boolean)
            _GstInSeparateAC = Value
        End Set
    End Property
    Public Property PurchaseTaxbased() As Boolean
        Get
            Return _PurchaseTaxbased
        End Get
        Set(ByVal Value As Boolean)
            _PurchaseTaxbased = Value
        End Set
    End Property
    Public Property ptaxseperation() As Boolean
        Get
            Return _ptaxseperation
        End Get
        Set(ByVal Value As Boolean)
            _ptaxseperation = Value
        End Set
    End Property
    Public Property ipcashtempac() As Int32
        Get
            Return _ipcashtempac
        End Get
        Set(ByVal Value As Int32)
            _ipcashtempac = Value
        End Set
    End Property
    Public Property extradis() As Int32
        Get
            Return _extradis
        End Get
        Set(ByVal Value As Int32)
            _extradis = Value
        End Set
    End Property
    Public Property tcsac() As Int32
        Get
            Return _tcsac
        End Get
        Set(ByVal Value As Int32)
            _tcsac = Value
        End Set
    End Property
    Public Property phnsac() As Int32
        Get
            Return _phnsac
        End Get
        Set(ByVal Value As Int32)
            _phnsac = Value
        End Set
    End Property
    Public Property servicetax() As Int32
        Get
            Return _servicetax
        End Get
        Set(ByVal Value As Int32)
            _servicetax = Value
        End Set
    End Property
    Public Property edcess() As Int32
        Get
            Return _edcess
        End Get
        Set(ByVal Value As Int32)
            _edcess = Value
        End Set
    End Property
    Public Property shedcess() As Int32
        Get
            Return _shedcess
        End Get
        Set(ByVal Value As Int32)
            _shedcess = Value
        End Set
    End Property
    Public Property Opadvance() As Int32
        Get
            Return _Opadvance
        End Get
        Set(ByVal Value As Int32)
            _Opadvance = Value
        End Set
    End Property
    Public Property opcashtempac() As Int32
        Get
            Return _opcashtempac
        End Get
        Set(ByVal Value As Int32)
            _opcashtempac = Value
        End Set
    End Property
    Public Property collservicetax() As Int32
        Get
            Return _collservicetax
        End Get
        Set(ByVal Value As Int32)
            _collservicetax = Value
        End Set
    End Property
    Public Property colledcess() As Int32
        Get
            Return _colledcess
        End Get
        Set(ByVal Value As Int32)
            _colledcess = Value
        End Set
    End Property
    Public Property collshedcess() As Int32
        Get
            Return _collshedcess
        End Get
        Set(ByVal Value As Int32)
            _collshedcess = Value
        End Set
    End Property


    Public Property labipcrac() As Int32
        Get
            Return _labipcrac
        End Get
        Set(ByVal Value As Int32)
            _labipcrac = Value
        End Set
    End Property
    Public Property labopcrac() As Int32
        Get
            Return _labopcrac
        End Get
        Set(ByVal Value As Int32)
            _labopcrac = Value
        End Set
    End Property

    Public Property MhCode() As String
        Get
            Return _MhCode
        End Get
        Set(ByVal Value As String)
            _MhCode = Value
        End Set
    End Property

End Class
