''' <summary>
''' Carries one entry's values as plain get/set properties over private fields, inheriting from DTO.
''' No member validates, parses or derives anything. Most values are held as strings, including
''' counts such as CathDays and AntibioDays, and dates are held as DateTime. Unassigned strings read
''' as Nothing, unassigned dates as DateTime.MinValue, and PageMode starts at 0, so callers must
''' tell unset values apart from real ones. Related fields, such as a date range and its day count,
''' agree only if the caller sets them together.
''' </summary>
Public Class UTIEntryDTO : Inherits DTO
    ''' <summary>
    ''' These code fields are plain strings, and no setter trims, pads or checks them, so later
    ''' comparisons see exactly what was assigned.
    ''' </summary>
    Private _UTSlNo As String
    Private _Ptno As String
    Private _Ipno As String
    Private _Docode As String
    Private _Mhcode As String
    Private _Uscode As String
    Private _Diagnosis As String
    Private _BriefHistory As String
    ''' <summary>
    ''' Date fields are value types, so one that was never assigned reads as DateTime.MinValue
    ''' rather than Nothing, and a check for an unset date must compare against that value.
    ''' </summary>
    Private _AdmissionDate As DateTime
    Private _DeviceInsDate As DateTime
    Private _EventDate As DateTime
    ''' <summary>
    ''' Held as text and not computed from DeviceInsDate or EventDate. For example, setting those
    ''' two dates a few days apart still leaves CathDays as Nothing until it is assigned.
    ''' </summary>
    Private _CathDays As String
    Private _EventTypes As String
    Private _PatTransfer As String
    ''' <summary>
    ''' The Pat* and Lab* fields are free strings that are restricted to no set of values, so
    ''' Nothing, an empty string and any other text are all accepted.
    ''' </summary>
    Private _PatBelowFever As String
    Private _PatBelowHypothermia As String
    Private _PatBelowApnea As String
    Private _PatBelowBradycardia As String
    Private _PatBelowVomit As String
    Private _PatBelowDysuria As String
    Private _PatAnyFever As String
    Private _PatAnyUrgency As String
    Private _PatAnyFrequency As String
    Private _PatAnyDysuria As String
    Private _PatAnySuprapubic As String
    Private _PatAnyVertebral As String
    Private _PatAnyPain As String
    Private _LabBloodCulture As String
    Private _LabPositive As String
    Private _LabMicro As String
    Private _LabOnePositive As String
    ''' <summary>
    ''' Not stamped automatically, so it stays DateTime.MinValue unless the caller sets it.
    ''' </summary>
    Private _EntryDate As DateTime
    ''' <summary>
    ''' TLCValue and DMValue are held as strings, so any numeric use means the reader must parse
    ''' them and handle text that is not a number.
    ''' </summary>
    Private _TLCValue As String
    Private _UrineRE As String
    Private _UrineCS As String
    Private _BloodCS As String
    Private _DMValue As String
    Private _AnyOther As String
    Private _ReCatheter As String
    Private _PrevHistory As String
    Private _ProlongStay As String
    Private _AntibioName As String
    ''' <summary>
    ''' AntibioStart and AntibioStop are independent. No code here requires Stop to be on or after
    ''' Start, or fills AntibioDays from them; for example, Start and Stop set three days apart
    ''' still leave AntibioDays as Nothing.
    ''' </summary>
    Private _AntibioStart As DateTime
    Private _AntibioStop As DateTime
    Private _AntibioDays As String
    Private _PatOutcome As String
    ''' <summary>
    ''' Initialised to 0, so a new instance reads 0 before assignment; any other Integer, including
    ''' a negative one, is accepted.
    ''' </summary>
    Private _PageMode As Integer = 0
    ''' <summary>
    ''' A separate string with no link to PageMode. Changing one leaves the other as it was, and
    ''' this one starts as Nothing.
    ''' </summary>
    Private _NewPageMode As String

