''' <summary>
''' Holds two string codes, PCN_ORDER and PC_CODE. Each starts as an empty string rather than
''' Nothing and is stored as given, without checks.
''' </summary>
Public Class FixedHeadDTO

    Private _PCN_ORDER As String = ""
    Public Property PCN_ORDER() As String
        Get
            Return _PCN_ORDER
        End Get
        Set(value As String)
            _PCN_ORDER = value
        End Set
    End Property

    Private _PC_CODE As String = ""
    Public Property PC_CODE() As String
        Get
            Return _PC_CODE
        End Get
        Set(value As String)
            _PC_CODE = value
        End Set
    End Property

End Class
