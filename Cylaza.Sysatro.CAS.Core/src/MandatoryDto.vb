''' <summary>
''' Declares three unrelated value holders, each a set of read/write string properties with no
''' checks. MandatoryfieldDTO starts MDC_REQ and MDC_MODULE at "", leaves its other string fields at
''' Nothing, and owns a SQL list that is Nothing until assigned. GenerateMandatoryDto wraps a single
''' string and is the element type of that list. MandatoryPageParameterSettingDto starts all five of
''' its fields at "".
''' </summary>
Public Class MandatoryfieldDTO
    Private _MDC_REQ As String = ""
    Public Property MDC_REQ() As String
        Get
            Return _MDC_REQ
        End Get
        Set(ByVal value As String)
            _MDC_REQ = value
        End Set
    End Property
    ''' <summary>
    ''' MDC_SCREEN, MDC_FIELDDESC, MDC_FIELD and US_CODE have no initializer, so they read as
    ''' Nothing until set.
    ''' </summary>
    Private _MDC_SCREEN As String
    Public Property MDC_SCREEN() As String
        Get
            Return _MDC_SCREEN
        End Get
        Set(ByVal value As String)
            _MDC_SCREEN = value
        End Set
    End Property
    Private _MDC_FIELDDESC As String
    Public Property MDC_FIELDDESC() As String
        Get
            Return _MDC_FIELDDESC
        End Get
        Set(ByVal value As String)
            _MDC_FIELDDESC = value
        End Set
    End Property
    Private _MDC_FIELD As String
    Public Property MDC_FIELD() As String
        Get
            Return _MDC_FIELD
        End Get
        Set(ByVal value As String)
            _MDC_FIELD = value
        End Set
    End Property
    Private _US_CODE As String
    Public Property US_CODE() As String
        Get
            Return _US_CODE
        End Get
        Set(ByVal value As String)
            _US_CODE = value
        End Set
    End Property
    Private _MDC_MODULE As String = ""
    Public Property MDC_MODULE() As String
        Get
            Return _MDC_MODULE
        End Get
        Set(ByVal value As String)
            _MDC_MODULE = value
        End Set
    End Property
    ''' <summary>
    ''' Not created anywhere in this class, so callers must assign a new List before adding items or
    ''' reading Count.
    ''' </summary>
    Private _SQL As List(Of GenerateMandatoryDto)
    Public Property SQL() As List(Of GenerateMandatoryDto)
        Get
            Return _SQL
        End Get
        Set(ByVal value As List(Of GenerateMandatoryDto))
            _SQL = value
        End Set
    End Property
End Class
''' <summary>
''' Its single field starts at "", so each new item in a SQL list reads "" until a caller sets it.
''' </summary>
Public Class GenerateMandatoryDto
    Private _GenerateSql As String = ""
    Public Property GenerateSql() As String
        Get
            Return _GenerateSql
        End Get
        Set(ByVal value As String)
            _GenerateSql = value
        End Set
    End Property
End Class
''' <summary>
''' Every field starts at "", so none of these getters returns Nothing unless Nothing is assigned
''' explicitly.
''' </summary>
Public Class MandatoryPageParameterSettingDto
    Private _DdnSlNo As String = ""
    Public Property DdnSlNo() As String
        Get
            Return _DdnSlNo
        End Get
        Set(ByVal value As String)
            _DdnSlNo = value
        End Set
    End Property
    Private _DdcCkCode As String = ""
    Public Property DdcCkCode() As String
        Get
            Return _DdcCkCode
        End Get
        Set(ByVal value As String)
            _DdcCkCode = value
        End Set
    End Property
    Private _DdcDpCode As String = ""
    Public Property DdcDpCode() As String
        Get
            Return _DdcDpCode
        End Get
        Set(ByVal value As String)
            _DdcDpCode = value
        End Set
    End Property
    Private _DdcType As String = ""
    Public Property DdcType() As String
        Get
            Return _DdcType
        End Get
        Set(ByVal value As String)
            _DdcType = value
        End Set
    End Property
    Private _DdcStatus As String = ""
    Public Property DdcStatus() As String
        Get
            Return _DdcStatus
        End Get
        Set(ByVal value As String)
            _DdcStatus = value
        End Set
    End Property
End Class
