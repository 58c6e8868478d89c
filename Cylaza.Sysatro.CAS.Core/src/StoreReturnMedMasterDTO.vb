''' <summary>
''' Holds one master record: several text codes and identifiers, a Decimal total, and two
''' Object-typed values with the defaults "S" and "Y". It also holds three lists: two of
''' StoreReturnDetMEDDTO detail lines and one of its own type, so a master can carry other masters.
''' All the lists start as Nothing and must be assigned before items are added. No property derives
''' one value from another, so totals, document numbers and year fields stay as callers set them.
''' </summary>
Public NotInheritable Class StoreReturnMedMasterDTO
    Inherits DTO

    Private _OuCode As String
    Public Property OuCode() As String
        Get
            Return _OuCode
        End Get
        Set(ByVal value As String)
            _OuCode = value
        End Set
    End Property


    Private _RetBy As String
    Public Property RetBy() As String
        Get
            Return _RetBy
        End Get
        Set(ByVal value As String)
            _RetBy = value
        End Set
    End Property


    Private _DoCode As String
    Public Property DoCode() As String
        Get
            Return _DoCode
        End Get
        Set(ByVal value As String)
            _DoCode = value
        End Set
    End Property


    Private _RecBy As String
    Public Property RecBy() As String
        Get
            Return _RecBy
        End Get
        Set(ByVal value As String)
            _RecBy = value
        End Set
    End Property

    ''' <summary>
    ''' A Decimal total that is not summed from the detail lists. With two lines of Amount 10 and 5,
    ''' it stays 0 unless a caller assigns 15.
    ''' </summary>
    Private _Amounttot As Decimal
    Public Property Amounttot() As Decimal
        Get
            Return _Amounttot
        End Get
        Set(ByVal value As Decimal)
            _Amounttot = value
        End Set
    End Property

    Private _SmcSlno As String
    Public Property SmcSlno() As String
        Get
            Return _SmcSlno
        End Get
        Set(ByVal value As String)
            _SmcSlno = value
        End Set
    End Property

    Private _SmNo As String
    Public Property SmNo() As String
        Get
            Return _SmNo
        End Get
        Set(ByVal value As String)
            _SmNo = value
        End Set
    End Property

    ''' <summary>
    ''' SmcFinYr and finyear further down are separate strings. Setting one leaves the other
    ''' unchanged.
    ''' </summary>
    Private _SmcFinYr As String
    Public Property SmcFinYr() As String
        Get
            Return _SmcFinYr
        End Get
        Set(ByVal value As String)
            _SmcFinYr = value
        End Set
    End Property

    ''' <summary>
    ''' Typed as Object with a String default, so a new instance reads "S". Reading it as text needs
    ''' a cast or conversion, and a non-string value can be assigned without error.
    ''' </summary>
    Private _SmcType As Object = "S"
    Public Property SmcType() As Object
        Get
            Return _SmcType
        End Get
        Set(ByVal value As Object)
            _SmcType = value
        End Set
    End Property

    ''' <summary>
    ''' The same Object typing as SmcType, with "Y" as the starting value.
    ''' </summary>
    Private _SmcMark As Object = "Y"
    Public Property SmcMark() As Object
        Get
            Return _SmcMark
        End Get
        Set(ByVal value As Object)
            _SmcMark = value
        End Set
    End Property

    Private _OucType As String
    Public Property OucType() As String
        Get
            Return _OucType
        End Get
        Set(ByVal value As String)
            _OucType = value
        End Set
    End Property

    Private _StCode As String
    Public Property StCode() As String
        Get
            Return _StCode
        End Get
        Set(ByVal value As String)
            _StCode = value
        End Set
    End Property

    Private _DocNo As String
    Public Property DocNo() As String
        Get
            Return _DocNo
        End Get
        Set(ByVal value As String)
            _DocNo = value
        End Set
    End Property

    ''' <summary>
    ''' Kept as text, so any date parsing or formatting is up to the caller.
    ''' </summary>
    Private _DocDt As String
    Public Property DocDt() As String
        Get
            Return _DocDt
        End Get
        Set(ByVal value As String)
            _DocDt = value
        End Set
    End Property

    Private _refnum As String
    Public Property refnum() As String
        Get
            Return _refnum
        End Get
        Set(ByVal value As String)
            _refnum = value
        End Set
    End Property

    ''' <summary>
    ''' A String total kept apart from the Decimal Amounttot; neither property updates the other.
    ''' </summary>
    Private _Totamount As String
    Public Property Totamount() As String
        Get
            Return _Totamount
        End Get
        Set(ByVal value As String)
            _Totamount = value
        End Set
    End Property

    Private _finyear As String
    Public Property finyear() As String
        Get
            Return _finyear
        End Get
        Set(ByVal value As String)
            _finyear = value
        End Set
    End Property
    ''' <summary>
    ''' Shares a name with OucStock on the detail lines but is never copied to or from them.
    ''' </summary>
    Private _ouc_stock As String
    Public Property ouc_stock() As String
        Get
            Return _ouc_stock
        End Get
        Set(ByVal value As String)
            _ouc_stock = value
        End Set
    End Property

    ''' <summary>
    ''' StoreRetDetl and StoreRetDetMed have the same element type but are independent. An item
    ''' added to one does not appear in the other, and both start as Nothing.
    ''' </summary>
    Private _StoreRetDetl As List(Of StoreReturnDetMEDDTO)
    Public Property StoreRetDetl() As List(Of StoreReturnDetMEDDTO)
        Get
            Return _StoreRetDetl
        End Get
        Set(ByVal value As List(Of StoreReturnDetMEDDTO))
            _StoreRetDetl = value
        End Set
    End Property

    Private _StoreRetDetMed As List(Of StoreReturnDetMEDDTO)
    Public Property StoreRetDetMed() As List(Of StoreReturnDetMEDDTO)
        Get
            Return _StoreRetDetMed
        End Get
        Set(ByVal value As List(Of StoreReturnDetMEDDTO))
            _StoreRetDetMed = value
        End Set
    End Property

    ''' <summary>
    ''' A list of the enclosing type, so masters can nest. It starts as Nothing like the other
    ''' lists.
    ''' </summary>
    Private _StoremstDetMed As List(Of StoreReturnMedMasterDTO)
    Public Property StoremstDetMed() As List(Of StoreReturnMedMasterDTO)
        Get
            Return _StoremstDetMed
        End Get
        Set(ByVal value As List(Of StoreReturnMedMasterDTO))
            _StoremstDetMed = value
        End Set
    End Property
End Class
