''' <summary>
''' Holds one doctor's settings as plain fields with public properties. No setter checks, trims or
''' converts its value, so whatever is assigned is what is read back. A new instance carries the
''' starting values given on the fields below.
''' </summary>
Public NotInheritable Class DoctorSettingsDto
    Inherits DTO

    ''' <summary>
    ''' Most text settings start as an empty string rather than Nothing, so string methods work on a
    ''' new instance. Assigning Nothing through the property replaces that empty start with Nothing.
    ''' </summary>
    Private _DoCode As String = ""
    ''' <summary>
    ''' Starts empty. The Visual Basic = operator treats Nothing and "" as equal, so a test such as
    ''' Pharmacy = "" is True on a new instance and also after Nothing has been assigned.
    ''' </summary>
    Private _Pharmacy As String = ""

    ''' <summary>
    ''' A Boolean with no initializer starts False, an Integer starts 0 and a Double starts 0.0.
    ''' These start the same as the fields that spell out = False or = 0.
    ''' </summary>
    Private _ShowAllMedicine As Boolean
    ''' <summary>
    ''' ShowAllGeneric and ShowAllDiagnosis behave like ShowAllMedicine above. Each starts False and
    ''' is set on its own, with no link between the three.
    ''' </summary>
    Private _ShowAllGeneric As Boolean
    Private _ShowAllDiagnosis As Boolean
    ''' <summary>
    ''' Holds whole days only. The hour settings next to it are Double so they can carry part hours.
    ''' </summary>
    Private _DataAccessDays As Integer
    ''' <summary>
    ''' Held as a Double so part hours fit: 1.5 is one hour thirty minutes and 0.25 is fifteen
    ''' minutes. Any value is stored as given, including 0 or a negative number.
    ''' </summary>
    Private _DataBlockHours As Double
    ''' <summary>
    ''' Starts at 0. No lower or upper bound is applied when it is set.
    ''' </summary>
    Private _IdleTimoutMinutes As Integer
    ''' <summary>
    ''' Has no initializer, so it starts False like the ShowAll flags above.
    ''' </summary>
    Private _AutoAdviceNumberCalculation As Boolean
    ''' <summary>
    ''' The day count and the hour count are separate fields. This class never combines them or
    ''' keeps them in step, so 2 days and 6.5 hours stay two independent numbers.
    ''' </summary>
    Private _BlockDataEditDays As Integer
    ''' <summary>
    ''' A Double like DataBlockHours. A sum such as 0.1 + 0.2 is held as 0.30000000000000004, so an
    ''' = test against 0.3 is False, and comparing computed hours needs a tolerance.
    ''' </summary>
    Private _BlockDataEditHours As Double
    Private _ViewDiagnosisInTreatmentSummary As Boolean = False
    ''' <summary>
    ''' This is the only Boolean here that starts True. A new instance has it on until it is set
    ''' otherwise.
    ''' </summary>
    Private _AnyWhereSearch As Boolean = True
    Private _ExternalMedicineDefault As Boolean = False
    ''' <summary>
    ''' Starts at 0, and any integer can be stored.
    ''' </summary>
    Private _FixedConsultPanel As Integer = 0
    ''' <summary>
    ''' Pharmacy, IPPharmacy and ERPharmacy are three separate text settings that all start empty.
    ''' Setting one leaves the others unchanged.
    ''' </summary>
    Private _IPPharmacy As String = ""
    Private _SendMedReqToNS As Boolean = False
    Private _AllergyDisplay As Boolean
    Private _AutoPrescSelection As Boolean = False
    Private _DrugMarkWithoutTime As Boolean = False
    Private _DynamicPageInSentencDisplay As Boolean
    ''' <summary>
    ''' A text flag that starts as "N" rather than a Boolean. The setter accepts any string, so "n",
    ''' "" or Nothing are stored unchanged and none of them equals "N" in a case-sensitive
    ''' comparison.
    ''' </summary>
    Private _DoctorDiagMandatory As String = "N"
    ''' <summary>
    ''' Starts "N" like DoctorDiagMandatory, and the two flags are held and set independently.
    ''' </summary>
    Private _OtherDiagMandatory As String = "N"
    ''' <summary>
    ''' These values are held as text, not numbers. This class neither parses nor range-checks them,
    ''' and the empty start is not a number.
    ''' </summary>
    Private _ApacheAsnSlno As String = ""
    ''' <summary>
    ''' Because these lab values are strings, "7.4" and "7.40" are different stored values and
    ''' compare unequal with =, even though both parse to the same number.
    ''' </summary>
    Private _ArterialpH As String = ""
    Private _SerumSodium As String = ""
    Private _SerumPotassium As String = ""
    ''' <summary>
    ''' A value such as "40%" is stored as written, with the percent sign kept.
    ''' </summary>
    Private _Haematocrit As String = ""
    Private _SerumCreatinineWith As String = ""
    Private _SerumCreatinineWithOut As String = ""
    ''' <summary>
    ''' Stored exactly as assigned, so " 11.5" keeps its leading space and is not equal to "11.5".
    ''' </summary>
    Private _WBC As String = ""
    ''' <summary>
    ''' These flags all start False. Each is independent of the others.
    ''' </summary>
    Private _NsListSelect As Boolean = False
    Private _HideOPResultView As Boolean = False
    Private _HidePrescriptionColumns As Boolean = False
    Private _PrescColumnsMandatory As Boolean = False
    Private _HideDiagnosisMessage As Boolean = False
    Private _HideVerbalAndDrugStatus As Boolean = False
    Private _SetColorForPrescStatus As Boolean = False
    Private _LoadIPPrescriptions As Boolean = False
    Private _DefaultRefTransPatient As Boolean = False
    ''' <summary>
    ''' _ExternalReferrence is text, not one of the Boolean flags around it, and it starts empty.
    ''' </summary>
    Private _ExternalReferrence As String = ""
    ''' <summary>
    ''' AllergyMandatory through ShowConsumableToDrugMarking are further Boolean flags that start
    ''' False, and each is set on its own.
    ''' </summary>
    Private _AllergyMandatory As Boolean = False
    Private _AutoRefresh As Boolean = False
    Private _ShowAllTPRValues As Boolean = False
    Private _ShowConsumableToDrugMarking As Boolean = False
    ''' <summary>
    ''' This flag and EnableDefaultSelDigitalSign are held separately, and each starts False.
    ''' Setting one does not change the other.
    ''' </summary>
    Private _DigitalSignNeeded As Boolean = False
    ''' <summary>
    ''' A text setting placed among Boolean flags. It starts empty.
    ''' </summary>
    Private _DefaultDocLabel As String = ""
    Private _ComplainExamManageFavour As Boolean = False
    Private _HideScheduleTime As Boolean = False
    Private _EnableTextSelection As Boolean = False
    Private _ShowStoreStock As Boolean = False
    Private _ShowStockStatus As Boolean = False

    'CAS 7.5.1 revision
    Private _DisablePharmacySelection As Boolean = False
    Private _DoctrWisePatientSearch As Boolean = False
    Private _HideSecLinevitals As Boolean = False
    ''' <summary>
    ''' Starts at 1, unlike the other integer settings, which start at 0.
    ''' </summary>
    Private _NewPrescTemplateStyle As Integer = 1
    Private _RemarksdosagecolMandatory As Boolean = False
    ''' <summary>
    ''' A text flag with an "N" start, not a Boolean.
    ''' </summary>
    Private _PrescRegLang As String = "N"
    Private _ShowProcViaICD As Boolean = False
    Private _EnableAgeGroupMedBlock As Boolean = False
    Private _ShowSignificantData As Boolean = False
    Private _EnableProcRateEditing As Boolean = False
    Private _LoadPrevDynData As Boolean = False

    'CAS - 7.5.2
    Private _DispToken As String = "N"
    ''' <summary>
    ''' These text flags start as "N". A value that is never assigned keeps that start.
    ''' </summary>
    Private _WithPtno As String = "N"
    Private _WithPtName As String = "N"
    Private _EnableStopConsult As String = "N"
    Private _EnableextHospitalRef As String = "N"

    'CAS - 8.0
    Private _RadiologyType As String = ""
    ''' <summary>
    ''' _ShowRadfavlist, _ShowSecondaryDesc and _ClaimFormAttach start "N", unlike _RadiologyType
    ''' above them, which starts empty.
    ''' </summary>
    Private _ShowRadfavlist As String = "N"
    Private _ShowSecondaryDesc As String = "N"
    Private _ClaimFormAttach As String = "N"

    ''' <summary>
    ''' A Boolean placed before a run of text flags that start "N". It starts False.
    ''' </summary>
    Private _LoadDeptWisePrcdAndMedc As Boolean = False
    ''' <summary>
    ''' PrevInvgstAlert and PrevPrescAlert start "N" and are held separately, like PrevGenericAlert
    ''' further down.
    ''' </summary>
    Private _PrevInvgstAlert As String = "N"
    Private _PrevPrescAlert As String = "N"
    Private _ToothNoInvgst As String = "N"
    Private _TokenDispTV As String = "N"
    Private _LoadHistory As String = "N"
    Private _chkBeingSeenOpt As String = "N"
    ''' <summary>
    ''' A Boolean among the text flags. It has no initializer, so it starts False.
    ''' </summary>
    Private _ShowAllInvgst As Boolean
    Private _ShowLabResultsInRightPanel As String = "N"
    Private _ShowVitalsInRightPanel As String = "N"

    ''' <summary>
    ''' The vital-sign options start as an empty string, not "N". A test against "Y" or "N" matches
    ''' neither on a new instance.
    ''' </summary>
    Private _ChkShowTemperature As String = ""
    Private _ChkShowPulse As String = ""
    Private _ChkShowRespiration As String = ""
    Private _ChkShowBPSBP As String = ""
    Private _ChkShowBPDBP As String = ""
    Private _ChkShowWeight As String = ""
    Private _ChkShowHeight As String = ""
    Private _ChkShowHR As String = ""
    Private _ChkShowBirthWeight As String = ""
    Private _ChkShowWaistCircum As String = ""
    Private _ChkShowHipCircum As String = ""
    Private _ChkShowMidArmCircum As String = ""
    Private _ChkShowHeadNeckCircum As String = ""
    Private _ChkShowSPO As String = ""
    Private _ChkShowCRT As String = ""
    Private _ChkShowBGLevel As String = ""
    Private _ChkShowPainSCore As String = ""
    Private _ChkShowHC As String = ""
    Private _ChkShowAS As String = ""
    Private _ChkShowAG As String = ""
    Private _ChkVitalFavorites As String = ""
    ''' <summary>
    ''' These text settings start empty rather than "N", except PrevGenericAlert, which starts as
    ''' "N".
    ''' </summary>
    Private _ConsultType As String = ""
    Private _SignificantNKA As String = ""
    Private _ShowInvPendingRequest As String = ""
    ''' <summary>
    ''' A Boolean in the middle of this text group, so it starts False rather than empty.
    ''' </summary>
    Private _EnableDuplicatePrescription As Boolean = False
    Private _DisablePharmSendReqSelection As String = ""
    Private _PrevGenericAlert As String = "N"
    Private _Mlcmark As String = ""
    ''' <summary>
    ''' A Boolean that starts False. It is held apart from AllergyMandatory and AllergyDisplay, and
    ''' the three can be set in any combination.
    ''' </summary>
    Private _DisableAllergyAlert As Boolean = False
    ''' <summary>
    ''' Has no initializer, so it starts as Nothing, unlike most text settings here. Reading it
    ''' before it is set needs a Nothing check.
    ''' </summary>
    Private _OrderByToken As String
    ''' <summary>
    ''' _ERPharmacy starts empty, unlike _OrderByToken just above it, which starts as Nothing.
    ''' </summary>
    Private _ERPharmacy As String = ""
    Private _AutoRefVisit As String = ""

    'CAS 7.3.35 revision
    Private _OPPrecUOMNonMandatory As Boolean = False
    ''' <summary>
    ''' These flags and OPPrecRemarkNonMandatory are held separately, and each starts False. Setting
    ''' one leaves the others as they are.
    ''' </summary>
    Private _OPPrecRouteNonMandatory As Boolean = False
    Private _OPPrecPeriodNonMandatory As Boolean = False

    'CAS 7.5.3 revision
    Private _AlleryAlertIfNonConsulted As Boolean = False
    ''' <summary>
    ''' ShowAllFrequency, DefaultPharmacyNotNeeded and VitalDrSpecific, like the flag just above
    ''' them, are separate Booleans that start False.
    ''' </summary>
    Private _ShowAllFrequency As Boolean = False
    Private _DefaultPharmacyNotNeeded As Boolean = False
    Private _VitalDrSpecific As Boolean = False
    ''' <summary>
    ''' Like the next field, this has no initializer and starts as Nothing rather than an empty
    ''' string.
    ''' </summary>
    Private _DepartmentCode As String
    Private _SpecialityName As String
    ''' <summary>
    ''' These text settings start empty. Unlike the "N" flags, they have no set first value.
    ''' </summary>
    Private _DrConsultType As String = ""
    Private _DirectOPDNumber As String = ""
    Private _DisplayPrevOthDiag As String = ""
    Private _DisplayPrevOthAdv As String = ""
    Private _HideTreatmentSummHospitalHead As String = ""
    Private _HideTreatmentSummDrHead As String = ""
    Private _HidePrescHospitalHead As String = ""
    Private _HidePrescDrHead As String = ""
    Private _DisplayOPConsultDatatoDS As String = ""
    ''' <summary>
    ''' Starts at 0. OperationNoteViewFormat is a separate setting that also starts at 0.
    ''' </summary>
    Private _OperationNoteFormat As Integer = 0 '' IPD-Temp-NT-3
    ''' <summary>
    ''' These text settings after OperationNoteFormat also start empty, and each is set without
    ''' affecting the others.
    ''' </summary>
    Private _HideLabresultsInSummary As String = ""
    Private _ExternalLabRequest As String = ""
    Private _ExternalPharmacyRequest As String = ""
    Private _DefaultHistoryDisplay As String = ""
    Private _HistoryAllDepartment As String = ""

    ''' <summary>
    ''' Starts empty, while ShowAppointmentTimeinPatList starts as "N". The two text starts differ.
    ''' </summary>
    Private _ShowAllPharmacyStockInPresc As String = ""
    Private _OPPrecRemarkNonMandatory As Boolean = False
    Private _ShowAppointmentTimeinPatList As String = "N"

    ''' <summary>
    ''' Starts at 365 rather than 0, so a new instance carries a year of days. Any integer is stored
    ''' as given, including 0 or a negative value.
    ''' </summary>
    Private _PrevPrescBackDays As Integer = 365
    Private _HideInvgstRemarksFromOPSummary As String = "N"
    Private _ShowSummaryinTS As String = "Y"
    ''' <summary>
    ''' Like the flag above, these start as "Y", the reverse of the "N" start used by most other
    ''' text flags.
    ''' </summary>
    Private _ShowHistoryinTS As String = "Y"
    Private _ShowIpNotesinTS As String = "Y"
    Private _ShowDischargeSummaryinTS As String = "Y"
    Private _ReviewonMandatory As Boolean = False
    ''' <summary>
    ''' Held separately from OperationNoteFormat, and neither value is checked against the other.
    ''' </summary>
    Private _OperationNoteViewFormat As Integer = 0
    ''' <summary>
    ''' These text flags start as "N".
    ''' </summary>
    Private _ShowNsVerbalOrderinIp As String = "N"
    Private _EnableDefaultSelDigitalSign As Boolean = False
    ''' <summary>
    ''' Starts empty, not "N", so a test against "N" is False on a new instance, unlike the flags
    ''' beside it. It is a separate field from _HideLabresultsInSummary.
    ''' </summary>
    Private _HideLabresultsInSummaryPrint As String = ""
    Private _EnableBroughtDrugIp As String = "N"
    Private _UnhideVisitAndPres As String = "N"
    Private _Showconsultweightage As String = "N"
    ''' <summary>
    ''' Returns the empty start until it is assigned.
    ''' </summary>
    Public Property DoCode() As String
        Get
            Return _DoCode
        End Get
        Set(ByVal value As String)
            ' The setter stores the reference it is given. .NET strings are immutable, so
            ' assigning a new value to the caller's variable later does not change the stored
            ' code.
            _DoCode = value
        End Set
    End Property
    ''' <summary>
    ''' The empty parentheses after the name declare no parameters, so Pharmacy() and Pharmacy name
    ''' the same property to callers.
    ''' </summary>
    Public Property Pharmacy() As String
        Get
            Return _Pharmacy
        End Get
        Set(value As String)
            _Pharmacy = value
        End Set
    End Property

    ''' <summary>
    ''' The setter's value parameter has no ByVal keyword. Visual Basic passes it by value anyway,
    ''' so this property behaves the same as the ones that spell ByVal out.
    ''' </summary>
    Public Property ShowAllMedicine As Boolean
        Get
            Return _ShowAllMedicine
        End Get
        Set(value As Boolean)
            _ShowAllMedicine = value
        End Set
    End Property

    Public Property ShowAllGeneric As Boolean
        Get
            Return _ShowAllGeneric
        End Get
        Set(value As Boolean)
            _ShowAllGeneric = value
        End Set
    End Property

    Public Property ShowAllDiagnosis As Boolean
        Get
            Return _ShowAllDiagnosis
        End Get
        Set(value As Boolean)
            _ShowAllDiagnosis = value
        End Set
    End Property

    ''' <summary>
    ''' An Integer property. When Option Strict is off, a Double assigned here is converted with
    ''' banker's rounding before the setter runs, so 2.5 becomes 2 and 3.5 becomes 4.
    ''' </summary>
    Public Property DataAccessDays As Integer
        Get
            Return _DataAccessDays
        End Get
        Set(value As Integer)
            _DataAccessDays = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the stored Double unchanged. Turning it into minutes is left to the caller, for
    ''' example 2.25 * 60 = 135 minutes.
    ''' </summary>
    Public Property DataBlockHours As Double
        Get
            Return _DataBlockHours
        End Get
        Set(value As Double)
            _DataBlockHours = value
        End Set
    End Property

    ''' <summary>
    ''' When a wider value such as a Long of 3000000000 is assigned, the conversion to Integer
    ''' throws an OverflowException before the setter runs, so the stored minutes keep their
    ''' previous value.
    ''' </summary>
    Public Property IdleTimoutMinutes As Integer
        Get
            Return _IdleTimoutMinutes
        End Get
        Set(value As Integer)
            _IdleTimoutMinutes = value
        End Set
    End Property

    ''' <summary>
    ''' Returns False until set. This class computes no number itself, so the flag only records a
    ''' choice for other code to read.
    ''' </summary>
    Public Property AutoAdviceNumberCalculation As Boolean
        Get
            Return _AutoAdviceNumberCalculation
        End Get
        Set(value As Boolean)
            _AutoAdviceNumberCalculation = value
        End Set
    End Property


    ''' <summary>
    ''' No member here adds days and hours together. A caller that wants one span for 2 days and 6.5
    ''' hours has to work out 2 * 24 + 6.5 = 54.5 hours itself.
    ''' </summary>
    Public Property BlockDataEditDays As Integer
        Get
            Return _BlockDataEditDays
        End Get
        Set(value As Integer)
            _BlockDataEditDays = value
        End Set
    End Property

    ''' <summary>
    ''' Stores the Double as given, so a negative value or NaN is kept, because the setter makes no
    ''' check.
    ''' </summary>
    Public Property BlockDataEditHours As Double
        Get
            Return _BlockDataEditHours
        End Get
        Set(value As Double)
            _BlockDataEditHours = value
        End Set
    End Property

    ''' <summary>
    ''' Independent of ShowSummaryinTS and the three text flags after it, which start "Y", while
    ''' this Boolean starts False.
    ''' </summary>
    Public Property ViewDiagnosisInTreatmentSummary As Boolean
        Get
            Return _ViewDiagnosisInTreatmentSummary
        End Get
        Set(value As Boolean)
            _ViewDiagnosisInTreatmentSummary = value
        End Set
    End Property

    Public Property AnyWhereSearch As Boolean
        Get
            Return _AnyWhereSearch
        End Get
        Set(value As Boolean)
            _AnyWhereSearch = value
        End Set
    End Property


    Public Property ExternalMedicineDefault As Boolean
        Get
            Return _ExternalMedicineDefault
        End Get

        Set(ByVal value As Boolean)
            _ExternalMedicineDefault = value
        End Set
    End Property


    ''' <summary>
    ''' An Integer, not a Boolean. If it is read as a flag through CBool, every non-zero number,
    ''' including a negative one, becomes True and only 0 becomes False.
    ''' </summary>
    Public Property FixedConsultPanel As Integer
        Get
            Return _FixedConsultPanel
        End Get
        Set(ByVal value As Integer)
            _FixedConsultPanel = value
        End Set
    End Property


    Public Property IPPharmacy() As String
        Get
            Return _IPPharmacy
        End Get
        Set(value As String)
            _IPPharmacy = value
        End Set
    End Property
    Public Property SendMedReqToNS As Boolean

        Get
            Return _SendMedReqToNS
        End Get

        Set(ByVal value As Boolean)
            _SendMedReqToNS = value
        End Set
    End Property


    Public Property AllergyDisplay As Boolean

        Get
            Return _AllergyDisplay
        End Get

        Set(ByVal value As Boolean)
            _AllergyDisplay = value
        End Set
    End Property

    Public Property AutoPrescSelection As Boolean

        Get
            Return _AutoPrescSelection
        End Get

        Set(ByVal value As Boolean)
            _AutoPrescSelection = value
        End Set
    End Property

    Public Property DrugMarkWithoutTime As Boolean

        Get
            Return _DrugMarkWithoutTime
        End Get

        Set(ByVal value As Boolean)
            _DrugMarkWithoutTime = value
        End Set
    End Property

    Public Property DynamicPageInSentencDisplay As Boolean

        Get
            Return _DynamicPageInSentencDisplay
        End Get

        Set(ByVal value As Boolean)
            _DynamicPageInSentencDisplay = value
        End Set
    End Property

    ''' <summary>
    ''' Stores any string. Nothing here limits it to "Y" or "N".
    ''' </summary>
    Public Property DoctorDiagMandatory As String

        Get
            Return _DoctorDiagMandatory
        End Get

        Set(ByVal value As String)
            _DoctorDiagMandatory = value
        End Set
    End Property

    ''' <summary>
    ''' Holds any string, like DoctorDiagMandatory. Under the default binary comparison a lower-case
    ''' "y" does not equal "Y", so a caller testing for "Y" and "N" can meet values that match
    ''' neither.
    ''' </summary>
    Public Property OtherDiagMandatory As String

        Get
            Return _OtherDiagMandatory
        End Get

        Set(ByVal value As String)
            _OtherDiagMandatory = value
        End Set
    End Property

