''' <summary>
''' Groups one prescription's header values with its list of IPPrescMedDto lines and a list of
''' IPFreqDetl entries, all as plain read/write properties. Unlike the line class, both lists start
''' as Nothing, so a caller must assign a List before adding items or iterating. PrescriptionMode,
''' ByReference and ReqApproval are stored separately, and no code here keeps them consistent. The
''' class is not NotInheritable, so subclasses may add members.
''' </summary>
Public Class IPPrescriptionDto
    Inherits DTO
    Private _VisitNo As String
    Private _VisitDate As Date
    Private _PatientNo As String
    Private _Docode As String
    Private _EntDate As Date
    Private _PharmacyCode As String
    ''' <summary>
    ''' A single Boolean for the whole prescription, while each IPPrescMedDto line carries its own
    ''' RequestToPharmacy and IsMedReqToPharmacy, and setting this changes no line.
    ''' </summary>
    Private _RequestToPharmacy As Boolean
    Private _RequestPriority As String
    Private _MedicationHistory As String
    ''' <summary>
    ''' Reads Nothing until a caller assigns a list, and the setter stores that list itself rather
    ''' than a copy.
    ''' </summary>
    Private _MedicineList As List(Of IPPrescMedDto)
    ''' <summary>
    ''' An enum field defaults to 0, so a new instance reports Direct until set.
    ''' </summary>
    Private _PrescriptionMode As IPPrescriptionModes
    Private _ByReference As Boolean
    Private _ReqApproval As Boolean
    ''' <summary>
    ''' Also Nothing until assigned, like _MedicineList.
    ''' </summary>
    Private _FreqDetlList As List(Of IPFreqDetl)
    Private _MhCode As String
    ''' <summary>
    ''' The explicit 0 matches the Int32 default.
    ''' </summary>
    Private _Slno As Int32 = 0
    Private _DrgReqNo As String
    ''' <summary>
    ''' A Boolean here, while IPPrescMedDto.BroughtDrug is a string defaulting to "N", and callers
    ''' handle conversion between the two.
    ''' </summary>
    Private _BroughtDrug As Boolean

    Public Property VisitNo() As String
        Get
            Return _VisitNo
        End Get
        Set(ByVal Value As String)
            _VisitNo = Value
        End Set
    End Property

    Public Property VisitDate() As Date
        Get
            Return _VisitDate
        End Get
        Set(ByVal Value As Date)
            _VisitDate = Value
        End Set
    End Property

    Public Property PatientNo() As String
        Get
            Return _PatientNo
        End Get
        Set(ByVal Value As String)
            _PatientNo = Value
        End Set
    End Property
    Public Property Docode() As String
        Get
            Return _Docode
        End Get
        Set(ByVal Value As String)
            _Docode = Value
        End Set
    End Property

    Public Property EntDate() As Date
        Get
            Return _EntDate
        End Get
        Set(ByVal Value As Date)
            _EntDate = Value
        End Set
    End Property

    Public Property PharmacyCode() As String
        Get
            Return _PharmacyCode
        End Get
        Set(ByVal Value As String)
            _PharmacyCode = Value
        End Set
    End Property


    Public Property RequestToPharmacy() As Boolean
        Get
            Return _RequestToPharmacy
        End Get
        Set(ByVal Value As Boolean)
            _RequestToPharmacy = Value
        End Set
    End Property

    Public Property RequestPriority() As String
        Get
            Return _RequestPriority
        End Get
        Set(ByVal Value As String)
            _RequestPriority = Value
        End Set
    End Property

    Public Property MedicationHistory() As String
        Get
            Return _MedicationHistory
        End Get
        Set(ByVal Value As String)
            _MedicationHistory = Value
        End Set
    End Property

    Public Property MedicineList() As List(Of IPPrescMedDto)
        Get
            Return _MedicineList
        End Get
        Set(ByVal Value As List(Of IPPrescMedDto))
            _MedicineList = Value
        End Set
    End Property
    ''' <summary>
    ''' The explicit values make integer conversions fixed, for example CInt(ByApprovedDoctor) = 3,
    ''' so renumbering changes the number any such conversion yields.
    ''' </summary>
    Public Enum IPPrescriptionModes
        Direct = 0
        ByRefDoctorNeedsApproval = 1
        ByRefDoctorWithoutApproval = 2
        ByApprovedDoctor = 3
    End Enum
    Public Property PrescriptionMode() As IPPrescriptionModes
        Get
            Return _PrescriptionMode
        End Get
        Set(ByVal Value As IPPrescriptionModes)
            _PrescriptionMode = Value
        End Set
    End Property

    ''' <summary>
    ''' Independent of PrescriptionMode: setting ByReference True does not move the mode off Direct,
    ''' and changing the mode does not set this.
    ''' </summary>
    Public Property ByReference() As Boolean
        Get
            Return _ByReference
        End Get
        Set(ByVal Value As Boolean)
            _ByReference = Value
        End Set
    End Property

    ''' <summary>
    ''' Likewise not derived from PrescriptionMode, even though one enum member's name mentions
    ''' approval.
    ''' </summary>
    Public Property ReqApproval() As Boolean
        Get
            Return _ReqApproval
        End Get
        Set(ByVal Value As Boolean)
            _ReqApproval = Value
        End Set
    End Property
    Public Property FreqDetlList() As List(Of IPFreqDetl)
        Get
            Return _FreqDetlList
        End Get
        Set(ByVal Value As List(Of IPFreqDetl))
            _FreqDetlList = Value
        End Set
    End Property

    Public Property MhCode() As String
        Get
            Return _MhCode
        End Get
        Set(ByVal value As String)
            _MhCode = value
        End Set
    End Property
    Public Property Slno() As Int32
        Get
            Return _Slno
        End Get
        Set(ByVal Value As Int32)
            _Slno = Value
        End Set
    End Property
    Public Property DrgReqNo() As String
        Get
            Return _DrgReqNo
        End Get
        Set(ByVal Value As String)
            _DrgReqNo = Value
        End Set
    End Property

    Public Property BroughtDrug() As Boolean
        Get
            Return _BroughtDrug
        End Get
        Set(ByVal Value As Boolean)
            _BroughtDrug = Value
        End Set
    End Property

End Class
