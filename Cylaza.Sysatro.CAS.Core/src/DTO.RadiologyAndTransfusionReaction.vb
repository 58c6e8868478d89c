''' <summary>
''' Plain property containers carry radiology data (result cancellations, order acceptance,
''' medications, attachments, ordering and request forms) and transfusion reaction notes with their
''' symptom answers. None of the classes holds any logic; some derive from DTO and the rest stand
''' alone. RadiologyOrderingDto and RadiologyRequestFormDto create their lists in their
''' constructors, so callers can add items at once, but the two lists on ReactionNotesDto stay
''' Nothing until assigned. An unset DateTime property holds DateTime.MinValue and an unset numeric
''' property holds zero, so a consumer cannot tell an unset value from a real zero.
''' </summary>
Public Class RadiologyResultCancelDTO
    Inherits DTO

    Public Property ScanNo As Integer
    Public Property BmcSlno As String
    Public Property BmcCnt As String
    Public Property PdCode As String
    ''' <summary>
    ''' ResType starts as "R" rather than Nothing, so a new instance carries that code unless a
    ''' caller overwrites it.
    ''' </summary>
    Public Property ResType As String = "R"
    Public Property EntDate As DateTime
    Public Property EntUsCode As String
    Public Property ChkDate As DateTime
    Public Property ChkUsCode As String
    Public Property ErrCode As String
    Public Property ErrRemarks As String
    Public Property ErrReason As String
    Public Property TestName As String
    Public Property Bmno As String
    Public Property BmDDate As DateTime
    Public Property MachineName As String
    Public Property OsUser As String
    Public Property ModuleName As String
    Public Property PatNo As String

End Class
''' <summary>
''' This class does not inherit DTO, unlike most of its neighbours, so it carries none of that base
''' type's members.
''' </summary>
Public Class RadiologyOrderAcceptanceDTO

    Public Property BmcSlno As String
    Public Property BmcCnt As String
    Public Property BMNo As String

    Public Property pdcode As String
    Public Property SerialNo As String
    Public Property User As String
    Public Property FilimCode As String
    Public Property NoOfFilims As Integer
    ''' <summary>
    ''' PrefixChar starts as an empty string, so members such as Length can be read on a new
    ''' instance without a Nothing check.
    ''' </summary>
    Public Property PrefixChar As String = ""


End Class
Public Class RadiologyMedicationDTO
    Inherits DTO
    Public Property Slno As Integer
    Public Property BmcSlno As String
    Public Property ItemCode As String
    Public Property Remarks As String
    ''' <summary>
    ''' The flag is a String that starts as "N", so an item created without setting it already holds
    ''' that value.
    ''' </summary>
    Public Property IsMedgiven As String = "N"
    ''' <summary>
    ''' Saved and Removed are plain Booleans that start False, and nothing in this class keeps them
    ''' consistent with each other.
    ''' </summary>
    Public Property Saved As Boolean
    Public Property Removed As Boolean
End Class
Public Class RadiologyAttachmentDTO
    Inherits DTO


    Public Property Slno As Integer
    Public Property BmcSlno As String
    Public Property Ptno As String
    Public Property ScanNo As Integer
    Public Property PdCode As String
    Public Property FileName As String


End Class
Public Class AssignStudy
    ''' <summary>
    ''' DO_CODE starts as an empty string, so an instance built without a value holds "" rather than
    ''' Nothing.
    ''' </summary>
    Public Property DO_CODE As String = ""

End Class
Public Class AddSubTag
    ''' <summary>
    ''' Both tag fields default to empty strings, so neither is Nothing on a fresh instance.
    ''' </summary>
    Public Property trSlno As String = ""
    Public Property SubTagName As String = ""
End Class
Public Class RadiologyOrderingDto
    Inherits DTO
    ''' <summary>
    ''' Creating the list here means RadiologyItem is never Nothing right after construction,
    ''' although a caller can still assign Nothing later.
    ''' </summary>
    Public Sub New()
        RadiologyItem = New List(Of RadiologyItem)
    End Sub
    Public Property RadiologyItem As List(Of RadiologyItem)
    Public Property Description As String
    Public Property Shortname As String
    Public Property Status As String
    Public Property RadType As String
    Public Property SLNO As String
    Public Property User As String
    Public Property PECode As String
    Public Property RadTypeDesc As String
    Public Property POCode As String
    Public Property Coords As String
    Public Property FileName As String
    Public Property ClearPos As String
End Class
Public Class RadiologyItem
    Public Property OrganCode As String
    Public Property PositionCode As String
    Public Property ProcedureDesc As String
    Public Property OrgCode As String
    ''' <summary>
    ''' TotalViews is the only numeric member here, so it reads as 0 when not set rather than
    ''' Nothing.
    ''' </summary>
    Public Property TotalViews As Long
    Public Property DuplicateAllow As String
End Class
Public Class RadiologyRequestFormDto

    ''' <summary>
    ''' The request list is created up front, so callers can call Add on a new form without
    ''' allocating it themselves.
    ''' </summary>
    Public Sub New()
        RadiologyRequestList = New List(Of RadiologyRequest)
    End Sub

    Public Property SLNO As String
    Public Property PT_NO As String
    Public Property VSC_SLNO As String
    Public Property DO_CODE As String
    Public Property ENT_DATE As DateTime
    Public Property US_CODE As String
    Public Property PAYMENT As String
    Public Property LOCAL_EXAM As String
    Public Property OTHER_DAIG As String
    Public Property ALLERGIES As String
    Public Property PREGNANT As String
    Public Property CONTRAST As String
    Public Property SEDATION As String
    Public Property APP_DATE As DateTime
    Public Property TECHNICIAN As String
    Public Property EDIT_DATE As DateTime
    Public Property CONSENT As String
    Public Property RadiologyRequestList As List(Of RadiologyRequest)

End Class
Public Class RadiologyRequest
    Public Property SLNO As String
    Public Property INV_DESC As String
    Public Property PD_CODE As String
    Public Property REMARKS As String
End Class
Public Class ReactionNotesDto
    Inherits DTO

    Public Property Slno As String
    Public Property PatientNo As String
    Public Property DonorNo As String
    Public Property BagNo As String
    Public Property EntDate As DateTime
    Public Property Notes As String
    Public Property RequestNo As String
    Public Property EditMode As Boolean
    Public Property ltcode As String


    Public Property docode As String
    Public Property TransRect As String
    Public Property Atypical As String
    Public Property HOPeg As String
    Public Property HOMis As String
    Public Property pack As String
    Public Property Medication As String
    Public Property BloodInf As String
    Public Property CompInfused As String
    Public Property Starttime As DateTime
    Public Property Endtime As DateTime
    Public Property Qty As Double
    Public Property Beforetemprature As Double
    Public Property Duringtemprature As Double
    Public Property Aftertemprature As Double
    Public Property Beforepulse As Integer
    Public Property Duringpulse As Integer
    Public Property Afterpulse As Integer
    Public Property BeforeSBP As Integer
    Public Property BeforeDBP As Integer
    Public Property DuringSBP As Integer
    Public Property DuringDBP As Integer
    Public Property AfterSBP As Integer
    Public Property AfterDBP As Integer
    Public Property dscode As Integer
    ''' <summary>
    ''' This list is not created in a constructor, so a For Each over it on a fresh instance throws
    ''' NullReferenceException until a list is assigned.
    ''' </summary>
    Public Property TransfusionSignsSymptoms As List(Of TransfuseSymptomsDto)
    Public Property ClottingHour As Integer
    Public Property ClottingMinute As Integer
    Public Property Pretranhb As Integer
    Public Property Pretranplatelet As Integer
    Public Property PretranWCC As Integer
    Public Property VolUrine As Integer
    Public Property TransNo As Integer
    Public Property ritcode As String
    Public Property itcode As String
    ''' <summary>
    ''' Like TransfusionSignsSymptoms, this list stays Nothing until a caller assigns one.
    ''' </summary>
    Public Property TransfusionMultiVitals As List(Of TransfusionMultiVitalsDto)

End Class
''' <summary>
''' NotInheritable prevents any subclass, and unlike ReactionNotesDto this type does not derive from
''' DTO.
''' </summary>
Public NotInheritable Class TransfuseSymptomsDto
    Public Property ReactionNoteSerial As Double
    Public Property SSCODE As Integer
    Public Property SSANS As String
End Class
