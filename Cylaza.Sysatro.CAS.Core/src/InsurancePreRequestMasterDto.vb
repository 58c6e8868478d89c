''' <summary>
''' A sealed, mutable record in which every private field is surfaced by a public read/write
''' property that returns or stores it unchanged. There are no checks, conversions or links between
''' fields. Unlike the other two classes shown, it does not inherit DTO, so it cannot be passed
''' where a DTO is expected. Unset members keep their type defaults: Nothing for strings, 0 for
''' Int64 and Double, and Date.MinValue for the five Date fields.
''' </summary>
Public NotInheritable Class InsurancePreRequestMasterDto

#Region "Variables_Auto_Generated_Do-Not_Edit"
   ''' <summary>
   ''' InsurancePreReqSlNo is Int64, while PreReqNo beside it is a String. An unset serial reads as
   ''' 0, which cannot be told from an assigned 0.
   ''' </summary>
   Private _InsurancePreReqSlNo As Int64
   Private _PreReqNo As String
   ''' <summary>
   ''' PreReqDate, like every Date field here, is a value type and cannot hold Nothing. An instance
   ''' built without assigning it reports Date.MinValue.
   ''' </summary>
   Private _PreReqDate As Date
   Private _PatientNo As String
   Private _TpaCode As String
   Private _InsuranceCode As String
   Private _PolicyCode As String
   Private _PolicyType As String
   Private _PolicyNo As String
   ''' <summary>
   ''' PreReqAmount is a Double, but ApprovedAmnt further down is a String. Comparing the approved
   ''' amount with the requested one requires the caller to parse the text first, and nothing here
   ''' ensures that text is numeric.
   ''' </summary>
   Private _PreReqAmount As Double
   Private _PreReqUser As String
   Private _PreReqRemarks As String
   Private _PreReqStatus As String
   Private _ApprovedDate As Date
   Private _ApprovedAmnt As String
   Private _ApprovedUser As String
   Private _ApproveRemarks As String
   Private _EditDate As Date
   Private _EditUser As String
   ''' <summary>
   ''' The cancel fields (date, user, status and remarks) are independent of one another. Setting
   ''' CancelStatus does not stamp CancelDate or CancelUser, so callers must assign each one
   ''' themselves.
   ''' </summary>
   Private _CancelDate As Date
   Private _CancelUser As String
   Private _CancelStatus As String
   Private _CancelRemarks As String
   Private _Reason As String
   Private _DoctorCode As String
   ''' <summary>
   ''' NoOfDays and ExtNoOfDays are Int64 counts with no range check, so negative values are stored
   ''' as given.
   ''' </summary>
   Private _NoOfDays As Int64
   Private _ApproveCode As String
   Private _Type As String
   Private _BedCode As String
   ''' <summary>
   ''' The Ext fields sit alongside the original request fields rather than replacing them.
   ''' ExtAmount does not change PreReqAmount, and ExtNoOfDays does not change NoOfDays, so any
   ''' total is the caller's work. For example, NoOfDays 5 and ExtNoOfDays 3 stay 5 and 3 here, and
   ''' a combined 8 exists only if computed outside.
   ''' </summary>
   Private _ExtAmount As Double
   Private _ExtUser As String
   Private _ExtRemarks As String
   Private _ExtDate As Date
   Private _ExtNoOfDays As Int64
   Private _ExtendesStatus As String
   ''' <summary>
   ''' The Ins_ fields and ip_no are plain strings. Ins_SendFilePath and Ins_ApprFilePath hold text
   ''' only, with no check that the file exists.
   ''' </summary>
   Private _Ins_Send_Remarks As String
   Private _Ins_SendFilePath As String
   Private _Ins_ApprFilePath As String
   Private _Ins_queryAsked As String
   Private _Ins_queryReplied As String
   Private _Ins_queryAskTo As String
   Private _Ins_slno As String
   Private _ip_no As String

#End Region

#Region "Properties_Auto_Generated_Do-Not_Edit"

   ''' <summary>
   ''' The setter accepts any Int64, including 0 and negatives. Nothing here enforces uniqueness of
   ''' the serial across instances.
   ''' </summary>
   Public Property InsurancePreReqSlNo() As Int64
      Get
         Return Me._InsurancePreReqSlNo
      End Get
      Set(ByVal Value As Int64)
         Me._InsurancePreReqSlNo = Value
      End Set
   End Property
   Public Property PreReqNo() As String
      Get
         Return Me._PreReqNo
      End Get
      Set(ByVal Value As String)
         Me._PreReqNo = Value
      End Set
   End Property
   Public Property PreReqDate() As Date
      Get
         Return Me._PreReqDate
      End Get
      Set(ByVal Value As Date)
         Me._PreReqDate = Value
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
   Public Property TpaCode() As String
      Get
         Return Me._TpaCode
      End Get
      Set(ByVal Value As String)
         Me._TpaCode = Value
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
   Public Property PolicyCode() As String
      Get
         Return Me._PolicyCode
      End Get
      Set(ByVal Value As String)
         Me._PolicyCode = Value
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
   Public Property PolicyNo() As String
      Get
         Return Me._PolicyNo
      End Get
      Set(ByVal Value As String)
         Me._PolicyNo = Value
      End Set
   End Property
   Public Property PreReqAmount() As Double
      Get
         Return Me._PreReqAmount
      End Get
      Set(ByVal Value As Double)
         Me._PreReqAmount = Value
      End Set
   End Property
   Public Property PreReqUser() As String
      Get
         Return Me._PreReqUser
      End Get
      Set(ByVal Value As String)
         Me._PreReqUser = Value
      End Set
   End Property
   Public Property PreReqRemarks() As String
      Get
         Return Me._PreReqRemarks
      End Get
      Set(ByVal Value As String)
         Me._PreReqRemarks = Value
      End Set
   End Property
   Public Property PreReqStatus() As String
      Get
         Return Me._PreReqStatus
      End Get
      Set(ByVal Value As String)
         Me._PreReqStatus = Value
      End Set
   End Property
   ''' <summary>
   ''' ApprovedDate is stored independently of PreReqDate, and nothing keeps the approval on or
   ''' after the request date.
   ''' </summary>
   Public Property ApprovedDate() As Date
      Get
         Return Me._ApprovedDate
      End Get
      Set(ByVal Value As Date)
         Me._ApprovedDate = Value
      End Set
   End Property
   ''' <summary>
   ''' The getter returns the stored text untouched, with no trimming or number formatting applied.
   ''' </summary>
   Public Property ApprovedAmnt() As String
      Get
         Return Me._ApprovedAmnt
      End Get
      Set(ByVal Value As String)
         Me._ApprovedAmnt = Value
      End Set
   End Property
   Public Property ApprovedUser() As String
      Get
         Return Me._ApprovedUser
      End Get
      Set(ByVal Value As String)
         Me._ApprovedUser = Value
      End Set
   End Property
   Public Property ApproveRemarks() As String
      Get
         Return Me._ApproveRemarks
      End Get
      Set(ByVal Value As String)
         Me._ApproveRemarks = Value
      End Set
   End Property
   ''' <summary>
   ''' EditDate and EditUser change only when the caller sets them. No other property setter updates
   ''' them when a field changes.
   ''' </summary>
   Public Property EditDate() As Date
      Get
         Return Me._EditDate
      End Get
      Set(ByVal Value As Date)
         Me._EditDate = Value
      End Set
   End Property
   Public Property EditUser() As String
      Get
         Return Me._EditUser
      End Get
      Set(ByVal Value As String)
         Me._EditUser = Value
      End Set
   End Property
   Public Property CancelDate() As Date
      Get
         Return Me._CancelDate
      End Get
      Set(ByVal Value As Date)
         Me._CancelDate = Value
      End Set
   End Property
   Public Property CancelUser() As String
      Get
         Return Me._CancelUser
      End Get
      Set(ByVal Value As String)
         Me._CancelUser = Value
      End Set
   End Property
   Public Property CancelStatus() As String
      Get
         Return Me._CancelStatus
      End Get
      Set(ByVal Value As String)
         Me._CancelStatus = Value
      End Set
   End Property
   Public Property CancelRemarks() As String
      Get
         Return Me._CancelRemarks
      End Get
      Set(ByVal Value As String)
         Me._CancelRemarks = Value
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
   Public Property DoctorCode() As String
      Get
         Return Me._DoctorCode
      End Get
      Set(ByVal Value As String)
         Me._DoctorCode = Value
      End Set
   End Property
   Public Property NoOfDays() As Int64
      Get
         Return Me._NoOfDays
      End Get
      Set(ByVal Value As Int64)
         Me._NoOfDays = Value
      End Set
   End Property
   Public Property ApproveCode() As String
      Get
         Return Me._ApproveCode
      End Get
      Set(ByVal Value As String)
         Me._ApproveCode = Value
      End Set
   End Property
   Public Property Type() As String
      Get
         Return Me._Type
      End Get
      Set(ByVal Value As String)
         Me._Type = Value
      End Set
   End Property
   Public Property BedCode() As String
      Get
         Return Me._BedCode
      End Get
      Set(ByVal Value As String)
         Me._BedCode = Value
      End Set
   End Property
   Public Property ExtAmount() As Double
      Get
         Return Me._ExtAmount
      End Get
      Set(ByVal Value As Double)
         Me._ExtAmount = Value
      End Set
   End Property
   Public Property ExtUser() As String
      Get
         Return Me._ExtUser
      End Get
      Set(ByVal Value As String)
         Me._ExtUser = Value
      End Set
   End Property
   Public Property ExtRemarks() As String
      Get
         Return Me._ExtRemarks
      End Get
      Set(ByVal Value As String)
         Me._ExtRemarks = Value
      End Set
   End Property
   ''' <summary>
   ''' ExtDate likewise has no ordering check against PreReqDate or ApprovedDate.
   ''' </summary>
   Public Property ExtDate() As Date
      Get
         Return Me._ExtDate
      End Get
      Set(ByVal Value As Date)
         Me._ExtDate = Value
      End Set
   End Property
   Public Property ExtNoOfDays() As Int64
      Get
         Return Me._ExtNoOfDays
      End Get
      Set(ByVal Value As Int64)
         Me._ExtNoOfDays = Value
      End Set
   End Property
   ''' <summary>
   ''' ExtendesStatus is independent of PreReqStatus, and updating one never touches the other.
   ''' </summary>
   Public Property ExtendesStatus() As String
      Get
         Return Me._ExtendesStatus
      End Get
      Set(ByVal Value As String)
         Me._ExtendesStatus = Value
      End Set
   End Property

   Public Property Ins_Send_Remarks() As String
      Get
         Return Me._Ins_Send_Remarks
      End Get
      Set(ByVal Value As String)
         Me._Ins_Send_Remarks = Value
      End Set
   End Property

   Public Property Ins_SendFilePath() As String
      Get
         Return Me._Ins_SendFilePath
      End Get
      Set(ByVal Value As String)
         Me._Ins_SendFilePath = Value
      End Set
   End Property

   Public Property Ins_ApprFilePath() As String
      Get
         Return Me._Ins_ApprFilePath
      End Get
      Set(ByVal Value As String)
         Me._Ins_ApprFilePath = Value
      End Set
   End Property

   Public Property Ins_queryAsked() As String
      Get
         Return Me._Ins_queryAsked
      End Get
      Set(ByVal Value As String)
         Me._Ins_queryAsked = Value
      End Set
   End Property

   Public Property Ins_queryReplied() As String
      Get
         Return Me._Ins_queryReplied
      End Get
      Set(ByVal Value As String)
         Me._Ins_queryReplied = Value
      End Set
   End Property

   Public Property Ins_queryAskTo() As String
      Get
         Return Me._Ins_queryAskTo
      End Get
      Set(ByVal Value As String)
         Me._Ins_queryAskTo = Value
      End Set
   End Property

   Public Property Ins_slno() As String
      Get
         Return Me._Ins_slno
      End Get
      Set(ByVal Value As String)
         Me._Ins_slno = Value
      End Set
   End Property


   ''' <summary>
   ''' Like every other property in this class, it has no side effect beyond storing the value.
   ''' </summary>
   Public Property ip_no() As String
      Get
         Return Me._ip_no
      End Get
      Set(ByVal Value As String)
         Me._ip_no = Value
      End Set
   End Property


#End Region

End Class
