' Holds the values one barcode-printing record carries: item, barcode, batch, document and print
' codes, three timestamps, a copy count, three prices and a supplier code. The constructor gives
' every field a non-null starting value. Each property then reads or writes its field directly,
' with no check or computed value. Because the strings begin as empty strings rather than Nothing,
' code reading a fresh instance can call string methods on them without a null test.
#Region "Namespaces"
#End Region

Public Class BarcodePrintingItems : Inherits DTO
#Region "Fields..."

    Private _ItemCode As String
    Private _Barcode As String
    Private _Batch As String
    Private _DocType As String
    Private _PrintCode As String
    Private _ExpiryDate As DateTime
    Private _ReceivedDate As DateTime
    Private _GeneratedTime As DateTime
    Private _NoOfCopies As Integer
    ''' <summary>
    ''' The prices are Double, so a value such as 0.1 is stored as the nearest binary fraction, and
    ''' converting a Decimal price from another DTO into these fields can drop exact decimal digits.
    ''' </summary>
    Private _MRP As Double
    Private _OrgMRP As Double
    Private _PurchaseRate As Double
    Private _SupplierCode As String
#End Region
    Public Sub New()        
        _ItemCode = ""
        _Barcode = ""
        _Batch = ""
        _DocType = ""
        _PrintCode = ""
        ' New DateTime yields DateTime.MinValue, so an unset date compares earlier than any real
        ' date, and a check for a missing date must compare against DateTime.MinValue because a
        ' DateTime can never be null.
        _ExpiryDate = New DateTime
        _ReceivedDate = New DateTime
        _GeneratedTime = New DateTime
        ' Nothing converted to Integer or Double is 0, so NoOfCopies and the three prices start at
        ' 0, and a caller that never sets NoOfCopies reads 0 back.
        _NoOfCopies = Nothing
        _MRP = Nothing
        _OrgMRP = Nothing
        _PurchaseRate = Nothing
        _SupplierCode = ""
    End Sub
#Region "Properties"
    ''' <summary>
    ''' Comment for BarcodePrinting ItemCode
    ''' </summary>
    ''' 
    Public Property ItemCode() As String
        Get
            Return _ItemCode
        End Get
        Set(ByVal value As String)
            _ItemCode = value
        End Set
    End Property
    ''' <summary>
    ''' Comment for BarcodePrinting Barcode
    ''' </summary>
    ''' 
    Public Property Barcode() As String
        Get
            Return _Barcode
        End Get
        Set(ByVal value As String)
            _Barcode = value
        End Set
    End Property
    ''' <summary>
    ''' Comment for BarcodePrinting Batch
    ''' </summary>
    ''' 
    Public Property Batch() As String
        Get
            Return _Batch
        End Get
        Set(ByVal value As String)
            _Batch = value
        End Set
    End Property
    ''' <summary>
    ''' Comment for BarcodePrinting DocType
    ''' </summary>
    ''' 
    Public Property DocType() As String
        Get
            Return _DocType
        End Get
        Set(ByVal value As String)
            _DocType = value
        End Set
    End Property
    ''' <summary>
    ''' Comment for BarcodePrinting PrintCode
    ''' </summary>
    ''' 
    Public Property PrintCode() As String
        Get
            Return _PrintCode
        End Get
        Set(ByVal value As String)
            _PrintCode = value
        End Set
    End Property
    ''' <summary>
    ''' Comment for BarcodePrinting ExpiryDate
    ''' </summary>
    ''' 
    Public Property ExpiryDate() As DateTime
        Get
            Return _ExpiryDate
        End Get
        Set(ByVal value As DateTime)
            _ExpiryDate = value
        End Set
    End Property
    ''' <summary>
    ''' Comment for BarcodePrinting ReceivedDate
    ''' </summary>
    ''' 
    Public Property ReceivedDate() As DateTime
        Get
            Return _ReceivedDate
        End Get
        Set(ByVal value As DateTime)
            _ReceivedDate = value
        End Set
    End Property
    ''' <summary>
    ''' Comment for BarcodePrinting GeneratedTime
    ''' </summary>
    ''' 
    Public Property GeneratedTime() As DateTime
        Get
            Return _GeneratedTime
        End Get
        Set(ByVal value As DateTime)
            _GeneratedTime = value
        End Set
    End Property
    ''' <summary>
    ''' Comment for BarcodePrinting NoOfCopies
    ''' </summary>
    ''' 
    Public Property NoOfCopies() As Integer
        Get
            Return _NoOfCopies
        End Get
        Set(ByVal value As Integer)
            ' The setter accepts any Integer, including zero or negative counts; no range is
            ' enforced here.
            _NoOfCopies = value
        End Set
    End Property
    ''' <summary>
    ''' Comment for BarcodePrinting MRP
    ''' </summary>
    ''' 
    Public Property MRP() As Double
        Get
            Return _MRP
        End Get
        Set(ByVal value As Double)
            _MRP = value
        End Set
    End Property
    ''' <summary>
    ''' Comment for BarcodePrinting OrgMRP
    ''' </summary>
    ''' 
    Public Property OrgMRP() As Double
        Get
            Return _OrgMRP
        End Get
        Set(ByVal value As Double)
            _OrgMRP = value
        End Set
    End Property
    ''' <summary>
    ''' Comment for BarcodePrinting PurchaseRate
    ''' </summary>
    ''' 
    Public Property PurchaseRate() As Double
        Get
            Return _PurchaseRate
        End Get
        Set(ByVal value As Double)
            _PurchaseRate = value
        End Set
    End Property
    ''' <summary>
    ''' Comment for BarcodePrinting SupplierCode
    ''' </summary>
    ''' 
    Public Property SupplierCode() As String
        Get
            Return _SupplierCode
        End Get
        Set(ByVal value As String)
            ' As with every setter in this class, SupplierCode takes the value as given, so
            ' assigning Nothing here undoes the empty-string default set by the constructor.
            _SupplierCode = value
        End Set
    End Property
#End Region
End Class
