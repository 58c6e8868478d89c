''' <summary>
''' Holds the inputs and the result of one scored assessment, inheriting from DTO and adding string
''' properties that each wrap a private field directly. Every string field starts as an empty string
''' rather than Nothing, so a freshly created object can be read or concatenated without null
''' checks. ApaDate starts at the moment of construction because its initializer calls Date.Now. All
''' measurements, ApacheScore and DeathRate are stored as text, and the class does no parsing and no
''' scoring, so the result fields hold only what the caller assigns and can disagree with the
''' inputs.
''' </summary>
Public Class ApacheIIDto
    Inherits DTO

    ''' <summary>
    ''' Identifier-like fields are text, so leading zeros survive, and comparing two keys is a
    ''' string comparison, not a numeric one.
    ''' </summary>
    Private _ApaKey As String = ""

    Public Property ApaKey() As String
        Get
            Return _ApaKey
        End Get
        Set(ByVal value As String)
            _ApaKey = value
        End Set
    End Property

    Private _PtNo As String = ""

    Public Property PtNo() As String
        Get
            Return _PtNo
        End Get
        Set(ByVal value As String)
            _PtNo = value
        End Set
    End Property

    Private _VscSlno As String = ""

    Public Property VscSlno() As String
        Get
            Return _VscSlno
        End Get
        Set(ByVal value As String)
            _VscSlno = value
        End Set
    End Property

    Private _DoCode As String = ""

    Public Property DoCode() As String
        Get
            Return _DoCode
        End Get
        Set(ByVal value As String)
            _DoCode = value
        End Set
    End Property

    ''' <summary>
    ''' The initializer runs once per instance, so objects created at different moments get
    ''' different ApaDate values; code loading a stored record must overwrite this field, or the
    ''' object reports its creation time instead.
    ''' </summary>
    Private _ApaDate As Date = Date.Now

    Public Property ApaDate() As Date
        Get
            Return _ApaDate
        End Get
        Set(ByVal value As Date)
            _ApaDate = value
        End Set
    End Property

    ''' <summary>
    ''' Readings are text, so an empty string is the only built-in marker for a value not entered; a
    ''' value such as "37.5" must be parsed by the caller with a culture that matches how it was
    ''' written.
    ''' </summary>
    Private _Temprature As String = ""

    Public Property Temprature() As String
        Get
            Return _Temprature
        End Get
        Set(ByVal value As String)
            _Temprature = value
        End Set
    End Property

    Private _Mean As String = ""

    Public Property Mean() As String
        Get
            Return _Mean
        End Get
        Set(ByVal value As String)
            _Mean = value
        End Set
    End Property

    Private _HeartRate As String = ""

    Public Property HeartRate() As String
        Get
            Return _HeartRate
        End Get
        Set(ByVal value As String)
            _HeartRate = value
        End Set
    End Property

    Private _RespitoryRate As String = ""

    Public Property RespitoryRate() As String
        Get
            Return _RespitoryRate
        End Get
        Set(ByVal value As String)
            _RespitoryRate = value
        End Set
    End Property

    Private _Fio2 As String = ""

    Public Property Fio2() As String
        Get
            Return _Fio2
        End Get
        Set(ByVal value As String)
            _Fio2 = value
        End Set
    End Property

    ''' <summary>
    ''' Fio2PaO2 is a separate field and is not derived from Fio2 here; when both are set, keeping
    ''' them consistent is the caller's job.
    ''' </summary>
    Private _Fio2PaO2 As String = ""

    Public Property Fio2PaO2() As String
        Get
            Return _Fio2PaO2
        End Get
        Set(ByVal value As String)
            _Fio2PaO2 = value
        End Set
    End Property

    Private _Abgs As String = ""

    Public Property Abgs() As String
        Get
            Return _Abgs
        End Get
        Set(ByVal value As String)
            _Abgs = value
        End Set
    End Property

    Private _ArtrtialPh As String = ""

    Public Property ArtrtialPh() As String
        Get
            Return _ArtrtialPh
        End Get
        Set(ByVal value As String)
            _ArtrtialPh = value
        End Set
    End Property

    Private _SerumSodium As String = ""

    Public Property SerumSodium() As String
        Get
            Return _SerumSodium
        End Get
        Set(ByVal value As String)
            _SerumSodium = value
        End Set
    End Property

    Private _SerumPottasium As String = ""

    Public Property SerumPottasium() As String
        Get
            Return _SerumPottasium
        End Get
        Set(ByVal value As String)
            _SerumPottasium = value
        End Set
    End Property

    ''' <summary>
    ''' SerumCreatWith and SerumCreateWithout are two independent text values, and nothing here
    ''' requires that only one of them be filled.
    ''' </summary>
    Private _SerumCreatWith As String = ""

    Public Property SerumCreatWith() As String
        Get
            Return _SerumCreatWith
        End Get
        Set(ByVal value As String)
            _SerumCreatWith = value
        End Set
    End Property

    Private _SerumCreateWithout As String = ""

    Public Property SerumCreateWithout() As String
        Get
            Return _SerumCreateWithout
        End Get
        Set(ByVal value As String)
            _SerumCreateWithout = value
        End Set
    End Property

    Private _Haematocrit As String = ""

    Public Property Haematocrit() As String
        Get
            Return _Haematocrit
        End Get
        Set(ByVal value As String)
            _Haematocrit = value
        End Set
    End Property

    Private _Wbc As String = ""

    Public Property Wbc() As String
        Get
            Return _Wbc
        End Get
        Set(ByVal value As String)
            _Wbc = value
        End Set
    End Property

    Private _Glasgow As String = ""

    Public Property Glasgow() As String
        Get
            Return _Glasgow
        End Get
        Set(ByVal value As String)
            _Glasgow = value
        End Set
    End Property

    Private _Age As String = ""

    Public Property Age() As String
        Get
            Return _Age
        End Get
        Set(ByVal value As String)
            _Age = value
        End Set
    End Property

    Private _ChronicOrgan As String = ""

    Public Property ChronicOrgan() As String
        Get
            Return _ChronicOrgan
        End Get
        Set(ByVal value As String)
            _ChronicOrgan = value
        End Set
    End Property

    ''' <summary>
    ''' ApacheScore and DeathRate are never recomputed when an input property changes, so after
    ''' editing any reading the caller must set them again or they go stale.
    ''' </summary>
    Private _ApacheScore As String = ""

    Public Property ApacheScore() As String
        Get
            Return _ApacheScore
        End Get
        Set(ByVal value As String)
            _ApacheScore = value
        End Set
    End Property

    Private _DeathRate As String = ""

    Public Property DeathRate() As String
        Get
            Return _DeathRate
        End Get
        Set(ByVal value As String)
            _DeathRate = value
        End Set
    End Property

    ''' <summary>
    ''' RmSlno and BdCode also default to empty strings, so an unassigned value cannot be told apart
    ''' from one deliberately set blank.
    ''' </summary>
    Private _RmSlno As String = ""

    Public Property RmSlno() As String
        Get
            Return _RmSlno
        End Get
        Set(ByVal value As String)
            _RmSlno = value
        End Set
    End Property

    Private _BdCode As String = ""

    Public Property BdCode() As String
        Get
            Return _BdCode
        End Get
        Set(ByVal value As String)
            _BdCode = value
        End Set
    End Property

End Class
