''' <summary>
''' Carries one investigation line item with its codes, rate, status strings, request dates and
''' extra code fields, together with two child collections, a PathologyDTO list and a RadChecklist
''' list. The class is NotInheritable, so it cannot be subclassed, and every property is a plain
''' field accessor with no validation or cross-field logic. Fields start in different states: some
''' strings as Nothing, others as "", sInsured as "N", each Date or DateTime at MinValue, and both
''' lists empty. The nested InvestigationType enum supplies the values for InvestType, and several
''' of its names share one number.
''' </summary>
Public NotInheritable Class InvestigationDto
    Inherits DTO
    ''' <summary>
    ''' ProcedureCode and the other strings declared without an initialiser start as Nothing, unlike
    ''' DoctorCode, DocRateEdited and the fields from PECode to ExternalLabCode, which start as ""
    ''' (sInsured as "N").
    ''' </summary>
    Private _ProcedureCode As String
    Public Property ProcedureCode() As String
        Get
            Return _ProcedureCode
        End Get
        Set(ByVal value As String)
            _ProcedureCode = value
        End Set
    End Property
    Private _ProcedureName As String
    Public Property ProcedureName() As String
        Get
            Return _ProcedureName
        End Get
        Set(ByVal value As String)
            _ProcedureName = value
        End Set
    End Property
    Private _OutletCode As String
    Public Property OutletCode() As String
        Get
            Return _OutletCode
        End Get
        Set(ByVal value As String)
            _OutletCode = value
        End Set
    End Property
    ''' <summary>
    ''' Quantity starts at 0 and takes any Integer, negatives included, and it is not tied to Rate,
    ''' so any total has to be computed by the caller.
    ''' </summary>
    Private _Quantity As Integer
    Public Property Quantity() As Integer
        Get
            Return _Quantity
        End Get
        Set(ByVal value As Integer)
            _Quantity = value
        End Set
    End Property
    Private _Tooth As String
    Public Property Tooth() As String
        Get
            Return _Tooth
        End Get
        Set(ByVal value As String)
            _Tooth = value
        End Set
    End Property
    Private _Rate As Double
    Public Property Rate() As Double
        Get
            Return _Rate
        End Get
        Set(ByVal value As Double)
            _Rate = value
        End Set
    End Property
    Private _Remarks As String
    Public Property Remarks() As String
        Get
            Return _Remarks
        End Get
        Set(ByVal value As String)
            _Remarks = value
        End Set
    End Property
    ''' <summary>
    ''' ApprovalRequired, ItemEditted and Removed are independent flags that start False; setting
    ''' Removed only marks the item and does not take it out of any list that holds it.
    ''' </summary>
    Private _ApprovalRequired As Boolean
    Public Property ApprovalRequired() As Boolean
        Get
            Return _ApprovalRequired
        End Get
        Set(ByVal value As Boolean)
            _ApprovalRequired = value
        End Set
    End Property
    Private _ItemEditted As Boolean
    Public Property ItemEditted() As Boolean
        Get
            Return _ItemEditted
        End Get
        Set(ByVal value As Boolean)
            _ItemEditted = value
        End Set
    End Property
    Private _Removed As Boolean
    Public Property Removed() As Boolean
        Get
            Return _Removed
        End Get
        Set(ByVal value As Boolean)
            _Removed = value
        End Set
    End Property
    ''' <summary>
    ''' An enum field defaults to 0, so a new InvestigationDto has InvestType equal to All, not None
    ''' (which is -1), until a caller sets it.
    ''' </summary>
    Private _InvestType As InvestigationType
    Public Property InvestType() As InvestigationType
        Get
            Return _InvestType
        End Get
        Set(ByVal value As InvestigationType)
            _InvestType = value
        End Set
    End Property
    ''' <summary>
    ''' ItemSlno starts at 0, and nothing here keeps it unique across the items in a list.
    ''' </summary>
    Private _ItemSlno As Integer
    Public Property ItemSlno() As Integer
        Get
            Return _ItemSlno
        End Get
        Set(ByVal value As Integer)
            _ItemSlno = value
        End Set
    End Property
    ''' <summary>
    ''' FutureReqDate, Requesteddate, PrevFutureDate, FromDate, ToDate and Orderdate are value types
    ''' that read as MinValue when unset, so a missing date cannot be told apart from a stored
    ''' MinValue.
    ''' </summary>
    Private _FutureReqDate As DateTime
    Public Property FutureReqDate() As DateTime
        Get
            Return _FutureReqDate
        End Get
        Set(ByVal value As DateTime)
            _FutureReqDate = value
        End Set
    End Property
    Private _MHCode As String
    Public Property MHCode() As String
        Get
            Return _MHCode
        End Get
        Set(ByVal value As String)
            _MHCode = value
        End Set
    End Property
    Private _Requesteddate As DateTime
    Public Property Requesteddate() As DateTime
        Get
            Return _Requesteddate
        End Get
        Set(ByVal value As DateTime)
            _Requesteddate = value
        End Set
    End Property
    Private _PRSlno As String
    Public Property PRSlno() As String
        Get
            Return _PRSlno
        End Get
        Set(ByVal value As String)
            _PRSlno = value
        End Set
    End Property
    ''' <summary>
    ''' BilledStatus, SchemeStatus and ApprovalStatus are free strings that start as Nothing, and no
    ''' set of allowed values is enforced here.
    ''' </summary>
    Private _BilledStatus As String
    Public Property BilledStatus() As String
        Get
            Return _BilledStatus
        End Get
        Set(ByVal value As String)
            _BilledStatus = value
        End Set
    End Property
    Private _SchemeStatus As String
    Public Property SchemeStatus() As String
        Get
            Return _SchemeStatus
        End Get
        Set(ByVal value As String)
            _SchemeStatus = value
        End Set
    End Property
    Private _ApprovalStatus As String
    Public Property ApprovalStatus() As String
        Get
            Return _ApprovalStatus
        End Get
        Set(ByVal value As String)
            _ApprovalStatus = value
        End Set
    End Property
    ''' <summary>
    ''' Initialised to an empty list, so a new instance can Add to it without a Nothing check; the
    ''' setter stores the reference it is given, so the caller and this object share one list, and
    ''' assigning Nothing makes later reads return Nothing.
    ''' </summary>
    Private _lstPathology As New List(Of PathologyDTO)
    Public Property lstPathology() As List(Of PathologyDTO)
        Get
            Return _lstPathology
        End Get
        Set(ByVal value As List(Of PathologyDTO))
            _lstPathology = value
        End Set
    End Property
    Private _AppReqrequest As String
    Public Property AppReqrequest() As String
        Get
            Return _AppReqrequest
        End Get
        Set(ByVal value As String)
            _AppReqrequest = value
        End Set
    End Property

    Private _CallFrom As String
    Public Property CallFrom() As String
        Get
            Return _CallFrom
        End Get
        Set(ByVal value As String)
            _CallFrom = value
        End Set
    End Property

    ''' <summary>
    ''' Starts as "" rather than Nothing, so string operations on a new instance's DoctorCode need
    ''' no Nothing check.
    ''' </summary>
    Private _DoctorCode As String = ""
    Public Property DoctorCode() As String
        Get
            Return _DoctorCode
        End Get
        Set(ByVal value As String)
            _DoctorCode = value
        End Set
    End Property

    Private _ConsultType As String
    Public Property ConsultType() As String
        Get
            Return _ConsultType
        End Get
        Set(ByVal value As String)
            _ConsultType = value
        End Set
    End Property

    Private _FromDate As Date
    Public Property FromDate() As Date
        Get
            Return _FromDate
        End Get
        Set(ByVal value As Date)
            _FromDate = value
        End Set
    End Property

    Private _ToDate As Date
    Public Property ToDate() As Date
        Get
            Return _ToDate
        End Get
        Set(ByVal value As Date)
            _ToDate = value
        End Set
    End Property

    ''' <summary>
    ''' ChkIncludeFavProce is a flag starting False, and the FutureReq string below is not kept in
    ''' step with FutureReqDate or PrevFutureDate by this class.
    ''' </summary>
    Private _ChkIncludeFavProce As Boolean
    Public Property ChkIncludeFavProce() As Boolean
        Get
            Return _ChkIncludeFavProce
        End Get
        Set(ByVal value As Boolean)
            _ChkIncludeFavProce = value
        End Set
    End Property

    Private _FutureReq As String
    Public Property FutureReq() As String
        Get
            Return _FutureReq
        End Get
        Set(ByVal value As String)
            _FutureReq = value
        End Set
    End Property

    Private _PrevFutureDate As Date
    Public Property PrevFutureDate() As Date
        Get
            Return _PrevFutureDate
        End Get
        Set(ByVal value As Date)
            _PrevFutureDate = value
        End Set
    End Property

    Private _ProcdPriority As String
    Public Property ProcdPriority() As String
        Get
            Return _ProcdPriority
        End Get
        Set(ByVal value As String)
            _ProcdPriority = value
        End Set
    End Property
    Private _Orderdate As DateTime
    Public Property Orderdate() As DateTime
        Get
            Return _Orderdate
        End Get
        Set(ByVal value As DateTime)
            _Orderdate = value
        End Set
    End Property

    Private _DocRateEdited As String = ""
    Public Property DocRateEdited() As String
        Get
            Return _DocRateEdited
        End Get
        Set(ByVal value As String)
            _DocRateEdited = value
        End Set
    End Property

    ''' <summary>
    ''' DocRateEditRights is a Boolean and DocRateEdited is a separate string starting as "";
    ''' setting one never changes the other.
    ''' </summary>
    Private _DocRateEditRights As Boolean
    Public Property DocRateEditRights() As Boolean
        Get
            Return _DocRateEditRights
        End Get
        Set(ByVal value As Boolean)
            _DocRateEditRights = value
        End Set
    End Property

    ''' <summary>
    ''' From here to ExternalLabCode every string starts as "" except sInsured, and the G and D
    ''' prefixed groups are plain independent values with no shared logic.
    ''' </summary>
    Private _PECode As String = ""
    Public Property PECode() As String
        Get
            Return _PECode
        End Get
        Set(ByVal value As String)
            _PECode = value
        End Set
    End Property

    Private _POCode As String = ""
    Public Property POCode() As String
        Get
            Return _POCode
        End Get
        Set(ByVal value As String)
            _POCode = value
        End Set
    End Property

    Private _lb_CODE As String = ""
    Public Property lb_CODE() As String
        Get
            Return _lb_CODE
        End Get
        Set(ByVal value As String)
            _lb_CODE = value
        End Set
    End Property
    Private _GPrSlNO As String = ""
    Public Property GPrSlNO() As String
        Get
            Return _GPrSlNO
        End Get
        Set(ByVal value As String)
            _GPrSlNO = value
        End Set
    End Property
    Private _GIncSlNo As String = ""
    Public Property GIncSlNo() As String
        Get
            Return _GIncSlNo
        End Get
        Set(ByVal value As String)
            _GIncSlNo = value
        End Set
    End Property
    Private _GPrcCode As String = ""
    Public Property GPrcCode() As String
        Get
            Return _GPrcCode
        End Get
        Set(ByVal value As String)
            _GPrcCode = value
        End Set
    End Property
    Private _GInstrns As String = ""
    Public Property GInstrns() As String
        Get
            Return _GInstrns
        End Get
        Set(ByVal value As String)
            _GInstrns = value
        End Set
    End Property
    Private _GPecDesc As String = ""
    Public Property GPecDesc() As String
        Get
            Return _GPecDesc
        End Get
        Set(ByVal value As String)
            _GPecDesc = value
        End Set
    End Property
    Private _GDirection As String = ""
    Public Property GDirection() As String
        Get
            Return _GDirection
        End Get
        Set(ByVal value As String)
            _GDirection = value
        End Set
    End Property
    Private _GInsSlno As String = ""
    Public Property GInsSlno() As String
        Get
            Return _GInsSlno
        End Get
        Set(ByVal value As String)
            _GInsSlno = value
        End Set
    End Property
    Private _GClinicalInfo As String = ""
    Public Property GClinicalInfo() As String
        Get
            Return _GClinicalInfo
        End Get
        Set(ByVal value As String)
            _GClinicalInfo = value
        End Set
    End Property

    Private _DPoSlno As String = ""
    Public Property DPoSlno() As String
        Get
            Return _DPoSlno
        End Get
        Set(ByVal value As String)
            _DPoSlno = value
        End Set
    End Property

    Private _DTooth As String = ""
    Public Property DTooth() As String
        Get
            Return _DTooth
        End Get
        Set(ByVal value As String)
            _DTooth = value
        End Set
    End Property

    Private _DToothSlno As String = ""
    Public Property DToothSlno() As String
        Get
            Return _DToothSlno
        End Get
        Set(ByVal value As String)
            _DToothSlno = value
        End Set
    End Property

    ''' <summary>
    ''' DDETCOORDS is held as a single string, and no format is parsed or checked here.
    ''' </summary>
    Private _DDETCOORDS As String = ""
    Public Property DDETCOORDS() As String
        Get
            Return _DDETCOORDS
        End Get
        Set(ByVal value As String)
            _DDETCOORDS = value
        End Set
    End Property

    Private _DSurface As String = ""
    Public Property DSurface() As String
        Get
            Return _DSurface
        End Get
        Set(ByVal value As String)
            _DSurface = value
        End Set
    End Property

    Private _DPocPdCode As String = ""
    Public Property DPocPdCode() As String
        Get
            Return _DPocPdCode
        End Get
        Set(ByVal value As String)
            _DPocPdCode = value
        End Set
    End Property
    ''' <summary>
    ''' A new instance reads "N" until set, and any other string, including "", is accepted.
    ''' </summary>
    Private _sInsured As String = "N"
    Public Property sInsured() As String
        Get
            Return _sInsured
        End Get
        Set(ByVal value As String)
            _sInsured = value
        End Set
    End Property

    Private _ExternalLabCode As String = ""
    Public Property ExternalLabCode() As String
        Get
            Return _ExternalLabCode
        End Get
        Set(ByVal value As String)
            _ExternalLabCode = value
        End Set
    End Property

    ''' <summary>
    ''' Starts as an empty list, and like lstPathology its setter shares the caller's list rather
    ''' than copying it.
    ''' </summary>
    Private _RadChecklist As New List(Of RadChecklist)
    Public Property RadChecklist() As List(Of RadChecklist)
        Get
            Return _RadChecklist
        End Get
        Set(ByVal value As List(Of RadChecklist))
            _RadChecklist = value
        End Set
    End Property
    ''' <summary>
    ''' Values are explicit, so the stored Integer stays the same whatever the order of members; All
    ''' is 0, which is also the value an unset InvestigationType field holds.
    ''' </summary>
    Public Enum InvestigationType As Integer
        Laboratory = 1
        Radiology = 2
        InvestigativeProcedure = 3
        TreatmentProcedure = 4
        All = 0
        ''' <summary>
        ''' Template is 7, so 5 and 6 have no name, yet a cast such as CType(5, InvestigationType)
        ''' still succeeds and yields a value that matches no member.
        ''' </summary>
        Template = 7
        ' Names the data and domain layers use for the same values; None ([Nothing]) is no type.
        Lab = Laboratory
        ''' <summary>
        ''' Radio and the aliases below take their target's number, so Radio = Radiology is True and
        ''' Procedure equals 3; when two names share a number, ToString may give either one, so code
        ''' should compare values, not names.
        ''' </summary>
        Radio = Radiology
        Procedure = InvestigativeProcedure
        Treatment = TreatmentProcedure
        ''' <summary>
        ''' None is -1 and [Nothing] takes the same -1; the brackets escape the keyword, so
        ''' InvestigationType.Nothing is -1, while assigning the literal Nothing to an
        ''' InvestigationType gives 0, which is All.
        ''' </summary>
        None = -1
        [Nothing] = None
    End Enum
End Class