#Region "Properties"
    Public Property UTSlNo() As String
        Get
            Return _UTSlNo
        End Get
        Set(ByVal value As String)
            _UTSlNo = value
        End Set
    End Property

    Public Property Ptno() As String
        Get
            Return _Ptno
        End Get
        Set(ByVal value As String)
            _Ptno = value
        End Set
    End Property

    Public Property Ipno() As String
        Get
            Return _Ipno
        End Get
        Set(ByVal value As String)
            _Ipno = value
        End Set
    End Property

    Public Property Docode() As String
        Get
            Return _Docode
        End Get
        Set(ByVal value As String)
            _Docode = value
        End Set
    End Property

    Public Property Mhcode() As String
        Get
            Return _Mhcode
        End Get
        Set(ByVal value As String)
            _Mhcode = value
        End Set
    End Property

    Public Property Uscode() As String
        Get
            Return _Uscode
        End Get
        Set(ByVal value As String)
            _Uscode = value
        End Set
    End Property

    Public Property Diagnosis() As String
        Get
            Return _Diagnosis
        End Get
        Set(ByVal value As String)
            _Diagnosis = value
        End Set
    End Property

    Public Property BriefHistory() As String
        Get
            Return _BriefHistory
        End Get
        Set(ByVal value As String)
            _BriefHistory = value
        End Set
    End Property
    ''' <summary>
    ''' AdmissionDate, DeviceInsDate and EventDate are stored without ordering checks, so an event
    ''' dated before admission is accepted as given.
    ''' </summary>
    Public Property AdmissionDate() As DateTime
        Get
            Return _AdmissionDate
        End Get
        Set(ByVal value As DateTime)
            _AdmissionDate = value
        End Set
    End Property

    Public Property DeviceInsDate() As DateTime
        Get
            Return _DeviceInsDate
        End Get
        Set(ByVal value As DateTime)
            _DeviceInsDate = value
        End Set
    End Property

    Public Property EventDate() As DateTime
        Get
            Return _EventDate
        End Get
        Set(ByVal value As DateTime)
            _EventDate = value
        End Set
    End Property

    Public Property CathDays() As String
        Get
            Return _CathDays
        End Get
        Set(ByVal value As String)
            _CathDays = value
        End Set
    End Property

    Public Property EventTypes() As String
        Get
            Return _EventTypes
        End Get
        Set(ByVal value As String)
            _EventTypes = value
        End Set
    End Property

    Public Property PatTransfer() As String
        Get
            Return _PatTransfer
        End Get
        Set(ByVal value As String)
            _PatTransfer = value
        End Set
    End Property

    ''' <summary>
    ''' PatBelowFever through PatBelowDysuria each store their own string, and setting one never
    ''' clears or changes another.
    ''' </summary>
    Public Property PatBelowFever() As String
        Get
            Return _PatBelowFever
        End Get
        Set(ByVal value As String)
            _PatBelowFever = value
        End Set
    End Property

    Public Property PatBelowHypothermia() As String
        Get
            Return _PatBelowHypothermia
        End Get
        Set(ByVal value As String)
            _PatBelowHypothermia = value
        End Set
    End Property

    Public Property PatBelowApnea() As String
        Get
            Return _PatBelowApnea
        End Get
        Set(ByVal value As String)
            _PatBelowApnea = value
        End Set
    End Property

    Public Property PatBelowBradycardia() As String
        Get
            Return _PatBelowBradycardia
        End Get
        Set(ByVal value As String)
            _PatBelowBradycardia = value
        End Set
    End Property

    Public Property PatBelowVomit() As String
        Get
            Return _PatBelowVomit
        End Get
        Set(ByVal value As String)
            _PatBelowVomit = value
        End Set
    End Property

    Public Property PatBelowDysuria() As String
        Get
            Return _PatBelowDysuria
        End Get
        Set(ByVal value As String)
            _PatBelowDysuria = value
        End Set
    End Property

    ''' <summary>
    ''' The PatAny group follows the same pattern: each property reads and writes only its matching
    ''' field.
    ''' </summary>
    Public Property PatAnyFever() As String
        Get
            Return _PatAnyFever
        End Get
        Set(ByVal value As String)
            _PatAnyFever = value
        End Set
    End Property

    Public Property PatAnyUrgency() As String
        Get
            Return _PatAnyUrgency
        End Get
        Set(ByVal value As String)
            _PatAnyUrgency = value
        End Set
    End Property

    Public Property PatAnyFrequency() As String
        Get
            Return _PatAnyFrequency
        End Get
        Set(ByVal value As String)
            _PatAnyFrequency = value
        End Set
    End Property

    Public Property PatAnyDysuria() As String
        Get
            Return _PatAnyDysuria
        End Get
        Set(ByVal value As String)
            _PatAnyDysuria = value
        End Set
    End Property

    Public Property PatAnySuprapubic() As String
        Get
            Return _PatAnySuprapubic
        End Get
        Set(ByVal value As String)
            _PatAnySuprapubic = value
        End Set
    End Property

    Public Property PatAnyVertebral() As String
        Get
            Return _PatAnyVertebral
        End Get
        Set(ByVal value As String)
            _PatAnyVertebral = value
        End Set
    End Property

    Public Property PatAnyPain() As String
        Get
            Return _PatAnyPain
        End Get
        Set(ByVal value As String)
            _PatAnyPain = value
        End Set
    End Property

    ''' <summary>
    ''' Lab properties accept any string. LabPositive and LabOnePositive are stored separately, so
    ''' nothing ties their values together.
    ''' </summary>
    Public Property LabBloodCulture() As String
        Get
            Return _LabBloodCulture
        End Get
        Set(ByVal value As String)
            _LabBloodCulture = value
        End Set
    End Property

    Public Property LabPositive() As String
        Get
            Return _LabPositive
        End Get
        Set(ByVal value As String)
            _LabPositive = value
        End Set
    End Property

    Public Property LabMicro() As String
        Get
            Return _LabMicro
        End Get
        Set(ByVal value As String)
            _LabMicro = value
        End Set
    End Property

    Public Property LabOnePositive() As String
        Get
            Return _LabOnePositive
        End Get
        Set(ByVal value As String)
            _LabOnePositive = value
        End Set
    End Property

    ''' <summary>
    ''' EntryDate is separate from AdmissionDate and EventDate, and none of the three is copied into
    ''' another.
    ''' </summary>
    Public Property EntryDate() As DateTime
        Get
            Return _EntryDate
        End Get
        Set(ByVal value As DateTime)
            _EntryDate = value
        End Set
    End Property

    Public Property TLCValue() As String
        Get
            Return _TLCValue
        End Get
        Set(ByVal value As String)
            _TLCValue = value
        End Set
    End Property

    ''' <summary>
    ''' UrineRE, UrineCS and BloodCS are plain text slots, and the class keeps no structure inside
    ''' them.
    ''' </summary>
    Public Property UrineRE() As String
        Get
            Return _UrineRE
        End Get
        Set(ByVal value As String)
            _UrineRE = value
        End Set
    End Property

    Public Property UrineCS() As String
        Get
            Return _UrineCS
        End Get
        Set(ByVal value As String)
            _UrineCS = value
        End Set
    End Property

    Public Property BloodCS() As String
        Get
            Return _BloodCS
        End Get
        Set(ByVal value As String)
            _BloodCS = value
        End Set
    End Property

    Public Property DMValue() As String
        Get
            Return _DMValue
        End Get
        Set(ByVal value As String)
            _DMValue = value
        End Set
    End Property

    Public Property AnyOther() As String
        Get
            Return _AnyOther
        End Get
        Set(ByVal value As String)
            _AnyOther = value
        End Set
    End Property

    ''' <summary>
    ''' ReCatheter, PrevHistory and ProlongStay accept any string, including Nothing, with no check
    ''' against other fields.
    ''' </summary>
    Public Property ReCatheter() As String
        Get
            Return _ReCatheter
        End Get
        Set(ByVal value As String)
            _ReCatheter = value
        End Set
    End Property

    Public Property PrevHistory() As String
        Get
            Return _PrevHistory
        End Get
        Set(ByVal value As String)
            _PrevHistory = value
        End Set
    End Property

    Public Property ProlongStay() As String
        Get
            Return _ProlongStay
        End Get
        Set(ByVal value As String)
            _ProlongStay = value
        End Set
    End Property

    ''' <summary>
    ''' AntibioName is independent of the start and stop dates, so a name can be set while both
    ''' dates remain DateTime.MinValue.
    ''' </summary>
    Public Property AntibioName() As String
        Get
            Return _AntibioName
        End Get
        Set(ByVal value As String)
            _AntibioName = value
        End Set
    End Property

    Public Property AntibioStart() As DateTime
        Get
            Return _AntibioStart
        End Get
        Set(ByVal value As DateTime)
            _AntibioStart = value
        End Set
    End Property

    Public Property AntibioStop() As DateTime
        Get
            Return _AntibioStop
        End Get
        Set(ByVal value As DateTime)
            _AntibioStop = value
        End Set
    End Property

    ''' <summary>
    ''' Returned exactly as assigned; the getter does not recompute it from AntibioStart and
    ''' AntibioStop.
    ''' </summary>
    Public Property AntibioDays() As String
        Get
            Return _AntibioDays
        End Get
        Set(ByVal value As String)
            _AntibioDays = value
        End Set
    End Property

    ''' <summary>
    ''' PatOutcome is a free string like the other fields, with no fixed list of values.
    ''' </summary>
    Public Property PatOutcome() As String
        Get
            Return _PatOutcome
        End Get
        Set(ByVal value As String)
            _PatOutcome = value
        End Set
    End Property

    ''' <summary>
    ''' Because of the field initialiser, the getter returns 0 for a fresh instance, while
    ''' NewPageMode returns Nothing.
    ''' </summary>
    Public Property PageMode() As Integer
        Get
            Return _PageMode
        End Get
        Set(ByVal value As Integer)
            _PageMode = value
        End Set
    End Property
    ''' <summary>
    ''' Assigning NewPageMode does not update PageMode, so callers that use both must set each one.
    ''' </summary>
    Public Property NewPageMode() As String
        Get
            Return _NewPageMode
        End Get
        Set(ByVal value As String)
            _NewPageMode = value
        End Set
    End Property

#End Region

End Class
