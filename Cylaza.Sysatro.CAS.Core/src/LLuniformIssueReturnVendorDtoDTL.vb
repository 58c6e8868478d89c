''' <summary>
''' Holds one item row of a vendor issue/return, stored in
''' LLuniformIssueReturnVendorDtoHDR.ItemList. Every property is a plain pass-through to a private
''' field, so the money fields are not linked. For example, with IronRate 2, WashRate 3 and
''' IssuedQty 4, IronAmount, WashAmount and TotalAmount all still read 0 until a caller sets them.
''' ForWash and ForIron are Strings rather than Booleans, so whatever flag text is supplied is kept
''' as given. Doubles start at 0, and Strings, including Vendor, MhCode and TransType, start as
''' Nothing. TransType is a String here but a Char in LLissueReceiptDto.
''' </summary>
Public NotInheritable Class LLuniformIssueReturnVendorDtoDTL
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


    Public Property IssuedQty() As Double
        Get
            Return _IssuedQty
        End Get
        Set(ByVal value As Double)
            _IssuedQty = value
        End Set
    End Property
    Private _IssuedQty As Double


    Public Property ReturnedQty() As Double
        Get
            Return _ReturnedQty
        End Get
        Set(ByVal value As Double)
            _ReturnedQty = value
        End Set
    End Property
    Private _ReturnedQty As Double

    Public Property Vendor() As String
        Get
            Return _Vendor
        End Get
        Set(ByVal value As String)
            _Vendor = value
        End Set
    End Property
    Private _Vendor As String


    Public Property MhCode() As String
        Get
            Return _MhCode
        End Get
        Set(ByVal value As String)
            _MhCode = value
        End Set
    End Property
    Private _MhCode As String


    Public Property ForWash() As String
        Get
            Return _ForWash
        End Get
        Set(ByVal value As String)
            _ForWash = value
        End Set
    End Property
    Private _ForWash As String


    Public Property ForIron() As String
        Get
            Return _ForIron
        End Get
        Set(ByVal value As String)
            _ForIron = value
        End Set
    End Property
    Private _ForIron As String


    Public Property IronRate() As Double
        Get
            Return _IronRate
        End Get
        Set(ByVal value As Double)
            _IronRate = value
        End Set
    End Property
    Private _IronRate As Double


    Public Property WashRate() As Double
        Get
            Return _WashRate
        End Get
        Set(ByVal value As Double)
            _WashRate = value
        End Set
    End Property
    Private _WashRate As Double

    Public Property IronAmount() As Double
        Get
            Return _IronAmount
        End Get
        Set(ByVal value As Double)
            _IronAmount = value
        End Set
    End Property
    Private _IronAmount As Double

    Public Property WashAmount() As Double
        Get
            Return _WashAmount
        End Get
        Set(ByVal value As Double)
            _WashAmount = value
        End Set
    End Property
    Private _WashAmount As Double

    Public Property TotalAmount() As Double
        Get
            Return _TotalAmount
        End Get
        Set(ByVal value As Double)
            _TotalAmount = value
        End Set
    End Property
    Private _TotalAmount As Double

    Public Property TransType() As String
        Get
            Return _TransType
        End Get
        Set(ByVal value As String)
            _TransType = value
        End Set
    End Property
    Private _TransType As String
End Class
