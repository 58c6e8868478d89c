''' <summary>
''' Holds the values of one medicine request entry as read/write properties over private fields:
''' patient and request identifiers, medicine codes, quantities, unit amount, date and status flags.
''' Each getter returns its field as stored and each setter overwrites it. No member validates input
''' or reads or updates another member. The class therefore keeps no invariant of its own: the five
''' Boolean flags can hold any combination, and a Qty of 0 or less is accepted. Fields without an
''' initializer keep .NET defaults until assigned: Nothing for strings, 0 for numbers, False for
''' Booleans and Date.MinValue for ReqDate.
''' </summary>
Public NotInheritable Class IPMedicineRequestDto
    Inherits DTO
    Private _PatientNo As String
    Private _IPNo As String
    Private _DoCode As String
    Private _PhCode As String
    Private _ReqNo As String
    Private _OUCode As String
    Private _PriorityStat As String
    Private _DisReqStat As String
    Private _GenericCode As String
    Private _MedicineCode As String
    ''' <summary>
    ''' Holds whole units only, so a caller must round a fractional quantity before storing it here,
    ''' unlike TotalQty on IPPrescMedDto, which is a Double.
    ''' </summary>
    Private _Qty As Integer
    ''' <summary>
    ''' Two Integer fields share one declaration, and both start at 0, so a request that never sets
    ''' Loose or SaveOrder reports zero for each.
    ''' </summary>
    Private _SaveOrder, _Loose As Integer
    ''' <summary>
    ''' These flags are stored exactly as set: IsRemoved and IsSaved can both be True, for example,
    ''' and callers decide which one wins.
    ''' </summary>
    Private _IsEdited, _IsRemoved, _IsSaved As Boolean
    ''' <summary>
    ''' Date is a value type, so an unset request date cannot be told apart from one deliberately
    ''' set to Date.MinValue.
    ''' </summary>
    Private _ReqDate As Date
    ''' <summary>
    ''' Stored as Double, so values like 0.1 are binary approximations, and totals summed over many
    ''' lines can drift in the last digits.
    ''' </summary>
    Private _UnitAmount As Double
    Private _CO_Code As String
    Private _VSC_SLNO As String
    Private _CancelReason As String
    Private _paymentMode As String
    Private _IsVerified As Boolean
    ''' <summary>
    ''' The explicit False matches the Boolean default, so a new instance starts unbilled either
    ''' way.
    ''' </summary>
    Private _IsBilled As Boolean = False
    Private _MedRemarks As String
    Public Property PatientNo() As String
        Get
            Return _PatientNo
        End Get
        Set(ByVal Value As String)
            _PatientNo = Value
        End Set
    End Property
    Public Property IPNo() As String
        Get
            Return _IPNo
        End Get
        Set(ByVal Value As String)
            _IPNo = Value
        End Set
    End Property
    Public Property DoCode() As String
        Get
            Return _DoCode
        End Get
        Set(ByVal Value As String)
            _DoCode = Value
        End Set
    End Property
    Public Property PhCode() As String
        Get
            Return _PhCode
        End Get
        Set(ByVal Value As String)
            _PhCode = Value
        End Set
    End Property

    Public Property ReqNo() As String
        Get
            Return _ReqNo
        End Get
        Set(ByVal Value As String)
            _ReqNo = Value
        End Set
    End Property

    Public Property OUCode() As String
        Get
            Return _OUCode
        End Get
        Set(ByVal Value As String)
            _OUCode = Value
        End Set
    End Property

    Public Property PriorityStat() As String
        Get
            Return _PriorityStat
        End Get
        Set(ByVal Value As String)
            _PriorityStat = Value
        End Set
    End Property
    Public Property DisReqStat() As String
        Get
            Return _DisReqStat
        End Get
        Set(ByVal Value As String)
            _DisReqStat = Value
        End Set
    End Property
    Public Property GenericCode() As String
        Get
            Return _GenericCode
        End Get
        Set(ByVal Value As String)
            _GenericCode = Value
        End Set
    End Property

    Public Property MedicineCode() As String
        Get
            Return _MedicineCode
        End Get
        Set(ByVal Value As String)
            _MedicineCode = Value
        End Set
    End Property

    Public Property Qty() As Integer
        Get
            Return _Qty
        End Get
        Set(ByVal Value As Integer)
            _Qty = Value
        End Set
    End Property

    Public Property SaveOrder() As Integer
        Get
            Return _SaveOrder
        End Get
        Set(ByVal Value As Integer)
            _SaveOrder = Value
        End Set
    End Property

    Public Property IsEdited() As Boolean
        Get
            Return _IsEdited
        End Get
        Set(ByVal Value As Boolean)
            _IsEdited = Value
        End Set
    End Property

    Public Property IsRemoved() As Boolean
        Get
            Return _IsRemoved
        End Get
        Set(ByVal Value As Boolean)
            _IsRemoved = Value
        End Set
    End Property

    Public Property IsSaved() As Boolean
        Get
            Return _IsSaved
        End Get
        Set(ByVal Value As Boolean)
            _IsSaved = Value
        End Set
    End Property

    Public Property ReqDate() As Date
        Get
            Return _ReqDate
        End Get
        Set(ByVal Value As Date)
            _ReqDate = Value
        End Set
    End Property

    Public Property UnitAmount() As Double
        Get
            Return _UnitAmount
        End Get
        Set(ByVal Value As Double)
            _UnitAmount = Value
        End Set
    End Property

    Public Property CO_Code() As String
        Get
            Return _CO_Code
        End Get
        Set(ByVal Value As String)
            _CO_Code = Value
        End Set
    End Property

    Public Property VSC_SLNO() As String
        Get
            Return _VSC_SLNO
        End Get
        Set(ByVal Value As String)
            _VSC_SLNO = Value
        End Set
    End Property

    Public Property CancelReason() As String
        Get
            Return _CancelReason
        End Get
        Set(ByVal Value As String)
            _CancelReason = Value
        End Set
    End Property

    ''' <summary>
    ''' Its lower-case name differs from its neighbours', and code that binds by property name must
    ''' use this exact spelling.
    ''' </summary>
    Public Property paymentMode() As String
        Get
            Return _paymentMode
        End Get
        Set(ByVal Value As String)
            _paymentMode = Value
        End Set
    End Property
    Public Property IsVerified() As Boolean
        Get
            Return _IsVerified
        End Get
        Set(ByVal Value As Boolean)
            _IsVerified = Value
        End Set
    End Property

    Public Property IsBilled() As Boolean
        Get
            Return _IsBilled
        End Get
        Set(ByVal Value As Boolean)
            _IsBilled = Value
        End Set
    End Property

    Public Property MedRemarks() As String
        Get
            Return _MedRemarks
        End Get
        Set(ByVal Value As String)
            _MedRemarks = Value
        End Set
    End Property

    ''' <summary>
    ''' Backed by the _Loose field declared alongside _SaveOrder, so the getter returns 0 until a
    ''' value is assigned.
    ''' </summary>
    Public Property Loose() As Integer
        Get
            Return _Loose
        End Get
        Set(ByVal Value As Integer)
            _Loose = Value
        End Set
    End Property
End Class
