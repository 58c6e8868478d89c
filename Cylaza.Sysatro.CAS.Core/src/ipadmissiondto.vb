''' <summary>
''' Holds one inpatient admission record as a flat set of private fields, each exposed through a
''' public read-write property whose getter returns the field and whose setter stores the incoming
''' value unchanged, with no validation, conversion or change notification. No member reads one
''' field to work out another, so values that belong together, such as the four age fields or a date
''' of birth and those ages, stay consistent only if callers keep them so. The constructor runs the
''' DTO base constructor first, then sets most String fields to empty strings and every Decimal
''' field to zero. All DateTime fields, the single Boolean field and the two strings
''' _RefHospitalCode and _RefDocode keep their .NET defaults, so a fresh instance returns
''' Date.MinValue, False and Nothing for those.
''' </summary>
Public Class IpAdmissionDTO
    Inherits DTO


#Region "declarations"

    ''' <summary>
    ''' Not assigned in the constructor, so until admissionDate is set it holds DateTime.MinValue
    ''' (1/1/0001 00:00:00). The only way to tell an unset date from a real one is to compare
    ''' against Date.MinValue, and the same holds for every other DateTime field in this class.
    ''' </summary>
    Private _admissionDate As System.DateTime
    ''' <summary>
    ''' From here through _motherName the constructor sets each field to an empty string, so a new
    ''' instance returns "" rather than Nothing for them, and string methods such as Trim or Length
    ''' can be called on a fresh object without a null check.
    ''' </summary>
    Private _PatientNo As String
    Private _sa_Code As String
    Private _PatientName As String
    Private _guardianName As String
    Private _guardReCode As String
    Private _motherName As String
    ''' <summary>
    ''' Also left at DateTime.MinValue by the constructor. Nothing in the class derives the age
    ''' fields from this value or checks it against them, so setting DOB alone leaves all four ages
    ''' at whatever they held before, 0 on a new instance.
    ''' </summary>
    Private _DOB As System.DateTime
    ''' <summary>
    ''' The four age fields are separate Decimal values, each set to 0 by the constructor and each
    ''' changed only through its own property. For example, setting Ptn_YearAge to 5 leaves Ptn_Age,
    ''' Ptn_MonthAge and Ptn_DayAge at 0, because no setter touches any other field.
    ''' </summary>
    Private _Ptn_DayAge As Decimal
    Private _Ptn_Age As Decimal
    Private _Ptn_MonthAge As Decimal
    Private _Ptn_YearAge As Decimal
    Private _Ptc_Sex As String
    Private _ocCode As String
    ''' <summary>
    ''' Decimal starting at 0 after construction. The setter has no range check, so negative or
    ''' fractional values are stored exactly as given.
    ''' </summary>
    Private _marriage_age As Decimal
    ''' <summary>
    ''' Two parallel sets of four address strings follow, address1 to address4 and pcaddress1 to
    ''' pcaddress4, plus pin. Each is an independent field: nothing joins the lines, and setting one
    ''' set never copies into the other.
    ''' </summary>
    Private _address1 As String
    Private _address2 As String
    Private _address3 As String
    Private _address4 As String
    Private _pin As String
    Private _pcaddress1 As String
    Private _pcaddress2 As String
    Private _pcaddress3 As String
    Private _pcaddress4 As String
    Private _qualification As String
    Private _reCode As String
    Private _stCode As String
    Private _relation As String
    Private _ptCode As String
    Private _cuCode As String
    Private _cardno As String
    Private _curef As String
    ''' <summary>
    ''' DateTime left at MinValue by the constructor, unlike the neighbouring strings _cuCode,
    ''' _cardno and _curef, which start as "".
    ''' </summary>
    Private _refdate As System.DateTime
    Private _paymentype As String
    Private _bdCode As String
    Private _doCode As String
    Private _refDoctor As String
    Private _rsCode As String
    Private _remark As String
    Private _ipNo As String
    Private _usCode As String
    Private _patinentdesc As String
    Private _patinentStatus As String
    Private _rcCode As String
    ''' <summary>
    ''' Both _dmdDate and _ipdpart are DateTime fields the constructor never assigns, so each reads
    ''' as Date.MinValue until its property is set. No ordering between them or against
    ''' _admissionDate is enforced.
    ''' </summary>
    Private _dmdDate As System.DateTime
    Private _dmcslno As String
    Private _ipdpart As System.DateTime
    Private _disusCode As String
    Private _scCode As String
    Private _icdCode As String
    Private _insuranceSlno As String
    ''' <summary>
    ''' Decimal initialised to 0. Nothing in the class computes it from _admissionDate or any other
    ''' date field, so it changes only when the ipstay setter is called.
    ''' </summary>
    Private _ipstay As Decimal
    Private _insclaim As String
    Private _empCode As String
    Private _iprecal As String
    Private _insApprovalCode As String
    Private _pkCode As String
    ''' <summary>
    ''' Typed as String although it sits beside the DateTime field _pkAddedOn; it holds whatever
    ''' text the caller stores, "" by default, with no parsing or format check.
    ''' </summary>
    Private _pkStDate As String
    ''' <summary>
    ''' DateTime left at MinValue, so of this group (_pkCode, _pkStDate, _pkAddedOn, _pkAddedBy) it
    ''' is the only one not starting as "".
    ''' </summary>
    Private _pkAddedOn As System.DateTime
    Private _pkAddedBy As String
    Private _capaydedsplit As String
    Private _mhCode As String
    Private _IdmitTypeCode As String
    Private _rlCode As String
    Private _ipcdiagnosis As String
    Private _rgcode As String
    Private _fatherName As String
    Private _mlc As String
    Private _inhouse As String
    Private _msCode As String
    Private _landphone As String
    Private _mobile As String
    Private _spQualification As String
    Private _ipc_claim As String
    Private _recall As String
    Private _visitno As String
    ''' <summary>
    ''' The only Boolean field in the class. The constructor does not set it, so it starts as False.
    ''' </summary>
    Private _isnewinsurance As Boolean
    Private _rt_code As String
    Private _admit_docode As String
    Private _ptcpttype As String
    Private _ipc_status As String
    Private _IndividualIPNO As String
    Private _admplan As String
    Private _ec_code_encounter As String
    Private _ec_code_start As String
    Private _ipc_taxreq As String
    Private _rmSlNo As String
    ''' <summary>
    ''' _occupDate and _releaseDate are DateTime fields left at MinValue by the constructor; the
    ''' class does not check that a release date falls after an occupancy date, so any pair of
    ''' values can be stored.
    ''' </summary>
    Private _occupDate As System.DateTime
    Private _occupType As String
    Private _releaseDate As System.DateTime
    Private _releaseType As String
    Private _occupBy As String
    Private _rmcRlNo As String
    Private _rmnNo As String
    ''' <summary>
    ''' Held as strings ("" by default), not numbers, so any text is accepted and a caller that
    ''' needs arithmetic must convert the value itself.
    ''' </summary>
    Private _bdcHour As String
    Private _bdcminHour As String
    Private _teleActivated As String
    Private _vrqslno As String
    ''' <summary>
    ''' Four more plain strings set to "" in the constructor; the class attaches no behaviour to
    ''' them beyond storage.
    ''' </summary>
    Private _RMC_INSMODULE As String
    Private _RMC_UPDMODULE As String
    Private _RMC_OSUSER As String
    Private _RMC_MACHINE As String
    ''' <summary>
    ''' A separate field from _usCode. Visual Basic identifiers ignore case, so these two stay
    ''' distinct only because of the extra underscore (_US_CODE against _usCode); adding a field or
    ''' property that differs from either only by letter case would clash at compile time.
    ''' </summary>
    Private _US_CODE As String
    ''' <summary>
    ''' DateTime left at MinValue; it is independent of _releaseDate, so setting one never changes
    ''' the other.
    ''' </summary>
    Private _rbdReleaseDate As System.DateTime
    Private _releaseUsCode As String
    Private _rbcSlno As String
    ''' <summary>
    ''' Another DateTime the constructor does not assign, so it starts at Date.MinValue.
    ''' </summary>
    Private _rbdsvdDate As System.DateTime
    Private _pdCode As String
    ''' <summary>
    ''' _svnQty and _svnRate are Decimals starting at 0. The class stores no product of the two; any
    ''' amount must be worked out by the caller, for example 3 × 150.00 = 450.00.
    ''' </summary>
    Private _svnQty As Decimal
    Private _svnRate As Decimal
    ''' <summary>
    ''' Declared as DateTime despite its name, so its property takes and returns a Date and it
    ''' starts at MinValue; assigning a string to it would go through Visual Basic date conversion
    ''' in the caller, not here.
    ''' </summary>
    Private _dvSlNo As System.DateTime
    Private _scvCancel As String
    Private _svcFlag As String
    Private _svcMhcode As String
    ''' <summary>
    ''' Kept as a String, "" by default, while _svnRate beside it is Decimal, so the two rate fields
    ''' cannot be compared or added without conversion by the caller.
    ''' </summary>
    Private _svnhospitalRate As String
    Private _id_code As String
    Private _id_number As String
    Private _apprvlno As String
    ''' <summary>
    ''' DateTime, not set by the constructor, so it is Date.MinValue while _apprvlno beside it
    ''' starts as "".
    ''' </summary>
    Private _apprvldate As System.DateTime
    Private _IPC_FULLRENT_FIRSTOCCUPPT As String
    Private _selectedSZ As String
    Private _sharedstatus As String
    Private _IPC_BED As String
    Private _ipc_extrarent As String
    Private _IPC_BLOCKIPCREDITBL As String
    Private _IPC_BLOCKIPCREDITPH As String
    ''' <summary>
    ''' _RefHospitalCode and _RefDocode are the only String fields the constructor leaves
    ''' unassigned, so they are Nothing on a new instance. Calling Trim or Length on them before
    ''' they are set raises NullReferenceException, while concatenating them with &amp; treats
    ''' Nothing as an empty string.
    ''' </summary>
    Private _RefHospitalCode As String
    Private _RefDocode As String
    Private _PkcStatus As String
    Private _assignedDoctor As String
    Private _ipc_BystanderName As String
    Private _Ipc_BystanderPhone As String
    Private _Ptc_Blip_Paytype As String
    Private _Ptc_Phip_Paytype As String

