''' <summary>
''' Holds four string settings as a plain data carrier with no behaviour of its own; each property
''' reads or overwrites its backing field directly, with no validation, trimming or change tracking.
''' </summary>
Public Class DepWiseRptSettingsDto
    ''' <summary>
    ''' Every backing field starts as an empty string, so a new instance returns "" rather than
    ''' Nothing from each getter until a caller assigns Nothing.
    ''' </summary>
    Private _Dpcode As String = ""
    Private _HtmlRptName As String = ""
    Private _CrstlRptname As String = ""
    Private _SpCode As String = ""

    Public Property Dpcode() As String
        Get
            Return _Dpcode
        End Get
        Set(ByVal value As String)
            _Dpcode = value
        End Set
    End Property

    Public Property HtmlRptName() As String
        Get
            Return _HtmlRptName
        End Get
        Set(ByVal value As String)
            _HtmlRptName = value
        End Set
    End Property

    Public Property CrstlRptname() As String
        Get
            Return _CrstlRptname
        End Get
        Set(ByVal value As String)
            _CrstlRptname = value
        End Set
    End Property

    Public Property SpCode() As String
        Get
            Return _SpCode
        End Get
        Set(ByVal value As String)
            _SpCode = value
        End Set
    End Property

End Class
