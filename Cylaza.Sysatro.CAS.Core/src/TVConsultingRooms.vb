''' <summary>
''' Holds one record's values as properties over fields that mostly start with defaults, so a new
''' instance can be read without setting everything. The strings start as empty strings rather than
''' Nothing, TrcStatus starts as "Y" and TrnSlNo starts at 0.0. No setter validates its argument.
''' </summary>
Public Class TVConsultingRooms
    Private _TrnSlNo As Double = 0.0
    Private _MhCode As String = ""
    Private _TrcDesc As String = ""
    Private _TrcDisplayName As String = ""
    ''' <summary>
    ''' TrcStatus is a single Char, so callers compare it against a character, not a string.
    ''' </summary>
    Private _TrcStatus As Char = "Y"
    Private _UserCode As String = ""
    ''' <summary>
    ''' TrdEditDate is the only field without an initializer and holds Date.MinValue until set.
    ''' Nothing here updates it when other properties change.
    ''' </summary>
    Private _TrdEditDate As Date
    Private _TrcType As String = ""

    Public Property TrnSlNo() As Double
        Get
            Return _TrnSlNo
        End Get
        Set(ByVal value As Double)
            _TrnSlNo = value
        End Set
    End Property

    Public Property MhCode() As String
        Get
            Return _MhCode
        End Get
        Set(ByVal value As String)
            _MhCode = value
        End Set
    End Property

    Public Property TrcDesc() As String
        Get
            Return _TrcDesc
        End Get
        Set(ByVal value As String)
            _TrcDesc = value
        End Set
    End Property

    Public Property TrcDisplayName() As String
        Get
            Return _TrcDisplayName
        End Get
        Set(ByVal value As String)
            _TrcDisplayName = value
        End Set
    End Property

    Public Property TrcStatus() As Char
        Get
            Return _TrcStatus
        End Get
        Set(ByVal value As Char)
            _TrcStatus = value
        End Set
    End Property

    Public Property UserCode() As String
        Get
            Return _UserCode
        End Get
        Set(ByVal value As String)
            _UserCode = value
        End Set
    End Property

    Public Property TrdEditDate() As Date
        Get
            Return _TrdEditDate
        End Get
        Set(ByVal value As Date)
            _TrdEditDate = value
        End Set
    End Property

    Public Property TrcType() As String
        Get
            Return _TrcType
        End Get
        Set(ByVal value As String)
            _TrcType = value
        End Set
    End Property
End Class
