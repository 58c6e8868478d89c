''' <summary>
''' Carries a text message as a DTO subclass: a mobile number, the message text, a message type and
''' a module code. The class only stores values. None of the strings has an initializer, so each is
''' Nothing until set, and the number is neither validated nor formatted here.
''' </summary>
Public Class SmsDto
    Inherits DTO
    Private _MobileNo As String
    Public Property MobileNo() As String
        Get
            Return _MobileNo
        End Get
        Set(ByVal value As String)
            _MobileNo = value
        End Set
    End Property
    Private _Message As String
    Public Property Message() As String
        Get
            Return _Message
        End Get
        Set(ByVal value As String)
            _Message = value
        End Set
    End Property
    Private _MessageType As String
    Public Property MessageType() As String
        Get
            Return _MessageType
        End Get
        Set(ByVal value As String)
            _MessageType = value
        End Set
    End Property
    Private _ModuleCode As String
    Public Property ModuleCode() As String
        Get
            Return _ModuleCode
        End Get
        Set(ByVal value As String)
            _ModuleCode = value
        End Set
    End Property
End Class
