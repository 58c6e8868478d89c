' Holds one dialysis record as plain settable properties: patient and doctor codes, screening
' flags with their test dates, prescription settings such as dry weight, duration and flow rates,
' per-session weights and pressures, machine and dialyser details, and two child lists. Nothing in
' the class computes, derives or validates a value; each setter stores what it is given and each
' getter returns it unchanged. The constructor seeds the flags, some numbers and the nullable
' dates. Every other string property starts as Nothing, and every non-nullable Date starts as
' Date.MinValue, until a caller assigns it.
Imports System
''' <summary>
''' No member here overrides or calls into the base type, so its members simply sit alongside these
''' properties.
''' </summary>
Public Class Dialysis
    Inherits DTO

#Region "Consructor"

    ''' <summary>
    ''' Runs on every New Dialysis(). A fresh instance therefore reads "N" from HepatitisB,
    ''' HepatitisC, HIV, HBsAb, HeparenModel, PatientStatus and IsContagious rather than Nothing.
    ''' </summary>
    Sub New()
        HepatitisB = "N"
        HepatitisC = "N"
        HIV = "N"
        HBsAb = "N"
        ' DryWeight, Infuicion, PumpSpeed and DialysateFlow are set to 0, which is already their
        ' language default, so removing these four lines would not change a new instance.
        DryWeight = 0
        HeparenModel = "N"
        ' Dosage and ANTIHBSABRESULT start as "" rather than Nothing. A member call such as Length
        ' therefore works on them, but it throws on string properties the constructor leaves
        ' unassigned.
        Dosage = ""
        Infuicion = 0
        PumpSpeed = 0
        DialysateFlow = 0
        PatientStatus = "N"
        ' Assigning Nothing to a Nullable(Of Date) leaves it with no value: HasValue is False and
        ' reading .Value throws until a date is stored. These four and DialLastVisitDate are the
        ' only dates in the class that can be empty.
        HepBDate = Nothing
        HepCDate = Nothing
        HivDate = Nothing
        HbsAbDate = Nothing
        ANTIHBSABRESULT = ""
        IsContagious = "N"
        DialLastVisitDate = Nothing

    End Sub
#End Region

