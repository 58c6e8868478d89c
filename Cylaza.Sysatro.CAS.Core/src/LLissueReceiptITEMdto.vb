''' <summary>
''' Describes one item row of LLissueReceiptDto, and its field-backed properties just store and
''' return values. IssuedQty and ReceivedQty both start at 0, and their explicit initialisers match
''' the Double default. ItemSerialNo, ItemListOrderSerial and SlNo also read 0 until set. ItemCode,
''' MhCode and ItemRemarks stay Nothing. DamageMark and IsApproved are Chars that start as "N"c, and
''' ApprovedBy starts as "". A newly created row therefore holds "N" in both flags and an empty
''' string in ApprovedBy instead of Nothing.
''' </summary>
Public NotInheritable Class LLissueReceiptITEMdto
    Public Property ItemCode() As String
        Get
            Return _ItemCode
        End Get
        Set(ByVal value As String)
            _ItemCode = value
        End Set
    End Property
    Private _ItemCode As String

    Public Property IssuedQty() As Double
        Get
            Return _IssuedQty
        End Get
        Set(ByVal value As Double)
            _IssuedQty = value
        End Set
    End Property
    Private _IssuedQty As Double = 0

    Public Property ReceivedQty() As Double = 0

    Public Property ItemSerialNo() As Double
        Get
            Return _ItemSerialNo
        End Get
        Set(ByVal value As Double)
            _ItemSerialNo = value
        End Set
    End Property
    Private _ItemSerialNo As Double

    Public Property ItemListOrderSerial() As Double
        Get
            Return _ItemListOrderSerial
        End Get
        Set(ByVal value As Double)
            _ItemListOrderSerial = value
        End Set
    End Property
    Private _ItemListOrderSerial As Double

    Public Property MhCode() As String
        Get
            Return _MhCode
        End Get
        Set(ByVal value As String)
            _MhCode = value
        End Set
    End Property
    Private _MhCode As String

    Public Property ItemRemarks() As String
        Get
            Return _ItemRemarks
        End Get
        Set(ByVal value As String)
            _ItemRemarks = value
        End Set
    End Property
    Private _ItemRemarks As String

    Public Property DamageMark() As Char = "N"c
    Public Property IsApproved() As Char = "N"c
    Public Property ApprovedBy() As String = ""
    Public Property SlNo() As Double
End Class
