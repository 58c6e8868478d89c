''' <summary>
''' Gathers a large set of values about a patient, a registration and a child record into one
''' object, and each value is a read-write property that stores and returns its private field
''' unchanged. It inherits DTO, and nothing here overrides or calls into that base. The regions
''' group fields for layout only. No property reads or updates another, so callers must keep related
''' values consistent themselves, such as a current code and an old code, or a date and its older
''' copy. Most string fields start as an empty string, so an untouched instance returns "" for them
''' rather than Nothing.
''' </summary>
Public Class BirthRegDto
    Inherits DTO

#Region "Private member variable"
 
     
    ''' <summary>
    ''' Because these fields start as "", reading an untouched instance gives a Length of 0 instead
    ''' of a Nothing reference. Assigning Nothing through a setter still stores Nothing, since the
    ''' setters pass values straight through.
    ''' </summary>
    Private _PtNo As String = ""
    ''' <summary>
    ''' No initializer, so until it is set this holds the Date default, which is the same value as
    ''' Date.MinValue; an unset date cannot be told apart from one set to that value.
    ''' </summary>
    Private _PtDate As Date
    Private _PatName As String = ""
    Private _PatGender As String = ""
    ''' <summary>
    ''' Stored apart from YearAge, MonthAge and DayAge, and nothing here derives one from the other,
    ''' so setting the date of birth leaves the three age parts unchanged.
    ''' </summary>
    Private _PatDOB As Date
    Private _PatIpno As String = ""
    ''' <summary>
    ''' The only string in this group with no initializer, so unlike its neighbours it reads as
    ''' Nothing until assigned.
    ''' </summary>
    Private _SalutationCode As String
    Private _PtAddress1 As String = ""
    Private _PtAddress2 As String = ""
    Private _PtAddress3 As String = ""
    Private _PtAddress4 As String = ""
    ''' <summary>
    ''' The age is split into three integers that each start at 0 and are stored as given. Nothing
    ''' carries between the parts, so 0 years and 14 months stays that way unless the caller
    ''' normalizes it.
    ''' </summary>
    Private _YearAge As Integer
    Private _MonthAge As Integer
    Private _DayAge As Integer
    Private _ptc_mobile As String = ""
    Private _Ptc_Ent As String = ""
    Private _Ptc_MotherName As String = ""
    Private _Ptc_Guardian As String = ""
    Private _PatNationality As String = ""
 
    Private _RlCode As String = ""
 
    Private _SaCode As String = ""
    Private _PtCode As String = ""
    Private _RcCode As String = ""
    Private _BdCode As String = ""
    Private _UsCode As String = ""
    Private _MHCode As String = ""
 

    ''' <summary>
    ''' DoCode and DoCodeOld are two independent fields. Setting DoCode does not copy its previous
    ''' value into DoCodeOld, so a caller that needs both must assign both.
    ''' </summary>
    Private _DoCode As String = ""
    Private _DoCodeOld As String = ""
    Private _id_code As String = ""
    Private _ipc_idnumber As String = ""
    Private _ipc_AdmitTypeCode As String = ""
    Private _ipc_Diagnosis As String = ""
    Private _ptc_Type As String = ""
    Private _ptc_Stay As String = ""
    Private _AdmRTCode As String = ""

    ''' <summary>
    ''' No initializer, so this starts at the Date default like the other uninitialized dates in the
    ''' class.
    ''' </summary>
    Private _BRD_REPORTDT As Date
    ''' <summary>
    ''' A Double set explicitly to 0, which is also its default. Fractional values are kept exactly
    ''' as assigned.
    ''' </summary>
    Private _BRN_PREGDURATION As Double = 0

    Private _rt_code As String = ""
    Private _rmSlNo As String = ""
    ''' <summary>
    ''' These rm date fields are typed String, not Date, so no parsing or format check happens here.
    ''' Any text, including "", is stored, and whoever uses it must convert it.
    ''' </summary>
    Private _rmdOccupDate As String = ""
    Private _rmcOccupType As String = ""
    Private _rmdReleaseDate As String = ""
    Private _rmcReleaseType As String = ""
    Private _rmcOccupBy As String = ""
    Private _rmc_rlNo As String = ""
 
    Private _rmnNo As String = ""


    ''' <summary>
    ''' Kept as strings, so these values are stored as text with no range check on hours or minutes.
    ''' </summary>
    Private _bdcHour As String = ""
    Private _bdcMinHour As String = ""
    ''' <summary>
    ''' brdDate and BrdOldDate are separate fields, and assigning brdDate leaves BrdOldDate as it
    ''' was.
    ''' </summary>
    Private _brdDate As Date
    Private _BrdOldDate As Date
    Private _brcRegNo As String = ""
    ''' <summary>
    ''' BrnAge, BrnTotal and BrnLive are strings, so any text is accepted, and any numeric use needs
    ''' a conversion by the caller.
    ''' </summary>
    Private _BrnAge As String = ""
    Private _BrcHusband As String = ""
    Private _BrnTotal As String = ""
    Private _BrnLive As String = ""
    Private _brcInformedBy As String = ""
    Private _brcSex As String = ""
    Private _rsCode As String = ""


    ''' <summary>
    ''' The child fields sit beside the patient fields in the same object. Nothing links childPtNo
    ''' to PtNo or childIpno to PatIpno, so the caller decides which record each value belongs to.
    ''' </summary>
    Private _brSlno As String = ""
    Private _childIpno As String = ""
    Private _childPtNo As String = ""
    Private _childName As String = ""
    Private _childSaCode As String = ""
  
    Private _DL_CODE As String = ""
    Private _DT_CODE As String = ""
    ''' <summary>
    ''' BRN_WEIGHT and BRN_APGARSCORE are strings, so their values pass through with no range or
    ''' format checks.
    ''' </summary>
    Private _BRN_WEIGHT As String = ""
    Private _BRN_APGARSCORE As String = ""
    Private _GV_CODE As String = ""
    Private _PR_CODE As String = ""
    Private _brc_primdelivery As String = ""
    Private _brCause As String = ""

 
    Private _IcCode As String = ""


    ''' <summary>
    ''' Both status fields are free strings that start as "", and no set of allowed values is
    ''' enforced here.
    ''' </summary>
    Private _AdmissionStatus As String = ""
    Private _registrationStatus As String = ""

