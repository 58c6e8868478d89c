''' <summary>
''' Carries one surgery request as plain properties with no behavior. Two kinds of child data hang
''' off it: three lists of ResourceDetailDTO for surgeon, anaesthesia doctor and equipment entries,
''' and a list of SurgeryDignosisDTO. Both classes here inherit DTO and are NotInheritable.
''' </summary>
Public NotInheritable Class SurgeryRequestDto
    Inherits DTO
    Public Property PatientNo As String
    Public Property IpNo As String
    Public Property SurTypeCode As String
    Public Property SurgeryCode As String
    Public Property SurPriority As String
    Public Property AnsTypeCode As String
    Public Property ReqDocCode As String
    Public Property SurDate As Date
    Public Property OuCode As String
    Public Property Remarks As String
    ''' <summary>
    ''' None of the resource lists has an initializer, so each is Nothing on a new request and must
    ''' be assigned before entries are added.
    ''' </summary>
    Public Property SurDoctorCode As List(Of ResourceDetailDTO)
    Public Property AnaesDoctorCode As List(Of ResourceDetailDTO)
    Public Property EquipmentList As List(Of ResourceDetailDTO)
    Public Property ReqNo As String
    Public Property WoundLevel As String
    Public Property Saved As Boolean
    ''' <summary>
    ''' PatType starts as "I" unless the caller overwrites it.
    ''' </summary>
    Public Property PatType As String = "I"
    Public Property SurDuration As Double = 0
    Public Property SurCptCode As String
    ''' <summary>
    ''' SurDiagnosis is also Nothing until assigned.
    ''' </summary>
    Public Property SurDiagnosis As List(Of SurgeryDignosisDTO)
    Public Property SurPaymentType As String
    Public Property SurNonConfirm As String
    Public Property SurReschedule As String
    Public Property SurMedical As String
    Public Property SurSurgical As String
    Public Property SurObs As String
    Public Property SurOther As String
    Public Property SurOtherDet As String
    Public Property SurAccType As String
    Public Property SurSite As String
    Public Property SurSide As String
    Public Property SurAssistReq As String
    Public Property SurIsolationRoom As String
    Public Property SurPreAnesApp As String
    Public Property SurBloodReq As String
    Public Property SurBloodReqUnits As String
    Public Property SurBloodReqType As String
    Public Property SurBloodInvest As String
    Public Property SurSignificantMedProblems As String
    Public Property SurPosition As String

    ''' <summary>
    ''' Vsc_Slno, SurgeryFreeText, PrimarySurgery and PreOperativeInstruct default to empty strings,
    ''' while most other strings here start as Nothing.
    ''' </summary>
    Public Property Vsc_Slno As String = ""
    Public Property OtherDiagnosis As String
    ''' <summary>
    ''' PrioritySlno and Prn_Stopmedicinedays are Integers, so they read 0 when never set.
    ''' </summary>
    Public Property PrioritySlno As Integer
    Public Property Prc_Anticoagmedication As String
    Public Property Prc_Medicines As String
    Public Property Prn_Stopmedicinedays As Integer

    Public Property SurgeryFreeText As String = ""
    Public Property PrimarySurgery As String = ""

    Public Property PreOperativeInstruct As String = ""
End Class

''' <summary>
''' One row type serves both doctor rows (DoCode, DocType, DoctorType) and equipment rows (EqCode,
''' EqType), so the fields a row doesn't use stay Nothing.
''' </summary>
Public NotInheritable Class ResourceDetailDTO
    Inherits DTO
    Public Property ReqNo As String
    Public Property DoCode As String
    Public Property DocType As String
    ''' <summary>
    ''' Order defaults to 0, and nothing here keeps it unique or sorted.
    ''' </summary>
    Public Property Order As Integer
    Public Property DoctorType As String
    Public Property EqCode As String
    Public Property EqType As String
End Class
