''' <summary>
''' Carries three string values, ENC_CONVPTNO, ENC_PTCONV and LDC_SLNO, on top of whatever DTO
''' provides. Each starts as an empty string, and the setters store any value unchecked, including
''' Nothing.
''' </summary>
Public Class LeadPtMapping
    Inherits DTO

    Private _ENC_CONVPTNO As String = ""
    Public Property ENC_CONVPTNO() As String
        Get
            Return _ENC_CONVPTNO
        End Get
        Set(ByVal value As String)
            _ENC_CONVPTNO = value
        End Set
    End Property

    Private _ENC_PTCONV As String = ""
    Public Property ENC_PTCONV() As String
        Get
            Return _ENC_PTCONV
        End Get
        Set(ByVal value As String)
            _ENC_PTCONV = value
        End Set
    End Property

    Private _LDC_SLNO As String = ""
    Public Property LDC_SLNO() As String
        Get
            Return _LDC_SLNO
        End Get
        Set(ByVal value As String)
            _LDC_SLNO = value
        End Set
    End Property
End Class