#Region "CAS Revision 3.0"

    ''' <summary>
    ''' A serial held as text, so "007" and "7" are stored and compared as different strings.
    ''' </summary>
    Public Property ApacheAsnSlno As String

        Get
            Return _ApacheAsnSlno
        End Get

        Set(ByVal value As String)
            _ApacheAsnSlno = value
        End Set
    End Property

    Public Property ArterialpH As String

        Get
            Return _ArterialpH
        End Get

        Set(ByVal value As String)
            _ArterialpH = value
        End Set
    End Property

    ''' <summary>
    ''' Returns Nothing if Nothing was assigned. A = "" test then still succeeds, but calling a
    ''' string method such as Trim on the result throws a NullReferenceException.
    ''' </summary>
    Public Property SerumSodium As String

        Get
            Return _SerumSodium
        End Get

        Set(ByVal value As String)
            _SerumSodium = value
        End Set
    End Property

    Public Property SerumPotassium As String

        Get
            Return _SerumPotassium
        End Get

        Set(ByVal value As String)
            _SerumPotassium = value
        End Set
    End Property

    Public Property Haematocrit As String

        Get
            Return _Haematocrit
        End Get

        Set(ByVal value As String)
            _Haematocrit = value
        End Set
    End Property

    Public Property SerumCreatinineWith As String

        Get
            Return _SerumCreatinineWith
        End Get

        Set(ByVal value As String)
            _SerumCreatinineWith = value
        End Set
    End Property

    ''' <summary>
    ''' SerumCreatinineWith and SerumCreatinineWithOut are two separate strings, and setting one
    ''' never fills or clears the other.
    ''' </summary>
    Public Property SerumCreatinineWithOut As String

        Get
            Return _SerumCreatinineWithOut
        End Get

        Set(ByVal value As String)
            _SerumCreatinineWithOut = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the text last stored, so after WBC = "11.5" a caller has to parse it, for example
    ''' with Double.TryParse, before comparing it with a number.
    ''' </summary>
    Public Property WBC As String

        Get
            Return _WBC
        End Get

        Set(ByVal value As String)
            _WBC = value
        End Set
    End Property

#End Region

#Region "Cas-30/12/2010"
    Public Property NsListSelect As Boolean
        Get
            Return _NsListSelect
        End Get
        Set(ByVal value As Boolean)
            _NsListSelect = value
        End Set
    End Property

    Public Property HideOPResultView As Boolean
        Get
            Return _HideOPResultView
        End Get
        Set(ByVal value As Boolean)
            _HideOPResultView = value
        End Set
    End Property

    Public Property HidePrescriptionColumns As Boolean
        Get
            Return _HidePrescriptionColumns
        End Get
        Set(ByVal value As Boolean)
            _HidePrescriptionColumns = value
        End Set
    End Property

    ''' <summary>
    ''' Held apart from HidePrescriptionColumns, so both can be True at once. This class does
    ''' nothing to resolve that combination.
    ''' </summary>
    Public Property PrescColumnsMandatory As Boolean
        Get
            Return _PrescColumnsMandatory
        End Get
        Set(ByVal value As Boolean)
            _PrescColumnsMandatory = value
        End Set
    End Property

    Public Property HideDiagnosisMessage As Boolean
        Get
            Return _HideDiagnosisMessage
        End Get
        Set(ByVal value As Boolean)
            _HideDiagnosisMessage = value
        End Set
    End Property

    Public Property HideVerbalAndDrugStatus As Boolean
        Get
            Return _HideVerbalAndDrugStatus
        End Get
        Set(ByVal value As Boolean)
            _HideVerbalAndDrugStatus = value
        End Set
    End Property

    Public Property SetColorForPrescStatus As Boolean
        Get
            Return _SetColorForPrescStatus
        End Get
        Set(ByVal value As Boolean)
            _SetColorForPrescStatus = value
        End Set
    End Property

    Public Property LoadIPPrescriptions As Boolean
        Get
            Return _LoadIPPrescriptions
        End Get
        Set(ByVal value As Boolean)
            _LoadIPPrescriptions = value
        End Set
    End Property

    Public Property DefaultRefTransPatient As Boolean
        Get
            Return _DefaultRefTransPatient
        End Get
        Set(ByVal value As Boolean)
            _DefaultRefTransPatient = value
        End Set
    End Property

    ''' <summary>
    ''' The only text property in this run of Booleans, and it returns "" until it is set.
    ''' </summary>
    Public Property ExternalReferrence As String
        Get
            Return _ExternalReferrence
        End Get
        Set(ByVal value As String)
            _ExternalReferrence = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Independent of DisableAllergyAlert and AllergyDisplay, so each of the three keeps whatever
    ''' value was last assigned to it.
    ''' </summary>
    Public Property AllergyMandatory As Boolean
        Get
            Return _AllergyMandatory
        End Get
        Set(ByVal value As Boolean)
            _AllergyMandatory = value
        End Set
    End Property

    Public Property AutoRefresh As Boolean
        Get
            Return _AutoRefresh
        End Get
        Set(ByVal value As Boolean)
            _AutoRefresh = value
        End Set
    End Property

    Public Property ShowAllTPRValues As Boolean
        Get
            Return _ShowAllTPRValues
        End Get
        Set(ByVal value As Boolean)
            _ShowAllTPRValues = value
        End Set
    End Property

    Public Property ShowConsumableToDrugMarking As Boolean
        Get
            Return _ShowConsumableToDrugMarking
        End Get
        Set(ByVal value As Boolean)
            _ShowConsumableToDrugMarking = value
        End Set
    End Property

    Public Property DigitalSignNeeded As Boolean
        Get
            Return _DigitalSignNeeded
        End Get
        Set(ByVal value As Boolean)
            _DigitalSignNeeded = value
        End Set
    End Property

    Public Property DefaultDocLabel As String
        Get
            Return _DefaultDocLabel
        End Get
        Set(ByVal value As String)
            _DefaultDocLabel = value
        End Set
    End Property

    Public Property ComplainExamManageFavour As Boolean
        Get
            Return _ComplainExamManageFavour
        End Get
        Set(ByVal value As Boolean)
            _ComplainExamManageFavour = value
        End Set
    End Property

    Public Property HideScheduleTime As Boolean
        Get
            Return _HideScheduleTime
        End Get
        Set(ByVal value As Boolean)
            _HideScheduleTime = value
        End Set
    End Property 'CAS - 25139

    Public Property EnableTextSelection As Boolean
        Get
            Return _EnableTextSelection
        End Get
        Set(ByVal value As Boolean)
            _EnableTextSelection = value
        End Set
    End Property

    Public Property ShowStoreStock As Boolean
        Get
            Return _ShowStoreStock
        End Get
        Set(ByVal value As Boolean)
            _ShowStoreStock = value
        End Set
    End Property

    ''' <summary>
    ''' ShowStoreStock and ShowStockStatus are separate flags, and turning one on leaves the other
    ''' False.
    ''' </summary>
    Public Property ShowStockStatus As Boolean 'Show Stock Status
        Get
            Return _ShowStockStatus
        End Get
        Set(ByVal value As Boolean)
            _ShowStockStatus = value
        End Set
    End Property

    'CAS 7.5.1 revision
    Public Property DisablePharmacySelection As Boolean
        Get
            ' Returns False until it is set. Setting it does not touch Pharmacy, IPPharmacy or
            ' ERPharmacy.
            Return _DisablePharmacySelection
        End Get
        Set(ByVal value As Boolean)
            _DisablePharmacySelection = value
        End Set
    End Property

    ''' <summary>
    ''' Separate from AnyWhereSearch. A new instance has AnyWhereSearch True and this flag False,
    ''' and setting one leaves the other unchanged.
    ''' </summary>
    Public Property DoctrWisePatientSearch As Boolean
        Get
            Return _DoctrWisePatientSearch
        End Get
        Set(ByVal value As Boolean)
            _DoctrWisePatientSearch = value
        End Set
    End Property

    Public Property HideSecLinevitals As Boolean
        Get
            Return _HideSecLinevitals
        End Get
        Set(ByVal value As Boolean)
            _HideSecLinevitals = value
        End Set
    End Property

    ''' <summary>
    ''' Returns 1 until it is assigned.
    ''' </summary>
    Public Property NewPrescTemplateStyle As Integer
        Get
            Return _NewPrescTemplateStyle
        End Get
        Set(ByVal value As Integer)
            ' Any Integer is kept, so assigning 0 or 2 replaces the start of 1, and a later read
            ' returns that number.
            _NewPrescTemplateStyle = value
        End Set
    End Property

    ''' <summary>
    ''' Separate from PrescColumnsMandatory and OPPrecRemarkNonMandatory. All three are stored as
    ''' given, so a mandatory flag and a non-mandatory flag can both be True at the same time.
    ''' </summary>
    Public Property RemarksdosagecolMandatory As Boolean
        Get
            Return _RemarksdosagecolMandatory
        End Get
        Set(ByVal value As Boolean)
            _RemarksdosagecolMandatory = value
        End Set
    End Property

    ''' <summary>
    ''' Assigning "Y" and reading it back returns "Y". Assigning " Y" returns " Y" with the space,
    ''' which no longer equals "Y".
    ''' </summary>
    Public Property PrescRegLang As String
        Get
            Return _PrescRegLang
        End Get
        Set(ByVal value As String)
            _PrescRegLang = value
        End Set
    End Property 'Prescription Regional Language

    Public Property ShowProcViaICD As Boolean
        Get
            Return _ShowProcViaICD
        End Get
        Set(ByVal value As Boolean)
            _ShowProcViaICD = value
        End Set
    End Property

    Public Property EnableAgeGroupMedBlock As Boolean
        Get
            Return _EnableAgeGroupMedBlock
        End Get
        Set(ByVal value As Boolean)
            _EnableAgeGroupMedBlock = value
        End Set
    End Property

    ''' <summary>
    ''' ShowSignificantData is a Boolean, while SignificantNKA further down is text that starts
    ''' empty, and the two are not linked.
    ''' </summary>
    Public Property ShowSignificantData As Boolean
        Get
            Return _ShowSignificantData
        End Get
        Set(ByVal value As Boolean)
            _ShowSignificantData = value
        End Set
    End Property

    'CAS - 7.5.1 Revision - BLUE Release - 01-03-2016 Build 
    Public Property EnableProcRateEditing As Boolean
        Get
            Return _EnableProcRateEditing
        End Get
        Set(ByVal value As Boolean)
            _EnableProcRateEditing = value
        End Set
    End Property

    Public Property LoadPrevDynData As Boolean
        Get
            Return _LoadPrevDynData
        End Get
        Set(ByVal value As Boolean)
            _LoadPrevDynData = value
        End Set
    End Property

    'CAS - 7.5.2 
    Public Property DispToken As String
        Get
            ' Returns "N" until it is assigned. DispToken and TokenDispTV have separate fields, so
            ' one can be "Y" while the other stays "N".
            Return _DispToken
        End Get
        Set(ByVal value As String)
            _DispToken = value
        End Set
    End Property


    Public Property WithPtno As String
        Get
            Return _WithPtno
        End Get
        Set(ByVal value As String)
            _WithPtno = value
        End Set
    End Property

    ''' <summary>
    ''' WithPtno and WithPtName are set one at a time, and nothing ties them, so both may be "Y",
    ''' both "N" or one of each.
    ''' </summary>
    Public Property WithPtName As String
        Get
            Return _WithPtName
        End Get
        Set(ByVal value As String)
            _WithPtName = value
        End Set
    End Property

    Public Property EnableStopConsult As String
        Get
            Return _EnableStopConsult
        End Get
        Set(ByVal value As String)
            _EnableStopConsult = value
        End Set
    End Property

    Public Property EnableextHospitalRef As String
        Get
            Return _EnableextHospitalRef
        End Get
        Set(ByVal value As String)
            _EnableextHospitalRef = value
        End Set
    End Property

    'CAS - 8.0
    Public Property RadiologyType As String
        Get
            ' Returns "" on a new instance, so neither = "Y" nor = "N" holds until it is set.
            Return _RadiologyType
        End Get
        Set(ByVal value As String)
            _RadiologyType = value
        End Set
    End Property

    Public Property ShowRadfavlist As String
        Get
            Return _ShowRadfavlist
        End Get
        Set(ByVal value As String)
            _ShowRadfavlist = value
        End Set
    End Property
    Public Property ShowSecondaryDesc As String
        Get
            Return _ShowSecondaryDesc
        End Get
        Set(ByVal value As String)
            _ShowSecondaryDesc = value
        End Set
    End Property
    Public Property ClaimFormAttach As String
        Get
            Return _ClaimFormAttach
        End Get
        Set(ByVal value As String)
            _ClaimFormAttach = value
        End Set
    End Property
    'CAS - 7.5.5
    Public Property LoadDeptWisePrcdAndMedc As Boolean
        Get
            Return _LoadDeptWisePrcdAndMedc
        End Get
        Set(ByVal value As Boolean)
            _LoadDeptWisePrcdAndMedc = value
        End Set
    End Property

    Public Property PrevInvgstAlert As String
        Get
            Return _PrevInvgstAlert
        End Get
        Set(ByVal value As String)
            _PrevInvgstAlert = value
        End Set
    End Property

    Public Property PrevPrescAlert As String
        Get
            Return _PrevPrescAlert
        End Get
        Set(ByVal value As String)
            _PrevPrescAlert = value
        End Set
    End Property

    Public Property ToothNoInvgst As String
        Get
            Return _ToothNoInvgst
        End Get
        Set(ByVal value As String)
            _ToothNoInvgst = value
        End Set
    End Property

    Public Property TokenDispTV As String
        Get
            Return _TokenDispTV
        End Get
        Set(ByVal value As String)
            _TokenDispTV = value
        End Set
    End Property

    ''' <summary>
    ''' Returns "N" until it is set. DefaultHistoryDisplay and HistoryAllDepartment further down are
    ''' separate text settings that start empty instead.
    ''' </summary>
    Public Property LoadHistory As String
        Get
            Return _LoadHistory
        End Get
        Set(ByVal value As String)
            _LoadHistory = value
        End Set
    End Property

    ''' <summary>
    ''' The lower-case name is used as it stands. Visual Basic matches identifiers without regard to
    ''' case, so chkBeingSeenOpt and ChkBeingSeenOpt refer to this same member.
    ''' </summary>
    Public Property chkBeingSeenOpt As String
        Get
            Return _chkBeingSeenOpt
        End Get
        Set(ByVal value As String)
            _chkBeingSeenOpt = value
        End Set
    End Property

    ''' <summary>
    ''' A Boolean among text flags, so callers assign True or False here. Converting the string "Y"
    ''' to Boolean raises an InvalidCastException.
    ''' </summary>
    Public Property ShowAllInvgst As Boolean
        Get
            Return _ShowAllInvgst
        End Get
        Set(ByVal value As Boolean)
            _ShowAllInvgst = value
        End Set
    End Property

    Public Property ShowLabResultsInRightPanel As String
        Get
            Return _ShowLabResultsInRightPanel
        End Get
        Set(ByVal value As String)
            _ShowLabResultsInRightPanel = value
        End Set
    End Property

    Public Property ShowVitalsInRightPanel As String
        Get
            Return _ShowVitalsInRightPanel
        End Get
        Set(ByVal value As String)
            _ShowVitalsInRightPanel = value
        End Set
    End Property

    ''' <summary>
    ''' Each vital option has its own field, so setting ChkShowTemperature to "Y" leaves
    ''' ChkShowPulse and the rest at "".
    ''' </summary>
    Public Property ChkShowTemperature As String
        Get
            Return _ChkShowTemperature
        End Get
        Set(ByVal value As String)
            _ChkShowTemperature = value
        End Set
    End Property

    Public Property ChkShowPulse As String
        Get
            Return _ChkShowPulse
        End Get
        Set(ByVal value As String)
            _ChkShowPulse = value
        End Set
    End Property

    Public Property ChkShowRespiration As String
        Get
            Return _ChkShowRespiration
        End Get
        Set(ByVal value As String)
            _ChkShowRespiration = value
        End Set
    End Property

    Public Property ChkShowBPSBP As String
        Get
            Return _ChkShowBPSBP
        End Get
        Set(ByVal value As String)
            _ChkShowBPSBP = value
        End Set
    End Property

    ''' <summary>
    ''' ChkShowBPSBP and ChkShowBPDBP are separate, so one can be "Y" while the other stays empty.
    ''' </summary>
    Public Property ChkShowBPDBP As String
        Get
            Return _ChkShowBPDBP
        End Get
        Set(ByVal value As String)
            _ChkShowBPDBP = value
        End Set
    End Property

    Public Property ChkShowWeight As String
        Get
            Return _ChkShowWeight
        End Get
        Set(ByVal value As String)
            _ChkShowWeight = value
        End Set
    End Property

    ''' <summary>
    ''' ChkShowWeight and ChkShowHeight are stored apart, and neither value is derived from the
    ''' other.
    ''' </summary>
    Public Property ChkShowHeight As String
        Get
            Return _ChkShowHeight
        End Get
        Set(ByVal value As String)
            _ChkShowHeight = value
        End Set
    End Property

    Public Property ChkShowHR As String
        Get
            Return _ChkShowHR
        End Get
        Set(ByVal value As String)
            _ChkShowHR = value
        End Set
    End Property

    Public Property ChkShowBirthWeight As String
        Get
            Return _ChkShowBirthWeight
        End Get
        Set(ByVal value As String)
            _ChkShowBirthWeight = value
        End Set
    End Property

    ''' <summary>
    ''' The waist, hip, mid-arm and head-neck options are four separate fields. Each starts as ""
    ''' and is set on its own.
    ''' </summary>
    Public Property ChkShowWaistCircum As String
        Get
            Return _ChkShowWaistCircum
        End Get
        Set(ByVal value As String)
            _ChkShowWaistCircum = value
        End Set
    End Property

    Public Property ChkShowHipCircum As String
        Get
            Return _ChkShowHipCircum
        End Get
        Set(ByVal value As String)
            _ChkShowHipCircum = value
        End Set
    End Property

    Public Property ChkShowMidArmCircum As String
        Get
            Return _ChkShowMidArmCircum
        End Get
        Set(ByVal value As String)
            _ChkShowMidArmCircum = value
        End Set
    End Property

    Public Property ChkShowHeadNeckCircum As String
        Get
            Return _ChkShowHeadNeckCircum
        End Get
        Set(ByVal value As String)
            _ChkShowHeadNeckCircum = value
        End Set
    End Property

    Public Property ChkShowSPO As String 'CAS 7.5.4 Revision
        Get
            Return _ChkShowSPO
        End Get
        Set(ByVal value As String)
            _ChkShowSPO = value
        End Set
    End Property

    Public Property ChkShowCRT As String
        Get
            Return _ChkShowCRT
        End Get
        Set(ByVal value As String)
            _ChkShowCRT = value
        End Set
    End Property

    Public Property ChkShowBGLevel As String 'TFS-11377
        Get
            Return _ChkShowBGLevel
        End Get
        Set(ByVal value As String)
            _ChkShowBGLevel = value
        End Set
    End Property

    Public Property ChkShowPainSCore As String
        Get
            Return _ChkShowPainSCore
        End Get
        Set(ByVal value As String)
            _ChkShowPainSCore = value
        End Set
    End Property

    Public Property ChkShowHC As String
        Get
            Return _ChkShowHC
        End Get
        Set(ByVal value As String)
            _ChkShowHC = value
        End Set
    End Property
    Public Property ChkShowAS As String
        Get
            Return _ChkShowAS
        End Get
        Set(ByVal value As String)
            _ChkShowAS = value
        End Set
    End Property

    Public Property ChkShowAG As String
        Get
            Return _ChkShowAG
        End Get
        Set(ByVal value As String)
            _ChkShowAG = value
        End Set
    End Property
    ''' <summary>
    ''' Starts as "" like the ChkShow options before it, and it is text, not a Boolean.
    ''' </summary>
    Public Property ChkVitalFavorites As String
        Get
            Return _ChkVitalFavorites
        End Get
        Set(ByVal value As String)
            _ChkVitalFavorites = value
        End Set
    End Property
    ''' <summary>
    ''' ConsultType and DrConsultType, further down, are two separate text fields, so setting one
    ''' leaves the other as it was.
    ''' </summary>
    Public Property ConsultType As String
        Get
            Return _ConsultType
        End Get
        Set(ByVal value As String)
            _ConsultType = value
        End Set
    End Property
    Public Property SignificantNKA As String
        Get
            Return _SignificantNKA
        End Get
        Set(ByVal value As String)
            _SignificantNKA = value
        End Set
    End Property
    Public Property ShowInvPendingRequest As String
        Get
            Return _ShowInvPendingRequest
        End Get
        Set(ByVal value As String)
            _ShowInvPendingRequest = value
        End Set
    End Property
    ''' <summary>
    ''' A Boolean among text settings, so it starts False rather than empty.
    ''' </summary>
    Public Property EnableDuplicatePrescription As Boolean
        Get
            Return _EnableDuplicatePrescription
        End Get
        Set(ByVal value As Boolean)
            _EnableDuplicatePrescription = value
        End Set
    End Property
    ''' <summary>
    ''' Text, not Boolean, unlike DisablePharmacySelection, so a new instance returns "" rather than
    ''' False or "N".
    ''' </summary>
    Public Property DisablePharmSendReqSelection As String
        Get
            Return _DisablePharmSendReqSelection
        End Get
        Set(ByVal value As String)
            _DisablePharmSendReqSelection = value
        End Set
    End Property
    ''' <summary>
    ''' Returns "N" until it is set, the same start as PrevInvgstAlert and PrevPrescAlert, each of
    ''' which is held separately.
    ''' </summary>
    Public Property PrevGenericAlert As String
        Get
            Return _PrevGenericAlert
        End Get
        Set(ByVal value As String)
            _PrevGenericAlert = value
        End Set
    End Property
    ''' <summary>
    ''' Text that starts empty, so a new instance returns "" rather than "N".
    ''' </summary>
    Public Property Mlcmark As String 'CAs=43579
        Get
            Return _Mlcmark
        End Get
        Set(ByVal value As String)
            _Mlcmark = value
        End Set
    End Property
    Public Property DisableAllergyAlert As Boolean
        Get
            Return _DisableAllergyAlert
        End Get
        Set(ByVal value As Boolean)
            _DisableAllergyAlert = value
        End Set
    End Property
    ' IP Token Display Order From Order
    Public Property OrderByToken As String
        Get
            ' On a new instance OrderByToken = "" is still True under the = operator, but
            ' OrderByToken.Length throws a NullReferenceException until a value is assigned.
            Return _OrderByToken
        End Get
        Set(ByVal value As String)
            _OrderByToken = value
        End Set
    End Property

    Public Property ERPharmacy As String 'CAs=23361
        Get
            Return _ERPharmacy
        End Get
        Set(ByVal value As String)
            _ERPharmacy = value
        End Set
    End Property

    Public Property AutoRefVisit As String 'CAs=23361
        Get
            Return _AutoRefVisit
        End Get
        Set(ByVal value As String)
            _AutoRefVisit = value
        End Set
    End Property '#-------------------------------------------------------------------------BLUE - 7.3.35 Revisions.-------------------------------------------------------------------------
    Public Property OPPrecUOMNonMandatory As Boolean
        Get
            Return _OPPrecUOMNonMandatory
        End Get
        Set(ByVal value As Boolean)
            _OPPrecUOMNonMandatory = value
        End Set
    End Property

    Public Property OPPrecRouteNonMandatory As Boolean
        Get
            Return _OPPrecRouteNonMandatory
        End Get
        Set(ByVal value As Boolean)
            _OPPrecRouteNonMandatory = value
        End Set
    End Property

    Public Property OPPrecPeriodNonMandatory As Boolean
        Get
            Return _OPPrecPeriodNonMandatory
        End Get
        Set(ByVal value As Boolean)
            _OPPrecPeriodNonMandatory = value
        End Set
    End Property
    '#-------------------------------------------------------------------------end.--------------------------------------------------------------------------------------
    Public Property AlleryAlertIfNonConsulted As Boolean
        Get
            Return _AlleryAlertIfNonConsulted
        End Get
        Set(ByVal value As Boolean)
            _AlleryAlertIfNonConsulted = value
        End Set
    End Property

    Public Property ShowAllFrequency As Boolean
        Get
            Return _ShowAllFrequency
        End Get
        Set(ByVal value As Boolean)
            _ShowAllFrequency = value
        End Set
    End Property

    ''' <summary>
    ''' Stored apart from Pharmacy. A True here does not blank the Pharmacy text, and a filled
    ''' Pharmacy does not turn this flag off.
    ''' </summary>
    Public Property DefaultPharmacyNotNeeded As Boolean
        Get
            Return _DefaultPharmacyNotNeeded
        End Get
        Set(ByVal value As Boolean)
            _DefaultPharmacyNotNeeded = value
        End Set
    End Property

    Public Property VitalDrSpecific As Boolean
        Get
            Return _VitalDrSpecific
        End Get
        Set(ByVal value As Boolean)
            _VitalDrSpecific = value
        End Set
    End Property

    ''' <summary>
    ''' The setter comes before the getter here. Visual Basic accepts either order, and the property
    ''' behaves like the others. It returns Nothing until it is assigned.
    ''' </summary>
    Public Property DepartmentCode As String
        Set(ByVal value As String)
            _DepartmentCode = value
        End Set
        Get
            Return _DepartmentCode
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing until it is assigned, because its field has no initializer.
    ''' </summary>
    Public Property SpecialityName As String
        Get
            Return _SpecialityName
        End Get
        Set(ByVal value As String)
            _SpecialityName = value
        End Set
    End Property

    Public Property DrConsultType As String
        Get
            Return _DrConsultType
        End Get
        Set(ByVal value As String)
            _DrConsultType = value
        End Set
    End Property

    ''' <summary>
    ''' A number held as text, so "0012" keeps its leading zeros because nothing converts it.
    ''' </summary>
    Public Property DirectOPDNumber As String
        Get
            Return _DirectOPDNumber
        End Get
        Set(ByVal value As String)
            _DirectOPDNumber = value
        End Set
    End Property
    Public Property DisplayPrevOthDiag As String
        Get
            Return _DisplayPrevOthDiag
        End Get
        Set(ByVal value As String)
            _DisplayPrevOthDiag = value
        End Set
    End Property

    ''' <summary>
    ''' DisplayPrevOthDiag and DisplayPrevOthAdv are separate text settings that both start empty.
    ''' </summary>
    Public Property DisplayPrevOthAdv As String
        Get
            Return _DisplayPrevOthAdv
        End Get
        Set(ByVal value As String)
            _DisplayPrevOthAdv = value
        End Set
    End Property

    'CAS -26439/OP - Printing Options
    Public Property HideTreatmentSummHospitalHead As String
        Get
            ' The four Hide...Head properties each have their own field. Assigning
            ' HideTreatmentSummHospitalHead leaves HideTreatmentSummDrHead, HidePrescHospitalHead
            ' and HidePrescDrHead as they were.
            Return _HideTreatmentSummHospitalHead
        End Get
        Set(ByVal value As String)
            _HideTreatmentSummHospitalHead = value
        End Set
    End Property
    Public Property HideTreatmentSummDrHead As String
        Get
            Return _HideTreatmentSummDrHead
        End Get
        Set(ByVal value As String)
            _HideTreatmentSummDrHead = value
        End Set
    End Property
    Public Property HidePrescHospitalHead As String
        Get
            Return _HidePrescHospitalHead
        End Get
        Set(ByVal value As String)
            _HidePrescHospitalHead = value
        End Set
    End Property
    Public Property HidePrescDrHead As String
        Get
            Return _HidePrescDrHead
        End Get
        Set(ByVal value As String)
            _HidePrescDrHead = value
        End Set
    End Property
    Public Property DisplayOPConsultDatatoDS As String
        Get
            Return _DisplayOPConsultDatatoDS
        End Get
        Set(ByVal value As String)
            _DisplayOPConsultDatatoDS = value
        End Set
    End Property
    'IPD-Temp-NT-3 Dyn Selection
    Public Property OperationNoteFormat As Integer
        Get
            Return _OperationNoteFormat
        End Get
        Set(ByVal value As Integer)
            _OperationNoteFormat = value
        End Set
    End Property

    ''' <summary>
    ''' Separate from HideLabresultsInSummaryPrint. Both start empty, and one can be "Y" while the
    ''' other is not.
    ''' </summary>
    Public Property HideLabresultsInSummary As String
        Get
            Return _HideLabresultsInSummary
        End Get
        Set(ByVal value As String)
            _HideLabresultsInSummary = value
        End Set
    End Property

    Public Property ExternalLabRequest As String
        Get
            Return _ExternalLabRequest
        End Get
        Set(ByVal value As String)
            _ExternalLabRequest = value
        End Set
    End Property

    ''' <summary>
    ''' ExternalLabRequest and ExternalPharmacyRequest are held apart, and each starts empty.
    ''' </summary>
    Public Property ExternalPharmacyRequest As String
        Get
            Return _ExternalPharmacyRequest
        End Get
        Set(ByVal value As String)
            _ExternalPharmacyRequest = value
        End Set
    End Property

    Public Property DefaultHistoryDisplay As String
        Get
            Return _DefaultHistoryDisplay
        End Get
        Set(ByVal value As String)
            _DefaultHistoryDisplay = value
        End Set
    End Property

    Public Property HistoryAllDepartment As String
        Get
            Return _HistoryAllDepartment
        End Get
        Set(ByVal value As String)
            _HistoryAllDepartment = value
        End Set
    End Property

    ''' <summary>
    ''' Because it starts empty, a check against "N" is False on a new instance, unlike the text
    ''' flags that start "N".
    ''' </summary>
    Public Property ShowAllPharmacyStockInPresc As String  'Show all pharmacy stock in OP prescription
        Get
            Return _ShowAllPharmacyStockInPresc
        End Get
        Set(ByVal value As String)
            _ShowAllPharmacyStockInPresc = value
        End Set
    End Property

    Public Property OPPrecRemarkNonMandatory As Boolean 'OP Prescription Remark non mandatory
        Get
            Return _OPPrecRemarkNonMandatory
        End Get
        Set(ByVal value As Boolean)
            _OPPrecRemarkNonMandatory = value
        End Set
    End Property
    Public Property ShowAppointmentTimeinPatList As String
        Get
            Return _ShowAppointmentTimeinPatList
        End Get
        Set(ByVal value As String)
            _ShowAppointmentTimeinPatList = value
        End Set
    End Property

    ''' <summary>
    ''' Returns 365 until it is assigned.
    ''' </summary>
    Public Property PrevPrescBackDays As Integer
        Get
            ' Returned exactly as stored. If a caller passes it to DateTime.AddDays as a negative
            ' count to go back, a negative stored value moves the date forward instead.
            Return _PrevPrescBackDays
        End Get
        Set(ByVal value As Integer)
            _PrevPrescBackDays = value
        End Set
    End Property
    Public Property HideInvgstRemarksFromOPSummary As String
        Get
            Return _HideInvgstRemarksFromOPSummary
        End Get
        Set(ByVal value As String)
            _HideInvgstRemarksFromOPSummary = value
        End Set
    End Property
    ''' <summary>
    ''' Returns "Y" until it is assigned, as do the three properties that follow.
    ''' </summary>
    Public Property ShowSummaryinTS As String
        Get
            Return _ShowSummaryinTS
        End Get
        Set(ByVal value As String)
            _ShowSummaryinTS = value
        End Set
    End Property
    Public Property ShowHistoryinTS As String
        Get
            Return _ShowHistoryinTS
        End Get
        Set(ByVal value As String)
            _ShowHistoryinTS = value
        End Set
    End Property
    Public Property ShowIpNotesinTS As String
        Get
            Return _ShowIpNotesinTS
        End Get
        Set(ByVal value As String)
            _ShowIpNotesinTS = value
        End Set
    End Property
    Public Property ShowDischargeSummaryinTS As String
        Get
            Return _ShowDischargeSummaryinTS
        End Get
        Set(ByVal value As String)
            _ShowDischargeSummaryinTS = value
        End Set
    End Property

    Public Property ReviewonMandatory As Boolean
        Get
            Return _ReviewonMandatory
        End Get
        Set(ByVal value As Boolean)
            _ReviewonMandatory = value
        End Set
    End Property

    Public Property OperationNoteViewFormat As Integer
        Get
            Return _OperationNoteViewFormat
        End Get
        Set(ByVal value As Integer)
            _OperationNoteViewFormat = value
        End Set
    End Property

    ''' <summary>
    ''' Returns "N" until it is set. It holds text, so a Boolean assigned under Option Strict Off is
    ''' stored as "True" or "False", not as "Y" or "N".
    ''' </summary>
    Public Property ShowNsVerbalOrderinIp As String
        Get
            Return _ShowNsVerbalOrderinIp
        End Get
        Set(ByVal value As String)
            _ShowNsVerbalOrderinIp = value
        End Set
    End Property

    Public Property EnableDefaultSelDigitalSign As Boolean 'Auto Selection of Digitally Signed order sheet
        Get
            Return _EnableDefaultSelDigitalSign
        End Get
        Set(ByVal value As Boolean)
            _EnableDefaultSelDigitalSign = value
        End Set
    End Property

    Public Property HideLabresultsInSummaryPrint As String
        Get
            Return _HideLabresultsInSummaryPrint
        End Get
        Set(ByVal value As String)
            _HideLabresultsInSummaryPrint = value
        End Set
    End Property

    Public Property EnableBroughtDrugIp As String
        Get
            Return _EnableBroughtDrugIp
        End Get
        Set(ByVal value As String)
            _EnableBroughtDrugIp = value
        End Set
    End Property

    Public Property UnhideVisitAndPres As String
        Get
            Return _UnhideVisitAndPres
        End Get
        Set(ByVal value As String)
            _UnhideVisitAndPres = value
        End Set
    End Property
    ''' <summary>
    ''' The last property of the class. Like the flags just above it, it returns "N" until it is
    ''' assigned.
    ''' </summary>
    Public Property Showconsultweightage As String
        Get
            Return _Showconsultweightage
        End Get
        Set(ByVal value As String)
            _Showconsultweightage = value
        End Set
    End Property
End Class