#Region "Dialysis"


    ''' <summary>
    ''' Integer with no initialiser, so it reads 0 until set; the class neither generates nor checks
    ''' it, and 0 cannot be told apart from "never assigned".
    ''' </summary>
    Private _DPslno As Integer
    Public Property DPslno() As Integer
        Get
            Return _DPslno
        End Get
        Set(ByVal value As Integer)
            _DPslno = value
        End Set
    End Property



    ''' <summary>
    ''' Not assigned in the constructor, so it is Nothing on a new instance, as is DocCode below.
    ''' </summary>
    Private _PatientNo As String
    Public Property PatientNo() As String
        Get
            Return _PatientNo
        End Get
        Set(ByVal value As String)
            _PatientNo = value
        End Set
    End Property



    Private _DocCode As String
    Public Property DocCode() As String
        Get
            Return _DocCode
        End Get
        Set(ByVal value As String)
            _DocCode = value
        End Set
    End Property


    ''' <summary>
    ''' A non-nullable Date: if never assigned it reads as Date.MinValue, not as empty. Code that
    ''' needs to know whether it was set must compare against that value, and the same holds for
    ''' EditDate and ReqDate.
    ''' </summary>
    Private _StartDate As Date
    Public Property StartDate() As Date
        Get
            Return _StartDate
        End Get
        Set(ByVal value As Date)
            _StartDate = value
        End Set
    End Property

    ''' <summary>
    ''' Starts as "N" from the constructor. The setter accepts any string, including Nothing, so
    ''' that default holds only until a caller overwrites it; the same applies to HepatitisC and HIV
    ''' below.
    ''' </summary>
    Private _HepatitisB As String
    Public Property HepatitisB() As String
        Get
            Return _HepatitisB
        End Get
        Set(ByVal value As String)
            _HepatitisB = value
        End Set
    End Property

    Private _HepatitisC As String
    Public Property HepatitisC() As String
        Get
            Return _HepatitisC
        End Get
        Set(ByVal value As String)
            _HepatitisC = value
        End Set
    End Property

    Private _HIV As String
    Public Property HIV() As String
        Get
            Return _HIV
        End Get
        Set(ByVal value As String)
            _HIV = value
        End Set
    End Property

    ''' <summary>
    ''' Shares its name with HbsAbDate and ANTIHBSABRESULT, but the three are stored independently:
    ''' setting one does not change or clear the others.
    ''' </summary>
    Private _HBsAb As String
    Public Property HBsAb() As String
        Get
            Return _HBsAb
        End Get
        Set(ByVal value As String)
            _HBsAb = value
        End Set
    End Property

    ''' <summary>
    ''' DryWeight is a Double and keeps fractions, unlike Preweight and PostWeight further down,
    ''' which are Integers.
    ''' </summary>
    Private _DryWeight As Double
    Public Property DryWeight() As Double
        Get
            Return _DryWeight
        End Get
        Set(ByVal value As Double)
            _DryWeight = value
        End Set
    End Property

    ''' <summary>
    ''' Frequency is free text, while DialDuration below is a Double that starts at 0; neither is
    ''' set by the constructor.
    ''' </summary>
    Private _DialFrequency As String
    Public Property DialFrequency() As String
        Get
            Return _DialFrequency
        End Get
        Set(ByVal value As String)
            _DialFrequency = value
        End Set
    End Property

    Private _DialDuration As Double
    Public Property DialDuration() As Double
        Get
            Return _DialDuration
        End Get
        Set(ByVal value As Double)
            _DialDuration = value
        End Set
    End Property


    ''' <summary>
    ''' Starts as "N"; AntiCoag and AntiCoagType below are separate strings that start as Nothing
    ''' and are not kept consistent with it.
    ''' </summary>
    Private _HeparenModel As String
    Public Property HeparenModel() As String
        Get
            Return _HeparenModel
        End Get
        Set(ByVal value As String)
            _HeparenModel = value
        End Set
    End Property

    Private _AntiCoag As String
    Public Property AntiCoag() As String
        Get
            Return _AntiCoag
        End Get
        Set(ByVal value As String)
            _AntiCoag = value
        End Set
    End Property

    Private _AntiCoagType As String
    Public Property AntiCoagType() As String
        Get
            Return _AntiCoagType
        End Get
        Set(ByVal value As String)
            _AntiCoagType = value
        End Set
    End Property


    ''' <summary>
    ''' Dosage is a string, so any number or unit in it is whatever the caller stored; nothing here
    ''' parses it.
    ''' </summary>
    Private _Dosage As String
    Public Property Dosage() As String
        Get
            Return _Dosage
        End Get
        Set(ByVal value As String)
            _Dosage = value
        End Set
    End Property


    ''' <summary>
    ''' Integer, so a fractional amount must be converted before assignment. CInt rounds halves to
    ''' even: 2.5 becomes 2 and 3.5 becomes 4.
    ''' </summary>
    Private _Infuicion As Integer
    Public Property Infuicion() As Integer
        Get
            Return _Infuicion
        End Get
        Set(ByVal value As Integer)
            _Infuicion = value
        End Set
    End Property

    Private _PumpSpeed As Integer
    Public Property PumpSpeed() As Integer
        Get
            Return _PumpSpeed
        End Get
        Set(ByVal value As Integer)
            _PumpSpeed = value
        End Set
    End Property

    ''' <summary>
    ''' PumpSpeed and DialysateFlow are plain Integers set to 0 by the constructor, with no range
    ''' check on either.
    ''' </summary>
    Private _DialysateFlow As Integer
    Public Property DialysateFlow() As Integer
        Get
            Return _DialysateFlow
        End Get
        Set(ByVal value As Integer)
            _DialysateFlow = value
        End Set
    End Property

    Private _DialysisType As String
    Public Property DialysisType() As String
        Get
            Return _DialysisType
        End Get
        Set(ByVal value As String)
            _DialysisType = value
        End Set
    End Property


    Private _DialysateType As String
    Public Property DialysateType() As String
        Get
            Return _DialysateType
        End Get
        Set(ByVal value As String)
            _DialysateType = value
        End Set
    End Property

    Private _Remarks As String
    Public Property Remarks() As String
        Get
            Return _Remarks
        End Get
        Set(ByVal value As String)
            _Remarks = value
        End Set
    End Property


    Private _Staff As String
    Public Property Staff() As String
        Get
            Return _Staff
        End Get
        Set(ByVal value As String)
            _Staff = value
        End Set
    End Property

    Private _UserCode As String
    Public Property UserCode() As String
        Get
            Return _UserCode
        End Get
        Set(ByVal value As String)
            _UserCode = value
        End Set
    End Property


    ''' <summary>
    ''' Not stamped automatically: changing other properties leaves EditDate as it was, so callers
    ''' must set it themselves.
    ''' </summary>
    Private _EditDate As Date
    Public Property EditDate() As Date
        Get
            Return _EditDate
        End Get
        Set(ByVal value As Date)
            _EditDate = value
        End Set
    End Property

    Private _OPNKey As Integer
    Public Property OPNKey() As Integer
        Get
            Return _OPNKey
        End Get
        Set(ByVal value As Integer)
            _OPNKey = value
        End Set
    End Property

    ''' <summary>
    ''' VisitSlNo is a String while OPNKey above is an Integer; the class does not relate the two.
    ''' </summary>
    Private _VisitSlNo As String
    Public Property VisitSlNo() As String
        Get
            Return _VisitSlNo
        End Get
        Set(ByVal value As String)
            _VisitSlNo = value
        End Set
    End Property


    Private _ReqDate As Date
    Public Property ReqDate() As Date
        Get
            Return _ReqDate
        End Get
        Set(ByVal value As Date)
            _ReqDate = value
        End Set
    End Property


    ''' <summary>
    ''' Starts as "N"; like the other flags it accepts any string.
    ''' </summary>
    Private _PatientStatus As String
    Public Property PatientStatus() As String
        Get
            Return _PatientStatus
        End Get
        Set(ByVal value As String)
            _PatientStatus = value
        End Set
    End Property

    ''' <summary>
    ''' No list is created, so this is Nothing on a new instance, and enumerating it or calling Add
    ''' first throws NullReferenceException. The setter stores the caller's list reference, so later
    ''' changes made through that list show here too.
    ''' </summary>
    Private _lstScheduleDate As List(Of DialysisVisit)
    Public Property lstScheduleDate() As List(Of DialysisVisit)
        Get
            Return _lstScheduleDate
        End Get
        Set(ByVal value As List(Of DialysisVisit))
            _lstScheduleDate = value
        End Set
    End Property


    Private _Subjective As String
    Public Property Subjective() As String
        Get
            Return _Subjective
        End Get
        Set(ByVal value As String)
            _Subjective = value
        End Set
    End Property


    ''' <summary>
    ''' Integer, unlike DryWeight. A Double weight passed through CInt is rounded half to even: 72.5
    ''' becomes 72 and 73.5 becomes 74.
    ''' </summary>
    Private _Preweight As Integer
    Public Property Preweight() As Integer
        Get
            Return _Preweight
        End Get
        Set(ByVal value As Integer)
            _Preweight = value
        End Set
    End Property


    Private _PostWeight As Integer
    Public Property PostWeight() As Integer
        Get
            Return _PostWeight
        End Get
        Set(ByVal value As Integer)
            _PostWeight = value
        End Set
    End Property


    ''' <summary>
    ''' StartBP, EndBP, StartPreBP and EndPreBP are four independent Integers that start at 0;
    ''' nothing here combines them or checks one against another.
    ''' </summary>
    Private _StartBP As Integer
    Public Property StartBP() As Integer
        Get
            Return _StartBP
        End Get
        Set(ByVal value As Integer)
            _StartBP = value
        End Set
    End Property

    Private _EndBP As Integer
    Public Property EndBP() As Integer
        Get
            Return _EndBP
        End Get
        Set(ByVal value As Integer)
            _EndBP = value
        End Set
    End Property

    Private _StartPreBP As Integer
    Public Property StartPreBP() As Integer
        Get
            Return _StartPreBP
        End Get
        Set(ByVal value As Integer)
            _StartPreBP = value
        End Set
    End Property

    Private _EndPreBP As Integer
    Public Property EndPreBP() As Integer
        Get
            Return _EndPreBP
        End Get
        Set(ByVal value As Integer)
            _EndPreBP = value
        End Set
    End Property

    Private _Machine As String
    Public Property Machine() As String
        Get
            Return _Machine
        End Get
        Set(ByVal value As String)
            _Machine = value
        End Set
    End Property

    Private _Dialyser As String
    Public Property Dialyser() As String
        Get
            Return _Dialyser
        End Get
        Set(ByVal value As String)
            _Dialyser = value
        End Set
    End Property

    ''' <summary>
    ''' ReUseNo reads 0 by default, so a stored 0 cannot be distinguished from a count that was
    ''' never set.
    ''' </summary>
    Private _ReUseNo As Integer
    Public Property ReUseNo() As Integer
        Get
            Return _ReUseNo
        End Get
        Set(ByVal value As Integer)
            _ReUseNo = value
        End Set
    End Property

    Private _BloodTubings As Integer
    Public Property BloodTubings() As Integer
        Get
            Return _BloodTubings
        End Get
        Set(ByVal value As Integer)
            _BloodTubings = value
        End Set
    End Property

    Private _FBV As Integer
    Public Property FBV() As Integer
        Get
            Return _FBV
        End Get
        Set(ByVal value As Integer)
            _FBV = value
        End Set
    End Property

    ''' <summary>
    ''' Free text with no check against any fixed set of values.
    ''' </summary>
    Private _BloodGroup As String
    Public Property BloodGroup() As String
        Get
            Return _BloodGroup
        End Get
        Set(ByVal value As String)
            _BloodGroup = value
        End Set
    End Property

    ''' <summary>
    ''' The Post* machine, dialyser type, reuse number and brand properties are separate from their
    ''' non-Post counterparts; nothing copies one set into the other.
    ''' </summary>
    Private _PostMachine As String
    Public Property PostMachine() As String
        Get
            Return _PostMachine
        End Get
        Set(ByVal value As String)
            _PostMachine = value
        End Set
    End Property

    Private _PostDialyserType As String
    Public Property PostDialyserType() As String
        Get
            Return _PostDialyserType
        End Get
        Set(ByVal value As String)
            _PostDialyserType = value
        End Set
    End Property

    Private _PostReuseNo As Integer
    Public Property PostReuseNo() As Integer
        Get
            Return _PostReuseNo
        End Get
        Set(ByVal value As Integer)
            _PostReuseNo = value
        End Set
    End Property

    ''' <summary>
    ''' Like lstScheduleDate, this is Nothing until a caller assigns a list.
    ''' </summary>
    Private _LstCommorbidities As List(Of PatientCommorbidities)
    Public Property LstCommorbidities() As List(Of PatientCommorbidities)
        Get
            Return _LstCommorbidities
        End Get
        Set(ByVal value As List(Of PatientCommorbidities))
            _LstCommorbidities = value
        End Set
    End Property
    Private _HepBDate As Nullable(Of Date)
    Public Property HepBDate() As Nullable(Of Date)
        Get
            Return _HepBDate
        End Get
        Set(ByVal value As Nullable(Of Date))
            _HepBDate = value
        End Set
    End Property
    Private _HepCDate As Nullable(Of Date)
    Public Property HepCDate() As Nullable(Of Date)
        Get
            Return _HepCDate
        End Get
        Set(ByVal value As Nullable(Of Date))
            _HepCDate = value
        End Set
    End Property
    Private _HivDate As Nullable(Of Date)
    Public Property HivDate() As Nullable(Of Date)
        Get
            Return _HivDate
        End Get
        Set(ByVal value As Nullable(Of Date))
            _HivDate = value
        End Set
    End Property
    Private _HbsAbDate As Nullable(Of Date)
    Public Property HbsAbDate() As Nullable(Of Date)
        Get
            Return _HbsAbDate
        End Get
        Set(ByVal value As Nullable(Of Date))
            _HbsAbDate = value
        End Set
    End Property
    Private _ANTIHBSABRESULT As String
    Public Property ANTIHBSABRESULT() As String
        Get
            Return _ANTIHBSABRESULT
        End Get
        Set(ByVal value As String)
            _ANTIHBSABRESULT = value
        End Set
    End Property
    ''' <summary>
    ''' Starts as "N" and is not derived from the screening flags; setting HepatitisB, for example,
    ''' leaves IsContagious unchanged.
    ''' </summary>
    Private _IsContagious As String
    Public Property IsContagious() As String
        Get
            Return _IsContagious
        End Get
        Set(ByVal value As String)
            _IsContagious = value
        End Set
    End Property
    Private _DialyzerBrand As String
    Public Property DialyzerBrand() As String
        Get
            Return _DialyzerBrand
        End Get
        Set(ByVal value As String)
            _DialyzerBrand = value
        End Set
    End Property
    Private _PostDialyzerBrand As String
    Public Property PostDialyzerBrand() As String
        Get
            Return _PostDialyzerBrand
        End Get
        Set(ByVal value As String)
            _PostDialyzerBrand = value
        End Set
    End Property

    ''' <summary>
    ''' Nullable and set to Nothing by the constructor, so HasValue is False until a visit date is
    ''' stored.
    ''' </summary>
    Private _DialLastVisitDate As Nullable(Of Date)
    Public Property DialLastVisitDate() As Nullable(Of Date)
        Get
            Return _DialLastVisitDate
        End Get
        Set(ByVal value As Nullable(Of Date))
            _DialLastVisitDate = value
        End Set
    End Property

#End Region


End Class
