''' <summary>
''' Holds a damage header with description, unit, number, date, amount, cancel marker and several
''' codes, plus a DamageItem list of DamageItemDto lines. All of it sits behind plain property
''' wrappers with no checks or derived values.
''' </summary>
Public Class DamageDto
    Private _DMC_DESCRIPTION As String = ""
    Public Property DMC_DESCRIPTION() As String
        Set(ByVal value As String)
            _DMC_DESCRIPTION = value
        End Set
        Get
            Return _DMC_DESCRIPTION
        End Get
    End Property

    Private _OU_CODE As String = ""
    Public Property OU_CODE() As String
        Set(ByVal value As String)
            _OU_CODE = value
        End Set
        Get
            Return _OU_CODE
        End Get
    End Property

    Private _DM_NO As String = ""
    Public Property DM_NO() As String
        Set(ByVal value As String)
            _DM_NO = value
        End Set
        Get
            Return _DM_NO
        End Get
    End Property


    ''' <summary>
    ''' This has the same name and type as CSSDDamageRequestDto.DMC_SLNO, and nothing here makes the
    ''' two agree.
    ''' </summary>
    Private _DMC_SLNO As String = ""
    Public Property DMC_SLNO() As String
        Set(ByVal value As String)
            _DMC_SLNO = value
        End Set
        Get
            Return _DMC_SLNO
        End Get
    End Property

    Private _DMD_DATE As Date
    Public Property DMD_DATE() As Date
        Set(ByVal value As Date)
            _DMD_DATE = value
        End Set
        Get
            Return _DMD_DATE
        End Get
    End Property

    ''' <summary>
    ''' The amount is stored as given and is not summed from the DamageItem lines here, so keeping
    ''' it equal to their total is up to the caller.
    ''' </summary>
    Private _DMN_AMOUNT As Double = 0
    Public Property DMN_AMOUNT() As Double
        Set(ByVal value As Double)
            _DMN_AMOUNT = value
        End Set
        Get
            Return _DMN_AMOUNT
        End Get
    End Property

    ''' <summary>
    ''' DMC_CANCEL is a String here, while the damage-request classes hold their cancel flag as a
    ''' Char. Values copied between them need conversion, and an empty string is the unset state.
    ''' </summary>
    Private _DMC_CANCEL As String = ""
    Public Property DMC_CANCEL() As String
        Set(ByVal value As String)
            _DMC_CANCEL = value
        End Set
        Get
            Return _DMC_CANCEL
        End Get
    End Property

    Private _ST_CODE As String = ""
    Public Property ST_CODE() As String
        Set(ByVal value As String)
            _ST_CODE = value
        End Set
        Get
            Return _ST_CODE
        End Get
    End Property


    Private _US_CODE As String = ""
    Public Property US_CODE() As String
        Set(ByVal value As String)
            _US_CODE = value
        End Set
        Get
            Return _US_CODE
        End Get
    End Property

    Private _MH_CODE As String = ""
    Public Property MH_CODE() As String
        Set(ByVal value As String)
            _MH_CODE = value
        End Set
        Get
            Return _MH_CODE
        End Get
    End Property

    ''' <summary>
    ''' The list is created at construction, so a fresh DamageDto never returns Nothing here unless
    ''' a caller assigns Nothing. The setter stores the given reference without copying it.
    ''' </summary>
    Private _DamageItem As New List(Of DamageItemDto)
    Public Property DamageItem() As List(Of DamageItemDto)
        Set(ByVal value As List(Of DamageItemDto))
            _DamageItem = value
        End Set
        Get
            Return _DamageItem
        End Get
    End Property
End Class
