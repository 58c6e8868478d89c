''' <summary>
''' Pairs a TNC_NARRATION string with a TNC_TYPEID string. Both read Nothing until set, and the
''' class does not derive from DTO.
''' </summary>
Public Class FANarration
    Private _TNC_NARRATION As String
    Private _TNC_TYPEID As String

    Public Property TNC_NARRATION() As String
        Get
            Return _TNC_NARRATION
        End Get
        Set(ByVal Value As String)
            _TNC_NARRATION = Value
        End Set
    End Property

    Public Property TNC_TYPEID() As String
        Get
            Return _TNC_TYPEID
        End Get
        Set(ByVal Value As String)
            _TNC_TYPEID = Value
        End Set
    End Property

End Class
