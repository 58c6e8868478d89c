''' <summary>
''' Carries the two strings RE_CODETECH and RE_CODEMED as independent read/write properties. Neither
''' setter checks its value, and each property reads as Nothing until it is set.
''' </summary>
Public NotInheritable Class AnasthesiaRegionalDto
    Inherits DTO

#Region "Variables"
    Private _RE_CODETECH As String
    Private _RE_CODEMED As String
#End Region

#Region "Properties"
    Public Property RE_CODETECH() As String
        Get
            Return _RE_CODETECH
        End Get
        Set(ByVal value As String)
            _RE_CODETECH = value
        End Set
    End Property

    Public Property RE_CODEMED() As String
        Get
            Return _RE_CODEMED
        End Get
        Set(ByVal value As String)
            _RE_CODEMED = value
        End Set
    End Property
#End Region
End Class