#End Region


    ''' <summary>
    ''' Builds an instance with most string fields empty and numeric fields zero. No argument is
    ''' taken, so all real data arrives afterwards through the property setters.
    ''' </summary>
    Public Sub New()
        ' An explicit MyBase.New call must be the first statement in a Visual Basic constructor,
        ' so the base DTO setup always finishes before any field of this class is assigned.
        MyBase.New()

        ' Each line that follows writes a different field with a constant, so the order of these
        ' assignments has no effect on the result.
        _PatientNo = ""
        _sa_Code = ""
        _PatientName = ""
        _guardianName = ""
        _guardReCode = ""
        _motherName = ""
        ' Setting the Decimal age fields to 0 matches the Decimal default, so the starting value
        ' is 0 whether or not these lines run.
        _Ptn_DayAge = 0
        _Ptn_Age = 0
        _Ptn_MonthAge = 0
        _Ptn_YearAge = 0
        _Ptc_Sex = ""
        _ocCode = ""
        _marriage_age = 0
        _address1 = ""
        _address2 = ""
        _address3 = ""
        _address4 = ""
        _pin = ""
        _pcaddress1 = ""
        _pcaddress2 = ""
        _pcaddress3 = ""
        _pcaddress4 = ""
        _qualification = ""
        _reCode = ""
        _stCode = ""
        _relation = ""
        _ptCode = ""
        _cuCode = ""
        _cardno = ""
        _curef = ""
        _paymentype = ""
        _bdCode = ""
        _doCode = ""
        _refDoctor = ""
        _rsCode = ""
        _remark = ""
        _ipNo = ""
        _usCode = ""
        _patinentdesc = ""
        _patinentStatus = ""
        _rcCode = ""
        _dmcslno = ""
        _disusCode = ""
        _scCode = ""
        _icdCode = ""
        _insuranceSlno = ""
        ' Explicit 0 for the Decimal _ipstay, the same value it would hold by default.
        _ipstay = 0
        _insclaim = ""
        _empCode = ""
        _iprecal = ""
        _insApprovalCode = ""
        _pkCode = ""
        _pkStDate = ""
        _pkAddedBy = ""
        _capaydedsplit = ""
        _mhCode = ""
        _IdmitTypeCode = ""
        _rlCode = ""
        _ipcdiagnosis = ""
        _rgcode = ""
        _fatherName = ""
        _mlc = ""
        _inhouse = ""
        _msCode = ""
        _landphone = ""
        _mobile = ""
        _spQualification = ""
        _ipc_claim = ""
        _recall = ""
        _visitno = ""
        _rt_code = ""
        _admit_docode = ""
        _ptcpttype = ""
        _ipc_status = ""
        _IndividualIPNO = ""
        _admplan = ""
        _ec_code_encounter = ""
        _ec_code_start = ""
        _ipc_taxreq = ""
        _rmSlNo = ""
        _occupType = ""
        _releaseType = ""
        _occupBy = ""
        _rmcRlNo = ""
        _rmnNo = ""
        _bdcHour = ""
        _bdcminHour = ""
        _teleActivated = ""
        _vrqslno = ""
        _RMC_INSMODULE = ""
        _RMC_UPDMODULE = ""
        _RMC_OSUSER = ""
        _RMC_MACHINE = ""
        _US_CODE = ""
        _releaseUsCode = ""
        _rbcSlno = ""
        _pdCode = ""
        ' Both Decimals start at 0, the same as their default value.
        _svnQty = 0
        _svnRate = 0
        _scvCancel = ""
        _svcFlag = ""
        _svcMhcode = ""
        _svnhospitalRate = ""
        _id_code = ""
        _id_number = ""
        _apprvlno = ""
        _IPC_FULLRENT_FIRSTOCCUPPT = ""
        _selectedSZ = ""
        _sharedstatus = ""
        _IPC_BED = ""
        _ipc_extrarent = ""
        _IPC_BLOCKIPCREDITBL = ""
        _IPC_BLOCKIPCREDITPH = ""
        _PkcStatus = ""
        _assignedDoctor = ""
        _ipc_BystanderName = ""
        _Ipc_BystanderPhone = ""
        _Ptc_Blip_Paytype = ""
        ' The constructor ends here without touching any DateTime field, _isnewinsurance,
        ' _RefHospitalCode or _RefDocode, which is why those keep their language defaults on a new
        ' object.
        _Ptc_Phip_Paytype = ""

    End Sub

