''' <summary>
''' Gathers the values for one record as get/set properties over private fields and extends DTO. It
''' is NotInheritable, so no subclass can add or override members. Each getter returns its field and
''' each setter overwrites it, with no computation, validation or cross-checking. Most String fields
''' start as "", but VisitSlNo, PatientNo, DoctorCode and VisitStatus have no initializer and start
''' as Nothing, and three flag-like strings start as "N". Properties can be set in any order.
''' </summary>
Public NotInheritable Class OpConsultDto
    Inherits DTO
    ''' <summary>
    ''' This field is a Long that defaults to 0 until set. The class neither generates nor checks
    ''' its value, so uniqueness and assignment are the caller's job.
    ''' </summary>
    Private _OpnKey As Long
    ''' <summary>
    ''' This field and the next two have no initializer, so on a new instance they read as Nothing
    ''' rather than the "" default most other String fields get. Calling a String method on them
    ''' before they are set raises a NullReferenceException.
    ''' </summary>
    Private _VisitSlNo As String
    Private _PatientNo As String
    Private _DoctorCode As String
    ''' <summary>
    ''' VisitDate, EntryDate, ConsultStartTime, ReviewDate and VisitDateTime each default to
    ''' DateTime.MinValue (1/1/0001 00:00:00). None of them is derived from another, so each must be
    ''' assigned separately.
    ''' </summary>
    Private _VisitDate As DateTime
    Private _EntryDate As DateTime
    ''' <summary>
    ''' Starting the free-text fields at "" lets a caller concatenate or measure them without a
    ''' Nothing check, as long as nothing later assigns Nothing.
    ''' </summary>
    Private _FoodEnvironOtherAllergies As String = ""
    Private _OtherPrescriptionAdvices As String = ""
    Private _MedicationHistory As String = ""
    Private _OtherDiagnosis As String = ""
    Private _NotesRadiology As String = ""
    Private _NotesTreatmentPlan As String = ""
    Private _NotesProcedureReport As String = ""
    Private _NotesAnaesthesia As String = ""
    Private _NotesObservation As String = ""
    Private _NotesHandouts As String = ""
    Private _InsuranceSlNo As String = ""
    ''' <summary>
    ''' Unlike DisposalTime further down, this start time is a real DateTime, so it keeps a full
    ''' date and time value rather than text.
    ''' </summary>
    Private _ConsultStartTime As DateTime
    Private _SpecialComments As String = ""
    Private _Priority As String = ""
    Private _DoctorsComment As String = ""
    Private _Complaints As String = ""
    Private _HistoryOfComplaints As String = ""
    Private _GeneralExam As String = ""
    Private _LocalExam As String = ""
    Private _PastMedicalHistory As String = ""
    ''' <summary>
    ''' ReviewDate is not tied to ReviewAfter or ReviewPeriod. For example, setting ReviewAfter to 7
    ''' leaves ReviewDate at whatever it already held, including DateTime.MinValue.
    ''' </summary>
    Private _ReviewDate As DateTime
    Private _TreatmentSurgeryOtherReports As String = ""
    Private _TreatmentSurgeryPlan As String = ""
    Private _TreatmentSurgeryProcedure As String = ""
    Private _TreatmentSurgeryObservationNotes As String = ""
    Private _TreatmentSurgeryHandout As String = ""
    Private _TreatmentSurgeryAnaesthesiaNotes As String = ""
    Private _Disposal As String = ""
    ''' <summary>
    ''' This field is kept as a String, not a DateTime, so whatever text is assigned is stored as-is
    ''' with no parsing or format check. Any conversion to a time value has to happen in the calling
    ''' code.
    ''' </summary>
    Private _DisposalTime As String = ""
    Private _DisposalRemarks As String = ""
    Private _OtherAllergy As String = ""
    Private _DoctorName As String = ""
    Private _UserName As String = ""
    ''' <summary>
    ''' DayAge, MonthAge and YearAge are three separate Integers starting at 0, and nothing converts
    ''' between them. For example, setting DayAge to 45 leaves MonthAge and YearAge at 0.
    ''' </summary>
    Private _DayAge As Integer
    Private _MonthAge As Integer
    Private _YearAge As Integer
    Private _Clinicalproblem As String = ""
    Private _DoctorSalutAlias As String = ""
    ''' <summary>
    ''' This field has no initializer, so it stays Nothing until assigned, unlike the "" default on
    ''' most neighbouring strings.
    ''' </summary>
    Private _VisitStatus As String
    ''' <summary>
    ''' The explicit False matches the Boolean default, so a new instance reports False here. This
    ''' is the only Boolean property in the class.
    ''' </summary>
    Private _IsReConsult As Boolean = False
    Private _MLC As String = ""
    Private _eAuthFileName As String = ""
    Private _eAuthID As String = ""
    ''' <summary>
    ''' SignAuthorized, HideSplComment and FollowUpVisit hold flag-like strings that start as "N".
    ''' The class does not restrict them to "N" or any other value, so "n", "Yes" or Nothing are
    ''' stored unchanged, and any comparison against "N" is case-sensitive unless the caller makes
    ''' it otherwise.
    ''' </summary>
    Private _SignAuthorized As String = "N"
    Private _HideSplComment As String = "N"
    Private _FollowUpVisit As String = "N"
    ''' <summary>
    ''' This field is an Integer starting at 0. It is stored apart from ReviewPeriod, so the class
    ''' never combines the two into a date.
    ''' </summary>
    Private _ReviewAfter As Integer
    Private _ReviewPeriod As String = ""
    Private _OtherInvgst As String = ""
    ''' <summary>
    ''' VisitDateTime is a separate field from VisitDate. Setting one leaves the other untouched, so
    ''' the two can disagree unless the caller keeps them aligned.
    ''' </summary>
    Private _VisitDateTime As DateTime
    Private _NarrativeDiagnosis As String = ""
    Private _MigratedData As String = ""
    Private _sInvgstDraft As String = ""
    Private _CvSlno As String = ""
    Private _TrSlno As String = ""

    ''' <summary>
    ''' The setter accepts any Long, including 0 and negative values, without a check.
    ''' </summary>
    Public Property OpnKey() As Long
        Get
            Return _OpnKey
        End Get
        Set(ByVal value As Long)
            _OpnKey = value
        End Set
    End Property
    ''' <summary>
    ''' The getter returns Nothing on a new instance because the backing field has no initializer.
    ''' </summary>
    Public Property VisitSlNo() As String
        Get
            Return _VisitSlNo
        End Get
        Set(ByVal value As String)
            _VisitSlNo = value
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
    Public Property DoctorCode() As String
        Get
            Return _DoctorCode
        End Get
        Set(ByVal value As String)
            _DoctorCode = value
        End Set
    End Property
    ''' <summary>
    ''' The property is typed Date over a DateTime field. These are the same type in Visual Basic,
    ''' so values pass through without conversion.
    ''' </summary>
    Public Property VisitDate() As Date
        Get
            Return _VisitDate
        End Get
        Set(ByVal value As Date)
            _VisitDate = value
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
    Public Property FoodEnvironOtherAllergies() As String
        Get
            Return _FoodEnvironOtherAllergies
        End Get
        Set(ByVal value As String)
            _FoodEnvironOtherAllergies = value
        End Set
    End Property
    Public Property OtherPrescriptionAdvices() As String
        Get
            Return _OtherPrescriptionAdvices
        End Get
        Set(ByVal value As String)
            _OtherPrescriptionAdvices = value
        End Set
    End Property
    Public Property MedicationHistory() As String
        Get
            Return _MedicationHistory
        End Get
        Set(ByVal value As String)
            _MedicationHistory = value
        End Set
    End Property
    Public Property OtherDiagnosis() As String
        Get
            Return _OtherDiagnosis
        End Get
        Set(ByVal value As String)
            _OtherDiagnosis = value
        End Set
    End Property
    Public Property NotesRadiology() As String
        Get
            Return _NotesRadiology
        End Get
        Set(ByVal value As String)
            _NotesRadiology = value
        End Set
    End Property
    Public Property NotesTreatmentPlan() As String
        Get
            Return _NotesTreatmentPlan
        End Get
        Set(ByVal value As String)
            _NotesTreatmentPlan = value
        End Set
    End Property
    Public Property NotesProcedureReport() As String
        Get
            Return _NotesProcedureReport
        End Get
        Set(ByVal value As String)
            _NotesProcedureReport = value
        End Set
    End Property

    Public Property NotesAnaesthesia() As String
        Get
            Return _NotesAnaesthesia
        End Get
        Set(ByVal value As String)
            _NotesAnaesthesia = value
        End Set
    End Property
    Public Property NotesObservation() As String
        Get
            Return _NotesObservation
        End Get
        Set(ByVal value As String)
            _NotesObservation = value
        End Set
    End Property
    Public Property NotesHandouts() As String
        Get
            Return _NotesHandouts
        End Get
        Set(ByVal value As String)
            _NotesHandouts = value
        End Set
    End Property
    Public Property InsuranceSlNo() As String
        Get
            Return _InsuranceSlNo
        End Get
        Set(ByVal value As String)
            _InsuranceSlNo = value
        End Set
    End Property
    ''' <summary>
    ''' The getter returns DateTime.MinValue until a start time is assigned.
    ''' </summary>
    Public Property ConsultStartTime() As Date
        Get
            Return _ConsultStartTime
        End Get
        Set(ByVal value As Date)
            _ConsultStartTime = value
        End Set
    End Property
    Public Property SpecialComments() As String
        Get
            Return _SpecialComments
        End Get
        Set(ByVal value As String)
            _SpecialComments = value
        End Set
    End Property
    Public Property Priority() As String
        Get
            Return _Priority
        End Get
        Set(ByVal value As String)
            _Priority = value
        End Set
    End Property
    Public Property DoctorsComment() As String
        Get
            Return _DoctorsComment
        End Get
        Set(ByVal value As String)
            _DoctorsComment = value
        End Set
    End Property
    Public Property Complaints() As String
        Get
            Return _Complaints
        End Get
        Set(ByVal value As String)
            _Complaints = value
        End Set
    End Property
    Public Property HistoryOfComplaints() As String
        Get
            Return _HistoryOfComplaints
        End Get
        Set(ByVal value As String)
            _HistoryOfComplaints = value
        End Set
    End Property
    Public Property GeneralExam() As String
        Get
            Return _GeneralExam
        End Get
        Set(ByVal value As String)
            _GeneralExam = value
        End Set
    End Property
    Public Property LocalExam() As String
        Get
            Return _LocalExam
        End Get
        Set(ByVal value As String)
            _LocalExam = value
        End Set
    End Property
    Public Property PastMedicalHistory() As String
        Get
            Return _PastMedicalHistory
        End Get
        Set(ByVal value As String)
            _PastMedicalHistory = value
        End Set
    End Property
    ''' <summary>
    ''' The getter returns DateTime.MinValue until a review date is assigned. It is not recalculated
    ''' from ReviewAfter or ReviewPeriod.
    ''' </summary>
    Public Property ReviewDate() As Date
        Get
            Return _ReviewDate
        End Get
        Set(ByVal value As Date)
            _ReviewDate = value
        End Set
    End Property
    Public Property TreatmentSurgeryOtherReports() As String
        Get
            Return _TreatmentSurgeryOtherReports
        End Get
        Set(ByVal value As String)
            _TreatmentSurgeryOtherReports = value
        End Set
    End Property
    Public Property TreatmentSurgeryPlan() As String
        Get
            Return _TreatmentSurgeryPlan
        End Get
        Set(ByVal value As String)
            _TreatmentSurgeryPlan = value
        End Set
    End Property
    Public Property TreatmentSurgeryProcedure() As String
        Get
            Return _TreatmentSurgeryProcedure
        End Get
        Set(ByVal value As String)
            _TreatmentSurgeryProcedure = value
        End Set
    End Property
    Public Property TreatmentSurgeryObservationNotes() As String
        Get
            Return _TreatmentSurgeryObservationNotes
        End Get
        Set(ByVal value As String)
            _TreatmentSurgeryObservationNotes = value
        End Set
    End Property
    Public Property TreatmentSurgeryHandout() As String
        Get
            Return _TreatmentSurgeryHandout
        End Get
        Set(ByVal value As String)
            _TreatmentSurgeryHandout = value
        End Set
    End Property
    Public Property TreatmentSurgeryAnaesthesiaNotes() As String
        Get
            Return _TreatmentSurgeryAnaesthesiaNotes
        End Get
        Set(ByVal value As String)
            _TreatmentSurgeryAnaesthesiaNotes = value
        End Set
    End Property
    Public Property Disposal() As String
        Get
            Return _Disposal
        End Get
        Set(ByVal value As String)
            _Disposal = value
        End Set
    End Property
    ''' <summary>
    ''' Any text is accepted here, including an empty string or a value that is not a time at all.
    ''' </summary>
    Public Property DisposalTime() As String
        Get
            Return _DisposalTime
        End Get
        Set(ByVal value As String)
            _DisposalTime = value
        End Set
    End Property
    Public Property DisposalRemarks() As String
        Get
            Return _DisposalRemarks
        End Get
        Set(ByVal value As String)
            _DisposalRemarks = value
        End Set
    End Property
    Public Property OtherAllergy() As String
        Get
            Return _OtherAllergy
        End Get
        Set(ByVal value As String)
            _OtherAllergy = value
        End Set
    End Property
    Public Property DoctorName() As String
        Get
            Return _DoctorName
        End Get
        Set(ByVal value As String)
            _DoctorName = value
        End Set
    End Property
    Public Property UserName() As String
        Get
            Return _UserName
        End Get
        Set(ByVal value As String)
            _UserName = value
        End Set
    End Property
    ''' <summary>
    ''' The setter allows negative numbers and any size, because no range check is made on any of
    ''' the three age properties.
    ''' </summary>
    Public Property DayAge() As Integer
        Get
            Return _DayAge
        End Get
        Set(ByVal value As Integer)
            _DayAge = value
        End Set
    End Property
    Public Property MonthAge() As Integer
        Get
            Return _MonthAge
        End Get
        Set(ByVal value As Integer)
            _MonthAge = value
        End Set
    End Property
    Public Property YearAge() As Integer
        Get
            Return _YearAge
        End Get
        Set(ByVal value As Integer)
            _YearAge = value
        End Set
    End Property

    Public Property Clinicalproblem() As String
        Get
            Return _Clinicalproblem
        End Get
        Set(ByVal value As String)
            _Clinicalproblem = value
        End Set
    End Property
    Public Property DoctorSalutAlias() As String
        Get
            Return _DoctorSalutAlias
        End Get
        Set(ByVal value As String)
            _DoctorSalutAlias = value
        End Set
    End Property

    ''' <summary>
    ''' Until it is set, this property returns Nothing, so callers comparing it with a string should
    ''' allow for Nothing.
    ''' </summary>
    Public Property VisitStatus() As String
        Get
            Return _VisitStatus
        End Get
        Set(ByVal value As String)
            _VisitStatus = value
        End Set
    End Property

    ''' <summary>
    ''' The property simply exposes the stored flag, and no other property sets or reads it.
    ''' </summary>
    Public Property IsReConsult() As Boolean
        Get
            Return _IsReConsult
        End Get
        Set(ByVal value As Boolean)
            _IsReConsult = value
        End Set
    End Property
    Public Property MLC() As String
        Get
            Return _MLC
        End Get
        Set(ByVal value As String)
            _MLC = value
        End Set
    End Property
    Public Property eAuthFileName() As String
        Get
            Return _eAuthFileName
        End Get
        Set(ByVal value As String)
            _eAuthFileName = value
        End Set
    End Property
    Public Property eAuthID() As String
        Get
            Return _eAuthID
        End Get
        Set(ByVal value As String)
            _eAuthID = value
        End Set
    End Property
    ''' <summary>
    ''' The getter returns "N" until a different string is assigned.
    ''' </summary>
    Public Property SignAuthorized() As String
        Get
            Return _SignAuthorized
        End Get
        Set(ByVal value As String)
            _SignAuthorized = value
        End Set
    End Property
    Public Property HideSplComment() As String
        Get
            Return _HideSplComment
        End Get
        Set(ByVal value As String)
            _HideSplComment = value
        End Set
    End Property
    Public Property FollowUpVisit() As String
        Get
            Return _FollowUpVisit
        End Get
        Set(ByVal value As String)
            _FollowUpVisit = value
        End Set
    End Property
    ''' <summary>
    ''' The property stores the count as given, with no link to the unit held in ReviewPeriod.
    ''' </summary>
    Public Property ReviewAfter() As Integer
        Get
            Return _ReviewAfter
        End Get
        Set(ByVal value As Integer)
            _ReviewAfter = value
        End Set
    End Property
    Public Property ReviewPeriod() As String
        Get
            Return _ReviewPeriod
        End Get
        Set(ByVal value As String)
            _ReviewPeriod = value
        End Set
    End Property

    Public Property OtherInvgst() As String
        Get
            Return _OtherInvgst
        End Get
        Set(ByVal value As String)
            _OtherInvgst = value
        End Set
    End Property
    ''' <summary>
    ''' This property is declared without parentheses and with no ByVal on the setter parameter. In
    ''' Visual Basic, both forms behave the same as the other properties, since ByVal is the
    ''' default.
    ''' </summary>
    Public Property VisitDateTime As DateTime
        Get
            Return _VisitDateTime
        End Get
        Set(value As DateTime)
            _VisitDateTime = value
        End Set
    End Property

    Public Property NarrativeDiagnosis() As String
        Get
            Return _NarrativeDiagnosis
        End Get
        Set(ByVal value As String)
            _NarrativeDiagnosis = value
        End Set
    End Property
    Public Property MigratedData() As String
        Get
            Return _MigratedData
        End Get
        Set(ByVal value As String)
            _MigratedData = value
        End Set
    End Property
    Public Property sInvgstDraft() As String
        Get
            Return _sInvgstDraft
        End Get
        Set(ByVal value As String)
            _sInvgstDraft = value
        End Set
    End Property
    Public Property CvSlno() As String
        Get
            Return _CvSlno
        End Get
        Set(ByVal value As String)
            _CvSlno = value
        End Set
    End Property
    ''' <summary>
    ''' This property uses the same shorter declaration form as VisitDateTime. Because the field is
    ''' initialized to "", it returns an empty string until set.
    ''' </summary>
    Public Property TrSlno As String
        Get
            Return _TrSlno
        End Get
        Set(value As String)
            _TrSlno = value
        End Set
    End Property
End Class