#End Region

#Region "Public Properts"

    ''' <summary>
    ''' Each property below is a plain pass-through: the getter returns its field and the setter
    ''' overwrites it, with no event, validation or trimming.
    ''' </summary>
    Public Property PtNo() As String
        Get
            Return _PtNo
        End Get
        Set(ByVal value As String)
            _PtNo = value
        End Set
    End Property

    Public Property PtDate() As Date
        Get
            Return _PtDate
        End Get
        Set(ByVal value As Date)
            _PtDate = value
        End Set
    End Property

    Public Property PatName() As String
        Get
            Return _PatName
        End Get
        Set(ByVal value As String)
            _PatName = value
        End Set
    End Property

    Public Property PatGender() As String
        Get
            Return _PatGender
        End Get
        Set(ByVal value As String)
            _PatGender = value
        End Set
    End Property

    ''' <summary>
    ''' On an unset instance this returns the Date default, midnight on 1 January of year 1.
    ''' </summary>
    Public Property PatDOB() As Date
        Get
            Return _PatDOB
        End Get
        Set(ByVal value As Date)
            _PatDOB = value
        End Set
    End Property

    Public Property PatIpno() As String
        Get
            Return _PatIpno
        End Get
        Set(ByVal value As String)
            _PatIpno = value
        End Set
    End Property

    Public Property SalutationCode() As String
        Get
            Return _SalutationCode
        End Get
        Set(ByVal value As String)
            _SalutationCode = value
        End Set
    End Property

    Public Property PtAddress1() As String
        Get
            Return _PtAddress1
        End Get
        Set(ByVal value As String)
            _PtAddress1 = value
        End Set
    End Property

    Public Property PtAddress2() As String
        Get
            Return _PtAddress2
        End Get
        Set(ByVal value As String)
            _PtAddress2 = value
        End Set
    End Property

    Public Property PtAddress3() As String
        Get
            Return _PtAddress3
        End Get
        Set(ByVal value As String)
            _PtAddress3 = value
        End Set
    End Property

    Public Property PtAddress4() As String
        Get
            Return _PtAddress4
        End Get
        Set(ByVal value As String)
            _PtAddress4 = value
        End Set
    End Property

    ''' <summary>
    ''' Out-of-range ages are stored as given; for example, setting YearAge to -1 or DayAge to 40
    ''' raises no error.
    ''' </summary>
    Public Property YearAge() As Integer
        Get
            Return _YearAge
        End Get
        Set(ByVal value As Integer)
            _YearAge = value
        End Set
    End Property

    Public Property MonthAge() As Integer
        Get
            Return _MonthAge
        End Get
        Set(ByVal value As Integer)
            _MonthAge = value
        End Set
    End Property

    Public Property DayAge() As Integer
        Get
            Return _DayAge
        End Get
        Set(ByVal value As Integer)
            _DayAge = value
        End Set
    End Property

    Public Property ptc_mobile() As String
        Get
            Return _ptc_mobile
        End Get
        Set(ByVal value As String)
            _ptc_mobile = value
        End Set
    End Property

    Public Property Ptc_Ent() As String
        Get
            Return _Ptc_Ent
        End Get
        Set(ByVal value As String)
            _Ptc_Ent = value
        End Set
    End Property

    Public Property Ptc_MotherName() As String
        Get
            Return _Ptc_MotherName
        End Get
        Set(ByVal value As String)
            _Ptc_MotherName = value
        End Set
    End Property

    Public Property Ptc_Guardian() As String
        Get
            Return _Ptc_Guardian
        End Get
        Set(ByVal value As String)
            _Ptc_Guardian = value
        End Set
    End Property

    Public Property PatNationality() As String
        Get
            Return _PatNationality
        End Get
        Set(ByVal value As String)
            _PatNationality = value
        End Set
    End Property

    Public Property RlCode() As String
        Get
            Return _RlCode
        End Get
        Set(ByVal value As String)
            _RlCode = value
        End Set
    End Property

    Public Property SaCode() As String
        Get
            Return _SaCode
        End Get
        Set(ByVal value As String)
            _SaCode = value
        End Set
    End Property

    Public Property PtCode() As String
        Get
            Return _PtCode
        End Get
        Set(ByVal value As String)
            _PtCode = value
        End Set
    End Property

    Public Property RcCode() As String
        Get
            Return _RcCode
        End Get
        Set(ByVal value As String)
            _RcCode = value
        End Set
    End Property

    Public Property BdCode() As String
        Get
            Return _BdCode
        End Get
        Set(ByVal value As String)
            _BdCode = value
        End Set
    End Property

    Public Property UsCode() As String
        Get
            Return _UsCode
        End Get
        Set(ByVal value As String)
            _UsCode = value
        End Set
    End Property

    Public Property MHCode() As String
        Get
            Return _MHCode
        End Get
        Set(ByVal value As String)
            _MHCode = value
        End Set
    End Property

    Public Property DoCode() As String
        Get
            Return _DoCode
        End Get
        Set(ByVal value As String)
            _DoCode = value
        End Set
    End Property

    ''' <summary>
    ''' Holds whatever value was last assigned to it, and it does not change when DoCode is set.
    ''' </summary>
    Public Property DoCodeOld() As String
        Get
            Return _DoCodeOld
        End Get
        Set(ByVal value As String)
            _DoCodeOld = value
        End Set
    End Property

    Public Property id_code() As String
        Get
            Return _id_code
        End Get
        Set(ByVal value As String)
            _id_code = value
        End Set
    End Property

    Public Property ipc_idnumber() As String
        Get
            Return _ipc_idnumber
        End Get
        Set(ByVal value As String)
            _ipc_idnumber = value
        End Set
    End Property

    Public Property ipc_AdmitTypeCode() As String
        Get
            Return _ipc_AdmitTypeCode
        End Get
        Set(ByVal value As String)
            _ipc_AdmitTypeCode = value
        End Set
    End Property

    Public Property ipc_Diagnosis() As String
        Get
            Return _ipc_Diagnosis
        End Get
        Set(ByVal value As String)
            _ipc_Diagnosis = value
        End Set
    End Property

    Public Property ptc_Type() As String
        Get
            Return _ptc_Type
        End Get
        Set(ByVal value As String)
            _ptc_Type = value
        End Set
    End Property

    Public Property ptc_Stay() As String
        Get
            Return _ptc_Stay
        End Get
        Set(ByVal value As String)
            _ptc_Stay = value
        End Set
    End Property

    Public Property AdmRTCode() As String
        Get
            Return _AdmRTCode
        End Get
        Set(ByVal value As String)
            _AdmRTCode = value
        End Set
    End Property

    Public Property BRD_REPORTDT() As Date
        Get
            Return _BRD_REPORTDT
        End Get
        Set(ByVal value As Date)
            _BRD_REPORTDT = value
        End Set
    End Property

    ''' <summary>
    ''' A Double, so a value such as 38.5 keeps its fraction, and no rounding happens here.
    ''' </summary>
    Public Property BRN_PREGDURATION() As Double
        Get
            Return _BRN_PREGDURATION
        End Get
        Set(ByVal value As Double)
            _BRN_PREGDURATION = value
        End Set
    End Property

    Public Property rt_code() As String
        Get
            Return _rt_code
        End Get
        Set(ByVal value As String)
            _rt_code = value
        End Set
    End Property

    Public Property rmSlNo() As String
        Get
            Return _rmSlNo
        End Get
        Set(ByVal value As String)
            _rmSlNo = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the text exactly as it was set, so a date in any format comes back unchanged, and an
    ''' untouched instance returns "".
    ''' </summary>
    Public Property rmdOccupDate() As String
        Get
            Return _rmdOccupDate
        End Get
        Set(ByVal value As String)
            _rmdOccupDate = value
        End Set
    End Property

    Public Property rmcOccupType() As String
        Get
            Return _rmcOccupType
        End Get
        Set(ByVal value As String)
            _rmcOccupType = value
        End Set
    End Property

    Public Property rmdReleaseDate() As String
        Get
            Return _rmdReleaseDate
        End Get
        Set(ByVal value As String)
            _rmdReleaseDate = value
        End Set
    End Property

    Public Property rmcReleaseType() As String
        Get
            Return _rmcReleaseType
        End Get
        Set(ByVal value As String)
            _rmcReleaseType = value
        End Set
    End Property

    Public Property rmcOccupBy() As String
        Get
            Return _rmcOccupBy
        End Get
        Set(ByVal value As String)
            _rmcOccupBy = value
        End Set
    End Property

    Public Property rmc_rlNo() As String
        Get
            Return _rmc_rlNo
        End Get
        Set(ByVal value As String)
            _rmc_rlNo = value
        End Set
    End Property

    Public Property rmnNo() As String
        Get
            Return _rmnNo
        End Get
        Set(ByVal value As String)
            _rmnNo = value
        End Set
    End Property

    Public Property bdcHour() As String
        Get
            Return _bdcHour
        End Get
        Set(ByVal value As String)
            _bdcHour = value
        End Set
    End Property

    Public Property bdcMinHour() As String
        Get
            Return _bdcMinHour
        End Get
        Set(ByVal value As String)
            _bdcMinHour = value
        End Set
    End Property

    Public Property brdDate() As Date
        Get
            Return _brdDate
        End Get
        Set(ByVal value As Date)
            _brdDate = value
        End Set
    End Property

    ''' <summary>
    ''' Independent of brdDate, so an unset instance returns the Date default here even after
    ''' brdDate has been assigned.
    ''' </summary>
    Public Property BrdOldDate() As Date
        Get
            Return _BrdOldDate
        End Get
        Set(ByVal value As Date)
            _BrdOldDate = value
        End Set
    End Property

    Public Property brcRegNo() As String
        Get
            Return _brcRegNo
        End Get
        Set(ByVal value As String)
            _brcRegNo = value
        End Set
    End Property

    ''' <summary>
    ''' Accepts any string, so a value such as "abc" is stored without complaint, and a numeric
    ''' conversion by the caller can fail on it.
    ''' </summary>
    Public Property BrnAge() As String
        Get
            Return _BrnAge
        End Get
        Set(ByVal value As String)
            _BrnAge = value
        End Set
    End Property

    Public Property BrcHusband() As String
        Get
            Return _BrcHusband
        End Get
        Set(ByVal value As String)
            _BrcHusband = value
        End Set
    End Property

    Public Property BrnTotal() As String
        Get
            Return _BrnTotal
        End Get
        Set(ByVal value As String)
            _BrnTotal = value
        End Set
    End Property

    Public Property BrnLive() As String
        Get
            Return _BrnLive
        End Get
        Set(ByVal value As String)
            _BrnLive = value
        End Set
    End Property

    Public Property brcInformedBy() As String
        Get
            Return _brcInformedBy
        End Get
        Set(ByVal value As String)
            _brcInformedBy = value
        End Set
    End Property

    Public Property brcSex() As String
        Get
            Return _brcSex
        End Get
        Set(ByVal value As String)
            _brcSex = value
        End Set
    End Property

    Public Property rsCode() As String
        Get
            Return _rsCode
        End Get
        Set(ByVal value As String)
            _rsCode = value
        End Set
    End Property

    Public Property brSlno() As String
        Get
            Return _brSlno
        End Get
        Set(ByVal value As String)
            _brSlno = value
        End Set
    End Property

    ''' <summary>
    ''' Starts as "" like the other child fields, so a record with no child data returns "" for each
    ''' of them rather than Nothing.
    ''' </summary>
    Public Property childIpno() As String
        Get
            Return _childIpno
        End Get
        Set(ByVal value As String)
            _childIpno = value
        End Set
    End Property

    Public Property childPtNo() As String
        Get
            Return _childPtNo
        End Get
        Set(ByVal value As String)
            _childPtNo = value
        End Set
    End Property

    Public Property childName() As String
        Get
            Return _childName
        End Get
        Set(ByVal value As String)
            _childName = value
        End Set
    End Property

    Public Property childSaCode() As String
        Get
            Return _childSaCode
        End Get
        Set(ByVal value As String)
            _childSaCode = value
        End Set
    End Property

    Public Property DL_CODE() As String
        Get
            Return _DL_CODE
        End Get
        Set(ByVal value As String)
            _DL_CODE = value
        End Set
    End Property

    Public Property DT_CODE() As String
        Get
            Return _DT_CODE
        End Get
        Set(ByVal value As String)
            _DT_CODE = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the text as given, and no unit or numeric form is applied.
    ''' </summary>
    Public Property BRN_WEIGHT() As String
        Get
            Return _BRN_WEIGHT
        End Get
        Set(ByVal value As String)
            _BRN_WEIGHT = value
        End Set
    End Property

    Public Property BRN_APGARSCORE() As String
        Get
            Return _BRN_APGARSCORE
        End Get
        Set(ByVal value As String)
            _BRN_APGARSCORE = value
        End Set
    End Property

    Public Property GV_CODE() As String
        Get
            Return _GV_CODE
        End Get
        Set(ByVal value As String)
            _GV_CODE = value
        End Set
    End Property

    Public Property PR_CODE() As String
        Get
            Return _PR_CODE
        End Get
        Set(ByVal value As String)
            _PR_CODE = value
        End Set
    End Property

    Public Property brc_primdelivery() As String
        Get
            Return _brc_primdelivery
        End Get
        Set(ByVal value As String)
            _brc_primdelivery = value
        End Set
    End Property

    Public Property brCause() As String
        Get
            Return _brCause
        End Get
        Set(ByVal value As String)
            _brCause = value
        End Set
    End Property

    Public Property IcCode() As String
        Get
            Return _IcCode
        End Get
        Set(ByVal value As String)
            _IcCode = value
        End Set
    End Property

    ''' <summary>
    ''' Accepts any string, including Nothing, and later reads return exactly that value.
    ''' </summary>
    Public Property AdmissionStatus() As String
        Get
            Return _AdmissionStatus
        End Get
        Set(ByVal value As String)
            _AdmissionStatus = value
        End Set
    End Property

    ''' <summary>
    ''' The last pass-through property; like AdmissionStatus, it stores whatever string it is given.
    ''' </summary>
    Public Property registrationStatus() As String
        Get
            Return _registrationStatus
        End Get
        Set(ByVal value As String)
            _registrationStatus = value
        End Set
    End Property

#End Region

End Class
