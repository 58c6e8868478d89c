''' <summary>
''' Carries a flat set of visit-related values as auto-implemented properties with no logic of its
''' own; it derives from DTO and is sealed. Most String properties start as an empty string, but
''' several have no initializer and start as Nothing, so readers must handle both cases. Date and
''' DateTime properties start at DateTime.MinValue, numbers at zero and Booleans at False until
''' assigned. Related detail rows travel in crdetllist as crosdetlDto items.
''' </summary>
Public NotInheritable Class VisitDto
    Inherits DTO

    Public Property VisitNo() As String = ""
    Public Property VisitSlNo() As String = ""
    Public Property VisitSlNoUnique() As String = ""
    ''' <summary>
    ''' VisitDate and VisitedTime have no initializer, so an unset value reads as DateTime.MinValue
    ''' rather than Nothing; test for that before using them.
    ''' </summary>
    Public Property VisitDate() As DateTime
    Public Property VisitedTime() As DateTime
    Public Property PatientNo() As String = ""
    Public Property DoctorCode() As String = ""
    Public Property SchemeCode() As String = ""
    Public Property InsuranceNo() As String = ""
    Public Property Cancelled() As Boolean
    Public Property IsReferenceRequest() As Boolean
    Public Property RefRequestDoctor() As String = ""
    Public Property RefRequestRemarks() As String = ""
    Public Property userRemarks() As String = ""
    Public Property RefApprovalRequired() As Boolean
    Public Property EmergencyVisit() As Boolean
    Public Property MLC() As Boolean
    Public Property HospitalCode() As String = ""
    Public Property NewInsurance() As Boolean
    Public Property App_BkSlno() As Long

    ''' <summary>
    ''' rpc_sLno through vsc_ContactNo have no initializer and stay Nothing until set, as do
    ''' vsc_Fees, vsc_Ind, vsc_AdvbkFee, vsc_First and vsc_refHosName, unlike the empty-string
    ''' defaults around them.
    ''' </summary>
    Public Property rpc_sLno() As String
    Public Property vsc_FinYear() As String
    Public Property vsc_Type() As String
    Public Property vsc_ContactPerson() As String
    Public Property vsc_ContactNo() As String
    Public Property cs_Code() As String = ""
    Public Property vsn_Token() As Integer
    Public Property pt_No() As String = ""
    Public Property vsc_Mark() As String = ""
    Public Property vsc_Fees() As String
    Public Property vsc_Cancel() As String = ""
    Public Property vsc_Ent() As String = ""
    ''' <summary>
    ''' Held as a String defaulting to an empty string, so numeric use needs a conversion, and the
    ''' unset value will not parse as a number.
    ''' </summary>
    Public Property Rpc_Cnt() As String = ""     '---rpc_Cnt bigint,
    Public Property vsc_Patient() As String = ""
    Public Property vsc_ActSlNo() As String = ""
    ''' <summary>
    ''' Date and DateTime are the same .NET type, so the Date properties here also carry a time of
    ''' day, and unset ones read as DateTime.MinValue.
    ''' </summary>
    Public Property vsc_ActDate() As Date
    Public Property doc_ConType() As String = ""
    Public Property cn_Code() As String = ""
    Public Property us_Code() As String = ""
    Public Property ccc_SlNo() As Decimal
    Public Property vsc_Ind() As String
    Public Property vsn_Order() As Integer
    Public Property vsc_AdvbkFee() As String
    Public Property vsc_Entry() As String = ""
    Public Property vsc_First() As String
    Public Property priority() As String = ""
    Public Property rpc_Cacr() As String = ""
    Public Property vsd_AppTime() As Date
    Public Property ptc_StandBy() As String = ""
    Public Property vsd_ToappTime() As Date ' datetime WITH DATE,
    Public Property vsc_InsClaim() As String = ""
    Public Property vsc_RefDoctor() As String = ""   ' bigint,
    Public Property vsc_refHosName() As String
    Public Property mh_Code() As String = ""
    Public Property vsn_SerialNo() As Integer
    Public Property vsc_lastFeeDate() As Date
    Public Property vsc_Status() As String = ""
    Public Property vsd_visitFollowUpdt() As Date
    Public Property vsc_OpdCode() As String = ""
    Public Property vsc_RoomCode() As String = ""
    Public Property vsc_drComments() As String = ""
    Public Property vsc_confeeRenewd() As String = ""
    Public Property vsc_Machine() As String = ""
    Public Property vsc_OsUser() As String = ""
    Public Property vsc_Module() As String = ""
    Public Property vsc_InHouse() As String = ""
    Public Property PTC_MRDSERNO() As String = "" '---ptc_Mrdserno int NOT NULL,
    Public Property PTC_OLDMRDSERNO() As String = ""
    Public Property isseparatebill() As String = ""
    Public Property VSC_REFREQDOCODE() As String = ""
    Public Property VSC_REFREQHOCODE() As String = ""

    ''' <summary>
    ''' Starts as "N" rather than empty, so readers see "N" unless a caller assigns another value.
    ''' </summary>
    Public Property CRSCNTN() As String = "N"  'as per requirement of bill

    Public Property VSD_DATE() As DateTime

    Public Property DO_CODE() As String = ""
    Public Property DO_NAME() As String = ""
    Public Property CCC_DOCODE() As String = ""

    Public Property CCD_DATE() As DateTime
    Public Property CS_CODEcr() As String = ""

    Public Property VSC_SLNO() As String = ""
    Public Property CC_CANCEL() As String = ""
    Public Property CCC_MARKED() As String = ""
    Public Property CC_SLNO() As String = ""

    Public Property CCC_MHCODE() As String = "" '---sh_code,bl_date,cc_mhcode,

    Public Property CRC_REFVSCSLNO() As String = ""

    Public Property VRQ_SLNO() As String = ""

    ''' <summary>
    ''' VSC_ECCODE and VSC_ECCODE_START have no initializer and start as Nothing.
    ''' </summary>
    Public Property VSC_ECCODE() As String    '----vsc_Eccode,
    Public Property VSC_ECCODE_START() As String

    ''' <summary>
    ''' Each instance builds its own empty list, so callers can Add crosdetlDto items right away
    ''' without a null check; the setter is public, so a caller can also swap in another list.
    ''' </summary>
    Public Property crdetllist() As List(Of crosdetlDto) = New List(Of crosdetlDto)

    Public Property IsDonor() As Boolean = False

    Public Property Vsc_Mlcode() As String = ""  '--- vsc_MlCode
    Public Property Old_Docode() As String = ""

    Public Property telecons() As String = ""
    ''' <summary>
    ''' Defaults to "N", like CRSCNTN.
    ''' </summary>
    Public Property VSC_TAXREQ() As String = "N"


    '*************OP Visit Key Generation *******************
    Public Property VisitKeyGeneration() As String = ""

End Class
