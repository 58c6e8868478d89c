''' <summary>
''' A sealed class that holds one row of share data. Each of its six properties reads and writes its
''' own private field directly, with no checks or conversion. Shareamt is the only numeric value, a
''' Double starting at zero. The other five are strings with no initializer, so they read as Nothing
''' until set, and callers must allow for that. Because the class is NotInheritable, new fields must
''' be added here rather than in a subclass.
''' </summary>
Public NotInheritable Class DoctorShareDto
    Inherits DTO
    Private _Billslno As String
    Public Property Billslno() As String
        Get
            Return _Billslno
        End Get
        Set(value As String)
            _Billslno = value
        End Set
    End Property

    Private _Pdcode As String
    Public Property Pdcode() As String
        Get
            Return _Pdcode
        End Get
        Set(value As String)
            _Pdcode = value
        End Set
    End Property

    Private _Bmccnt As String
    Public Property Bmccnt() As String
        Get
            Return _Bmccnt
        End Get
        Set(value As String)
            _Bmccnt = value
        End Set
    End Property

    Private _Shareamt As Double
    Public Property Shareamt() As Double
        Get
            Return _Shareamt
        End Get
        Set(value As Double)
            _Shareamt = value
        End Set
    End Property

    Private _Type As String
    Public Property Type() As String
        Get
            Return _Type
        End Get
        Set(value As String)
            _Type = value
        End Set
    End Property

    Private _Docode As String
    Public Property Docode() As String
        Get
            Return _Docode
        End Get
        Set(value As String)
            _Docode = value
        End Set
    End Property

End Class