#Region "Accessor Methods"
    ''' <summary>
    ''' In Visual Basic Date is the same type as System.DateTime, so this property and its backing
    ''' field need no conversion in either direction.
    ''' </summary>
    Public Property admissionDate() As Date
        Get
            Return _admissionDate
        End Get
        Set(ByVal value As Date)
            _admissionDate = value
        End Set
    End Property

    ''' <summary>
    ''' Like every setter here it accepts Nothing, so the "" set by the constructor can be replaced
    ''' by Nothing and a later reader would then see Nothing.
    ''' </summary>
    Public Property PatientNo() As String
        Get
            Return _PatientNo
        End Get
        Set(ByVal value As String)
            _PatientNo = value
        End Set
    End Property

    Public Property sa_Code() As String
        Get
            Return _sa_Code
        End Get
        Set(ByVal value As String)
            _sa_Code = value
        End Set
    End Property

    Public Property PatientName() As String
        Get
            Return _PatientName
        End Get
        Set(ByVal value As String)
            _PatientName = value
        End Set
    End Property

    Public Property guardianName() As String
        Get
            Return _guardianName
        End Get
        Set(ByVal value As String)
            _guardianName = value
        End Set
    End Property

    Public Property guardReCode() As String
        Get
            Return _guardReCode
        End Get
        Set(ByVal value As String)
            _guardReCode = value
        End Set
    End Property

    Public Property motherName() As String
        Get
            Return _motherName
        End Get
        Set(ByVal value As String)
            _motherName = value
        End Set
    End Property

    ''' <summary>
    ''' Storing a date of birth has no side effects; the age properties below keep their own values.
    ''' </summary>
    Public Property DOB() As Date
        Get
            Return _DOB
        End Get
        Set(ByVal value As Date)
            _DOB = value
        End Set
    End Property

    ''' <summary>
    ''' No range or consistency check, so a value such as 400 days is stored as given while the
    ''' month and year ages stay unchanged.
    ''' </summary>
    Public Property Ptn_DayAge() As Decimal
        Get
            Return _Ptn_DayAge
        End Get
        Set(ByVal value As Decimal)
            _Ptn_DayAge = value
        End Set
    End Property

    Public Property Ptn_Age() As Decimal
        Get
            Return _Ptn_Age
        End Get
        Set(ByVal value As Decimal)
            _Ptn_Age = value
        End Set
    End Property

    Public Property Ptn_MonthAge() As Decimal
        Get
            Return _Ptn_MonthAge
        End Get
        Set(ByVal value As Decimal)
            _Ptn_MonthAge = value
        End Set
    End Property

    Public Property Ptn_YearAge() As Decimal
        Get
            Return _Ptn_YearAge
        End Get
        Set(ByVal value As Decimal)
            _Ptn_YearAge = value
        End Set
    End Property

    Public Property Ptc_Sex() As String
        Get
            Return _Ptc_Sex
        End Get
        Set(ByVal value As String)
            _Ptc_Sex = value
        End Set
    End Property

    Public Property ocCode() As String
        Get
            Return _ocCode
        End Get
        Set(ByVal value As String)
            _ocCode = value
        End Set
    End Property

    ''' <summary>
    ''' Stored as given, with no check against the age fields or DOB.
    ''' </summary>
    Public Property marriage_age() As Decimal
        Get
            Return _marriage_age
        End Get
        Set(ByVal value As Decimal)
            _marriage_age = value
        End Set
    End Property

    Public Property address1() As String
        Get
            Return _address1
        End Get
        Set(ByVal value As String)
            _address1 = value
        End Set
    End Property

    Public Property address2() As String
        Get
            Return _address2
        End Get
        Set(ByVal value As String)
            _address2 = value
        End Set
    End Property

    Public Property address3() As String
        Get
            Return _address3
        End Get
        Set(ByVal value As String)
            _address3 = value
        End Set
    End Property

    Public Property address4() As String
        Get
            Return _address4
        End Get
        Set(ByVal value As String)
            _address4 = value
        End Set
    End Property

    Public Property pin() As String
        Get
            Return _pin
        End Get
        Set(ByVal value As String)
            _pin = value
        End Set
    End Property

    Public Property pcaddress1() As String
        Get
            Return _pcaddress1
        End Get
        Set(ByVal value As String)
            _pcaddress1 = value
        End Set
    End Property

    Public Property pcaddress2() As String
        Get
            Return _pcaddress2
        End Get
        Set(ByVal value As String)
            _pcaddress2 = value
        End Set
    End Property

    Public Property pcaddress3() As String
        Get
            Return _pcaddress3
        End Get
        Set(ByVal value As String)
            _pcaddress3 = value
        End Set
    End Property

    Public Property pcaddress4() As String
        Get
            Return _pcaddress4
        End Get
        Set(ByVal value As String)
            _pcaddress4 = value
        End Set
    End Property

    Public Property qualification() As String
        Get
            Return _qualification
        End Get
        Set(ByVal value As String)
            _qualification = value
        End Set
    End Property

    Public Property reCode() As String
        Get
            Return _reCode
        End Get
        Set(ByVal value As String)
            _reCode = value
        End Set
    End Property

    Public Property stCode() As String
        Get
            Return _stCode
        End Get
        Set(ByVal value As String)
            _stCode = value
        End Set
    End Property

    Public Property relation() As String
        Get
            Return _relation
        End Get
        Set(ByVal value As String)
            _relation = value
        End Set
    End Property

    Public Property ptCode() As String
        Get
            Return _ptCode
        End Get
        Set(ByVal value As String)
            _ptCode = value
        End Set
    End Property

    Public Property cuCode() As String
        Get
            Return _cuCode
        End Get
        Set(ByVal value As String)
            _cuCode = value
        End Set
    End Property

    Public Property cardno() As String
        Get
            Return _cardno
        End Get
        Set(ByVal value As String)
            _cardno = value
        End Set
    End Property

    Public Property curef() As String
        Get
            Return _curef
        End Get
        Set(ByVal value As String)
            _curef = value
        End Set
    End Property

    ''' <summary>
    ''' Returns Date.MinValue until a caller has assigned a date.
    ''' </summary>
    Public Property refdate() As Date
        Get
            Return _refdate
        End Get
        Set(ByVal value As Date)
            _refdate = value
        End Set
    End Property

    Public Property paymentype() As String
        Get
            Return _paymentype
        End Get
        Set(ByVal value As String)
            _paymentype = value
        End Set
    End Property

    Public Property bdCode() As String
        Get
            Return _bdCode
        End Get
        Set(ByVal value As String)
            _bdCode = value
        End Set
    End Property

    Public Property doCode() As String
        Get
            Return _doCode
        End Get
        Set(ByVal value As String)
            _doCode = value
        End Set
    End Property

    Public Property refDoctor() As String
        Get
            Return _refDoctor
        End Get
        Set(ByVal value As String)
            _refDoctor = value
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

    Public Property remark() As String
        Get
            Return _remark
        End Get
        Set(ByVal value As String)
            _remark = value
        End Set
    End Property

    Public Property ipNo() As String
        Get
            Return _ipNo
        End Get
        Set(ByVal value As String)
            _ipNo = value
        End Set
    End Property

    Public Property usCode() As String
        Get
            Return _usCode
        End Get
        Set(ByVal value As String)
            _usCode = value
        End Set
    End Property

    Public Property patinentdesc() As String
        Get
            Return _patinentdesc
        End Get
        Set(ByVal value As String)
            _patinentdesc = value
        End Set
    End Property

    Public Property patinentStatus() As String
        Get
            Return _patinentStatus
        End Get
        Set(ByVal value As String)
            _patinentStatus = value
        End Set
    End Property

    Public Property rcCode() As String
        Get
            Return _rcCode
        End Get
        Set(ByVal value As String)
            _rcCode = value
        End Set
    End Property

    Public Property dmdDate() As Date
        Get
            Return _dmdDate
        End Get
        Set(ByVal value As Date)
            _dmdDate = value
        End Set
    End Property

    Public Property dmcslno() As String
        Get
            Return _dmcslno
        End Get
        Set(ByVal value As String)
            _dmcslno = value
        End Set
    End Property

    Public Property ipdpart() As Date
        Get
            Return _ipdpart
        End Get
        Set(ByVal value As Date)
            _ipdpart = value
        End Set
    End Property

    Public Property disusCode() As String
        Get
            Return _disusCode
        End Get
        Set(ByVal value As String)
            _disusCode = value
        End Set
    End Property

    Public Property scCode() As String
        Get
            Return _scCode
        End Get
        Set(ByVal value As String)
            _scCode = value
        End Set
    End Property

    Public Property icdCode() As String
        Get
            Return _icdCode
        End Get
        Set(ByVal value As String)
            _icdCode = value
        End Set
    End Property

    Public Property insuranceSlno() As String
        Get
            Return _insuranceSlno
        End Get
        Set(ByVal value As String)
            _insuranceSlno = value
        End Set
    End Property

    ''' <summary>
    ''' Plain storage; the value is never computed from the admission, release or occupancy dates.
    ''' </summary>
    Public Property ipstay() As Decimal
        Get
            Return _ipstay
        End Get
        Set(ByVal value As Decimal)
            _ipstay = value
        End Set
    End Property

    Public Property insclaim() As String
        Get
            Return _insclaim
        End Get
        Set(ByVal value As String)
            _insclaim = value
        End Set
    End Property

    Public Property empCode() As String
        Get
            Return _empCode
        End Get
        Set(ByVal value As String)
            _empCode = value
        End Set
    End Property

    Public Property iprecal() As String
        Get
            Return _iprecal
        End Get
        Set(ByVal value As String)
            _iprecal = value
        End Set
    End Property

    Public Property insApprovalCode() As String
        Get
            Return _insApprovalCode
        End Get
        Set(ByVal value As String)
            _insApprovalCode = value
        End Set
    End Property

    Public Property pkCode() As String
        Get
            Return _pkCode
        End Get
        Set(ByVal value As String)
            _pkCode = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the stored text as is; callers that need a Date must parse it, and parsing the
    ''' default "" fails.
    ''' </summary>
    Public Property pkStDate() As String
        Get
            Return _pkStDate
        End Get
        Set(ByVal value As String)
            _pkStDate = value
        End Set
    End Property

    ''' <summary>
    ''' Returns Date.MinValue on an object that has never had this set.
    ''' </summary>
    Public Property pkAddedOn() As Date
        Get
            Return _pkAddedOn
        End Get
        Set(ByVal value As Date)
            _pkAddedOn = value
        End Set
    End Property

    Public Property pkAddedBy() As String
        Get
            Return _pkAddedBy
        End Get
        Set(ByVal value As String)
            _pkAddedBy = value
        End Set
    End Property

    Public Property capaydedsplit() As String
        Get
            Return _capaydedsplit
        End Get
        Set(ByVal value As String)
            _capaydedsplit = value
        End Set
    End Property

    Public Property mhCode() As String
        Get
            Return _mhCode
        End Get
        Set(ByVal value As String)
            _mhCode = value
        End Set
    End Property

    Public Property IdmitTypeCode() As String
        Get
            Return _IdmitTypeCode
        End Get
        Set(ByVal value As String)
            _IdmitTypeCode = value
        End Set
    End Property

    Public Property rlCode() As String
        Get
            Return _rlCode
        End Get
        Set(ByVal value As String)
            _rlCode = value
        End Set
    End Property

    Public Property ipcdiagnosis() As String
        Get
            Return _ipcdiagnosis
        End Get
        Set(ByVal value As String)
            _ipcdiagnosis = value
        End Set
    End Property

    Public Property rgcode() As String
        Get
            Return _rgcode
        End Get
        Set(ByVal value As String)
            _rgcode = value
        End Set
    End Property

    Public Property fatherName() As String
        Get
            Return _fatherName
        End Get
        Set(ByVal value As String)
            _fatherName = value
        End Set
    End Property

    Public Property mlc() As String
        Get
            Return _mlc
        End Get
        Set(ByVal value As String)
            _mlc = value
        End Set
    End Property

    Public Property inhouse() As String
        Get
            Return _inhouse
        End Get
        Set(ByVal value As String)
            _inhouse = value
        End Set
    End Property

    Public Property msCode() As String
        Get
            Return _msCode
        End Get
        Set(ByVal value As String)
            _msCode = value
        End Set
    End Property

    Public Property landphone() As String
        Get
            Return _landphone
        End Get
        Set(ByVal value As String)
            _landphone = value
        End Set
    End Property

    Public Property mobile() As String
        Get
            Return _mobile
        End Get
        Set(ByVal value As String)
            _mobile = value
        End Set
    End Property

    Public Property spQualification() As String
        Get
            Return _spQualification
        End Get
        Set(ByVal value As String)
            _spQualification = value
        End Set
    End Property

    Public Property ipc_claim() As String
        Get
            Return _ipc_claim
        End Get
        Set(ByVal value As String)
            _ipc_claim = value
        End Set
    End Property

    Public Property recall() As String
        Get
            Return _recall
        End Get
        Set(ByVal value As String)
            _recall = value
        End Set
    End Property

    Public Property visitno() As String
        Get
            Return _visitno
        End Get
        Set(ByVal value As String)
            _visitno = value
        End Set
    End Property

    ''' <summary>
    ''' Reads False on a new instance because the constructor never assigns the backing field.
    ''' </summary>
    Public Property isnewinsurance() As Boolean
        Get
            Return _isnewinsurance
        End Get
        Set(ByVal value As Boolean)
            _isnewinsurance = value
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

    Public Property admit_docode() As String
        Get
            Return _admit_docode
        End Get
        Set(ByVal value As String)
            _admit_docode = value
        End Set
    End Property

    Public Property ptcpttype() As String
        Get
            Return _ptcpttype
        End Get
        Set(ByVal value As String)
            _ptcpttype = value
        End Set
    End Property

    Public Property ipc_status() As String
        Get
            Return _ipc_status
        End Get
        Set(ByVal value As String)
            _ipc_status = value
        End Set
    End Property

    Public Property IndividualIPNO() As String
        Get
            Return _IndividualIPNO
        End Get
        Set(ByVal value As String)
            _IndividualIPNO = value
        End Set
    End Property

    Public Property admplan() As String
        Get
            Return _admplan
        End Get
        Set(ByVal value As String)
            _admplan = value
        End Set
    End Property

    Public Property ec_code_encounter() As String
        Get
            Return _ec_code_encounter
        End Get
        Set(ByVal value As String)
            _ec_code_encounter = value
        End Set
    End Property

    Public Property ec_code_start() As String
        Get
            Return _ec_code_start
        End Get
        Set(ByVal value As String)
            _ec_code_start = value
        End Set
    End Property

    Public Property ipc_taxreq() As String
        Get
            Return _ipc_taxreq
        End Get
        Set(ByVal value As String)
            _ipc_taxreq = value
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
    ''' Independent of releaseDate; setting either one leaves the other unchanged.
    ''' </summary>
    Public Property occupDate() As Date
        Get
            Return _occupDate
        End Get
        Set(ByVal value As Date)
            _occupDate = value
        End Set
    End Property

    Public Property occupType() As String
        Get
            Return _occupType
        End Get
        Set(ByVal value As String)
            _occupType = value
        End Set
    End Property

    Public Property releaseDate() As Date
        Get
            Return _releaseDate
        End Get
        Set(ByVal value As Date)
            _releaseDate = value
        End Set
    End Property

    Public Property releaseType() As String
        Get
            Return _releaseType
        End Get
        Set(ByVal value As String)
            _releaseType = value
        End Set
    End Property

    Public Property occupBy() As String
        Get
            Return _occupBy
        End Get
        Set(ByVal value As String)
            _occupBy = value
        End Set
    End Property

    Public Property rmcRlNo() As String
        Get
            Return _rmcRlNo
        End Get
        Set(ByVal value As String)
            _rmcRlNo = value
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

    ''' <summary>
    ''' Returns a String, so a value like "2" and "02" are stored as different text.
    ''' </summary>
    Public Property bdcHour() As String
        Get
            Return _bdcHour
        End Get
        Set(ByVal value As String)
            _bdcHour = value
        End Set
    End Property

    Public Property bdcminHour() As String
        Get
            Return _bdcminHour
        End Get
        Set(ByVal value As String)
            _bdcminHour = value
        End Set
    End Property

    Public Property teleActivated() As String
        Get
            Return _teleActivated
        End Get
        Set(ByVal value As String)
            _teleActivated = value
        End Set
    End Property

    Public Property vrqslno() As String
        Get
            Return _vrqslno
        End Get
        Set(ByVal value As String)
            _vrqslno = value
        End Set
    End Property

    Public Property RMC_INSMODULE() As String
        Get
            Return _RMC_INSMODULE
        End Get
        Set(ByVal value As String)
            _RMC_INSMODULE = value
        End Set
    End Property

    Public Property RMC_UPDMODULE() As String
        Get
            Return _RMC_UPDMODULE
        End Get
        Set(ByVal value As String)
            _RMC_UPDMODULE = value
        End Set
    End Property

    Public Property RMC_OSUSER() As String
        Get
            Return _RMC_OSUSER
        End Get
        Set(ByVal value As String)
            _RMC_OSUSER = value
        End Set
    End Property

    Public Property RMC_MACHINE() As String
        Get
            Return _RMC_MACHINE
        End Get
        Set(ByVal value As String)
            _RMC_MACHINE = value
        End Set
    End Property

    ''' <summary>
    ''' Distinct property from usCode; reading one never reflects a value written to the other.
    ''' </summary>
    Public Property US_CODE() As String
        Get
            Return _US_CODE
        End Get
        Set(ByVal value As String)
            _US_CODE = value
        End Set
    End Property

    Public Property rbdReleaseDate() As Date
        Get
            Return _rbdReleaseDate
        End Get
        Set(ByVal value As Date)
            _rbdReleaseDate = value
        End Set
    End Property

    Public Property releaseUsCode() As String
        Get
            Return _releaseUsCode
        End Get
        Set(ByVal value As String)
            _releaseUsCode = value
        End Set
    End Property

    Public Property rbcSlno() As String
        Get
            Return _rbcSlno
        End Get
        Set(ByVal value As String)
            _rbcSlno = value
        End Set
    End Property

    Public Property rbdsvdDate() As Date
        Get
            Return _rbdsvdDate
        End Get
        Set(ByVal value As Date)
            _rbdsvdDate = value
        End Set
    End Property

    Public Property pdCode() As String
        Get
            Return _pdCode
        End Get
        Set(ByVal value As String)
            _pdCode = value
        End Set
    End Property

    ''' <summary>
    ''' Decimal with no lower bound, so zero or negative quantities are accepted.
    ''' </summary>
    Public Property svnQty() As Decimal
        Get
            Return _svnQty
        End Get
        Set(ByVal value As Decimal)
            _svnQty = value
        End Set
    End Property

    Public Property svnRate() As Decimal
        Get
            Return _svnRate
        End Get
        Set(ByVal value As Decimal)
            _svnRate = value
        End Set
    End Property

    ''' <summary>
    ''' Despite its name this property takes and returns a Date, and it reads Date.MinValue until
    ''' set.
    ''' </summary>
    Public Property dvSlNo() As Date
        Get
            Return _dvSlNo
        End Get
        Set(ByVal value As Date)
            _dvSlNo = value
        End Set
    End Property

    Public Property scvCancel() As String
        Get
            Return _scvCancel
        End Get
        Set(ByVal value As String)
            _scvCancel = value
        End Set
    End Property

    Public Property svcFlag() As String
        Get
            Return _svcFlag
        End Get
        Set(ByVal value As String)
            _svcFlag = value
        End Set
    End Property

    Public Property svcMhcode() As String
        Get
            Return _svcMhcode
        End Get
        Set(ByVal value As String)
            _svcMhcode = value
        End Set
    End Property

    ''' <summary>
    ''' String property, unlike the Decimal svnRate; the caller converts it if it is used in
    ''' arithmetic.
    ''' </summary>
    Public Property svnhospitalRate() As String
        Get
            Return _svnhospitalRate
        End Get
        Set(ByVal value As String)
            _svnhospitalRate = value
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

    Public Property id_number() As String
        Get
            Return _id_number
        End Get
        Set(ByVal value As String)
            _id_number = value
        End Set
    End Property

    Public Property apprvlno() As String
        Get
            Return _apprvlno
        End Get
        Set(ByVal value As String)
            _apprvlno = value
        End Set
    End Property

    ''' <summary>
    ''' Reads Date.MinValue until set, since the constructor leaves the field alone.
    ''' </summary>
    Public Property apprvldate() As Date
        Get
            Return _apprvldate
        End Get
        Set(ByVal value As Date)
            _apprvldate = value
        End Set
    End Property

    Public Property IPC_FULLRENT_FIRSTOCCUPPT() As String
        Get
            Return _IPC_FULLRENT_FIRSTOCCUPPT
        End Get
        Set(ByVal value As String)
            _IPC_FULLRENT_FIRSTOCCUPPT = value
        End Set
    End Property

    Public Property selectedSZ() As String
        Get
            Return _selectedSZ
        End Get
        Set(ByVal value As String)
            _selectedSZ = value
        End Set
    End Property

    Public Property sharedstatus() As String
        Get
            Return _sharedstatus
        End Get
        Set(ByVal value As String)
            _sharedstatus = value
        End Set
    End Property

    Public Property IPC_BED() As String
        Get
            Return _IPC_BED
        End Get
        Set(ByVal value As String)
            _IPC_BED = value
        End Set
    End Property

    Public Property ipc_extrarent() As String
        Get
            Return _ipc_extrarent
        End Get
        Set(ByVal value As String)
            _ipc_extrarent = value
        End Set
    End Property

    Public Property IPC_BLOCKIPCREDITBL() As String
        Get
            Return _IPC_BLOCKIPCREDITBL
        End Get
        Set(ByVal value As String)
            _IPC_BLOCKIPCREDITBL = value
        End Set
    End Property

    Public Property IPC_BLOCKIPCREDITPH() As String
        Get
            Return _IPC_BLOCKIPCREDITPH
        End Get
        Set(ByVal value As String)
            _IPC_BLOCKIPCREDITPH = value
        End Set
    End Property

    ''' <summary>
    ''' Can return Nothing on a new instance, because its backing field is not initialised in the
    ''' constructor.
    ''' </summary>
    Public Property RefHospitalCode() As String
        Get
            Return _RefHospitalCode
        End Get
        Set(ByVal value As String)
            _RefHospitalCode = value
        End Set
    End Property

    ''' <summary>
    ''' Like RefHospitalCode, returns Nothing until a value is assigned, so callers should check for
    ''' Nothing before calling string methods on it.
    ''' </summary>
    Public Property RefDocode() As String
        Get
            Return _RefDocode
        End Get
        Set(ByVal value As String)
            _RefDocode = value
        End Set
    End Property

    Public Property PkcStatus() As String
        Get
            Return _PkcStatus
        End Get
        Set(ByVal value As String)
            _PkcStatus = value
        End Set
    End Property

    Public Property assignedDoctor() As String
        Get
            Return _assignedDoctor
        End Get
        Set(ByVal value As String)
            _assignedDoctor = value
        End Set
    End Property

    Public Property ipc_BystanderName() As String
        Get
            Return _ipc_BystanderName
        End Get
        Set(ByVal value As String)
            _ipc_BystanderName = value
        End Set
    End Property

    Public Property Ipc_BystanderPhone() As String
        Get
            Return _Ipc_BystanderPhone
        End Get
        Set(ByVal value As String)
            _Ipc_BystanderPhone = value
        End Set
    End Property

    ''' <summary>
    ''' Ptc_Blip_Paytype and Ptc_Phip_Paytype are separate strings, each "" on a new instance and
    ''' each changed only through its own setter.
    ''' </summary>
    Public Property Ptc_Blip_Paytype() As String
        Get
            Return _Ptc_Blip_Paytype
        End Get
        Set(ByVal value As String)
            _Ptc_Blip_Paytype = value
        End Set
    End Property

    Public Property Ptc_Phip_Paytype() As String
        Get
            Return _Ptc_Phip_Paytype
        End Get
        Set(ByVal value As String)
            _Ptc_Phip_Paytype = value
        End Set
    End Property

#End Region

End Class
