''' <summary>
''' Holds one row of three integer keys and two String descriptors, inherits DTO, and has properties
''' that only store and return values. The Integer fields read 0 until set and the String fields
''' read Nothing. The Methods region declares nothing.
''' </summary>
Public Class TheatreDasboardRightsDto
    Inherits DTO

#Region "Declaration"

#Region "Default Constructor"
    Public Sub New()
    End Sub

#End Region
    Private _DSlno As Integer
    Private _GrpKey As Integer
    Private _DispOrder As Integer
    Private _GrpType As String
    Private _GrpDimension As String
#End Region

#Region "Properties"

    Public Property DSlno() As Integer
        Get
            Return _DSlno
        End Get
        Set(ByVal value As Integer)
            _DSlno = value
        End Set
    End Property

    Public Property GrpKey() As Integer
        Get
            Return _GrpKey
        End Get
        Set(ByVal value As Integer)
            _GrpKey = value
        End Set
    End Property

    ''' <summary>
    ''' DispOrder is a plain integer with no uniqueness or range enforced, so ties and negative
    ''' values are kept as given.
    ''' </summary>
    Public Property DispOrder() As Integer
        Get
            Return _DispOrder
        End Get
        Set(ByVal value As Integer)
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

#End Region

#Region "Methods"


#End Region

End Class
