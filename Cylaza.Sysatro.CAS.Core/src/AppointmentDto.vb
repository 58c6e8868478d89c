''' <summary>
''' Carries a flat set of settable properties with no logic of its own: the constructor only runs
''' the DTO base constructor, and NotInheritable stops subclassing. Most string properties start as
''' empty strings, so readers need not check them for Nothing, but ApcActFeeSlno and ReceiptMastDto
''' start as Nothing. Date properties left unset keep Date's default value, and ApBk_AppMode holds
''' the enum's zero value until it is assigned. ListAminitiesDto starts as a new empty list for each
''' instance, so items can be added at once. ApnSerialNo starts at 1, and ApcCollectFee and
''' ApBk_EnableTokenStatus start as "N".
''' </summary>
Public NotInheritable Class AppointmentDto
    Inherits DTO

    Public Sub New()
        MyBase.New()
    End Sub

    Public Property ApBk_SLNO As Long
    Public Property ApBk_LocalHospitalCode As String = ""
    Public Property ApBk_DoctorCode As String = ""
    Public Property ApBk_AppDate As Date
    Public Property ApBk_AppToken As Integer
    Public Property ApBk_SessionCode As String = ""

    Public Property ApBk_PtNo As String = ""
    Public Property ApBk_AppFrom As Date
    Public Property ApBk_AppTo As Date
    Public Property ApBk_AppHospitalCode As String = ""
    Public Property ApBk_PtSalutationCode As String = ""
    Public Property ApBk_PtName As String = ""
    Public Property ApBk_PtAddress As String = ""
    Public Property ApBk_PtEmail As String = ""
    Public Property ApBk_PtMobile As String = ""
    Public Property ApBk_PtPhone As String = ""
    Public Property ApBk_AppRemarks As String = ""
    Public Property ApBk_AppCreatedOn As Date
    Public Property ApBk_AppUserCode As String = ""
    Public Property ApBk_AppStandBy As String = ""
    Public Property ApBk_AppConfirm As String = ""
    Public Property ApBk_AppCancel As String = ""
    Public Property ApBk_AppCancelRemark As String = ""
    Public Property ApBk_AppArrivalMark As String = ""
    Public Property ApBk_AppFromModule As String = ""
    Public Property ApBk_ScheduleSerial As String = ""
    Public Property ApBk_AppMode As HospitalSettingsDto.AppointmentModes
    Public Property EditDate As Date
    Public Property ApBk_OPDCode As String = ""
    Public Property ApBk_OPDType As String = ""
    Public Property MemberSlno As String = ""
    Public Property PortalUserCode As String = ""
    Public Property AppBk_Dob As Date
    Public Property AppBk_Gender As String = ""
    Public Property AppBk_DocReqDate As Date
    Public Property AppBk_IS_CODE As String = ""
    Public Property AppBk_AG_CODE As String = ""
    Public Property ListAminitiesDto As List(Of AminitiesDto) = New List(Of AminitiesDto)
    Public Property ApnSerialNo As Integer = 1
    Public Property ApcCollectFee As String = "N"
    Public Property ApcActFeeSlno As String
    Public Property ApcReceiptSlno As String = ""
    Public Property ApcDocConsType As String = ""
    Public Property ApcIsRenewal As Boolean = False
    Public Property ReceiptMastDto As AppReceiptMastDTO
    Public Property ApBk_AppCreatedUserCode As String = ""
    Public Property ApBk_ByStanderContact As String = ""
    Public Property ApBk_EnableTokenStatus As String = "N"
    Public Property Apbk_ByStanderMobile As String = ""
    Public Property ApBk_Appteleconsultation As String = ""
    Public Property ApBk_ApproxTime As String = ""
    Public Property OPC_KEY As String = ""
    Public Property ADC_PGTRANSID As String = ""
    Public Property sBookingType As String = ""
    Public Property EditModeWithChngPtNo As String = ""
    Public Property adc_sccode As String = ""
    Public Property FromDoCode As String = ""
    Public Property AppFrmDate As Date

End Class
