''' <summary>
''' Holds the charge lines and team members of one surgery entry as plain mutable property bags. One
''' class carries the operation-level gross, discount, copay and tax figures. Two classes carry
''' surgeons and anesthetiologists, each with its own amounts and tax breakdown. Four small classes
''' carry scrub nurses, circulatory nurses, other staff and equipment. Every property only reads or
''' writes its own backing field, so nothing is computed, validated or kept in step here, and
''' whoever fills an object owns all totals. The team classes share Saved and Removed flags, and
''' since no class overrides Equals, two instances with identical values are still unequal.
''' </summary>
Public Class SurgeryEntryOperationChargesDTO
    ''' <summary>
    ''' _PCcode has no initializer, so PCcode returns Nothing on a new object until it is set. The
    ''' other three codes on this line start as empty strings. Code that calls string methods on
    ''' PCcode of an unfilled object must allow for Nothing.
    ''' </summary>
    Private _PCcode As String, _ScCode As String = "", _PkCode As String = "", _DisAuthorityCode As String = ""

    Public Property PCcode() As String
        Get
            Return Me._PCcode
        End Get
        Set(ByVal pCcode As String)
            Me._PCcode = pCcode
        End Set
    End Property


    ''' <summary>
    ''' Setting Gross does not recompute DsicAmnt, NetAmnt, CopayAmnt or any tax field; the setter
    ''' only stores the number. A caller that changes one amount must update the dependent ones
    ''' itself.
    ''' </summary>
    Private _Gross As Double = 0
    Public Property Gross() As Double
        Get
            Return Me._Gross
        End Get
        Set(ByVal gross As Double)
            Me._Gross = gross
        End Set
    End Property

    ''' <summary>
    ''' DsicPercent and DsicAmnt are independent fields with no check that they agree or that the
    ''' percent lies in any range. For example, DsicPercent 10 with Gross 1000 still reads DsicAmnt
    ''' 0 unless the caller also writes 100.
    ''' </summary>
    Private _DsicPercent As Double = 0
    Public Property DsicPercent() As Double
        Get
            Return Me._DsicPercent
        End Get
        Set(ByVal dsicPercent As Double)
            Me._DsicPercent = dsicPercent
        End Set
    End Property

    Private _DsicAmnt As Double = 0
    Public Property DsicAmnt() As Double
        Get
            Return Me._DsicAmnt
        End Get
        Set(ByVal dsicAmnt As Double)
            Me._DsicAmnt = dsicAmnt
        End Set
    End Property

    ''' <summary>
    ''' Like every amount here, this is a Double, so binary rounding applies: storing 0.1 plus 0.2
    ''' reads back as 0.30000000000000004. Any rounding to currency precision is left to whoever
    ''' sets the value.
    ''' </summary>
    Private _NetAmnt As Double = 0
    Public Property NetAmnt() As Double
        Get
            Return Me._NetAmnt
        End Get
        Set(ByVal netAmnt As Double)
            Me._NetAmnt = netAmnt
        End Set
    End Property

    ''' <summary>
    ''' CopayPercent and CopayAmnt are stored as given. Neither is derived from NetAmnt or Gross,
    ''' and no range is enforced, so a value of 120 or -5 is kept unchanged.
    ''' </summary>
    Private _CopayPercent As Double = 0
    Public Property CopayPercent() As Double
        Get
            Return Me._CopayPercent
        End Get
        Set(ByVal copayPercent As Double)
            Me._CopayPercent = copayPercent
        End Set
    End Property

    Private _CopayAmnt As Double = 0
    Public Property CopayAmnt() As Double
        Get
            Return Me._CopayAmnt
        End Get
        Set(ByVal copayAmnt As Double)
            Me._CopayAmnt = copayAmnt
        End Set
    End Property

    ''' <summary>
    ''' This Char flag starts as "N"c, and the setter accepts any character. Char comparisons are
    ''' case-sensitive, so "n"c written here will not match a test against "N"c.
    ''' </summary>
    Private _UnderPackage As Char = "N"c
    Public Property UnderPackage() As Char
        Get
            Return Me._UnderPackage
        End Get
        Set(ByVal underPackage As Char)
            Me._UnderPackage = underPackage
        End Set
    End Property

    ''' <summary>
    ''' This flag also starts as "N"c and is independent of UnderPackage; both can hold any
    ''' characters at the same time.
    ''' </summary>
    Private _UnderInsurence As Char = "N"c
    Public Property UnderInsurence() As Char
        Get
            Return Me._UnderInsurence
        End Get
        Set(ByVal underInsurence As Char)
            Me._UnderInsurence = underInsurence
        End Set
    End Property

    ''' <summary>
    ''' Nothing requires TotalTaxAmount to equal TotalTaxAmountCash plus TotalTaxAmountCredit. The
    ''' three are separate fields that each start at 0, and setting one leaves the others as they
    ''' were.
    ''' </summary>
    Private _TotalTaxAmount As Double = 0
    Public Property TotalTaxAmount() As Double
        Get
            Return Me._TotalTaxAmount
        End Get
        Set(ByVal totalTaxAmount As Double)
            Me._TotalTaxAmount = totalTaxAmount
        End Set
    End Property

    Private _TotalTaxAmountCash As Double = 0
    Public Property TotalTaxAmountCash() As Double
        Get
            Return Me._TotalTaxAmountCash
        End Get
        Set(ByVal totalTaxAmountCash As Double)
            Me._TotalTaxAmountCash = totalTaxAmountCash
        End Set
    End Property

    Private _TotalTaxAmountCredit As Double = 0
    Public Property TotalTaxAmountCredit() As Double
        Get
            Return Me._TotalTaxAmountCredit
        End Get
        Set(ByVal totalTaxAmountCredit As Double)
            Me._TotalTaxAmountCredit = totalTaxAmountCredit
        End Set
    End Property

    ''' <summary>
    ''' The six OperChargeCgst and OperChargeSgst fields, with their CH and CR variants, are all
    ''' independent Doubles starting at 0. None is derived from another or from the TotalTaxAmount
    ''' fields.
    ''' </summary>
    Private _OperChargeCgst As Double = 0
    Public Property OperChargeCgst() As Double
        Get
            Return Me._OperChargeCgst
        End Get
        Set(ByVal operChargeCgst As Double)
            Me._OperChargeCgst = operChargeCgst
        End Set
    End Property

    Private _OperChargeSgst As Double = 0
    Public Property OperChargeSgst() As Double
        Get
            Return Me._OperChargeSgst
        End Get
        Set(ByVal operChargeSgst As Double)
            Me._OperChargeSgst = operChargeSgst
        End Set
    End Property

    Private _OperChargeCgstCH As Double = 0
    Public Property OperChargeCgstCH() As Double
        Get
            Return Me._OperChargeCgstCH
        End Get
        Set(ByVal operChargeCgstCH As Double)
            Me._OperChargeCgstCH = operChargeCgstCH
        End Set
    End Property

    Private _OperChargeCgstCR As Double = 0
    Public Property OperChargeCgstCR() As Double
        Get
            Return Me._OperChargeCgstCR
        End Get
        Set(ByVal operChargeCgstCR As Double)
            Me._OperChargeCgstCR = operChargeCgstCR
        End Set
    End Property

    Private _OperChargeSgstCH As Double = 0
    Public Property OperChargeSgstCH() As Double
        Get
            Return Me._OperChargeSgstCH
        End Get
        Set(ByVal operChargeSgstCH As Double)
            Me._OperChargeSgstCH = operChargeSgstCH
        End Set
    End Property

    Private _OperChargeSgstCR As Double = 0
    Public Property OperChargeSgstCR() As Double
        Get
            Return Me._OperChargeSgstCR
        End Get
        Set(ByVal operChargeSgstCR As Double)
            Me._OperChargeSgstCR = operChargeSgstCR
        End Set
    End Property

    ''' <summary>
    ''' _PkCode is initialised to an empty string on the shared declaration line, so an unfilled
    ''' object reads "" here rather than the Nothing that PCcode gives.
    ''' </summary>
    Public Property PkCode() As String
        Get
            Return Me._PkCode
        End Get
        Set(ByVal pkcode As String)
            Me._PkCode = pkcode
        End Set
    End Property

    Public Property ScCode() As String
        Get
            Return Me._ScCode
        End Get
        Set(ByVal scode As String)
            Me._ScCode = scode
        End Set
    End Property

    Public Property DisAuthorityCode() As String
        Get
            Return Me._DisAuthorityCode
        End Get
        Set(ByVal discountAuthorityCode As String)
            Me._DisAuthorityCode = discountAuthorityCode
        End Set
    End Property
End Class


''' <summary>
''' Represents one surgeon on the entry: doctor, speciality and type codes, insurance and copay
''' values, and the Saved and Removed flags. It also carries per-surgeon gross, discount and
''' Cgst/Sgst tax fields that parallel the operation-level ones but are stored separately from them.
''' </summary>
Public Class SurgeryEntrySurgeonDTO
    ''' <summary>
    ''' Only _SurgeonType is followed by "As String", but Visual Basic applies that type to all
    ''' three names. So _Docode, _SpecialityCode and _SurgeonType are Strings that start as Nothing,
    ''' while _InsSlno and _ScCode start as "".
    ''' </summary>
    Private _Docode, _SpecialityCode, _SurgeonType As String, _InsSlno As String = "", _ScCode As String = ""
    ''' <summary>
    ''' Both flags are Boolean and start False. Neither setter touches the other, so nothing here
    ''' prevents Saved and Removed from both being True.
    ''' </summary>
    Private _Saved, _Removed As Boolean

    Public Property Docode() As String
        Get
            Return Me._Docode
        End Get
        Set(ByVal doctorCode As String)
            Me._Docode = doctorCode
        End Set
    End Property

    Public Property SpecialityCode() As String
        Get
            Return Me._SpecialityCode
        End Get
        Set(ByVal specialityCode As String)
            Me._SpecialityCode = specialityCode
        End Set
    End Property

    Public Property SurgeonType() As String
        Get
            Return Me._SurgeonType
        End Get
        Set(ByVal surgeonType As String)
            Me._SurgeonType = surgeonType
        End Set
    End Property

    ''' <summary>
    ''' OperPercent is stored without a range check, so 150 or -5 is kept as given. It does not feed
    ''' any amount in this class.
    ''' </summary>
    Private _OperPercent As Double = 0
    Public Property OperPercent() As Double
        Get
            Return Me._OperPercent
        End Get
        Set(ByVal operPercent As Double)
            Me._OperPercent = operPercent
        End Set
    End Property

    ''' <summary>
    ''' This flag starts as "N"c and is not tied to InsSlno. Setting it to another character neither
    ''' requires nor fills an InsSlno value.
    ''' </summary>
    Private _insured As Char = "N"c
    Public Property insured() As Char
        Get
            Return Me._insured
        End Get
        Set(ByVal insured As Char)
            Me._insured = insured
        End Set
    End Property

    Public Property InsSlno() As String
        Get
            Return Me._InsSlno
        End Get
        Set(ByVal insSlno As String)
            Me._InsSlno = insSlno
        End Set
    End Property

    Public Property ScCode() As String
        Get
            Return Me._ScCode
        End Get
        Set(ByVal scode As String)
            Me._ScCode = scode
        End Set
    End Property

    ''' <summary>
    ''' _CoPayPercent, _CopayAmount and _NetAmount have no initializer. As Doubles they still start
    ''' at 0, the same as the fields that say = 0 explicitly.
    ''' </summary>
    Private _CoPayPercent As Double
    Public Property CoPayPercent() As Double
        Get
            Return Me._CoPayPercent
        End Get
        Set(ByVal coPayPercent As Double)
            Me._CoPayPercent = coPayPercent
        End Set
    End Property

    Private _CopayAmount As Double
    Public Property CopayAmount() As Double
        Get
            Return Me._CopayAmount
        End Get
        Set(ByVal copayAmount As Double)
            Me._CopayAmount = copayAmount
        End Set
    End Property

    Private _NetAmount As Double
    Public Property NetAmount() As Double
        Get
            Return Me._NetAmount
        End Get
        Set(ByVal netAmount As Double)
            Me._NetAmount = netAmount
        End Set
    End Property

    Public Property Saved() As Boolean
        Get
            Return Me._Saved
        End Get
        Set(ByVal saved As Boolean)
            Me._Saved = saved
        End Set
    End Property

    ''' <summary>
    ''' Removed is only a stored flag. Setting it to True does not take this object out of any list
    ''' that holds it.
    ''' </summary>
    Public Property Removed() As Boolean
        Get
            Return Me._Removed
        End Get
        Set(ByVal removed As Boolean)
            Me._Removed = removed
        End Set
    End Property

    ''''''''''SPL-Field''''''''

    Private _SternalClosure As Char = "N"c
    ''' <summary>
    ''' This flag starts as "N"c and accepts any character. No amount in this class changes when it
    ''' is set.
    ''' </summary>
    Public Property SternalClosure() As Char
        Get
            Return Me._SternalClosure
        End Get
        Set(ByVal sternalClosure As Char)
            Me._SternalClosure = sternalClosure
        End Set
    End Property

    ''' <summary>
    ''' Insentive is a free-standing Double. It is not added to or subtracted from GrossAmount,
    ''' NetAmount or any tax field here.
    ''' </summary>
    Private _Insentive As Double = 0
    Public Property Insentive() As Double
        Get
            Return Me._Insentive
        End Get
        Set(ByVal insentive As Double)
            Me._Insentive = insentive
        End Set
    End Property
    ''' <summary>
    ''' Setting GrossAmount leaves Discount, DiscountPercent, NetAmount and the tax fields
    ''' untouched. For example, GrossAmount 5000 with DiscountPercent 10 does not make Discount 500;
    ''' the caller must write that value.
    ''' </summary>
    Private _GrossAmount As Double = 0
    Public Property GrossAmount() As Double
        Get
            Return Me._GrossAmount
        End Get
        Set(ByVal GrossAmount As Double)
            Me._GrossAmount = GrossAmount
        End Set
    End Property
    Private _Discount As Double = 0
    Public Property Discount() As Double
        Get
            Return Me._Discount
        End Get
        Set(ByVal Discount As Double)
            Me._Discount = Discount
        End Set
    End Property
    Private _DiscountPercent As Double = 0
    Public Property DiscountPercent() As Double
        Get
            Return Me._DiscountPercent
        End Get
        Set(ByVal DiscountPercent As Double)
            Me._DiscountPercent = DiscountPercent
        End Set
    End Property

    ''' <summary>
    ''' SurgTaxAmount, SurgTotTaxCH and SurgTotTaxCR are stored separately. No rule makes the first
    ''' equal the sum of the other two.
    ''' </summary>
    Private _SurgTaxAmount As Double = 0
    Public Property SurgTaxAmount() As Double
        Get
            Return Me._SurgTaxAmount
        End Get
        Set(ByVal surgTaxAmount As Double)
            Me._SurgTaxAmount = surgTaxAmount
        End Set
    End Property

    Private _SurgTotTaxCH As Double = 0
    Public Property SurgTotTaxCH() As Double
        Get
            Return Me._SurgTotTaxCH
        End Get
        Set(ByVal surgTotTaxCH As Double)
            Me._SurgTotTaxCH = surgTotTaxCH
        End Set
    End Property

    Private _SurgTotTaxCR As Double = 0
    Public Property SurgTotTaxCR() As Double
        Get
            Return Me._SurgTotTaxCR
        End Get
        Set(ByVal surgTotTaxCR As Double)
            Me._SurgTotTaxCR = surgTotTaxCR
        End Set
    End Property

    ''' <summary>
    ''' SurgTaxPer is not applied to any amount in this class. Changing it leaves SurgTaxAmount and
    ''' the Cgst and Sgst fields as they were.
    ''' </summary>
    Private _SurgTaxPer As Double = 0
    Public Property SurgTaxPer() As Double
        Get
            Return Me._SurgTaxPer
        End Get
        Set(ByVal surgTaxPer As Double)
            Me._SurgTaxPer = surgTaxPer
        End Set
    End Property

    ''' <summary>
    ''' _SurgTaxCode has no initializer, so a new surgeon object returns Nothing here even though
    ''' its ScCode and InsSlno return empty strings.
    ''' </summary>
    Private _SurgTaxCode As String
    Public Property SurgTaxCode() As String
        Get
            Return Me._SurgTaxCode
        End Get
        Set(ByVal surgTaxCode As String)
            Me._SurgTaxCode = surgTaxCode
        End Set
    End Property

    ''' <summary>
    ''' SurgCgst and SurgSgst, with their CH and CR variants, are six independent Doubles starting
    ''' at 0. No split or sum between them is enforced.
    ''' </summary>
    Private _SurgCgst As Double = 0
    Public Property SurgCgst() As Double
        Get
            Return Me._SurgCgst
        End Get
        Set(ByVal surgCgst As Double)
            Me._SurgCgst = surgCgst
        End Set
    End Property

    Private _SurgCgstCH As Double = 0
    Public Property SurgCgstCH() As Double
        Get
            Return Me._SurgCgstCH
        End Get
        Set(ByVal surgCgstCH As Double)
            Me._SurgCgstCH = surgCgstCH
        End Set
    End Property

    Private _SurgCgstCR As Double = 0
    Public Property SurgCgstCR() As Double
        Get
            Return Me._SurgCgstCR
        End Get
        Set(ByVal surgCgstCR As Double)
            Me._SurgCgstCR = surgCgstCR
        End Set
    End Property

    Private _SurgSgst As Double = 0
    Public Property SurgSgst() As Double
        Get
            Return Me._SurgSgst
        End Get
        Set(ByVal surgSgst As Double)
            Me._SurgSgst = surgSgst
        End Set
    End Property

    Private _SurgSgstCH As Double = 0
    Public Property SurgSgstCH() As Double
        Get
            Return Me._SurgSgstCH
        End Get
        Set(ByVal surgSgstCH As Double)
            Me._SurgSgstCH = surgSgstCH
        End Set
    End Property

    Private _SurgSgstCR As Double = 0
    Public Property SurgSgstCR() As Double
        Get
            Return Me._SurgSgstCR
        End Get
        Set(ByVal surgSgstCR As Double)
            Me._SurgSgstCR = surgSgstCR
        End Set
    End Property

    ''' <summary>
    ''' SurgSplitPer is stored as given. Nothing here checks that the values across several surgeon
    ''' objects add up to any total.
    ''' </summary>
    Private _SurgSplitPer As Double = 0
    Public Property SurgSplitPer() As Double
        Get
            Return Me._SurgSplitPer
        End Get
        Set(ByVal surgSplitPer As Double)
            Me._SurgSplitPer = surgSplitPer
        End Set
    End Property


End Class


''' <summary>
''' Represents one anesthetiologist, with the same layout as the surgeon entry minus the speciality
''' code and SternalClosure flag. Its tax fields carry an Anesth prefix, and its discount is
''' DiscPercent and DiscAmount rather than Discount and DiscountPercent, so code copying values
''' between the two classes must map those names by hand.
''' </summary>
Public Class SurgeryEntryAnesthetiologistDTO
    ''' <summary>
    ''' _Docode and _AnesthetiologistType are both Strings under the trailing "As String" and start
    ''' as Nothing. _InsSlno and _ScCode start as "".
    ''' </summary>
    Private _Docode, _AnesthetiologistType As String, _InsSlno As String = "", _ScCode As String = ""
    Private _Saved, _Removed As Boolean

    Public Property Docode() As String
        Get
            Return Me._Docode
        End Get
        Set(ByVal doctorCode As String)
            Me._Docode = doctorCode
        End Set
    End Property

    Public Property AnesthetiologistType() As String
        Get
            Return Me._AnesthetiologistType
        End Get
        Set(ByVal anesthetiologistType As String)
            Me._AnesthetiologistType = anesthetiologistType
        End Set
    End Property

    Private _OperPercent As Double = 0
    Public Property OperPercent() As Double
        Get
            Return Me._OperPercent
        End Get
        Set(ByVal operPercent As Double)
            Me._OperPercent = operPercent
        End Set
    End Property


    Private _GrossAmount As Double = 0
    Public Property GrossAmount() As Double
        Get
            Return Me._GrossAmount
        End Get
        Set(ByVal grossAmount As Double)
            Me._GrossAmount = grossAmount
        End Set
    End Property

    ''' <summary>
    ''' DiscPercent and DiscAmount are unrelated stores. Setting one never updates the other or
    ''' GrossAmount, and no range is enforced on the percent.
    ''' </summary>
    Private _DiscPercent As Double = 0
    Public Property DiscPercent() As Double
        Get
            Return Me._DiscPercent
        End Get
        Set(ByVal disPercent As Double)
            Me._DiscPercent = disPercent
        End Set
    End Property

    Private _DiscAmount As Double = 0
    Public Property DiscAmount() As Double
        Get
            Return Me._DiscAmount
        End Get
        Set(ByVal discAmount As Double)
            Me._DiscAmount = discAmount
        End Set
    End Property

    Private _insured As Char = "N"c
    Public Property insured() As Char

        Get
            Return Me._insured
        End Get
        Set(ByVal insured As Char)
            Me._insured = insured
        End Set

    End Property

    Public Property InsSlno() As String

        Get
            Return Me._InsSlno
        End Get
        Set(ByVal insSlno As String)
            Me._InsSlno = insSlno
        End Set

    End Property

    Public Property ScCode() As String

        Get
            Return Me._ScCode
        End Get
        Set(ByVal scode As String)
            Me._ScCode = scode
        End Set

    End Property

    ''' <summary>
    ''' This Double has no initializer but still starts at 0, as do _CopayAmount and _NetAmount
    ''' below.
    ''' </summary>
    Private _CoPayPercent As Double

    Public Property CoPayPercent() As Double

        Get
            Return Me._CoPayPercent
        End Get
        Set(ByVal coPayPercent As Double)
            Me._CoPayPercent = coPayPercent
        End Set

    End Property

    Private _CopayAmount As Double

    Public Property CopayAmount() As Double

        Get
            Return Me._CopayAmount
        End Get
        Set(ByVal copayAmount As Double)
            Me._CopayAmount = copayAmount
        End Set

    End Property

    Private _NetAmount As Double

    Public Property NetAmount() As Double

        Get
            Return Me._NetAmount
        End Get
        Set(ByVal netAmount As Double)
            Me._NetAmount = netAmount
        End Set

    End Property


    ''' <summary>
    ''' Saved and Removed both start False and are set independently, as in the surgeon class.
    ''' </summary>
    Public Property Saved() As Boolean

        Get
            Return Me._Saved
        End Get
        Set(ByVal saved As Boolean)
            Me._Saved = saved
        End Set

    End Property

    Public Property Removed() As Boolean

        Get
            Return Me._Removed
        End Get
        Set(ByVal removed As Boolean)
            Me._Removed = removed
        End Set

    End Property

    ''''''''''SPL-Field''''''''

    Private _Insentive As Double = 0

    Public Property Insentive() As Double
        Get
            Return Me._Insentive
        End Get
        Set(ByVal insentive As Double)
            Me._Insentive = insentive
        End Set
    End Property


    ''' <summary>
    ''' AnesthTaxAmount is not required to equal AnesthTotTaxCH plus AnesthTotTaxCR. Each of the
    ''' three keeps whatever the caller writes.
    ''' </summary>
    Private _AnesthTaxAmount As Double = 0
    Public Property AnesthTaxAmount() As Double
        Get
            Return Me._AnesthTaxAmount
        End Get
        Set(ByVal anesthTaxAmount As Double)
            Me._AnesthTaxAmount = anesthTaxAmount
        End Set
    End Property

    Private _AnesthTotTaxCH As Double = 0
    Public Property AnesthTotTaxCH() As Double
        Get
            Return Me._AnesthTotTaxCH
        End Get
        Set(ByVal anesthTotTaxCH As Double)
            Me._AnesthTotTaxCH = anesthTotTaxCH
        End Set
    End Property

    Private _AnesthTotTaxCR As Double = 0
    Public Property AnesthTotTaxCR() As Double
        Get
            Return Me._AnesthTotTaxCR
        End Get
        Set(ByVal anesthTotTaxCR As Double)
            Me._AnesthTotTaxCR = anesthTotTaxCR
        End Set
    End Property

    Private _AnesthTaxPer As Double = 0
    Public Property AnesthTaxPer() As Double
        Get
            Return Me._AnesthTaxPer
        End Get
        Set(ByVal anesthTaxPer As Double)
            Me._AnesthTaxPer = anesthTaxPer
        End Set
    End Property

    ''' <summary>
    ''' _AnesthTaxCode has no initializer, so it returns Nothing on a new object, unlike ScCode and
    ''' InsSlno, which return "".
    ''' </summary>
    Private _AnesthTaxCode As String
    Public Property AnesthTaxCode() As String
        Get
            Return Me._AnesthTaxCode
        End Get
        Set(ByVal anesthTaxCode As String)
            Me._AnesthTaxCode = anesthTaxCode
        End Set
    End Property

    ''' <summary>
    ''' The six AnesthCgst and AnesthSgst fields, with their CH and CR variants, start at 0 and are
    ''' never derived from AnesthTaxPer or AnesthTaxAmount here.
    ''' </summary>
    Private _AnesthCgst As Double = 0
    Public Property AnesthCgst() As Double
        Get
            Return Me._AnesthCgst
        End Get
        Set(ByVal anesthCgst As Double)
            Me._AnesthCgst = anesthCgst
        End Set
    End Property

    Private _AnesthCgstCH As Double = 0
    Public Property AnesthCgstCH() As Double
        Get
            Return Me._AnesthCgstCH
        End Get
        Set(ByVal anesthCgstCH As Double)
            Me._AnesthCgstCH = anesthCgstCH
        End Set
    End Property

    Private _AnesthCgstCR As Double = 0
    Public Property AnesthCgstCR() As Double
        Get
            Return Me._AnesthCgstCR
        End Get
        Set(ByVal anesthCgstCR As Double)
            Me._AnesthCgstCR = anesthCgstCR
        End Set
    End Property

    Private _AnesthSgst As Double = 0
    Public Property AnesthSgst() As Double
        Get
            Return Me._AnesthSgst
        End Get
        Set(ByVal anesthSgst As Double)
            Me._AnesthSgst = anesthSgst
        End Set
    End Property

    Private _AnesthSgstCH As Double = 0
    Public Property AnesthSgstCH() As Double
        Get
            Return Me._AnesthSgstCH
        End Get
        Set(ByVal anesthSgstCH As Double)
            Me._AnesthSgstCH = anesthSgstCH
        End Set
    End Property

    Private _AnesthSgstCR As Double = 0
    Public Property AnesthSgstCR() As Double
        Get
            Return Me._AnesthSgstCR
        End Get
        Set(ByVal anesthSgstCR As Double)
            Me._AnesthSgstCR = anesthSgstCR
        End Set
    End Property

    ''' <summary>
    ''' AnesthSplitPer is stored without any range check or cross-object total.
    ''' </summary>
    Private _AnesthSplitPer As Double = 0
    Public Property AnesthSplitPer() As Double
        Get
            Return Me._AnesthSplitPer
        End Get
        Set(ByVal anesthSplitPer As Double)
            Me._AnesthSplitPer = anesthSplitPer
        End Set
    End Property

