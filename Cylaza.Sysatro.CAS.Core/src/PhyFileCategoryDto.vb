''' <summary>
''' Carries a Long serial number, a name, a status string and an integer rank in a NotInheritable
''' subclass of DTO. Name and status start as empty strings, the numeric fields start at zero, and
''' the setters accept any value.
''' </summary>
Public NotInheritable Class PhyFileCategoryDto
    Inherits DTO
    Private _SlNo As Long
    Public Property SlNo() As Long
        Get
            Return _SlNo
        End Get
        Set(ByVal value As Long)
            _SlNo = value
        End Set
    End Property

    Private _Name As String = ""
    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal value As String)
            _Name = value
        End Set
    End Property

    Private _Status As String = ""
    Public Property Status() As String
        Get
            Return _Status
        End Get
        Set(ByVal value As String)
            _Status = value
        End Set
    End Property

    ''' <summary>
    ''' Rank is only stored. The class enforces no ordering or uniqueness across instances.
    ''' </summary>
    Private _Rank As Integer
    Public Property Rank() As Integer
        Get
            Return _Rank
        End Get
        Set(ByVal value As Integer)
            _Rank = value
        End Set
    End Property


End Class
