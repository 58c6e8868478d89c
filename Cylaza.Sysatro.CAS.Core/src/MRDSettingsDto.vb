''' <summary>
''' Groups fourteen read-write settings: eight Booleans, four Integers and two strings. Each is
''' exposed through a property that only stores and returns its field. Because nothing is computed
''' or checked, a new instance has every flag off, every number zero and both strings empty, and
''' each setting keeps that default until a caller assigns it.
''' </summary>
Public Class MRDSettingsDto
    ''' <summary>
    ''' The Boolean fields are explicitly set to False, which is also the language default, so every
    ''' flag starts off.
    ''' </summary>
    Private _AutoChartout As Boolean = False
    ''' <summary>
    ''' MRDBlock and MRDView have no initializer, but as Integers they still start at 0. Neither is
    ''' range-checked, so any Integer, negative included, is stored as given.
    ''' </summary>
    Private _MRDBlock As Integer
    Private _MRDView As Integer
    ''' <summary>
    ''' AnalysisPath is kept as a plain string; nothing here checks that it is a valid or existing
    ''' path.
    ''' </summary>
    Private _AnalysisPath As String = ""
    Private _chartApprovalRights As Boolean = False
    Private _ServiceNumberRights As Boolean = False
    Private _MrdNoRights As Boolean = False
    ''' <summary>
    ''' ChartListCount accepts any Integer, including zero or a negative value, and starts at 0.
    ''' </summary>
    Private _ChartListCount As Integer = 0
    ''' <summary>
    ''' AutoRefreshCheck and AutoRefreshValue are separate fields. Turning the check on does not
    ''' give the value a non-zero default, so with the check set to True and no value assigned,
    ''' AutoRefreshValue still reads 0.
    ''' </summary>
    Private _AutoRefreshCheck As Boolean = False
    Private _AutoRefreshValue As Integer = 0
    Private _LastVisitWiseRights As Boolean = False
    Private _DirectChartIssueOnly As Boolean = False
    ''' <summary>
    ''' OpVisitCounter is stored as a string with an empty default, not as a number, so no
    ''' arithmetic or increment happens here.
    ''' </summary>
    Private _OpVisitCounter As String = ""
    Private _LastEMRConsultation As Boolean = False

    Public Property AutoChartout() As Boolean
        Get
            Return _AutoChartout
        End Get
        Set(ByVal value As Boolean)
            _AutoChartout = value
        End Set
    End Property

    Public Property MRDBlock() As Integer
        Get
            Return _MRDBlock
        End Get
        Set(ByVal value As Integer)
            _MRDBlock = value
        End Set
    End Property
    Public Property MRDView() As Integer
        Get
            Return _MRDView
        End Get
        Set(ByVal value As Integer)
            _MRDView = value
        End Set
    End Property
    Public Property AnalysisPath() As String
        Get
            Return _AnalysisPath
        End Get
        Set(ByVal value As String)
            _AnalysisPath = value
        End Set
    End Property
    Public Property chartApprovalRights() As Boolean
        Get
            Return _chartApprovalRights
        End Get
        Set(value As Boolean)
            _chartApprovalRights = value
        End Set
    End Property

    Public Property ServiceNumberRights() As Boolean
        Get
            Return _ServiceNumberRights
        End Get
        Set(value As Boolean)
            _ServiceNumberRights = value
        End Set
    End Property
    Public Property MrdNoRights() As Boolean
        Get
            Return _MrdNoRights
        End Get
        Set(value As Boolean)
            _MrdNoRights = value
        End Set
    End Property
    Public Property ChartListCount() As Integer
        Get
            Return _ChartListCount
        End Get
        Set(value As Integer)
            _ChartListCount = value
        End Set
    End Property
    Public Property AutoRefreshCheck() As Boolean
        Get
            Return _AutoRefreshCheck
        End Get
        Set(value As Boolean)
            _AutoRefreshCheck = value
        End Set
    End Property
    Public Property AutoRefreshValue() As Integer
        Get
            Return _AutoRefreshValue
        End Get
        Set(value As Integer)
            _AutoRefreshValue = value
        End Set
    End Property
    Public Property LastVisitWiseRights() As Boolean
        Get
            Return _LastVisitWiseRights
        End Get
        Set(value As Boolean)
            _LastVisitWiseRights = value
        End Set
    End Property
    Public Property DirectChartIssueOnly() As Boolean
        Get
            Return _DirectChartIssueOnly
        End Get
        Set(value As Boolean)
            _DirectChartIssueOnly = value
        End Set
    End Property
    Public Property OpVisitCounter() As String
        Get
            Return _OpVisitCounter
        End Get
        Set(value As String)
            _OpVisitCounter = value
        End Set
    End Property
    Public Property LastEMRConsultation() As Boolean
        Get
            Return _LastEMRConsultation
        End Get
        Set(ByVal value As Boolean)
            _LastEMRConsultation = value
        End Set
    End Property


End Class
