''' <summary>
''' Carries five values as one object, inheriting from DTO, with no behaviour beyond plain get and
''' set. Each property reads and writes its own backing field directly, so nothing validates or
''' links the values. The three integers start at 0 and the two strings start as Nothing until a
''' caller assigns them.
''' </summary>
Public Class DasboardRightsDto
    Inherits DTO
    Private _DSlno As Int32
    Private _GrpKey As Int32
    Private _DispOrder As Int32
    Private _GrpType As String
    Private _GrpDimension As String

    Public Property DSlno() As Int32
        Get
            Return _DSlno
        End Get
        Set(ByVal value As Int32)
            _DSlno = value
        End Set
    End Property

    Public Property GrpKey() As Int32
        Get
            Return _GrpKey
        End Get
        Set(ByVal value As Int32)
            _GrpKey = value
        End Set
    End Property

    Public Property DispOrder() As Int32
        Get
            Return _DispOrder
        End Get
        Set(ByVal value As Int32)
            _DispOrder = value
        End Set
    End Property

    Public Property GrpType() As String
        Get
            Return _GrpType
        End Get
        Set(ByVal value As String)
            _GrpType = value
        End Set
    End Property

    Public Property GrpDimension() As String
        Get
            Return _GrpDimension
        End Get
        Set(ByVal value As String)
            _GrpDimension = value
        End Set
    End Property

End Class
