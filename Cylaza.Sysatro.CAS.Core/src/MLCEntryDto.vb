''' <summary>
''' Carries one record's values between layers as a sealed, DTO-derived set of read/write
''' properties. Each property is backed by a private field, and its setter does no validation,
''' conversion or other work. Nothing ties the properties together, so callers may fill any subset
''' in any order and read back exactly what they stored.
''' </summary>
Public NotInheritable Class MLCEntryDto
    Inherits DTO

    ''' <summary>
    ''' Apart from _mhcode, none of the String fields has an initializer, so PtNo, ML_SLNO and the
    ''' code properties return Nothing on a new instance, and calling Trim or Length on them before
    ''' assignment throws NullReferenceException.
    ''' </summary>
    Private _PtNo As String
    Private _ML_SLNO As String
    ''' <summary>
    ''' Date fields without a value hold Date.MinValue (1/1/0001 12:00:00 AM); since the type is not
    ''' Nullable, an unassigned MLD_ARRIVAL or EditDate is recognised by comparing with
    ''' Date.MinValue.
    ''' </summary>
    Private _MLD_ARRIVAL As Date
    Private _HospitalCode As String
    Private _MLC_PLACE As String
    Private _MLC_BROUGHT As String
    Private _DO_CODE As String
    Private _ML_CODE As String
    Private _US_CODE As String
    Private _EditDate As Date
    ''' <summary>
    ''' Starts as an empty string rather than Nothing, so mhcode is the one String property here
    ''' that reports Length 0 before any assignment.
    ''' </summary>
    Private _mhcode As String = ""

    Public Property PtNo() As String
        Get
            Return Me._PtNo
        End Get
        Set(ByVal value As String)
            _PtNo = value
        End Set
    End Property
    Public Property ML_SLNO() As String
        Get
            Return _ML_SLNO
        End Get
        Set(ByVal value As String)
            _ML_SLNO = value
        End Set
    End Property
    Public Property MLD_ARRIVAL() As Date
        Get
            Return _MLD_ARRIVAL
        End Get
        Set(ByVal value As Date)
            _MLD_ARRIVAL = value
        End Set
    End Property
    Public Property HospitalCode() As String
        Get
            Return _HospitalCode
        End Get
        Set(ByVal value As String)
            _HospitalCode = value
        End Set
    End Property
    Public Property MLC_PLACE() As String
        Get
            Return _MLC_PLACE
        End Get
        Set(ByVal value As String)
            _MLC_PLACE = value
        End Set
    End Property
    Public Property MLC_BROUGHT() As String
        Get
            Return _MLC_BROUGHT
        End Get
        Set(ByVal value As String)
            _MLC_BROUGHT = value
        End Set
    End Property
    Public Property DO_CODE() As String
        Get
            Return _DO_CODE
        End Get
        Set(ByVal value As String)
            _DO_CODE = value
        End Set
    End Property
    Public Property ML_CODE() As String
        Get
            Return _ML_CODE
        End Get
        Set(ByVal value As String)
            _ML_CODE = value
        End Set
    End Property
    Public Property US_CODE() As String
        Get
            Return _US_CODE
        End Get
        Set(ByVal value As String)
            _US_CODE = value
        End Set
    End Property
    Public Property EditDate() As Date
        Get
            Return _EditDate
        End Get
        Set(ByVal value As Date)
            _EditDate = value
        End Set
    End Property
    Public Property mhcode() As String
        Get
            Return _mhcode
        End Get
        Set(ByVal value As String)
            _mhcode = value
        End Set
    End Property
End Class
