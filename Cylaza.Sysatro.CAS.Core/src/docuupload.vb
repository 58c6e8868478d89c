''' <summary>
''' Holds five string values for one record as read/write properties, with no logic of its own. Each
''' property reads and writes its own private field. Every field starts as "", so a new instance
''' returns empty strings until a caller sets them. No setter checks its input, so assigning Nothing
''' makes the getter return Nothing.
''' </summary>
Public Class docuupload
    Private _ID_CODE As String = ""

    Public Property ID_CODE() As String
        Get
            Return _ID_CODE
        End Get
        Set(ByVal Value As String)
            _ID_CODE = Value
        End Set
    End Property

    Private _PTC_FILENAME As String = ""

    Public Property PTC_FILENAME() As String
        Get
            Return _PTC_FILENAME
        End Get
        Set(ByVal Value As String)
            _PTC_FILENAME = Value
        End Set
    End Property

    Private _PTC_IDNUMBER As String = ""

    Public Property PTC_IDNUMBER() As String
        Get
            Return _PTC_IDNUMBER
        End Get
        Set(ByVal Value As String)
            _PTC_IDNUMBER = Value
        End Set
    End Property

    Private _VSC_SLNO As String = ""

    Public Property VSC_SLNO() As String
        Get
            Return _VSC_SLNO
        End Get
        Set(ByVal Value As String)
            _VSC_SLNO = Value
        End Set
    End Property
    Private _PDN_SLNO As String = ""

    Public Property PDN_SLNO() As String
        Get
            Return _PDN_SLNO
        End Get
        Set(ByVal Value As String)
            _PDN_SLNO = Value
        End Set
    End Property

End Class
