''' <summary>
''' Stores a pharmacy bill's values as separate read/write slots on one object: bill header,
''' patient, item stock and price, payment split and tax values all sit side by side. Each property
''' wraps its own private field, and every setter stores its argument unchanged, so nothing here
''' computes, validates, rounds or cross-checks a value. Callers may fill the members in any order
''' and read them back, but they must keep related values consistent themselves, such as a net
''' amount against its gross and discount. Defaults differ by member: many strings start as "",
''' several numeric strings start as "0", and the rest start as Nothing. Decimal and Integer members
''' start at zero, Boolean members at False and Date members at Date.MinValue, while three members
''' are public fields rather than properties.
''' </summary>
Public Class PharmacyDTO
    Inherits DTO
    ''' <summary>
    ''' No initializer, so BillNo reads as Nothing until it is set, unlike the many string fields
    ''' below that start as "". A caller that calls a string method such as Length or Trim on an
    ''' unset BillNo gets a NullReferenceException.
    ''' </summary>
    Private _BillNo As String
    ''' <summary>
    ''' The setter takes Nothing, "" or any text as given, with no trimming or format check, so any
    ''' bill number rules must be enforced before assigning.
    ''' </summary>
    Public Property BillNo() As String
        Get
            Return _BillNo
        End Get
        Set(ByVal value As String)
            _BillNo = value
        End Set
    End Property

    ''' <summary>
    ''' As a Date value type, an unset BillDate holds Date.MinValue, midnight on 1 January 0001, so
    ''' "not yet set" cannot be told apart from that date except by comparing against Date.MinValue.
    ''' </summary>
    Private _BillDate As Date
    Public Property BillDate() As Date
        Get
            Return _BillDate
        End Get
        Set(ByVal value As Date)
            _BillDate = value
        End Set
    End Property

    ''' <summary>
    ''' Starting at "" means reading Doctor before any assignment gives an empty string rather than
    ''' Nothing. An explicit assignment of Nothing still stores Nothing, because the setter does not
    ''' check its argument.
    ''' </summary>
    Private _Doctor As String = ""
    Public Property Doctor() As String
        Get
            Return _Doctor
        End Get
        Set(ByVal value As String)
            _Doctor = value
        End Set
    End Property

    ''' <summary>
    ''' RefDoctor is stored apart from Doctor, and setting one never copies into or clears the
    ''' other.
    ''' </summary>
    Private _RefDoctor As String = ""
    Public Property RefDoctor() As String
        Get
            Return _RefDoctor
        End Get
        Set(ByVal value As String)
            _RefDoctor = value
        End Set
    End Property

    Private _IpNo As String = ""
    Public Property IpNo() As String
        Get
            Return _IpNo
        End Get
        Set(ByVal value As String)
            _IpNo = value
        End Set
    End Property

    ''' <summary>
    ''' PatientNo and PatientName are independent; nothing here looks up or checks a name against a
    ''' number, so a mismatched pair is stored as given.
    ''' </summary>
    Private _PatientNo As String = ""
    Public Property PatientNo() As String
        Get
            Return _PatientNo
        End Get
        Set(ByVal value As String)
            _PatientNo = value
        End Set
    End Property

    Private _PatientName As String = ""
    Public Property PatientName() As String
        Get
            Return _PatientName
        End Get
        Set(ByVal value As String)
            _PatientName = value
        End Set
    End Property

    Private _MH_Code As String = ""
    Public Property MH_Code() As String
        Get
            Return _MH_Code
        End Get
        Set(ByVal value As String)
            _MH_Code = value
        End Set
    End Property

    Private _Ptc_Name As String = ""
    Public Property Ptc_Name() As String
        Get
            Return _Ptc_Name
        End Get
        Set(ByVal value As String)
            _Ptc_Name = value
        End Set
    End Property

    ''' <summary>
    ''' Ptc_Sex is free text with an empty default; no set of allowed values is enforced.
    ''' </summary>
    Private _Ptc_Sex As String = ""
    Public Property Ptc_Sex() As String
        Get
            Return _Ptc_Sex
        End Get
        Set(ByVal value As String)
            _Ptc_Sex = value
        End Set
    End Property

    ''' <summary>
    ''' The four age members (Ptn_DayAge, Ptn_Age, Ptn_MonthAge, Ptn_YearAge) are separate strings,
    ''' none derived from another. For example, setting Ptn_YearAge to "5" leaves Ptn_MonthAge and
    ''' Ptn_DayAge at "" and Ptn_Age unchanged.
    ''' </summary>
    Private _Ptn_DayAge As String = ""
    Public Property Ptn_DayAge() As String
        Get
            Return _Ptn_DayAge
        End Get
        Set(ByVal value As String)
            _Ptn_DayAge = value
        End Set
    End Property

    ''' <summary>
    ''' Ptn_Age is a string like the other age parts, so numeric comparison needs a conversion
    ''' first, and the empty default fails to parse with Integer.Parse.
    ''' </summary>
    Private _Ptn_Age As String = ""
    Public Property Ptn_Age() As String
        Get
            Return _Ptn_Age
        End Get
        Set(ByVal value As String)
            _Ptn_Age = value
        End Set
    End Property

    Private _Ptn_MonthAge As String = ""
    Public Property Ptn_MonthAge() As String
        Get
            Return _Ptn_MonthAge
        End Get
        Set(ByVal value As String)
            _Ptn_MonthAge = value
        End Set
    End Property

    Private _Ptn_YearAge As String = ""
    Public Property Ptn_YearAge() As String
        Get
            Return _Ptn_YearAge
        End Get
        Set(ByVal value As String)
            _Ptn_YearAge = value
        End Set
    End Property

    ''' <summary>
    ''' TotBillAmount starts at 0D and is not summed from any item member here, so it stays 0 until
    ''' a caller assigns a total.
    ''' </summary>
    Private _TotBillAmount As Decimal
    Public Property TotBillAmount() As Decimal
        Get
            Return _TotBillAmount
        End Get
        Set(ByVal value As Decimal)
            _TotBillAmount = value
        End Set
    End Property

    ''' <summary>
    ''' Four address lines are stored separately with empty defaults; none is joined to or split
    ''' from another.
    ''' </summary>
    Private _PtAddress1 As String = ""
    Public Property PtAddress1() As String
        Get
            Return _PtAddress1
        End Get
        Set(ByVal value As String)
            _PtAddress1 = value
        End Set
    End Property

    Private _PtAddress2 As String = ""
    Public Property PtAddress2() As String
        Get
            Return _PtAddress2
        End Get
        Set(ByVal value As String)
            _PtAddress2 = value
        End Set
    End Property

    Private _PtAddress3 As String = ""
    Public Property PtAddress3() As String
        Get
            Return _PtAddress3
        End Get
        Set(ByVal value As String)
            _PtAddress3 = value
        End Set
    End Property

    Private _PtAddress4 As String = ""
    Public Property PtAddress4() As String
        Get
            Return _PtAddress4
        End Get
        Set(ByVal value As String)
            _PtAddress4 = value
        End Set
    End Property

    Private _PtNationality As String = ""
    Public Property PtNationality() As String
        Get
            Return _PtNationality
        End Get
        Set(ByVal value As String)
            _PtNationality = value
        End Set
    End Property

    ''' <summary>
    ''' PtMobile is a string, so leading zeros and symbols are kept as entered, and no length or
    ''' digit check is applied.
    ''' </summary>
    Private _PtMobile As String = ""
    Public Property PtMobile() As String
        Get
            Return _PtMobile
        End Get
        Set(ByVal value As String)
            _PtMobile = value
        End Set
    End Property

    Private _PatientType As String = ""
    Public Property PatientType() As String
        Get
            Return _PatientType
        End Get
        Set(ByVal value As String)
            _PatientType = value
        End Set
    End Property

    Private _PatientTitle As String = ""
    Public Property PatientTitle() As String
        Get
            Return _PatientTitle
        End Get
        Set(ByVal value As String)
            _PatientTitle = value
        End Set
    End Property

    ''' <summary>
    ''' SlNo, MedSlNo (and Med_Slno, MedmastslNo further down) are separate fields, so setting one
    ''' leaves the others unchanged.
    ''' </summary>
    Private _SlNo As String = ""
    Public Property SlNo() As String
        Get
            Return _SlNo
        End Get
        Set(ByVal value As String)
            _SlNo = value
        End Set
    End Property

    Private _MedSlNo As String = ""
    Public Property MedSlNo() As String
        Get
            Return _MedSlNo
        End Get
        Set(ByVal value As String)
            _MedSlNo = value
        End Set
    End Property

    ''' <summary>
    ''' GrossAmount, DiscAmount, DiscPerc and NetAmount are not linked. For example, GrossAmount 100
    ''' with DiscPerc 10 still leaves DiscAmount 0 and NetAmount 0 until the caller assigns 10 and
    ''' 90 itself.
    ''' </summary>
    Private _GrossAmount As Decimal
    Public Property GrossAmount() As Decimal
        Get
            Return _GrossAmount
        End Get
        Set(ByVal value As Decimal)
            _GrossAmount = value
        End Set
    End Property

    Private _DiscAmount As Decimal
    Public Property DiscAmount() As Decimal
        Get
            Return _DiscAmount
        End Get
        Set(ByVal value As Decimal)
            _DiscAmount = value
        End Set
    End Property

    ''' <summary>
    ''' DiscPerc takes any Decimal, including negatives or values above 100, since the setter
    ''' applies no range check.
    ''' </summary>
    Private _DiscPerc As Decimal
    Public Property DiscPerc() As Decimal
        Get
            Return _DiscPerc
        End Get
        Set(ByVal value As Decimal)
            _DiscPerc = value
        End Set
    End Property

    ''' <summary>
    ''' NetAmount is never recomputed when GrossAmount or DiscAmount changes, so updating one side
    ''' after setting NetAmount leaves a stale net value.
    ''' </summary>
    Private _NetAmount As Decimal
    Public Property NetAmount() As Decimal
        Get
            Return _NetAmount
        End Get
        Set(ByVal value As Decimal)
            _NetAmount = value
        End Set
    End Property

    ''' <summary>
    ''' Refund and Advance start at 0 and are stored independently of NetAmount; any offset against
    ''' the bill total happens outside this class.
    ''' </summary>
    Private _Refund As Decimal
    Public Property Refund() As Decimal
        Get
            Return _Refund
        End Get
        Set(ByVal value As Decimal)
            _Refund = value
        End Set
    End Property

    Private _Advance As Decimal
    Public Property Advance() As Decimal
        Get
            Return _Advance
        End Get
        Set(ByVal value As Decimal)
            _Advance = value
        End Set
    End Property

    ''' <summary>
    ''' Inside this class or a derived class, an unqualified Round names this property, so a call
    ''' meant for Math.Round must be written with Math. in front.
    ''' </summary>
    Private _Round As Decimal
    Public Property Round() As Decimal
        Get
            Return _Round
        End Get
        Set(ByVal value As Decimal)
            _Round = value
        End Set
    End Property

