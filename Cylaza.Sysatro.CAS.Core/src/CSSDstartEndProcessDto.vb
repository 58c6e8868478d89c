''' <summary>
''' Carries one process run for a machine: timing values, user fields, a header serial, an
''' appointment number, a mix of numeric and text readings, sterilizationbatch with expirydate, and
''' an ItemList of CSSDstartEndProcessDtoDetails lines. Each detail line carries its own serialDtl
''' beside item, quantity and batch. Nothing here ties serialDtl to the header's serialHdr, so a
''' caller assigns both. CSSDSterilizedKits is a separate item-and-batch pair that no other class in
''' this file references, and none of the classes checks ordering rules such as EndTime following
''' StartTime.
''' </summary>
Public NotInheritable Class CSSDstartEndProcessDto
    ''' <summary>
    ''' Unlike most string fields in these DTOs, _MachineCode, _ProcessedBy and _User have no
    ''' initializer. They read as Nothing until set, so string calls on them need a null check.
    ''' </summary>
    Private _MachineCode As String
    Public Property MachineCode() As String
        Set(ByVal value As String)
            _MachineCode = value
        End Set
        Get
            Return _MachineCode
        End Get
    End Property

    ''' <summary>
    ''' StartTime, EndTime and RealStartTime are separate values with no rule between them, and an
    ''' unset one reads as DateTime.MinValue.
    ''' </summary>
    Private _StartTime As DateTime
    Public Property StartTime() As DateTime
        Set(ByVal value As DateTime)
            _StartTime = value
        End Set
        Get
            Return _StartTime
        End Get
    End Property

    Private _EndTime As DateTime
    Public Property EndTime() As DateTime
        Set(ByVal value As DateTime)
            _EndTime = value
        End Set
        Get
            Return _EndTime
        End Get
    End Property
    Private _ProcessedBy As String
    Public Property ProcessedBy() As String
        Set(ByVal value As String)
            _ProcessedBy = value
        End Set
        Get
            Return _ProcessedBy
        End Get
    End Property

    Private _User As String
    Public Property User() As String
        Set(ByVal value As String)
            _User = value
        End Set
        Get
            Return _User
        End Get
    End Property


    Private _serialHdr As Integer
    Public Property serialHdr() As Integer
        Set(ByVal value As Integer)
            _serialHdr = value
        End Set
        Get
            Return _serialHdr
        End Get
    End Property


    ''' <summary>
    ''' This is a Long that starts at 0 when unset, so a caller cannot tell a real zero from no
    ''' value.
    ''' </summary>
    Private _AppointMentNo As Long = 0
    Public Property AppointMentNo() As Long
        Set(ByVal value As Long)
            _AppointMentNo = value
        End Set
        Get
            Return _AppointMentNo
        End Get
    End Property


    Private _prevaccum As Double = 0
    Public Property prevaccum() As Double
        Set(ByVal value As Double)
            _prevaccum = value
        End Set
        Get
            Return _prevaccum
        End Get
    End Property


    Private _lastvaccum As Double = 0
    Public Property lastvaccum() As Double
        Set(ByVal value As Double)
            _lastvaccum = value
        End Set
        Get
            Return _lastvaccum
        End Get
    End Property


    ''' <summary>
    ''' pressure is a String while the neighbouring readings are Doubles, so it carries whatever
    ''' text a caller supplies and is not parsed or range-checked here.
    ''' </summary>
    Private _pressure As String = ""
    Public Property pressure() As String
        Set(ByVal value As String)
            _pressure = value
        End Set
        Get
            Return _pressure
        End Get
    End Property


    Private _exuast As Double = 0
    Public Property exuast() As Double
        Set(ByVal value As Double)
            _exuast = value
        End Set
        Get
            Return _exuast
        End Get
    End Property


    Private _Strtemp As Double = 0
    Public Property Strtemp() As Double
        Set(ByVal value As Double)
            _Strtemp = value
        End Set
        Get
            Return _Strtemp
        End Get
    End Property


    Private _Strtime As Double = 0
    Public Property Strtime() As Double
        Set(ByVal value As Double)
            _Strtime = value
        End Set
        Get
            Return _Strtime
        End Get
    End Property


    Private _humidity As Double = 0
    Public Property humidity() As Double
        Set(ByVal value As Double)
            _humidity = value
        End Set
        Get
            Return _humidity
        End Get
    End Property


    Private _sterilizationbatch As String = ""
    Public Property sterilizationbatch() As String
        Set(ByVal value As String)
            _sterilizationbatch = value
        End Set
        Get
            Return _sterilizationbatch
        End Get
    End Property


    ''' <summary>
    ''' Assigning Nothing to a DateTime stores its default, DateTime.MinValue, not a null. This
    ''' initializer therefore behaves the same as leaving it out, and an unset expiry has to be
    ''' detected by comparing against DateTime.MinValue.
    ''' </summary>
    Private _expirydate As DateTime = Nothing
    Public Property expirydate() As DateTime
        Set(ByVal value As DateTime)
            _expirydate = value
        End Set
        Get
            Return _expirydate
        End Get
    End Property


    Private _RealStartTime As DateTime = Nothing
    Public Property RealStartTime() As DateTime
        Set(ByVal value As DateTime)
            _RealStartTime = value
        End Set
        Get
            Return _RealStartTime
        End Get
    End Property


    ''' <summary>
    ''' Like the other ItemList fields, this is Nothing until assigned, so fill it before iterating
    ''' over it or adding detail lines.
    ''' </summary>
    Private _ItemList As List(Of CSSDstartEndProcessDtoDetails)
    Public Property ItemList() As List(Of CSSDstartEndProcessDtoDetails)
        Set(ByVal value As List(Of CSSDstartEndProcessDtoDetails))
            _ItemList = value
        End Set
        Get
            Return _ItemList
        End Get
    End Property


End Class


Public NotInheritable Class CSSDstartEndProcessDtoDetails
    Private _serialDtl As Integer
    Public Property serialDtl() As Integer
        Set(ByVal value As Integer)
            _serialDtl = value
        End Set
        Get
            Return _serialDtl
        End Get
    End Property

    Private _Item As String
    Public Property Item() As String
        Set(ByVal value As String)
            _Item = value
        End Set
        Get
            Return _Item
        End Get
    End Property

    ''' <summary>
    ''' This Double has no initializer, so a new line starts at 0, while _Item and _Batch start as
    ''' Nothing.
    ''' </summary>
    Private _Quantity As Double
    Public Property Quantity() As Double
        Set(ByVal value As Double)
            _Quantity = value
        End Set
        Get
            Return _Quantity
        End Get
    End Property
    Private _Batch As String
    Public Property Batch() As String
        Set(ByVal value As String)
            _Batch = value
        End Set
        Get
            Return _Batch
        End Get
    End Property
End Class

''' <summary>
''' Holds only an item and batch pair, both Nothing until set, and it has no reference to
''' CSSDstartEndProcessDto.
''' </summary>
Public NotInheritable Class CSSDSterilizedKits
    Private _Item As String
    Public Property Item() As String
        Set(ByVal value As String)
            _Item = value
        End Set
        Get
            Return _Item
        End Get
    End Property
    Private _Batch As String
    Public Property Batch() As String
        Set(ByVal value As String)
            _Batch = value
        End Set
        Get
            Return _Batch
        End Get
    End Property
End Class
