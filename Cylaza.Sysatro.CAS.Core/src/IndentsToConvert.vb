''' <summary>
''' Groups one supplier's order header, made up of amount, delivery and despatch text, payment,
''' remark, and expiry and expected dates, with the list of IndentConversionDetailsDTO lines that
''' belong to it. All members are plain read/write properties with no logic, so Amount is not
''' derived from the detail lines and callers must keep the two consistent themselves.
''' </summary>
Public NotInheritable Class IndentsToConvert
    Inherits DTO

    Public Sub New()
        MyBase.New()
    End Sub
    Private _Supplier As String = ""  ' SU_MANSUPCODE
    ''' <summary>
    ''' Amount and Payment are Double and start at 0.
    ''' </summary>
    Private _Amount As Double = 0
    Private _Delivery As String = ""
    Private _Payment As Double = 0
    Private _Remark As String = ""
    Private _Despatch As String = ""
    ''' <summary>
    ''' Both dates have no initializer and hold DateTime.MinValue until assigned.
    ''' </summary>
    Private _ExpiryDate As DateTime
    Private _ExpectedDate As DateTime
    ''' <summary>
    ''' Starts as Nothing, so a caller must assign a list before adding lines; the property hands
    ''' back this same list instance, so changes made through the getter alter this object's
    ''' contents.
    ''' </summary>
    Private _DetailsList As List(Of IndentConversionDetailsDTO)

    Public Property Supplier() As String
        Get
            Return _Supplier
        End Get
        Set(ByVal Value As String)
            _Supplier = Value
        End Set
    End Property

    Public Property Amount() As double
        Get
            Return _Amount
        End Get
        Set(ByVal Value As double)
            _Amount = Value
        End Set
    End Property

    Public Property Delivery() As String
        Get
            Return _Delivery
        End Get
        Set(ByVal Value As String)
            _Delivery = Value
        End Set
    End Property

    Public Property Payment() As double
        Get
            Return _Payment
        End Get
        Set(ByVal Value As double)
            _Payment = Value
        End Set
    End Property
    Public Property Remark() As String
        Get
            Return _Remark
        End Get
        Set(ByVal Value As String)
            _Remark = Value
        End Set
    End Property

    Public Property Despatch() As String
        Get
            Return _Despatch
        End Get
        Set(ByVal Value As String)
            _Despatch = Value
        End Set
    End Property

    Public Property ExpiryDate() As DateTime
        Get
            Return _ExpiryDate
        End Get
        Set(ByVal Value As DateTime)
            _ExpiryDate = Value
        End Set
    End Property
        
    Public Property ExpectedDate() As DateTime
        Get
            Return _ExpectedDate
        End Get
        Set(ByVal Value As DateTime)
            _ExpectedDate = Value
        End Set
    End Property

    Public Property DetailsList() As List(Of IndentConversionDetailsDTO)
    Get
       Return _DetailsList
    End Get
    Set(ByVal Value As List(Of IndentConversionDetailsDTO))
       _DetailsList = Value
    End Set
End Property

End Class
