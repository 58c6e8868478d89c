''' <summary>
''' Carries one entry of seven values as read/write properties that pass straight through to private
''' fields. slno is the only Integer. TOTALNO, SIZES and ImpalntsNo are strings, so counts and sizes
''' arrive as text, and nothing checks that TOTALNO agrees with them. itc_desc sits beside
''' IMPLANT_CODE with no link kept between the two, so changing one can leave the other stale. Unset
''' strings read as Nothing and slno reads as 0.
''' </summary>
Public NotInheritable Class OPNotesImplantsDto
    Inherits DTO

#Region "Variables"
    Private _slno As Integer
    Private _IMPLANT_CODE As String
    Private _TOTALNO As String
    Private _itc_desc As String
    Private _SIZES As String
    Private _ImpalntsNo As String
    Private _us_code As String
#End Region

#Region "Properties"
    Public Property slno() As Integer
        Get
            Return _slno
        End Get
        Set(ByVal value As Integer)
            _slno = value
        End Set
    End Property

    Public Property IMPLANT_CODE() As String
        Get
            Return _IMPLANT_CODE
        End Get
        Set(ByVal value As String)
            _IMPLANT_CODE = value
        End Set
    End Property

    Public Property TOTALNO() As String
        Get
            Return _TOTALNO
        End Get
        Set(ByVal value As String)
            _TOTALNO = value
        End Set
    End Property

    Public Property itc_desc() As String
        Get
            Return _itc_desc
        End Get
        Set(ByVal value As String)
            _itc_desc = value
        End Set
    End Property

    Public Property SIZES() As String
        Get
            Return _SIZES
        End Get
        Set(ByVal value As String)
            _SIZES = value
        End Set
    End Property

    Public Property ImpalntsNo() As String
        Get
            Return _ImpalntsNo
        End Get
        Set(ByVal value As String)
            _ImpalntsNo = value
        End Set
    End Property

    Public Property us_code() As String
        Get
            Return _us_code
        End Get
        Set(ByVal value As String)
            _us_code = value
        End Set
    End Property
#End Region

End Class
