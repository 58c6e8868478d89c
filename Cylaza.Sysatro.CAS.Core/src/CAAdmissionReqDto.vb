' Carries the fields of one admission request as plain values behind read/write properties, each
' of which stores and returns its private backing field with no validation, conversion or side
' effect. Nothing in the class derives one member from another. Any relationship among the values,
' such as between DOB and the age members or between the two address blocks, holds only if callers
' set it. String members start as empty strings, Decimal members at zero, the Boolean at False and
' DateTime members at the DateTime default. Members can be assigned in any order.
Option Strict Off
Imports System
'<summary>
' CAAdmissionReqDto DTO
'</summary>
Public Class CAAdmissionReqDto
Inherits DTO

#Region "CAAdmissionReqDto Variable Declarations"
''' <summary>
''' This field has no initializer, so until assigned it holds the default DateTime value,
''' DateTime.MinValue. Code reading it cannot tell an unset date from that value. The same holds for
''' _DOB, _refdate, _dmdDate, _ipdpart and _pkAddedOn.
''' </summary>
Private _admissionDate As DateTime
''' <summary>
''' String backing fields start as an empty string, so a newly created object returns "" rather than
''' Nothing. A caller can still assign Nothing through the setter, after which the getter returns
''' Nothing.
''' </summary>
Private _PatientNo As String = ""
Private _sa_Code As String = ""
Private _PatientName As String = ""
Private _guardianName As String = ""
Private _guardReCode As String = ""
Private _motherName As String = ""
Private _DOB As DateTime
''' <summary>
''' The four age fields are separate Decimal values starting at 0. None is computed from _DOB or
''' from each other, so setting DOB leaves all four at 0 until each is assigned.
''' </summary>
Private _Ptn_DayAge As Decimal = 0.00
Private _Ptn_Age As Decimal = 0.00
Private _Ptn_MonthAge As Decimal = 0.00
Private _Ptn_YearAge As Decimal = 0.00
Private _Ptc_Sex As String = ""
Private _ocCode As String = ""
''' <summary>
''' Starts at 0, and an assigned 0 looks the same as a value that was never set.
''' </summary>
Private _marriage_age As Decimal = 0.00
''' <summary>
''' There are two parallel blocks of four address lines, with _pin alongside the first. Each line is
''' stored on its own, so copying one block into the other must be done line by line by the caller.
''' </summary>
Private _address1 As String = ""
Private _address2 As String = ""
Private _address3 As String = ""
Private _address4 As String = ""
Private _pin As String = ""
Private _pcaddress1 As String = ""
Private _pcaddress2 As String = ""
Private _pcaddress3 As String = ""
Private _pcaddress4 As String = ""
Private _qualification As String = ""
Private _reCode As String = ""
Private _stCode As String = ""
Private _relation As String = ""
Private _ptCode As String = ""
Private _cuCode As String = ""
Private _cardno As String = ""
Private _curef As String = ""
Private _refdate As DateTime
Private _paymentype As String = ""
Private _bdCode As String = ""
Private _doCode As String = ""
Private _refDoctor As String = ""
Private _rsCode As String = ""
Private _remark As String = ""
Private _ipNo As String = ""
Private _usCode As String = ""
Private _patinentdesc As String = ""
Private _patinentStatus As String = ""
Private _rcCode As String = ""
Private _dmdDate As DateTime
Private _dmcslno As String = ""
Private _ipdpart As DateTime
Private _disusCode As String = ""
Private _scCode As String = ""
Private _icdCode As String = ""
Private _insuranceSlno As String = ""
''' <summary>
''' Being Decimal, this keeps fractional values exactly as assigned. It starts at 0 and is not
''' worked out from admissionDate or any other date here.
''' </summary>
Private _ipstay As Decimal = 0.00
Private _insclaim As String = ""
Private _empCode As String = ""
Private _iprecal As String = ""
Private _insApprovalCode As String = ""
Private _pkCode As String = ""
''' <summary>
''' This field is typed String, unlike the neighbouring _pkAddedOn. Whatever text is assigned is
''' kept as it is, with no date parsing or format check.
''' </summary>
Private _pkStDate As String = ""
Private _pkAddedOn As DateTime
Private _pkAddedBy As String = ""
Private _capaydedsplit As String = ""
Private _mhCode As String = ""
Private _IdmitTypeCode As String = ""
Private _rlCode As String = ""
Private _ipcdiagnosis As String = ""
Private _rgcode As String = ""
Private _fatherName As String = ""
Private _mlc As String = ""
Private _inhouse As String = ""
Private _msCode As String = ""
Private _landphone As String = ""
Private _mobile As String = ""
Private _spQualification As String = ""
Private _ipc_claim As String = ""
Private _recall As String = ""
Private _visitno As String = ""
''' <summary>
''' This Boolean has no initializer, so it is False until set.
''' </summary>
Private _isnewinsurance As Boolean
Private _rt_code As String = ""
Private _admit_docode As String = ""
#End Region

