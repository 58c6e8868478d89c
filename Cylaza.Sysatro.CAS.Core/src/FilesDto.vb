''' <summary>
''' A sealed property bag describes one file through a description, a FileTypes category, a file
''' name and a link, each passed straight through with no checks. The string fields have no
''' initializer, so unset ones return Nothing rather than empty text.
''' </summary>
Public NotInheritable Class FilesDto
    Inherits DTO
    ''' <summary>
    ''' FileTypes starts at 1, so a new object's FileType is 0, which no member names, until a
    ''' caller sets it.
    ''' </summary>
    Public Enum FileTypes
        Image = 1
        Video = 2
        Audio = 3
        Pdf = 4
        Presentations = 5
        Documents = 6
        Flash = 7
    End Enum
    Private _Description As String
    Private _FileType As FileTypes
    Private _FileName As String
    Private _Link As String

    Public Sub New()
    End Sub

    Public Property Description() As String
        Get
            Return _Description
        End Get
        Set(ByVal value As String)
            _Description = value
        End Set
    End Property

    Public Property FileType() As FileTypes
        Get
            Return _FileType
        End Get
        Set(ByVal value As FileTypes)
            _FileType = value
        End Set
    End Property

    Public Property FileName() As String
        Get
            Return _FileName
        End Get
        Set(ByVal value As String)
            _FileName = value
        End Set
    End Property

    Public Property Link() As String
        Get
            Return _Link
        End Get
        Set(ByVal value As String)
            _Link = value
        End Set
    End Property


End Class