End Class

''' <summary>
''' Holds one scrub nurse as just a code plus the two flags. It has the same shape as the
''' circulatory nurse class, but the two are distinct types, so a list typed for one cannot hold the
''' other.
''' </summary>
Public Class SurgeryEntryScrubNurseDTO
    ''' <summary>
    ''' NsCode starts as "", so an unfilled nurse reads an empty code rather than Nothing.
    ''' </summary>
    Private _NsCode As String = ""
    Private _Saved, _Removed As Boolean

    Public Property NsCode() As String
        Get
            Return Me._NsCode
        End Get
        Set(ByVal nsCode As String)
            Me._NsCode = nsCode
        End Set
    End Property

    Public Property Saved() As Boolean
        Get
            Return Me._Saved
        End Get
        Set(ByVal saved As Boolean)
            Me._Saved = saved
        End Set
    End Property

    Public Property Removed() As Boolean
        Get
            Return Me._Removed
        End Get
        Set(ByVal removed As Boolean)
            Me._Removed = removed
        End Set
    End Property
End Class

''' <summary>
''' Has the same shape as the scrub nurse class, with its NsCode starting as "" and both flags
''' starting False.
''' </summary>
Public Class SurgeryEntryCirculatoryNurseDTO
    Private _NsCode As String = ""
    Private _Saved, _Removed As Boolean

    Public Property NsCode() As String
        Get
            Return Me._NsCode
        End Get
        Set(ByVal nsCode As String)
            Me._NsCode = nsCode
        End Set
    End Property

    Public Property Saved() As Boolean
        Get
            Return Me._Saved
        End Get
        Set(ByVal saved As Boolean)
            Me._Saved = saved
        End Set
    End Property

    Public Property Removed() As Boolean
        Get
            Return Me._Removed
        End Get
        Set(ByVal removed As Boolean)
            Me._Removed = removed
        End Set
    End Property
