''' <summary>
''' Holds one row of four string values whose backing fields all start as "", so getters return an
''' empty string rather than Nothing until a value is assigned.
''' </summary>
Public Class DisbillAdvanceDto
    Private _AR_SLNO As String = ""
    ''' <summary>
    ''' The amount is text. An unset amount reads "", which fails a numeric parse, so callers must
    ''' handle that before doing arithmetic.
    ''' </summary>
    Private _OAC_AMOUNT As String = ""
    Private _OAC_MHCODE As String = ""
    Private _OAC_CANCEL As String = ""

    ''' <summary>
    ''' Declared without an access modifier, these properties are Public by Visual Basic's default.
    ''' </summary>
    Property AR_SLNO() As String
        Get
            Return _AR_SLNO
        End Get
        Set(ByVal value As String)
            _AR_SLNO = value
        End Set
    End Property

    Property OAC_AMOUNT() As String
        Get
            Return _OAC_AMOUNT
        End Get
        Set(ByVal value As String)
            _OAC_AMOUNT = value
        End Set
    End Property

    Property OAC_MHCODE() As String
        Get
            Return _OAC_MHCODE
        End Get
        Set(ByVal value As String)
            _OAC_MHCODE = value
        End Set
    End Property

    Property OAC_CANCEL() As String
        Get
            Return _OAC_CANCEL
        End Get
        Set(ByVal value As String)
            _OAC_CANCEL = value
        End Set
    End Property

End Class
