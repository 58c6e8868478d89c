''' <summary>
''' A sealed, mutable carrier derived from DTO, with no behaviour of its own. Each private field has
''' a matching public read/write property: the getter returns the field, and the setter stores the
''' incoming value untouched. No member validates, converts or relates one field to another, so
''' callers can set properties in any order and read the same values back. Fields never assigned
''' keep their type defaults: Nothing for strings, 0 for Int64 and Double, and Date.MinValue for
''' dates.
''' </summary>
Public NotInheritable Class InsuranceClaimBatchDetDto
   Inherits DTO

#Region "Variables_Auto_Generated_Do-Not_Edit"
   ''' <summary>
   ''' Every String field here starts as Nothing until its property is set. Calling an instance
   ''' method such as Trim on an unset value therefore throws a NullReferenceException.
   ''' </summary>
   Private _SlNo As String
   ''' <summary>
   ''' Reqcount and InsSeqNo are Int64 and read 0 when never assigned, so a stored 0 cannot be told
   ''' apart from an unset value.
   ''' </summary>
   Private _Reqcount As Int64
   Private _Modules As String
   Private _InsStatus As String
   ''' <summary>
   ''' Date is a value type, so an unset InsuranceDate or EditDate reads as Date.MinValue rather
   ''' than as a missing value. A "not set" check has to compare against Date.MinValue.
   ''' </summary>
   Private _InsuranceDate As Date
   Private _EditDate As Date
   Private _InsuranceNo As String
   Private _HospitalCode As String
   Private _BatchNo As String
   Private _InsSeqNo As Int64
   Private _Remarks As String
   ''' <summary>
   ''' The four amounts are unrelated Doubles. Nothing makes SettledAmount, WriteOffAmount and
   ''' RejecteAmount add up to SubmittedAmount, and negative values are stored as given.
   ''' </summary>
   Private _SubmittedAmount As Double
   Private _WriteOffAmount As Double
   Private _SettledAmount As Double
   Private _RejecteAmount As Double
   Private _InsuranceHospitalCode As String
   Private _InsType As String
   Private _TopUpBill As String

#End Region

#Region "Properties_Auto_Generated_Do-Not_Edit"

   Public Property SlNo() As String
      Get
         Return Me._SlNo
      End Get
      Set(ByVal Value As String)
         Me._SlNo = Value
      End Set
   End Property
   Public Property Reqcount() As Int64
      Get
         Return Me._Reqcount
      End Get
      Set(ByVal Value As Int64)
         Me._Reqcount = Value
      End Set
   End Property
   Public Property Modules() As String
      Get
         Return Me._Modules
      End Get
      Set(ByVal Value As String)
         Me._Modules = Value
      End Set
   End Property
   Public Property InsStatus() As String
      Get
         Return Me._InsStatus
      End Get
      Set(ByVal Value As String)
         Me._InsStatus = Value
      End Set
   End Property
   Public Property InsuranceDate() As Date
      Get
         Return Me._InsuranceDate
      End Get
      Set(ByVal Value As Date)
         Me._InsuranceDate = Value
      End Set
   End Property
   Public Property EditDate() As Date
      Get
         Return Me._EditDate
      End Get
      Set(ByVal Value As Date)
         Me._EditDate = Value
      End Set
   End Property
   Public Property InsuranceNo() As String
      Get
         Return Me._InsuranceNo
      End Get
      Set(ByVal Value As String)
         Me._InsuranceNo = Value
      End Set
   End Property
   Public Property HospitalCode() As String
      Get
         Return Me._HospitalCode
      End Get
      Set(ByVal Value As String)
         Me._HospitalCode = Value
      End Set
   End Property
   Public Property BatchNo() As String
      Get
         Return Me._BatchNo
      End Get
      Set(ByVal Value As String)
         Me._BatchNo = Value
      End Set
   End Property
   Public Property InsSeqNo() As Int64
      Get
         Return Me._InsSeqNo
      End Get
      Set(ByVal Value As Int64)
         Me._InsSeqNo = Value
      End Set
   End Property
   Public Property Remarks() As String
      Get
         Return Me._Remarks
      End Get
      Set(ByVal Value As String)
         Me._Remarks = Value
      End Set
   End Property
   ''' <summary>
   ''' The setter stores the value as is. A Double holds a decimal amount such as 0.1 only
   ''' approximately, so equality tests between computed amounts can miss by a tiny fraction.
   ''' </summary>
   Public Property SubmittedAmount() As Double
      Get
         Return Me._SubmittedAmount
      End Get
      Set(ByVal Value As Double)
         Me._SubmittedAmount = Value
      End Set
   End Property
   Public Property WriteOffAmount() As Double
      Get
         Return Me._WriteOffAmount
      End Get
      Set(ByVal Value As Double)
         Me._WriteOffAmount = Value
      End Set
   End Property
   Public Property SettledAmount() As Double
      Get
         Return Me._SettledAmount
      End Get
      Set(ByVal Value As Double)
         Me._SettledAmount = Value
      End Set
   End Property
   Public Property RejecteAmount() As Double
      Get
         Return Me._RejecteAmount
      End Get
      Set(ByVal Value As Double)
         Me._RejecteAmount = Value
      End Set
   End Property
   Public Property InsuranceHospitalCode() As String
      Get
         Return Me._InsuranceHospitalCode
      End Get
      Set(ByVal Value As String)
         Me._InsuranceHospitalCode = Value
      End Set
   End Property
   Public Property InsType() As String
      Get
         Return Me._InsType
      End Get
      Set(ByVal Value As String)
         Me._InsType = Value
      End Set
   End Property
   Public Property TopUpBill() As String
      Get
         Return Me._TopUpBill
      End Get
      Set(ByVal Value As String)
         Me._TopUpBill = Value
      End Set
   End Property
#End Region


End Class