#Region "CAAdmissionReqDto Public Properties"
''' <summary>
''' Every property below follows the same pattern. The getter returns the backing field, and the
''' setter overwrites it without trimming, range checks or change notification, so any value the
''' type allows is accepted.
''' </summary>
Public Property admissionDate() As DateTime
Get
	Return _admissionDate
End Get
Set(ByVal Value As DateTime)
		_admissionDate = Value
End Set
End Property

Public Property PatientNo() As String
Get
	Return _PatientNo
End Get
Set(ByVal Value As String)
		_PatientNo = Value
End Set
End Property

Public Property sa_Code() As String
Get
	Return _sa_Code
End Get
Set(ByVal Value As String)
		_sa_Code = Value
End Set
End Property

Public Property PatientName() As String
Get
	Return _PatientName
End Get
Set(ByVal Value As String)
		_PatientName = Value
End Set
End Property

Public Property guardianName() As String
Get
	Return _guardianName
End Get
Set(ByVal Value As String)
		_guardianName = Value
End Set
End Property

Public Property guardReCode() As String
Get
	Return _guardReCode
End Get
Set(ByVal Value As String)
		_guardReCode = Value
End Set
End Property

Public Property motherName() As String
Get
	Return _motherName
End Get
Set(ByVal Value As String)
		_motherName = Value
End Set
End Property

''' <summary>
''' DOB is kept apart from the Ptn_ age properties, and changing it does not update them. For
''' example, setting a DOB two years back still leaves Ptn_YearAge at 0.
''' </summary>
Public Property DOB() As DateTime
Get
	Return _DOB
End Get
Set(ByVal Value As DateTime)
		_DOB = Value
End Set
End Property

Public Property Ptn_DayAge() As Decimal
Get
	Return _Ptn_DayAge
End Get
Set(ByVal Value As Decimal)
		_Ptn_DayAge = Value
End Set
End Property

Public Property Ptn_Age() As Decimal
Get
	Return _Ptn_Age
End Get
Set(ByVal Value As Decimal)
		_Ptn_Age = Value
End Set
End Property

Public Property Ptn_MonthAge() As Decimal
Get
	Return _Ptn_MonthAge
End Get
Set(ByVal Value As Decimal)
		_Ptn_MonthAge = Value
End Set
End Property

''' <summary>
''' Each age unit has its own property, and nothing converts between them. Setting Ptn_MonthAge to
''' 24 leaves Ptn_YearAge unchanged.
''' </summary>
Public Property Ptn_YearAge() As Decimal
Get
	Return _Ptn_YearAge
End Get
Set(ByVal Value As Decimal)
		_Ptn_YearAge = Value
End Set
End Property

Public Property Ptc_Sex() As String
Get
	Return _Ptc_Sex
End Get
Set(ByVal Value As String)
		_Ptc_Sex = Value
End Set
End Property

Public Property ocCode() As String
Get
	Return _ocCode
End Get
Set(ByVal Value As String)
		_ocCode = Value
End Set
End Property

Public Property marriage_age() As Decimal
Get
	Return _marriage_age
End Get
Set(ByVal Value As Decimal)
		_marriage_age = Value
End Set
End Property

''' <summary>
''' Writing address1 changes only this line. pcaddress1 and the other lines keep their own values.
''' </summary>
Public Property address1() As String
Get
	Return _address1
End Get
Set(ByVal Value As String)
		_address1 = Value
End Set
End Property

Public Property address2() As String
Get
	Return _address2
End Get
Set(ByVal Value As String)
		_address2 = Value
End Set
End Property

Public Property address3() As String
Get
	Return _address3
End Get
Set(ByVal Value As String)
		_address3 = Value
End Set
End Property

Public Property address4() As String
Get
	Return _address4
End Get
Set(ByVal Value As String)
		_address4 = Value
End Set
End Property

Public Property pin() As String
Get
	Return _pin
End Get
Set(ByVal Value As String)
		_pin = Value
End Set
End Property

Public Property pcaddress1() As String
Get
	Return _pcaddress1
End Get
Set(ByVal Value As String)
		_pcaddress1 = Value
End Set
End Property

Public Property pcaddress2() As String
Get
	Return _pcaddress2
End Get
Set(ByVal Value As String)
		_pcaddress2 = Value
End Set
End Property

Public Property pcaddress3() As String
Get
	Return _pcaddress3
