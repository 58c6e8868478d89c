''' <summary>
''' Holds four string values, each backed by a private field that starts as an empty string, so a
''' new instance never returns Nothing from a getter. Setters store whatever they are given,
''' including Nothing, without any checks. The class is NotInheritable, so other classes cannot
''' extend it.
''' </summary>
Public NotInheritable Class MedApprove
    Inherits DTO

    Private _NRN_SLNO As String = ""
    Public Property NRN_SLNO() As String
        Get
            Return _NRN_SLNO
        End Get
        Set(ByVal value As String)
            _NRN_SLNO = value
        End Set
    End Property

    Private _SubBrand As String = ""
    Public Property SubBrand() As String
        Get
            Return _SubBrand
        End Get
        Set(ByVal value As String)
            _SubBrand = value
        End Set
    End Property

    Private _SrcStatus As String = ""
    Public Property SrcStatus() As String
        Get
            Return _SrcStatus
        End Get
        Set(ByVal value As String)
            _SrcStatus = value
        End Set
    End Property

    ''' <summary>
    ''' Like the three fields above, this one starts empty and is not tied to any other property.
    ''' </summary>
    Private _Srccancel As String = ""
    Public Property Srccancel() As String
        Get
            Return _Srccancel
        End Get
        Set(ByVal value As String)
            _Srccancel = value
        End Set
    End Property

End Class
