''' <summary>
''' Describes a normal value range as header codes plus an itemlist of NormalValueRangeDtlsDTO rows,
''' each carrying a from/to pair, a single value, a description, a type and the AbPan status and
''' level. Every value is a string, so range limits are kept as text, and any numeric comparison has
''' to parse them outside these classes. The header class is sealed while the detail class is not;
''' neither holds logic.
''' </summary>
Public NotInheritable Class NormalValueRangeDTO
    ''' <summary>
    ''' The only header field without an initialiser: it starts as Nothing while the other seven
    ''' strings start empty.
    ''' </summary>
    Private _bmcslno As String
    Private _bmccnt As String = ""
    Private _pdcode As String = ""
    Private _mainpdcode As String = ""
    Private _normtype As String = ""
    Private _ptno As String = ""
    Private _nvlcode As String = ""
    Private _unit As String = ""
    Private _itemlist As List(Of NormalValueRangeDtlsDTO)
    ''' <summary>
    ''' Declared without an access modifier, which in Visual Basic makes a property Public, so it is
    ''' reachable exactly like the others.
    ''' </summary>
    Property bmcslno() As String
        Get
            Return _bmcslno
        End Get
        Set(ByVal value As String)
            _bmcslno = value
        End Set
    End Property
    Public Property bmccnt() As String
        Get
            Return _bmccnt
        End Get
        Set(ByVal value As String)
            _bmccnt = value
        End Set
    End Property
    Public Property pdcode() As String
        Get
            Return _pdcode
        End Get
        Set(ByVal value As String)
            _pdcode = value
        End Set
    End Property
    Public Property mainpdcode() As String
        Get
            Return _mainpdcode
        End Get
        Set(ByVal value As String)
            _mainpdcode = value
        End Set
    End Property
    Public Property normtype() As String
        Get
            Return _normtype
        End Get
        Set(ByVal value As String)
            _normtype = value
        End Set
    End Property
    Public Property ptno() As String
        Get
            Return _ptno
        End Get
        Set(ByVal value As String)
            _ptno = value
        End Set
    End Property
    Public Property nvlcode() As String
        Get
            Return _nvlcode
        End Get
        Set(ByVal value As String)
            _nvlcode = value
        End Set
    End Property
    Public Property unit() As String
        Get
            Return _unit
        End Get
        Set(ByVal value As String)
            _unit = value
        End Set
    End Property
    ''' <summary>
    ''' itemlist starts as Nothing; assign a list before adding detail rows.
    ''' </summary>
    Public Property itemlist() As List(Of NormalValueRangeDtlsDTO)
        Get
            Return _itemlist
        End Get
        Set(ByVal value As List(Of NormalValueRangeDtlsDTO))
            _itemlist = value
        End Set
    End Property
End Class
Public Class NormalValueRangeDtlsDTO
    Private _nvlcode As String = ""
    Private _normfrom As String = ""
    Private _normto As String = ""
    Private _AbPanStatus As String = ""
    Private _AbPanResultLevel As String = ""
    Private _normval As String = ""
    Private _desc As String = ""
    Private _type As String = ""
    ''' <summary>
    ''' Header and detail rows each carry an nvlcode, but nothing copies or checks it, so a detail
    ''' row can hold a different code from its header.
    ''' </summary>
    Public Property nvlcode() As String
        Get
            Return _nvlcode
        End Get
        Set(ByVal value As String)
            _nvlcode = value
        End Set
    End Property
    ''' <summary>
    ''' normfrom and normto are text, and as strings "9" compares greater than "10", so callers must
    ''' convert both limits before testing a result against the range.
    ''' </summary>
    Public Property normfrom() As String
        Get
            Return _normfrom
        End Get
        Set(ByVal value As String)
            _normfrom = value
        End Set
    End Property
    Public Property normto() As String
        Get
            Return _normto
        End Get
        Set(ByVal value As String)
            _normto = value
        End Set
    End Property
    Public Property AbPanStatus() As String
        Get
            Return _AbPanStatus
        End Get
        Set(ByVal value As String)
            _AbPanStatus = value
        End Set
    End Property
    Public Property AbPanResultLevel() As String
        Get
            Return _AbPanResultLevel
        End Get
        Set(ByVal value As String)
            _AbPanResultLevel = value
        End Set
    End Property
    Public Property normval() As String
        Get
            Return _normval
        End Get
        Set(ByVal value As String)
            _normval = value
        End Set
    End Property
    Public Property desc() As String
        Get
            Return _desc
        End Get
        Set(ByVal value As String)
            _desc = value
        End Set
    End Property
    Public Property type() As String
        Get
            Return _type
        End Get
        Set(ByVal value As String)
            _type = value
        End Set
    End Property
End Class