End Get
Set(ByVal Value As String)
		_pcaddress3 = Value
End Set
End Property

Public Property pcaddress4() As String
Get
	Return _pcaddress4
End Get
Set(ByVal Value As String)
		_pcaddress4 = Value
End Set
End Property

Public Property qualification() As String
Get
	Return _qualification
End Get
Set(ByVal Value As String)
		_qualification = Value
End Set
End Property

Public Property reCode() As String
Get
	Return _reCode
End Get
Set(ByVal Value As String)
		_reCode = Value
End Set
End Property

Public Property stCode() As String
Get
	Return _stCode
End Get
Set(ByVal Value As String)
		_stCode = Value
End Set
End Property

Public Property relation() As String
Get
	Return _relation
End Get
Set(ByVal Value As String)
		_relation = Value
End Set
End Property

Public Property ptCode() As String
Get
	Return _ptCode
End Get
Set(ByVal Value As String)
		_ptCode = Value
End Set
End Property

Public Property cuCode() As String
Get
	Return _cuCode
End Get
Set(ByVal Value As String)
		_cuCode = Value
End Set
End Property

Public Property cardno() As String
Get
	Return _cardno
End Get
Set(ByVal Value As String)
		_cardno = Value
End Set
End Property

Public Property curef() As String
Get
	Return _curef
End Get
Set(ByVal Value As String)
		_curef = Value
End Set
End Property

Public Property refdate() As DateTime
Get
	Return _refdate
End Get
Set(ByVal Value As DateTime)
		_refdate = Value
End Set
End Property

Public Property paymentype() As String
Get
	Return _paymentype
End Get
Set(ByVal Value As String)
		_paymentype = Value
End Set
End Property

Public Property bdCode() As String
Get
	Return _bdCode
End Get
Set(ByVal Value As String)
		_bdCode = Value
End Set
End Property

Public Property doCode() As String
Get
	Return _doCode
End Get
Set(ByVal Value As String)
		_doCode = Value
End Set
End Property

Public Property refDoctor() As String
Get
	Return _refDoctor
End Get
Set(ByVal Value As String)
		_refDoctor = Value
End Set
End Property

Public Property rsCode() As String
Get
	Return _rsCode
End Get
Set(ByVal Value As String)
		_rsCode = Value
End Set
End Property

Public Property remark() As String
Get
	Return _remark
End Get
Set(ByVal Value As String)
		_remark = Value
End Set
End Property

Public Property ipNo() As String
Get
	Return _ipNo
End Get
Set(ByVal Value As String)
		_ipNo = Value
End Set
End Property

Public Property usCode() As String
Get
	Return _usCode
End Get
Set(ByVal Value As String)
		_usCode = Value
End Set
End Property

Public Property patinentdesc() As String
Get
	Return _patinentdesc
End Get
Set(ByVal Value As String)
		_patinentdesc = Value
End Set
End Property

Public Property patinentStatus() As String
Get
	Return _patinentStatus
End Get
Set(ByVal Value As String)
		_patinentStatus = Value
End Set
End Property

Public Property rcCode() As String
Get
	Return _rcCode
End Get
Set(ByVal Value As String)
		_rcCode = Value
End Set
End Property

''' <summary>
''' Like the other DateTime properties, this returns DateTime.MinValue until assigned. A caller that
''' needs to detect "not set" must compare against that value.
''' </summary>
Public Property dmdDate() As DateTime
Get
	Return _dmdDate
End Get
Set(ByVal Value As DateTime)
		_dmdDate = Value
End Set
End Property

Public Property dmcslno() As String
Get
	Return _dmcslno
End Get
Set(ByVal Value As String)
		_dmcslno = Value
End Set
End Property

Public Property ipdpart() As DateTime
Get
	Return _ipdpart
End Get
Set(ByVal Value As DateTime)
		_ipdpart = Value
End Set
End Property

Public Property disusCode() As String
Get
	Return _disusCode
End Get
Set(ByVal Value As String)
		_disusCode = Value
End Set
End Property

Public Property scCode() As String
Get
	Return _scCode
End Get
Set(ByVal Value As String)
		_scCode = Value
End Set
End Property

Public Property icdCode() As String
Get
	Return _icdCode
End Get
Set(ByVal Value As String)
		_icdCode = Value
End Set
End Property

Public Property insuranceSlno() As String
Get
	Return _insuranceSlno
End Get
Set(ByVal Value As String)
		_insuranceSlno = Value
End Set
End Property

Public Property ipstay() As Decimal
Get
	Return _ipstay
End Get
Set(ByVal Value As Decimal)
		_ipstay = Value
End Set
End Property

