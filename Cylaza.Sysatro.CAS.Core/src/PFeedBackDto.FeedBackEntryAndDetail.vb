''' <summary>
''' Carries one feedback record in PFeedBackDto and its per-option answers in PFeedBackDetlDto,
''' linked only through the FeedBackList property, which holds a list of detail objects. Every
''' property is a plain field accessor with no validation. Any rule between fields is therefore left
''' to the code that fills these objects, such as which status flags may be true together, or that a
''' detail's FeedBackSlNo matches its parent's. Unset numbers read 0, flags False, dates
''' Date.MinValue and strings Nothing, except listitems, which starts as an empty string.
''' FeedBackList starts as Nothing, so a list must be assigned before adding to it.
''' </summary>
Public NotInheritable Class PFeedBackDto
    Inherits DTO
    ''' <summary>
    ''' The detail rows and PFGroupRemarksDto each carry their own FeedBackSlNo, and nothing here
    ''' keeps those copies in step with this value when it changes.
    ''' </summary>
    Private _FeedBackSlNo As Long
    Private _FeedBackType As String
    Private _PatientNo As String
    Private _IPNo As String
    ''' <summary>
    ''' The Date fields here are value types, so a record that never received an admission,
    ''' discharge or consulting date reports Date.MinValue rather than Nothing. Code that must tell
    ''' "not set" apart has to compare against that value.
    ''' </summary>
    Private _AdmissionDate As Date
    Private _DischargeDate As Date
    Private _ConsultingDate As Date
    Private _FeedBackFormSlNo As Long
    Private _FeedBackFormName As String
    Private _FeedBackFormShortName As String
    Private _EditDate As Date
    ''' <summary>
    ''' The four status flags are independent Booleans. Nothing here stops, for example,
    ''' ClosedStatus and CancelledStatus from both being True, so the meaning of a combination
    ''' depends entirely on whoever sets them.
    ''' </summary>
    Private _PendingStatus As Boolean
    Private _VerifyStatus As Boolean
    Private _ClosedStatus As Boolean
    Private _CancelledStatus As Boolean
    Private _AssignedEmployee As String
    ''' <summary>
    ''' Stored as a Double with no range check, so whatever is assigned, including a negative value
    ''' or NaN, is returned unchanged.
    ''' </summary>
    Private _PSI As Double
    Private _Comments As String
    Private _EntryDate As Date
    Private _EntryUser As String
    Private _HoCode As String
    ''' <summary>
    ''' ClosedDate/ClosedUser and CancelledDate/CancelledUser are assigned separately from
    ''' ClosedStatus and CancelledStatus. Reading a date while its flag is False gives whatever was
    ''' last assigned, or Date.MinValue if nothing was.
    ''' </summary>
    Private _ClosedDate As Date
    Private _ClosedUser As String
    Private _CancelledDate As Date
    Private _CancelledUser As String
    ''' <summary>
    ''' VisitSlNo is a String while FeedBackSlNo and FeedBackFormSlNo are Long, so a visit number
    ''' keeps any leading zeros or non-digit characters exactly as supplied.
    ''' </summary>
    Private _VisitSlNo As String
    Private _DoctorCode As String
    ''' <summary>
    ''' The four File fields describe one attachment together, but each is set on its own, so a
    ''' FileName can exist with an unset FileDate of Date.MinValue.
    ''' </summary>
    Private _FileName As String
    Private _FileDate As Date
    Private _FileUpLoadUser As String
    Private _FileRemarks As String
    ''' <summary>
    ''' Initialized to an empty string, unlike every other String field here. A new object therefore
    ''' returns "" from listitems, and string calls on it don't throw, until a caller assigns
    ''' Nothing.
    ''' </summary>
    Private _listitems As String = ""
    ''' <summary>
    ''' Left as Nothing until assigned. The getter and setter pass the list reference straight
    ''' through, so items added via FeedBackList change the list this object holds, and any other
    ''' holder of that same list sees the change.
    ''' </summary>
    Private _FeedBackList As List(Of PFeedBackDetlDto)


    Public Property FeedBackSlNo() As Long
        Get
            Return _FeedBackSlNo
        End Get
        Set(ByVal value As Long)
            _FeedBackSlNo = value
        End Set
    End Property

    Public Property FeedBackType() As String
        Get
            Return _FeedBackType
        End Get
        Set(ByVal value As String)
            _FeedBackType = value
        End Set
    End Property
    Public Property PatientNo() As String
        Get
            Return _PatientNo
        End Get
        Set(ByVal value As String)
            _PatientNo = value
        End Set
    End Property

    Public Property IPNo() As String
        Get
            Return _IPNo
        End Get
        Set(ByVal value As String)
            _IPNo = value
        End Set
    End Property

    Public Property AdmissionDate() As Date
        Get
            Return _AdmissionDate
        End Get
        Set(ByVal value As Date)
            _AdmissionDate = value
        End Set
    End Property

    Public Property DischargeDate() As Date
        Get
            Return _DischargeDate
        End Get
        Set(ByVal value As Date)
            _DischargeDate = value
        End Set
    End Property

    Public Property ConsultingDate() As Date
        Get
            Return _ConsultingDate
        End Get
        Set(ByVal value As Date)
            _ConsultingDate = value
        End Set
    End Property

    Public Property FeedBackFormSlNo() As Long
        Get
            Return _FeedBackFormSlNo
        End Get
        Set(ByVal value As Long)
            _FeedBackFormSlNo = value
        End Set
    End Property

    Public Property FeedBackFormName() As String
        Get
            Return _FeedBackFormName
        End Get
        Set(ByVal value As String)
            _FeedBackFormName = value
        End Set
    End Property

    Public Property FeedBackFormShortName() As String
        Get
            Return _FeedBackFormShortName
        End Get
        Set(ByVal value As String)
            _FeedBackFormShortName = value
        End Set
    End Property

    Public Property EditDate() As Date
        Get
            Return _EditDate
        End Get
        Set(ByVal value As Date)
            _EditDate = value
        End Set
    End Property


    Public Property PendingStatus() As Boolean
        Get
            Return _PendingStatus
        End Get
        Set(ByVal value As Boolean)
            _PendingStatus = value
        End Set
    End Property


    Public Property VerifyStatus() As Boolean
        Get
            Return _VerifyStatus
        End Get
        Set(ByVal value As Boolean)
            _VerifyStatus = value
        End Set
    End Property

    Public Property ClosedStatus() As Boolean
        Get
            Return _ClosedStatus
        End Get
        Set(ByVal value As Boolean)
            _ClosedStatus = value
        End Set
    End Property

    Public Property CancelledStatus() As Boolean
        Get
            Return _CancelledStatus
        End Get
        Set(ByVal value As Boolean)
            _CancelledStatus = value
        End Set
    End Property


    Public Property AssignedEmployee() As String
        Get
            Return _AssignedEmployee
        End Get
        Set(ByVal value As String)
            _AssignedEmployee = value
        End Set
    End Property

    Public Property PSI() As Double
        Get
            Return _PSI
        End Get
        Set(ByVal value As Double)
            _PSI = value
        End Set
    End Property
    Public Property Comments() As String
        Get
            Return _Comments
        End Get
        Set(ByVal value As String)
            _Comments = value
        End Set
    End Property

    Public Property EntryDate() As Date
        Get
            Return _EntryDate
        End Get
        Set(ByVal value As Date)
            _EntryDate = value

        End Set
    End Property

    Public Property EntryUser() As String
        Get
            Return _EntryUser
        End Get
        Set(ByVal value As String)
            _EntryUser = value
        End Set
    End Property

    Public Property HoCode() As String
        Get
            Return _HoCode
        End Get
        Set(ByVal value As String)
            _HoCode = value
        End Set
    End Property

    Public Property ClosedDate() As Date
        Get
            Return _ClosedDate
        End Get
        Set(ByVal value As Date)
            _ClosedDate = value
        End Set
    End Property

    Public Property ClosedUser() As String
        Get
            Return _ClosedUser
        End Get
        Set(ByVal value As String)
            _ClosedUser = value
        End Set
    End Property

    Public Property CancelledDate() As Date
        Get
            Return _CancelledDate
        End Get
        Set(ByVal value As Date)
            _CancelledDate = value
        End Set
    End Property

    Public Property CancelledUser() As String
        Get
            Return _CancelledUser
        End Get
        Set(ByVal value As String)
            _CancelledUser = value
        End Set
    End Property

    Public Property VisitSlNo() As String
        Get
            Return _VisitSlNo
        End Get
        Set(ByVal value As String)
            _VisitSlNo = value
        End Set
    End Property
    Public Property DoctorCode() As String
        Get
            Return _DoctorCode
        End Get
        Set(ByVal value As String)
            _DoctorCode = value
        End Set
    End Property
    Public Property FileName() As String
        Get
            Return _FileName
        End Get
        Set(ByVal value As String)
            _FileName = value
        End Set
    End Property

    Public Property FileDate() As Date
        Get
            Return _FileDate
        End Get
        Set(ByVal value As Date)
            _FileDate = value
        End Set
    End Property

    Public Property FileUpLoadUser() As String
        Get
            Return _FileUpLoadUser
        End Get
        Set(ByVal value As String)
            _FileUpLoadUser = value
        End Set
    End Property

    Public Property FileRemarks() As String
        Get
            Return _FileRemarks
        End Get
        Set(ByVal value As String)
            _FileRemarks = value
        End Set
    End Property
    Public Property listitems As String
        Get
            Return _listitems
        End Get
        Set(ByVal value As String)
            _listitems = value
        End Set
    End Property

    Public Property FeedBackList() As List(Of PFeedBackDetlDto)
        Get
            Return Me._FeedBackList
        End Get
        Set(ByVal value As List(Of PFeedBackDetlDto))
            Me._FeedBackList = value
        End Set
    End Property


