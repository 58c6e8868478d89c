''' <summary>
''' Bundles one text code and several integer counters into an inheritable record derived from DTO.
''' Each base counter has a matching _Mret counter. The record also carries two standalone integers,
''' two text settings and a forward/backward pair of integers. None of the fields has an
''' initialiser, so string properties read Nothing and integer properties read 0 until assigned, and
''' callers must allow for Nothing in the strings. Every property is a direct field pass-through
''' with no validation.
''' </summary>
Public Class PhCounterDto
    Inherits DTO

    Private _Pc_Cntrcode As String
    Public Property Pc_Cntrcode() As String
        Get
            Return _Pc_Cntrcode
        End Get
        Set(ByVal value As String)
            _Pc_Cntrcode = value
        End Set
    End Property

    ''' <summary>
    ''' Pcn_Cash, Pcn_Crdt, Pcn_Comp and Pcn_Ip each pair with a property of the same name ending in
    ''' _Mret. The pairing exists only in the names: no code here reads one value to set the other.
    ''' </summary>
    Private _Pcn_Cash As Integer
    Public Property Pcn_Cash() As Integer
        Get
            Return _Pcn_Cash
        End Get
        Set(ByVal value As Integer)
            _Pcn_Cash = value
        End Set
    End Property

    Private _Pcn_Cash_Mret As Integer
    Public Property Pcn_Cash_Mret() As Integer
        Get
            Return _Pcn_Cash_Mret
        End Get
        Set(ByVal value As Integer)
            _Pcn_Cash_Mret = value
        End Set
    End Property

    Private _Pcn_Crdt As Integer
    Public Property Pcn_Crdt() As Integer
        Get
            Return _Pcn_Crdt
        End Get
        Set(ByVal value As Integer)
            _Pcn_Crdt = value
        End Set
    End Property

    Private _Pcn_Crdt_Mret As Integer
    Public Property Pcn_Crdt_Mret() As Integer
        Get
            Return _Pcn_Crdt_Mret
        End Get
        Set(ByVal value As Integer)
            _Pcn_Crdt_Mret = value
        End Set
    End Property

    Private _Pcn_Comp As Integer
    Public Property Pcn_Comp() As Integer
        Get
            Return _Pcn_Comp
        End Get
        Set(ByVal value As Integer)
            _Pcn_Comp = value
        End Set
    End Property

    Private _Pcn_Comp_Mret As Integer
    Public Property Pcn_Comp_Mret() As Integer
        Get
            Return _Pcn_Comp_Mret
        End Get
        Set(ByVal value As Integer)
            _Pcn_Comp_Mret = value
        End Set
    End Property

    Private _Pcn_Ip As Integer
    Public Property Pcn_Ip() As Integer
        Get
            Return _Pcn_Ip
        End Get
        Set(ByVal value As Integer)
            _Pcn_Ip = value
        End Set
    End Property

    Private _Pcn_Ip_Mret As Integer
    Public Property Pcn_Ip_Mret() As Integer
        Get
            Return _Pcn_Ip_Mret
        End Get
        Set(ByVal value As Integer)
            _Pcn_Ip_Mret = value
        End Set
    End Property

    ''' <summary>
    ''' Two standalone integers. Any Integer value, including zero or a negative number, is stored
    ''' unchanged.
    ''' </summary>
    Private _Psn_Lopno As Integer
    Public Property Psn_Lopno() As Integer
        Get
            Return _Psn_Lopno
        End Get
        Set(ByVal value As Integer)
            _Psn_Lopno = value
        End Set
    End Property

    Private _Psn_Mopno As Integer
    Public Property Psn_Mopno() As Integer
        Get
            Return _Psn_Mopno
        End Get
        Set(ByVal value As Integer)
            _Psn_Mopno = value
        End Set
    End Property

    ''' <summary>
    ''' This text setting has no default and reads Nothing on a new instance. Code that compares it
    ''' with a literal must tolerate Nothing.
    ''' </summary>
    Private _Pcc_Seperate As String
    Public Property Pcc_Seperate() As String
        Get
            Return _Pcc_Seperate
        End Get
        Set(ByVal value As String)
            _Pcc_Seperate = value
        End Set
    End Property

    ''' <summary>
    ''' Forward and backward are stored separately, and the class enforces no relationship between
    ''' them.
    ''' </summary>
    Private _Pcn_Forward As Integer
    Public Property Pcn_Forward() As Integer
        Get
            Return _Pcn_Forward
        End Get
        Set(ByVal value As Integer)
            _Pcn_Forward = value
        End Set
    End Property

    Private _Pcn_Backward As Integer
    Public Property Pcn_Backward() As Integer
        Get
            Return _Pcn_Backward
        End Get
        Set(ByVal value As Integer)
            _Pcn_Backward = value
        End Set
    End Property

    ''' <summary>
    ''' Like Pcc_Seperate, this text setting starts as Nothing and accepts any string.
    ''' </summary>
    Private _Pcc_Roundall As String
    Public Property Pcc_Roundall() As String
        Get
            Return _Pcc_Roundall
        End Get
        Set(ByVal value As String)
            _Pcc_Roundall = value
        End Set
    End Property

    ''' <summary>
    ''' A public parameterless constructor with an empty body. It adds no setup, so every field
    ''' keeps its language default. It also keeps a no-argument constructor available to code that
    ''' creates instances without supplying values.
    ''' </summary>
    Public Sub New()

    End Sub
End Class
