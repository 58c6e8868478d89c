''' <summary>
''' Holds the values of one bill as a single mutable object: the patient and bill header, one detail
''' line's rates, quantities, discounts and taxes, and the master-level payment split across cash,
''' cheque, card and credit, along with cancellation, refund, pickup, tax and cess data. Every
''' property simply stores and returns its own private field, with no validation, conversion,
''' rounding or change notification, so no property reads or updates another and calls can come in
''' any order. Header, detail and master values share one instance, so it carries only one detail
''' line's values at a time, and filling a second line overwrites the first. A new instance runs the
''' base DTO constructor and the field initializers first; fields without an initializer keep their
''' type's default, which is Nothing for Strings, zero for numbers, Date.MinValue for dates, False
''' for flags and Chr(0) for Chars.
''' </summary>
Public Class BillingDto
    Inherits DTO

    'BILLING HEADER PROPERTIES
    Private _BillNo As String
    ''' <summary>
    ''' A Date is a value type, so a bill date that was never set reads back as Date.MinValue rather
    ''' than Nothing; code that must know whether a date was supplied has to compare against that
    ''' value.
    ''' </summary>
    Private _BillDate As Date
    ''' <summary>
    ''' Separate storage from _DoctorCode, _bmcDocode and _prDoCode; writing one of them leaves the
    ''' others untouched, so each must be set on its own when more than one is read later.
    ''' </summary>
    Private _Do_Code As String
    ''' <summary>
    ''' Kept as text like the other identifiers here, so leading zeros or letter prefixes survive
    ''' unchanged; an unset value is Nothing, not an empty string.
    ''' </summary>
    Private _IpNo As String
    ''' <summary>
    ''' Independent of _PT_NO and _bmcPatient; nothing in this class copies a value from one of
    ''' these into another.
    ''' </summary>
    Private _PatientNo As String
    ''' <summary>
    ''' Separate from _Ptc_Name and _bmcName; setting one name leaves the other two as they were.
    ''' </summary>
    Private _PatientName As String
    Private _MH_Code As String
    Private _Ptc_Name As String
    Private _Ptc_Sex As String
    ''' <summary>
    ''' The age parts are four unrelated strings; nothing here derives _Ptn_Age from the day, month
    ''' and year parts or checks that any of them is numeric.
    ''' </summary>
    Private _Ptn_DayAge As String
    Private _Ptn_Age As String
    Private _Ptn_MonthAge As String
    Private _Ptn_YearAge As String
    ''' <summary>
    ''' Held as String while the detail amounts are Decimal, so callers must parse it before doing
    ''' arithmetic; Decimal.Parse throws on Nothing, which is what an unset value holds.
    ''' </summary>
    Private _TotBillAmount As String
    ''' <summary>
    ''' The four address lines are separate strings with no joining or trimming, and each one starts
    ''' as Nothing.
    ''' </summary>
    Private _PtAddress1 As String
    Private _PtAddress2 As String
    Private _PtAddress3 As String
    Private _PtAddress4 As String
    Private _PtNationality As String
    ''' <summary>
    ''' Stored apart from _PtNationality, so a code and a description can disagree if only one of
    ''' them is set.
    ''' </summary>
    Private _PtNationalityCode As String
    Private _PtMobile As String
    Private _PatientType As String
    Private _PatientTitle As String
    'END

    'BILLING DETAILS PROPERTIES
    Private _SlNo As String
    Private _ProSlNo As String
    ''' <summary>
    ''' Decimal keeps amounts exact in base 10, so 0.1 + 0.2 gives exactly 0.3 here, unlike Double;
    ''' an unset amount reads 0 and cannot be told apart from a real zero.
    ''' </summary>
    Private _GrossAmount As Decimal
    ''' <summary>
    ''' Not linked to _DiscPerc: a gross of 200 with DiscPerc set to 10 does not put 20 here, so the
    ''' caller works out and assigns both values.
    ''' </summary>
    Private _DiscAmount As Decimal
    Private _DiscPerc As Decimal
    ''' <summary>
    ''' Never computed from gross and discount: after setting gross 200 and discount 20, NetAmount
    ''' still reads 0 until 180 is assigned to it.
    ''' </summary>
    Private _NetAmount As Decimal
    Private _Refund As Decimal
    Private _Advance As Decimal
    ''' <summary>
    ''' Independent of _roundedAmt; the class does no rounding of its own, so both values hold only
    ''' what callers assign.
    ''' </summary>
    Private _Round As Decimal
    Private _TotDeduct As Decimal
    ''' <summary>
    ''' The co-payment amount and _copaymentperc are stored apart; setting a percentage of 20 on a
    ''' net of 500 leaves this at 0 until 100 is assigned.
    ''' </summary>
    Private _coPayment As Decimal
    Private _actualRate As Decimal
    ''' <summary>
    ''' Decimal rather than Integer, so fractional quantities such as 0.5 are kept; nothing here
    ''' multiplies quantity by _actualRate or _hospitalRate.
    ''' </summary>
    Private _quantity As Decimal
    Private _hospitalRate As Decimal
    ''' <summary>
    ''' Setting procedureCode does not move the earlier value into _oldProcedureCode; the old code
    ''' holds only what a caller puts there.
    ''' </summary>
    Private _procedureCode As String
    Private _oldProcedureCode As String
    ''' <summary>
    ''' An Integer, so it covers the Int32 range and starts at 0 on a new instance.
    ''' </summary>
    Private _billserialcnt As Integer
    ''' <summary>
    ''' Separate from _bmdexpirydate and _cardexpirydate; each of the three starts as Date.MinValue
    ''' and changes only when its own property is set.
    ''' </summary>
    Private _expiryDate As Date
    ''' <summary>
    ''' An Integer that starts at 0; this class defines no named values for it and accepts any Int32
    ''' that is assigned.
    ''' </summary>
    Private _CashType As Integer
    ''' <summary>
    ''' A different field from _DiscountAuthorty further down, with its own property; writing
    ''' through one name leaves the other unchanged.
    ''' </summary>
    Private _DiscountAthority As String
    Private _FinYr As String
    'Cash/Credit
    Public PatientPayable As Decimal
    ''' <summary>
    ''' Cash is an Integer while Credit is Decimal, so only whole numbers fit here; a Decimal needs
    ''' a conversion first, and CInt(10.5) gives 10 because VB rounds halves to the even number.
    ''' </summary>
    Public Cash As Integer
    Public Credit As Decimal
    'END

    'BILLING MASTER PROPERTIES
    Private _ChequeNo As String
    ''' <summary>
    ''' Independent of _bmcCheckDate and _bmcCheckNo, which hold their own cheque date and number.
    ''' </summary>
    Private _ChequeDate As Date
    ''' <summary>
    ''' Collected amount and balance are not tied together: collecting 500 against 460 payable does
    ''' not store 40 in _BalanceCashReturn unless a caller assigns it.
    ''' </summary>
    Private _CollectedAmt As Decimal
    Private _BalanceCashReturn As Decimal
    ''' <summary>
    ''' The three tender amounts are not summed or compared with any total; for example 300, 100 and
    ''' 60 sit here whatever the bill total is, and they stay apart from _cheque, _card and _bmcCah.
    ''' </summary>
    Private _bmc_cash As Decimal
    Private _bmc_cheque As Decimal
    Private _bmc_card As Decimal

    ''' <summary>
    ''' Separate from _bmc_Module and _Bmc_Frommodule; the three module values are set and read on
    ''' their own.
    ''' </summary>
    Private _ModuleId As String
    ''' <summary>
    ''' _pkCode, _pkc_status, _billpkc_status and _Pk are four independent strings, and updating a
    ''' status here does not touch the other one.
    ''' </summary>
    Private _pkCode As String
    Private _pkc_status As String
    Private _bmc_scoll As String
    ''' <summary>
    ''' Machine and operating-system user names are not filled in automatically; they stay Nothing
    ''' until a caller sets them.
    ''' </summary>
    Private _bmc_Machine As String
    Private _bmc_OsUser As String
    Private _bmc_Module As String
    Private _bmc_InHouse As String
    ''' <summary>
    ''' A string flag with no fixed set of allowed values in this class; any text, including
    ''' Nothing, is accepted.
    ''' </summary>
    Private _sc_applicable As String
    Private _prRemark As String
    Private _csessionId As String
    Private _BedNo As String
    Private _DoctorCode As String
    Private _LabCode As String
    Private _OuCode As String
    ''' <summary>
    ''' Three serial numbers for procedures are kept apart here, _Proc_Slno, _ProSlNo and
    ''' _promastslNo, and none is derived from another.
    ''' </summary>
    Private _Proc_Slno As String
    Private _package As String
    Private _scheme As String
    ''' <summary>
    ''' Outlet and counter codes are separate from _collectedcountercode, so the counter that billed
    ''' and the counter that collected can hold different values.
    ''' </summary>
    Private _OutletCode As String
    Private _CounterCode As String
    Private _CustomerCode As String
    Private _remarks As String
    'Added on 07/12/2007
    Private _Cn_Code As String 'AS THE  CASH REFUND SCREEN IN THE GDeptApp.Now
    Private _billType As String 'WE NEED THE TOTAL BILL AMOUNT AND THE 
    Private _billMode As String 'COLLECTED AMOUNT IN THE CASHIER TABLE
    ''' <summary>
    ''' Like the neighbouring codes without an initializer, this starts as Nothing rather than an
    ''' empty string.
    ''' </summary>
    Private _sa_Code As String
    'End
    Private _bmcPatient As String
    Private _bmcDocode As String
    Private _rccode As String
    ''' <summary>
    ''' Only stores a value; the class never rounds an amount itself, so this matches _Round or
    ''' _NetAmount only if the caller keeps them in step.
    ''' </summary>
    Private _roundedAmt As Decimal
    ''' <summary>
    ''' A Decimal copy kept apart from the public PatientPayable field and the String
    ''' _finalptpayable; three payable values can co-exist with different contents.
    ''' </summary>
    Private _ptPayable As Decimal
    ''' <summary>
    ''' Separate from _bmc_cash and the public Cash field, so a cash figure written here is not
    ''' visible through those members.
    ''' </summary>
    Private _bmcCah As Decimal
    Private _bmcCredit As Decimal
    Private _bmcName As String
    ''' <summary>
    ''' Card number kept as text, so leading zeros and any spacing survive, and no format or
    ''' checksum check is done.
    ''' </summary>
    Private _bmcCardNo As String
    Private _bmcCheckDate As Date
    Private _bmcCheckNo As String
    Private _bmcAccountNo As String
    Private _bmcCardName As String
    ''' <summary>
    ''' Starts as Date.MinValue like every Date field here, and accepts any date without a range
    ''' check.
    ''' </summary>
    Private _lastsbDate As Date
    ''' <summary>
    ''' Actual, deduct and deduct percentage are stored without linking them: an actual of 1000 with
    ''' 10 percent leaves _deduct at 0 until 100 is assigned.
    ''' </summary>
    Private _actual As Decimal
    Private _deduct As Decimal
    Private _deductperc As Decimal
    Private _copaymentperc As Decimal
    ''' <summary>
    ''' The three state flags are independent and all start False; setting one never clears another,
    ''' so a row can be both removed and saved as far as this class is concerned.
    ''' </summary>
    Private _IsEdited As Boolean
    Private _IsRemoved As Boolean
    Private _IsSaved As Boolean
    ''' <summary>
    ''' A string rather than a Boolean, so callers compare it with whatever marker text they use; an
    ''' unset value is Nothing.
    ''' </summary>
    Private _Insured As String
    Private _Pk As String
    Private _promastslNo As String
    Private _DiscountAuthorty As String
    Private _DiscountCategory As String
    Private _BMCCNT As String
    ''' <summary>
    ''' The refund amount is held as String here while _Refund above is Decimal; the two are not
    ''' kept in step.
    ''' </summary>
    Private _BDN_REFUNDAMT As String
    Private _BDN_REFUND As String
    Private _pickupby As String
    Private _approvalreqd As String
    Private _insslno As String
    ''' <summary>
    ''' A single Char; when never set it holds Chr(0), not a space or a letter.
    ''' </summary>
    Private _MLC As Char
    ''' <summary>
    ''' Held as String, so it must be parsed before arithmetic and it is not updated when ptPayable
    ''' or PatientPayable change.
    ''' </summary>
    Private _finalptpayable As String
    Private _bank As String
    ''' <summary>
    ''' The explicit = 0 gives the same starting value a Decimal gets anyway; these two act no
    ''' differently from the other Decimal fields.
    ''' </summary>
    Private _cheque As Decimal = 0
    Private _card As Decimal = 0
    Private _bmdexpirydate As Date
    Private _cardexpirydate As Date
    ''' <summary>
    ''' A separate Decimal, not read from or written to _CollectedAmt or _bmc_cash.
    ''' </summary>
    Private _pcollectedcash As Decimal
    Private _ccauthcode As String
    ''' <summary>
    ''' Cancellation flag and user are plain strings; setting the flag does not record a user or a
    ''' date by itself.
    ''' </summary>
    Private _bmc_cancel As String
    Private _bmc_canceluser As String
    ''' <summary>
    ''' The collection date, user and counter are three independent fields; setting the date does
    ''' not capture the current user or counter.
    ''' </summary>
    Private _collectiondate As Date
    Private _collectedusercode As String
    Private _collectedcountercode As String
    Private _copaybasedon As String
    ''' <summary>
    ''' These serial-number strings are stored apart and nothing here builds _BDC_VSCSLNOUNIQ from
    ''' _vscslno or any other field.
    ''' </summary>
    Private _OPC_SLNO As String
    Private _BDC_VSCSLNOUNIQ As String
    Private _vscslno As String
    Private _PicupDate As Date
    Private _pkShDate As Date
    ''' <summary>
    ''' Current and previous discount are stored side by side, but their difference is not computed;
    ''' 50 and 30 leave any change of 20 to the caller.
    ''' </summary>
    Private _cuuentdiscountamt As Decimal
    Private _prevdiscountamt As Decimal
    Private _discPatient As String
    Private _approvalCode As String
    Private _blcode As String
    ''' <summary>
    ''' Nothing in this class compares _bmcCredit or the public Credit field with this limit; any
    ''' amount can be assigned to either.
    ''' </summary>
    Private _creditLimitAmount As Decimal
    Private _DetailsType As String
    ''' <summary>
    ''' These initializers give empty strings, so the fields read "" on a fresh instance, while
    ''' fields without one read Nothing; String.IsNullOrEmpty treats both alike.
    ''' </summary>
    Private _Bmc_Banktranstype As String = ""
    Private _Sw_Code As String = ""
    Private _Bp_Code As String = ""
    Private _Bkc_Code As String = ""
    Private _BMC_SWBKCODE As String = ""
    Private _Bmc_Cardappno As String = ""
    ''' <summary>
    ''' No initializer here, so unlike the bank codes just above, this reads Nothing until set.
    ''' </summary>
    Private _toothNo As String
    Private _prDoCode As String = ""
    Private _refHospitalCode As String = ""
    Private _Ar_Slno As String
    ''' <summary>
    ''' Another amount held as String; callers parse it before use, and an unset value is Nothing.
    ''' </summary>
    Private _Oac_Amount As String
    Private _Bmc_Staffcredit As String = ""
    Private _Bmc_EmpCode As String = ""
    ''' <summary>
    ''' Starts False like the other Boolean flags and changes only through its own setter.
    ''' </summary>
    Private _IsCloseRequest As Boolean
    ''' <summary>
    ''' Master tax total and its two splits are stored as given: a total of 18 with splits of 9 and
    ''' 9 is fine, but splits set to 9 and 9 with no total leave the total at 0.
    ''' </summary>
    Private _BMN_TOTTAX As Decimal
    Private _BMN_TAXSPLIT1 As Decimal
    Private _BMN_TAXSPLIT2 As Decimal
    ''' <summary>
    ''' The CH and CR copies of the master tax figures are kept apart from the plain totals; no part
    ''' is added up or checked against the others.
    ''' </summary>
    Private _BMN_TOTTAXCH As Decimal
    Private _BMN_TAXSPLIT1CH As Decimal
    Private _BMN_TAXSPLIT2CH As Decimal
    Private _BMN_TOTTAXCR As Decimal
    Private _BMN_TAXSPLIT1CR As Decimal
    Private _BMN_TAXSPLIT2CR As Decimal
    ''' <summary>
    ''' Stored as text starting as "", so tests on it compare strings rather than Booleans.
    ''' </summary>
    Private _BMC_TAXONNET As String = ""
    ''' <summary>
    ''' Tax code and percentages are only carried; no tax is worked out from them, so 5 percent on
    ''' 200 leaves _BDN_TOTTAX at 0 until 10 is assigned.
    ''' </summary>
    Private _BDC_TAXCODE As String = ""
    Private _BDN_TAXPER As Decimal
    Private _BDN_TAXSPLITPER As Decimal
    ''' <summary>
    ''' Detail-line tax totals and splits mirror the master ones above, but nothing sums detail
    ''' values into the _BMN_ fields.
    ''' </summary>
    Private _BDN_TOTTAX As Decimal
    Private _BDN_TAXSPLIT1 As Decimal
    Private _BDN_TAXSPLIT2 As Decimal
    Private _BDN_TOTTAXCH As Decimal
    Private _BDN_TAXSPLIT1CH As Decimal
    Private _BDN_TAXSPLIT2CH As Decimal
    Private _BDN_TOTTAXCR As Decimal
    Private _BDN_TAXSPLIT1CR As Decimal
    Private _BDN_TAXSPLIT2CR As Decimal
    ''' <summary>
    ''' Description, instruction and remark texts all start as "", and no length limit or trimming
    ''' is applied.
    ''' </summary>
    Private _BDC_PRODESC As String = ""
    Private _BDC_INSTRUCTIONS As String = ""
    Private _BDC_PEREMARKS As String = ""
    Private _BDC_SCHEMEDESC As String = ""
    ''' <summary>
    ''' A string rather than a Boolean, starting as "", so callers compare it with their own marker
    ''' text.
    ''' </summary>
    Private _AllowZeroRate As String = ""
    ''' <summary>
    ''' No initializer, so this one reads Nothing while most nearby strings read "".
    ''' </summary>
    Private _billpkc_status As String
    Private _RFC_CANCEL As Char = ""
    ''' <summary>
    ''' These refund fields start as "" and are independent of _BDN_REFUND and _BDN_REFUNDAMT.
    ''' </summary>
    Private _RFC_APC_REASON As String = ""
    Private _RRC_SLNO As String = ""
    Private _PT_NO As String = ""
    Private _REFUNDCANCELUSERCODE As String = ""
    Private _BmnSlno As String = ""
    Private _ComplementCode As String = ""
    Private _Donor As String = ""
    Private _Bmc_Frommodule As String = ""
    ''' <summary>
    ''' Cess totals for the master, with CH and CR copies, are stored apart from the tax fields and
    ''' not added into any tax total.
    ''' </summary>
    Private _Bmn_Totcess As Decimal
    Private _Bmn_Totcessch As Decimal
    Private _Bmn_Totcesscr As Decimal
    ''' <summary>
    ''' The detail cess percentage is not applied to anything here; at 1 percent on 500,
    ''' _Bdn_Totcess stays 0 until 5 is assigned.
    ''' </summary>
    Private _Bdn_Cessper As Decimal
    Private _Bdn_Totcess As Decimal
    Private _Bdn_Totcessch As Decimal
    Private _Bdn_Totcesscr As Decimal
    ''' <summary>
    ''' No initializer, so this reads Nothing, while the strings declared after it start as "".
    ''' </summary>
    Private _Pp_Code As String
    Private _Bmc_Email As String = ""
    Private _AccessionNo As String = ""
    Private _LabToken As String = ""
    Private _BillnoPrefix As String = ""

    'End

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Like every property in this class, this getter returns the field and the setter stores the
    ''' value as given, with no trimming, null check or format check.
    ''' </summary>
    Public Property BillNo() As String
        Get
            Return Me._BillNo
        End Get
        Set(ByVal value As String)
            Me._BillNo = value
        End Set
    End Property

    ''' <summary>
    ''' Accepts any Date, including dates before or after others on the bill; nothing compares it
    ''' with _expiryDate or _collectiondate.
    ''' </summary>
    Public Property BillDate() As Date
        Get
            Return Me._BillDate
        End Get
        Set(ByVal value As Date)
            Me._BillDate = value
        End Set
    End Property

    Public Property Do_Code() As String
        Get
            Return Me._Do_Code
        End Get
        Set(ByVal Value As String)
            Me._Do_Code = Value
        End Set
    End Property

    Public Property IpNo() As String
        Get
            Return Me._IpNo
        End Get
        Set(ByVal Value As String)
            Me._IpNo = Value
        End Set
    End Property

    Public Property PatientNo() As String
        Get
            Return Me._PatientNo
        End Get
        Set(ByVal Value As String)
            Me._PatientNo = Value
        End Set
    End Property

    Public Property PatientName() As String
        Get
            Return Me._PatientName
        End Get
        Set(ByVal Value As String)
            Me._PatientName = Value
        End Set
    End Property

    Public Property MH_Code() As String
        Get
            Return Me._MH_Code
        End Get
        Set(ByVal Value As String)
            Me._MH_Code = Value
        End Set
    End Property

    Public Property Ptc_Name() As String
        Get
            Return Me._Ptc_Name
        End Get
        Set(ByVal value As String)
            Me._Ptc_Name = value
        End Set
    End Property

    Public Property Ptc_Sex() As String
        Get
            Return Me._Ptc_Sex
        End Get
        Set(ByVal value As String)
            Me._Ptc_Sex = value
        End Set
    End Property

    Public Property Ptn_DayAge() As String
        Get
            Return Me._Ptn_DayAge
        End Get
        Set(ByVal value As String)
            Me._Ptn_DayAge = value
        End Set
    End Property

    Public Property Ptn_Age() As String
        Get
            Return Me._Ptn_Age
        End Get
        Set(ByVal value As String)
            Me._Ptn_Age = value
        End Set
    End Property

    Public Property Ptn_MonthAge() As String
        Get
            Return Me._Ptn_MonthAge
        End Get
        Set(ByVal value As String)
            Me._Ptn_MonthAge = value
        End Set
    End Property

    Public Property Ptn_YearAge() As String
        Get
            Return Me._Ptn_YearAge
        End Get
        Set(ByVal value As String)
            Me._Ptn_YearAge = value
        End Set
    End Property

    ''' <summary>
    ''' The setter takes any text, numeric or not; parsing errors show up only when a caller
    ''' converts the value.
    ''' </summary>
    Public Property TotBillAmount() As String
        Get
            Return Me._TotBillAmount
        End Get
        Set(ByVal Value As String)
            Me._TotBillAmount = Value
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

    Public Property PtMobile() As String
        Get
            Return Me._PtMobile
        End Get
        Set(ByVal value As String)
            Me._PtMobile = value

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

    Public Property PatientTitle() As String
        Get
            Return Me._PatientTitle
        End Get
        Set(ByVal Value As String)
            Me._PatientTitle = Value
        End Set
    End Property


    Public Property SlNo() As String
        Get
            Return Me._SlNo
        End Get
        Set(ByVal Value As String)
            Me._SlNo = Value
        End Set
    End Property

    Public Property ProSlNo() As String
        Get
            Return Me._ProSlNo
        End Get
        Set(ByVal Value As String)
            Me._ProSlNo = Value
        End Set
    End Property
    ''' <summary>
    ''' Negative values are accepted as given, since no setter here checks sign or range.
    ''' </summary>
    Public Property GrossAmount() As Decimal
        Get
            Return Me._GrossAmount
        End Get
        Set(ByVal Value As Decimal)
            Me._GrossAmount = Value
        End Set
    End Property

    Public Property DiscAmount() As Decimal
        Get
            Return Me._DiscAmount
        End Get
        Set(ByVal Value As Decimal)
            Me._DiscAmount = Value
        End Set
    End Property

    Public Property DiscPerc() As Decimal
        Get
            Return Me._DiscPerc
        End Get
        Set(ByVal Value As Decimal)
            Me._DiscPerc = Value
        End Set
    End Property

    ''' <summary>
    ''' Reading this returns only what was assigned; it does not subtract DiscAmount or TotDeduct
    ''' from GrossAmount.
    ''' </summary>
    Public Property NetAmount() As Decimal
        Get
            Return Me._NetAmount
        End Get
        Set(ByVal Value As Decimal)
            Me._NetAmount = Value
        End Set
    End Property

    Public Property Refund() As Decimal
        Get
            Return Me._Refund
        End Get
        Set(ByVal Value As Decimal)
            Me._Refund = Value
        End Set
    End Property

    Public Property Advance() As Decimal
        Get
            Return Me._Advance
        End Get
        Set(ByVal Value As Decimal)
            Me._Advance = Value
        End Set
    End Property

    Public Property Round() As Decimal
        Get
            Return Me._Round
        End Get
        Set(ByVal Value As Decimal)
            Me._Round = Value
        End Set
    End Property

    Public Property TotDeduct() As Decimal
        Get
            Return Me._TotDeduct
        End Get
        Set(ByVal Value As Decimal)
            Me._TotDeduct = Value
        End Set
    End Property

    Public Property coPayment() As Decimal
        Get
            Return Me._coPayment
        End Get
        Set(ByVal value As Decimal)
            Me._coPayment = value
        End Set
    End Property

    Public Property actualRate() As Decimal
        Get
            Return Me._actualRate
        End Get
        Set(ByVal value As Decimal)
            Me._actualRate = value
        End Set
    End Property

    ''' <summary>
    ''' Zero or negative quantities are stored without complaint.
    ''' </summary>
    Public Property quantity() As Decimal
        Get
            Return Me._quantity
        End Get
        Set(ByVal value As Decimal)
            Me._quantity = value
        End Set
    End Property

    Public Property hospitalRate() As Decimal
        Get
            Return Me._hospitalRate
        End Get
        Set(ByVal value As Decimal)
            Me._hospitalRate = value
        End Set
    End Property

    Public Property procedureCode() As String
        Get
            Return Me._procedureCode
        End Get
        Set(ByVal value As String)
            Me._procedureCode = value
        End Set
    End Property

    Public Property oldProcedureCode() As String
        Get
            Return Me._oldProcedureCode
        End Get
        Set(ByVal value As String)
            Me._oldProcedureCode = value
        End Set
    End Property

    Public Property billserialcnt() As Integer
        Get
            Return Me._billserialcnt
        End Get
        Set(ByVal value As Integer)
            Me._billserialcnt = value
        End Set
    End Property

    ''' <summary>
    ''' Returns Date.MinValue when never set, so expiry checks that compare with today treat an
    ''' unset date as long past.
    ''' </summary>
    Public Property expiryDate() As Date
        Get
            Return Me._expiryDate
        End Get
        Set(ByVal value As Date)
            Me._expiryDate = value
        End Set
    End Property

    Public Property CashType() As Integer
        Get
            Return Me._CashType
        End Get
        Set(ByVal value As Integer)
            Me._CashType = value
        End Set
    End Property

    ''' <summary>
    ''' Goes with _DiscountAthority only; DiscountAuthorty lower down reads a different field.
    ''' </summary>
    Public Property DiscountAthority() As String
        Get
            Return Me._DiscountAthority
        End Get
        Set(ByVal value As String)
            Me._DiscountAthority = value
        End Set
    End Property

    Public Property FinYr() As String
        Get
            Return Me._FinYr
        End Get
        Set(ByVal Value As String)
            Me._FinYr = Value
        End Set
    End Property

    Public Property ChequeNo() As String
        Get
            Return Me._ChequeNo
        End Get
        Set(ByVal Value As String)
            Me._ChequeNo = Value
        End Set
    End Property

    Public Property ChequeDate() As Date
        Get
            Return Me._ChequeDate
        End Get
        Set(ByVal value As Date)
            Me._ChequeDate = value
        End Set
    End Property

    Public Property CollectedAmt() As Decimal
        Get
            Return Me._CollectedAmt
        End Get
        Set(ByVal Value As Decimal)
            Me._CollectedAmt = Value
        End Set
    End Property

    Public Property BalanceCashReturn() As Decimal
        Get
            Return Me._BalanceCashReturn
        End Get
        Set(ByVal Value As Decimal)
            Me._BalanceCashReturn = Value
        End Set
    End Property

    ''' <summary>
    ''' One of three tender amounts whose sum is never checked against TotBillAmount or CollectedAmt
    ''' by this class.
    ''' </summary>
    Public Property bmc_cash() As Decimal
        Get
            Return Me._bmc_cash
        End Get
        Set(ByVal value As Decimal)
            Me._bmc_cash = value
        End Set
    End Property

    Public Property bmc_cheque() As Decimal
        Get
            Return Me._bmc_cheque
        End Get
        Set(ByVal value As Decimal)
            Me._bmc_cheque = value
        End Set
    End Property

    Public Property bmc_card() As Decimal
        Get
            Return Me._bmc_card
        End Get
        Set(ByVal value As Decimal)
            Me._bmc_card = value
        End Set
    End Property

    Public Property ModuleId() As String
        Get
            Return Me._ModuleId
        End Get
        Set(ByVal Value As String)
            Me._ModuleId = Value
        End Set
    End Property

    Public Property pkCode() As String
        Get
            Return Me._pkCode
        End Get
        Set(ByVal Value As String)
            Me._pkCode = Value
        End Set
    End Property

    Public Property pkc_status() As String
        Get
            Return Me._pkc_status
        End Get
        Set(ByVal value As String)
            Me._pkc_status = value
        End Set
    End Property

    Public Property bmc_scoll() As String
        Get
            Return Me._bmc_scoll
        End Get
        Set(ByVal Value As String)
            Me._bmc_scoll = Value
        End Set
    End Property

    Public Property bmc_Machine() As String
        Get
            Return Me._bmc_Machine
        End Get
        Set(ByVal value As String)
            Me._bmc_Machine = value
        End Set
    End Property

    Public Property bmc_OsUser() As String
        Get
            Return Me._bmc_OsUser
        End Get
        Set(ByVal value As String)
            Me._bmc_OsUser = value
        End Set
    End Property

    Public Property bmc_Module() As String
        Get
            Return Me._bmc_Module
        End Get
        Set(ByVal value As String)
            Me._bmc_Module = value
        End Set
    End Property

    Public Property bmc_InHouse() As String
        Get
            Return Me._bmc_InHouse
        End Get
        Set(ByVal value As String)
            Me._bmc_InHouse = value
        End Set
    End Property

    Public Property sc_applicable() As String
        Get
            Return Me._sc_applicable
        End Get
        Set(ByVal value As String)
            Me._sc_applicable = value
        End Set
    End Property

    Public Property prRemark() As String
        Get
            Return Me._prRemark
        End Get
        Set(ByVal value As String)
            Me._prRemark = value
        End Set
    End Property


    Public Property csessionId() As String
        Get
            Return Me._csessionId
        End Get
        Set(ByVal value As String)
            Me._csessionId = value
        End Set
    End Property

    Public Property BedNo() As String
        Get
            Return Me._BedNo
        End Get
        Set(ByVal Value As String)
            Me._BedNo = Value
        End Set
    End Property

    Public Property DoctorCode() As String
        Get
            Return Me._DoctorCode
        End Get
        Set(ByVal Value As String)
            Me._DoctorCode = Value
        End Set
    End Property

    Public Property LabCode() As String
        Get
            Return Me._LabCode
        End Get
        Set(ByVal Value As String)
            Me._LabCode = Value
        End Set
    End Property

    Public Property OuCode() As String
        Get
            Return Me._OuCode
        End Get
        Set(ByVal Value As String)
            Me._OuCode = Value
        End Set
    End Property

    Public Property Proc_Slno() As String
        Get
            Return Me._Proc_Slno
        End Get
        Set(ByVal Value As String)
            Me._Proc_Slno = Value
        End Set
    End Property

    Public Property package() As String
        Get
            Return Me._package
        End Get
        Set(ByVal Value As String)
            Me._package = Value
        End Set
    End Property

    Public Property scheme() As String
        Get
            Return Me._scheme
        End Get
        Set(ByVal Value As String)
            Me._scheme = Value
        End Set
    End Property

    Public Property OutletCode() As String
        Get
            Return Me._OutletCode
        End Get
        Set(ByVal value As String)
            Me._OutletCode = value
        End Set
    End Property

    Public Property CounterCode() As String
        Get
            Return Me._CounterCode
        End Get
        Set(ByVal value As String)
            Me._CounterCode = value
        End Set
    End Property

    Public Property CustomerCode() As String
        Get
            Return Me._CustomerCode
        End Get
        Set(ByVal value As String)
            Me._CustomerCode = value
        End Set
    End Property

    Public Property remarks() As String
        Get
            Return Me._remarks
        End Get
        Set(ByVal value As String)
            Me._remarks = value
        End Set
    End Property

    '' Added on 07/12/2007
    Public Property Cn_Code() As String
        Get
            Return Me._Cn_Code
        End Get
        Set(ByVal Value As String)
            Me._Cn_Code = Value
        End Set
    End Property

    Public Property billType() As String
        Get
            Return Me._billType
        End Get
        Set(ByVal value As String)
            Me._billType = value
        End Set
    End Property

    Public Property billMode() As String
        Get
            Return Me._billMode
        End Get
        Set(ByVal value As String)
            Me._billMode = value
        End Set
    End Property

    Public Property sa_Code() As String
        Get
            Return Me._sa_Code
        End Get
        Set(ByVal value As String)
            Me._sa_Code = value
        End Set
    End Property

    Public Property bmcPatient() As String
        Get
            Return Me._bmcPatient
        End Get
        Set(ByVal Value As String)
            Me._bmcPatient = Value
        End Set
    End Property

    Public Property bmcDocode() As String
        Get
            Return Me._bmcDocode
        End Get
        Set(ByVal Value As String)
            Me._bmcDocode = Value
        End Set
    End Property

    Public Property rccode() As String
        Get
            Return Me._rccode
        End Get
        Set(ByVal Value As String)
            Me._rccode = Value
        End Set
    End Property

    Public Property roundedAmt() As Decimal
        Get
            Return Me._roundedAmt
        End Get
        Set(ByVal Value As Decimal)
            Me._roundedAmt = Value
        End Set
    End Property

    Public Property ptPayable() As Decimal
        Get
            Return Me._ptPayable
        End Get
        Set(ByVal Value As Decimal)
            Me._ptPayable = Value
        End Set
    End Property

    Public Property bmcCah() As Decimal
        Get
            Return Me._bmcCah
        End Get
        Set(ByVal Value As Decimal)
            Me._bmcCah = Value
        End Set
    End Property

    Public Property bmcCredit() As Decimal
        Get
            Return Me._bmcCredit
        End Get
        Set(ByVal Value As Decimal)
            Me._bmcCredit = Value
        End Set
    End Property


    Public Property bmcName() As String
        Get
            Return Me._bmcName
        End Get
        Set(ByVal Value As String)
            Me._bmcName = Value
        End Set
    End Property

    Public Property bmcCardNo() As String
        Get
            Return Me._bmcCardNo
        End Get
        Set(ByVal Value As String)
            Me._bmcCardNo = Value
        End Set
    End Property

    ''' <summary>
    ''' Independent of ChequeDate; code that fills one and reads the other will get Date.MinValue.
    ''' </summary>
    Public Property bmcCheckDate() As Date
        Get
            Return Me._bmcCheckDate
        End Get
        Set(ByVal Value As Date)
            Me._bmcCheckDate = Value
        End Set
    End Property

    Public Property bmcCheckNo() As String
        Get
            Return Me._bmcCheckNo
        End Get
        Set(ByVal value As String)
            Me._bmcCheckNo = value
        End Set
    End Property

    Public Property bmcAccountNo() As String
        Get
            Return Me._bmcAccountNo
        End Get
        Set(ByVal value As String)
            Me._bmcAccountNo = value
        End Set
    End Property

    Public Property bmcCardName() As String
        Get
            Return Me._bmcCardName
        End Get
        Set(ByVal value As String)
            Me._bmcCardName = value
        End Set
    End Property

    Public Property lastsbDate() As Date
        Get
            Return Me._lastsbDate
        End Get
        Set(ByVal Value As Date)
            Me._lastsbDate = Value
        End Set
    End Property

    Public Property actual() As Decimal
        Get
            Return Me._actual
        End Get
        Set(ByVal Value As Decimal)
            Me._actual = Value
        End Set
    End Property

    Public Property deduct() As Decimal
        Get
            Return Me._deduct
        End Get
        Set(ByVal Value As Decimal)
            Me._deduct = Value
        End Set
    End Property

    Public Property deductperc() As Decimal
        Get
            Return Me._deductperc
        End Get
        Set(ByVal Value As Decimal)
            Me._deductperc = Value
        End Set
    End Property

    Public Property copaymentperc() As Decimal
        Get
            Return Me._copaymentperc
        End Get
        Set(ByVal Value As Decimal)
            Me._copaymentperc = Value
        End Set
    End Property


    ''' <summary>
    ''' Setting this to True does not reset IsSaved or IsRemoved; each flag is tracked on its own.
    ''' </summary>
    Public Property IsEdited() As Boolean
        Get
            Return Me._IsEdited
        End Get
        Set(ByVal Value As Boolean)
            Me._IsEdited = Value
        End Set
    End Property

    Public Property IsRemoved() As Boolean
        Get
            Return Me._IsRemoved
        End Get
        Set(ByVal Value As Boolean)
            Me._IsRemoved = Value
        End Set
    End Property

    Public Property IsSaved() As Boolean
        Get
            Return Me._IsSaved
        End Get
        Set(ByVal Value As Boolean)
            Me._IsSaved = Value
        End Set
    End Property


    Public Property Insured() As String
        Get
            Return Me._Insured
        End Get
        Set(ByVal Value As String)
            Me._Insured = Value
        End Set
    End Property

    Public Property Pk() As String
        Get
            Return Me._Pk
        End Get
        Set(ByVal value As String)
            Me._Pk = value
        End Set
    End Property

    Public Property promastslNo() As String
        Get
            Return Me._promastslNo
        End Get
        Set(ByVal value As String)
            Me._promastslNo = value
        End Set
    End Property


    ''' <summary>
    ''' Reads and writes _DiscountAuthorty, not _DiscountAthority, so values set through
    ''' DiscountAthority are not visible here.
    ''' </summary>
    Public Property DiscountAuthorty() As String
        Get
            Return Me._DiscountAuthorty
        End Get
        Set(ByVal Value As String)
            Me._DiscountAuthorty = Value
        End Set
    End Property


    Public Property DiscountCategory() As String
        Get
            Return Me._DiscountCategory
        End Get
        Set(ByVal Value As String)
            Me._DiscountCategory = Value
        End Set
    End Property

    Public Property BMCCNT() As String
        Get
            Return Me._BMCCNT
        End Get
        Set(ByVal Value As String)
            Me._BMCCNT = Value
        End Set
    End Property

    Public Property BDN_REFUNDAMT() As String
        Get
            Return Me._BDN_REFUNDAMT
        End Get
        Set(ByVal Value As String)
            Me._BDN_REFUNDAMT = Value
        End Set
    End Property

    Public Property BDN_REFUND() As String
        Get
            Return Me._BDN_REFUND
        End Get
        Set(ByVal Value As String)
            Me._BDN_REFUND = Value
        End Set
    End Property

    Public Property pickupby() As String
        Get
            Return Me._pickupby
        End Get
        Set(ByVal Value As String)
            Me._pickupby = Value
        End Set
    End Property

    Public Property approvalreqd() As String
        Get
            Return Me._approvalreqd
        End Get
        Set(ByVal Value As String)
            Me._approvalreqd = Value
        End Set
    End Property

    Public Property insslno() As String
        Get
            Return Me._insslno
        End Get
        Set(ByVal Value As String)
            Me._insslno = Value
        End Set
    End Property

    ''' <summary>
    ''' Takes a single character, and a new instance returns Chr(0) until this is set.
    ''' </summary>
    Public Property MLC() As Char
        Get
            Return Me._MLC
        End Get
        Set(ByVal Value As Char)
            Me._MLC = Value
        End Set
    End Property


    Public Property finalptpayable() As String
        Get
            Return Me._finalptpayable
        End Get
        Set(ByVal Value As String)
            Me._finalptpayable = Value
        End Set
    End Property


    Public Property bank() As String
        Get
            Return Me._bank
        End Get
        Set(ByVal Value As String)
            Me._bank = Value
        End Set
    End Property

    ''' <summary>
    ''' Shares nothing with bmc_cheque; the two cheque amounts can hold different values at once.
    ''' </summary>
    Public Property cheque() As Decimal
        Get
            Return Me._cheque
        End Get
        Set(ByVal Value As Decimal)
            Me._cheque = Value
        End Set
    End Property

    ''' <summary>
    ''' Independent of bmc_card, so a card amount set here does not appear there.
    ''' </summary>
    Public Property card() As Decimal
        Get
            Return Me._card
        End Get
        Set(ByVal Value As Decimal)
            Me._card = Value
        End Set
    End Property

    Public Property bmdexpirydate() As Date
        Get
            Return Me._bmdexpirydate
        End Get
        Set(ByVal Value As Date)
            Me._bmdexpirydate = Value
        End Set
    End Property

    Public Property cardexpirydate() As Date
        Get
            Return Me._cardexpirydate
        End Get
        Set(ByVal Value As Date)
            Me._cardexpirydate = Value
        End Set
    End Property

    Public Property pcollectedcash() As Decimal
        Get
            Return Me._pcollectedcash
        End Get
        Set(ByVal Value As Decimal)
            Me._pcollectedcash = Value
        End Set
    End Property

    Public Property ccauthcode() As String
        Get
            Return Me._ccauthcode
        End Get
        Set(ByVal value As String)
            Me._ccauthcode = value
        End Set
    End Property



    Public Property bmc_cancel() As String
        Get
            Return Me._bmc_cancel
        End Get
        Set(ByVal Value As String)
            Me._bmc_cancel = Value
        End Set
    End Property

    Public Property bmc_canceluser() As String
        Get
            Return Me._bmc_canceluser
        End Get
        Set(ByVal Value As String)
            Me._bmc_canceluser = Value
        End Set
    End Property

    ''' <summary>
    ''' Starts as Date.MinValue, and setting it does not touch collectedusercode or
    ''' collectedcountercode.
    ''' </summary>
    Public Property collectiondate() As Date
        Get
            Return Me._collectiondate
        End Get
        Set(ByVal Value As Date)
            Me._collectiondate = Value
        End Set
    End Property

    Public Property collectedusercode() As String
        Get
            Return Me._collectedusercode
        End Get
        Set(ByVal Value As String)
            Me._collectedusercode = Value
        End Set
    End Property

    Public Property collectedcountercode() As String
        Get
            Return Me._collectedcountercode
        End Get
        Set(ByVal Value As String)
            Me._collectedcountercode = Value
        End Set
    End Property

    Public Property copaybasedon() As String
        Get
            Return Me._copaybasedon
        End Get
        Set(ByVal value As String)
            Me._copaybasedon = value
        End Set
    End Property

    Public Property OPC_SLNO() As String
        Get
            Return Me._OPC_SLNO
        End Get
        Set(ByVal Value As String)
            Me._OPC_SLNO = Value
        End Set
    End Property

    Public Property BDC_VSCSLNOUNIQ() As String
        Get
            Return Me._BDC_VSCSLNOUNIQ
        End Get
        Set(ByVal Value As String)
            Me._BDC_VSCSLNOUNIQ = Value
        End Set
    End Property
    Public Property vscslno() As String
      Get
        Return Me._vscslno
      End Get
      Set(ByVal Value As String)
        Me._vscslno = Value
      End Set
    End Property
    Public Property PicupDate() As Date
        Get
            Return Me._PicupDate
        End Get
        Set(ByVal Value As Date)
            Me._PicupDate = Value
        End Set
    End Property
    Public Property pkShDate() As Date
        Get
            Return Me._pkShDate
        End Get
        Set(ByVal Value As Date)
            Me._pkShDate = Value
        End Set
    End Property

    Public Property cuuentdiscountamt() As Decimal
        Get
            Return Me._cuuentdiscountamt
        End Get
        Set(ByVal Value As Decimal)
            Me._cuuentdiscountamt = Value
        End Set
    End Property

    Public Property prevdiscountamt() As Decimal
        Get
            Return Me._prevdiscountamt
        End Get
        Set(ByVal Value As Decimal)
            Me._prevdiscountamt = Value
        End Set
    End Property
    Public Property discPatient() As String
        Get
            Return Me._discPatient
        End Get
        Set(ByVal Value As String)
            Me._discPatient = Value
        End Set
    End Property
    Public Property approvalCode() As String
        Get
            Return Me._approvalCode
        End Get
        Set(ByVal Value As String)
            Me._approvalCode = Value
        End Set
    End Property
    Public Property blcode() As String
        Get
            Return Me._blcode
        End Get
        Set(ByVal value As String)
            Me._blcode = value
        End Set
    End Property

    ''' <summary>
    ''' A plain store; nothing raises an error or caps Credit when an amount above this limit is
    ''' assigned.
    ''' </summary>
    Public Property creditLimitAmount() As Decimal
        Get
            Return Me._creditLimitAmount
        End Get
        Set(ByVal Value As Decimal)
            Me._creditLimitAmount = Value
        End Set
    End Property
    Public Property DetailsType() As String
        Get
            Return Me._DetailsType
        End Get
        Set(ByVal Value As String)
            Me._DetailsType = Value
        End Set
    End Property
    ''' <summary>
    ''' Starts as "" because its field has an initializer, unlike properties such as toothNo whose
    ''' field starts as Nothing.
    ''' </summary>
    Public Property Bmc_Banktranstype() As String
        Get
            Return Me._Bmc_Banktranstype
        End Get
        Set(ByVal Value As String)
            Me._Bmc_Banktranstype = Value
        End Set
    End Property
    Public Property Sw_Code() As String
        Get
            Return Me._Sw_Code
        End Get
        Set(ByVal Value As String)
            Me._Sw_Code = Value
        End Set
    End Property
    Public Property Bp_Code() As String
        Get
            Return Me._Bp_Code
        End Get
        Set(ByVal Value As String)
            Me._Bp_Code = Value
        End Set
    End Property
    Public Property Bkc_Code() As String
        Get
            Return Me._Bkc_Code
        End Get
        Set(ByVal Value As String)
            Me._Bkc_Code = Value
        End Set
    End Property
    Public Property BMC_SWBKCODE() As String
        Get
            Return Me._BMC_SWBKCODE
        End Get
        Set(ByVal Value As String)
            Me._BMC_SWBKCODE = Value
        End Set
    End Property
    Public Property Bmc_Cardappno() As String
        Get
            Return Me._Bmc_Cardappno
        End Get
        Set(ByVal Value As String)
            Me._Bmc_Cardappno = Value
        End Set
    End Property
    Public Property toothNo() As String
        Get
            Return Me._toothNo
        End Get
        Set(ByVal Value As String)
            Me._toothNo = Value
        End Set
    End Property
    Public Property prDoCode() As String
        Get
            Return Me._prDoCode
        End Get
        Set(ByVal Value As String)
            Me._prDoCode = Value
        End Set
    End Property
    Public Property refHospitalCode() As String
        Get
            Return Me._refHospitalCode
        End Get
        Set(ByVal Value As String)
            Me._refHospitalCode = Value
        End Set
    End Property
    Public Property Ar_Slno() As String
        Get
            Return Me._Ar_Slno
        End Get
        Set(ByVal Value As String)
            Me._Ar_Slno = Value
        End Set
    End Property
    Public Property Oac_Amount() As String
        Get
            Return Me._Oac_Amount
        End Get
        Set(ByVal Value As String)
            Me._Oac_Amount = Value
        End Set
    End Property
    Public Property Bmc_Staffcredit() As String
        Get
            Return Me._Bmc_Staffcredit
        End Get
        Set(ByVal Value As String)
            Me._Bmc_Staffcredit = Value
        End Set
    End Property
    Public Property Bmc_EmpCode() As String
        Get
            Return Me._Bmc_EmpCode
        End Get
        Set(ByVal Value As String)
            Me._Bmc_EmpCode = Value
        End Set
    End Property

    ''' <summary>
    ''' A plain Boolean holder; setting it to True triggers nothing here.
    ''' </summary>
    Public Property IsCloseRequest() As Boolean
        Get
            Return Me._IsCloseRequest
        End Get
        Set(ByVal Value As Boolean)
            Me._IsCloseRequest = Value
        End Set
    End Property
    ''''billing master tax
    Public Property BMN_TOTTAX() As Decimal
        Get
            Return Me._BMN_TOTTAX
        End Get
        Set(ByVal Value As Decimal)
            Me._BMN_TOTTAX = Value
        End Set
    End Property
    Public Property BMN_TAXSPLIT1() As Decimal
        Get
            Return Me._BMN_TAXSPLIT1
        End Get
        Set(ByVal Value As Decimal)
            Me._BMN_TAXSPLIT1 = Value
        End Set
    End Property
    Public Property BMN_TAXSPLIT2() As Decimal
        Get
            Return Me._BMN_TAXSPLIT2
        End Get
        Set(ByVal Value As Decimal)
            Me._BMN_TAXSPLIT2 = Value
        End Set
    End Property
    Public Property BMN_TOTTAXCH() As Decimal
        Get
            Return Me._BMN_TOTTAXCH
        End Get
        Set(ByVal Value As Decimal)
            Me._BMN_TOTTAXCH = Value
        End Set
    End Property
    Public Property BMN_TAXSPLIT1CH() As Decimal
        Get
            Return Me._BMN_TAXSPLIT1CH
        End Get
        Set(ByVal Value As Decimal)
            Me._BMN_TAXSPLIT1CH = Value
        End Set
    End Property
    Public Property BMN_TAXSPLIT2CH() As Decimal
        Get
            Return Me._BMN_TAXSPLIT2CH
        End Get
        Set(ByVal Value As Decimal)
            Me._BMN_TAXSPLIT2CH = Value
        End Set
    End Property
    Public Property BMN_TOTTAXCR() As Decimal
        Get
            Return Me._BMN_TOTTAXCR
        End Get
        Set(ByVal Value As Decimal)
            Me._BMN_TOTTAXCR = Value
        End Set
    End Property
    Public Property BMN_TAXSPLIT1CR() As Decimal
        Get
            Return Me._BMN_TAXSPLIT1CR
        End Get
        Set(ByVal Value As Decimal)
            Me._BMN_TAXSPLIT1CR = Value
        End Set
    End Property
    Public Property BMN_TAXSPLIT2CR() As Decimal
        Get
            Return Me._BMN_TAXSPLIT2CR
        End Get
        Set(ByVal Value As Decimal)
            Me._BMN_TAXSPLIT2CR = Value
        End Set
    End Property
    ''' <summary>
    ''' Returns "" on a new instance, so a test for Nothing alone will not catch the unset case.
    ''' </summary>
    Public Property BMC_TAXONNET() As String
        Get
            Return Me._BMC_TAXONNET
        End Get
        Set(ByVal value As String)
            Me._BMC_TAXONNET = value
        End Set
    End Property
    ''''billing master tax
    '''billing detail tax
    Public Property BDC_TAXCODE() As String
        Get
            Return Me._BDC_TAXCODE
        End Get
        Set(ByVal Value As String)
            Me._BDC_TAXCODE = Value
        End Set
    End Property
    Public Property BDN_TAXPER() As Decimal
        Get
            Return Me._BDN_TAXPER
        End Get
        Set(ByVal Value As Decimal)
            Me._BDN_TAXPER = Value
        End Set
    End Property
    Public Property BDN_TAXSPLITPER() As Decimal
        Get
            Return Me._BDN_TAXSPLITPER
        End Get
        Set(ByVal Value As Decimal)
            Me._BDN_TAXSPLITPER = Value
        End Set
    End Property

    ''' <summary>
    ''' Detail tax total is stored as given and is not rolled into BMN_TOTTAX.
    ''' </summary>
    Public Property BDN_TOTTAX() As Decimal
        Get
            Return Me._BDN_TOTTAX
        End Get
        Set(ByVal Value As Decimal)
            Me._BDN_TOTTAX = Value
        End Set
    End Property
    Public Property BDN_TAXSPLIT1() As Decimal
        Get
            Return Me._BDN_TAXSPLIT1
        End Get
        Set(ByVal Value As Decimal)
            Me._BDN_TAXSPLIT1 = Value
        End Set
    End Property
    Public Property BDN_TAXSPLIT2() As Decimal
        Get
            Return Me._BDN_TAXSPLIT2
        End Get
        Set(ByVal Value As Decimal)
            Me._BDN_TAXSPLIT2 = Value
        End Set
    End Property
    Public Property BDN_TOTTAXCH() As Decimal
        Get
            Return Me._BDN_TOTTAXCH
        End Get
        Set(ByVal Value As Decimal)
            Me._BDN_TOTTAXCH = Value
        End Set
    End Property
    Public Property BDN_TAXSPLIT1CH() As Decimal
        Get
            Return Me._BDN_TAXSPLIT1CH
        End Get
        Set(ByVal Value As Decimal)
            Me._BDN_TAXSPLIT1CH = Value
        End Set
    End Property
    Public Property BDN_TAXSPLIT2CH() As Decimal
        Get
            Return Me._BDN_TAXSPLIT2CH
        End Get
        Set(ByVal Value As Decimal)
            Me._BDN_TAXSPLIT2CH = Value
        End Set
    End Property
    Public Property BDN_TOTTAXCR() As Decimal
        Get
            Return Me._BDN_TOTTAXCR
        End Get
        Set(ByVal Value As Decimal)
            Me._BDN_TOTTAXCR = Value
        End Set
    End Property
    
    Public Property BDN_TAXSPLIT1CR() As Decimal
        Get
            Return Me._BDN_TAXSPLIT1CR
        End Get
        Set(ByVal Value As Decimal)
            Me._BDN_TAXSPLIT1CR = Value
        End Set
    End Property
    
    Public Property BDN_TAXSPLIT2CR() As Decimal
        Get
            Return Me._BDN_TAXSPLIT2CR
        End Get
        Set(ByVal Value As Decimal)
            Me._BDN_TAXSPLIT2CR = Value
        End Set
    End Property


    ''''billing detail tax
    Public Property BDC_PRODESC() As String
        Get
            Return Me._BDC_PRODESC
        End Get
        Set(ByVal value As String)
            Me._BDC_PRODESC = value
        End Set
    End Property
    Public Property BDC_INSTRUCTIONS() As String
        Get
            Return Me._BDC_INSTRUCTIONS
        End Get
        Set(ByVal value As String)
            Me._BDC_INSTRUCTIONS = value
        End Set
    End Property
    Public Property BDC_PEREMARKS() As String
        Get
            Return Me._BDC_PEREMARKS
        End Get
        Set(ByVal value As String)
            Me._BDC_PEREMARKS = value
        End Set
    End Property
    Public Property BDC_SCHEMEDESC() As String
        Get
            Return Me._BDC_SCHEMEDESC
        End Get
        Set(ByVal value As String)
            Me._BDC_SCHEMEDESC = value
        End Set
    End Property

    Public Property AllowZeroRate() As String
        Get
            Return Me._AllowZeroRate
        End Get
        Set(ByVal value As String)
            Me._AllowZeroRate = value
        End Set
    End Property

    ''' <summary>
    ''' The getter names the field without Me, which reaches the same private field as
    ''' Me._billpkc_status.
    ''' </summary>
    Public Property billpkc_status() As String
        Get
            Return _billpkc_status
        End Get
        Set(ByVal Value As String)
            Me._billpkc_status = Value
        End Set
    End Property

    ''' <summary>
    ''' The getter and setter pass the single Char straight through, just as MLC does.
    ''' </summary>
    Public Property RFC_CANCEL() As Char
        Get
            Return _RFC_CANCEL
        End Get
        Set(ByVal Value As Char)
            Me._RFC_CANCEL = Value
        End Set
    End Property

    Public Property RFC_APC_REASON() As String
        Get
            Return _RFC_APC_REASON
        End Get
        Set(ByVal Value As String)
            Me._RFC_APC_REASON = Value
        End Set
    End Property

    Public Property RRC_SLNO() As String
        Get
            Return _RRC_SLNO
        End Get
        Set(ByVal Value As String)
            Me._RRC_SLNO = Value
        End Set
    End Property

    Public Property PT_NO() As String
        Get
            Return _PT_NO
        End Get
        Set(ByVal Value As String)
            Me._PT_NO = Value
        End Set
    End Property
    Public Property REFUNDCANCELUSERCODE() As String
        Get
            Return _REFUNDCANCELUSERCODE
        End Get
        Set(ByVal Value As String)
            Me._REFUNDCANCELUSERCODE = Value
        End Set
    End Property
    Public Property BmnSlno() As String
        Get
            Return _BmnSlno
        End Get
        Set(ByVal Value As String)
            Me._BmnSlno = Value
        End Set
    End Property
    Public Property ComplementCode() As String
        Get
            Return _ComplementCode
        End Get
        Set(ByVal Value As String)
            Me._ComplementCode = Value
        End Set
    End Property
    ''' <summary>
    ''' The setter assigns the field without Me, which has the same effect as the Me. form used by
    ''' earlier properties.
    ''' </summary>
    Public Property Donor() As String
        Get
            Return _Donor
        End Get
        Set(ByVal value As String)
            _Donor = value
        End Set
    End Property
    Public Property Bmc_Frommodule() As String
        Get
            Return _Bmc_Frommodule
        End Get
        Set(ByVal value As String)
            _Bmc_Frommodule = value
        End Set
    End Property

    Public Property Bmn_Totcess() As Decimal
        Get
            Return _Bmn_Totcess
        End Get
        Set(ByVal value As Decimal)
            _Bmn_Totcess = value
        End Set
    End Property

    Public Property Bmn_Totcessch() As Decimal
        Get
            Return _Bmn_Totcessch
        End Get
        Set(ByVal value As Decimal)
            _Bmn_Totcessch = value
        End Set
    End Property

    Public Property Bmn_Totcesscr() As Decimal
        Get
            Return _Bmn_Totcesscr
        End Get
        Set(ByVal value As Decimal)
            _Bmn_Totcesscr = value
        End Set
    End Property

    ''' <summary>
    ''' Stores the cess percentage only; Bdn_Totcess is not recalculated when this changes.
    ''' </summary>
    Public Property Bdn_Cessper() As Decimal
        Get
            Return _Bdn_Cessper
        End Get
        Set(ByVal value As Decimal)
            _Bdn_Cessper = value
        End Set
    End Property

    Public Property Bdn_Totcess() As Decimal
        Get
            Return _Bdn_Totcess
        End Get
        Set(ByVal value As Decimal)
            _Bdn_Totcess = value
        End Set
    End Property

    Public Property Bdn_Totcessch() As Decimal
        Get
            Return _Bdn_Totcessch
        End Get
        Set(ByVal value As Decimal)
            _Bdn_Totcessch = value
        End Set
    End Property

    Public Property Bdn_Totcesscr() As Decimal
        Get
            Return _Bdn_Totcesscr
        End Get
        Set(ByVal value As Decimal)
            _Bdn_Totcesscr = value
        End Set
    End Property

    Public Property Pp_Code() As String
        Get
            Return _Pp_Code
        End Get
        Set(ByVal value As String)
            _Pp_Code = value
        End Set
    End Property
    ''' <summary>
    ''' The setter parameter leaves out ByVal, which VB uses by default, so it behaves like every
    ''' other setter here.
    ''' </summary>
    Public Property Bmc_Email() As String
        Get
            Return _Bmc_Email
        End Get
        Set(value As String)
            _Bmc_Email = value
        End Set
    End Property
    Public Property AccessionNo() As String
        Get
            Return _AccessionNo
        End Get
        Set(value As String)
            _AccessionNo = value
        End Set
    End Property
    Public Property LabToken() As String
        Get
            Return _LabToken
        End Get
        Set(value As String)
            _LabToken = value
        End Set
    End Property
    Public Property BillnoPrefix() As String
        Get
            Return _BillnoPrefix
        End Get
        Set(value As String)
            _BillnoPrefix = value
        End Set
    End Property
    ''' <summary>
    ''' Its backing field is declared after the property, which VB allows, and the field's ""
    ''' initializer still runs when the object is built, so a new instance returns "".
    ''' </summary>
    Public Property bmc_b2bcustomer() As String
        Get
            Return _bmc_b2bcustomer
        End Get
        Set(value As String)
            _bmc_b2bcustomer = value
        End Set
    End Property
    ''' <summary>
    ''' Declared last but still set to "" on construction, like the other initialized strings.
    ''' </summary>
    Private _bmc_b2bcustomer As String = ""
End Class
