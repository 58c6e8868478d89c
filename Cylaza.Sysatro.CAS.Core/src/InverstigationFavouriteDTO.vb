''' <summary>
''' A mutable record of one favourite entry that inherits DTO, in which each property stores and
''' returns its backing field without validation.
''' </summary>
Public Class InverstigationFavouriteDTO
    Inherits DTO
    ''' <summary>
    ''' Dim at class level declares a Private field, so these backing fields are reachable only
    ''' through their properties, just like the Private fields in the sibling DTOs.
    ''' </summary>
    Dim _DocProcdureCode As String
    Public Property DocProcdureCode() As String
        Get
            Return _DocProcdureCode
        End Get
        Set(ByVal Value As String)
            _DocProcdureCode = Value
        End Set
    End Property

    Dim _SpecCode As String
    Public Property SpecCode() As String
        Get
            Return _SpecCode
        End Get
        Set(ByVal Value As String)
            _SpecCode = Value
        End Set
    End Property

    Dim _DocCode As String
    Public Property DocCode() As String
        Get
            Return _DocCode
        End Get
        Set(ByVal Value As String)
            _DocCode = Value
        End Set
    End Property

    Dim _ProcCode As String
    Public Property ProcCode() As String
        Get
            Return _ProcCode
        End Get
        Set(ByVal Value As String)
            _ProcCode = Value
        End Set
    End Property

    Dim _ClinicalProCode As String
    Public Property ClinicalProCode() As String
        Get
            Return _ClinicalProCode
        End Get
        Set(ByVal Value As String)
            _ClinicalProCode = Value
        End Set
    End Property

    ''' <summary>
    ''' The explicit False initialiser matches the Boolean default, so removing it would not change
    ''' the value a new instance starts with.
    ''' </summary>
    Dim _Favourite As Boolean = False
    Public Property Favourite() As Boolean
        Get
            Return _Favourite
        End Get
        Set(ByVal Value As Boolean)
            _Favourite = Value
        End Set
    End Property

    Dim _NickName As String
    Public Property NickName() As String
        Get
            Return _NickName
        End Get
        Set(ByVal Value As String)
            _NickName = Value
        End Set
    End Property

    ''' <summary>
    ''' SortOrder starts at 0 and accepts any Integer, including negatives and duplicates; nothing
    ''' here orders or renumbers entries.
    ''' </summary>
    Dim _SortOrder As Integer
    Public Property SortOrder() As Integer
        Get
            Return _SortOrder
        End Get
        Set(ByVal Value As Integer)
            _SortOrder = Value
        End Set
    End Property

    ''' <summary>
    ''' This flag also defaults to False, and it is independent of Favourite, so an entry can be
    ''' marked default without being a favourite.
    ''' </summary>
    Dim _DefaultValue As Boolean = False
    Public Property DefaultValue() As Boolean
        Get
            Return _DefaultValue
        End Get
        Set(ByVal Value As Boolean)
            _DefaultValue = Value
        End Set
    End Property

End Class
