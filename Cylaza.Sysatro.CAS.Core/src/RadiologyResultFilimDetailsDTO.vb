''' <summary>
''' Describes one entry as plain properties: two text values, two counts, and two Boolean markers
''' that this class never changes on its own.
''' </summary>
Public Class RadiologyResultFilimDetailsDTO


#Region "Field Decleration"

    Private _FlCode As String
    Private _FlDesc As String
    ''' <summary>
    ''' Both counts start at 0 and are independent, with nothing here deriving one from the other or
    ''' rejecting negatives, so a combined figure must be computed by the caller, for example 3 used
    ''' plus 1 wasted gives 4.
    ''' </summary>
    Private _FilmUsed As Integer = 0
    Private _FilmWasted As Integer = 0
    ''' <summary>
    ''' Both markers start False, and an entry can have both True at once because neither setter
    ''' clears the other.
    ''' </summary>
    Private _Saved As Boolean
    Private _Removed As Boolean

#End Region

#Region "Property Decleration"

    Public Property FlCode As String
        Get
            Return _FlCode
        End Get
        Set(value As String)
            _FlCode = value
        End Set
    End Property

    Public Property FlDesc As String
        Get
            Return _FlDesc
        End Get
        Set(value As String)
            _FlDesc = value
        End Set
    End Property

    Public Property FilmUsed As Integer
        Get
            Return _FilmUsed
        End Get
        Set(value As Integer)
            _FilmUsed = value
        End Set
    End Property

    Public Property FilmWasted As Integer
        Get
            Return _FilmWasted
        End Get
        Set(value As Integer)
            _FilmWasted = value
        End Set
    End Property

    Public Property Saved As Boolean
        Get
            Return _Saved
        End Get
        Set(value As Boolean)
            _Saved = value
        End Set
    End Property

    Public Property Removed As Boolean
        Get
            Return _Removed
        End Get
        Set(value As Boolean)
            _Removed = value
        End Set
    End Property
#End Region

End Class
