''' <summary>
''' A sealed, mutable carrier derived from DTO that groups policy, scheme, TPA, payer, limit and
''' pay-mode values. Each private field is exposed through a public read/write property that returns
''' or stores it unchanged, without validation or calculation. Most string fields are initialised to
''' an empty string so they read as non-Nothing before being set. _IPCoPerBasedOn, the seven
''' pay-mode fields and _Ins_Emailid start as Nothing. Numeric fields start at 0 whether or not they
''' have an explicit initialiser, and the two dates start at Date.MinValue.
''' </summary>
Public NotInheritable Class TopInsuranceDto
   Inherits DTO
#Region "Variables_Auto_Generated_Do-Not_Edit"

   ''' <summary>
   ''' Because this field is initialised, String methods on an unset PatientNo do not throw. The
   ''' later String fields that lack an initialiser behave differently.
   ''' </summary>
   Private _PatientNo As String = ""
   Private _PhUniqueNo As String = ""
   Private _InsuranceSerialNo As String = ""
   Private _InsuranceName As String = ""
   Private _PolicyType As String = ""
   Private _PolicyCode As String = ""
   Private _PolicyNumber As String = ""
   Private _PolicyName As String = ""
   Private _PolicyPayerID As String = ""
   Private _Reason As String = ""
   ''' <summary>
   ''' FromDate and ToDate have no initialiser and, being value types, read as Date.MinValue until
   ''' set. Nothing checks that FromDate is on or before ToDate, so a reversed range is stored as
   ''' given.
   ''' </summary>
   Private _FromDate As Date
   Private _ToDate As Date
   Private _SchemeCode As String = ""
   Private _SchemeDiscription As String = ""
   ''' <summary>
   ''' The "= 0" initialisers on these Doubles match the default a Double gets anyway, so they
   ''' change nothing; _MaxLimit_OP and other fields without one also start at 0. Nothing limits the
   ''' Per fields to any range, and no member multiplies them into an amount. For example,
   ''' OPCoPaymentPer = 150 is stored as is.
   ''' </summary>
   Private _OPCoPaymentPer As Double = 0
   Private _PHCoPaymentPer As Double = 0
   Private _OPConsultCoPaymentPer As Double = 0
   Private _OPCopayForAll As String = ""
   Private _OPCoPerBasedOn As String = ""
   Private _OPMaxLmtBasedOn As String = ""
   Private _TPACode As String = ""
   Private _TPAId As String = ""
   Private _TPAReceiverID As String = ""
   Private _TPAName As String = ""
   Private _InsuranceCode As String = ""
   Private _InsurancePayerID As String = ""
   Private _InsuranceReceiverID As String = ""
   Private _OrganisationCode As String = ""
   Private _InsuranceMemberID As String = ""
   ''' <summary>
   ''' MaxLimit_OP, CopayCeiling_OP and IpMaxLimit are plain Doubles, and the class compares no
   ''' amount against them. A limit of 0 therefore reads the same as one never assigned.
   ''' </summary>
   Private _MaxLimit_OP As Double
   Private _CopayCeiling_OP As Double
   Private _OpDeductPer As Double
   Private _OpDeductProcPer As Double
   Private _OpDeductPhPer As Double
   ''' <summary>
   ''' OPDeductAmt and the two OpDeduct Amount fields are stored independently of the matching
   ''' OpDeduct Per values. Changing a percentage field does not recalculate an amount, or the
   ''' reverse.
   ''' </summary>
   Private _OPDeductAmt As Double = 0
   Private _OpDeductProcAmount As Double
   Private _OpDeductPhAmount As Double
   Private _IpMaxLimit As Double
   ''' <summary>
   ''' From here the String fields have no initialiser and start as Nothing, unlike the ones above.
   ''' </summary>
   Private _IPCoPerBasedOn As String
   Private _IPCoPayProcPer As Double
   Private _IPCoPayPHPer As Double
   ''' <summary>
   ''' A Boolean defaults to False, so an unset SchemeBasedOnTPA reads the same as an explicit
   ''' False.
   ''' </summary>
   Private _SchemeBasedOnTPA As Boolean
   ''' <summary>
   ''' FtpCardFileName and FtpCardFilePath are kept as separate strings. The class never joins them
   ''' into one path or checks that the file exists.
   ''' </summary>
   Private _FtpCardFileName As String = ""
   Private _FtpCardFilePath As String = ""
   ''' <summary>
   ''' The pay-mode strings start as Nothing. Comparing OpPayMode with "=" in Visual Basic treats
   ''' Nothing as an empty string and does not throw, whereas calling OpPayMode.Equals on an unset
   ''' value does throw.
   ''' </summary>
   Private _IpPayMode As String
   Private _IpBillPayMode As String
   Private _IpPharmacyPayMode As String
   Private _IpDietryPayMode As String
   Private _OpPayMode As String
   Private _OpBillPayMode As String
   Private _OpPharmcyPayMode As String
   Private _Ins_Emailid As String

