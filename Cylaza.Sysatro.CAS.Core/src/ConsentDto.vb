''' <summary>
''' A mutable record of consent details that inherits DTO, in which every property is a pass-through
''' over its own private field with no checks, conversions or links between values, so whatever a
''' caller assigns is returned unchanged.
''' </summary>
Public Class ConsentDto
    Inherits DTO
    ''' <summary>
    ''' Like every other string field here, this starts as Nothing rather than an empty string, so
    ''' callers must test for Nothing before calling string members on it.
    ''' </summary>
    Private _ConsentCode As String
    Public Property ConsentCode() As String
        Get
            Return _ConsentCode
        End Get
        Set(ByVal value As String)
            _ConsentCode = value
        End Set
    End Property
    Private _Ptno As String
    Public Property Ptno() As String
        Get
            Return _Ptno
        End Get
        Set(ByVal value As String)
            _Ptno = value
        End Set
    End Property
    Private _Visitno As String
    Public Property Visitno() As String
        Get
            Return _Visitno
        End Get
        Set(ByVal value As String)
            _Visitno = value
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
    Private _DpCode As String
    Public Property DpCode() As String
        Get
            Return _DpCode
        End Get
        Set(ByVal value As String)
            _DpCode = value
        End Set
    End Property
    ''' <summary>
    ''' Date is a value type, so an unassigned ConsentDate reads as Date.MinValue rather than
    ''' Nothing, and code that checks whether a date was set has to compare against that value.
    ''' </summary>
    Private _ConsentDate As Date
    Public Property ConsentDate() As Date
        Get
            Return _ConsentDate
        End Get
        Set(ByVal value As Date)
            _ConsentDate = value
        End Set
    End Property
    Private _Treatment As String
    Public Property Treatment() As String
        Get
            Return _Treatment
        End Get
        Set(ByVal value As String)
            _Treatment = value
        End Set
    End Property
    Private _LocalAnaesthesia As String
    Public Property LocalAnaesthesia() As String
        Get
            Return _LocalAnaesthesia
        End Get
        Set(ByVal value As String)
            _LocalAnaesthesia = value
        End Set
    End Property

    Private _SurgeryType As String
    Public Property SurgeryType() As String
        Get
            Return _SurgeryType
        End Get
        Set(ByVal value As String)
            _SurgeryType = value
        End Set
    End Property
    Private _SurgeonCode As String
    Public Property SurgeonCode() As String
        Get
            Return _SurgeonCode
        End Get
        Set(ByVal value As String)
            _SurgeonCode = value
        End Set
    End Property
    ''' <summary>
    ''' OPIP is a free string, and nothing here limits the values it may hold or relates it to any
    ''' other property.
    ''' </summary>
    Private _OPIP As String
    Public Property OPIP() As String
        Get
            Return _OPIP
        End Get
        Set(ByVal value As String)
            _OPIP = value
        End Set
    End Property
End Class
