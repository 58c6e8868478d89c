''' <summary>
''' Describes one entry as a plain property bag with no base class, each property passing straight
''' through to its private field. Year, Slno, OpnKey and birthwt are value types that start at 0, so
''' 0 cannot distinguish an unset field from an actual zero, while the strings start as Nothing.
''' Removed is the only field with an explicit initializer, and that initializer sets it to its
''' default of False.
''' </summary>
Public Class PrevPregDTO
    ''' <summary>
    ''' Year is an Integer with no range check, so values such as 0 or 3000 are accepted; a caller
    ''' that needs a plausible year must check it.
    ''' </summary>
    Private _Year As Integer
    Public Property Year() As Integer
        Get
            Return _Year
        End Get
        Set(ByVal value As Integer)
            _Year = value
        End Set
    End Property
    ''' <summary>
    ''' Slno is never assigned by this class, so uniqueness or ordering among several entries is the
    ''' caller's concern.
    ''' </summary>
    Private _Slno As Integer
    Public Property Slno() As Integer
        Get
            Return _Slno
        End Get
        Set(ByVal value As Integer)
            _Slno = value
        End Set
    End Property

    Private _Gender As String
    Public Property Gender() As String
        Get
            Return _Gender
        End Get
        Set(ByVal value As String)
            _Gender = value
        End Set
    End Property

    Private _GestAge As String
    Public Property GestAge() As String
        Get
            Return _GestAge
        End Get
        Set(ByVal value As String)
            _GestAge = value
        End Set
    End Property
    Private _duration As String
    Public Property duration() As String
        Get
            Return _duration
        End Get
        Set(ByVal value As String)
            _duration = value
        End Set
    End Property

    Private _DelivaryType As String
    Public Property DelivaryType() As String
        Get
            Return _DelivaryType
        End Get
        Set(ByVal value As String)
            _DelivaryType = value
        End Set
    End Property
    Private _CurrentStatus As String
    Public Property CurrentStatus() As String
        Get
            Return _CurrentStatus
        End Get
        Set(ByVal value As String)
            _CurrentStatus = value
        End Set
    End Property
    ''' <summary>
    ''' birthwt is a Double with no unit fixed by the class; 0 stands for both unset and zero, and
    ''' equality tests on computed values can miss because of rounding.
    ''' </summary>
    Private _birthwt As Double
    Public Property birthwt() As Double
        Get
            Return _birthwt
        End Get
        Set(ByVal value As Double)
            _birthwt = value
        End Set
    End Property
    Private _Comments As String
    Public Property Comments() As String
        Get
            Return _Comments
        End Get
        Set(ByVal value As String)
            _Comments = value
        End Set
    End Property
    Private _BirthPlace As String
    Public Property BirthPlace() As String
        Get
            Return _BirthPlace
        End Get
        Set(ByVal value As String)
            _BirthPlace = value
        End Set
    End Property
    Private _VisitNo As String
    Public Property VisitNo() As String
        Get
            Return _VisitNo
        End Get
        Set(ByVal value As String)
            _VisitNo = value
        End Set
    End Property

    Private _Docode As String
    Public Property Docode() As String
        Get
            Return _Docode
        End Get
        Set(ByVal value As String)
            _Docode = value
        End Set
    End Property
    Private _Removed As Boolean = False
    Public Property Removed() As Boolean
        Get
            Return _Removed
        End Get
        Set(ByVal value As Boolean)
            _Removed = value
        End Set
    End Property

    ''' <summary>
    ''' OpnKey is an Integer here, whereas ObstetricsRemarks keeps OPN_KEY as text.
    ''' </summary>
    Private _OpnKey As Integer
    Public Property OpnKey() As Integer
        Get
            Return _OpnKey
        End Get
        Set(ByVal value As Integer)
            _OpnKey = value
        End Set
    End Property
End Class
