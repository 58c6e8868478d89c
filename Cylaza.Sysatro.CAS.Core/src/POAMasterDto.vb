''' <summary>
''' Carries three text values between layers: a description, a code and a user code. Each property
''' only stores and returns its backing field, with no checks, and all three read as Nothing until
''' they are assigned.
''' </summary>
Public Class POAMasterDto
    Inherits DTO

    Private _POA_Description As String
    Public Property POA_Description() As String
        Get
            Return _POA_Description
        End Get
        Set(value As String)
            _POA_Description = value
        End Set
    End Property

    Private _POA_Code As String
    Public Property POA_Code() As String
        Get
            Return _POA_Code
        End Get
        Set(value As String)
            _POA_Code = value
        End Set
    End Property

    Private _POA_UserCode As String
    Public Property POA_UserCode() As String
        Get
            Return _POA_UserCode
        End Get
        Set(value As String)
            _POA_UserCode = value
        End Set
    End Property

End Class
