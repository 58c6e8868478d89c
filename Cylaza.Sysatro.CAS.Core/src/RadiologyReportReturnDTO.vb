''' <summary>
''' Holds values as plain properties on top of the inherited DTO base class, with one private field
''' per property and no logic of its own. Members of the base class are also available on an
''' instance, and nothing here overrides them.
''' </summary>
Public Class RadiologyReportReturnDTO
    Inherits DTO

    ''' <summary>
    ''' These fields have no initializer, so the Strings read Nothing and DeliveryTime reads
    ''' Date.MinValue until assigned; only FlCode and ScanNo start as empty strings.
    ''' </summary>
    Private _BmcSlno As String
    Private _BmcCnt As String
    Private _PdCode As String
    Private _PdCodeSub As String
    Private _DeliveryTime As Date
    Private _DeleiveredBy As String
    Private _DeliveredTo As String
    Private _FlCode As String = ""
    ''' <summary>
    ''' ScanNo is a String here, while the main result class stores it as Integer and the
    ''' verification class as Double, so moving the value between them needs an explicit conversion.
    ''' </summary>
    Private _ScanNo As String = ""

    Public Property BmcSlno As String
        Get
            Return _BmcSlno
        End Get
        Set(value As String)
            _BmcSlno = value
        End Set
    End Property

    Public Property BmcCnt As String
        Get
            Return _BmcCnt
        End Get
        Set(value As String)
            _BmcCnt = value
        End Set
    End Property

    Public Property PdCode As String
        Get
            Return _PdCode
        End Get
        Set(value As String)
            _PdCode = value
        End Set
    End Property

    Public Property PdCodeSub As String
        Get
            Return _PdCodeSub
        End Get
        Set(value As String)
            _PdCodeSub = value
        End Set
    End Property

    Public Property DeliveryTime As Date
        Get
            Return _DeliveryTime
        End Get
        Set(value As Date)
            _DeliveryTime = value
        End Set
    End Property

    Public Property DeleiveredBy As String
        Get
            Return _DeleiveredBy
        End Get
        Set(value As String)
            _DeleiveredBy = value
        End Set
    End Property

    Public Property DeliveredTo As String
        Get
            Return _DeliveredTo
        End Get
        Set(value As String)
            _DeliveredTo = value
        End Set
    End Property

    Public Property FlCode As String
        Get
            Return _FlCode
        End Get
        Set(value As String)
            _FlCode = value
        End Set
    End Property

    Public Property ScanNo As String
        Get
            Return _ScanNo
        End Get
        Set(value As String)
            _ScanNo = value
        End Set
    End Property
End Class
