''' <summary>
''' Carries one display entry as a sealed DTO subclass. It holds a serial number, print and display
''' statuses, a sort order, a unique id, a weighting, a code, and transaction, menu and type names.
''' Every property is pass-through. Every string starts as Nothing because none has an initializer,
''' and the Integer fields start at 0.
''' </summary>
Public NotInheritable Class SummaryOrderDisplaydto
    Inherits DTO
    Private _slno As Integer
    Public Property slno() As Integer
        Get
            Return _slno
        End Get
        Set(ByVal value As Integer)
            _slno = value
        End Set
    End Property

    ''' <summary>
    ''' PrintStatus and DisplayStatus are free-form strings; no allowed set of values is defined
    ''' here.
    ''' </summary>
    Private _PrintStatus As String
    Public Property PrintStatus() As String
        Get
            Return _PrintStatus
        End Get
        Set(ByVal value As String)
            _PrintStatus = value
        End Set
    End Property

    Private _DisplayStatus As String
    Public Property DisplayStatus() As String
        Get
            Return _DisplayStatus
        End Get
        Set(ByVal value As String)
            _DisplayStatus = value
        End Set
    End Property
    ''' <summary>
    ''' The sort order is a String, so ordering by it compares text: "10" comes before "9" unless
    ''' callers convert it to a number first.
    ''' </summary>
    Private _SortOrder As String
    Public Property SortOrder() As String
        Get
            Return _SortOrder
        End Get
        Set(ByVal value As String)
            _SortOrder = value
        End Set
    End Property

    ''' <summary>
    ''' Uniqueness is not enforced here; two instances may carry the same UniqueID.
    ''' </summary>
    Private _UniqueID As String
    Public Property UniqueID() As String
        Get
            Return _UniqueID
        End Get
        Set(ByVal value As String)
            _UniqueID = value
        End Set
    End Property
    ''' <summary>
    ''' An Integer weighting that starts at 0 and is separate from SortOrder; nothing here combines
    ''' the two.
    ''' </summary>
    Private _Weightage As Integer
    Public Property Weightage() As Integer
        Get
            Return _Weightage
        End Get
        Set(ByVal value As Integer)
            _Weightage = value
        End Set
    End Property

    Private _DpCode As String
    Public Property DpCode() As String
        Get
            Return _DpCode
        End Get
        Set(ByVal value As String)
            _DpCode = value
        End Set
    End Property
    Private _TransactionName As String
    Public Property TransactionName() As String
        Get
            Return _TransactionName
        End Get
        Set(ByVal value As String)
            _TransactionName = value
        End Set
    End Property

    Private _MenuName As String
    Public Property MenuName() As String
        Get
            Return _MenuName
        End Get
        Set(ByVal value As String)
            _MenuName = value
        End Set
    End Property

    Private _TranStype As String
    Public Property TranStype() As String
        Get
            Return _TranStype
        End Get
        Set(ByVal value As String)
            _TranStype = value
        End Set
    End Property

    Private _EdnType As String
    Public Property EdnType() As String
        Get
            Return _EdnType
        End Get
        Set(ByVal value As String)
            _EdnType = value
        End Set
    End Property


End Class
