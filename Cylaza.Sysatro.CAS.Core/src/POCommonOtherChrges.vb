''' <summary>
''' Holds one charge entry as settable properties whose defaults keep a new instance free of Nothing
''' values: 0 for the two Integer markers and the Double amount, empty strings for the codes, and
''' "N" for POC_CANCEL. Nothing here is validated or derived.
''' </summary>
Public Class POCommonOtherChrges

    ''' <summary>
    ''' Saved and Removed are Integer markers starting at 0, and the class accepts any Integer
    ''' without giving particular values a meaning.
    ''' </summary>
    Private _Saved As Integer = 0
    Public Property Saved() As Integer
        Get
            Return _Saved
        End Get
        Set(ByVal value As Integer)
            _Saved = value
        End Set
    End Property

    Private _Removed As Integer = 0
    Public Property Removed() As Integer
        Get
            Return _Removed
        End Get
        Set(ByVal value As Integer)
            _Removed = value
        End Set
    End Property

    Private _CHCode As String = ""
    Public Property CHCode() As String
        Get
            Return _CHCode
        End Get
        Set(ByVal value As String)
            _CHCode = value
        End Set
    End Property

    Private _CHC_TYPE As String = ""
    Public Property CHC_TYPE() As String
        Get
            Return _CHC_TYPE
        End Get
        Set(ByVal value As String)
            _CHC_TYPE = value
        End Set
    End Property

    Private _PON_AMOUNT As Double = 0
    Public Property PON_AMOUNT() As Double
        Get
            Return _PON_AMOUNT
        End Get
        Set(ByVal value As Double)
            _PON_AMOUNT = value
        End Set
    End Property

    ''' <summary>
    ''' The 'N'c literal gives a single-character default, and any Char can be set with no check
    ''' against a fixed set of values.
    ''' </summary>
    Private _POC_CANCEL As Char = "N"c
    Public Property POC_CANCEL() As Char
        Get
            Return _POC_CANCEL
        End Get
        Set(ByVal value As Char)
            _POC_CANCEL = value
        End Set
    End Property

End Class
