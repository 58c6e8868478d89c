''' <summary>
''' Bundles the data for a new portal patient and an appointment booking in one object on the DTO
''' base type. It has three blocks: demographic and address fields, a single PunSlno marked
''' temporary, and ApBk_ booking fields with EditDate. Most patient strings start as Nothing, while
''' Relation and every ApBk_ string start as "", so the two blocks differ in how an unset value
''' reads. Date fields stay DateTime.MinValue and numbers stay 0 until assigned. No setter validates
''' or links values across fields.
''' </summary>
Public Class PortalNewPatientDTO
    Inherits DTO

    'Patient Details  Properties
    Private _PtName As String
    Private _Salutation As String
    Private _Gender As String
    ''' <summary>
    ''' DateTime.MinValue on a fresh object, and no age or future-date check is made on set.
    ''' </summary>
    Private _Dob As DateTime
    ''' <summary>
    ''' Loadd1 to Loadd4 with LoPin form one four-line address block plus a pin string. City is a
    ''' separate field that neither address block uses.
    ''' </summary>
    Private _Loadd1 As String
    Private _Loadd2 As String
    Private _Loadd3 As String
    Private _Loadd4 As String
    Private _LoPin As String
    Private _City As String
    ''' <summary>
    ''' Pradd1 to Pradd4 with PrPin form a second address block of the same shape. Setting one block
    ''' never fills or changes the other.
    ''' </summary>
    Private _Pradd1 As String
    Private _Pradd2 As String
    Private _Pradd3 As String
    Private _Pradd4 As String
    Private _PrPin As String
    Private _Nationality As String
    ''' <summary>
    ''' The name is spelled MaritialStat, and any code that binds to it by name must use that exact
    ''' spelling.
    ''' </summary>
    Private _MaritialStat As String
    Private _Religion As String
    Private _Occupation As String
    ''' <summary>
    ''' Mobile, Phone and Email are stored exactly as given, with no format or length check.
    ''' </summary>
    Private _Mobile As String
    Private _Phone As String
    Private _Email As String
    ''' <summary>
    ''' Starts as "" while the patient fields above start as Nothing, so only this one is safe to
    ''' call String methods on before it is assigned.
    ''' </summary>
    Private _Relation As String = ""

    Public Property PtName() As String
        Get
            Return _PtName
        End Get
        Set(Value As String)
            _PtName = Value
        End Set
    End Property

    Public Property Salutation() As String
        Get
            Return _Salutation
        End Get
        Set(Value As String)
            _Salutation = Value
        End Set
    End Property

    Public Property Gender() As String
        Get
            Return _Gender
        End Get
        Set(Value As String)
            _Gender = Value
        End Set
    End Property

    Public Property Dob() As DateTime
        Get
            Return _Dob
        End Get
        Set(Value As DateTime)
            _Dob = Value
        End Set
    End Property

    Public Property Loadd1() As String
        Get
            Return _Loadd1
        End Get
        Set(Value As String)
            _Loadd1 = Value
        End Set
    End Property

    Public Property Loadd2() As String
        Get
            Return _Loadd2
        End Get
        Set(Value As String)
            _Loadd2 = Value
        End Set
    End Property

    Public Property Loadd3() As String
        Get
            Return _Loadd3
        End Get
        Set(Value As String)
            _Loadd3 = Value
        End Set
    End Property

    Public Property Loadd4() As String
        Get
            Return _Loadd4
        End Get
        Set(Value As String)
            _Loadd4 = Value
        End Set
    End Property

    Public Property LoPin() As String
        Get
            Return _LoPin
        End Get
        Set(Value As String)
            _LoPin = Value
        End Set
    End Property

    Public Property City() As String
        Get
            Return _City
        End Get
        Set(Value As String)
            _City = Value
        End Set
    End Property

    Public Property Pradd1() As String
        Get
            Return _Pradd1
        End Get
        Set(Value As String)
            _Pradd1 = Value
        End Set
    End Property

    Public Property Pradd2() As String
        Get
            Return _Pradd2
        End Get
        Set(Value As String)
            _Pradd2 = Value
        End Set
    End Property

    Public Property Pradd3() As String
        Get
            Return _Pradd3
        End Get
        Set(Value As String)
            _Pradd3 = Value
        End Set
    End Property

    Public Property Pradd4() As String
        Get
            Return _Pradd4
        End Get
        Set(Value As String)
            _Pradd4 = Value
        End Set
    End Property

    Public Property PrPin() As String
        Get
            Return _PrPin
        End Get
        Set(Value As String)
            _PrPin = Value
        End Set
    End Property

    Public Property Nationality() As String
        Get
            Return _Nationality
        End Get
        Set(Value As String)
            _Nationality = Value
        End Set
    End Property

    Public Property MaritialStat() As String
        Get
            Return _MaritialStat
        End Get
        Set(Value As String)
            _MaritialStat = Value
        End Set
    End Property

    Public Property Religion() As String
        Get
            Return _Religion
        End Get
        Set(Value As String)
            _Religion = Value
        End Set
    End Property

    Public Property Occupation() As String
        Get
            Return _Occupation
        End Get
        Set(Value As String)
            _Occupation = Value
        End Set
    End Property

    Public Property Mobile() As String
        Get
            Return _Mobile
        End Get
        Set(Value As String)
            _Mobile = Value
        End Set
    End Property

    Public Property Phone() As String
        Get
            Return _Phone
        End Get
        Set(Value As String)
            _Phone = Value
        End Set
    End Property

    Public Property Email() As String
        Get
            Return _Email
        End Get
        Set(Value As String)
            _Email = Value
        End Set
    End Property

    Public Property Relation() As String
        Get
            Return _Relation
        End Get
        Set(Value As String)
            _Relation = Value
        End Set
    End Property

    'Temp variables

    Private _PunSlno As Integer

    ''' <summary>
    ''' An Integer here, so it starts at 0, and a 0 cannot be told apart from a real serial of 0.
    ''' </summary>
    Public Property PunSlno() As Integer
        Get
            Return _PunSlno
        End Get
        Set(Value As Integer)
            _PunSlno = Value
        End Set
    End Property

    'Portal Appointment Booking details

    Private _ApBk_SLNO As Long
    ''' <summary>
    ''' Every ApBk_ string defaults to "", so calling an instance method such as Trim or Length on
    ''' an unassigned field does not raise NullReferenceException.
    ''' </summary>
    Private _ApBk_LocalHospitalCode As String = ""
    Private _ApBk_DoctorCode As String = ""
    Private _ApBk_PtNo As String = ""
    ''' <summary>
    ''' AppDate, AppFrom, AppTo and AppCreatedOn all read DateTime.MinValue until assigned.
    ''' </summary>
    Private _ApBk_AppDate As DateTime
    ''' <summary>
    ''' Starts at 0, and no uniqueness or sequence rule is applied on set.
    ''' </summary>
    Private _ApBk_AppToken As Integer
    Private _ApBk_SessionCode As String = ""
    ''' <summary>
    ''' AppFrom and AppTo are independent, so a range where From is later than To is stored without
    ''' complaint.
    ''' </summary>
    Private _ApBk_AppFrom As DateTime
    Private _ApBk_AppTo As DateTime
    Private _ApBk_AppHospitalCode As String = ""
    Private _ApBk_AppCreatedOn As DateTime
    Private _ApBk_AppUserCode As String = ""
    Private _ApBk_AppStandBy As String = ""
    ''' <summary>
    ''' StandBy, Confirm, Cancel and ArrivalMark are separate strings, so a booking can carry, for
    ''' example, both a confirm mark and a cancel mark at once.
    ''' </summary>
    Private _ApBk_AppConfirm As String = ""
    Private _ApBk_AppCancel As String = ""
    Private _ApBk_AppCancelRemark As String = ""
    Private _ApBk_AppArrivalMark As String = ""
    Private _ApBk_AppFromModule As String = ""
    Private _ApBk_ScheduleSerial As String = ""
    ''' <summary>
    ''' The type is an enum nested in HospitalSettingsDto, so this class compiles only alongside
    ''' that type. Unset, it holds the enum's zero value.
    ''' </summary>
    Private _ApBk_AppMode As HospitalSettingsDto.AppointmentModes
    ''' <summary>
    ''' EditDate lacks the ApBk_ prefix but sits in the booking block and, like the other dates,
    ''' starts at DateTime.MinValue.
    ''' </summary>
    Private _EditDate As DateTime
    Private _ApBk_OPDCode As String = ""
    Private _ApBk_OPDType As String = ""
    Private _ApBk_AppRemarks As String = ""

    Public Property ApBk_SLNO() As Long
        Get
            Return _ApBk_SLNO
        End Get
        Set(Value As Long)
            _ApBk_SLNO = Value
        End Set
    End Property

    Public Property ApBk_LocalHospitalCode() As String
        Get
            Return _ApBk_LocalHospitalCode
        End Get
        Set(Value As String)
            _ApBk_LocalHospitalCode = Value
        End Set
    End Property

    Public Property ApBk_DoctorCode() As String
        Get
            Return _ApBk_DoctorCode
        End Get
        Set(Value As String)
            _ApBk_DoctorCode = Value
        End Set
    End Property

    Public Property ApBk_PtNo() As String
        Get
            Return _ApBk_PtNo
        End Get
        Set(Value As String)
            _ApBk_PtNo = Value
        End Set
    End Property

    Public Property ApBk_AppDate() As DateTime
        Get
            Return _ApBk_AppDate
        End Get
        Set(Value As DateTime)
            _ApBk_AppDate = Value
        End Set
    End Property

    Public Property ApBk_AppToken() As Integer
        Get
            Return _ApBk_AppToken
        End Get
        Set(Value As Integer)
            _ApBk_AppToken = Value
        End Set
    End Property

    Public Property ApBk_SessionCode() As String
        Get
            Return _ApBk_SessionCode
        End Get
        Set(Value As String)
            _ApBk_SessionCode = Value
        End Set
    End Property

    Public Property ApBk_AppFrom() As DateTime
        Get
            Return _ApBk_AppFrom
        End Get
        Set(Value As DateTime)
            _ApBk_AppFrom = Value
        End Set
    End Property

    Public Property ApBk_AppTo() As DateTime
        Get
            Return _ApBk_AppTo
        End Get
        Set(Value As DateTime)
            _ApBk_AppTo = Value
        End Set
    End Property

    Public Property ApBk_AppHospitalCode() As String
        Get
            Return _ApBk_AppHospitalCode
        End Get
        Set(Value As String)
            _ApBk_AppHospitalCode = Value
        End Set
    End Property

    Public Property ApBk_AppCreatedOn() As DateTime
        Get
            Return _ApBk_AppCreatedOn
        End Get
        Set(Value As DateTime)
            _ApBk_AppCreatedOn = Value
        End Set
    End Property

    Public Property ApBk_AppUserCode() As String
        Get
            Return _ApBk_AppUserCode
        End Get
        Set(Value As String)
            _ApBk_AppUserCode = Value
        End Set
    End Property

    Public Property ApBk_AppStandBy() As String
        Get
            Return _ApBk_AppStandBy
        End Get
        Set(Value As String)
            _ApBk_AppStandBy = Value
        End Set
    End Property

    Public Property ApBk_AppConfirm() As String
        Get
            Return _ApBk_AppConfirm
        End Get
        Set(Value As String)
            _ApBk_AppConfirm = Value
        End Set
    End Property

    Public Property ApBk_AppCancel() As String
        Get
            Return _ApBk_AppCancel
        End Get
        Set(Value As String)
            _ApBk_AppCancel = Value
        End Set
    End Property

    Public Property ApBk_AppCancelRemark() As String
        Get
            Return _ApBk_AppCancelRemark
        End Get
        Set(Value As String)
            _ApBk_AppCancelRemark = Value
        End Set
    End Property

    Public Property ApBk_AppArrivalMark() As String
        Get
            Return _ApBk_AppArrivalMark
        End Get
        Set(Value As String)
            _ApBk_AppArrivalMark = Value
        End Set
    End Property

    Public Property ApBk_AppFromModule() As String
        Get
            Return _ApBk_AppFromModule
        End Get
        Set(Value As String)
            _ApBk_AppFromModule = Value
        End Set
    End Property

    Public Property ApBk_ScheduleSerial() As String
        Get
            Return _ApBk_ScheduleSerial
        End Get
        Set(Value As String)
            _ApBk_ScheduleSerial = Value
        End Set
    End Property

    Public Property ApBk_AppMode() As HospitalSettingsDto.AppointmentModes
        Get
            Return _ApBk_AppMode
        End Get
        Set(Value As HospitalSettingsDto.AppointmentModes)
            ' An enum field can hold any value of its underlying type, so a caller using CType can
            ' store a number that names no member.
            _ApBk_AppMode = Value
        End Set
    End Property

    Public Property EditDate() As DateTime
        Get
            Return _EditDate
        End Get
        Set(Value As DateTime)
            _EditDate = Value
        End Set
    End Property

    Public Property ApBk_OPDCode() As String
        Get
            Return _ApBk_OPDCode
        End Get
        Set(Value As String)
            _ApBk_OPDCode = Value
        End Set
    End Property

    Public Property ApBk_OPDType() As String
        Get
            Return _ApBk_OPDType
        End Get
        Set(Value As String)
            _ApBk_OPDType = Value
        End Set
    End Property

    Public Property ApBk_AppRemarks() As String
        Get
            Return _ApBk_AppRemarks
        End Get
        Set(Value As String)
            _ApBk_AppRemarks = Value
        End Set
    End Property
End Class