#End Region

#Region "Properties_Auto_Generated_Do-Not_Edit"

   ''' <summary>
   ''' Assigning Nothing replaces the initial empty string with Nothing. The non-Nothing starting
   ''' value is therefore not guaranteed once a caller has set the property.
   ''' </summary>
   Public Property PatientNo() As String
      Get
         Return Me._PatientNo
      End Get
      Set(ByVal Value As String)
         Me._PatientNo = Value
      End Set
   End Property
   Public Property PhUniqueNo() As String
      Get
         Return Me._PhUniqueNo
      End Get
      Set(ByVal Value As String)
         Me._PhUniqueNo = Value
      End Set
   End Property
   Public Property InsuranceSerialNo() As String
      Get
         Return Me._InsuranceSerialNo
      End Get
      Set(ByVal Value As String)
         Me._InsuranceSerialNo = Value
      End Set
   End Property
   Public Property InsuranceName() As String
      Get
         Return Me._InsuranceName
      End Get
      Set(ByVal Value As String)
         Me._InsuranceName = Value
      End Set
   End Property
   Public Property PolicyType() As String
      Get
         Return Me._PolicyType
      End Get
      Set(ByVal Value As String)
         Me._PolicyType = Value
      End Set
   End Property
   Public Property PolicyCode() As String
      Get
         Return Me._PolicyCode
      End Get
      Set(ByVal Value As String)
         Me._PolicyCode = Value
      End Set
   End Property
   Public Property PolicyNumber() As String
      Get
         Return Me._PolicyNumber
      End Get
      Set(ByVal Value As String)
         Me._PolicyNumber = Value
      End Set
   End Property
   Public Property PolicyName() As String
      Get
         Return Me._PolicyName
      End Get
      Set(ByVal Value As String)
         Me._PolicyName = Value
      End Set
   End Property
   Public Property PolicyPayerID() As String
      Get
         Return Me._PolicyPayerID
      End Get
      Set(ByVal Value As String)
         Me._PolicyPayerID = Value
      End Set
   End Property
   Public Property Reason() As String
      Get
         Return Me._Reason
      End Get
      Set(ByVal Value As String)
         Me._Reason = Value
      End Set
   End Property
   ''' <summary>
   ''' Returns the stored Date as is, with no time-of-day stripping. A comparison with a date-only
   ''' value can therefore differ by hours.
   ''' </summary>
   Public Property FromDate() As Date
      Get
         Return Me._FromDate
      End Get
      Set(ByVal Value As Date)
         Me._FromDate = Value
      End Set
   End Property
   Public Property ToDate() As Date
      Get
         Return Me._ToDate
      End Get
      Set(ByVal Value As Date)
         Me._ToDate = Value
      End Set
   End Property
   Public Property SchemeCode() As String
      Get
         Return Me._SchemeCode
      End Get
      Set(ByVal Value As String)
         Me._SchemeCode = Value
      End Set
   End Property
   Public Property SchemeDiscription() As String
      Get
         Return Me._SchemeDiscription
      End Get
      Set(ByVal Value As String)
         Me._SchemeDiscription = Value
      End Set
   End Property
   ''' <summary>
   ''' OPCoPaymentPer, PHCoPaymentPer and OPConsultCoPaymentPer are separate values, and setting one
   ''' leaves the others unchanged.
   ''' </summary>
   Public Property OPCoPaymentPer() As Double
      Get
         Return Me._OPCoPaymentPer
      End Get
      Set(ByVal Value As Double)
         Me._OPCoPaymentPer = Value
      End Set
   End Property
   Public Property PHCoPaymentPer() As Double
      Get
         Return Me._PHCoPaymentPer
      End Get
      Set(ByVal Value As Double)
         Me._PHCoPaymentPer = Value
      End Set
   End Property
   Public Property OPConsultCoPaymentPer() As Double
      Get
         Return Me._OPConsultCoPaymentPer
      End Get
      Set(ByVal Value As Double)
         Me._OPConsultCoPaymentPer = Value
      End Set
   End Property
   ''' <summary>
   ''' OPCopayForAll and the BasedOn strings accept any text. No member here reads them to choose a
   ''' calculation.
   ''' </summary>
   Public Property OPCopayForAll() As String
      Get
         Return Me._OPCopayForAll
      End Get
      Set(ByVal Value As String)
         Me._OPCopayForAll = Value
      End Set
   End Property
   Public Property OPCoPerBasedOn() As String
      Get
         Return Me._OPCoPerBasedOn
      End Get
      Set(ByVal Value As String)
         Me._OPCoPerBasedOn = Value
      End Set
   End Property
   Public Property OPMaxLmtBasedOn() As String
      Get
         Return Me._OPMaxLmtBasedOn
      End Get
      Set(ByVal Value As String)
         Me._OPMaxLmtBasedOn = Value
      End Set
   End Property
   ''' <summary>
   ''' TPACode, TPAId and TPAReceiverID are not kept consistent with one another or with the
   ''' Insurance identifiers. Each holds whatever was last assigned.
   ''' </summary>
   Public Property TPACode() As String
      Get
         Return Me._TPACode
      End Get
      Set(ByVal Value As String)
         Me._TPACode = Value
      End Set
   End Property
   Public Property TPAId() As String
      Get
         Return Me._TPAId
      End Get
      Set(ByVal Value As String)
         Me._TPAId = Value
      End Set
   End Property
   Public Property TPAReceiverID() As String
      Get
         Return Me._TPAReceiverID
      End Get
      Set(ByVal Value As String)
         Me._TPAReceiverID = Value
      End Set
   End Property
   Public Property TPAName() As String
      Get
         Return Me._TPAName
      End Get
      Set(ByVal Value As String)
         Me._TPAName = Value
      End Set
   End Property
   Public Property InsuranceCode() As String
      Get
         Return Me._InsuranceCode
      End Get
      Set(ByVal Value As String)
         Me._InsuranceCode = Value
      End Set
   End Property
   Public Property InsurancePayerID() As String
      Get
         Return Me._InsurancePayerID
      End Get
      Set(ByVal Value As String)
         Me._InsurancePayerID = Value
      End Set
   End Property
   Public Property InsuranceReceiverID() As String
      Get
         Return Me._InsuranceReceiverID
      End Get
      Set(ByVal Value As String)
         Me._InsuranceReceiverID = Value
      End Set
   End Property
   Public Property OrganisationCode() As String
      Get
         Return Me._OrganisationCode
      End Get
      Set(ByVal Value As String)
         Me._OrganisationCode = Value
      End Set
   End Property
   Public Property InsuranceMemberID() As String
      Get
         Return Me._InsuranceMemberID
      End Get
      Set(ByVal Value As String)
         Me._InsuranceMemberID = Value
      End Set
   End Property
   Public Property MaxLimit_OP() As Double
      Get
         Return Me._MaxLimit_OP
      End Get
      Set(ByVal Value As Double)
         Me._MaxLimit_OP = Value
      End Set
   End Property
   Public Property CopayCeiling_OP() As Double
      Get
         Return Me._CopayCeiling_OP
      End Get
      Set(ByVal Value As Double)
         Me._CopayCeiling_OP = Value
      End Set
   End Property
   Public Property OpDeductPer() As Double
      Get
         Return Me._OpDeductPer
      End Get
      Set(ByVal Value As Double)
         Me._OpDeductPer = Value
      End Set
   End Property
   Public Property OpDeductProcPer() As Double
      Get
         Return Me._OpDeductProcPer
      End Get
      Set(ByVal Value As Double)
         Me._OpDeductProcPer = Value
      End Set
   End Property
   Public Property OpDeductPhPer() As Double
      Get
         Return Me._OpDeductPhPer
      End Get
      Set(ByVal Value As Double)
         Me._OpDeductPhPer = Value
      End Set
   End Property
   Public Property OPDeductAmt() As Double
      Get
         Return Me._OPDeductAmt
      End Get
      Set(ByVal Value As Double)
         Me._OPDeductAmt = Value
      End Set
   End Property
   Public Property OpDeductProcAmount() As Double
      Get
         Return Me._OpDeductProcAmount
      End Get
      Set(ByVal Value As Double)
         Me._OpDeductProcAmount = Value
      End Set
   End Property
   Public Property OpDeductPhAmount() As Double
      Get
         Return Me._OpDeductPhAmount
      End Get
      Set(ByVal Value As Double)
         Me._OpDeductPhAmount = Value
      End Set
   End Property
   Public Property IpMaxLimit() As Double
      Get
         Return Me._IpMaxLimit
      End Get
      Set(ByVal Value As Double)
         Me._IpMaxLimit = Value
      End Set
   End Property
   Public Property IPCoPerBasedOn() As String
      Get
         Return Me._IPCoPerBasedOn
      End Get
      Set(ByVal Value As String)
         Me._IPCoPerBasedOn = Value
      End Set
   End Property
   Public Property IPCoPayProcPer() As Double
      Get
         Return Me._IPCoPayProcPer
      End Get
      Set(ByVal Value As Double)
         Me._IPCoPayProcPer = Value
      End Set
   End Property
   Public Property IPCoPayPHPer() As Double
      Get
         Return Me._IPCoPayPHPer
      End Get
      Set(ByVal Value As Double)
         Me._IPCoPayPHPer = Value
      End Set
   End Property
   Public Property SchemeBasedOnTPA() As Boolean
      Get
         Return Me._SchemeBasedOnTPA
      End Get
      Set(ByVal Value As Boolean)
         Me._SchemeBasedOnTPA = Value
      End Set
   End Property
   Public Property FtpCardFileName() As String
      Get
         Return Me._FtpCardFileName
      End Get
      Set(ByVal Value As String)
         Me._FtpCardFileName = Value
      End Set
   End Property
   Public Property FtpCardFilePath() As String
      Get
         Return Me._FtpCardFilePath
      End Get
      Set(ByVal Value As String)
         Me._FtpCardFilePath = Value
      End Set
   End Property
   ''' <summary>
   ''' IpPayMode and the other pay-mode getters return Nothing until set, since their fields have no
   ''' initialiser.
   ''' </summary>
   Public Property IpPayMode() As String
      Get
         Return Me._IpPayMode
      End Get
      Set(ByVal Value As String)
         Me._IpPayMode = Value
      End Set
   End Property
   Public Property IpBillPayMode() As String
      Get
         Return Me._IpBillPayMode
      End Get
      Set(ByVal Value As String)
         Me._IpBillPayMode = Value
      End Set
   End Property
   Public Property IpPharmacyPayMode() As String
      Get
         Return Me._IpPharmacyPayMode
      End Get
      Set(ByVal Value As String)
         Me._IpPharmacyPayMode = Value
      End Set
   End Property
   Public Property IpDietryPayMode() As String
      Get
         Return Me._IpDietryPayMode
      End Get
      Set(ByVal Value As String)
         Me._IpDietryPayMode = Value
      End Set
   End Property
   Public Property OpPayMode() As String
      Get
         Return Me._OpPayMode
      End Get
      Set(ByVal Value As String)
         Me._OpPayMode = Value
      End Set
   End Property
   Public Property OpBillPayMode() As String
      Get
         Return Me._OpBillPayMode
      End Get
      Set(ByVal Value As String)
         Me._OpBillPayMode = Value
      End Set
   End Property
   Public Property OpPharmcyPayMode() As String
      Get
         Return Me._OpPharmcyPayMode
      End Get
      Set(ByVal Value As String)
         Me._OpPharmcyPayMode = Value
      End Set
   End Property

   ''' <summary>
   ''' Like every property here, it passes the value straight through with no side effects, and the
   ''' stored text is not checked as an address.
   ''' </summary>
   Public Property Ins_Emailid() As String
      Get
         Return Me._Ins_Emailid
      End Get
      Set(ByVal Value As String)
         Me._Ins_Emailid = Value
      End Set
   End Property

#End Region


End Class
