' Holds the data for registering one patient as a flat set of private fields. Each field is
' exposed through a read-write property whose getter returns the field and whose setter stores the
' incoming value unchanged. No property validates, trims, converts or cross-checks anything, so
' every rule about allowed values lives in the code that fills or reads an instance. Fields start
' in one of three states: most strings begin as empty text, a handful begin as Nothing, and the
' Date, Integer and Decimal fields begin at their type defaults. Callers can set properties in any
' order, since no member reads another.
Option Strict On
Option Explicit On

''' <summary>
''' Being NotInheritable, this type cannot be subclassed, so any extra registration data means
''' adding a field and a property here. It declares no constructor of its own, so a new instance
''' starts in the states given by the field declarations below.
''' </summary>
Public NotInheritable Class CANewRegPatientDto
  Inherits DTO
  ''' <summary>
  ''' _PtNo, _HospitalCode, _SalutationCode, the four name fields and _PtGender have no initializer,
  ''' so on a fresh instance their properties return Nothing rather than empty text, and calling
  ''' .Length or .Trim on them before they are set throws NullReferenceException.
  ''' </summary>
  Private _PtNo As String
  ''' <summary>
  ''' Date is a value type, so an unset date field holds Date.MinValue rather than Nothing; a caller
  ''' cannot tell an unset PtDate from one deliberately set to that minimum.
  ''' </summary>
  Private _PtDate As Date
  Private _HospitalCode As String
  Private _SalutationCode As String
  ''' <summary>
  ''' The full name is stored separately from the first, middle and last names; nothing here builds
  ''' one from the others, so changing PtFirstName leaves PtFullName as it was.
  ''' </summary>
  Private _PtFullName As String
  Private _PtFirstName As String
  Private _PtMiddleName As String
  Private _PtLastName As String
  Private _PtGender As String
  ''' <summary>
  ''' _PtDOB is independent of _YearAge, _MonthAge and _DayAge: no code in this class derives the
  ''' age parts from the birth date, so whoever sets one must keep the others consistent.
  ''' </summary>
  Private _PtDOB As Date
  ''' <summary>
  ''' From here most string fields start as empty text, so reading them on a new instance yields an
  ''' empty string rather than Nothing. In Visual Basic the = operator treats Nothing and empty text
  ''' as equal, so a check like dto.PtAddress1 = "" is True for both starting states. String.Equals
  ''' or .Length behave differently for the Nothing-initialized fields.
  ''' </summary>
  Private _PtAddress1 As String = ""
  Private _PtAddress2 As String = ""
  Private _PtAddress3 As String = ""
  Private _PtAddress4 As String = ""
  Private _PtPinCode As String = ""
  Private _PtWorkPhone As String = ""
  Private _Emirates As String = ""
  Private _EmiratesId As String = ""
  Private _DistEmiratesCode As String = ""
  Private _PtNationality As String = ""
  Private _PtNationalityCode As String = ""
  ''' <summary>
  ''' PtPhone, PtMobile, PtFax, PtWorkPhone, PtHomePhone and PrPhone are six unrelated slots;
  ''' setting one never fills another.
  ''' </summary>
  Private _PtPhone As String = ""
  Private _PtMobile As String = ""
  Private _PtFax As String = ""
  Private _PtCity As String = ""
  Private _PtRegionCode As String = ""
  Private _PtReligion As String = ""
  Private _PtReligionCode As String = ""
  Private _PtLanguage As String = ""
  Private _PtEmail As String = ""
  Private _PtServiceNo As String = ""
  ''' <summary>
  ''' _PtCivilCardNo and _CivilCardNo are separate fields behind separate properties, so a value set
  ''' through one is not visible through the other.
  ''' </summary>
  Private _PtCivilCardNo As String = ""
  Private _PtPhoto As String = ""
  Private _SourceInfoCode As String = ""
  Private _Occupation As String = ""
  Private _OccupationCode As String = ""
  Private _PrAdd1 As String = ""
  Private _PrAdd2 As String = ""
  Private _PrAdd3 As String = ""
  Private _PrPhone As String = ""
  Private _Organisation As String = ""
  ''' <summary>
  ''' Likewise _PatientType and _ptType, and _PtNo and _ptCode, are independent storage; this class
  ''' never copies a value between the members of a pair.
  ''' </summary>
  Private _PatientType As String = ""
  Private _CountryCode As String = ""
  Private _VisitSlno As String = ""
  Private _BloodGorup As String = ""
  Private _BloodGorupCode As String = ""
  Private _CivilCardNo As String = ""
  Private _MartalStatus As String = ""
  Private _NextOfKin As String = ""
  Private _KinRelation As String = ""
  Private _LastVisitedDoctor As String = ""
  ''' <summary>
  ''' _PtAlert is the only string field with a non-empty starting value: a new instance reports
  ''' PtAlert as "N" until a caller sets it, while PtAlertRemarks starts empty.
  ''' </summary>
  Private _PtAlert As String = "N"
  Private _PtAlertRemarks As String = ""
  ''' <summary>
  ''' The three age parts are plain integers starting at 0 with no range check. A new instance
  ''' reports 0 years, 0 months and 0 days, and a value such as MonthAge = 14 is stored as given.
  ''' </summary>
  Private _YearAge As Integer
  Private _MonthAge As Integer
  Private _DayAge As Integer
  ''' <summary>
  ''' EditDate, like the other Date fields, starts at Date.MinValue and is never stamped
  ''' automatically by this class.
  ''' </summary>
  Private _EditDate As Date
  Private _FNationality As String = ""
  Private _FNationalityCode As String = ""
  Private _PassportNo As String = ""
  Private _DocNo As String = ""
  Private _IssuePlace As String = ""
  ''' <summary>
  ''' The passport and document dates follow no ordering rule here. PassExpiryDate may be set
  ''' earlier than PassIssueDate, and both stay at Date.MinValue unless set.
  ''' </summary>
  Private _PassIssueDate As Date
  Private _PassExpiryDate As Date
  Private _IssuesDetails As String = ""
  Private _DocIssuedDate As Date
  Private _DocExpiryDate As Date
  Private _PassRemarks As String = ""
  Private _PtEmployeeID As String = ""
  Private _Rpc_PtCode As String = ""
  Private _Rpc_Type As String = ""
  Private _mhcode As String = ""
  Private _ptType As String = ""
  Private _ptCode As String = ""
  Private _SchemeCode As String = ""
  Private _rpc_slno As String = ""
  Private _Cu_Code As String = ""
  ''' <summary>
  ''' Both amounts are Decimal, which holds exact base-10 values, and both start at 0D. ptnTotal is
  ''' not computed from ptnRegFee, so setting ptnRegFee to 150.5 leaves ptnTotal at 0 until it is
  ''' set too.
  ''' </summary>
  Private _ptnTotal As Decimal = 0D
  Private _ptnRegFee As Decimal = 0D
  Private _guardRecode As String = ""
  Private _Ptc_Type As String = ""
  Private _Ptc_Patient As String = ""
  ''' <summary>
  ''' _Foreigner and _ptmlc, like _Unknown further down, have no initializer and start as Nothing,
  ''' unlike the empty-text fields around them.
  ''' </summary>
  Private _Foreigner As String
  Private _ptmlc As String
  Private _PtHomePhone As String = ""
  Private _PtcInsurance As String = ""
  Private _PtcInsuranceCompany As String = ""
  Private _DO_CODE As String = ""
  Private _Ptc_Ent As String = ""
  Private _Ptc_MotherName As String = ""
  Private _Ptc_Guardian As String = ""
  Private _PTC_IDENTIFICATIONMARK As String = ""
  ''' <summary>
  ''' _Unknown starts as Nothing and backs the Unknown property at the end of the class.
  ''' </summary>
  Private _Unknown As String


  ''' <summary>
  ''' Each property below follows the same pattern: the getter returns the backing field and the
  ''' setter assigns value directly. Nothing, empty or untrimmed text therefore passes through
  ''' unchanged, and a later get returns exactly what was set.
  ''' </summary>
  Public Property PtNo() As String
    Get
      Return Me._PtNo
    End Get
    Set(ByVal value As String)
      Me._PtNo = value
    End Set
  End Property

  ''' <summary>
  ''' PtDate returns Date.MinValue until set, because _PtDate has no initializer.
  ''' </summary>
  Public Property PtDate() As Date
    Get
      Return Me._PtDate
    End Get
    Set(ByVal value As Date)
      Me._PtDate = value
    End Set
  End Property

  Public Property HospitalCode() As String
    Get
      Return Me._HospitalCode
    End Get
    Set(ByVal value As String)
      Me._HospitalCode = value
    End Set
  End Property

  Public Property SalutationCode() As String
    Get
      Return Me._SalutationCode
    End Get
    Set(ByVal value As String)
      Me._SalutationCode = value
    End Set
  End Property

  ''' <summary>
  ''' PtFullName returns Nothing on a new instance; it does not fall back to joining the first,
  ''' middle and last names.
  ''' </summary>
  Public Property PtFullName() As String
    Get
      Return Me._PtFullName
    End Get
    Set(ByVal value As String)
      Me._PtFullName = value
    End Set
  End Property

  Public Property PtFirstName() As String
    Get
      Return Me._PtFirstName
    End Get
    Set(ByVal value As String)
      Me._PtFirstName = value
    End Set
  End Property

  Public Property PtMiddleName() As String
    Get
      Return Me._PtMiddleName
    End Get
    Set(ByVal value As String)
      Me._PtMiddleName = value
    End Set
  End Property

  Public Property PtLastName() As String
    Get
      Return Me._PtLastName
    End Get
    Set(ByVal value As String)
      Me._PtLastName = value
    End Set
  End Property

  Public Property PtGender() As String
    Get
      Return Me._PtGender
    End Get
    Set(ByVal value As String)
      Me._PtGender = value
    End Set
  End Property

  ''' <summary>
  ''' Setting PtDOB does not recompute YearAge, MonthAge or DayAge.
  ''' </summary>
  Public Property PtDOB() As Date
    Get
      Return Me._PtDOB
    End Get
    Set(ByVal value As Date)
      Me._PtDOB = value
    End Set
  End Property

  Public Property PtAddress1() As String
    Get
      Return Me._PtAddress1
    End Get
    Set(ByVal value As String)
      Me._PtAddress1 = value
    End Set
  End Property

  Public Property PtAddress2() As String
    Get
      Return Me._PtAddress2
    End Get
    Set(ByVal value As String)
      Me._PtAddress2 = value
    End Set
  End Property

  Public Property PtAddress3() As String
    Get
      Return Me._PtAddress3
    End Get
    Set(ByVal value As String)
      Me._PtAddress3 = value
    End Set
  End Property

  Public Property PtAddress4() As String
    Get
      Return Me._PtAddress4
    End Get
    Set(ByVal value As String)
      Me._PtAddress4 = value
    End Set
  End Property

  Public Property PtPinCode() As String
    Get
      Return Me._PtPinCode
    End Get
    Set(ByVal value As String)
      Me._PtPinCode = value
    End Set
  End Property

  Public Property PtWorkPhone() As String
    Get
      Return Me._PtWorkPhone
    End Get
    Set(ByVal value As String)
      Me._PtWorkPhone = value
    End Set
  End Property

  ''' <summary>
  ''' Emirates, EmiratesId and DistEmiratesCode each store their own value; none is looked up or
  ''' derived from another.
  ''' </summary>
  Public Property Emirates() As String
    Get
      Return Me._Emirates
    End Get
    Set(ByVal value As String)
      Me._Emirates = value
    End Set
  End Property

  Public Property EmiratesId() As String
    Get
      Return Me._EmiratesId
    End Get
    Set(ByVal value As String)
      Me._EmiratesId = value
    End Set
  End Property

  Public Property DistEmiratesCode() As String
    Get
      Return Me._DistEmiratesCode
    End Get
    Set(ByVal value As String)
      Me._DistEmiratesCode = value
    End Set
  End Property

  Public Property PtNationality() As String
    Get
      Return Me._PtNationality
    End Get
    Set(ByVal value As String)
      Me._PtNationality = value
    End Set
  End Property

  Public Property PtNationalityCode() As String
    Get
      Return Me._PtNationalityCode
    End Get
    Set(ByVal value As String)
      Me._PtNationalityCode = value
    End Set
  End Property

  Public Property PtPhone() As String
    Get
      Return Me._PtPhone
    End Get
    Set(ByVal value As String)
      Me._PtPhone = value
    End Set
  End Property

  Public Property PtMobile() As String
    Get
      Return Me._PtMobile
    End Get
    Set(ByVal value As String)
      Me._PtMobile = value
    End Set
  End Property

  Public Property PtFax() As String
    Get
      Return Me._PtFax
    End Get
    Set(ByVal value As String)
      Me._PtFax = value
    End Set
  End Property

  Public Property PtCity() As String
    Get
      Return Me._PtCity
    End Get
    Set(ByVal value As String)
      Me._PtCity = value
    End Set
  End Property

  Public Property PtRegionCode() As String
    Get
      Return Me._PtRegionCode
    End Get
    Set(ByVal value As String)
      Me._PtRegionCode = value
    End Set
  End Property

  Public Property PtReligion() As String
    Get
      Return Me._PtReligion
    End Get
    Set(ByVal value As String)
      Me._PtReligion = value
    End Set
  End Property

  Public Property PtReligionCode() As String
    Get
      Return Me._PtReligionCode
    End Get
    Set(ByVal value As String)
      Me._PtReligionCode = value
    End Set
  End Property

  Public Property PtLanguage() As String
    Get
      Return Me._PtLanguage
    End Get
    Set(ByVal value As String)
      Me._PtLanguage = value
    End Set
  End Property

  Public Property PtEmail() As String
    Get
      Return Me._PtEmail
    End Get
    Set(ByVal value As String)
      Me._PtEmail = value
    End Set
  End Property

  Public Property PtServiceNo() As String
    Get
      Return Me._PtServiceNo
    End Get
    Set(ByVal value As String)
      Me._PtServiceNo = value
    End Set
  End Property

  Public Property PtCivilCardNo() As String
    Get
      Return Me._PtCivilCardNo
    End Get
    Set(ByVal value As String)
      Me._PtCivilCardNo = value
    End Set
  End Property

  Public Property PtPhoto() As String
    Get
      Return Me._PtPhoto
    End Get
    Set(ByVal value As String)
      Me._PtPhoto = value
    End Set
  End Property

  Public Property SourceInfoCode() As String
    Get
      Return Me._SourceInfoCode
    End Get
    Set(ByVal value As String)
      Me._SourceInfoCode = value
    End Set
  End Property

  Public Property Occupation() As String
    Get
      Return Me._Occupation
    End Get
    Set(ByVal value As String)
      Me._Occupation = value
    End Set
  End Property

  Public Property OccupationCode() As String
    Get
      Return Me._OccupationCode
    End Get
    Set(ByVal value As String)
      Me._OccupationCode = value
    End Set
  End Property

  Public Property PrAdd1() As String
    Get
      Return Me._PrAdd1
    End Get
    Set(ByVal value As String)
      Me._PrAdd1 = value
    End Set
  End Property

  Public Property PrAdd2() As String
    Get
      Return Me._PrAdd2
    End Get
    Set(ByVal value As String)
      Me._PrAdd2 = value
    End Set
  End Property

  Public Property PrAdd3() As String
    Get
      Return Me._PrAdd3
    End Get
    Set(ByVal value As String)
      Me._PrAdd3 = value
    End Set
  End Property

  Public Property PrPhone() As String
    Get
      Return Me._PrPhone
    End Get
    Set(ByVal value As String)
      Me._PrPhone = value
    End Set
  End Property

  Public Property Organisation() As String
    Get
      Return Me._Organisation
    End Get
    Set(ByVal value As String)
      Me._Organisation = value
    End Set
  End Property

  Public Property PatientType() As String
    Get
      Return Me._PatientType
    End Get
    Set(ByVal value As String)
      Me._PatientType = value
    End Set
  End Property

  Public Property CountryCode() As String
    Get
      Return Me._CountryCode
    End Get
    Set(ByVal value As String)
      Me._CountryCode = value
    End Set
  End Property

  Public Property VisitSlno() As String
    Get
      Return Me._VisitSlno
    End Get
    Set(ByVal value As String)
      Me._VisitSlno = value
    End Set
  End Property

  Public Property BloodGorup() As String
    Get
      Return Me._BloodGorup
    End Get
    Set(ByVal value As String)
      Me._BloodGorup = value
    End Set
  End Property

  Public Property BloodGorupCode() As String
    Get
      Return Me._BloodGorupCode
    End Get
    Set(ByVal value As String)
      Me._BloodGorupCode = value
    End Set
  End Property

  ''' <summary>
  ''' CivilCardNo stores into _CivilCardNo only, and PtCivilCardNo keeps its own value.
  ''' </summary>
  Public Property CivilCardNo() As String
    Get
      Return Me._CivilCardNo
    End Get
    Set(ByVal value As String)
      Me._CivilCardNo = value
    End Set
  End Property

  Public Property MartalStatus() As String
    Get
      Return Me._MartalStatus
    End Get
    Set(ByVal value As String)
      Me._MartalStatus = value
    End Set
  End Property

  Public Property NextOfKin() As String
    Get
      Return Me._NextOfKin
    End Get
    Set(ByVal value As String)
      Me._NextOfKin = value
    End Set
  End Property

  Public Property KinRelation() As String
    Get
      Return Me._KinRelation
    End Get
    Set(ByVal value As String)
      Me._KinRelation = value
    End Set
  End Property

  Public Property LastVisitedDoctor() As String
    Get
      Return Me._LastVisitedDoctor
    End Get
    Set(ByVal value As String)
      Me._LastVisitedDoctor = value
    End Set
  End Property

  ''' <summary>
  ''' PtAlert accepts any string. "N" is only the starting value, and no check limits it to
  ''' particular letters.
  ''' </summary>
  Public Property PtAlert() As String
    Get
      Return Me._PtAlert
    End Get
    Set(ByVal value As String)
      Me._PtAlert = value
    End Set
  End Property

  Public Property PtAlertRemarks() As String
    Get
      Return Me._PtAlertRemarks
    End Get
    Set(ByVal value As String)
      Me._PtAlertRemarks = value
    End Set
  End Property

  ''' <summary>
  ''' YearAge stores any Integer, including negative values.
  ''' </summary>
  Public Property YearAge() As Integer
    Get
      Return Me._YearAge
    End Get
    Set(ByVal value As Integer)
      Me._YearAge = value
    End Set
  End Property

  Public Property MonthAge() As Integer
    Get
      Return Me._MonthAge
    End Get
    Set(ByVal value As Integer)
      Me._MonthAge = value
    End Set
  End Property

  Public Property DayAge() As Integer
    Get
      Return Me._DayAge
    End Get
    Set(ByVal value As Integer)
      Me._DayAge = value
    End Set
  End Property

  Public Property EditDate() As Date
    Get
      Return Me._EditDate
    End Get
    Set(ByVal value As Date)
      Me._EditDate = value
    End Set
  End Property

  Public Property FNationality() As String
    Get
      Return Me._FNationality
    End Get
    Set(ByVal value As String)
      Me._FNationality = value
    End Set
  End Property

  Public Property FNationalityCode() As String
    Get
      Return Me._FNationalityCode
    End Get
    Set(ByVal value As String)
      Me._FNationalityCode = value
    End Set
  End Property

  Public Property PassportNo() As String
    Get
      Return Me._PassportNo
    End Get
    Set(ByVal value As String)
      Me._PassportNo = value
    End Set
  End Property

  Public Property DocNo() As String
    Get
      Return Me._DocNo
    End Get
    Set(ByVal value As String)
      Me._DocNo = value
    End Set
  End Property

  Public Property IssuePlace() As String
    Get
      Return Me._IssuePlace
    End Get
    Set(ByVal value As String)
      Me._IssuePlace = value
    End Set
  End Property

  ''' <summary>
  ''' Because Option Strict is on, assigning text here compiles only through an explicit conversion,
  ''' and converting text that cannot be read as a date throws before the setter runs.
  ''' </summary>
  Public Property PassIssueDate() As Date
    Get
      Return Me._PassIssueDate
    End Get
    Set(ByVal value As Date)
      Me._PassIssueDate = value
    End Set
  End Property

  Public Property PassExpiryDate() As Date
    Get
      Return Me._PassExpiryDate
    End Get
    Set(ByVal value As Date)
      Me._PassExpiryDate = value
    End Set
  End Property

  Public Property IssuesDetails() As String
    Get
      Return Me._IssuesDetails
    End Get
    Set(ByVal value As String)
      Me._IssuesDetails = value
    End Set
  End Property

  Public Property DocIssuedDate() As Date
    Get
      Return Me._DocIssuedDate
    End Get
    Set(ByVal value As Date)
      Me._DocIssuedDate = value
    End Set
  End Property

  Public Property DocExpiryDate() As Date
    Get
      Return Me._DocExpiryDate
    End Get
    Set(ByVal value As Date)
      Me._DocExpiryDate = value
    End Set
  End Property

  Public Property PassRemarks() As String
    Get
      Return Me._PassRemarks
    End Get
    Set(ByVal value As String)
      Me._PassRemarks = value
    End Set
  End Property

  Public Property PtEmployeeID() As String
    Get
      Return Me._PtEmployeeID
    End Get
    Set(ByVal value As String)
      Me._PtEmployeeID = value
    End Set
  End Property

  Public Property Rpc_PtCode() As String
    Get
      Return Me._Rpc_PtCode
    End Get
    Set(ByVal value As String)
      Me._Rpc_PtCode = value
    End Set
  End Property

  Public Property Rpc_Type() As String
    Get
      Return Me._Rpc_Type
    End Get
    Set(ByVal value As String)
      Me._Rpc_Type = value
    End Set
  End Property

  Public Property mhcode() As String
    Get
      Return Me._mhcode
    End Get
    Set(ByVal value As String)
      Me._mhcode = value
    End Set
  End Property

  ''' <summary>
  ''' ptType is independent of PatientType, and this class never copies between them.
  ''' </summary>
  Public Property ptType() As String
    Get
      Return Me._ptType
    End Get
    Set(ByVal value As String)
      Me._ptType = value
    End Set
  End Property

  Public Property ptCode() As String
    Get
      Return Me._ptCode
    End Get
    Set(ByVal value As String)
      Me._ptCode = value
    End Set
  End Property

  Public Property SchemeCode() As String
    Get
      Return Me._SchemeCode
    End Get
    Set(ByVal value As String)
      Me._SchemeCode = value
    End Set
  End Property

  Public Property rpc_slno() As String
    Get
      Return Me._rpc_slno
    End Get
    Set(ByVal value As String)
      Me._rpc_slno = value
    End Set
  End Property

  Public Property Cu_Code() As String
    Get
      Return Me._Cu_Code
    End Get
    Set(ByVal value As String)
      Me._Cu_Code = value
    End Set
  End Property

  ''' <summary>
  ''' ptnTotal returns the stored Decimal exactly as set, with no rounding applied here.
  ''' </summary>
  Public Property ptnTotal() As Decimal
    Get
      Return Me._ptnTotal
    End Get
    Set(ByVal value As Decimal)
      Me._ptnTotal = value
    End Set
  End Property

  Public Property ptnRegFee() As Decimal
    Get
      Return Me._ptnRegFee
    End Get
    Set(ByVal value As Decimal)
      Me._ptnRegFee = value
    End Set
  End Property

  Public Property guardRecode() As String
    Get
      Return Me._guardRecode
    End Get
    Set(ByVal value As String)
      Me._guardRecode = value
    End Set
  End Property

  Public Property Ptc_Type() As String
    Get
      Return Me._Ptc_Type
    End Get
    Set(ByVal value As String)
      Me._Ptc_Type = value
    End Set
  End Property

  Public Property Ptc_Patient() As String
    Get
      Return Me._Ptc_Patient
    End Get
    Set(ByVal value As String)
      Me._Ptc_Patient = value
    End Set
  End Property

  ''' <summary>
  ''' Foreigner returns Nothing until set, since _Foreigner has no starting value.
  ''' </summary>
  Public Property Foreigner() As String
    Get
      Return Me._Foreigner
    End Get
    Set(ByVal value As String)
      Me._Foreigner = value
    End Set
  End Property

  Public Property ptmlc() As String
    Get
      Return Me._ptmlc
    End Get
    Set(ByVal value As String)
      Me._ptmlc = value
    End Set
  End Property

  Public Property PtHomePhone() As String
    Get
      Return Me._PtHomePhone
    End Get
    Set(ByVal value As String)
      Me._PtHomePhone = value
    End Set
  End Property

  Public Property PtcInsurance() As String
    Get
      Return Me._PtcInsurance
    End Get
    Set(ByVal value As String)
      Me._PtcInsurance = value
    End Set
  End Property

  Public Property PtcInsuranceCompany() As String
    Get
      Return Me._PtcInsuranceCompany
    End Get
    Set(ByVal value As String)
      Me._PtcInsuranceCompany = value
    End Set
  End Property

  Public Property DO_CODE() As String
    Get
      Return Me._DO_CODE
    End Get
    Set(ByVal value As String)
      Me._DO_CODE = value
    End Set
  End Property

  Public Property Ptc_Ent() As String
    Get
      Return Me._Ptc_Ent
    End Get
    Set(ByVal value As String)
      Me._Ptc_Ent = value
    End Set
  End Property

  Public Property Ptc_MotherName() As String
    Get
      Return Me._Ptc_MotherName
    End Get
    Set(ByVal value As String)
      Me._Ptc_MotherName = value
    End Set
  End Property

  Public Property Ptc_Guardian() As String
    Get
      Return Me._Ptc_Guardian
    End Get
    Set(ByVal value As String)
      Me._Ptc_Guardian = value
    End Set
  End Property

  Public Property PTC_IDENTIFICATIONMARK() As String
    Get
      Return Me._PTC_IDENTIFICATIONMARK
    End Get
    Set(ByVal value As String)
      Me._PTC_IDENTIFICATIONMARK = value
    End Set
  End Property

  ''' <summary>
  ''' Unknown returns Nothing on a new instance and otherwise the string last assigned.
  ''' </summary>
  Public Property Unknown() As String
    Get
      Return Me._Unknown
    End Get
    Set(ByVal value As String)
      Me._Unknown = value
    End Set
  End Property
End Class
