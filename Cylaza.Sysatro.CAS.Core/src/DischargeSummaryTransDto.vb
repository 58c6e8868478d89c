''' <summary>
''' Holds one piece of discharge text with the column and template it belongs to. All six fields
''' start as "", so each getter returns an empty string rather than Nothing until assigned, and no
''' setter validates or trims.
''' </summary>
Public Class DischargeSummaryTransDto
    Private _DischargeText As String = ""
    Private _ColumnName As String = ""
    ''' <summary>
    ''' textmode and TemplateActive are unrestricted strings, so any checks on them are plain string
    ''' comparisons made by callers.
    ''' </summary>
    Private _textmode As String = ""
    ''' <summary>
    ''' ColumnCode and ColumnName are stored separately; setting one does not look up or update the
    ''' other.
    ''' </summary>
    Private _ColumnCode As String = ""
    Private _TemplateDesc As String = ""
    Private _TemplateActive As String = ""


    Public Property DischargeText() As String
        Get
            Return _DischargeText
        End Get
        Set(ByVal value As String)
            _DischargeText = value
        End Set
    End Property

    Public Property ColumnName() As String
        Get
            Return _ColumnName
        End Get
        Set(ByVal value As String)
            _ColumnName = value
        End Set
    End Property

    Public Property textmode() As String
        Get
            Return _textmode
        End Get
        Set(ByVal value As String)
            _textmode = value
        End Set
    End Property

    Public Property ColumnCode() As String
        Get
            Return _ColumnCode
        End Get
        Set(ByVal value As String)
            _ColumnCode = value
        End Set
    End Property


    Public Property TemplateDesc() As String
        Get
            Return _TemplateDesc
        End Get
        Set(ByVal value As String)
            _TemplateDesc = value
        End Set
    End Property
    Public Property TemplateActive() As String
        Get
            Return _TemplateActive
        End Get
        Set(ByVal value As String)
            _TemplateActive = value
        End Set
    End Property
End Class
