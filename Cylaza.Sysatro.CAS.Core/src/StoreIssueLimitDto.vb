''' <summary>
''' Holds one row of monthly Double figures for a combination of IT_CODE, MH_CODE, OU_CODE and
''' OLN_YEAR, together with a serial number and an OU_DESC text. The three Boolean flags Update,
''' SaveNew and Delete all start False and are set independently. Nothing here stops more than one
''' being True at once, so the code that reads them decides which wins. No total or validation is
''' computed.
''' </summary>
Public Class StoreIssueLimitDto
    Inherits DTO

    ''' <summary>
    ''' SLNO defaults to 0, and no uniqueness across instances is kept here.
    ''' </summary>
    Private _SLNO As Integer
    ''' <summary>
    ''' IT_CODE, MH_CODE, OU_CODE and OU_DESC start as "". OU_DESC is stored separately from OU_CODE
    ''' and is not looked up from it.
    ''' </summary>
    Private _IT_CODE As String = ""
    Private _MH_CODE As String = ""
    Private _OU_DESC As String = ""
    Private _OU_CODE As String = ""
    ''' <summary>
    ''' OLN_YEAR is a full Date, so month and day carry whatever the caller set. Two values in the
    ''' same year but different months are unequal as Dates yet match on .Year. Unset, it reads as
    ''' Date.MinValue.
    ''' </summary>
    Private _OLN_YEAR As Date
    ''' <summary>
    ''' Each of the twelve monthly fields is 0 until set. A yearly figure would be the sum of all
    ''' twelve, for example 10 each month giving 120, but this class computes no such sum.
    ''' </summary>
    Private _OLN_JAN As Double
    Private _OLN_FEB As Double
    Private _OLN_MAR As Double
    Private _OLN_APR As Double
    Private _OLN_MAY As Double
    Private _OLN_JUN As Double
    Private _OLN_JUL As Double
    Private _OLN_AUG As Double
    Private _OLN_SEP As Double
    Private _OLN_OCT As Double
    Private _OLN_NOV As Double
    Private _OLN_DEC As Double
    ''' <summary>
    ''' The flags default to False, so a fresh row has none of them marked until a caller sets one.
    ''' </summary>
    Private _Update As Boolean = False
    Private _SaveNew As Boolean = False
    Private _Delete As Boolean = False


    Public Property SLNO As Integer
        Get
            Return _SLNO
        End Get
        Set(value As Integer)
            _SLNO = value
        End Set
    End Property

    Public Property IT_CODE As String
        Get
            Return _IT_CODE
        End Get
        Set(value As String)
            _IT_CODE = value
        End Set
    End Property

    Public Property MH_CODE As String
        Get
            Return _MH_CODE
        End Get
        Set(value As String)
            _MH_CODE = value
        End Set
    End Property

    Public Property OU_DESC As String
        Get
            Return _OU_DESC
        End Get
        Set(value As String)
            _OU_DESC = value
        End Set
    End Property

    Public Property OU_CODE As String
        Get
            Return _OU_CODE
        End Get
        Set(value As String)
            _OU_CODE = value
        End Set
    End Property

    Public Property OLN_YEAR As Date
        Get
            Return _OLN_YEAR
        End Get
        Set(value As Date)
            _OLN_YEAR = value
        End Set
    End Property

    Public Property OLN_JAN As Double
        Get
            Return _OLN_JAN
        End Get
        Set(value As Double)
            _OLN_JAN = value
        End Set
    End Property

    Public Property OLN_FEB As Double
        Get
            Return _OLN_FEB
        End Get
        Set(value As Double)
            _OLN_FEB = value
        End Set
    End Property

    Public Property OLN_MAR As Double
        Get
            Return _OLN_MAR
        End Get
        Set(value As Double)
            _OLN_MAR = value
        End Set
    End Property

    Public Property OLN_APR As Double
        Get
            Return _OLN_APR
        End Get
        Set(value As Double)
            _OLN_APR = value
        End Set
    End Property

    Public Property OLN_MAY As Double
        Get
            Return _OLN_MAY
        End Get
        Set(value As Double)
            _OLN_MAY = value
        End Set
    End Property

    Public Property OLN_JUN As Double
        Get
            Return _OLN_JUN
        End Get
        Set(value As Double)
            _OLN_JUN = value
        End Set
    End Property

    Public Property OLN_JUL As Double
        Get
            Return _OLN_JUL
        End Get
        Set(value As Double)
            _OLN_JUL = value
        End Set
    End Property

    Public Property OLN_AUG As Double
        Get
            Return _OLN_AUG
        End Get
        Set(value As Double)
            _OLN_AUG = value
        End Set
    End Property

    Public Property OLN_SEP As Double
        Get
            Return _OLN_SEP
        End Get
        Set(value As Double)
            _OLN_SEP = value
        End Set
    End Property

    Public Property OLN_OCT As Double
        Get
            Return _OLN_OCT
        End Get
        Set(value As Double)
            _OLN_OCT = value
        End Set
    End Property

    Public Property OLN_NOV As Double
        Get
            Return _OLN_NOV
        End Get
        Set(value As Double)
            _OLN_NOV = value
        End Set
    End Property

    Public Property OLN_DEC As Double
        Get
            Return _OLN_DEC
        End Get
        Set(value As Double)
            _OLN_DEC = value
        End Set
    End Property

    Public Property Update As Boolean
        Get
            Return _Update
        End Get
        Set(value As Boolean)
            _Update = value
        End Set
    End Property

    Public Property SaveNew As Boolean
        Get
            Return _SaveNew
        End Get
        Set(value As Boolean)
            _SaveNew = value
        End Set
    End Property

    Public Property Delete As Boolean
        Get
            Return _Delete
        End Get
        Set(value As Boolean)
            ' The Delete setter stores the flag only, and does not clear the monthly values or the
            ' other two flags.
            _Delete = value
        End Set
    End Property
End Class
