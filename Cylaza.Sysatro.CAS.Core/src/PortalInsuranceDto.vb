''' <summary>
''' Carries one portal insurance record as five string properties over private fields, inheriting
''' from DTO. Every backing field starts as an empty string, so getters return "" rather than
''' Nothing until a caller assigns a value. No setter checks or trims what it receives.
''' </summary>
Public Class PortalInsuranceDto
    Inherits DTO
    Private _Slno As String = ""
    Private _PPC_CODE As String = ""
    Private _PIC_CODE As String = ""
    Private _US_CODE As String = ""
    Private _punslno As String = ""
    Public Property Slno() As String
        Get
            Return _Slno
        End Get
        Set(ByVal value As String)
            _Slno = value
        End Set
    End Property
    Public Property PPC_CODE() As String
        Get
            Return _PPC_CODE
        End Get
        Set(ByVal value As String)
            _PPC_CODE = value
        End Set
    End Property
    Public Property PIC_CODE() As String
        Get
            Return _PIC_CODE
        End Get
        Set(ByVal value As String)
            _PIC_CODE = value
        End Set
    End Property
    Public Property US_CODE() As String
        Get
            Return _US_CODE
        End Get
        Set(ByVal value As String)
            _US_CODE = value
        End Set
    End Property
    Public Property punslno() As String
        Get
            Return _punslno
        End Get
        Set(ByVal value As String)
            _punslno = value
        End Set
    End Property

End Class
