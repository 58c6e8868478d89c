''' <summary>
''' Holds eight string properties, each a plain get/set over a private field that starts as an empty
''' string, so a new instance returns Nothing only if a caller assigns it. SDD_DATE is kept as text
''' rather than a DateTime, so its format is whatever the filling code writes, and any date
''' comparison needs parsing first. The class has no base type, constructor or logic, so an empty
''' string left from the initializer cannot be told apart from an empty value a caller supplied.
''' </summary>
Public Class NPODto
    Private _SDC_NPO As String = ""
    Public Property SDC_NPO() As String
        Get
            Return _SDC_NPO
        End Get
        Set(ByVal value As String)
            _SDC_NPO = value
        End Set
    End Property
    Private _SDC_RESTART As String = ""
    Public Property SDC_RESTART() As String
        Get
            Return _SDC_RESTART
        End Get
        Set(ByVal value As String)
            _SDC_RESTART = value
        End Set
    End Property
    Private _SDC_PREVDIET As String = ""
    Public Property SDC_PREVDIET() As String
        Get
            Return _SDC_PREVDIET
        End Get
        Set(ByVal value As String)
            _SDC_PREVDIET = value
        End Set
    End Property
    Private _SDD_DATE As String = ""
    Public Property SDD_DATE() As String
        Get
            Return _SDD_DATE
        End Get
        Set(ByVal value As String)
            _SDD_DATE = value
        End Set
    End Property
    Private _OU_CODE As String = ""
    Public Property OU_CODE() As String
        Get
            Return _OU_CODE
        End Get
        Set(ByVal value As String)
            _OU_CODE = value
        End Set
    End Property
    Private _SD_SLNO As String = ""
    Public Property SD_SLNO() As String
        Get
            Return _SD_SLNO
        End Get
        Set(ByVal value As String)
            _SD_SLNO = value
        End Set
    End Property
    Private _IP_NO As String = ""
    Public Property IP_NO() As String
        Get
            Return _IP_NO
        End Get
        Set(ByVal Value As String)
            _IP_NO = Value
        End Set
    End Property
    Private _DO_CODE As String = ""
    Public Property DO_CODE() As String
        Get
            Return _DO_CODE
        End Get
        Set(ByVal Value As String)
            _DO_CODE = Value
        End Set
    End Property
    
End Class
