''' <summary>
''' Carries hospital-wide configuration as a sealed data object built on DTO, holding only
''' auto-implemented properties and one enum, with no behavior of its own. Each property starts from
''' its initializer when an instance is created, so any value a loader does not assign keeps that
''' default. Yes/no settings come in two shapes: some are Boolean, while others are text that
''' usually defaults to "N". Callers must therefore compare each one the way it is declared rather
''' than assume a single convention.
''' </summary>
Public NotInheritable Class HospitalSettingsDto
    Inherits DTO

    ''' <summary>
    ''' Only two underlying values exist, 0 and 1, and every other member is an alias of one of
    ''' them. A Select Case or equality test on TimeBased therefore also matches Slot, Session and
    ''' the rest of that group.
    ''' </summary>
    Public Enum AppointmentModes

        TimeBased = 0
        TokenBased = 1

        ' The names the data and domain layers use for the same two modes. OPC_TOKEN_CHK 'T'
        ' (the default) books by slot time and derives the session from the time; any other
        ' value books by token within a session code.
        Time = TimeBased
        DisplayTime = TimeBased
        Slot = TimeBased
        Session = TimeBased
        SlidingScale = TimeBased
        Provision = TimeBased
        TimeWiseAppointment = TimeBased
        ''' <summary>
        ''' Parsing any alias name, such as "ModeTwo", yields 1. Turning the value 1 back into a
        ''' name may return an alias rather than TokenBased, so compare values, not names.
        ''' </summary>
        Token = TokenBased
        DisplaySlot = TokenBased
        General = TokenBased
        DoctorTokenAllocation = TokenBased
        WithoutAppointmentSchedule = TokenBased
        NoRestriction = TokenBased
        ModeTwo = TokenBased

    End Enum
    Public Property HospitalCode As String = ""
    Public Property FtpImagePath As String = ""
    Public Property FtpUserName As String = ""
    Public Property FtpPassword As String = ""
    Public Property WebImagePath As String = ""
    Public Property EnableInvgstRequest As Boolean = False
    Public Property MakeDiagnosisMandatory As Boolean = False
    Public Property SendMedRequestToPharmacy As Boolean = False
    Public Property DefaultUnitOfTemp As String = "C"
    Public Property AlertOnGenericGiven = False
    Public Property AlertOnMedicineGiven As Boolean = False
    Public Property AlertOnInvestgationGiven As Boolean = False
    Public Property OutletforChartReqst As String = ""
    Public Property OuCodeForChartReqst As String = ""
    ''' <summary>
    ''' Has no initializer, so a new instance reads as 0, which is TimeBased, until a loader sets
    ''' it.
    ''' </summary>
    Public Property AppointmentMode As AppointmentModes
    Public Property PacsLink As String = ""
    Public Property PacsUserName As String = ""
    Public Property PacsPassword As String = ""
    Public Property HospitalSenderID As String = ""
    Public Property Enable_eRx As Boolean = False
    ''' <summary>
    ''' Month number where the financial year starts. The default 4 gives a year running from the
    ''' fourth month through the third month of the following year.
    ''' </summary>
    Public Property FinYearStartingMonth As Integer = 4
    Public Property OpVisitCounter As String = ""
    Public Property DefaultPatientType As String = ""
    Public Property NursesBackDateEditInHours As Integer = 0
    Public Property IPList As String = ""
    Public Property EnableIpMedcRequest As Boolean = False
    Public Property EnableDrugSchedule As Boolean = False
    Public Property IsOnceOnlyDrug As Boolean = False
    Public Property EnablePACSButton As Boolean = False
    Public Property CentralHospital As Boolean = False
    ''' <summary>
    ''' No initializer, so it reads as 0 unless a loader assigns it; DichargeHours behaves the same
    ''' way.
    ''' </summary>
    Public Property IdleTimoutMinutesCareDesk As Integer

    ''' <summary>
    ''' Held as text with the default "24" rather than as a number, so consumers compare strings.
    ''' </summary>
    Public Property TimeformatCAS As String = "24"

    Public Property DichargeHours As Integer
    Public Property HidePrescColumns As Boolean = False

    Public Property MeldCreatinine As String = ""
    Public Property MeldBilirubin As String = ""
    Public Property MeldSodium As String = ""
    Public Property MeldINR As String = ""
    Public Property HideDynForms As Boolean = False
    Public Property PacsLinkFormat As String = ""
    Public Property MRDBlockDays As Integer = 0
    Public Property AutoReqConversion As Boolean = False
    Public Property ShowTimeWiseTabresult As Boolean = False
    Public Property HideDrHomePageData As String = ""
    Public Property DiseasAnalysisPath As String = ""

    Public Property HospitalName As String = ""

    Public Property ShowUserLog As Boolean = False

    ''' <summary>
    ''' A true/false setting stored as the text "false" rather than a Boolean, so code reading it
    ''' has to compare or parse the text.
    ''' </summary>
    Public Property LoadHospitalHeadInDS As String = "false"

    Public Property CheckMedGen As Boolean = False

    ''' <summary>
    ''' With no initializer it starts as False, the Boolean default.
    ''' </summary>
    Public Property CentralStore As Boolean

    Public Property HospitalDecimal As String = ""
    Public Property ShowNSIplist As String = "N"

    Public Property Checkdynentry As Boolean = False

    Public Property EnableCeed As String = "N" 'Defaultly Nursing doc

    Public Property physiodocde As String = "" 'physio doc default
    Public Property physioadvancebookingonschedule As String = "N"
    Public Property physiocrossvisitautoconvert As String = "N"
    Public Property physioipautoscheduledefault As String = "N"
    Public Property DeptwiseTemplates As Boolean = False

    Public Property DrQualificationNewline As String = "N"
    Public Property ShowReferenceDisSumList As Boolean = False
    Public Property ShowTransDisSumList As Boolean = False
    Public Property RadPrintFormatOption As String = "N"
    Public Property ShowPatientTypeInList As String = "N"
    Public Property chkGenericnameonly As Boolean = False 'for displaying medicine generic name only

    Public Property Pharmacywisemedicine As Boolean = False 'for displaying pharmacywise medicine searchview

    Public Property ShowAdmitDateInList As String = "N"
    Public Property HideInvgstPrescRates As String = "N"
    Public Property EnableEauth As String = "N" 'for enable authorization specially insurance
    Public Property ConsultReqToMRD As String = "N" 'for sending consultant request to MRD
    Public Property HmsPath As String = ""
    Public Property Docwisepatremarks As String = "N"

    ''' <summary>
    ''' These six Boolean settings all default to False when not loaded.
    ''' </summary>
    Public Property DsPrescDosNonMand As Boolean = False
    Public Property DsPrescUomNonMand As Boolean = False
    Public Property DsPrescRouteNonMand As Boolean = False
    Public Property DsPrescRmrkNonMand As Boolean = False
    Public Property DsPrescPeriodNonMand As Boolean = False
    Public Property DsPrescTotQtyNonMand As Boolean = False

    Public Property ReadytoViewSMS As String = "N"
    Public Property SMSResendTimeLimitInHrs As Integer = 0
    Public Property ShowRemarksinAllergy As Boolean = False
    Public Property DrugScheduleQtyCheck As String = "N"
    Public Property DsApprDateInstDisDate As Boolean = False
    Public Property hospitalAddMode As String = "N"
    Public Property ShowOtherDiagnosis As Boolean = False
    ''' <summary>
    ''' Unlike most strings here, this property and TaxIncludedInStockValue have no initializer.
    ''' They start as Nothing rather than an empty string, so readers must allow for Nothing.
    ''' </summary>
    Public Property OutletForEMRReq As String
    Public Property TaxIncludedInStockValue As String
    Public Property EmergencyPhoneNumber As String = ""
    Public Property HospitalSlogan As String = ""
    Public Property DisplayBiopsyInfo As String = ""
    Public Property PacsLinkPublic As String = ""
    Public Property EnableActiveMedIPPresc As String = "N"
    Public Property RenameDosageUOM As String = "N"
    Public Property SeparateDrgSchedule As String = "N"
    Public Property PatNoValueinPACS As Boolean = False
    Public Property AutoDrugSChedule As String = "N"
    ''' <summary>
    ''' Starts as DateTime.MinValue, the DateTime default, when no value is loaded.
    ''' </summary>
    Public Property dDsAccessFrom As DateTime
    Public Property SendDischargeMedReqToNS As String = "N"
    Public Property ChatBotDeptGroup As String = "N"
    ''' <summary>
    ''' Defaults to 0, so callers see a zero-day limit whenever no setting is loaded.
    ''' </summary>
    Public Property ProgressNotesEditdays As Integer = 0

End Class
