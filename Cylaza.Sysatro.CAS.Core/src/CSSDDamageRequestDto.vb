''' <summary>
''' Carries one damage-request header of text, date, amount and flag values, plus a list of
''' CSSDDamageRequestItemDto lines, through plain property wrappers over private fields with no
''' validation or computation. The header and each line both hold DRC_SLNO, OU_CODE and DRD_DATE,
''' and nothing here keeps those copies in step, so whoever fills the object must set them
''' consistently.
''' </summary>
Public Class CSSDDamageRequestDto
    Private _DRC_SLNO As String = ""
    Public Property DRC_SLNO() As String
        Set(ByVal value As String)
            _DRC_SLNO = value
        End Set
        Get
            ' The square brackets are Visual Basic escaped-identifier syntax, so this returns the
            ' same field an unbracketed name would.
            Return [_DRC_SLNO]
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

    ''' <summary>
    ''' With no initializer, an unset date reads as Date.MinValue rather than Nothing, and a caller
    ''' cannot tell it apart from an explicitly stored minimum.
    ''' </summary>
    Private _DRD_DATE As Date
    Public Property DRD_DATE() As Date
        Set(ByVal value As Date)
            _DRD_DATE = value
        End Set
        Get
            Return _DRD_DATE
        End Get
    End Property

    Private _DRC_DESCRIPTION As String = ""
    Public Property DRC_DESCRIPTION() As String
        Set(ByVal value As String)
            _DRC_DESCRIPTION = value
        End Set
        Get
            Return _DRC_DESCRIPTION
        End Get
    End Property

    Private _DRN_AMOUNT As Double = 0
    Public Property DRN_AMOUNT() As Double
        Set(ByVal value As Double)
            _DRN_AMOUNT = value
        End Set
        Get
            Return _DRN_AMOUNT
        End Get
    End Property

    ''' <summary>
    ''' Unlike the item class, which starts its cancel flag at "N", this Char has no initializer and
    ''' starts as ChrW(0). DRC_APPROVED below also starts as ChrW(0).
    ''' </summary>
    Private _DRC_CANCEL As Char
    Public Property DRC_CANCEL() As Char
        Set(ByVal value As Char)
            _DRC_CANCEL = value
        End Set
        Get
            Return _DRC_CANCEL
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

    Private _DRD_CANDATE As Date
    Public Property DRD_CANDATE() As Date
        Set(ByVal value As Date)
            _DRD_CANDATE = value
        End Set
        Get
            Return _DRD_CANDATE
        End Get
    End Property

    Private _DRC_MHCODE As String = ""
    Public Property DRC_MHCODE() As String
        Set(ByVal value As String)
            _DRC_MHCODE = value
        End Set
        Get
            Return _DRC_MHCODE
        End Get
    End Property

    Private _DRC_APPROVED As Char
    Public Property DRC_APPROVED() As Char
        Set(ByVal value As Char)
            _DRC_APPROVED = value
        End Set
        Get
            Return _DRC_APPROVED
        End Get
    End Property

    Private _DMC_SLNO As String = ""
    Public Property DMC_SLNO() As String
        Set(ByVal value As String)
            _DMC_SLNO = value
        End Set
        Get
            Return _DMC_SLNO
        End Get
    End Property


    ''' <summary>
    ''' Created with New, so a fresh header never returns Nothing here. The setter stores the
    ''' caller's list reference itself, so later changes made through either reference are seen by
    ''' both.
    ''' </summary>
    Private _DamageRequestItem As New List(Of CSSDDamageRequestItemDto)
    Public Property DamageRequestItem() As List(Of CSSDDamageRequestItemDto)
        Set(ByVal value As List(Of CSSDDamageRequestItemDto))
            _DamageRequestItem = value
        End Set
        Get
            Return _DamageRequestItem
        End Get
    End Property
End Class
