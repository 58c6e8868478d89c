''' <summary>
''' Carries a set of input values as plain read-write properties, and each one stores and returns
''' its private field unchanged, with no validation. Only CANCELLED has an explicit starting value.
''' The integers start at 0 and the other strings at Nothing.
''' </summary>
Public Class BBMInputDto

    Private _CMN_CODE As Integer
    Private _MODULECODE As String
    Private _MHCODE As String
    ''' <summary>
    ''' Typed Object, so any value can be stored here, and whoever reads it must cast it back to the
    ''' type that was stored.
    ''' </summary>
    Private _HTMLDATA As Object
    ''' <summary>
    ''' Starts as the String N, so a new instance reads N until a caller sets another value. The
    ''' other DTO uses a Char for its N flag, so the two are not the same type.
    ''' </summary>
    Private _CANCELLED As String = "N"
    Private _USER As String
    ''' <summary>
    ''' Month and year are separate integers with no range check, so a month of 13 or a year of 0 is
    ''' stored as given.
    ''' </summary>
    Private _FORMONTH As Integer
    Private _FORYEAR As Integer


    Public Property CMN_CODE() As Integer
        Get
            Return _CMN_CODE
        End Get
        Set(ByVal value As Integer)
            _CMN_CODE = value
        End Set
    End Property

    Public Property MODULECODE() As String
        Get
            Return _MODULECODE
        End Get
        Set(ByVal value As String)
            _MODULECODE = value
        End Set
    End Property

    Public Property MHCODE() As String
        Get
            Return _MHCODE
        End Get
        Set(ByVal value As String)
            _MHCODE = value
        End Set
    End Property

    Public Property HTMLDATA() As Object
        Get
            Return _HTMLDATA
        End Get
        Set(ByVal value As Object)
            _HTMLDATA = value
        End Set
    End Property

    Public Property CANCELLED() As String
        Get
            Return _CANCELLED
        End Get
        Set(ByVal value As String)
            _CANCELLED = value
        End Set
    End Property

    Public Property USER() As String
        Get
            Return _USER
        End Get
        Set(ByVal value As String)
            _USER = value
        End Set
    End Property

    Public Property FORMONTH() As Integer
        Get
            Return _FORMONTH
        End Get
        Set(ByVal value As Integer)
            _FORMONTH = value
        End Set
    End Property

    Public Property FORYEAR() As Integer
        Get
            Return _FORYEAR
        End Get
        Set(ByVal value As Integer)
            _FORYEAR = value
        End Set
    End Property

End Class
