''' <summary>
''' Carries one physiotherapy request and its schedule between layers. It holds patient, visit and
''' admission identifiers; several doctor, department and reference codes; diagnosis and treatment
''' text; start, end, actual start and actual end dates; and result, advice and status values. Each
''' property is a plain wrapper with no validation, so any value, including Nothing, is stored as
''' given, and setting one field never changes another. Unset Strings read as Nothing and unset
''' Dates as Date.MinValue. Only reschedulereqdoccode, rescheduledoccode, DiagnosisDescript and
''' PhyResultStatus have explicit starting values.
''' </summary>
Public Class PhysiotherapyScheduleDto
    Inherits DTO
    ''' <summary>
    ''' This is an Integer, so it defaults to 0 and cannot hold leading zeros or letters, unlike the
    ''' String code and serial fields that follow.
    ''' </summary>
    Private _PhysioTherapyCode As Integer
    Public Property PhysioTherapyCode() As Integer
        Get
            Return _PhysioTherapyCode
        End Get
        Set(ByVal value As Integer)
            _PhysioTherapyCode = value
        End Set
    End Property
    ''' <summary>
    ''' PtNo, VisitSlno and IpNo are Strings, so values with leading zeros or letters are kept
    ''' exactly as given, and each reads Nothing until set.
    ''' </summary>
    Private _PtNo As String
    Public Property PtNo() As String
        Get
            Return _PtNo
        End Get
        Set(ByVal value As String)
            _PtNo = value
        End Set
    End Property
    Private _VisitSlno As String
    Public Property VisitSlno() As String
        Get
            Return _VisitSlno
        End Get
        Set(ByVal value As String)
            _VisitSlno = value
        End Set
    End Property
    Private _IpNo As String
    Public Property IpNo() As String
        Get
            Return _IpNo
        End Get
        Set(ByVal value As String)
            _IpNo = value
        End Set
    End Property
    Private _DocCode As String
    Public Property DocCode() As String
        Get
            Return _DocCode
        End Get
        Set(ByVal value As String)
            _DocCode = value
        End Set
    End Property
    Private _DeptCode As String
    Public Property DeptCode() As String
        Get
            Return _DeptCode
        End Get
        Set(ByVal value As String)
            _DeptCode = value
        End Set
    End Property
    Private _PatientType As String
    Public Property PatientType() As String
        Get
            Return _PatientType
        End Get
        Set(ByVal value As String)
            _PatientType = value
        End Set
    End Property
    ''' <summary>
    ''' Diagnosis has no initializer and reads Nothing, while DiagnosisDescript further down starts
    ''' as "". Code that reads either must allow for that difference.
    ''' </summary>
    Private _Diagnosis As String
    Public Property Diagnosis() As String
        Get
            Return _Diagnosis
        End Get
        Set(ByVal value As String)
            _Diagnosis = value
        End Set
    End Property
    Private _Treatment As String
    Public Property Treatment() As String
        Get
            Return _Treatment
        End Get
        Set(ByVal value As String)
            _Treatment = value
        End Set
    End Property
    Private _Status As String
    Public Property Status() As String
        Get
            Return _Status
        End Get
        Set(ByVal value As String)
            _Status = value
        End Set
    End Property
    ''' <summary>
    ''' EntDate, VisitDate, AdmissionDate and the other Date fields are value types. An unset one
    ''' returns Date.MinValue rather than Nothing, so code that needs to tell "not set" apart must
    ''' compare against that value.
    ''' </summary>
    Private _EntDate As Date
    Public Property EntDate() As Date
        Get
            Return _EntDate
        End Get
        Set(ByVal value As Date)
            _EntDate = value
        End Set
    End Property
    Private _VisitDate As Date
    Public Property VisitDate() As Date
        Get
            Return _VisitDate
        End Get
        Set(ByVal value As Date)
            _VisitDate = value
        End Set
    End Property
    Private _AdmissionDate As Date
    Public Property AdmissionDate() As Date
        Get
            Return _AdmissionDate
        End Get
        Set(ByVal value As Date)
            _AdmissionDate = value
        End Set
    End Property
    Private _ReqStatus As String
    Public Property ReqStatus() As String
        Get
            Return _ReqStatus
        End Get
        Set(ByVal value As String)
            _ReqStatus = value
        End Set
    End Property
    ''' <summary>
    ''' The setter does not relate this field to PhysioEndDate. An end date earlier than the start
    ''' date is stored as given.
    ''' </summary>
    Private _PhysioStartDate As Date
    Public Property PhysioStartDate() As Date
        Get
            Return _PhysioStartDate
        End Get
        Set(ByVal value As Date)
            _PhysioStartDate = value
        End Set
    End Property
    ''' <summary>
    ''' PhysioEndDate is independent of phyactualenddate below. Assigning one leaves the other at
    ''' its own value, which is Date.MinValue if it was never set.
    ''' </summary>
    Private _PhysioEndDate As Date
    Public Property PhysioEndDate() As Date
        Get
            Return _PhysioEndDate
        End Get
        Set(ByVal value As Date)
            _PhysioEndDate = value
        End Set
    End Property
    Private _PhysioDoCode As String
    Public Property PhysioDoCode() As String
        Get
            Return _PhysioDoCode
        End Get
        Set(ByVal value As String)
            _PhysioDoCode = value
        End Set
    End Property
    ''' <summary>
    ''' PhysioReqDate and PhysioResultDate are plain stored values. Nothing here orders them or
    ''' fills one from the other.
    ''' </summary>
    Private _PhysioReqDate As Date
    Public Property PhysioReqDate() As Date
        Get
            Return _PhysioReqDate
        End Get
        Set(ByVal value As Date)
            _PhysioReqDate = value
        End Set
    End Property
    Private _PhysioResultDate As Date
    Public Property PhysioResultDate() As Date
        Get
            Return _PhysioResultDate
        End Get
        Set(ByVal value As Date)
            _PhysioResultDate = value
        End Set
    End Property
    Private _PhysioResult As String
    Public Property PhysioResult() As String
        Get
            Return _PhysioResult
        End Get
        Set(ByVal value As String)
            _PhysioResult = value
        End Set
    End Property
    Private _PhysioAdvice As String
    Public Property PhysioAdvice() As String
        Get
            Return _PhysioAdvice
        End Get
        Set(ByVal value As String)
            _PhysioAdvice = value
        End Set
    End Property
    ''' <summary>
    ''' PhysioSlno is a String, while PhysioTherapyCode above is an Integer. Comparing or copying
    ''' between the two needs an explicit conversion.
    ''' </summary>
    Private _PhysioSlno As String
    Public Property PhysioSlno() As String
        Get
            Return _PhysioSlno
        End Get
        Set(ByVal value As String)
            _PhysioSlno = value
        End Set
    End Property
    Private _PhysioName As String
    Public Property PhysioName() As String
        Get
            Return _PhysioName
        End Get
        Set(ByVal value As String)
            _PhysioName = value
        End Set
    End Property
    Private _PhysioDesc As String
    Public Property PhysioDesc() As String
        Get
            Return _PhysioDesc
        End Get
        Set(ByVal value As String)
            _PhysioDesc = value
        End Set
    End Property
    Private _uscode As String
    Public Property uscode() As String
        Get
            Return _uscode
        End Get
        Set(ByVal value As String)
            _uscode = value
        End Set
    End Property
    ''' <summary>
    ''' phytimes is a String here, while PhysiotherapyprocedureDto keeps times as an Integer. Moving
    ''' a value between the two classes needs a conversion, which fails on non-numeric text.
    ''' </summary>
    Private _phytimes As String
    Public Property phytimes() As String
        Get
            Return _phytimes
        End Get
        Set(ByVal value As String)
            _phytimes = value
        End Set
    End Property
    Private _phyremarks As String
    Public Property phyremarks() As String
        Get
            Return _phyremarks
        End Get
        Set(ByVal value As String)
            _phyremarks = value
        End Set
    End Property
    ''' <summary>
    ''' pdcode and resstatus have no initializer and read Nothing until assigned.
    ''' PhysiotherapyprocedureDto exposes pd_code and result_status as separate properties, and
    ''' nothing links them to these.
    ''' </summary>
    Private _pdcode As String
    Public Property pdcode() As String
        Get
            Return _pdcode
        End Get
        Set(ByVal value As String)
            _pdcode = value
        End Set
    End Property
    Private _resstatus As String
    Public Property resstatus() As String
        Get
            Return _resstatus
        End Get
        Set(ByVal value As String)
            _resstatus = value
        End Set
    End Property
    ''' <summary>
    ''' psnslno is a String, whereas PhysiotherapyprocedureDto.psn_slno is an Integer defaulting to
    ''' 0. An unset psnslno here reads Nothing, not "0".
    ''' </summary>
    Private _psnslno As String
    Public Property psnslno() As String
        Get
            Return _psnslno
        End Get
        Set(ByVal value As String)
            _psnslno = value
        End Set
    End Property
    ''' <summary>
    ''' The actual end date is declared before the actual start date. Both start at Date.MinValue
    ''' and are stored without any order check.
    ''' </summary>
    Private _phyactualenddate As Date
    Public Property phyactualenddate() As Date
        Get
            Return _phyactualenddate
        End Get
        Set(ByVal value As Date)
            _phyactualenddate = value
        End Set
    End Property
    Private _phyactualstartdate As Date
    Public Property phyactualstartdate() As Date
        Get
            Return _phyactualstartdate
        End Get
        Set(ByVal value As Date)
            _phyactualstartdate = value
        End Set
    End Property
    ''' <summary>
    ''' phyclose is a String with no default, so it reads Nothing, not "N", on a new instance.
    ''' </summary>
    Private _phyclose As String
    Public Property phyclose() As String
        Get
            Return _phyclose
        End Get
        Set(ByVal value As String)
            _phyclose = value
        End Set
    End Property
    ''' <summary>
    ''' refdocode, cvslo, trslno and reffrom are all Strings stored exactly as assigned, and each
    ''' reads Nothing until set.
    ''' </summary>
    Private _refdocode As String
    Public Property refdocode() As String
        Get
            Return _refdocode
        End Get
        Set(ByVal value As String)
            _refdocode = value
        End Set
    End Property
    Private _cvslo As String
    Public Property cvslo() As String
        Get
            Return _cvslo
        End Get
        Set(ByVal value As String)
            _cvslo = value
        End Set
    End Property
    Private _trslno As String
    Public Property trslno() As String
        Get
            Return _trslno
        End Get
        Set(ByVal value As String)
            _trslno = value
        End Set
    End Property
    Private _reffrom As String
    Public Property reffrom() As String
        Get
            Return _reffrom
        End Get
        Set(ByVal value As String)
            _reffrom = value
        End Set
    End Property
    ''' <summary>
    ''' phyduration is a String, so any duration arithmetic has to parse it first. An unset value is
    ''' Nothing.
    ''' </summary>
    Private _phyduration As String
    Public Property phyduration() As String
        Get
            Return _phyduration
        End Get
        Set(ByVal value As String)
            _phyduration = value
        End Set
    End Property
    ''' <summary>
    ''' autogenschedule has no initializer, so it reads Nothing until set, unlike PhyResultStatus,
    ''' which starts as "N".
    ''' </summary>
    Private _autogenschedule As String '20-AUG-2021 Added for customization To auto schedule the appointment visit
    Public Property autogenschedule() As String
        Get
            Return _autogenschedule
        End Get
        Set(ByVal value As String)
            _autogenschedule = value
        End Set
    End Property

    ''' <summary>
    ''' Starting as "" lets callers compare reschedulereqdoccode with another code without a Nothing
    ''' check.
    ''' </summary>
    Private _reschedulereqdoccode As String = "" '20-SEP-2021 Re-Scheduling Button enable/Disable
    Public Property reschedulereqdoccode() As String
        Get
            Return _reschedulereqdoccode
        End Get
        Set(ByVal value As String)
            _reschedulereqdoccode = value
        End Set
    End Property

    ''' <summary>
    ''' rescheduledoccode also starts as "", so on a new instance it equals reschedulereqdoccode.
    ''' </summary>
    Private _rescheduledoccode As String = "" '20-SEP-2021 Re-Scheduling Button enable/Disable
    Public Property rescheduledoccode() As String
        Get
            Return _rescheduledoccode
        End Get
        Set(ByVal value As String)
            _rescheduledoccode = value
        End Set
    End Property
    Private _DiagnosisDescript As String = ""
    Public Property DiagnosisDescript() As String
        Get
            Return _DiagnosisDescript
        End Get
        Set(ByVal value As String)
            _DiagnosisDescript = value
        End Set
    End Property
    ''' <summary>
    ''' This is the only field in the class with a non-empty default. A new instance reports
    ''' PhyResultStatus as "N" until it is assigned.
    ''' </summary>
    Private _PhyResultStatus As String = "N"
    Public Property PhyResultStatus() As String
        Get
            Return _PhyResultStatus
        End Get
        Set(ByVal value As String)
            _PhyResultStatus = value
        End Set
    End Property
End Class