#Region "for billing"
    ''' <summary>
    ''' coPayment is an amount kept apart from copaymentperc further down; neither is computed from
    ''' the other. For example, copaymentperc 20 on a 500 bill still leaves coPayment 0 until 100 is
    ''' assigned.
    ''' </summary>
    Private _coPayment As Decimal
    Public Property coPayment() As Decimal
        Get
            Return _coPayment
        End Get
        Set(ByVal value As Decimal)
            _coPayment = value
        End Set
    End Property
    ''' <summary>
    ''' billserialcnt is an Integer starting at 0 and is not incremented by anything in this class,
    ''' so each caller that needs a count must set it.
    ''' </summary>
    Private _billserialcnt As Integer
    Public Property billserialcnt() As Integer
        Get
            Return _billserialcnt
        End Get
        Set(ByVal value As Integer)
            _billserialcnt = value
        End Set
    End Property
    ''' <summary>
    ''' expiryDate, like the other Date members, reads as Date.MinValue when never set.
    ''' </summary>
    Private _expiryDate As Date
    Public Property expiryDate() As Date
        Get
            Return _expiryDate
        End Get
        Set(ByVal value As Date)
            _expiryDate = value
        End Set
    End Property

    ''' <summary>
    ''' CashType is an Integer kept separately from the public Cash field and the Decimal Credit
    ''' field below; none of them updates another.
    ''' </summary>
    Private _CashType As Integer
    Public Property CashType() As Integer
        Get
            Return _CashType
        End Get
        Set(ByVal value As Integer)
            _CashType = value
        End Set
    End Property

    ''' <summary>
    ''' DiscountAthority and DiscountAuthorty (further down) are two distinct properties with
    ''' distinct storage, so a value written through one name is not visible through the other.
    ''' </summary>
    Private _DiscountAthority As String
    Public Property DiscountAthority() As String
        Get
            Return _DiscountAthority
        End Get
        Set(ByVal value As String)
            _DiscountAthority = value
        End Set
    End Property

    ''' <summary>
    ''' pkCode and Pk further down are separate strings, and both start as Nothing.
    ''' </summary>
    Private _pkCode As String
    Public Property pkCode() As String
        Get
            Return _pkCode
        End Get
        Set(ByVal value As String)
            _pkCode = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' PatientPayable, Cash and Credit are public fields, not properties, so Type.GetProperties
    ''' does not list them. Any code that copies or binds this object member by member through
    ''' property reflection passes over these three.
    ''' </summary>
    Public PatientPayable As Decimal
    ''' <summary>
    ''' Cash is an Integer, so assigning a fractional amount such as 10.6 under implicit conversion
    ''' rounds it to 11, unlike the Decimal Credit beside it.
    ''' </summary>
    Public Cash As Integer
    ''' <summary>
    ''' Credit is independent of PatientPayable and Cash; the three are not checked to add up to any
    ''' bill total.
    ''' </summary>
    Public Credit As Decimal

    Private _ChequeNo As String
    Public Property ChequeNo() As String
        Get
            Return _ChequeNo
        End Get
        Set(ByVal value As String)
            _ChequeNo = value
        End Set
    End Property

    ''' <summary>
    ''' ChequeDate is separate from bmcCheckDate below, and neither is set from the other.
    ''' </summary>
    Private _ChequeDate As Date
    Public Property ChequeDate() As Date
        Get
            Return _ChequeDate
        End Get
        Set(ByVal value As Date)
            _ChequeDate = value
        End Set
    End Property

    ''' <summary>
    ''' CollectedAmt and BalanceCashReturn are not linked to NetAmount. For example, collecting 500
    ''' on a net of 430 leaves BalanceCashReturn 0 until the caller assigns 70.
    ''' </summary>
    Private _CollectedAmt As Decimal
    Public Property CollectedAmt() As Decimal
        Get
            Return _CollectedAmt
        End Get
        Set(ByVal value As Decimal)
            _CollectedAmt = value
        End Set
    End Property
    Private _BalanceCashReturn As Decimal
    Public Property BalanceCashReturn() As Decimal
        Get
            Return _BalanceCashReturn
        End Get
        Set(ByVal value As Decimal)
            _BalanceCashReturn = value
        End Set
    End Property

    Private _ModuleId As String
    Public Property ModuleId() As String
        Get
            Return _ModuleId
        End Get
        Set(ByVal value As String)
            _ModuleId = value
        End Set
    End Property

    Private _BedNo As String
    Public Property BedNo() As String
        Get
            Return _BedNo
        End Get
        Set(ByVal value As String)
            _BedNo = value
        End Set
    End Property

    Private _OuCode As String
    Public Property OuCode() As String
        Get
            Return _OuCode
        End Get
        Set(ByVal value As String)
            _OuCode = value
        End Set
    End Property
    Private _Med_Slno As String
    Public Property Med_Slno() As String
        Get
            Return _Med_Slno
        End Get
        Set(ByVal value As String)
            _Med_Slno = value
        End Set
    End Property

    ''' <summary>
    ''' package starts as "" while scheme beside it starts as Nothing, so empty checks on the two
    ''' need different handling.
    ''' </summary>
    Private _package As String = ""
    Public Property package() As String
        Get
            Return _package
        End Get
        Set(ByVal value As String)
            _package = value
        End Set
    End Property

    Private _scheme As String
    Public Property scheme() As String
        Get
            Return _scheme
        End Get
        Set(ByVal value As String)
            _scheme = value
        End Set
    End Property

    ''' <summary>
    ''' CounterCode defaults to "" and is separate from collectedcountercode further down.
    ''' </summary>
    Private _CounterCode As String = ""
    Public Property CounterCode() As String
        Get
            Return _CounterCode
        End Get
        Set(ByVal value As String)
            _CounterCode = value
        End Set
    End Property

    ''' <summary>
    ''' CustomerCode, remarks, billType, billMode and sa_Code all start as Nothing, with no set of
    ''' allowed values enforced on billType or billMode.
    ''' </summary>
    Private _CustomerCode As String
    Public Property CustomerCode() As String
        Get
            Return _CustomerCode
        End Get
        Set(ByVal value As String)
            _CustomerCode = value
        End Set
    End Property

    Private _remarks As String
    Public Property remarks() As String
        Get
            Return _remarks
        End Get
        Set(ByVal value As String)
            _remarks = value
        End Set
    End Property

    Private _billType As String
    Public Property billType() As String
        Get
            Return _billType
        End Get
        Set(ByVal value As String)
            _billType = value
        End Set
    End Property

    Private _billMode As String
    Public Property billMode() As String
        Get
            Return _billMode
        End Get
        Set(ByVal value As String)
            _billMode = value
        End Set
    End Property

    Private _sa_Code As String
    Public Property sa_Code() As String
        Get
            Return _sa_Code
        End Get
        Set(ByVal value As String)
            _sa_Code = value
        End Set
    End Property

    ''' <summary>
    ''' The bmc-prefixed members are separate strings and amounts with no shared logic; each holds
    ''' only what is assigned to it.
    ''' </summary>
    Private _bmcPatient As String
    Public Property bmcPatient() As String
        Get
            Return _bmcPatient
        End Get
        Set(ByVal value As String)
            _bmcPatient = value
        End Set
    End Property
    Private _bmcDocode As String
    Public Property bmcDocode() As String
        Get
            Return _bmcDocode
        End Get
        Set(ByVal value As String)
            _bmcDocode = value
        End Set
    End Property

    ''' <summary>
    ''' roundedAmt is separate from the Round property above; neither is computed from NetAmount or
    ''' any other amount here.
    ''' </summary>
    Private _roundedAmt As Decimal
    Public Property roundedAmt() As Decimal
        Get
            Return _roundedAmt
        End Get
        Set(ByVal value As Decimal)
            _roundedAmt = value
        End Set
    End Property

    ''' <summary>
    ''' ptPayable (Decimal), the PatientPayable field (Decimal) and finalptpayable (String) are
    ''' three independent members. Assigning one never updates the others, so a caller reading one
    ''' must know which one was filled.
    ''' </summary>
    Private _ptPayable As Decimal
    Public Property ptPayable() As Decimal
        Get
            Return _ptPayable
        End Get
        Set(ByVal value As Decimal)
            _ptPayable = value
        End Set
    End Property

    ''' <summary>
    ''' bmcCah and bmcCredit are Decimals starting at 0 and are not checked to add up to any bill
    ''' amount.
    ''' </summary>
    Private _bmcCah As Decimal
    Public Property bmcCah() As Decimal
        Get
            Return _bmcCah
        End Get
        Set(ByVal value As Decimal)
            _bmcCah = value
        End Set
    End Property

    Private _bmcCredit As Decimal
    Public Property bmcCredit() As Decimal
        Get
            Return _bmcCredit
        End Get
        Set(ByVal value As Decimal)
            _bmcCredit = value
        End Set
    End Property

    Private _bmcName As String
    Public Property bmcName() As String
        Get
            Return _bmcName
        End Get
        Set(ByVal value As String)
            _bmcName = value
        End Set
    End Property

    Private _bmcCardNo As String
    Public Property bmcCardNo() As String
        Get
            Return _bmcCardNo
        End Get
        Set(ByVal value As String)
            _bmcCardNo = value
        End Set
    End Property

    ''' <summary>
    ''' bmcCheckDate reads as Date.MinValue until set, so an unset date and a genuine minimum date
    ''' look the same.
    ''' </summary>
    Private _bmcCheckDate As Date
    Public Property bmcCheckDate() As Date
        Get
            Return _bmcCheckDate
        End Get
        Set(ByVal value As Date)
            _bmcCheckDate = value
        End Set
    End Property

    Private _bmcCheckNo As String
    Public Property bmcCheckNo() As String
        Get
            Return _bmcCheckNo
        End Get
        Set(ByVal value As String)
            _bmcCheckNo = value
        End Set
    End Property

    Private _bmcAccountNo As String
    Public Property bmcAccountNo() As String
        Get
            Return _bmcAccountNo
        End Get
        Set(ByVal value As String)
            _bmcAccountNo = value
        End Set
    End Property

    Private _bmcCardName As String
    Public Property bmcCardName() As String
        Get
            Return _bmcCardName
        End Get
        Set(ByVal value As String)
            _bmcCardName = value
        End Set
    End Property


    ''' <summary>
    ''' lastsbDate is a Date with no initializer and reads as Date.MinValue when unset.
    ''' </summary>
    Private _lastsbDate As Date
    Public Property lastsbDate() As Date
        Get
            Return _lastsbDate
        End Get
        Set(ByVal value As Date)
            _lastsbDate = value
        End Set
    End Property


    Private _DiscountAuthorty As String
    Public Property DiscountAuthorty() As String
        Get
            Return _DiscountAuthorty
        End Get
        Set(ByVal value As String)
            _DiscountAuthorty = value
        End Set
    End Property

    ''' <summary>
    ''' DiscountCategory and CreditAuthorty start as Nothing and accept any text.
    ''' </summary>
    Private _DiscountCategory As String
    Public Property DiscountCategory() As String
        Get
            Return _DiscountCategory
        End Get
        Set(ByVal value As String)
            _DiscountCategory = value
        End Set
    End Property

    Private _CreditAuthorty As String
    Public Property CreditAuthorty() As String
        Get
            Return _CreditAuthorty
        End Get
        Set(ByVal value As String)
            _CreditAuthorty = value
        End Set
    End Property

    ''' <summary>
    ''' deductperc and copaymentperc are plain Decimals with no range check; nothing here applies
    ''' either percentage to an amount.
    ''' </summary>
    Private _deductperc As Decimal
    Public Property deductperc() As Decimal
        Get
            Return _deductperc
        End Get
        Set(ByVal value As Decimal)
            _deductperc = value
        End Set
    End Property

    Private _copaymentperc As Decimal
    Public Property copaymentperc() As Decimal
        Get
            Return _copaymentperc
        End Get
        Set(ByVal value As Decimal)
            _copaymentperc = value
        End Set
    End Property

    ''' <summary>
    ''' IsEdited, IsRemoved and IsSaved default to False and are independent flags. No setter clears
    ''' another, so all three can be True at once, and the caller decides what each combination
    ''' means.
    ''' </summary>
    Private _IsEdited As Boolean
    Public Property IsEdited() As Boolean
        Get
            Return _IsEdited
        End Get
        Set(ByVal value As Boolean)
            _IsEdited = value
        End Set
    End Property

    Private _IsRemoved As Boolean
    Public Property IsRemoved() As Boolean
        Get
            Return _IsRemoved
        End Get
        Set(ByVal value As Boolean)
            _IsRemoved = value
        End Set
    End Property
    Private _IsSaved As Boolean
    Public Property IsSaved() As Boolean
        Get
            Return _IsSaved
        End Get
        Set(ByVal value As Boolean)
            _IsSaved = value
        End Set
    End Property

    ''' <summary>
    ''' Insured is a String rather than a Boolean and starts as Nothing, so tests on it must compare
    ''' text.
    ''' </summary>
    Private _Insured As String
    Public Property Insured() As String
        Get
            Return _Insured
        End Get
        Set(ByVal value As String)
            _Insured = value
        End Set
    End Property

    Private _Pk As String
    Public Property Pk() As String
        Get
            Return _Pk
        End Get
        Set(ByVal value As String)
            _Pk = value
        End Set
    End Property

    Private _MedmastslNo As String
    Public Property MedmastslNo() As String
        Get
            Return _MedmastslNo
        End Get
        Set(ByVal value As String)
            _MedmastslNo = value
        End Set
    End Property

    ''' <summary>
    ''' salesTaxCash, salesTaxCredit, cessCash and cessCredit are separate from the later
    ''' salestaxch, salestaxcr, cessch and cesscr, so values written to one set do not appear in the
    ''' other.
    ''' </summary>
    Private _salesTaxCash As Decimal
    Public Property salesTaxCash() As Decimal
        Get
            Return _salesTaxCash
        End Get
        Set(ByVal value As Decimal)
            _salesTaxCash = value
        End Set
    End Property
    Private _salesTaxCredit As Decimal
    Public Property salesTaxCredit() As Decimal
        Get
            Return _salesTaxCredit
        End Get
        Set(ByVal value As Decimal)
            _salesTaxCredit = value
        End Set
    End Property
    Private _cessCash As Decimal
    Public Property cessCash() As Decimal
        Get
            Return _cessCash
        End Get
        Set(ByVal value As Decimal)
            _cessCash = value
        End Set
    End Property

    Private _cessCredit As Decimal
    Public Property cessCredit() As Decimal
        Get
            Return _cessCredit
        End Get
        Set(ByVal value As Decimal)
            _cessCredit = value
        End Set
    End Property
    ''' <summary>
    ''' loose is a Decimal, so fractional quantities are stored as given. It is independent of
    ''' quantity, strip and breakQty.
    ''' </summary>
    Private _loose As Decimal
    Public Property loose() As Decimal
        Get
            Return _loose
        End Get
        Set(ByVal value As Decimal)
            _loose = value
        End Set
    End Property

    ''' <summary>
    ''' mrp, Actmrp and originalmrp are three separate prices, and none is restored from or compared
    ''' with another here. For example, changing mrp to 45 after originalmrp was set to 50 leaves
    ''' originalmrp at 50.
    ''' </summary>
    Private _mrp As Decimal
    Public Property mrp() As Decimal
        Get
            Return _mrp
        End Get
        Set(ByVal value As Decimal)
            _mrp = value
        End Set
    End Property
    Private _Actmrp As Decimal
    Public Property Actmrp() As Decimal
        Get
            Return _Actmrp
        End Get
        Set(ByVal value As Decimal)
            _Actmrp = value
        End Set
    End Property
    Private _originalmrp As Decimal
    Public Property originalmrp() As Decimal
        Get
            Return _originalmrp
        End Get
        Set(ByVal value As Decimal)
            _originalmrp = value
        End Set
    End Property

    ''' <summary>
    ''' prate and rate are separate Decimals; no margin or relation between them is computed or
    ''' enforced.
    ''' </summary>
    Private _prate As Decimal
    Public Property prate() As Decimal
        Get
            Return _prate
        End Get
        Set(ByVal value As Decimal)
            _prate = value
        End Set
    End Property
    Private _rate As Decimal
    Public Property rate() As Decimal
        Get
            Return _rate
        End Get
        Set(ByVal value As Decimal)
            _rate = value
        End Set
    End Property

    ''' <summary>
    ''' batchNo starts as Nothing and is not checked against batchrqd below, so a batch can be
    ''' missing even when batchrqd holds a value.
    ''' </summary>
    Private _batchNo As String
    Public Property batchNo() As String
        Get
            Return _batchNo
        End Get
        Set(ByVal value As String)
            _batchNo = value
        End Set
    End Property

    Private _medicineCode As String
    Public Property medicineCode() As String
        Get
            Return _medicineCode
        End Get
        Set(ByVal value As String)
            _medicineCode = value
        End Set
    End Property

    ''' <summary>
    ''' centrecode defaults to "", unlike medicineCode above, which starts as Nothing.
    ''' </summary>
    Private _centrecode As String = ""
    Public Property centrecode() As String
        Get
            Return _centrecode
        End Get
        Set(ByVal value As String)
            _centrecode = value
        End Set
    End Property

    ''' <summary>
    ''' quantity is a Decimal, while saleQty, ActReqquantity and ActReqloose below are Strings, so
    ''' combining them needs an explicit conversion.
    ''' </summary>
    Private _quantity As Decimal
    Public Property quantity() As Decimal
        Get
            Return _quantity
        End Get
        Set(ByVal value As Decimal)
            _quantity = value
        End Set
    End Property

    ''' <summary>
    ''' docDT reads as Date.MinValue until set, whereas docType and docno beside it default to "".
    ''' </summary>
    Private _docDT As Date
    Public Property docDT() As Date
        Get
            Return _docDT
        End Get
        Set(ByVal value As Date)
            _docDT = value
        End Set
    End Property

    Private _docType As String = ""
    Public Property docType() As String
        Get
            Return _docType
        End Get
        Set(ByVal value As String)
            _docType = value
        End Set
    End Property

    ''' <summary>
    ''' strip starts at zero, and the 0.0 initializer gives the same value a Decimal field would
    ''' have without it.
    ''' </summary>
    Private _strip As Decimal = 0.0
    Public Property strip() As Decimal
        Get
            Return _strip
        End Get
        Set(ByVal value As Decimal)
            _strip = value
        End Set
    End Property

    Private _sucode As String = ""
    Public Property sucode() As String
        Get
            Return _sucode
        End Get
        Set(ByVal value As String)
            _sucode = value
        End Set
    End Property

    Private _pack As String = ""
    Public Property pack() As String
        Get
            Return _pack
        End Get
        Set(ByVal value As String)
            _pack = value
        End Set
    End Property

    Private _txcode As String = ""
    Public Property txcode() As String
        Get
            Return _txcode
        End Get
        Set(ByVal value As String)
            _txcode = value
        End Set
    End Property

    Private _itcslno As String = ""
    Public Property itcslno() As String
        Get
            Return _itcslno
        End Get
        Set(ByVal value As String)
            _itcslno = value
        End Set
    End Property

    Private _docno As String = ""
    Public Property docno() As String
        Get
            Return _docno
        End Get
        Set(ByVal value As String)
            _docno = value
        End Set
    End Property

    ''' <summary>
    ''' stockable and batchrqd are strings with empty defaults, not Booleans, so callers test them
    ''' by comparing text.
    ''' </summary>
    Private _stockable As String = ""
    Public Property stockable() As String
        Get
            Return _stockable
        End Get
        Set(ByVal value As String)
            _stockable = value
        End Set
    End Property

    Private _batchrqd As String = ""
    Public Property batchrqd() As String
        Get
            Return _batchrqd
        End Get
        Set(ByVal value As String)
            _batchrqd = value
        End Set
    End Property

    ''' <summary>
    ''' amount is not computed from quantity and rate. For example, quantity 3 at rate 12.5 leaves
    ''' amount 0 until 37.5 is assigned.
    ''' </summary>
    Private _amount As Decimal = 0.0
    Public Property amount() As Decimal
        Get
            Return _amount
        End Get
        Set(ByVal value As Decimal)
            _amount = value
        End Set
    End Property


    'For Purchase
    Private _purtype As String
    ''' <summary>
    ''' purtype and MRPtype start as Nothing and take any text.
    ''' </summary>
    Public Property purtype() As String
        Get
            Return _purtype
        End Get
        Set(ByVal value As String)
            _purtype = value
        End Set
    End Property

    Private _MRPtype As String
    Public Property MRPtype() As String
        Get
            Return _MRPtype
        End Get
        Set(ByVal value As String)
            _MRPtype = value
        End Set
    End Property

    ''' <summary>
    ''' retqty and retloss start at zero and are not checked against quantity, so a return larger
    ''' than the quantity is stored as given.
    ''' </summary>
    Private _retqty As Decimal = 0.0
    Public Property retqty() As Decimal
        Get
            Return _retqty
        End Get
        Set(ByVal value As Decimal)
            _retqty = value
        End Set
    End Property

    Private _retloss As Decimal = 0.0
    Public Property retloss() As Decimal
        Get
            Return _retloss
        End Get
        Set(ByVal value As Decimal)
            _retloss = value
        End Set
    End Property

    'Last Update Verify
    Private _barcode As String
    Public Property barcode() As String
        Get
            Return _barcode
        End Get
        Set(ByVal value As String)
            _barcode = value
        End Set
    End Property

    ''' <summary>
    ''' breakQty is a Decimal, while breakable is a String; nothing here ties a break quantity to
    ''' the breakable value.
    ''' </summary>
    Private _breakQty As Decimal = 0.0
    Public Property breakQty() As Decimal
        Get
            Return _breakQty
        End Get
        Set(ByVal value As Decimal)
            _breakQty = value
        End Set
    End Property

    ''' <summary>
    ''' salesperc, Cessperc, cess and salestax hold numbers as strings that start as Nothing, so
    ''' Decimal.Parse on an unset value throws instead of returning zero.
    ''' </summary>
    Private _salesperc As String
    Public Property salesperc() As String
        Get
            Return _salesperc
        End Get
        Set(ByVal value As String)
            _salesperc = value
        End Set
    End Property

    Private _Cessperc As String
    Public Property Cessperc() As String
        Get
            Return _Cessperc
        End Get
        Set(ByVal value As String)
            _Cessperc = value
        End Set
    End Property

    Private _cess As String
    Public Property cess() As String
        Get
            Return _cess
        End Get
        Set(ByVal value As String)
            _cess = value
        End Set
    End Property

    Private _salestax As String
    Public Property salestax() As String
        Get
            Return _salestax
        End Get
        Set(ByVal value As String)
            _salestax = value
        End Set
    End Property

    Private _breakable As String
    Public Property breakable() As String
        Get
            Return _breakable
        End Get
        Set(ByVal value As String)
            _breakable = value
        End Set
    End Property

    Private _promastslNo As String
    Public Property promastslNo() As String
        Get
            Return _promastslNo
        End Get
        Set(ByVal value As String)
            _promastslNo = value
        End Set
    End Property

    Private _vsc_slno As String
    Public Property vsc_slno() As String
        Get
            Return _vsc_slno
        End Get
        Set(ByVal value As String)
            _vsc_slno = value
        End Set
    End Property

    ''' <summary>
    ''' finyear is a free string with no format check.
    ''' </summary>
    Private _finyear As String
    Public Property finyear() As String
        Get
            Return _finyear
        End Get
        Set(ByVal value As String)
            _finyear = value
        End Set
    End Property
    ''' <summary>
    ''' totCGSTAmt and totSGSTAmt start as "0", so a parse before assignment gives zero. Adding two
    ''' of these strings with + concatenates, though: "6" + "6" gives "66", not 12.
    ''' </summary>
    Private _totCGSTAmt As String = "0"
    Public Property totCGSTAmt() As String
        Get
            Return _totCGSTAmt
        End Get
        Set(ByVal value As String)
            _totCGSTAmt = value
        End Set
    End Property

    Private _totSGSTAmt As String = "0"
    Public Property totSGSTAmt() As String
        Get
            Return _totSGSTAmt
        End Get
        Set(ByVal value As String)
            _totSGSTAmt = value
        End Set
    End Property
    ''' <summary>
    ''' bmc_Machine, bmc_OsUser, bmc_Module and bmc_InHouse default to "" and are filled only by
    ''' callers.
    ''' </summary>
    Private _bmc_Machine As String = ""
    Public Property bmc_Machine() As String
        Get
            Return _bmc_Machine
        End Get
        Set(ByVal value As String)
            _bmc_Machine = value
        End Set
    End Property
    Private _bmc_OsUser As String = ""
    Public Property bmc_OsUser() As String
        Get
            Return _bmc_OsUser
        End Get
        Set(ByVal value As String)
            _bmc_OsUser = value
        End Set
    End Property
    Private _bmc_Module As String = ""
    Public Property bmc_Module() As String
        Get
            Return _bmc_Module
        End Get
        Set(ByVal value As String)
            _bmc_Module = value
        End Set
    End Property

    Private _bmc_InHouse As String = ""
    Public Property bmc_InHouse() As String
        Get
            Return _bmc_InHouse
        End Get
        Set(ByVal value As String)
            _bmc_InHouse = value
        End Set
    End Property
    Private _insslno As String = ""
    Public Property insslno() As String
        Get
            Return _insslno
        End Get
        Set(ByVal value As String)
            _insslno = value
        End Set
    End Property

    Private _sccode As String = ""
    Public Property sccode() As String
        Get
            Return _sccode
        End Get
        Set(ByVal value As String)
            _sccode = value
        End Set
    End Property
    ''' <summary>
    ''' salestaxch, cessch, salestaxcr and cesscr are separate from salesTaxCash and its neighbours
    ''' above; a caller writing one set and reading the other gets zero.
    ''' </summary>
    Private _salestaxch As Decimal = 0.0
    Public Property salestaxch() As Decimal
        Get
            Return _salestaxch
        End Get
        Set(ByVal value As Decimal)
            _salestaxch = value
        End Set
    End Property
    Private _cessch As Decimal = 0.0
    Public Property cessch() As Decimal
        Get
            Return _cessch
        End Get
        Set(ByVal value As Decimal)
            _cessch = value
        End Set
    End Property
    Private _salestaxcr As Decimal = 0.0
    Public Property salestaxcr() As Decimal
        Get
            Return _salestaxcr
        End Get
        Set(ByVal value As Decimal)
            _salestaxcr = value
        End Set
    End Property
    Private _cesscr As Decimal = 0.0
    Public Property cesscr() As Decimal
        Get
            Return _cesscr
        End Get
        Set(ByVal value As Decimal)
            _cesscr = value
        End Set
    End Property
    ''' <summary>
    ''' bmc_cancel and bmc_canceluser are strings with empty defaults; neither is a Boolean flag.
    ''' </summary>
    Private _bmc_cancel As String = ""
    Public Property bmc_cancel() As String
        Get
            Return _bmc_cancel
        End Get
        Set(ByVal value As String)
            _bmc_cancel = value
        End Set
    End Property
    Private _bmc_canceluser As String = ""
    Public Property bmc_canceluser() As String
        Get
            Return _bmc_canceluser
        End Get
        Set(ByVal value As String)
            _bmc_canceluser = value
        End Set
    End Property
    ''' <summary>
    ''' collectiondate reads as Date.MinValue until set, while the user, counter and session strings
    ''' beside it default to "".
    ''' </summary>
    Private _collectiondate As Date
    Public Property collectiondate() As Date
        Get
            Return _collectiondate
        End Get
        Set(ByVal value As Date)
            _collectiondate = value
        End Set
    End Property
    Private _collectedusercode As String = ""
    Public Property collectedusercode() As String
        Get
            Return _collectedusercode
        End Get
        Set(ByVal value As String)
            _collectedusercode = value
        End Set
    End Property
    Private _collectedcountercode As String = ""
    Public Property collectedcountercode() As String
        Get
            Return _collectedcountercode
        End Get
        Set(ByVal value As String)
            _collectedcountercode = value
        End Set
    End Property
    Private _csessionId As String = ""
    Public Property csessionId() As String
        Get
            Return _csessionId
        End Get
        Set(ByVal value As String)
            _csessionId = value
        End Set
    End Property
    ''' <summary>
    ''' finalptpayable is a String, so it must be parsed before it can be compared with the Decimal
    ''' ptPayable or PatientPayable; the empty default does not parse as a number.
    ''' </summary>
    Private _finalptpayable As String = ""
    Public Property finalptpayable() As String
        Get
            Return _finalptpayable
        End Get
        Set(ByVal value As String)
            _finalptpayable = value
        End Set
    End Property
    ''' <summary>
    ''' bank defaults to "", while cheque and card are Decimal amounts starting at zero. They are
    ''' not checked to add up with the cash or credit members.
    ''' </summary>
    Private _bank As String = ""
    Public Property bank() As String
        Get
            Return _bank
        End Get
        Set(ByVal value As String)
            _bank = value
        End Set
    End Property
    Private _cheque As Decimal = 0.0
    Public Property cheque() As Decimal
        Get
            Return _cheque
        End Get
        Set(ByVal value As Decimal)
            _cheque = value
        End Set
    End Property
    Private _card As Decimal = 0.0
    Public Property card() As Decimal
        Get
            Return _card
        End Get
        Set(ByVal value As Decimal)
            _card = value
        End Set
    End Property
    ''' <summary>
    ''' bmdexpirydate and cardexpirydate are separate Dates, each Date.MinValue until set.
    ''' </summary>
    Private _bmdexpirydate As Date
    Public Property bmdexpirydate() As Date
        Get
            Return _bmdexpirydate
        End Get
        Set(ByVal value As Date)
            _bmdexpirydate = value
        End Set
    End Property
    Private _cardexpirydate As Date
    Public Property cardexpirydate() As Date
        Get
            Return _cardexpirydate
        End Get
        Set(ByVal value As Date)
            _cardexpirydate = value
        End Set
    End Property
    ''' <summary>
    ''' pcollectedcash is independent of CollectedAmt; both are Decimals and neither copies the
    ''' other.
    ''' </summary>
    Private _pcollectedcash As Decimal = 0.0
    Public Property pcollectedcash() As Decimal
        Get
            Return _pcollectedcash
        End Get
        Set(ByVal value As Decimal)
            _pcollectedcash = value
        End Set
    End Property
    Private _ccauthcode As String = ""
    Public Property ccauthcode() As String
        Get
            Return _ccauthcode
        End Get
        Set(ByVal value As String)
            _ccauthcode = value
        End Set
    End Property
    Private _bdcode As String = ""
    Public Property bdcode() As String
        Get
            Return _bdcode
        End Get
        Set(ByVal value As String)
            _bdcode = value
        End Set
    End Property
    ''' <summary>
    ''' approvalCode and approvalReqrd are strings with empty defaults, so whether approval is
    ''' needed is read by comparing text rather than a Boolean.
    ''' </summary>
    Private _approvalCode As String = ""
    Public Property approvalCode() As String
        Get
            Return _approvalCode
        End Get
        Set(ByVal value As String)
            _approvalCode = value
        End Set
    End Property
    Private _approvalReqrd As String = ""
    Public Property approvalReqrd() As String
        Get
            Return _approvalReqrd
        End Get
        Set(ByVal value As String)
            _approvalReqrd = value
        End Set
    End Property

    Private _blcode As String = ""
    Public Property blcode() As String
        Get
            Return _blcode
        End Get
        Set(ByVal value As String)
            _blcode = value
        End Set
    End Property

    Private _cocode As String = ""
    Public Property cocode() As String
        Get
            Return _cocode
        End Get
        Set(ByVal value As String)
            _cocode = value
        End Set
    End Property
    ''' <summary>
    ''' saleQty starts as "0", so it parses to zero before assignment; it is not synchronised with
    ''' the Decimal quantity.
    ''' </summary>
    Private _saleQty As String = "0"
    Public Property saleQty() As String
        Get
            Return _saleQty
        End Get
        Set(ByVal value As String)
            _saleQty = value
        End Set
    End Property
    Private _saleType As String = ""
    Public Property saleType() As String
        Get
            Return _saleType
        End Get
        Set(ByVal value As String)
            _saleType = value
        End Set
    End Property
    ''' <summary>
    ''' CGSTPerc, SGSTPerc, CGSTAmt and SGSTAmt are numeric strings that start as "0". Summing them
    ''' needs a conversion first, since "9" + "9" gives "99".
    ''' </summary>
    Private _CGSTPerc As String = "0"
    Public Property CGSTPerc() As String
        Get
            Return _CGSTPerc
        End Get
        Set(ByVal value As String)
            _CGSTPerc = value
        End Set
    End Property
    Private _SGSTPerc As String = "0"
    Public Property SGSTPerc() As String
        Get
            Return _SGSTPerc
        End Get
        Set(ByVal value As String)
            _SGSTPerc = value
        End Set
    End Property
    Private _CGSTAmt As String = "0"
    Public Property CGSTAmt() As String
        Get
            Return _CGSTAmt
        End Get
        Set(ByVal value As String)
            _CGSTAmt = value
        End Set
    End Property
    Private _SGSTAmt As String = "0"
    Public Property SGSTAmt() As String
        Get
            Return _SGSTAmt
        End Get
        Set(ByVal value As String)
            _SGSTAmt = value
        End Set
    End Property
    ''' <summary>
    ''' taxOnNet is a string with an empty default and does not change how any amount here is
    ''' stored.
    ''' </summary>
    Private _taxOnNet As String = ""
    Public Property taxOnNet() As String
        Get
            Return _taxOnNet
        End Get
        Set(ByVal value As String)
            _taxOnNet = value
        End Set
    End Property
    ''' <summary>
    ''' RefNo, MemberId and opcslno have no initializer and read as Nothing until set.
    ''' </summary>
    Private _RefNo As String
    Public Property RefNo() As String
        Get
            Return _RefNo
        End Get
        Set(ByVal value As String)
            _RefNo = value
        End Set
    End Property
    Private _MemberId As String
    Public Property MemberId() As String
        Get
            Return _MemberId
        End Get
        Set(ByVal value As String)
            _MemberId = value
        End Set
    End Property
    Private _opcslno As String
    Public Property opcslno() As String
        Get
            Return _opcslno
        End Get
        Set(ByVal value As String)
            _opcslno = value
        End Set
    End Property

    ''' <summary>
    ''' GSTMode defaults to "" and is not checked against IGSTBill or the CGST and SGST members.
    ''' </summary>
    Private _GSTMode As String = ""
    Public Property GSTMode() As String
        Get
            Return _GSTMode
        End Get
        Set(ByVal value As String)
            _GSTMode = value
        End Set
    End Property
    'Add GST Fields
    Private _IGSTPer As Decimal = 0.0
    ''' <summary>
    ''' IGSTPer and IGSTAmt are Decimals, unlike the string CGST and SGST members, so mixing them in
    ''' one total needs an explicit conversion of the strings.
    ''' </summary>
    Public Property IGSTPer() As Decimal
        Get
            Return _IGSTPer
        End Get
        Set(ByVal value As Decimal)
            _IGSTPer = value
        End Set
    End Property

    Private _IGSTAmt As Decimal = 0.0
    Public Property IGSTAmt() As Decimal
        Get
            Return _IGSTAmt
        End Get
        Set(ByVal value As Decimal)
            _IGSTAmt = value
        End Set
    End Property
    ''' <summary>
    ''' IGSTBill is the one string member here that starts as "N"; it stays "N" until a caller
    ''' assigns another value, and no other member reads it.
    ''' </summary>
    Private _IGSTBill As String = "N"
    Public Property IGSTBill() As String
        Get
            Return _IGSTBill
        End Get
        Set(ByVal value As String)
            _IGSTBill = value
        End Set
    End Property
    ''' <summary>
    ''' PONumber, EwayBillNo and CarrierName default to "" and accept any text without a format
    ''' check.
    ''' </summary>
    Private _PONumber As String = ""
    Public Property PONumber() As String
        Get
            Return _PONumber
        End Get
        Set(ByVal value As String)
            _PONumber = value
        End Set
    End Property
    Private _EwayBillNo As String = ""
    Public Property EwayBillNo() As String
        Get
            Return _EwayBillNo
        End Get
        Set(ByVal value As String)
            _EwayBillNo = value
        End Set
    End Property
    Private _CarrierName As String = ""
    Public Property CarrierName() As String
        Get
            Return _CarrierName
        End Get
        Set(ByVal value As String)
            _CarrierName = value
        End Set
    End Property
    Private _Rs_Code As String = ""
    Public Property Rs_Code() As String
        Get
            Return _Rs_Code
        End Get
        Set(ByVal value As String)
            _Rs_Code = value
        End Set
    End Property
    ''' <summary>
    ''' BillnoPrefix is kept apart from BillNo, and the two are never joined here, so a caller that
    ''' wants the full number must combine them.
    ''' </summary>
    Private _BillnoPrefix As String = ""
    Public Property BillnoPrefix() As String
        Get
            Return _BillnoPrefix
        End Get
        Set(ByVal value As String)
            _BillnoPrefix = value
        End Set
    End Property
    Private _bmc_b2bcustomer As String = ""
    Public Property bmc_b2bcustomer() As String
        Get
            Return _bmc_b2bcustomer
        End Get
        Set(ByVal value As String)
            _bmc_b2bcustomer = value
        End Set
    End Property
    Private _Bmc_Banktranstype As String = ""
    Public Property Bmc_Banktranstype() As String
        Get
            Return _Bmc_Banktranstype
        End Get
        Set(ByVal value As String)
            _Bmc_Banktranstype = value
        End Set
    End Property
    Private _Sw_Code As String = ""
    Public Property Sw_Code() As String
        Get
            Return _Sw_Code
        End Get
        Set(ByVal value As String)
            _Sw_Code = value
        End Set
    End Property
    Private _Bp_Code As String = ""
    Public Property Bp_Code() As String
        Get
            Return _Bp_Code
        End Get
        Set(ByVal value As String)
            _Bp_Code = value
        End Set
    End Property
    Private _Bkc_Code As String = ""
    Public Property Bkc_Code() As String
        Get
            Return _Bkc_Code
        End Get
        Set(ByVal value As String)
            _Bkc_Code = value
        End Set
    End Property
    Private _Bmc_Cardappno As String = ""
    Public Property Bmc_Cardappno() As String
        Get
            Return _Bmc_Cardappno
        End Get
        Set(ByVal value As String)
            _Bmc_Cardappno = value
        End Set
    End Property
    ''' <summary>
    ''' civilCardNo is stored as given, with no length or digit check.
    ''' </summary>
    Private _civilCardNo As String = ""
    Public Property civilCardNo() As String
        Get
            Return _civilCardNo
        End Get
        Set(ByVal value As String)
            _civilCardNo = value
        End Set
    End Property
    Private _BMC_SWBKCODE As String = ""
    Public Property BMC_SWBKCODE() As String
        Get
            Return _BMC_SWBKCODE
        End Get
        Set(ByVal value As String)
            _BMC_SWBKCODE = value
        End Set
    End Property
    ''' <summary>
    ''' Bmc_Staffcredit and Bmc_EmpCode are strings with empty defaults; nothing here checks that an
    ''' employee code is present when a staff-credit value is set.
    ''' </summary>
    Private _Bmc_Staffcredit As String = ""
    Public Property Bmc_Staffcredit() As String
        Get
            Return _Bmc_Staffcredit
        End Get
        Set(ByVal value As String)
            _Bmc_Staffcredit = value
        End Set
    End Property
    Private _Bmc_EmpCode As String = ""
    Public Property Bmc_EmpCode() As String
        Get
            Return _Bmc_EmpCode
        End Get
        Set(ByVal value As String)
            _Bmc_EmpCode = value
        End Set
    End Property
    Private _Bmc_Insclame As String = ""
    Public Property Bmc_Insclame() As String
        Get
            Return _Bmc_Insclame
        End Get
        Set(ByVal value As String)
            _Bmc_Insclame = value
        End Set
    End Property
    Private _Ins_Phapprovalcode As String = ""
    Public Property Ins_Phapprovalcode() As String
        Get
            Return _Ins_Phapprovalcode
        End Get
        Set(ByVal value As String)
            _Ins_Phapprovalcode = value
        End Set
    End Property
    Private _OrgmedicineCode As String = ""
    Public Property OrgmedicineCode() As String
        Get
            Return _OrgmedicineCode
        End Get
        Set(ByVal value As String)
            _OrgmedicineCode = value
        End Set
    End Property
    Private _Dr_Slno As String = ""
    Public Property Dr_Slno() As String
        Get
            Return _Dr_Slno
        End Get
        Set(ByVal value As String)
            _Dr_Slno = value
        End Set
    End Property
    ''' <summary>
    ''' bdn_tottaxch and bdn_tottaxcr are not summed from the split or per-tax members, so they stay
    ''' zero unless assigned.
    ''' </summary>
    Private _bdn_tottaxch As Decimal = 0.0
    Public Property bdn_tottaxch() As Decimal
        Get
            Return _bdn_tottaxch
        End Get
        Set(ByVal value As Decimal)
            _bdn_tottaxch = value
        End Set
    End Property
    Private _bdn_tottaxcr As Decimal = 0.0
    Public Property bdn_tottaxcr() As Decimal
        Get
            Return _bdn_tottaxcr
        End Get
        Set(ByVal value As Decimal)
            _bdn_tottaxcr = value
        End Set
    End Property

    ''' <summary>
    ''' IsCloseRequest is a String starting as Nothing, not a Boolean, so it has to be compared as
    ''' text rather than tested directly in an If.
    ''' </summary>
    Private _IsCloseRequest As String
    Public Property IsCloseRequest() As String
        Get
            Return _IsCloseRequest
        End Get
        Set(ByVal value As String)
            _IsCloseRequest = value
        End Set
    End Property

    ''' <summary>
    ''' The two tax-split pairs (Ch and Cr) are plain Decimals starting at zero; their sum is not
    ''' checked against bdn_tottaxch or bdn_tottaxcr.
    ''' </summary>
    Private _Bmn_Taxsplit1Ch As Decimal = 0.0
    Public Property Bmn_Taxsplit1Ch() As Decimal
        Get
            Return _Bmn_Taxsplit1Ch
        End Get
        Set(ByVal value As Decimal)
            _Bmn_Taxsplit1Ch = value
        End Set
    End Property

    Private _Bmn_Taxsplit1Cr As Decimal = 0.0
    Public Property Bmn_Taxsplit1Cr() As Decimal
        Get
            Return _Bmn_Taxsplit1Cr
        End Get
        Set(ByVal value As Decimal)
            _Bmn_Taxsplit1Cr = value
        End Set
    End Property

    Private _Bmn_Taxsplit2Ch As Decimal = 0.0
    Public Property Bmn_Taxsplit2Ch() As Decimal
        Get
            Return _Bmn_Taxsplit2Ch
        End Get
        Set(ByVal value As Decimal)
            _Bmn_Taxsplit2Ch = value
        End Set
    End Property

    Private _Bmn_Taxsplit2Cr As Decimal = 0.0
    Public Property Bmn_Taxsplit2Cr() As Decimal
        Get
            Return _Bmn_Taxsplit2Cr
        End Get
        Set(ByVal value As Decimal)
            _Bmn_Taxsplit2Cr = value
        End Set
    End Property
    ''' <summary>
    ''' The four Copayded members are stored independently, and none is checked against coPayment or
    ''' copaymentperc.
    ''' </summary>
    Private _Bmc_Copayded_Insslno As String = ""
    Public Property Bmc_Copayded_Insslno() As String
        Get
            Return _Bmc_Copayded_Insslno
        End Get
        Set(ByVal Value As String)
            _Bmc_Copayded_Insslno = Value
        End Set
    End Property
    Private _Bmc_Copayded_Cucode As String = ""
    Public Property Bmc_Copayded_Cucode() As String
        Get
            Return _Bmc_Copayded_Cucode
        End Get
        Set(ByVal Value As String)
            _Bmc_Copayded_Cucode = Value
        End Set
    End Property
    ''' <summary>
    ''' Bmn_Copayded_Credit starts at zero and is separate from the public Credit field and from
    ''' bmcCredit.
    ''' </summary>
    Private _Bmn_Copayded_Credit As Decimal = 0.0
    Public Property Bmn_Copayded_Credit() As Decimal
        Get
            Return _Bmn_Copayded_Credit
        End Get
        Set(ByVal Value As Decimal)
            _Bmn_Copayded_Credit = Value
        End Set
    End Property
    Private _Bmc_Copayded_Split As String = ""
    Public Property Bmc_Copayded_Split() As String
        Get
            Return _Bmc_Copayded_Split
        End Get
        Set(ByVal Value As String)
            _Bmc_Copayded_Split = Value
        End Set
    End Property
    ''' <summary>
    ''' ActReqquantity and ActReqloose are strings starting as Nothing, so a numeric comparison with
    ''' quantity or loose must handle an unset value before parsing.
    ''' </summary>
    Private _ActReqquantity As String
    Public Property ActReqquantity() As String
        Get
            Return _ActReqquantity
        End Get
        Set(ByVal value As String)
            _ActReqquantity = value
        End Set
    End Property
    Private _ActReqloose As String
    Public Property ActReqloose() As String
        Get
            Return _ActReqloose
        End Get
        Set(ByVal value As String)
            _ActReqloose = value
        End Set
    End Property
    Private _ComplementCode As String = ""
    Public Property ComplementCode() As String
        Get
            Return _ComplementCode
        End Get
        Set(ByVal value As String)
            _ComplementCode = value
        End Set
    End Property
    Private _Bmc_Frommodule As String = ""
    Public Property Bmc_Frommodule() As String
        Get
            Return _Bmc_Frommodule
        End Get
        Set(ByVal value As String)
            _Bmc_Frommodule = value
        End Set
    End Property
    ''' <summary>
    ''' Acttxcode is kept apart from txcode, and assigning one does not change the other.
    ''' </summary>
    Private _Acttxcode As String = ""
    Public Property Acttxcode() As String
        Get
            Return _Acttxcode
        End Get
        Set(ByVal value As String)
            _Acttxcode = value
        End Set
    End Property
    ''' <summary>
    ''' bRefunExist is a Boolean defaulting to False and is not set from the Refund amount, so
    ''' Refund can be nonzero while this stays False.
    ''' </summary>
    Private _bRefunExist As Boolean = False
    Public Property bRefunExist() As Boolean
        Get
            Return _bRefunExist
        End Get
        Set(ByVal value As Boolean)
            _bRefunExist = value
        End Set
    End Property

    ''' <summary>
    ''' Bmn_Billtoken is an Integer starting at 0 and is not generated or incremented here.
    ''' </summary>
    Private _Bmn_Billtoken As Integer
    Public Property Bmn_Billtoken() As Integer
        Get
            Return _Bmn_Billtoken
        End Get
        Set(ByVal value As Integer)
            _Bmn_Billtoken = value
        End Set
    End Property

    ''' <summary>
    ''' CheckedBy and DispensedBy default to "" and are not compared with each other, so the same
    ''' value can be stored in both.
    ''' </summary>
    Private _CheckedBy As String = ""
    Public Property CheckedBy() As String
        Get
            Return _CheckedBy
        End Get
        Set(ByVal value As String)
            _CheckedBy = value
        End Set
    End Property

    Private _DispensedBy As String = ""
    Public Property DispensedBy() As String
        Get
            Return _DispensedBy
        End Get
        Set(ByVal value As String)
            _DispensedBy = value
        End Set
    End Property
End Class
