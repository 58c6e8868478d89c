''' <summary>
''' Holds three independent ArrayList fields, each created empty with the instance, so a getter
''' returns Nothing only after a setter assigns Nothing. Getters hand back the live list, so callers
''' fill it in place, and nothing here keeps the three counts equal.
''' </summary>
Public Class ExcessCollection
    Private _DMC_SLNO As New ArrayList
    Public Property DMC_SLNO() As ArrayList
        Get
            Return _DMC_SLNO
        End Get
        Set(ByVal value As ArrayList)
            _DMC_SLNO = value
        End Set
    End Property
    Private _DMC_SUSPENSEUSCODE As New ArrayList
    Public Property DMC_SUSPENSEUSCODE() As ArrayList
        Get
            Return _DMC_SUSPENSEUSCODE
        End Get
        Set(ByVal value As ArrayList)
            _DMC_SUSPENSEUSCODE = value
        End Set
    End Property
    Private _DMC_Module As New ArrayList
    Public Property DMC_Module() As ArrayList
        Get
            Return _DMC_Module
        End Get
        Set(ByVal value As ArrayList)
            _DMC_Module = value
        End Set
    End Property
End Class
