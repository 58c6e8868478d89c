''' <summary>
''' Carries one row of investigation data as a plain property bag: keys, codes, dates, a rate, text
''' flags and two child lists. No property validates or transforms its value; each getter returns
''' its backing field and each setter overwrites it, so any rule about codes, flags or dates is kept
''' by the callers. The two list properties start as empty lists and hand out the live instance, so
''' a caller that adds to them changes this object directly.
''' </summary>
Public Class IpInvestigationDTO

    ''' <summary>
    ''' Integer fields that are never set read as 0, and String fields without an initializer read
    ''' as Nothing, so callers must check for Nothing before calling string methods on them.
    ''' </summary>
    Private _OpnKey As Integer
    Private _IPNo As String
    Private _PatientNo As String
    ''' <summary>
    ''' Date fields without an initializer hold the default Date value, midnight on 1 January of
    ''' year 1, until assigned; callers can compare against Date.MinValue to detect an unset date.
    ''' </summary>
    Private _VisitDate As Date
    Private _DocCode As String
    Private _ProcedureCode As String
    Private _VisitOrder As Integer
    ''' <summary>
    ''' _view starts as "N", and _Billed does likewise below, so a new row reports "N" for both
    ''' without any assignment; the setters accept any string, not only single letters.
    ''' </summary>
    Private _view As String = "N"
    Private _BMCSlno As String
    Private _Billed As String = "N"
    Private _OutletCode As String
    Private _PickUp As String
    Private _ProcedureName As String
    Private _Outletcode1 As String
    Private _Serialno As Integer
    Private _InvgstKey As Integer
    ''' <summary>
    ''' Rate is a Double, so it is held in binary floating point and sums can pick up small
    ''' differences, for example 0.1 + 0.2 gives 0.30000000000000004 rather than exactly 0.3.
    ''' </summary>
    Private _Rate As Double
    Private _ApprovalReq As String
    Private _CVSlno As String
    Private _TRSlno As String
    Private _Remarks As String
    Private _Schemecode As String
    Private _InsuranceSlno As String
    ''' <summary>
    ''' ItemEditted and Removed are Booleans that default to False, unlike view and Billed, which
    ''' hold their flag as text.
    ''' </summary>
    Private _ItemEditted As Boolean
    Private _Removed As Boolean
    Private _UserCode As String
    Private _InsuranceCoverd As String
    Private _RoomCode As String
    ''' <summary>
    ''' FutureReqDate, Requesteddate and VisitDate are independent; nothing in this class keeps them
    ''' in any order relative to one another.
    ''' </summary>
    Private _FutureReqDate As Date
    Private _Requesteddate As Date
    Private _PRSlno As String
    Private _ProcdPriority As String
    ''' <summary>
    ''' Created together with the instance, so lstPathology returns an empty list, not Nothing, for
    ''' a new row; it becomes Nothing only if a caller assigns Nothing through the setter.
    ''' </summary>
    Private _lstPathology As New List(Of PathologyDTO)
    ''' <summary>
    ''' Starts as "" rather than Nothing, unlike most other strings in this class.
    ''' </summary>
    Private _DocRateEdited As String = ""
    ''' <summary>
    ''' Created empty with the instance, on the same terms as _lstPathology.
    ''' </summary>
    Private _RadChecklist As New List(Of RadChecklist)

    Public Property OpnKey() As Integer
        Get
            Return _OpnKey
        End Get
        Set(ByVal value As Integer)
            _OpnKey = value
        End Set
    End Property

    Public Property IPNo() As String
        Get
            Return _IPNo
        End Get
        Set(ByVal value As String)
            _IPNo = value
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

    Public Property VisitDate() As Date
        Get
            Return _VisitDate
        End Get
        Set(ByVal value As Date)
            _VisitDate = value
        End Set
    End Property

    Public Property DocCode() As String
        Get
            Return _DocCode
        End Get
        Set(ByVal value As String)
            _DocCode = value
        End Set
    End Property

    Public Property ProcedureCode() As String
        Get
            Return _ProcedureCode
        End Get
        Set(ByVal value As String)
            _ProcedureCode = value
        End Set
    End Property

    Public Property VisitOrder() As Integer
        Get
            Return _VisitOrder
        End Get
        Set(ByVal value As Integer)
            _VisitOrder = value
        End Set
    End Property

    Public Property view() As String
        Get
            Return _view
        End Get
        Set(ByVal value As String)
            _view = value
        End Set
    End Property

    Public Property BMCSlno() As String
        Get
            Return _BMCSlno
        End Get
        Set(ByVal value As String)
            _BMCSlno = value
        End Set
    End Property

    Public Property Billed() As String
        Get
            Return _Billed
        End Get
        Set(ByVal value As String)
            _Billed = value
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

    Public Property PickUp() As String
        Get
            Return _PickUp
        End Get
        Set(ByVal value As String)
            _PickUp = value
        End Set
    End Property

    Public Property ProcedureName() As String
        Get
            Return _ProcedureName
        End Get
        Set(ByVal value As String)
            _ProcedureName = value
        End Set
    End Property


    Public Property Outletcode1() As String
        Get
            Return _Outletcode1
        End Get
        Set(ByVal value As String)
            _Outletcode1 = value
        End Set
    End Property
    Public Property Serialno() As Integer
        Get
            Return _Serialno
        End Get
        Set(ByVal value As Integer)
            _Serialno = value
        End Set
    End Property

    Public Property InvgstKey() As Integer
        Get
            Return _InvgstKey
        End Get
        Set(ByVal value As Integer)
            _InvgstKey = value
        End Set
    End Property

    Public Property Rate() As Double
        Get
            Return _Rate
        End Get
        Set(ByVal value As Double)
            _Rate = value
        End Set
    End Property

    Public Property ApprovalReq() As String
        Get
            Return _ApprovalReq
        End Get
        Set(ByVal value As String)
            _ApprovalReq = value
        End Set
    End Property

    Public Property CVSlno() As String
        Get
            Return _CVSlno
        End Get
        Set(ByVal value As String)
            _CVSlno = value
        End Set
    End Property

    Public Property TRSlno() As String
        Get
            Return _TRSlno
        End Get
        Set(ByVal value As String)
            _TRSlno = value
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
    Public Property Schemecode() As String
        Get
            Return _Schemecode
        End Get
        Set(ByVal value As String)
            _Schemecode = value
        End Set
    End Property

    Public Property InsuranceSlno() As String
        Get
            Return _InsuranceSlno
        End Get
        Set(ByVal value As String)
            _InsuranceSlno = value
        End Set
    End Property

    Public Property ItemEditted() As Boolean
        Get
            Return _ItemEditted
        End Get
        Set(ByVal value As Boolean)
            _ItemEditted = value
        End Set
    End Property

    Public Property Removed() As Boolean
        Get
            Return _Removed
        End Get
        Set(ByVal value As Boolean)
            _Removed = value
        End Set
    End Property

    Public Property UserCode() As String
        Get
            Return _UserCode
        End Get
        Set(ByVal value As String)
            _UserCode = value
        End Set
    End Property

    Public Property InsuranceCoverd() As String
        Get
            Return _InsuranceCoverd
        End Get
        Set(ByVal value As String)
            _InsuranceCoverd = value
        End Set
    End Property

    Public Property RoomCode() As String
        Get
            Return _RoomCode
        End Get
        Set(ByVal value As String)
            _RoomCode = value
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

    Public Property Requesteddate() As Date
        Get
            Return _Requesteddate
        End Get
        Set(ByVal value As Date)
            _Requesteddate = value
        End Set
    End Property

    Public Property PRSlno() As String
        Get
            Return _PRSlno
        End Get
        Set(ByVal value As String)
            _PRSlno = value
        End Set
    End Property

    Public Property ProcdPriority() As String
        Get
            Return _ProcdPriority
        End Get
        Set(ByVal value As String)
            _ProcdPriority = value
        End Set
    End Property
    ''' <summary>
    ''' The getter returns the stored list itself, not a copy, so Add or Remove on the result
    ''' changes this object; the setter replaces the reference, and the earlier list is no longer
    ''' reachable through this property.
    ''' </summary>
    Public Property lstPathology() As List(Of PathologyDTO)
        Get
            Return _lstPathology
        End Get
        Set(ByVal value As List(Of PathologyDTO))
            _lstPathology = value
        End Set
    End Property

    Public Property DocRateEdited() As String
        Get
            Return _DocRateEdited
        End Get
        Set(ByVal value As String)
            _DocRateEdited = value
        End Set
    End Property

    ''' <summary>
    ''' Behaves like lstPathology: the live list is returned, and assigning a new list swaps the
    ''' reference rather than merging items.
    ''' </summary>
    Public Property RadChecklist() As List(Of RadChecklist)
        Get
            Return _RadChecklist
        End Get
        Set(ByVal value As List(Of RadChecklist))
            _RadChecklist = value
        End Set
    End Property

End Class
