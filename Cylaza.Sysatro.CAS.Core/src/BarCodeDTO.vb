''' <summary>
''' Holds one record's values as public read-write properties, each over its own private field, with
''' no validation or cross-field logic; a getter returns whatever was last assigned. Properties
''' declared without an access modifier are Public in a class, so callers can read and write every
''' one.
''' </summary>
Public Class BarCodeDTO
    ''' <summary>
    ''' Starts at 0, so an instance whose PDN_BARCODE was never set reports 0 rather than failing.
    ''' </summary>
    Private _PDN_BARCODE As Integer = 0
    Property PDN_BARCODE() As Integer
        Get
            Return Me._PDN_BARCODE
        End Get
        Set(ByVal value As Integer)
            Me._PDN_BARCODE = value
        End Set
    End Property
    ''' <summary>
    ''' Unlike OutletCode, the strings ItemCode, ITC_DOCNO, ITC_SLNO and Usercode have no
    ''' initializer and stay Nothing until assigned, so check for Nothing before calling string
    ''' methods on them.
    ''' </summary>
    Private _ItemCode As String
    Property ItemCode() As String
        Get
            Return Me._ItemCode
        End Get
        Set(ByVal value As String)
            Me._ItemCode = value
        End Set
    End Property
    Private _ITC_DOCTYPE As Char
    Property ITC_DOCTYPE() As Char
        Get
            Return Me._ITC_DOCTYPE
        End Get
        Set(ByVal value As Char)
            Me._ITC_DOCTYPE = value
        End Set
    End Property
    Private _ITC_DOCNO As String
    Property ITC_DOCNO() As String
        Get
            Return Me._ITC_DOCNO
        End Get
        Set(ByVal value As String)
            Me._ITC_DOCNO = value
        End Set
    End Property
    Private _ITC_SLNO As String
    Property ITC_SLNO() As String
        Get
            Return Me._ITC_SLNO
        End Get
        Set(ByVal value As String)
            Me._ITC_SLNO = value
        End Set
    End Property
    Private _Usercode As String
    Property Usercode() As String
        Get
            Return Me._Usercode
        End Get
        Set(ByVal value As String)
            Me._Usercode = value
        End Set
    End Property
    ''' <summary>
    ''' Nothing for a Date is Date.MinValue, which EditDate returns until a value is set.
    ''' </summary>
    Private _EditDate As Date = Nothing
    Property EditDate() As Date
        Get
            Return Me._EditDate
        End Get
        Set(ByVal value As Date)
            Me._EditDate = value
        End Set
    End Property
    Private _IT_TYPE As Char = ""
    Property IT_TYPE() As Char
        Get
            Return Me._IT_TYPE
        End Get
        Set(ByVal value As Char)
            Me._IT_TYPE = value
        End Set
    End Property
    Private _OutletCode As String = ""
    Property OutletCode() As String
        Get
            Return Me._OutletCode
        End Get
        Set(ByVal value As String)
            Me._OutletCode = value
        End Set
    End Property

End Class
