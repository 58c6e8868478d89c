''' <summary>
''' Holds one record as thirteen string properties, each a plain get/set over its own private field,
''' on top of whatever the DTO base class supplies. No field has an initializer and the empty
''' constructor assigns nothing, so every property returns Nothing until a caller sets it. Code that
''' calls string members such as Trim or Length on an unset value will throw a
''' NullReferenceException. All values, including OBST_AGE and OBST_SLNO, are kept as text, so any
''' numeric parsing, range check or format rule belongs to the code that fills or reads the object.
''' </summary>
Public Class InfertilityObstDto
    Inherits DTO
    Private _OPN_KEY As String
    Private _VSC_SLNO As String
    Private _PT_NO As String
    Private _DO_CODE As String
    Private _OBST_SLNO As String
    Private _OBST_SPONTANIOUS As String
    Private _OBST_TREATED As String
    Private _OBST_UPT As String
    Private _OBST_SCAN As String
    Private _OBST_DC As String
    Private _OBST_LBIRTH As String
    Private _OBST_SEX As String
    Private _OBST_AGE As String
    
    Public Sub New()

    End Sub

    Public Property OPN_KEY() As String
        Get
            Return _OPN_KEY
        End Get
        Set(ByVal value As String)
            _OPN_KEY = value
        End Set
    End Property
    Public Property VSC_SLNO() As String
        Get
            Return _VSC_SLNO
        End Get
        Set(ByVal value As String)
            _VSC_SLNO = value
        End Set
    End Property
    Public Property PT_NO() As String
        Get
            Return _PT_NO
        End Get
        Set(ByVal value As String)
            _PT_NO = value
        End Set
    End Property
    Public Property DO_CODE() As String
        Get
            Return _DO_CODE
        End Get
        Set(ByVal value As String)
            _DO_CODE = value
        End Set
    End Property
    Public Property OBST_SLNO() As String
        Get
            Return _OBST_SLNO
        End Get
        Set(ByVal value As String)
            _OBST_SLNO = value
        End Set
    End Property
    Public Property OBST_SPONTANIOUS() As String
        Get
            Return _OBST_SPONTANIOUS
        End Get
        Set(ByVal value As String)
            _OBST_SPONTANIOUS = value
        End Set
    End Property
    Public Property OBST_TREATED() As String
        Get
            Return _OBST_TREATED
        End Get
        Set(ByVal value As String)
            _OBST_TREATED = value
        End Set
    End Property
    Public Property OBST_UPT() As String
        Get
            Return _OBST_UPT
        End Get
        Set(ByVal value As String)
            _OBST_UPT = value
        End Set
    End Property
    Public Property OBST_SCAN() As String
        Get
            Return _OBST_SCAN
        End Get
        Set(ByVal value As String)
            _OBST_SCAN = value
        End Set
    End Property
    Public Property OBST_DC() As String
        Get
            Return _OBST_DC
        End Get
        Set(ByVal value As String)
            _OBST_DC = value
        End Set
    End Property
    Public Property OBST_LBIRTH() As String
        Get
            Return _OBST_LBIRTH
        End Get
        Set(ByVal value As String)
            _OBST_LBIRTH = value
        End Set
    End Property
    Public Property OBST_SEX() As String
        Get
            Return _OBST_SEX
        End Get
        Set(ByVal value As String)
            _OBST_SEX = value
        End Set
    End Property
    Public Property OBST_AGE() As String
        Get
            Return _OBST_AGE
        End Get
        Set(ByVal value As String)
            _OBST_AGE = value
        End Set
    End Property
End Class
