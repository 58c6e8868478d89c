''' <summary>
''' Carries four values as read/write properties, each backed by its own private field: the Integer
''' slno and the strings AI_CODE, AI_SIZE and us_code. Setters store whatever they are given without
''' checks, so unset strings read as Nothing and slno reads as 0, and the class cannot be
''' subclassed.
''' </summary>
Public NotInheritable Class AnasthesiaAirwayDto
    Inherits DTO

#Region "Variables"
    Private _slno As Integer
    Private _AI_CODE As String
    Private _AI_SIZE As String
    Private _us_code As String
#End Region

#Region "Properties"
    Public Property slno() As Integer
        Get
            Return _slno
        End Get
        Set(ByVal value As Integer)
            _slno = value
        End Set
    End Property

    Public Property AI_CODE() As String
        Get
            Return _AI_CODE
        End Get
        Set(ByVal value As String)
            _AI_CODE = value
        End Set
    End Property

    Public Property AI_SIZE() As String
        Get
            Return _AI_SIZE
        End Get
        Set(ByVal value As String)
            _AI_SIZE = value
        End Set
    End Property

    Public Property us_code() As String
        Get
            Return _us_code
        End Get
        Set(ByVal value As String)
            _us_code = value
        End Set
    End Property
#End Region
End Class
