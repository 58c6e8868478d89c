''' <summary>
''' Holds one set of test results as a plain property bag with no base class, each property reading
''' and writing its own private field without checks. Every result from ORC_BLOODGROUP to ORC_CT is
''' free text, so units, ranges and markers for tests not done are whatever the caller writes. An
''' unset result is Nothing rather than an empty string. ORD_DATE is the only date and reads
''' Date.MinValue until assigned, and Removed starts at False.
''' </summary>
Public Class ObstetricsRemarks
    ''' <summary>
    ''' Date is a value type, so ORD_DATE never holds Nothing; comparing it against Date.MinValue is
    ''' the only way to tell that it was never set.
    ''' </summary>
    Private _ORD_DATE As Date
    Public Property ORD_DATE() As Date
        Get
            Return _ORD_DATE
        End Get
        Set(ByVal value As Date)
            _ORD_DATE = value
        End Set
    End Property
    ''' <summary>
    ''' Results are strings, so values such as "11.2" and "Positive" fit the same shape; any numeric
    ''' comparison needs the caller to parse the value and to handle Nothing, empty or non-numeric
    ''' entries.
    ''' </summary>
    Private _ORC_BLOODGROUP As String
    Public Property ORC_BLOODGROUP() As String
        Get
            Return _ORC_BLOODGROUP
        End Get
        Set(ByVal value As String)
            _ORC_BLOODGROUP = value
        End Set
    End Property
    Private _ORC_HAEMOGLOBIN As String
    Public Property ORC_HAEMOGLOBIN() As String
        Get
            Return _ORC_HAEMOGLOBIN
        End Get
        Set(ByVal value As String)
            _ORC_HAEMOGLOBIN = value
        End Set
    End Property
    Private _ORC_URINE As String
    Public Property ORC_URINE() As String
        Get
            Return _ORC_URINE
        End Get
        Set(ByVal value As String)
            _ORC_URINE = value
        End Set
    End Property
    Private _ORC_RBS As String
    Public Property ORC_RBS() As String
        Get
            Return _ORC_RBS
        End Get
        Set(ByVal value As String)
            _ORC_RBS = value
        End Set
    End Property
    Private _ORC_GCT As String
    Public Property ORC_GCT() As String
        Get
            Return _ORC_GCT
        End Get
        Set(ByVal value As String)
            _ORC_GCT = value
        End Set
    End Property
    Private _ORC_GTT As String
    Public Property ORC_GTT() As String
        Get
            Return _ORC_GTT
        End Get
        Set(ByVal value As String)
            _ORC_GTT = value
        End Set
    End Property
    Private _ORC_HBSAG As String
    Public Property ORC_HBSAG() As String
        Get
            Return _ORC_HBSAG
        End Get
        Set(ByVal value As String)
            _ORC_HBSAG = value
        End Set
    End Property
    Private _ORC_HIV As String
    Public Property ORC_HIV() As String
        Get
            Return _ORC_HIV
        End Get
        Set(ByVal value As String)
            _ORC_HIV = value
        End Set
    End Property
    Private _ORC_VRDL As String
    Public Property ORC_VRDL() As String
        Get
            Return _ORC_VRDL
        End Get
        Set(ByVal value As String)
            _ORC_VRDL = value
        End Set
    End Property
    Private _ORC_TSH As String
    Public Property ORC_TSH() As String
        Get
            Return _ORC_TSH
        End Get
        Set(ByVal value As String)
            _ORC_TSH = value
        End Set
    End Property
    Private _ORC_PLATELET As String
    Public Property ORC_PLATELET() As String
        Get
            Return _ORC_PLATELET
        End Get
        Set(ByVal value As String)
            _ORC_PLATELET = value
        End Set
    End Property
    Private _ORC_HCV As String
    Public Property ORC_HCV() As String
        Get
            Return _ORC_HCV
        End Get
        Set(ByVal value As String)
            _ORC_HCV = value
        End Set
    End Property
    Private _ORC_HBA1C As String
    Public Property ORC_HBA1C() As String
        Get
            Return _ORC_HBA1C
        End Get
        Set(ByVal value As String)
            _ORC_HBA1C = value
        End Set
    End Property
    ''' <summary>
    ''' ORC_FBS and ORC_PPBS are separate fields with no link between them; the class neither
    ''' compares them nor requires both.
    ''' </summary>
    Private _ORC_FBS As String
    Public Property ORC_FBS() As String
        Get
            Return _ORC_FBS
        End Get
        Set(ByVal value As String)
            _ORC_FBS = value
        End Set
    End Property
    Private _ORC_PPBS As String
    Public Property ORC_PPBS() As String
        Get
            Return _ORC_PPBS
        End Get
        Set(ByVal value As String)
            _ORC_PPBS = value
        End Set
    End Property
    ''' <summary>
    ''' Removed is a plain flag, and the class takes no action when it is True.
    ''' </summary>
    Private _Removed As Boolean
    Public Property Removed() As Boolean
        Get
            Return _Removed
        End Get
        Set(ByVal value As Boolean)
            _Removed = value
        End Set
    End Property
    ''' <summary>
    ''' OPN_KEY is declared as String here, while PrevPregDTO declares OpnKey as Integer, so code
    ''' moving a key between the two must convert it, and a value such as "007" loses its leading
    ''' zeros on the way to Integer.
    ''' </summary>
    Private _OPN_KEY As String
    Public Property OPN_KEY() As String
        Get
            Return _OPN_KEY
        End Get
        Set(ByVal value As String)
            _OPN_KEY = value
        End Set
    End Property
    Private _ORC_BT As String
    Public Property ORC_BT() As String
        Get
            Return _ORC_BT
        End Get
        Set(ByVal value As String)
            _ORC_BT = value
        End Set
    End Property
    Private _ORC_CT As String
    Public Property ORC_CT() As String
        Get
            Return _ORC_CT
        End Get
        Set(ByVal value As String)
            _ORC_CT = value
        End Set
    End Property
End Class
