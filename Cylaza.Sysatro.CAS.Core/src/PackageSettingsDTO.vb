''' <summary>
''' Holds the settings for one package as plain properties over private fields on top of the DTO
''' base type, and the class cannot be inherited. NoOfBookings starts at 0, Saved and Removed start
''' as False, and the strings start as Nothing. No setter checks ranges or consistency.
''' </summary>
Public NotInheritable Class PackageSettingsDTO
    Inherits DTO

    Private _PackageCode As String
    ''' <summary>
    ''' No range check: zero, negative or very large counts are stored exactly as given.
    ''' </summary>
    Private _NoOfBookings As Integer
    Private _PackagePortalName As String
    Private _PackagePortalDesc As String
    Private _PackagePortalDetails As String
    ''' <summary>
    ''' Saved and Removed are independent Booleans that both default to False. Nothing stops both
    ''' from being True at once, so a reader must decide which one wins.
    ''' </summary>
    Private _Saved As Boolean
    Private _Removed As Boolean

    Public Property PackageCode() As String
        Get
            Return _PackageCode
        End Get
        Set(Value As String)
            _PackageCode = Value
        End Set
    End Property

    Public Property NoOfBookings() As Integer
        Get
            Return _NoOfBookings
        End Get
        Set(Value As Integer)
            _NoOfBookings = Value
        End Set
    End Property

    Public Property PackagePortalName() As String
        Get
            Return _PackagePortalName
        End Get
        Set(Value As String)
            _PackagePortalName = Value
        End Set
    End Property

    Public Property PackagePortalDesc() As String
        Get
            Return _PackagePortalDesc
        End Get
        Set(Value As String)
            _PackagePortalDesc = Value
        End Set
    End Property

    ''' <summary>
    ''' Name, description and details are three separate strings with no length limit or trimming
    ''' applied on set.
    ''' </summary>
    Public Property PackagePortalDetails() As String
        Get
            Return _PackagePortalDetails
        End Get
        Set(Value As String)
            _PackagePortalDetails = Value
        End Set
    End Property

    Public Property Saved() As Boolean
        Get
            Return _Saved
        End Get
        Set(Value As Boolean)
            _Saved = Value
        End Set
    End Property

    Public Property Removed() As Boolean
        Get
            Return _Removed
        End Get
        Set(Value As Boolean)
            _Removed = Value
        End Set
    End Property
End Class