End Class

''' <summary>
''' One answer line of a feedback record: the option answered, its AnswerValue and remarks, plus
''' action-tracking fields. GroupId and SubGroupId are plain Longs, and nothing here links GroupId
''' to the one on PFGroupRemarksDto.
''' </summary>
Public NotInheritable Class PFeedBackDetlDto
    Inherits DTO

    ''' <summary>
    ''' No uniqueness or ordering is enforced on FeedBackOrder. A List(Of PFeedBackDetlDto) keeps
    ''' items in insertion order, not by this value, so callers must sort explicitly if order
    ''' matters.
    ''' </summary>
    Private _FeedBackOrder As Long
    Private _FeedBackSlNo As Long
    Private _OptionSlNo As Long
    Private _OptionName As String
    Private _OptionShortName As String
    ''' <summary>
    ''' AnswerValue has no range check, and 0 is both its default and a storable answer, so an unset
    ''' answer cannot be told apart from an answer of 0.
    ''' </summary>
    Private _AnswerValue As Long
    Private _Remarks As String
    Private _Action As String
    ''' <summary>
    ''' This flag belongs to the detail line alone; setting the parent's CancelledStatus does not
    ''' touch any detail's flag.
    ''' </summary>
    Private _CancelledStatus As Boolean
    Private _GroupId As Long
    Private _SubGroupId As Long
    ''' <summary>
    ''' Action, ActionReq, ActionStatus, ActionedDate and ActionedUser are each set independently.
    ''' ActionStatus can be False while ActionedDate holds a real date, or True while it is still
    ''' Date.MinValue.
    ''' </summary>
    Private _ActionedDate As Date
    Private _ActionedUser As String
    Private _ActionStatus As Boolean
    Private _ActionReq As String

    Public Property FeedBackOrder() As Long
        Get
            Return _FeedBackOrder
        End Get
        Set(ByVal value As Long)
            _FeedBackOrder = value
        End Set
    End Property

    Public Property FeedBackSlNo() As Long
        Get
            Return _FeedBackSlNo
        End Get
        Set(ByVal value As Long)
            _FeedBackSlNo = value
        End Set
    End Property

    Public Property OptionSlNo() As Long
        Get
            Return _OptionSlNo
        End Get
        Set(ByVal value As Long)
            _OptionSlNo = value
        End Set
    End Property

    Public Property OptionName() As String
        Get
            Return _OptionName
        End Get
        Set(ByVal value As String)
            _OptionName = value
        End Set
    End Property

    Public Property OptionShortName() As String
        Get
            Return _OptionShortName
        End Get
        Set(ByVal value As String)
            _OptionShortName = value
        End Set
    End Property

    Public Property AnswerValue() As Long
        Get
            Return _AnswerValue
        End Get
        Set(ByVal value As Long)
            _AnswerValue = value
        End Set
    End Property

    Public Property Remarks() As String
        Get
            Return _Remarks
        End Get
        Set(ByVal value As String)
            _Remarks = value
        End Set
    End Property
    Public Property Action() As String
        Get
            Return _Action
        End Get
        Set(ByVal value As String)
            _Action = value
        End Set
    End Property

    Public Property CancelledStatus() As Boolean
        Get
            Return _CancelledStatus
        End Get
        Set(ByVal value As Boolean)
            _CancelledStatus = value
        End Set
    End Property


    Public Property GroupId() As Long
        Get
            Return _GroupId
        End Get
        Set(ByVal value As Long)
            _GroupId = value
        End Set
    End Property
    Public Property SubGroupId() As Long
        Get
            Return _SubGroupId
        End Get
        Set(ByVal value As Long)
            _SubGroupId = value
        End Set
    End Property

    Public Property ActionedDate() As Date
        Get
            Return _ActionedDate
        End Get
        Set(ByVal value As Date)
            _ActionedDate = value
        End Set
    End Property

    Public Property ActionedUser() As String
        Get
            Return _ActionedUser
        End Get
        Set(ByVal value As String)
            _ActionedUser = value
        End Set
    End Property

    Public Property ActionStatus() As Boolean
        Get
            Return _ActionStatus
        End Get
        Set(ByVal value As Boolean)
            _ActionStatus = value
        End Set
    End Property

    Public Property ActionReq() As String
        Get
            Return _ActionReq
        End Get
        Set(ByVal value As String)
            _ActionReq = value
        End Set
    End Property
End Class
