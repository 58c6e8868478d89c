''' <summary>
''' Holds one payment gateway configuration as string properties on the DTO base type, and the class
''' is NotInheritable. Every field starts as "", so no getter returns Nothing unless a caller
''' assigns Nothing. Values, including keys, codes and URLs, are stored exactly as given, with no
''' trimming, parsing or Uri validation. Pg_Active and Mode are plain strings rather than Boolean or
''' enum values, so their meaning rests on whatever string convention the callers use.
''' </summary>
Public NotInheritable Class PortalPGSettingsDTO
    Inherits DTO

    'Portal Payment gateway settings
    Private _Pg_Slno As String = ""
    Private _Pg_Name As String = ""
    Private _Pg_MerchantId As String = ""
    ''' <summary>
    ''' Pg_SaltKey and Pg_AccessCode are held as ordinary strings, with no encoding or
    ''' transformation applied on get or set.
    ''' </summary>
    Private _Pg_SaltKey As String = ""
    Private _Pg_ServiceProvider As String = ""
    ''' <summary>
    ''' Base, success and failure URLs are separate strings, and nothing checks that they are
    ''' absolute or well formed.
    ''' </summary>
    Private _Pg_BaseUrl As String = ""
    Private _Pg_AccessCode As String = ""
    Private _Pg_SuccessUrl As String = ""
    Private _Pg_FailureUrl As String = ""
    ''' <summary>
    ''' Any string is accepted, and no mapping to True or False is done in this class.
    ''' </summary>
    Private _Pg_Active As String = ""
    ''' <summary>
    ''' Mode has no Pg_ prefix, yet it is part of the same settings record and likewise defaults to
    ''' "".
    ''' </summary>
    Private _Mode As String = ""

    Public Property Pg_Slno() As String
        Get
            Return _Pg_Slno
        End Get
        Set(Value As String)
            _Pg_Slno = Value
        End Set
    End Property

    Public Property Pg_Name() As String
        Get
            Return _Pg_Name
        End Get
        Set(Value As String)
            _Pg_Name = Value
        End Set
    End Property

    Public Property Pg_MerchantId() As String
        Get
            Return _Pg_MerchantId
        End Get
        Set(Value As String)
            _Pg_MerchantId = Value
        End Set
    End Property

    Public Property Pg_SaltKey() As String
        Get
            Return _Pg_SaltKey
        End Get
        Set(Value As String)
            _Pg_SaltKey = Value
        End Set
    End Property

    Public Property Pg_ServiceProvider() As String
        Get
            Return _Pg_ServiceProvider
        End Get
        Set(Value As String)
            _Pg_ServiceProvider = Value
        End Set
    End Property

    Public Property Pg_BaseUrl() As String
        Get
            Return _Pg_BaseUrl
        End Get
        Set(Value As String)
            _Pg_BaseUrl = Value
        End Set
    End Property

    Public Property Pg_AccessCode() As String
        Get
            Return _Pg_AccessCode
        End Get
        Set(Value As String)
            _Pg_AccessCode = Value
        End Set
    End Property

    Public Property Pg_SuccessUrl() As String
        Get
            Return _Pg_SuccessUrl
        End Get
        Set(Value As String)
            _Pg_SuccessUrl = Value
        End Set
    End Property

    Public Property Pg_FailureUrl() As String
        Get
            Return _Pg_FailureUrl
        End Get
        Set(Value As String)
            _Pg_FailureUrl = Value
        End Set
    End Property

    Public Property Pg_Active() As String
        Get
            Return _Pg_Active
        End Get
        Set(Value As String)
            _Pg_Active = Value
        End Set
    End Property

    Public Property Mode() As String
        Get
            Return _Mode
        End Get
        Set(Value As String)
            _Mode = Value
        End Set
    End Property
End Class
