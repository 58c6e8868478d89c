''' <summary>
''' Carries the Integer slno and the strings WO_CODE, SM_CODE and us_code as plain read/write
''' properties over private fields. Setters accept any value, including Nothing, without checks, and
''' the class cannot be subclassed.
''' </summary>
Public NotInheritable Class OPNotesWoundDto
    Inherits DTO

#Region "Variables"
    Private _slno As Integer
    Private _WO_CODE As String
    Private _SM_CODE As String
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

    Public Property WO_CODE() As String
        Get
            Return _WO_CODE
        End Get
        Set(ByVal value As String)
            _WO_CODE = value
        End Set
    End Property

    Public Property SM_CODE() As String
        Get
            Return _SM_CODE
        End Get
        Set(ByVal value As String)
            _SM_CODE = value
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