Public Property insclaim() As String
Get
	Return _insclaim
End Get
Set(ByVal Value As String)
		_insclaim = Value
End Set
End Property

Public Property empCode() As String
Get
	Return _empCode
End Get
Set(ByVal Value As String)
		_empCode = Value
End Set
End Property

Public Property iprecal() As String
Get
	Return _iprecal
End Get
Set(ByVal Value As String)
		_iprecal = Value
End Set
End Property

Public Property insApprovalCode() As String
Get
	Return _insApprovalCode
End Get
Set(ByVal Value As String)
		_insApprovalCode = Value
End Set
End Property

Public Property pkCode() As String
Get
	Return _pkCode
End Get
Set(ByVal Value As String)
		_pkCode = Value
End Set
End Property

''' <summary>
''' The getter returns the exact text last assigned. It is not checked against pkAddedOn or any
''' other DateTime member.
''' </summary>
Public Property pkStDate() As String
Get
	Return _pkStDate
End Get
Set(ByVal Value As String)
		_pkStDate = Value
End Set
End Property

Public Property pkAddedOn() As DateTime
Get
	Return _pkAddedOn
End Get
Set(ByVal Value As DateTime)
		_pkAddedOn = Value
End Set
End Property

Public Property pkAddedBy() As String
Get
	Return _pkAddedBy
End Get
Set(ByVal Value As String)
		_pkAddedBy = Value
End Set
End Property

Public Property capaydedsplit() As String
Get
	Return _capaydedsplit
End Get
Set(ByVal Value As String)
		_capaydedsplit = Value
End Set
End Property

Public Property mhCode() As String
Get
	Return _mhCode
End Get
Set(ByVal Value As String)
		_mhCode = Value
End Set
End Property

Public Property IdmitTypeCode() As String
Get
	Return _IdmitTypeCode
End Get
Set(ByVal Value As String)
		_IdmitTypeCode = Value
End Set
End Property

Public Property rlCode() As String
Get
	Return _rlCode
End Get
Set(ByVal Value As String)
		_rlCode = Value
End Set
End Property

Public Property ipcdiagnosis() As String
Get
	Return _ipcdiagnosis
End Get
Set(ByVal Value As String)
		_ipcdiagnosis = Value
End Set
End Property

Public Property rgcode() As String
Get
	Return _rgcode
End Get
Set(ByVal Value As String)
		_rgcode = Value
End Set
End Property

''' <summary>
''' fatherName, motherName and guardianName are three separate fields, and setting one never fills
''' another.
''' </summary>
Public Property fatherName() As String
Get
	Return _fatherName
End Get
Set(ByVal Value As String)
		_fatherName = Value
End Set
End Property

Public Property mlc() As String
Get
	Return _mlc
End Get
Set(ByVal Value As String)
		_mlc = Value
End Set
End Property

Public Property inhouse() As String
Get
	Return _inhouse
End Get
Set(ByVal Value As String)
		_inhouse = Value
End Set
End Property

Public Property msCode() As String
Get
	Return _msCode
End Get
Set(ByVal Value As String)
		_msCode = Value
End Set
End Property

Public Property landphone() As String
Get
	Return _landphone
End Get
Set(ByVal Value As String)
		_landphone = Value
End Set
End Property

Public Property mobile() As String
Get
	Return _mobile
End Get
Set(ByVal Value As String)
		_mobile = Value
End Set
End Property

Public Property spQualification() As String
Get
	Return _spQualification
End Get
Set(ByVal Value As String)
		_spQualification = Value
End Set
End Property

Public Property ipc_claim() As String
Get
	Return _ipc_claim
End Get
Set(ByVal Value As String)
		_ipc_claim = Value
End Set
End Property

Public Property recall() As String
Get
	Return _recall
End Get
Set(ByVal Value As String)
		_recall = Value
End Set
End Property

Public Property visitno() As String
Get
	Return _visitno
End Get
Set(ByVal Value As String)
		_visitno = Value
End Set
End Property

''' <summary>
''' A new object returns False here until a caller sets it.
''' </summary>
Public Property isnewinsurance() As Boolean
Get
	Return _isnewinsurance
End Get
Set(ByVal Value As Boolean)
		_isnewinsurance = Value
End Set
End Property

Public Property rt_code() As String
Get
	Return _rt_code
End Get
Set(ByVal Value As String)
		_rt_code = Value
End Set
End Property

''' <summary>
''' admit_docode and doCode are distinct fields. Assigning one does not change the other.
''' </summary>
Public Property admit_docode() As String
Get
	Return _admit_docode
End Get
Set(ByVal Value As String)
		_admit_docode = Value
End Set
End Property

#End Region

End Class  'End of Class
