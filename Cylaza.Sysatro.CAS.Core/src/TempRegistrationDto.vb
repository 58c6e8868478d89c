''' <summary>
''' Flat data carrier that extends DTO with one read-write property per field, each backed by a
''' private field and passed straight through in Get and Set with no checks, conversions or side
''' effects. Every String field starts as an empty string, so a new instance reads "" rather than
''' Nothing unless a caller assigns Nothing explicitly. The Long and Integer fields start at 0, the
''' Date fields at Date.MinValue (#1/1/0001#), and ApBk_AppMode at the enum's zero value. Nothing
''' here links one field to another, so keeping them consistent is up to whoever fills the object.
''' </summary>
Public Class TempRegistrationDto
    Inherits DTO
    ''' <summary>
    ''' A Long defaults to 0, so an unassigned instance reports serial 0; any value from
    ''' Long.MinValue to Long.MaxValue, negatives included, is accepted.
    ''' </summary>
    Private _ApBk_SLNO As Long
    Public Property ApBk_SLNO As Long
        Get
            Return _ApBk_SLNO
        End Get
        Set(ByVal value As Long)
            _ApBk_SLNO = value
        End Set
    End Property
    ''' <summary>
    ''' ApBk_LocalHospitalCode and ApBk_AppHospitalCode further down are separate fields; setting
    ''' one never changes the other.
    ''' </summary>
    Private _ApBk_LocalHospitalCode As String = ""
    Public Property ApBk_LocalHospitalCode As String
        Get
            Return _ApBk_LocalHospitalCode
        End Get
        Set(ByVal value As String)
            _ApBk_LocalHospitalCode = value
        End Set
    End Property
    ''' <summary>
    ''' ApBk_DoctorCode is stored independently of docname below; filling one leaves the other at
    ''' "".
    ''' </summary>
    Private _ApBk_DoctorCode As String = ""
    Public Property ApBk_DoctorCode As String
        Get
            Return _ApBk_DoctorCode
        End Get
        Set(ByVal value As String)
            _ApBk_DoctorCode = value
        End Set
    End Property
    ''' <summary>
    ''' An unassigned Date reads Date.MinValue, not Nothing, so a check for "not set" has to compare
    ''' against that value.
    ''' </summary>
    Private _ApBk_AppDate As Date
    Public Property ApBk_AppDate As Date
        Get
            Return _ApBk_AppDate
        End Get
        Set(ByVal value As Date)
            _ApBk_AppDate = value
        End Set
    End Property
    ''' <summary>
    ''' The Integer defaults to 0, and negative or zero values are stored as given, since the setter
    ''' applies no range check.
    ''' </summary>
    Private _ApBk_AppToken As Integer
    Public Property ApBk_AppToken As Integer
        Get
            Return _ApBk_AppToken
        End Get
        Set(ByVal value As Integer)
            _ApBk_AppToken = value
        End Set
    End Property
    ''' <summary>
    ''' ApBk_SessionCode is independent of sessionDesc below; neither is derived from the other.
    ''' </summary>
    Private _ApBk_SessionCode As String = ""
    Public Property ApBk_SessionCode As String
        Get
            Return _ApBk_SessionCode
        End Get
        Set(ByVal value As String)
            _ApBk_SessionCode = value
        End Set
    End Property
    ''' <summary>
    ''' The value is kept as text, so one such as "007" keeps its leading zeros.
    ''' </summary>
    Private _ApBk_PtNo As String = ""
    Public Property ApBk_PtNo As String
        Get
            Return _ApBk_PtNo
        End Get
        Set(ByVal value As String)
            _ApBk_PtNo = value
        End Set
    End Property
    ''' <summary>
    ''' ApBk_AppFrom and ApBk_AppTo are never compared, so a From later than To is stored unchanged.
    ''' </summary>
    Private _ApBk_AppFrom As Date
    Public Property ApBk_AppFrom As Date
        Get
            Return _ApBk_AppFrom
        End Get
        Set(ByVal value As Date)
            _ApBk_AppFrom = value
        End Set
    End Property

    ''' <summary>
    ''' Like ApBk_AppFrom, this reads #1/1/0001# until assigned.
    ''' </summary>
    Private _ApBk_AppTo As Date
    Public Property ApBk_AppTo As Date
        Get
            Return _ApBk_AppTo
        End Get
        Set(ByVal value As Date)
            _ApBk_AppTo = value
        End Set
    End Property

    Private _ApBk_AppHospitalCode As String = ""
    Public Property ApBk_AppHospitalCode As String
        Get
            Return _ApBk_AppHospitalCode
        End Get
        Set(ByVal value As String)
            _ApBk_AppHospitalCode = value
        End Set
    End Property
    ''' <summary>
    ''' ApBk_PtSalutationCode and ApBk_PtName are separate strings; nothing here joins them into a
    ''' display name.
    ''' </summary>
    Private _ApBk_PtSalutationCode As String = ""
    Public Property ApBk_PtSalutationCode As String
        Get
            Return _ApBk_PtSalutationCode
        End Get
        Set(ByVal value As String)
            _ApBk_PtSalutationCode = value
        End Set
    End Property
    Private _ApBk_PtName As String = ""
    Public Property ApBk_PtName As String
        Get
            Return _ApBk_PtName
        End Get
        Set(ByVal value As String)
            _ApBk_PtName = value
        End Set
    End Property
    ''' <summary>
    ''' ApBk_PtAddress is a single string held apart from the ApBk_ADC_ address properties below;
    ''' none of them is built from the others.
    ''' </summary>
    Private _ApBk_PtAddress As String = ""
    Public Property ApBk_PtAddress As String
        Get
            Return _ApBk_PtAddress
        End Get
        Set(ByVal value As String)
            _ApBk_PtAddress = value
        End Set
    End Property
    ''' <summary>
    ''' Any text is accepted; the setter applies no format check.
    ''' </summary>
    Private _ApBk_PtEmail As String = ""
    Public Property ApBk_PtEmail As String
        Get
            Return _ApBk_PtEmail
        End Get
        Set(ByVal value As String)
            _ApBk_PtEmail = value
        End Set
    End Property
    ''' <summary>
    ''' ApBk_PtMobile and ApBk_PtPhone are plain strings, so spaces, leading zeros and '+' signs are
    ''' kept exactly as given.
    ''' </summary>
    Private _ApBk_PtMobile As String = ""
    Public Property ApBk_PtMobile As String
        Get
            Return _ApBk_PtMobile
        End Get
        Set(ByVal value As String)
            _ApBk_PtMobile = value
        End Set
    End Property
    Private _ApBk_PtPhone As String = ""
    Public Property ApBk_PtPhone As String
        Get
            Return _ApBk_PtPhone
        End Get
        Set(ByVal value As String)
            _ApBk_PtPhone = value
        End Set
    End Property
    Private _ApBk_AppRemarks As String = ""
    Public Property ApBk_AppRemarks As String
        Get
            Return _ApBk_AppRemarks
        End Get
        Set(ByVal value As String)
            _ApBk_AppRemarks = value
        End Set
    End Property
    ''' <summary>
    ''' ApBk_AppCreatedOn is set only by callers; it does not record the construction time of the
    ''' object.
    ''' </summary>
    Private _ApBk_AppCreatedOn As Date
    Public Property ApBk_AppCreatedOn As Date
        Get
            Return _ApBk_AppCreatedOn
        End Get
        Set(ByVal value As Date)
            _ApBk_AppCreatedOn = value
        End Set
    End Property

    Private _ApBk_AppUserCode As String = ""
    Public Property ApBk_AppUserCode As String
        Get
            Return _ApBk_AppUserCode
        End Get
        Set(ByVal value As String)
            _ApBk_AppUserCode = value
        End Set
    End Property
    ''' <summary>
    ''' ApBk_AppStandBy, ApBk_AppConfirm and ApBk_AppCancel are Strings rather than Booleans, so any
    ''' text is accepted, and nothing stops all three from holding values at once.
    ''' </summary>
    Private _ApBk_AppStandBy As String = ""
    Public Property ApBk_AppStandBy As String
        Get
            Return _ApBk_AppStandBy
        End Get
        Set(ByVal value As String)
            _ApBk_AppStandBy = value
        End Set
    End Property
    Private _ApBk_AppConfirm As String = ""
    Public Property ApBk_AppConfirm As String
        Get
            Return _ApBk_AppConfirm
        End Get
        Set(ByVal value As String)
            _ApBk_AppConfirm = value
        End Set
    End Property
    Private _ApBk_AppCancel As String = ""
    Public Property ApBk_AppCancel As String
        Get
            Return _ApBk_AppCancel
        End Get
        Set(ByVal value As String)
            _ApBk_AppCancel = value
        End Set
    End Property
    ''' <summary>
    ''' ApBk_AppCancelRemark can be set whether or not ApBk_AppCancel is, since the two are
    ''' unrelated here.
    ''' </summary>
    Private _ApBk_AppCancelRemark As String = ""
    Public Property ApBk_AppCancelRemark As String
        Get
            Return _ApBk_AppCancelRemark
        End Get
        Set(ByVal value As String)
            _ApBk_AppCancelRemark = value
        End Set
    End Property

    Private _ApBk_AppArrivalMark As String = ""
    Public Property ApBk_AppArrivalMark As String
        Get
            Return _ApBk_AppArrivalMark
        End Get
        Set(ByVal value As String)
            _ApBk_AppArrivalMark = value
        End Set
    End Property
    Private _ApBk_AppFromModule As String = ""
    Public Property ApBk_AppFromModule As String
        Get
            Return _ApBk_AppFromModule
        End Get
        Set(ByVal value As String)
            _ApBk_AppFromModule = value
        End Set
    End Property
    ''' <summary>
    ''' ApBk_ScheduleSerial is a String, unlike the Long ApBk_SLNO, so values are compared and
    ''' ordered as text if callers compare them.
    ''' </summary>
    Private _ApBk_ScheduleSerial As String = ""
    Public Property ApBk_ScheduleSerial As String
        Get
            Return _ApBk_ScheduleSerial
        End Get
        Set(ByVal value As String)
            _ApBk_ScheduleSerial = value
        End Set
    End Property
    ''' <summary>
    ''' Until assigned, this holds the enum's zero value; VB does not range-check enums, so CType of
    ''' an undefined integer is stored as given.
    ''' </summary>
    Private _ApBk_AppMode As HospitalSettingsDto.AppointmentModes
    Public Property ApBk_AppMode As HospitalSettingsDto.AppointmentModes
        Get
            Return _ApBk_AppMode
        End Get
        Set(ByVal value As HospitalSettingsDto.AppointmentModes)
            _ApBk_AppMode = value
        End Set
    End Property
    ''' <summary>
    ''' EditDate has no ApBk_ prefix and is not touched when other setters run; callers must set it
    ''' themselves.
    ''' </summary>
    Private _EditDate As Date
    Public Property EditDate As Date
        Get
            Return _EditDate
        End Get
        Set(ByVal value As Date)
            _EditDate = value
        End Set
    End Property
    ''' <summary>
    ''' ApBk_OPDCode and ApBk_OPDType are stored as separate strings with no check that they agree.
    ''' </summary>
    Private _ApBk_OPDCode As String = ""
    Public Property ApBk_OPDCode As String
        Get
            Return _ApBk_OPDCode
        End Get
        Set(ByVal value As String)
            _ApBk_OPDCode = value
        End Set
    End Property
    Private _ApBk_OPDType As String = ""
    Public Property ApBk_OPDType As String
        Get
            Return _ApBk_OPDType
        End Get
        Set(ByVal value As String)
            _ApBk_OPDType = value
        End Set
    End Property
    ''' <summary>
    ''' ApBk_ADC_SEX is free text, so any value or "" is kept.
    ''' </summary>
    Private _ApBk_ADC_SEX As String = ""
    Public Property ApBk_ADC_SEX As String
        Get
            Return _ApBk_ADC_SEX
        End Get
        Set(ByVal value As String)
            _ApBk_ADC_SEX = value
        End Set
    End Property
    ''' <summary>
    ''' ApBk_ADC_LOADD2 to ApBk_ADC_LOPIN are stored one by one, with no combined address property
    ''' to keep in step.
    ''' </summary>
    Private _ApBk_ADC_LOADD2 As String = ""
    Public Property ApBk_ADC_LOADD2 As String
        Get
            Return _ApBk_ADC_LOADD2
        End Get
        Set(ByVal value As String)
            _ApBk_ADC_LOADD2 = value
        End Set
    End Property
    Private _ApBk_ADC_LOADD3 As String = ""
    Public Property ApBk_ADC_LOADD3 As String
        Get
            Return _ApBk_ADC_LOADD3
        End Get
        Set(ByVal value As String)
            _ApBk_ADC_LOADD3 = value
        End Set
    End Property
    Private _ApBk_ADC_LOADD4 As String = ""
    Public Property ApBk_ADC_LOADD4 As String
        Get
            Return _ApBk_ADC_LOADD4
        End Get
        Set(ByVal value As String)
            _ApBk_ADC_LOADD4 = value
        End Set
    End Property
    Private _ApBk_ADC_LOPIN As String = ""
    Public Property ApBk_ADC_LOPIN As String
        Get
            Return _ApBk_ADC_LOPIN
        End Get
        Set(ByVal value As String)
            _ApBk_ADC_LOPIN = value
        End Set
    End Property
    ''' <summary>
    ''' The ApBk_ADC_PR group is likewise independent of the ApBk_ADC_LO group above; copying one
    ''' into the other is left to callers.
    ''' </summary>
    Private _ApBk_ADC_PRADD1 As String = ""
    Public Property ApBk_ADC_PRADD1 As String
        Get
            Return _ApBk_ADC_PRADD1
        End Get
        Set(ByVal value As String)
            _ApBk_ADC_PRADD1 = value
        End Set
    End Property
    Private _ApBk_ADC_PRADD2 As String = ""
    Public Property ApBk_ADC_PRADD2 As String
        Get
            Return _ApBk_ADC_PRADD2
        End Get
        Set(ByVal value As String)
            _ApBk_ADC_PRADD2 = value
        End Set
    End Property
    Private _ApBk_ADC_PRADD3 As String = ""
    Public Property ApBk_ADC_PRADD3 As String
        Get
            Return _ApBk_ADC_PRADD3
        End Get
        Set(ByVal value As String)
            _ApBk_ADC_PRADD3 = value
        End Set
    End Property
    Private _ApBk_ADC_PRADD4 As String = ""
    Public Property ApBk_ADC_PRADD4 As String
        Get
            Return _ApBk_ADC_PRADD4
        End Get
        Set(ByVal value As String)
            _ApBk_ADC_PRADD4 = value
        End Set
    End Property
    Private _ApBk_ADC_PRPIN As String = ""
    Public Property ApBk_ADC_PRPIN As String
        Get
            Return _ApBk_ADC_PRPIN
        End Get
        Set(ByVal value As String)
            _ApBk_ADC_PRPIN = value
        End Set
    End Property
    ''' <summary>
    ''' The value is a String rather than a Date, so it is neither parsed nor validated, and
    ''' comparisons on it would be textual.
    ''' </summary>
    Private _ApBk_ADD_DOB As String = ""
    Public Property ApBk_ADD_DOB As String
        Get
            Return _ApBk_ADD_DOB
        End Get
        Set(ByVal value As String)
            _ApBk_ADD_DOB = value
        End Set
    End Property
    Private _ApBk_PUN_SLNO As String = ""
    Public Property ApBk_PUN_SLNO As String
        Get
            Return _ApBk_PUN_SLNO
        End Get
        Set(ByVal value As String)
            _ApBk_PUN_SLNO = value
        End Set
    End Property
    ''' <summary>
    ''' ApBk_OC_CODE through ApBk_NC_CODE each default to "" and accept any text.
    ''' </summary>
    Private _ApBk_OC_CODE As String = ""
    Public Property ApBk_OC_CODE As String
        Get
            Return _ApBk_OC_CODE
        End Get
        Set(ByVal value As String)
            _ApBk_OC_CODE = value
        End Set
    End Property
    Private _ApBk_RL_CODE As String = ""
    Public Property ApBk_RL_CODE As String
        Get
            Return _ApBk_RL_CODE
        End Get
        Set(ByVal value As String)
            _ApBk_RL_CODE = value
        End Set
    End Property
    Private _ApBk_MS_CODE As String = ""

    Public Property ApBk_MS_CODE As String
        Get
            Return _ApBk_MS_CODE
        End Get
        Set(ByVal value As String)
            _ApBk_MS_CODE = value
        End Set
    End Property
    Private _ApBk_RG_CODE As String = ""
    Public Property ApBk_RG_CODE As String
        Get
            Return _ApBk_RG_CODE
        End Get
        Set(ByVal value As String)
            _ApBk_RG_CODE = value
        End Set
    End Property
    Private _ApBk_NC_CODE As String = ""
    Public Property ApBk_NC_CODE As String
        Get
            Return _ApBk_NC_CODE
        End Get
        Set(ByVal value As String)
            _ApBk_NC_CODE = value
        End Set
    End Property
    ''' <summary>
    ''' ApBk_OCCUP through ApBk_NATIONALITY are held apart from the _CODE properties above; setting
    ''' one group leaves the other unchanged.
    ''' </summary>
    Private _ApBk_OCCUP As String = ""

    Public Property ApBk_OCCUP As String
        Get
            Return _ApBk_OCCUP
        End Get
        Set(ByVal value As String)
            _ApBk_OCCUP = value
        End Set
    End Property
    Private _ApBk_RELIGION As String = ""
    Public Property ApBk_RELIGION As String
        Get
            Return _ApBk_RELIGION
        End Get
        Set(ByVal value As String)
            _ApBk_RELIGION = value
        End Set
    End Property
    Private _ApBk_MARITALSTATUS As String = ""
    Public Property ApBk_MARITALSTATUS As String
        Get
            Return _ApBk_MARITALSTATUS
        End Get
        Set(ByVal value As String)
            _ApBk_MARITALSTATUS = value
        End Set
    End Property
    Private _ApBk_REGION As String = ""
    Public Property ApBk_REGION As String
        Get
            Return _ApBk_REGION
        End Get
        Set(ByVal value As String)
            _ApBk_REGION = value
        End Set
    End Property
    Private _ApBk_NATIONALITY As String = ""

    Public Property ApBk_NATIONALITY As String
        Get
            Return _ApBk_NATIONALITY
        End Get
        Set(ByVal value As String)
            _ApBk_NATIONALITY = value
        End Set
    End Property
    ''' <summary>
    ''' VB names are case-insensitive, so the lower-case docname and sessionDesc would clash with
    ''' any member spelled Docname or SessionDesc in this class.
    ''' </summary>
    Private _docname As String = ""
    Public Property docname As String
        Get
            Return _docname
        End Get
        Set(ByVal value As String)
            _docname = value
        End Set
    End Property
    Private _sessionDesc As String = ""
    Public Property sessionDesc As String
        Get
            Return _sessionDesc
        End Get
        Set(ByVal value As String)
            _sessionDesc = value
        End Set
    End Property
    ''' <summary>
    ''' dpcode and department are separate strings; neither is looked up from the other.
    ''' </summary>
    Private _dpcode As String = ""
    Public Property dpcode() As String
        Get
            Return _dpcode
        End Get
        Set(ByVal value As String)
            _dpcode = value
        End Set
    End Property
    Private _department As String = ""
    Public Property department() As String
        Get
            Return _department
        End Get
        Set(ByVal value As String)
            _department = value
        End Set
    End Property
    ''' <summary>
    ''' PPN_MEMBERSLNO, IS_CODE, ISC_DESC and Adc_Lophone have no ApBk_ prefix, but they are stored
    ''' the same way as every other String here.
    ''' </summary>
    Private _PPN_MEMBERSLNO As String = ""
    Public Property PPN_MEMBERSLNO As String
        Get
            Return _PPN_MEMBERSLNO
        End Get
        Set(ByVal value As String)
            _PPN_MEMBERSLNO = value
        End Set
    End Property
    ''' <summary>
    ''' IS_CODE and ISC_DESC are not kept in step; a code can be set with an empty description or
    ''' the reverse.
    ''' </summary>
    Private _IS_CODE As String = ""
    Public Property IS_CODE As String
        Get
            Return _IS_CODE
        End Get
        Set(ByVal value As String)
            _IS_CODE = value
        End Set
    End Property
    Private _ISC_DESC As String = ""
    Public Property ISC_DESC As String
        Get
            Return _ISC_DESC
        End Get
        Set(ByVal value As String)
            _ISC_DESC = value
        End Set
    End Property
    Private _Adc_Lophone As String = ""
    Public Property Adc_Lophone() As String
        Get
            Return _Adc_Lophone
        End Get
        Set(ByVal value As String)
            _Adc_Lophone = value
        End Set
    End Property
    ''' <summary>
    ''' ApBk_Apn_Serialno is text held apart from the Long ApBk_SLNO; nothing converts between them.
    ''' </summary>
    Private _ApBk_Apn_Serialno As String = ""
    Public Property ApBk_Apn_Serialno() As String
        Get
            Return _ApBk_Apn_Serialno
        End Get
        Set(ByVal value As String)
            _ApBk_Apn_Serialno = value
        End Set
    End Property

End Class
