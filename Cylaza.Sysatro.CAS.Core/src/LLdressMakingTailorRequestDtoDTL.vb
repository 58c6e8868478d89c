''' <summary>
''' Carries one detail row of a tailor request, and instances are gathered in the ItemList of
''' LLdressMakingTailorRequestDtoHDR. Each property stores and returns its value with no checks or
''' conversion. SerialNo and ListingNo are Doubles that start at 0. Item, RequestedQty, Tailor and
''' MhCode are Strings that stay Nothing until set. Because RequestedQty is text, any arithmetic on
''' it needs a conversion first. DRN_REQPERITEM and DRN_TOTREQUIREMENT are auto-properties
''' explicitly initialised to 0, and the class is NotInheritable, so it cannot be subclassed.
''' </summary>
Public NotInheritable Class LLdressMakingTailorRequestDtoDTL
    Public Property SerialNo() As Double
        Get
            Return _SerialNo
        End Get
        Set(ByVal value As Double)
            _SerialNo = value
        End Set
    End Property
    Private _SerialNo As Double

    Public Property ListingNo() As Double
        Get
            Return _ListingNo
        End Get
        Set(ByVal value As Double)
            _ListingNo = value
        End Set
    End Property
    Private _ListingNo As Double

    Public Property Item() As String
        Get
            Return _Item
        End Get
        Set(ByVal value As String)
            _Item = value
        End Set
    End Property
    Private _Item As String

    Public Property RequestedQty() As String
        Get
            Return _RequestedQty
        End Get
        Set(ByVal value As String)
            _RequestedQty = value
        End Set
    End Property
    Private _RequestedQty As String

    Public Property Tailor() As String
        Get
            Return _Tailor
        End Get
        Set(ByVal value As String)
            _Tailor = value
        End Set
    End Property
    Private _Tailor As String

    Public Property DRN_REQPERITEM() As Double = 0
    Public Property DRN_TOTREQUIREMENT() As Double = 0

    Public Property MhCode() As String
        Get
            Return _MhCode
        End Get
        Set(ByVal value As String)
            _MhCode = value
        End Set
    End Property
    Private _MhCode As String
End Class
