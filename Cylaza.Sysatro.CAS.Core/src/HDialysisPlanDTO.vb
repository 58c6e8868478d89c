' Gathers the plan for one dialysis session: weight and vital readings, access details, machine
' settings, anticoagulation choices, an ultrafiltration goal, the staff who prepared the patient,
' and three child lists. The constructor creates only the medication list, so lstDialMedication
' starts empty while lstPlanobjectives and LstCommorbidities stay Nothing until assigned. Field
' initialisers give most numbers 0, several strings "" and two flags their letter defaults; fields
' without one start at the type default. HDialysisPlanListDTO, declared after it, is the item type
' of lstPlanobjectives: a question id paired with a one-character answer.
Imports System
Public Class HDialysisPlanDTO

#Region "Constructor"
    ''' <summary>
    ''' Runs after the field initialisers, so callers can Add medications to a new plan at once; the
    ''' public setter can still replace the list with another list or with Nothing.
    ''' </summary>
    Sub New()
        lstDialMedication = New List(Of DialysisMedication)
    End Sub
#End Region

#Region "Dialysis Plan"
    Private _DvSlno As String = ""
    Public Property DvSlno() As String
        Get
            Return _DvSlno
        End Get
        Set(ByVal value As String)
            _DvSlno = value
        End Set
    End Property


    Private _PreWeight As Double = 0
    Public Property PreWeight() As Double
        Get
            Return _PreWeight
        End Get
        Set(ByVal value As Double)
            _PreWeight = value
        End Set
    End Property

    ''' <summary>
    ''' WeightGain is stored independently and is not computed from PreWeight or any other value
    ''' here.
    ''' </summary>
    Private _WeightGain As Double = 0
    Public Property WeightGain() As Double
        Get
            Return _WeightGain
        End Get
        Set(ByVal value As Double)
            _WeightGain = value
        End Set
    End Property


    Private _SBP As Integer = 0
    Public Property SBP() As Integer
        Get
            Return _SBP
        End Get
        Set(ByVal value As Integer)
            _SBP = value
        End Set
    End Property


    Private _DBP As Integer = 0
    Public Property DBP() As Integer
        Get
            Return _DBP
        End Get
        Set(ByVal value As Integer)
            _DBP = value
        End Set
    End Property


    Private _Pulse As Integer = 0
    Public Property Pulse() As Integer
        Get
            Return _Pulse
        End Get
        Set(ByVal value As Integer)
            _Pulse = value
        End Set
    End Property


    ''' <summary>
    ''' Integer, so a fractional reading must be converted first; CInt(36.6) gives 37.
    ''' </summary>
    Private _Temp As Integer = 0
    Public Property Temp() As Integer
        Get
            Return _Temp
        End Get
        Set(ByVal value As Integer)
            _Temp = value
        End Set
    End Property

    Private _Respiration As Integer = 0
    Public Property Respiration() As Integer
        Get
            Return _Respiration
        End Get
        Set(ByVal value As Integer)
            _Respiration = value
        End Set
    End Property


    Private _AccType As String = ""
    Public Property AccType() As String
        Get
            Return _AccType
        End Get
        Set(ByVal value As String)
            _AccType = value
        End Set
    End Property

    Private _AccSite As String = ""
    Public Property AccSite() As String
        Get
            Return _AccSite
        End Get
        Set(ByVal value As String)
            _AccSite = value
        End Set
    End Property

    ''' <summary>
    ''' AccNedleSizeA and AccNedleSizeB are independent Integers starting at 0, with no range check.
    ''' </summary>
    Private _AccNedleSizeA As Integer = 0
    Public Property AccNedleSizeA() As Integer
        Get
            Return _AccNedleSizeA
        End Get
        Set(ByVal value As Integer)
            _AccNedleSizeA = value
        End Set
    End Property


    Private _AccNedleSizeB As Integer = 0
    Public Property AccNedleSizeB() As Integer
        Get
            Return _AccNedleSizeB
        End Get
        Set(ByVal value As Integer)
            _AccNedleSizeB = value
        End Set
    End Property

    ''' <summary>
    ''' Holds exactly one character and defaults to "B"c. Under implicit conversion, assigning a
    ''' longer string keeps only its first character, so "XYZ" becomes "X"c.
    ''' </summary>
    Private _BathCond As Char = "B"c
    Public Property BathCond() As Char
        Get
            Return _BathCond
        End Get
        Set(ByVal value As Char)
            _BathCond = value
        End Set
    End Property


    ''' <summary>
    ''' A Double, so fractional values are kept; the two flow rates below are Integers.
    ''' </summary>
    Private _Duration As Double = 0
    Public Property Duration() As Double
        Get
            Return _Duration
        End Get
        Set(ByVal value As Double)
            _Duration = value
        End Set
    End Property

    Private _BloodFlowRate As Integer = 0
    Public Property BloodFlowRate() As Integer
        Get
            Return _BloodFlowRate
        End Get
        Set(ByVal value As Integer)
            _BloodFlowRate = value
        End Set
    End Property

    Private _DialysateFlowRate As Integer = 0
    Public Property DialysateFlowRate() As Integer
        Get
            Return _DialysateFlowRate
        End Get
        Set(ByVal value As Integer)
            _DialysateFlowRate = value
        End Set
    End Property
    Private _Bolus As Integer = 0
    Public Property Bolus() As Integer
        Get
            Return _Bolus
        End Get
        Set(ByVal value As Integer)
            _Bolus = value
        End Set
    End Property

    Private _Infusion As Integer = 0
    Public Property Infusion() As Integer
        Get
            Return _Infusion
        End Get
        Set(ByVal value As Integer)
            _Infusion = value
        End Set
    End Property

    ''' <summary>
    ''' LMWH is a Double, while Bolus and Infusion above are Integers, so only this one keeps
    ''' fractional amounts.
    ''' </summary>
    Private _LMWH As Double = 0
    Public Property LMWH() As Double
        Get
            Return _LMWH
        End Get
        Set(ByVal value As Double)
            _LMWH = value
        End Set
    End Property

    ''' <summary>
    ''' UFGoal is a String, so arithmetic on it needs parsing first; UFProfile below is a separate
    ''' Integer starting at 0.
    ''' </summary>
    Private _UFGoal As String = ""
    Public Property UFGoal() As String
        Get
            Return _UFGoal
        End Get
        Set(ByVal value As String)
            _UFGoal = value
        End Set
    End Property

    Private _UFProfile As Integer = 0
    Public Property UFProfile() As Integer
        Get
            Return _UFProfile
        End Get
        Set(ByVal value As Integer)
            _UFProfile = value
        End Set
    End Property

    ''' <summary>
    ''' A String defaulting to "N", unlike the Char used for BathCond. HeparinType and
    ''' HeparinFreeReason are not cleared or checked when this flag changes.
    ''' </summary>
    Private _HeparinFree As String = "N"
    Public Property HeparinFree() As String
        Get
            Return _HeparinFree
        End Get
        Set(ByVal value As String)
            _HeparinFree = value
        End Set
    End Property

    ''' <summary>
    ''' Not created by the constructor, so it is Nothing on a new plan; enumerating it before
    ''' assignment throws NullReferenceException.
    ''' </summary>
    Private _lstPlanobjectives As List(Of HDialysisPlanListDTO)
    Public Property lstPlanobjectives() As List(Of HDialysisPlanListDTO)
        Get
            Return _lstPlanobjectives
        End Get
        Set(ByVal value As List(Of HDialysisPlanListDTO))
            _lstPlanobjectives = value
        End Set
    End Property

    Private _lstDialMedication As List(Of DialysisMedication)
    Public Property lstDialMedication() As List(Of DialysisMedication)
        Get
            Return _lstDialMedication
        End Get
        Set(ByVal value As List(Of DialysisMedication))
            _lstDialMedication = value
        End Set
    End Property

    ''' <summary>
    ''' Neither the count nor OutsideTestRemark is derived from anything else, so the two can
    ''' disagree.
    ''' </summary>
    Private _OutsideTestCount As Integer
    Public Property OutsideTestCount() As Integer
        Get
            Return _OutsideTestCount
        End Get
        Set(ByVal value As Integer)
            _OutsideTestCount = value
        End Set
    End Property

    Private _OutsideTestRemark As String
    Public Property OutsideTestRemark() As String
        Get
            Return _OutsideTestRemark
        End Get
        Set(ByVal value As String)
            _OutsideTestRemark = value
        End Set
    End Property


    Private _HeparinType As String
    Public Property HeparinType() As String
        Get
            Return _HeparinType
        End Get
        Set(ByVal value As String)
            _HeparinType = value
        End Set
    End Property

    Private _LstCommorbidities As List(Of PatientCommorbidities)
    Public Property LstCommorbidities() As List(Of PatientCommorbidities)
        Get
            Return _LstCommorbidities
        End Get
        Set(ByVal value As List(Of PatientCommorbidities))
            _LstCommorbidities = value
        End Set
    End Property
    ''' <summary>
    ''' No initialiser, so it starts at 0.0; DialKplus and Edema below are strings that start as
    ''' Nothing.
    ''' </summary>
    Private _Conductivity As Double

    Public Property Conductivity() As Double
        Get
            Return _Conductivity
        End Get
        Set(ByVal value As Double)
            _Conductivity = value
        End Set
    End Property
    Private _DialKplus As String
    Public Property DialKplus() As String
        Get
            Return _DialKplus
        End Get
        Set(ByVal value As String)
            _DialKplus = value
        End Set
    End Property

    Private _Edema As String
    Public Property Edema() As String
        Get
            Return _Edema
        End Get
        Set(ByVal value As String)
            _Edema = value
        End Set
    End Property
    ''' <summary>
    ''' AvcanulatedBy, PrimingDoneby and CatheterPrepBy are free-text strings that start as Nothing;
    ''' nothing here links them to staff records.
    ''' </summary>
    Private _AvcanulatedBy As String
    Public Property AvcanulatedBy() As String
        Get
            Return _AvcanulatedBy
        End Get
        Set(ByVal value As String)
            _AvcanulatedBy = value
        End Set
    End Property
    Private _PrimingDoneby As String
    Public Property PrimingDoneby() As String
        Get
            Return _PrimingDoneby
        End Get
        Set(ByVal value As String)
            _PrimingDoneby = value
        End Set
    End Property

    Private _CatheterPrepBy As String
    Public Property CatheterPrepBy() As String
        Get
            Return _CatheterPrepBy
        End Get
        Set(ByVal value As String)
            _CatheterPrepBy = value
        End Set
    End Property
    Private _HeparinFreeReason As String
    Public Property HeparinFreeReason() As String
        Get
            Return _HeparinFreeReason
        End Get
        Set(ByVal value As String)
            _HeparinFreeReason = value
        End Set
    End Property

#End Region

End Class
''' <summary>
''' Item type of lstPlanobjectives; each item carries its own DvSlno, and nothing here forces it to
''' match the parent plan's.
''' </summary>
Public Class HDialysisPlanListDTO
    Sub New()

    End Sub

    Private _DvSlno As String = ""
    Public Property DvSlno() As String
        Get
            Return _DvSlno
        End Get
        Set(ByVal value As String)
            _DvSlno = value
        End Set
    End Property

    Private _QuestionId As String = ""
    Public Property QuestionId() As String
        Get
            Return _QuestionId
        End Get
        Set(ByVal value As String)
            _QuestionId = value
        End Set
    End Property

    ''' <summary>
    ''' VB names are case-insensitive, so inside the setter the parameter value hides the property
    ''' Value; the assignment stores the parameter. The default is "N"c.
    ''' </summary>
    Private _Value As Char = "N"c
    Public Property Value() As Char
        Get
            Return _Value
        End Get
        Set(ByVal value As Char)
            _Value = value
        End Set
    End Property

End Class
