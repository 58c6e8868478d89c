''' <summary>
''' Carries a code, a signature byte array and two password strings as a DTO subclass with
''' pass-through properties. The byte array has no initializer, so it is Nothing until set, while
''' the strings start empty. Arrays are reference types, so the getter hands back the same array
''' that was stored. Changes made through one holder show up in the other.
''' </summary>
Public Class SignatureDto
    Inherits DTO
    Private _DOCODE As String = ""
    Public Property DOCODE() As String
        Get
            Return _DOCODE
        End Get
        Set(ByVal value As String)
            _DOCODE = value
        End Set
    End Property
    Private _Signatute As Byte()
    Public Property Signatute() As Byte()
        Get
            Return _Signatute
        End Get
        Set(ByVal value As Byte())
            _Signatute = value
        End Set
    End Property
    Private _Password As String = ""
    Public Property Password() As String
        Get
            Return _Password
        End Get
        Set(ByVal value As String)
            _Password = value
        End Set
    End Property
    Private _OldPassword As String = ""
    Public Property OldPassword() As String
        Get
            Return _OldPassword
        End Get
        Set(ByVal value As String)
            _OldPassword = value
        End Set
    End Property
End Class
