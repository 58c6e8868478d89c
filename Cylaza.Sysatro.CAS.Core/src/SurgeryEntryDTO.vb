''' <summary>
''' Holds one surgery entry as plain data: identifiers for the patient, visit and surgery, status
''' flags, charge, discount, co-pay and tax figures for the operation and theatre parts, co-pay
''' settings per surgeon and anaesthetist role, and eight child lists for the staff, procedures,
''' charges and equipment tied to the entry. Every property is a direct get/set over its private
''' field, with no validation, rounding or calculation, so any amount or percentage is stored
''' exactly as the caller computed it. State lives only in the fields, so properties can be read or
''' written in any order. The field initializers set the defaults a fresh instance reports before
''' anything is assigned.
''' </summary>
Public Class SurgeryEntryDTO
    Inherits DTO
    ''' <summary>
    ''' Most String fields start as an empty string, so reading a property that was never set
    ''' returns "" rather than Nothing; a few tax, theatre and code fields below have no initializer
    ''' and behave differently.
    ''' </summary>
    Private _SR_SLNO As String = ""
    Private _IpNo As String = ""
    Private _ChiefSurgeon As String = ""
    Private _Visitkey As String = ""
    ''' <summary>
    ''' Date is a value type, so with no initializer this holds Date.MinValue until set; code that
    ''' needs to tell "not entered" from a real date has to compare against that value.
    ''' </summary>
    Private _SurgeryDate As Date
    Private _SurgeryCode As String = ""
    ''' <summary>
    ''' Assigning Nothing to a Char gives the character with code zero, not a space and not "N"c, so
    ''' SurgeryPlanType reads as that zero character until a caller sets it.
    ''' </summary>
    Private _SurgeryPlanType As Char = Nothing
    Private _RoomCatCode As String = ""
    Private _BedCode As String = ""
    ''' <summary>
    ''' Single-character flag fields such as this one start as "N"c; the class itself never checks
    ''' or limits what character a setter stores.
    ''' </summary>
    Private _SurCancelStatus As Char = "N"c
    Private _OuCode As String = ""
    ''' <summary>
    ''' Numeric amounts, rates and percentages are Double and start at 0, so an unset figure is
    ''' indistinguishable from a real zero, and stored values carry binary floating-point rounding
    ''' (0.1 + 0.2 is not exactly 0.3).
    ''' </summary>
    Private _Surghours As Double = 0
    Private _HosOperationRate As Double = 0
    Private _HosThaterRate As Double = 0
    Private _HosAnesthRate As Double = 0
    Private _OperationRate As Double = 0
    Private _OperationDiscountPercent As Double = 0
    Private _OperationDiscountAmount As Double = 0
    ''' <summary>
    ''' Operation-part figures follow: an insured flag, co-pay percent and amount, net amount, tax
    ''' percent and code, tax totals and their Cgst and Sgst components with CH and CR variants;
    ''' each is stored on its own, with nothing here keeping them consistent with each other.
    ''' </summary>
    Private _OperInsured As Char = "N"c
    Private _OperCoPayPercent As Double = 0
    Private _OperCoPayAmount As Double = 0
    Private _OperNetAmount As Double = 0
    Private _OperTaxPer As Double = 0
    ''' <summary>
    ''' No initializer, so unlike most String fields this is Nothing until set; calling a String
    ''' method on OperTaxcode before assignment throws a NullReferenceException.
    ''' </summary>
    Private _OperTaxcode As String
    Private _OperTotTax As Double = 0
    Private _OperTotTaxCH As Double = 0
    Private _OperTotTaxCR As Double = 0
    Private _OperCgst As Double = 0
    Private _OperCgstCH As Double = 0
    Private _OperCgstCR As Double = 0
    Private _OperSgst As Double = 0
    Private _OperSgstCH As Double = 0
    Private _OperSgstCr As Double = 0
    Private _OperSpliPer As Double = 0
    ''' <summary>
    ''' Another "N"c-defaulting flag; whatever effect it has on tax figures comes from code that
    ''' reads it, not from this class.
    ''' </summary>
    Private _TaxOnNet As Char = "N"c
    ''' <summary>
    ''' TheatreCode also has no initializer and reads as Nothing, not "", until assigned.
    ''' </summary>
    Private _TheatreCode As String
    ''' <summary>
    ''' Theatre-part figures mirror the operation block above: percent, gross, discount, insured
    ''' flag, co-pay, net, tax and its split fields, each independent of the others.
    ''' </summary>
    Private _TheterOperPercent As Double = 0
    Private _TheterGrossAmount As Double = 0
    Private _TheterDiscPercent As Double = 0
    Private _TheterDiscAmount As Double = 0
    Private _Theterinsured As Char = "N"c
    Private _TheterCopayPercent As Double = 0
    Private _TheterCopayAmount As Double = 0
    Private _TheterNetAmount As Double = 0
    Private _TheterTaxPer As Double = 0
    ''' <summary>
    ''' Like OperTaxcode, TheterTaxcode starts as Nothing rather than an empty string.
    ''' </summary>
    Private _TheterTaxcode As String
    Private _TheterTotTax As Double = 0
    Private _TheterTotTaxCH As Double = 0
    Private _TheterTotTaxCR As Double = 0
    Private _TheatCgst As Double = 0
    Private _TheatCgstCH As Double = 0
    Private _TheatCgstCR As Double = 0
    Private _TheatSgst As Double = 0
    Private _TheatSgstCH As Double = 0
    Private _TheatSgstCR As Double = 0
    Private _TheatSplitPer As Double = 0
    ''' <summary>
    ''' From here each surgeon and anaesthetist role has its own trio of an insured flag ("N"c by
    ''' default), a co-pay percent and a co-pay amount, all starting at zero; the percent and amount
    ''' are separate fields and setting one does not update the other.
    ''' </summary>
    Private _SurgeonChiefInsured As Char = "N"c
    Private _SurgeonChiefCopayPercent As Double = 0
    Private _SurgeonChiefCopayAmount As Double = 0
    Private _Surgeon1stAssistInsured As Char = "N"c
    Private _Surgeon1stAssistCopayPercent As Double = 0
    Private _Surgeon1stAssistCopayAmount As Double = 0
    Private _Surgeon2ndAssistInsured As Char = "N"c
    Private _Surgeon2ndCopayPercent As Double = 0
    Private _Surgeon2ndAssistCopayAmount As Double = 0
    Private _Surgeon3rdAssistInsured As Char = "N"c
    Private _Surgeon3rdCopayPercent As Double = 0
    Private _Surgeon3rdAssistCopayAmount As Double = 0
    Private _SurgeonGuestInsured As Char = "N"c
    Private _SurgeonGuestCopayPercent As Double = 0
    Private _SurgeonGuestAssistCopayAmount As Double = 0
    Private _Anesth1stInsured As Char = "N"c
    Private _Anesth1stCopayPercent As Double = 0
    Private _Anesth1stCopayAmount As Double = 0
    Private _Anesth2ndInsured As Char = "N"c
    Private _Anesth2ndCopayPercent As Double = 0
    Private _Anesth2ndAssistCopayAmount As Double = 0
    ''' <summary>
    ''' Remarks starts as "" so it can be concatenated or measured without a Nothing check unless a
    ''' caller assigns Nothing.
    ''' </summary>
    Private _Remarks As String = ""
    Private _InsSlno As String = ""
    ''' <summary>
    ''' ScCode has no initializer, so it is Nothing until set, unlike the neighbouring String
    ''' fields.
    ''' </summary>
    Private _ScCode As String
    Private _OutletCode As String = ""
    Private _AnesthesiaType As String = ""
    Private _TbSlNo As String = ""
    ''' <summary>
    ''' Like SurgeryPlanType, IPOP defaults to the zero character rather than a letter flag, so an
    ''' unset value matches neither of any letters callers compare it with.
    ''' </summary>
    Private _IPOP As Char = Nothing
    Private _PatientNo As String = ""
    Private _PkCode As String = ""
    ''' <summary>
    ''' PackageBased starts as "N"c like the other flags.
    ''' </summary>
    Private _PackageBased As Char = "N"c
    ''' <summary>
    ''' These sum and anaesthetist amount fields start at 0 and are only stored here; nothing in
    ''' this class adds them up or relates them to the per-role co-pay fields above.
    ''' </summary>
    Private _CS_sum As Double = 0
    Private _AS_OneSum As Double = 0
    Private _AS_TwoSum As Double = 0
    Private _AS_ThreeSum As Double = 0
    Private _GS_sum As Double = 0
    Private _Anst_one As Double = 0
    Private _Anst_two As Double = 0
    Private _Anst_DiscountPercent As Double = 0
    Private _Anst_DiscountAmount As Double = 0
    ''' <summary>
    ''' The eight child lists are created together with the instance, so a new entry exposes empty
    ''' lists, and Add can be called on them right away without a Nothing check.
    ''' </summary>
    Private _ListOperationChargesDTO As New List(Of SurgeryEntryOperationChargesDTO)
    Private _ListSurgeonDto As New List(Of SurgeryEntrySurgeonDTO)
    Private _ListAnesthetiologistDTO As New List(Of SurgeryEntryAnesthetiologistDTO)
    Private _ListScrubNurseDTO As New List(Of SurgeryEntryScrubNurseDTO)
    Private _ListCircNurseDTO As New List(Of SurgeryEntryCirculatoryNurseDTO)
    Private _ListOtherStaffDTO As New List(Of SurgeryEntryOtherStaffDTO)
    Private _ListOtherProceudureDTO As New List(Of SurgeryEntryOtherProcedureDTO)
    Private _ListEquipmentDTO As New List(Of SurgeryEntryEquipmentDTO)
    ''' <summary>
    ''' Discount fields: the current and previous discount amounts are kept side by side as separate
    ''' values, and neither is derived from the other here.
    ''' </summary>
    Private _DiscPatientNo As String = ""
    Private _CurrentDiscAmount As Double = 0
    Private _PrevDiscountAmount As Double = 0
    ''' <summary>
    ''' RescheduleStatus starts as "N"c like the other flags.
    ''' </summary>
    Private _RescheduleStatus As Char = "N"c
    ''' <summary>
    ''' Both fields start at 0 and are stored as given; any link between the reduction percent and
    ''' the actual operation rate lives in the code that fills them.
    ''' </summary>
    Private _SRN_RATEREDUCEPER As Double = 0
    Private _SRN_ACTRATEOPERATION As Double = 0
    ''' <summary>
    ''' Each property follows this shape: the getter returns the backing field and the setter
    ''' overwrites it with no check, so Nothing, negative numbers or any character are accepted as
    ''' is.
    ''' </summary>
    Public Property SR_SLNO() As String
        Get
            Return _SR_SLNO
        End Get
        Set(ByVal value As String)
            _SR_SLNO = value
        End Set
    End Property
    Public Property IpNo() As String
        Get
            Return _IpNo
        End Get
        Set(ByVal value As String)
            _IpNo = value
        End Set
    End Property
    Public Property ChiefSurgeon() As String
        Get
            Return _ChiefSurgeon
        End Get
        Set(ByVal value As String)
            _ChiefSurgeon = value
        End Set
    End Property
    Public Property Visitkey() As String
        Get
            Return _Visitkey
        End Get
        Set(ByVal value As String)
            _Visitkey = value
        End Set
    End Property
    ''' <summary>
    ''' Returns Date.MinValue if never set, because the backing field has no initializer.
    ''' </summary>
    Public Property SurgeryDate() As Date
        Get
            Return _SurgeryDate
        End Get
        Set(ByVal value As Date)
            _SurgeryDate = value
        End Set
    End Property
    Public Property SurgeryCode() As String
        Get
            Return _SurgeryCode
        End Get
        Set(ByVal value As String)
            _SurgeryCode = value
        End Set
    End Property
    ''' <summary>
    ''' Returns the zero character until assigned, because the backing field was initialised with
    ''' Nothing.
    ''' </summary>
    Public Property SurgeryPlanType() As Char
        Get
            Return _SurgeryPlanType
        End Get
        Set(ByVal value As Char)
            _SurgeryPlanType = value
        End Set
    End Property
    Public Property RoomCatCode() As String
        Get
            Return _RoomCatCode
        End Get
        Set(ByVal value As String)
            _RoomCatCode = value
        End Set
    End Property
    Public Property BedCode() As String
        Get
            Return _BedCode
        End Get
        Set(ByVal value As String)
            _BedCode = value
        End Set
    End Property
    ''' <summary>
    ''' Holds whatever character the caller stores; the class gives no meaning to values other than
    ''' its "N"c default.
    ''' </summary>
    Public Property SurCancelStatus() As Char
        Get
            Return _SurCancelStatus
        End Get
        Set(ByVal value As Char)
            _SurCancelStatus = value
        End Set
    End Property
    Public Property OuCode() As String
        Get
            Return _OuCode
        End Get
        Set(ByVal value As String)
            _OuCode = value
        End Set
    End Property
    Public Property Surghours() As Double
        Get
            Return _Surghours
        End Get
        Set(ByVal value As Double)
            _Surghours = value
        End Set
    End Property
    Public Property HosOperationRate() As Double
        Get
            Return _HosOperationRate
        End Get
        Set(ByVal value As Double)
            _HosOperationRate = value
        End Set
    End Property
    Public Property HosThaterRate() As Double
        Get
            Return _HosThaterRate
        End Get
        Set(ByVal value As Double)
            _HosThaterRate = value
        End Set
    End Property
    Public Property HosAnesthRate() As Double
        Get
            Return _HosAnesthRate
        End Get
        Set(ByVal value As Double)
            _HosAnesthRate = value
        End Set
    End Property
    ''' <summary>
    ''' OperationRate, the discount pair below and the net amount are independent fields, so
    ''' changing the rate here leaves the discount, co-pay and net values as they were.
    ''' </summary>
    Public Property OperationRate() As Double
        Get
            Return _OperationRate
        End Get
        Set(ByVal value As Double)
            _OperationRate = value
        End Set
    End Property
    Public Property OperationDiscountPercent() As Double
        Get
            Return _OperationDiscountPercent
        End Get
        Set(ByVal value As Double)
            _OperationDiscountPercent = value
        End Set
    End Property
    ''' <summary>
    ''' Setting this amount does not recompute OperationDiscountPercent, and the reverse holds too;
    ''' callers must keep both in step.
    ''' </summary>
    Public Property OperationDiscountAmount() As Double
        Get
            Return _OperationDiscountAmount
        End Get
        Set(ByVal value As Double)
            _OperationDiscountAmount = value
        End Set
    End Property
    Public Property OperInsured() As Char
        Get
            Return _OperInsured
        End Get
        Set(ByVal value As Char)
            _OperInsured = value
        End Set
    End Property
    Public Property OperCoPayPercent() As Double
        Get
            Return _OperCoPayPercent
        End Get
        Set(ByVal value As Double)
            _OperCoPayPercent = value
        End Set
    End Property
    Public Property OperCoPayAmount() As Double
        Get
            Return _OperCoPayAmount
        End Get
        Set(ByVal value As Double)
            _OperCoPayAmount = value
        End Set
    End Property
    ''' <summary>
    ''' Stored as supplied; nothing here derives it from the rate, discount or co-pay fields.
    ''' </summary>
    Public Property OperNetAmount() As Double
        Get
            Return _OperNetAmount
        End Get
        Set(ByVal value As Double)
            _OperNetAmount = value
        End Set
    End Property
    Public Property OperTaxPer() As Double
        Get
            Return _OperTaxPer
        End Get
        Set(ByVal value As Double)
            _OperTaxPer = value
        End Set
    End Property
    ''' <summary>
    ''' Can return Nothing, because the backing field has no initial value.
    ''' </summary>
    Public Property OperTaxcode() As String
        Get
            Return _OperTaxcode
        End Get
        Set(ByVal value As String)
            _OperTaxcode = value
        End Set
    End Property
    ''' <summary>
    ''' The total tax and its Cgst and Sgst parts are separate fields, so the total is not checked
    ''' against the sum of the parts.
    ''' </summary>
    Public Property OperTotTax() As Double
        Get
            Return _OperTotTax
        End Get
        Set(ByVal value As Double)
            _OperTotTax = value
        End Set
    End Property
    Public Property OperTotTaxCH() As Double
        Get
            Return _OperTotTaxCH
        End Get
        Set(ByVal value As Double)
            _OperTotTaxCH = value
        End Set
    End Property
    Public Property OperTotTaxCR() As Double
        Get
            Return _OperTotTaxCR
        End Get
        Set(ByVal value As Double)
            _OperTotTaxCR = value
        End Set
    End Property
    Public Property OperCgst() As Double
        Get
            Return _OperCgst
        End Get
        Set(ByVal value As Double)
            _OperCgst = value
        End Set
    End Property
    Public Property OperCgstCH() As Double
        Get
            Return _OperCgstCH
        End Get
        Set(ByVal value As Double)
            _OperCgstCH = value
        End Set
    End Property
    Public Property OperCgstCR() As Double
        Get
            Return _OperCgstCR
        End Get
        Set(ByVal value As Double)
            _OperCgstCR = value
        End Set
    End Property
    Public Property OperSgst() As Double
        Get
            Return _OperSgst
        End Get
        Set(ByVal value As Double)
            _OperSgst = value
        End Set
    End Property
    Public Property OperSgstCH() As Double
        Get
            Return _OperSgstCH
        End Get
        Set(ByVal value As Double)
            _OperSgstCH = value
        End Set
    End Property
    Public Property OperSgstCr() As Double
        Get
            Return _OperSgstCr
        End Get
        Set(ByVal value As Double)
            _OperSgstCr = value
        End Set
    End Property
    Public Property OperSpliPer() As Double
        Get
            Return _OperSpliPer
        End Get
        Set(ByVal value As Double)
            _OperSpliPer = value
        End Set
    End Property
    Public Property TaxOnNet() As Char
        Get
            Return _TaxOnNet
        End Get
        Set(ByVal value As Char)
            _TaxOnNet = value
        End Set
    End Property
    ''' <summary>
    ''' Can return Nothing until assigned, unlike most String properties in this class.
    ''' </summary>
    Public Property TheatreCode() As String
        Get
            Return _TheatreCode
        End Get
        Set(ByVal value As String)
            _TheatreCode = value
        End Set
    End Property
    Public Property TheterOperPercent() As Double
        Get
            Return _TheterOperPercent
        End Get
        Set(ByVal value As Double)
            _TheterOperPercent = value
        End Set
    End Property
    ''' <summary>
    ''' The theatre gross, discount, co-pay and net amounts are stored independently, just like the
    ''' operation block.
    ''' </summary>
    Public Property TheterGrossAmount() As Double
        Get
            Return _TheterGrossAmount
        End Get
        Set(ByVal value As Double)
            _TheterGrossAmount = value
        End Set
    End Property
    Public Property TheterDiscPercent() As Double
        Get
            Return _TheterDiscPercent
        End Get
        Set(ByVal value As Double)
            _TheterDiscPercent = value
        End Set
    End Property
    Public Property TheterDiscAmount() As Double
        Get
            Return _TheterDiscAmount
        End Get
        Set(ByVal value As Double)
            _TheterDiscAmount = value
        End Set
    End Property
    Public Property Theterinsured() As Char
        Get
            Return _Theterinsured
        End Get
        Set(ByVal value As Char)
            _Theterinsured = value
        End Set
    End Property
    Public Property TheterCopayPercent() As Double
        Get
            Return _TheterCopayPercent
        End Get
        Set(ByVal value As Double)
            _TheterCopayPercent = value
        End Set
    End Property
    Public Property TheterCopayAmount() As Double
        Get
            Return _TheterCopayAmount
        End Get
        Set(ByVal value As Double)
            _TheterCopayAmount = value
        End Set
    End Property
    Public Property TheterNetAmount() As Double
        Get
            Return _TheterNetAmount
        End Get
        Set(ByVal value As Double)
            _TheterNetAmount = value
        End Set
    End Property
    Public Property TheterTaxPer() As Double
        Get
            Return _TheterTaxPer
        End Get
        Set(ByVal value As Double)
            _TheterTaxPer = value
        End Set
    End Property
    ''' <summary>
    ''' Can return Nothing until assigned.
    ''' </summary>
    Public Property TheterTaxcode() As String
        Get
            Return _TheterTaxcode
        End Get
        Set(ByVal value As String)
            _TheterTaxcode = value
        End Set
    End Property
    Public Property TheterTotTax() As Double
        Get
            Return _TheterTotTax
        End Get
        Set(ByVal value As Double)
            _TheterTotTax = value
        End Set
    End Property
    Public Property TheterTotTaxCH() As Double
        Get
            Return _TheterTotTaxCH
        End Get
        Set(ByVal value As Double)
            _TheterTotTaxCH = value
        End Set
    End Property
    Public Property TheterTotTaxCR() As Double
        Get
            Return _TheterTotTaxCR
        End Get
        Set(ByVal value As Double)
            _TheterTotTaxCR = value
        End Set
    End Property
    Public Property TheatCgst() As Double
        Get
            Return _TheatCgst
        End Get
        Set(ByVal value As Double)
            _TheatCgst = value
        End Set
    End Property
    Public Property TheatCgstCH() As Double
        Get
            Return _TheatCgstCH
        End Get
        Set(ByVal value As Double)
            _TheatCgstCH = value
        End Set
    End Property
    Public Property TheatCgstCR() As Double
        Get
            Return _TheatCgstCR
        End Get
        Set(ByVal value As Double)
            _TheatCgstCR = value
        End Set
    End Property
    Public Property TheatSgst() As Double
        Get
            Return _TheatSgst
        End Get
        Set(ByVal value As Double)
            _TheatSgst = value
        End Set
    End Property
    Public Property TheatSgstCH() As Double
        Get
            Return _TheatSgstCH
        End Get
        Set(ByVal value As Double)
            _TheatSgstCH = value
        End Set
    End Property
    Public Property TheatSgstCR() As Double
        Get
            Return _TheatSgstCR
        End Get
        Set(ByVal value As Double)
            _TheatSgstCR = value
        End Set
    End Property
    Public Property TheatSplitPer() As Double
        Get
            Return _TheatSplitPer
        End Get
        Set(ByVal value As Double)
            _TheatSplitPer = value
        End Set
    End Property
    ''' <summary>
    ''' The insured flag, co-pay percent and co-pay amount for each role are set one by one; this
    ''' class does not require the percent or amount to be zero when the flag is "N"c.
    ''' </summary>
    Public Property SurgeonChiefInsured() As Char
        Get
            Return _SurgeonChiefInsured
        End Get
        Set(ByVal value As Char)
            _SurgeonChiefInsured = value
        End Set
    End Property
    Public Property SurgeonChiefCopayPercent() As Double
        Get
            Return _SurgeonChiefCopayPercent
        End Get
        Set(ByVal value As Double)
            _SurgeonChiefCopayPercent = value
        End Set
    End Property
    Public Property SurgeonChiefCopayAmount() As Double
        Get
            Return _SurgeonChiefCopayAmount
        End Get
        Set(ByVal value As Double)
            _SurgeonChiefCopayAmount = value
        End Set
    End Property
    Public Property Surgeon1stAssistInsured() As Char
        Get
            Return _Surgeon1stAssistInsured
        End Get
        Set(ByVal value As Char)
            _Surgeon1stAssistInsured = value
        End Set
    End Property
    Public Property Surgeon1stAssistCopayPercent() As Double
        Get
            Return _Surgeon1stAssistCopayPercent
        End Get
        Set(ByVal value As Double)
            _Surgeon1stAssistCopayPercent = value
        End Set
    End Property
    Public Property Surgeon1stAssistCopayAmount() As Double
        Get
            Return _Surgeon1stAssistCopayAmount
        End Get
        Set(ByVal value As Double)
            _Surgeon1stAssistCopayAmount = value
        End Set
    End Property
    Public Property Surgeon2ndAssistInsured() As Char
        Get
            Return _Surgeon2ndAssistInsured
        End Get
        Set(ByVal value As Char)
            _Surgeon2ndAssistInsured = value
        End Set
    End Property
    Public Property Surgeon2ndCopayPercent() As Double
        Get
            Return _Surgeon2ndCopayPercent
        End Get
        Set(ByVal value As Double)
            _Surgeon2ndCopayPercent = value
        End Set
    End Property
    Public Property Surgeon2ndAssistCopayAmount() As Double
        Get
            Return _Surgeon2ndAssistCopayAmount
        End Get
        Set(ByVal value As Double)
            _Surgeon2ndAssistCopayAmount = value
        End Set
    End Property
    Public Property Surgeon3rdAssistInsured() As Char
        Get
            Return _Surgeon3rdAssistInsured
        End Get
        Set(ByVal value As Char)
            _Surgeon3rdAssistInsured = value
        End Set
    End Property
    Public Property Surgeon3rdCopayPercent() As Double
        Get
            Return _Surgeon3rdCopayPercent
        End Get
        Set(ByVal value As Double)
            _Surgeon3rdCopayPercent = value
        End Set
    End Property
    Public Property Surgeon3rdAssistCopayAmount() As Double
        Get
            Return _Surgeon3rdAssistCopayAmount
        End Get
        Set(ByVal value As Double)
            _Surgeon3rdAssistCopayAmount = value
        End Set
    End Property
    Public Property SurgeonGuestInsured() As Char
        Get
            Return _SurgeonGuestInsured
        End Get
        Set(ByVal value As Char)
            _SurgeonGuestInsured = value
        End Set
    End Property
    Public Property SurgeonGuestCopayPercent() As Double
        Get
            Return _SurgeonGuestCopayPercent
        End Get
        Set(ByVal value As Double)
            _SurgeonGuestCopayPercent = value
        End Set
    End Property
    Public Property SurgeonGuestAssistCopayAmount() As Double
        Get
            Return _SurgeonGuestAssistCopayAmount
        End Get
        Set(ByVal value As Double)
            _SurgeonGuestAssistCopayAmount = value
        End Set
    End Property
    Public Property Anesth1stInsured() As Char
        Get
            Return _Anesth1stInsured
        End Get
        Set(ByVal value As Char)
            _Anesth1stInsured = value
        End Set
    End Property
    Public Property Anesth1stCopayPercent() As Double
        Get
            Return _Anesth1stCopayPercent
        End Get
        Set(ByVal value As Double)
            _Anesth1stCopayPercent = value
        End Set
    End Property
    Public Property Anesth1stCopayAmount() As Double
        Get
            Return _Anesth1stCopayAmount
        End Get
        Set(ByVal value As Double)
            _Anesth1stCopayAmount = value
        End Set
    End Property
    Public Property Anesth2ndInsured() As Char
        Get
            Return _Anesth2ndInsured
        End Get
        Set(ByVal value As Char)
            _Anesth2ndInsured = value
        End Set
    End Property
    Public Property Anesth2ndCopayPercent() As Double
        Get
            Return _Anesth2ndCopayPercent
        End Get
        Set(ByVal value As Double)
            _Anesth2ndCopayPercent = value
        End Set
    End Property
    Public Property Anesth2ndAssistCopayAmount() As Double
        Get
            Return _Anesth2ndAssistCopayAmount
        End Get
        Set(ByVal value As Double)
            _Anesth2ndAssistCopayAmount = value
        End Set
    End Property
    Public Property Remarks() As String
        Get
            Return _Remarks
        End Get
        Set(ByVal value As String)
            _Remarks = value
        End Set
    End Property
    Public Property InsSlno() As String
        Get
            Return _InsSlno
        End Get
        Set(ByVal value As String)
            _InsSlno = value
        End Set
    End Property
    ''' <summary>
    ''' Can return Nothing until assigned.
    ''' </summary>
    Public Property ScCode() As String
        Get
            Return _ScCode
        End Get
        Set(ByVal value As String)
            _ScCode = value
        End Set
    End Property
    Public Property OutletCode() As String
        Get
            Return _OutletCode
        End Get
        Set(ByVal value As String)
            _OutletCode = value
        End Set
    End Property
    Public Property AnesthesiaType() As String
        Get
            Return _AnesthesiaType
        End Get
        Set(ByVal value As String)
            _AnesthesiaType = value
        End Set
    End Property
    Public Property TbSlNo() As String
        Get
            Return _TbSlNo
        End Get
        Set(ByVal value As String)
            _TbSlNo = value
        End Set
    End Property
    ''' <summary>
    ''' Returns the zero character until assigned, because of the Nothing initializer on its field.
    ''' </summary>
    Public Property IPOP() As Char
        Get
            Return _IPOP
        End Get
        Set(ByVal value As Char)
            _IPOP = value
        End Set
    End Property
    Public Property PatientNo() As String
        Get
            Return _PatientNo
        End Get
        Set(ByVal value As String)
            _PatientNo = value
        End Set
    End Property
    Public Property PkCode() As String
        Get
            Return _PkCode
        End Get
        Set(ByVal value As String)
            _PkCode = value
        End Set
    End Property
    Public Property PackageBased() As Char
        Get
            Return _PackageBased
        End Get
        Set(ByVal value As Char)
            _PackageBased = value
        End Set
    End Property
    ''' <summary>
    ''' These sum properties only store totals that callers provide; they are not recalculated from
    ''' the surgeon lists or co-pay fields.
    ''' </summary>
    Public Property CS_sum() As Double
        Get
            Return _CS_sum
        End Get
        Set(ByVal value As Double)
            _CS_sum = value
        End Set
    End Property
    Public Property AS_OneSum() As Double
        Get
            Return _AS_OneSum
        End Get
        Set(ByVal value As Double)
            _AS_OneSum = value
        End Set
    End Property
    Public Property AS_TwoSum() As Double
        Get
            Return _AS_TwoSum
        End Get
        Set(ByVal value As Double)
            _AS_TwoSum = value
        End Set
    End Property
    Public Property AS_ThreeSum() As Double
        Get
            Return _AS_ThreeSum
        End Get
        Set(ByVal value As Double)
            _AS_ThreeSum = value
        End Set
    End Property
    Public Property GS_sum() As Double
        Get
            Return _GS_sum
        End Get
        Set(ByVal value As Double)
            _GS_sum = value
        End Set
    End Property
    Public Property Anst_one() As Double
        Get
            Return _Anst_one
        End Get
        Set(ByVal value As Double)
            _Anst_one = value
        End Set
    End Property
    Public Property Anst_two() As Double
        Get
            Return _Anst_two
        End Get
        Set(ByVal value As Double)
            _Anst_two = value
        End Set
    End Property
    ''' <summary>
    ''' Anst_DiscountPercent and Anst_DiscountAmount are separate fields; updating one leaves the
    ''' other unchanged.
    ''' </summary>
    Public Property Anst_DiscountPercent() As Double
        Get
            Return _Anst_DiscountPercent
        End Get
        Set(ByVal value As Double)
            _Anst_DiscountPercent = value
        End Set
    End Property
    Public Property Anst_DiscountAmount() As Double
        Get
            Return _Anst_DiscountAmount
        End Get
        Set(ByVal value As Double)
            _Anst_DiscountAmount = value
        End Set
    End Property
    ''' <summary>
    ''' The getter returns the list object the DTO holds, not a copy, so Add, Remove or Clear on the
    ''' result changes this entry's contents directly.
    ''' </summary>
    Public Property ListOperationChargesDTO() As List(Of SurgeryEntryOperationChargesDTO)
        Get
            Return _ListOperationChargesDTO
        End Get
        Set(ByVal value As List(Of SurgeryEntryOperationChargesDTO))
            ' The setter stores the caller's list reference, so later changes through either
            ' reference are seen by both; assigning Nothing here makes the getter return Nothing.
            _ListOperationChargesDTO = value
        End Set
    End Property
    ''' <summary>
    ''' Same sharing rules as ListOperationChargesDTO: reading gives the held list and writing
    ''' replaces the reference without copying.
    ''' </summary>
    Public Property ListSurgeonDto() As List(Of SurgeryEntrySurgeonDTO)
        Get
            Return _ListSurgeonDto
        End Get
        Set(ByVal value As List(Of SurgeryEntrySurgeonDTO))
            _ListSurgeonDto = value
        End Set
    End Property
    ''' <summary>
    ''' Getter and setter share the list reference in the same way as the other list properties.
    ''' </summary>
    Public Property ListAnesthetiologistDTO() As List(Of SurgeryEntryAnesthetiologistDTO)
        Get
            Return _ListAnesthetiologistDTO
        End Get
        Set(ByVal value As List(Of SurgeryEntryAnesthetiologistDTO))
            _ListAnesthetiologistDTO = value
        End Set
    End Property
    Public Property ListScrubNurseDTO() As List(Of SurgeryEntryScrubNurseDTO)
        Get
            Return _ListScrubNurseDTO
        End Get
        Set(ByVal value As List(Of SurgeryEntryScrubNurseDTO))
            _ListScrubNurseDTO = value
        End Set
    End Property
    Public Property ListCircNurseDTO() As List(Of SurgeryEntryCirculatoryNurseDTO)
        Get
            Return _ListCircNurseDTO
        End Get
        Set(ByVal value As List(Of SurgeryEntryCirculatoryNurseDTO))
            _ListCircNurseDTO = value
        End Set
    End Property
    Public Property ListOtherStaffDTO() As List(Of SurgeryEntryOtherStaffDTO)
        Get
            Return _ListOtherStaffDTO
        End Get
        Set(ByVal value As List(Of SurgeryEntryOtherStaffDTO))
            _ListOtherStaffDTO = value
        End Set
    End Property
    ''' <summary>
    ''' Same reference-sharing behaviour as the other list properties.
    ''' </summary>
    Public Property ListOtherProceudureDTO() As List(Of SurgeryEntryOtherProcedureDTO)
        Get
            Return _ListOtherProceudureDTO
        End Get
        Set(ByVal value As List(Of SurgeryEntryOtherProcedureDTO))
            _ListOtherProceudureDTO = value
        End Set
    End Property
    ''' <summary>
    ''' The last child list; as with the others, it starts empty and can be replaced by reference or
    ''' set to Nothing by a caller.
    ''' </summary>
    Public Property ListEquipmentDTO() As List(Of SurgeryEntryEquipmentDTO)
        Get
            Return _ListEquipmentDTO
        End Get
        Set(ByVal value As List(Of SurgeryEntryEquipmentDTO))
            _ListEquipmentDTO = value
        End Set
    End Property
    Public Property DiscPatientNo() As String
        Get
            Return _DiscPatientNo
        End Get
        Set(ByVal value As String)
            _DiscPatientNo = value
        End Set
    End Property
    ''' <summary>
    ''' CurrentDiscAmount and PrevDiscountAmount are kept apart so both can travel together; nothing
    ''' here computes a difference between them.
    ''' </summary>
    Public Property CurrentDiscAmount() As Double
        Get
            Return _CurrentDiscAmount
        End Get
        Set(ByVal value As Double)
            _CurrentDiscAmount = value
        End Set
    End Property
    Public Property PrevDiscountAmount() As Double
        Get
            Return _PrevDiscountAmount
        End Get
        Set(ByVal value As Double)
            _PrevDiscountAmount = value
        End Set
    End Property
    Public Property RescheduleStatus() As Char
        Get
            Return _RescheduleStatus
        End Get
        Set(ByVal value As Char)
            _RescheduleStatus = value
        End Set
    End Property
    ''' <summary>
    ''' Stored exactly as given; this class applies no range check, so values outside 0 to 100 are
    ''' accepted.
    ''' </summary>
    Public Property SRN_RATEREDUCEPER() As Double
        Get
            Return _SRN_RATEREDUCEPER
        End Get
        Set(ByVal value As Double)
            _SRN_RATEREDUCEPER = value
        End Set
    End Property
    ''' <summary>
    ''' Holds the amount supplied by callers and is not tied to OperationRate or SRN_RATEREDUCEPER
    ''' inside this class.
    ''' </summary>
    Public Property SRN_ACTRATEOPERATION() As Double
        Get
            Return _SRN_ACTRATEOPERATION
        End Get
        Set(ByVal value As Double)
            _SRN_ACTRATEOPERATION = value
        End Set
    End Property
End Class
