''' <summary>
''' Holds one record of mapping settings as plain get/set properties over private fields, with no
''' validation or logic between them. The fields form two groups: local doctor, department,
''' specialty and hospital codes and names, and a parallel set of PmcMAP codes, names and locations,
''' plus status, user code, edit date and an image path. Only PmcSlNo starts as an empty string.
''' Every other string starts as Nothing, PmcStatus as the null character and PmdEdtDate as
''' DateTime.MinValue, so a reader must set these before relying on them. The class is
''' NotInheritable.
''' </summary>
Public NotInheritable Class DrMappingSettingsDTO
    ''' <summary>
    ''' The "" initializer makes an unset serial read as an empty string rather than Nothing, unlike
    ''' every other string field in this class.
    ''' </summary>
    Private _PmcSlNo As String = ""
    Private _PmcDoCode As String
    Private _PmcDocName As String
    Private _PmcDpCode As String
    Private _PmcDpname As String
    Private _PmcSpCode As String
    Private _PmcSpName As String
    Private _MhCode As String
    ''' <summary>
    ''' A Char with no initializer reads as Chr(0) until set, so a comparison against any status
    ''' letter on a fresh object is False.
    ''' </summary>
    Private _PmcStatus As Char
    Private _UsCode As String
    ''' <summary>
    ''' Stays DateTime.MinValue (0001-01-01 00:00) until assigned, and that value is the only sign
    ''' that no edit date was given.
    ''' </summary>
    Private _PmdEdtDate As DateTime
    ''' <summary>
    ''' The PmcMAP fields are stored independently of the local code fields above, and no setter
    ''' copies or checks one group against the other.
    ''' </summary>
    Private _PmcMAPDoCode As String
    Private _PmcMAPDpCode As String
    Private _PmcMAPLocCode As String
    Private _PmcMAPHosCode As String
    Private _PmcMAPHospital As String
    Private _PmcMAPLocation As String
    Private _PmcImagePath As String

    ''' <summary>
    ''' This setter names its parameter explicitly while the others use the implicit Value. Both
    ''' forms store the argument unchanged.
    ''' </summary>
    Public Property PmcSlNo() As String
        Get
            Return _PmcSlNo
        End Get
        Set(Value As String)
            _PmcSlNo = Value
        End Set
    End Property

    Public Property PmcDoCode() As String
        Get
            Return _PmcDoCode
        End Get
        Set
            _PmcDoCode = Value
        End Set
    End Property

    Public Property PmcDocName() As String
        Get
            Return _PmcDocName
        End Get
        Set
            _PmcDocName = Value
        End Set
    End Property

    Public Property PmcDpCode() As String
        Get
            Return _PmcDpCode
        End Get
        Set
            _PmcDpCode = Value
        End Set
    End Property

    Public Property PmcDpname() As String
        Get
            Return _PmcDpname
        End Get
        Set
            _PmcDpname = Value
        End Set
    End Property

    Public Property PmcSpCode() As String
        Get
            Return _PmcSpCode
        End Get
        Set
            _PmcSpCode = Value
        End Set
    End Property

    Public Property PmcSpName() As String
        Get
            Return _PmcSpName
        End Get
        Set
            _PmcSpName = Value
        End Set
    End Property

    Public Property MhCode() As String
        Get
            Return _MhCode
        End Get
        Set
            _MhCode = Value
        End Set
    End Property

    Public Property PmcStatus() As Char
        Get
            Return _PmcStatus
        End Get
        Set
            _PmcStatus = Value
        End Set
    End Property

    Public Property UsCode() As String
        Get
            Return _UsCode
        End Get
        Set
            _UsCode = Value
        End Set
    End Property

    Public Property PmdEdtDate() As DateTime
        Get
            Return _PmdEdtDate
        End Get
        Set
            _PmdEdtDate = Value
        End Set
    End Property

    Public Property PmcMAPDoCode() As String
        Get
            Return _PmcMAPDoCode
        End Get
        Set
            _PmcMAPDoCode = Value
        End Set
    End Property

    Public Property PmcMAPDpCode() As String
        Get
            Return _PmcMAPDpCode
        End Get
        Set
            _PmcMAPDpCode = Value
        End Set
    End Property

    Public Property PmcMAPLocCode() As String
        Get
            Return _PmcMAPLocCode
        End Get
        Set
            _PmcMAPLocCode = Value
        End Set
    End Property

    Public Property PmcMAPHosCode() As String
        Get
            Return _PmcMAPHosCode
        End Get
        Set
            _PmcMAPHosCode = Value
        End Set
    End Property

    Public Property PmcMAPHospital() As String
        Get
            Return _PmcMAPHospital
        End Get
        Set
            _PmcMAPHospital = Value
        End Set
    End Property

    Public Property PmcMAPLocation() As String
        Get
            Return _PmcMAPLocation
        End Get
        Set
            _PmcMAPLocation = Value
        End Set
    End Property

    Public Property PmcImagePath() As String
        Get
            Return _PmcImagePath
        End Get
        Set
            _PmcImagePath = Value
        End Set
    End Property

End Class
