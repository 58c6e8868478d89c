''' <summary>
''' Describes one file by its name, creation time, type, size and an integer location, and unlike
''' its neighbours it does not inherit DTO. Only FileName has an initialiser. CreatedDate starts at
''' DateTime.MinValue, and FileSize and FileLocation start at zero.
''' </summary>
Public NotInheritable Class PhyFileDto
    Private _FileName As String = ""
    Public Property FileName() As String
        Get
            Return _FileName
        End Get
        Set(ByVal value As String)
            _FileName = value
        End Set
    End Property

    Private _CreatedDate As DateTime
    Public Property CreatedDate() As DateTime
        Get
            Return _CreatedDate
        End Get
        Set(ByVal value As DateTime)
            _CreatedDate = value
        End Set
    End Property

    ''' <summary>
    ''' Typed by the FileTypes enum nested in FilesDto, so an unset value is that enum's zero value.
    ''' VB also stores any integer cast to the enum, even when no member matches it.
    ''' </summary>
    Private _FileType As FilesDto.FileTypes
    Public Property FileType() As FilesDto.FileTypes
        Get
            Return _FileType
        End Get
        Set(ByVal value As FilesDto.FileTypes)
            _FileType = value
        End Set
    End Property

    ''' <summary>
    ''' A Long, so sizes beyond the Integer range fit. Nothing checks that the value is
    ''' non-negative.
    ''' </summary>
    Private _FileSize As Long
    Public Property FileSize() As Long
        Get
            Return _FileSize
        End Get
        Set(ByVal value As Long)
            _FileSize = value
        End Set
    End Property

    Private _FileLocation As Integer
    Public Property FileLocation() As Integer
        Get
            Return _FileLocation
        End Get
        Set(ByVal value As Integer)
            _FileLocation = value
        End Set
    End Property

End Class
