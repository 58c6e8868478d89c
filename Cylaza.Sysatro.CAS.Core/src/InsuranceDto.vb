''' <summary>
''' Carries a patient's insurance, policy, scheme, TPA, co-payment, deductible, limit and pay-mode
''' settings as plain settable properties, with no logic of its own and sealed against subclassing.
''' Defaults are mixed, so readers must check each one: many strings start as "", while others and
''' one list start as Nothing.
''' </summary>
Public NotInheritable Class InsuranceDto
    Inherits DTO
    Public Property PatientNo As String = ""
    Public Property PhUniqueNo As String = ""
    Public Property InsuranceSerialNo As String = ""
    Public Property InsuranceName As String = ""
    Public Property PolicyType As String = ""
    Public Property PolicyCode As String = ""
    Public Property PolicyNumber As String = ""
    Public Property PolicyName As String = ""
    Public Property PolicyPayerID As String = ""
    Public Property Reason As String = ""
    ''' <summary>
    ''' FromDate and ToDate have no initializer and are value types, so an unset instance holds
    ''' Date's default value rather than Nothing, and "not set" can't be detected by a null check.
    ''' </summary>
    Public Property FromDate As Date
    Public Property ToDate As Date
    Public Property SchemeCode As String = ""
    Public Property SchemeDiscription As String = ""
    ''' <summary>
    ''' These percentages start at 0, and nothing in this class limits their range.
    ''' </summary>
    Public Property OPCoPaymentPer As Double = 0
    Public Property PHCoPaymentPer As Double = 0
    Public Property OPConsultCoPaymentPer As Double = 0
    Public Property OPCopayForAll As String = ""
    Public Property OPCoPerBasedOn As String = ""
    Public Property OPMaxLmtBasedOn As String = ""
    Public Property TPACode As String = ""
    Public Property TPAId As String = ""
    Public Property TPAReceiverID As String = ""
    Public Property TPAName As String = ""
    Public Property InsuranceCode As String = ""
    Public Property InsurancePayerID As String = ""
    Public Property InsuranceReceiverID As String = ""
    Public Property OrganisationCode As String = ""
    Public Property InsuranceMemberID As String = ""
    ''' <summary>
    ''' Double is a value type, so these limits and deductions start at 0 just like the ones given
    ''' an explicit "= 0".
    ''' </summary>
    Public Property MaxLimit_OP As Double
    Public Property CopayCeiling_OP As Double
    Public Property OpDeductPer As Double
    Public Property OpDeductProcPer As Double
    Public Property OpDeductPhPer As Double
    Public Property OPDeductAmt As Double = 0
    Public Property OpDeductProcAmount As Double
    Public Property OpDeductPhAmount As Double
    Public Property IpMaxLimit As Double
    ''' <summary>
    ''' This string and the pay-mode and flag strings below have no initializer, so they start as
    ''' Nothing rather than "", and code reading them must handle both.
    ''' </summary>
    Public Property IPCoPerBasedOn As String
    Public Property IPCoPayProcPer As Double
    Public Property IPCoPayPHPer As Double
    Public Property SchemeBasedOnTPA As Boolean
    Public Property FtpCardFileName As String = ""
    Public Property FtpCardFilePath As String = ""
    Public Property IpPayMode As String
    Public Property IpBillPayMode As String
    Public Property IpPharmacyPayMode As String
    Public Property IpDietryPayMode As String
    Public Property OpPayMode As String
    Public Property OpBillPayMode As String
    Public Property OpPharmcyPayMode As String
    Public Property Ins_Emailid As String
    Public Property IP_MAXCEILING As String
    Public Property PO_PHMAXLIMIT As String
    Public Property INS_PHMAXLIMITBASED As String
    Public Property OP_COPAYMENT As String
    Public Property PTC_COPAYDED_INSSLNO As String
    Public Property PTC_ONLINEVALIDATED As String
    Public Property PTC_Maxlimitongross As String
    Public Property PTC_CreditLMTBilBlock As String
    Public Property PTC_AdvInsCredtBLock As String
    Public Property RemoveAttach As String
    ''' <summary>
    ''' ReceiptItemsList starts as Nothing, so calling Add before a list is assigned throws a
    ''' NullReferenceException.
    ''' </summary>
    Public Property ReceiptItemsList As List(Of ReceiptDetailsDto)
    ''' <summary>
    ''' Each instance gets its own new empty list, so Add works at once and no list is shared
    ''' between instances.
    ''' </summary>
    Public Property InsCategoryList As List(Of InsCategoryWiseCopayDto) = New List(Of InsCategoryWiseCopayDto)
    Public Property InsDepartmentList As List(Of InsDepartmentDto) = New List(Of InsDepartmentDto)
    Public Property Dependent As String = ""
    Public Property MemberName As String = ""
End Class
