#Region "Antibiotic ResultEntry Data transfer Object"

''' <summary>
''' Aim of this class is to provide Antibiotic Result Entry function.
''' </summary>
Public Class AntibioticResult

#Region "Private Variables"

    ''' <summary>
    ''' Every string field starts as "" rather than Nothing, so a getter returns an empty string
    ''' until a caller assigns Nothing. No setter in this class trims or validates what it stores.
    ''' </summary>
    Private _AntibioCode As String = ""
    ''' <summary>
    ''' Char flag that starts as "N". The setter accepts any character, and nothing here limits it
    ''' to a yes/no pair.
    ''' </summary>
    Private _AntiTaken As Char = "N"
    ''' <summary>
    ''' The four MIC slots, five SENSI slots and four ZONE slots are fixed, numbered fields rather
    ''' than a collection. Adding a fifth MIC value means adding both a field and a property.
    ''' </summary>
    Private _MIC1 As String = ""
    Private _MIC2 As String = ""
    Private _MIC3 As String = ""
    Private _MIC4 As String = ""
    Private _SENSI1 As String = ""
    Private _SENSI2 As String = ""
    Private _SENSI3 As String = ""
    Private _SENSI4 As String = ""
    Private _SENSI5 As String = ""
    ''' <summary>
    ''' Zones are Integers that default to 0. To a caller, a zone never entered and a zone entered
    ''' as 0 read the same.
    ''' </summary>
    Private _ZONE1 As Integer = 0
    Private _ZONE2 As Integer = 0
    Private _ZONE3 As Integer = 0
    Private _ZONE4 As Integer = 0
    ''' <summary>
    ''' Saved, Edit and Remove are independent flags, all False at start. Setting one never changes
    ''' another, and this class enforces no rule about which combinations are valid.
    ''' </summary>
    Private _Saved As Boolean = False
    Private _Edit As Boolean = False
    Private _Remove As Boolean = False

#End Region 'Private Variables

#Region "Properties"

    Public Property AntibioCode() As String
        Get
            Return _AntibioCode
        End Get
        Set(ByVal Value As String)
            _AntibioCode = Value
        End Set
    End Property

    ''' <summary>
    ''' Stores whatever Char is passed. Assigning Nothing to a Char yields Chr(0), not "N".
    ''' </summary>
    Public Property AntiTaken() As Char
        Get
            Return _AntiTaken
        End Get
        Set(ByVal Value As Char)
            _AntiTaken = Value
        End Set
    End Property

    ''' <summary>
    ''' Kept as a String, so the value is stored exactly as given, with no numeric parsing.
    ''' </summary>
    Public Property MIC1() As String
        Get
            Return _MIC1
        End Get
        Set(ByVal Value As String)
            _MIC1 = Value
        End Set
    End Property

    Public Property MIC2() As String
        Get
            Return _MIC2
        End Get
        Set(ByVal Value As String)
            _MIC2 = Value
        End Set
    End Property

    Public Property MIC3() As String
        Get
            Return _MIC3
        End Get
        Set(ByVal Value As String)
            _MIC3 = Value
        End Set
    End Property

    Public Property MIC4() As String
        Get
            Return _MIC4
        End Get
        Set(ByVal Value As String)
            _MIC4 = Value
        End Set
    End Property

    Public Property SENSI1() As String
        Get
            Return _SENSI1
        End Get
        Set(ByVal Value As String)
            _SENSI1 = Value
        End Set
    End Property

    Public Property SENSI2() As String
        Get
            Return _SENSI2
        End Get
        Set(ByVal Value As String)
            _SENSI2 = Value
        End Set
    End Property

    Public Property SENSI3() As String
        Get
            Return _SENSI3
        End Get
        Set(ByVal Value As String)
            _SENSI3 = Value
        End Set
    End Property

    Public Property SENSI4() As String
        Get
            Return _SENSI4
        End Get
        Set(ByVal Value As String)
            _SENSI4 = Value
        End Set
    End Property

    Public Property SENSI5() As String
        Get
            Return _SENSI5
        End Get
        Set(ByVal Value As String)
            _SENSI5 = Value
        End Set
    End Property

    ''' <summary>
    ''' No range check is made, so negative zone values are stored as given.
    ''' </summary>
    Public Property ZONE1() As Integer
        Get
            Return _ZONE1
        End Get
        Set(ByVal Value As Integer)
            _ZONE1 = Value
        End Set
    End Property

    Public Property ZONE2() As Integer
        Get
            Return _ZONE2
        End Get
        Set(ByVal Value As Integer)
            _ZONE2 = Value
        End Set
    End Property

    Public Property ZONE3() As Integer
        Get
            Return _ZONE3
        End Get
        Set(ByVal Value As Integer)
            _ZONE3 = Value
        End Set
    End Property

    Public Property ZONE4() As Integer
        Get
            Return _ZONE4
        End Get
        Set(ByVal Value As Integer)
            _ZONE4 = Value
        End Set
    End Property

    Public Property Saved() As Boolean
        Get
            Return _Saved
        End Get
        Set(ByVal Value As Boolean)
            _Saved = Value
        End Set
    End Property

    Public Property Edit() As Boolean
        Get
            Return _Edit
        End Get
        Set(ByVal Value As Boolean)
            _Edit = Value
        End Set
    End Property

    ''' <summary>
    ''' Only records the flag; every result field keeps its value when this is set to True.
    ''' </summary>
    Public Property Remove() As Boolean
        Get
            Return _Remove
        End Get
        Set(ByVal Value As Boolean)
            _Remove = Value
        End Set
    End Property

#End Region 'Properties

End Class

#End Region 'Antibiotic ResultEntry Data transfer Object
