''' <summary>
''' Holds a single chat message: sender code and name, recipient code and name, the text, a time, a
''' viewed marker and a time id, all with plain pass-through properties. Every string starts empty
''' except GroupChat, which starts as "N". Nothing here sends, stores or marks messages, so these
''' values only change when a caller assigns them.
''' </summary>
Public Class ElliderChat
    Private _Uscode As String = ""
    Public Property Uscode() As String
        Get
            Return _Uscode
        End Get
        Set(ByVal value As String)
            _Uscode = value
        End Set
    End Property
    Private _FromUserName As String = ""
    Public Property FromUserName() As String
        Get
            Return _FromUserName
        End Get
        Set(ByVal value As String)
            _FromUserName = value
        End Set
    End Property
    Private _ToUsCode As String = ""
    Public Property ToUsCode() As String
        Get
            Return _ToUsCode
        End Get
        Set(ByVal value As String)
            _ToUsCode = value
        End Set
    End Property

    Private _ToUsname As String = ""
    Public Property ToUsname() As String
        Get
            Return _ToUsname
        End Get
        Set(ByVal value As String)
            _ToUsname = value
        End Set
    End Property
    Private _msg As String = ""
    Public Property msg() As String
        Get
            Return _msg
        End Get
        Set(ByVal value As String)
            _msg = value
        End Set
    End Property
    ''' <summary>
    ''' The time is held as a String, so no date parsing or validation happens here. Ordering
    ''' messages by this value compares text, not points in time.
    ''' </summary>
    Private _ChatTime As String = ""
    Public Property ChatTime() As String
        Get
            Return _ChatTime
        End Get
        Set(ByVal value As String)
            _ChatTime = value
        End Set
    End Property

    ''' <summary>
    ''' Defaults to "N". GroupChatUsCode is set separately and stays an empty string unless
    ''' assigned, so nothing here keeps the two consistent.
    ''' </summary>
    Private _GroupChat As String = "N"

    Public Property GroupChat() As String
        Get
            Return _GroupChat
        End Get
        Set(ByVal value As String)
            _GroupChat = value
        End Set
    End Property
    Private _GroupChatUsCode As String = ""
    Public Property GroupChatUsCode() As String
        Get
            Return _GroupChatUsCode
        End Get
        Set(ByVal value As String)
            _GroupChatUsCode = value
        End Set
    End Property

    Private _Viewed As String = ""
    Public Property Viewed() As String
        Get
            Return _Viewed
        End Get
        Set(ByVal value As String)
            _Viewed = value
        End Set
    End Property

    Private _ChatTimeID As String = ""
    Public Property ChatTimeID() As String
        Get
            Return _ChatTimeID
        End Get
        Set(ByVal value As String)
            _ChatTimeID = value
        End Set
    End Property


End Class
