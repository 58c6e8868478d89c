''' <summary>
''' Holds a fund balance row for a patient as plain properties on the DTO base type. Unlike the
''' sealed DTOs around it, this class can be subclassed. The numeric fields start at 0 and PtNo
''' starts as Nothing.
''' </summary>
Public Class PortalFund
    Inherits DTO

    Private _Slno As Long
    Private _Bkslno As Long
    Private _PtNo As String
    ''' <summary>
    ''' A Double is binary floating point, so decimal amounts such as 0.10 are not exact, and
    ''' repeated sums can drift by tiny fractions.
    ''' </summary>
    Private _NetBalance As Double
    Private _PortalNo As Long

    Public Property Slno() As Long
        Get
            Return _Slno
        End Get
        Set
            _Slno = Value
        End Set
    End Property

    Public Property Bkslno() As Long
        Get
            Return _Bkslno
        End Get
        Set
            _Bkslno = Value
        End Set
    End Property

    Public Property PtNo() As String
        Get
            Return _PtNo
        End Get
        Set
            _PtNo = Value
        End Set
    End Property

    Public Property NetBalance() As Double
        Get
            Return _NetBalance
        End Get
        Set
            _NetBalance = Value
        End Set
    End Property

    Public Property PortalNo() As Long
        Get
            Return _PortalNo
        End Get
        Set
            _PortalNo = Value
        End Set
    End Property

End Class
