''' <summary>
''' Carries one procedure request line: patient, doctor, bed and unit identifiers, procedure and lab
''' codes, quantity and price, several dates, and flags that callers set to mark what should be done
''' with the line. Every property reads and writes its field directly with no checks, so all
''' consistency rules lie with the code that fills and reads it. Until assigned, strings are Nothing
''' except ModuleCode, CancelReason, PackageCode and Remarks, which start as "". Dates are
''' Date.MinValue, ItemSlno and UnitAmount are 0, and every Boolean flag is False.
''' </summary>
Public NotInheritable Class ProcedureRequestDto
    Inherits DTO

#Region " Field Declaration "
    Private _PatientNo As String

    Private _DoctorCode As String

    Private _IpNo As String

    Private _BedCode As String

    Private _OuCode As String

    Private _Priority As String

    Private _PPCCode As String

    Private _PCCode As String

    Private _ProcCode As String
    ''' <summary>
    ''' The ProcCode setter never updates _ProcCodeOld, so a caller that changes the procedure must
    ''' copy the earlier code here itself if the old value is needed.
    ''' </summary>
    Private _ProcCodeOld As String

    Private _PickUpBy As String

    ''' <summary>
    ''' PicupDate, ProcedureDate, ReqDate and FutureReqDate are Dates, so unset ones hold
    ''' Date.MinValue. Nothing orders them, so a FutureReqDate earlier than ReqDate is stored
    ''' unchanged.
    ''' </summary>
    Private _PicupDate As Date

    Private _PicupTimeCode As String

    ''' <summary>
    ''' Qty is a String while UnitAmount is a Double, so a total needs a conversion first: Qty "3"
    ''' with UnitAmount 150.5 gives CDbl("3") * 150.5 = 451.5. A non-numeric Qty such as "two" makes
    ''' CDbl throw InvalidCastException.
    ''' </summary>
    Private _Qty As String

    Private _UnitAmount As Double

    Private _LabCode As String

    Private _ProcedureDate As Date

    Private _ProcedureNo As String

    'These properties helps us to find actions required for this dto
    Private _IsEdited As Boolean

    ''' <summary>
    ''' The three action flags are independent Booleans and all are False on a new instance. Nothing
    ''' stops IsEdited and IsRemoved from both being True, so the code that reads them decides which
    ''' one takes precedence.
    ''' </summary>
    Private _IsRemoved As Boolean

    Private _IsSaved As Boolean
    Private _Proc_Slno As String
    ''' <summary>
    ''' ModuleCode starts as "" while most other strings here start as Nothing, so
    ''' String.IsNullOrEmpty covers both unset states in one test.
    ''' </summary>
    Private _ModuleCode As String = ""
    Private _VISIT_SLNO As String
    Private _CancelReason As String = ""
    Private _LabType As String
    ''' <summary>
    ''' LabRequestSend starts as False and only callers change it; assigning LabCode or LabType does
    ''' not set it.
    ''' </summary>
    Private _LabRequestSend As Boolean = False
    Private _ItemSlno As Long '' For redirection identity
    Private _ReqDate As Date
    Private _PackageCode As String = ""
    Private _Remarks As String = ""
    Private _FutureReqDate As Date
#End Region

#Region " Properties "

    Public Property PatientNo() As String
        Get
            Return _PatientNo
        End Get
        Set(ByVal value As String)
            _PatientNo = value
        End Set
    End Property

    Public Property DoctorCode() As String
        Get
            Return _DoctorCode
        End Get
        Set(ByVal value As String)
            _DoctorCode = value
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
    Public Property BedCode() As String
        Get
            Return _BedCode
        End Get
        Set(ByVal value As String)
            _BedCode = value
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

    Public Property Priority() As String
        Get
            Return _Priority
        End Get
        Set(ByVal value As String)
            _Priority = value
        End Set
    End Property

    Public Property PPCCode() As String
        Get
            Return _PPCCode
        End Get
        Set(ByVal value As String)
            _PPCCode = value
        End Set
    End Property

    Public Property PCCode() As String
        Get
            Return _PCCode
        End Get
        Set(ByVal value As String)
            _PCCode = value
        End Set
    End Property

    Public Property ProcCode() As String
        Get
            Return _ProcCode
        End Get
        Set(ByVal value As String)
            _ProcCode = value
        End Set
    End Property

    Public Property ProcCodeOld() As String
        Get
            Return _ProcCodeOld
        End Get
        Set(ByVal value As String)
            _ProcCodeOld = value
        End Set
    End Property

    Public Property PickUpBy() As String
        Get
            Return _PickUpBy
        End Get
        Set(ByVal value As String)
            _PickUpBy = value
        End Set
    End Property

    Public Property PicupDate() As Date
        Get
            Return _PicupDate
        End Get
        Set(ByVal value As Date)
            _PicupDate = value
        End Set
    End Property

    Public Property PicupTimeCode() As String
        Get
            Return _PicupTimeCode
        End Get
        Set(ByVal value As String)
            _PicupTimeCode = value
        End Set
    End Property

    Public Property Qty() As String
        Get
            Return _Qty
        End Get
        Set(ByVal value As String)
            _Qty = value
        End Set
    End Property

    ''' <summary>
    ''' UnitAmount is a Double, so sums of amounts can pick up binary rounding: 0.1 + 0.2 gives
    ''' 0.30000000000000004.
    ''' </summary>
    Public Property UnitAmount() As Double
        Get
            Return _UnitAmount
        End Get
        Set(ByVal value As Double)
            _UnitAmount = value
        End Set
    End Property

    Public Property LabCode() As String
        Get
            Return _LabCode
        End Get
        Set(ByVal value As String)
            _LabCode = value
        End Set
    End Property

    Public Property ProcedureDate() As Date
        Get
            Return _ProcedureDate
        End Get
        Set(ByVal value As Date)
            _ProcedureDate = value
        End Set
    End Property

    Public Property ProcedureNo() As String
        Get
            Return _ProcedureNo
        End Get
        Set(ByVal value As String)
            _ProcedureNo = value
        End Set
    End Property

    ''' <summary>
    ''' Reading IsEdited, IsRemoved or IsSaved has no side effect, so a caller that has acted on the
    ''' line must reset the flags itself if the same instance is reused.
    ''' </summary>
    Public Property IsEdited() As Boolean
        Get
            Return _IsEdited
        End Get
        Set(ByVal value As Boolean)
            _IsEdited = value
        End Set
    End Property

    Public Property IsRemoved() As Boolean
        Get
            Return _IsRemoved
        End Get
        Set(ByVal value As Boolean)
            _IsRemoved = value
        End Set
    End Property

    Public Property IsSaved() As Boolean
        Get
            Return _IsSaved
        End Get
        Set(ByVal value As Boolean)
            _IsSaved = value
        End Set
    End Property
    Public Property Proc_Slno() As String
        Get
            Return _Proc_Slno
        End Get
        Set(ByVal value As String)
            _Proc_Slno = value
        End Set
    End Property
    Public Property ModuleCode() As String
        Get
            Return _ModuleCode
        End Get
        Set(ByVal value As String)
            _ModuleCode = value
        End Set
    End Property
    ''' <summary>
    ''' VISIT_SLNO is a String, so leading zeros are kept and "007" and "7" compare as unequal.
    ''' </summary>
    Public Property VISIT_SLNO() As String
        Get
            Return _VISIT_SLNO
        End Get
        Set(ByVal value As String)
            _VISIT_SLNO = value
        End Set
    End Property
    Public Property CancelReason() As String
        Get
            Return _CancelReason
        End Get
        Set(ByVal value As String)
            _CancelReason = value
        End Set
    End Property
    Public Property LabType() As String
        Get
            Return _LabType
        End Get
        Set(ByVal value As String)
            _LabType = value
        End Set
    End Property
    Public Property LabRequestSend() As Boolean
        Get
            Return _LabRequestSend
        End Get
        Set(ByVal value As Boolean)
            _LabRequestSend = value
        End Set
    End Property
    ''' <summary>
    ''' ItemSlno is a Long, while Proc_Slno and VISIT_SLNO are Strings, so comparing it with either
    ''' of them needs a conversion.
    ''' </summary>
    Public Property ItemSlno() As Long '' For redirection identity
        Get
            Return _ItemSlno
        End Get
        Set(ByVal value As Long)
            _ItemSlno = value
        End Set
    End Property

    Public Property ReqDate() As Date
        Get
            Return _ReqDate
        End Get
        Set(ByVal value As Date)
            _ReqDate = value
        End Set
    End Property
    Public Property PackageCode() As String
        Get
            Return _PackageCode
        End Get
        Set(ByVal value As String)
            _PackageCode = value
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

    Public Property FutureReqDate() As Date
        Get
            Return _FutureReqDate
        End Get
        Set(ByVal value As Date)
            _FutureReqDate = value
        End Set
    End Property
#End Region

End Class
