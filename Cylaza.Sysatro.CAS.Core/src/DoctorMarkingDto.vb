''' <summary>
''' Carries a record of a serial number, a code, a user type and an outlet code, plus a removal
''' flag, as a sealed subclass of DTO with pass-through properties. The String fields have no
''' initializer and so start as Nothing, unlike the empty-string defaults in ElliderChat or
''' SignatureDto. Callers reading them must allow for Nothing.
''' </summary>
Public NotInheritable Class DoctorMarkingDto
    Inherits DTO
    Private _slno As Integer
    Public Property slno() As Integer
        Get
            Return _slno
        End Get
        Set(ByVal value As Integer)
            _slno = value
        End Set
    End Property

    Private _DoCode As String
    Public Property DoCode() As String
        Get
            Return _DoCode
        End Get
        Set(ByVal value As String)
            _DoCode = value
        End Set
    End Property

    Private _usType As String
    Public Property usType() As String
        Get
            Return _usType
        End Get
        Set(ByVal value As String)
            _usType = value
        End Set
    End Property

    Private _OutletCode As String
    Public Property OutletCode() As String
        Get
            Return _OutletCode
        End Get
        Set(ByVal value As String)
            _OutletCode = value
        End Set
    End Property
    ''' <summary>
    ''' Starts False, so a new instance counts as not removed until a caller sets it.
    ''' </summary>
    Private _IsRemoved As Boolean = False
    Public Property IsRemoved() As Boolean
        Get
            Return _IsRemoved
        End Get
        Set(ByVal value As Boolean)
            _IsRemoved = value
        End Set
    End Property

End Class
