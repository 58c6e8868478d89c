''' <summary>
''' Plain holder of header values in which every member is a String that starts as "", so no
''' property reads back as Nothing unless Nothing is assigned. HD_ORDER and HD_EDDATE are also text,
''' so sorting or date handling needs a conversion by the caller. oldpccode and oldorderno are
''' separate fields with no link to PC_CODE or HD_ORDER.
''' </summary>
Public Class ProcategoryheadDto

#Region "Field Declaration"

    Private _HD_CODE As String = ""
    Private _HD_NAME As String = ""
    ''' <summary>
    ''' Order values are compared as text, character by character, so "10" sorts before "9"; numeric
    ''' order needs CInt or a similar conversion first.
    ''' </summary>
    Private _HD_ORDER As String = ""
    Private _HD_EDDATE As String = ""
    Private _HD_STATUS As String = ""
    Private _PC_CODE As String = ""
    ''' <summary>
    ''' Setting PC_CODE or HD_ORDER never copies the earlier value into oldpccode or oldorderno; a
    ''' caller that needs the old value must set these before overwriting.
    ''' </summary>
    Private _oldpccode As String = ""
    Private _oldorderno As String = ""
#End Region

#Region "Properties"

    Public Property HD_CODE() As String
        Get
            Return _HD_CODE
        End Get
        Set(ByVal value As String)
            _HD_CODE = value
        End Set
    End Property

    Public Property HD_NAME() As String
        Get
            Return _HD_NAME
        End Get
        Set(ByVal value As String)
            _HD_NAME = value
        End Set
    End Property


    Public Property HD_ORDER() As String
        Get
            Return _HD_ORDER
        End Get
        Set(ByVal value As String)
            _HD_ORDER = value
        End Set
    End Property

    Public Property HD_EDDATE() As String
        Get
            Return _HD_EDDATE
        End Get
        Set(ByVal value As String)
            _HD_EDDATE = value
        End Set
    End Property

    Public Property HD_STATUS() As String
        Get
            Return _HD_STATUS
        End Get
        Set(ByVal value As String)
            _HD_STATUS = value
        End Set
    End Property

    Public Property PC_CODE() As String
        Get
            Return _PC_CODE
        End Get
        Set(ByVal value As String)
            _PC_CODE = value
        End Set
    End Property

    Public Property oldpccode() As String
        Get
            Return _oldpccode
        End Get
        Set(ByVal value As String)
            _oldpccode = value
        End Set
    End Property
    Public Property oldorderno() As String
        Get
            Return _oldorderno
        End Get
        Set(ByVal value As String)
            _oldorderno = value
        End Set
    End Property

#End Region

End Class