End Class

''' <summary>
''' Holds one other staff member as an employee code plus the Saved and Removed flags. Empcode
''' starts as "".
''' </summary>
Public Class SurgeryEntryOtherStaffDTO
    Private _Empcode As String = ""
    Private _Saved, _Removed As Boolean

    Public Property Empcode() As String
        Get
            Return Me._Empcode
        End Get
        Set(ByVal Empcode As String)
            Me._Empcode = Empcode
        End Set
    End Property

    Public Property Saved() As Boolean
        Get
            Return Me._Saved
        End Get
        Set(ByVal saved As Boolean)
            Me._Saved = saved
        End Set
    End Property

    Public Property Removed() As Boolean
        Get
            Return Me._Removed
        End Get
        Set(ByVal removed As Boolean)
            Me._Removed = removed
        End Set
    End Property
End Class


''' <summary>
''' Holds one piece of equipment as a code, the two flags and a duration. EqCode starts as "".
''' </summary>
Public Class SurgeryEntryEquipmentDTO
    Private _EqCode As String = ""
    Private _Saved, _Removed As Boolean

    Public Property EqCode() As String
        Get
            Return Me._EqCode
        End Get
        Set(ByVal eqCode As String)
            Me._EqCode = eqCode
        End Set
    End Property

    Public Property Saved() As Boolean
        Get
            Return Me._Saved
        End Get
        Set(ByVal saved As Boolean)
            Me._Saved = saved
        End Set
    End Property

    Public Property Removed() As Boolean
        Get
            Return Me._Removed
        End Get
        Set(ByVal removed As Boolean)
            Me._Removed = removed
        End Set
    End Property

    ''' <summary>
    ''' EqDur starts at 0 and is stored as given, so negative or fractional values are kept
    ''' unchanged.
    ''' </summary>
    Private _EqDur As Double = 0
    Public Property EqDur() As Double
        Get
            Return Me._EqDur
        End Get
        Set(ByVal eqDur As Double)
            Me._EqDur = eqDur
        End Set
    End Property

End Class
