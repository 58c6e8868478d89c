''' <summary>
''' Carries one theater booking: identifier strings, the booking date and approximate scheduled end
''' time, single-letter flags, diagnosis and complication text, and two child lists, one of
''' diagnosis objects and one of ResourcesAssignmentDto resource assignments. Each property passes
''' straight through to its private field with no validation. Fields differ in their start values:
''' most strings start as Nothing, a few start empty, the flag strings start at "N", both dates
''' start at Date.MinValue and both lists start as Nothing.
''' </summary>
Public Class TheaterBookDTO
    Public Property SrCode() As String
        Get
            Return m_SrCode
        End Get
        Set(value As String)
            m_SrCode = value
        End Set
    End Property
    ''' <summary>
    ''' Like most string fields here, this stays Nothing until set; only Do_Code and TBSLNOUnique
    ''' start empty, and only Emergency, Reschedule, PacDone and PrimarySurgery start at "N".
    ''' </summary>
    Private m_SrCode As String
    Public Property SLNO() As String
        Get
            Return m_SLNO
        End Get
        Set(value As String)
            m_SLNO = value
        End Set
    End Property
    Private m_SLNO As String
    ''' <summary>
    ''' Duration is free text, so nothing here turns it into a time span or checks it against
    ''' BookDate and AproxSchEndTime.
    ''' </summary>
    Public Property Duration() As String
        Get
            Return m_Duration
        End Get
        Set(value As String)
            m_Duration = value
        End Set
    End Property
    Private m_Duration As String
    Public Property TBSLNO() As String
        Get
            Return m_TBSLNO
        End Get
        Set(value As String)
            m_TBSLNO = value
        End Set
    End Property
    Private m_TBSLNO As String
    Public Property TablSlno() As String
        Get
            Return m_TablSlno
        End Get
        Set(value As String)
            m_TablSlno = value
        End Set
    End Property
    Private m_TablSlno As String
    Public Property IC_CODE() As String
        Get
            Return m_IC_CODE
        End Get
        Set(value As String)
            m_IC_CODE = value
        End Set
    End Property
    Private m_IC_CODE As String
    Public Property SR_SLNO() As String
        Get
            Return m_SR_SLNO
        End Get
        Set(value As String)
            m_SR_SLNO = value
        End Set
    End Property
    Private m_SR_SLNO As String
    Public Property Remarks() As String
        Get
            Return m_Remarks
        End Get
        Set(value As String)
            m_Remarks = value
        End Set
    End Property
    Private m_Remarks As String
    Public Property BookDate() As Date
        Get
            Return m_BookDate
        End Get
        Set(value As Date)
            m_BookDate = value
        End Set
    End Property
    Private m_BookDate As Date
    ''' <summary>
    ''' Both Date fields read as Date.MinValue until assigned, and no check keeps this end time
    ''' after BookDate; a caller that sets only BookDate still reads Date.MinValue here.
    ''' </summary>
    Public Property AproxSchEndTime() As Date
        Get
            Return m_AproxSchEndTime
        End Get
        Set(value As Date)
            m_AproxSchEndTime = value
        End Set
    End Property
    Private m_AproxSchEndTime As Date
    Public Property TH_CODE() As String
        Get
            Return m_TH_CODE
        End Get
        Set(value As String)
            m_TH_CODE = value
        End Set
    End Property
    Private m_TH_CODE As String
    Public Property Priority() As String
        Get
            Return m_Priority
        End Get
        Set(value As String)
            m_Priority = value
        End Set
    End Property
    Private m_Priority As String
    Public Property Do_Code() As String
        Get
            Return m_Do_Code
        End Get
        Set(value As String)
            m_Do_Code = value
        End Set
    End Property
    Private m_Do_Code As String = ""
    ''' <summary>
    ''' Saved and Removed start False and are independent, so both can be True together, matching
    ''' the same pair on ResourcesAssignmentDto.
    ''' </summary>
    Public Property Saved() As Boolean
        Get
            Return m_Saved
        End Get
        Set(value As Boolean)
            m_Saved = value
        End Set
    End Property
    Private m_Saved As Boolean
    Public Property Removed() As Boolean
        Get
            Return m_Removed
        End Get
        Set(value As Boolean)
            m_Removed = value
        End Set
    End Property
    Private m_Removed As Boolean
    ''' <summary>
    ''' Starts at "N" so a new instance returns "N" here instead of Nothing, letting string
    ''' comparisons run without a null check; nothing restricts the value to one letter.
    ''' </summary>
    Public Property Emergency() As String
        Get
            Return m_Emergency
        End Get
        Set(value As String)
            m_Emergency = value
        End Set
    End Property
    Private m_Emergency As String = "N"
    Public Property Reschedule() As String
        Get
            Return m_Reschedule
        End Get
        Set(value As String)
            m_Reschedule = value
        End Set
    End Property
    Private m_Reschedule As String = "N"
    Public Property PacDone() As String
        Get
            Return m_PacDone
        End Get
        Set(value As String)
            m_PacDone = value
        End Set
    End Property
    Private m_PacDone As String = "N"
    Public Property An_Code() As String
        Get
            Return m_An_Code
        End Get
        Set(value As String)
            m_An_Code = value
        End Set
    End Property
    Private m_An_Code As String
    Public Property MajorComplications() As String
        Get
            Return m_MajorComplications
        End Get
        Set(value As String)
            m_MajorComplications = value
        End Set
    End Property
    Private m_MajorComplications As String
    Public Property OtherDiagnosis() As String
        Get
            Return m_OtherDiagnosis
        End Get
        Set(value As String)
            m_OtherDiagnosis = value
        End Set
    End Property
    Private m_OtherDiagnosis As String
    ''' <summary>
    ''' Nothing until assigned; the getter returns the stored list itself, so items added through it
    ''' change this object, and adding before any list is set throws NullReferenceException.
    ''' </summary>
    Public Property DiagnosisList() As List(Of SurgeryDignosisDTO)
        Get
            Return m_DiagnosisList
        End Get
        Set(value As List(Of SurgeryDignosisDTO))
            m_DiagnosisList = value
        End Set
    End Property
    Private m_DiagnosisList As List(Of SurgeryDignosisDTO)
    ''' <summary>
    ''' Same rules as DiagnosisList; each ResourcesAssignmentDto entry carries its own
    ''' TheatBookSlNo, and nothing here checks it against this booking's identifiers.
    ''' </summary>
    Public Property EquipmentList() As List(Of ResourcesAssignmentDto)
        Get
            Return m_EquipmentList
        End Get
        Set(value As List(Of ResourcesAssignmentDto))
            m_EquipmentList = value
        End Set
    End Property
    Private m_EquipmentList As List(Of ResourcesAssignmentDto)
    ''' <summary>
    ''' Starts empty rather than Nothing and is stored apart from TBSLNO; no code here derives one
    ''' from the other.
    ''' </summary>
    Public Property TBSLNOUnique() As String
        Get
            Return m_TBSLNOUnique
        End Get
        Set(value As String)
            m_TBSLNOUnique = value
        End Set
    End Property
    Private m_TBSLNOUnique As String = ""
    ''' <summary>
    ''' Defaults to "N" like Emergency, Reschedule and PacDone, and likewise accepts any string a
    ''' caller assigns.
    ''' </summary>
    Public Property PrimarySurgery() As String
        Get
            Return m_PrimarySurgery
        End Get
        Set(value As String)
            m_PrimarySurgery = value
        End Set
    End Property
    Private m_PrimarySurgery As String = "N"
End Class
