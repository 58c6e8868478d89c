''' <summary>
''' Carries four string values through plain get and set properties with no base type and no checks.
''' Every field starts as an empty string, so an unset OAC_AMOUNT reads as empty text, and CDbl on
''' that throws InvalidCastException; test for empty before parsing.
''' </summary>
Public Class DisbillpayeeAdvanceDto
    Private _AR_SLNO As String = ""
    Private _OAC_AMOUNT As String = ""
    Private _OAC_MHCODE As String = ""
    Private _OAC_CANCEL As String = ""

    Public Property AR_SLNO() As String
        Get
            Return _AR_SLNO
        End Get
        Set(ByVal value As String)
            _AR_SLNO = value
        End Set
    End Property

    Public Property OAC_AMOUNT() As String
        Get
            Return _OAC_AMOUNT
        End Get
        Set(ByVal value As String)
            _OAC_AMOUNT = value
        End Set
    End Property

    Public Property OAC_MHCODE() As String
        Get
            Return _OAC_MHCODE
        End Get
        Set(ByVal value As String)
            _OAC_MHCODE = value
        End Set
    End Property

    Public Property OAC_CANCEL() As String
        Get
            Return _OAC_CANCEL
        End Get
        Set(ByVal value As String)
            _OAC_CANCEL = value
        End Set
    End Property

End Class
