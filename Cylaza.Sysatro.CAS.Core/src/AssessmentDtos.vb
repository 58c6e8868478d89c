''' <summary>
''' Three sealed property bags hold assessment lines: room lines, a smaller room record used for
''' recalculation, and investigation lines. Each property reads and writes its own private field.
''' None of them validates, converts or raises change notice, so any rule that spans lines belongs
''' to the caller, such as lines sharing one AssessmentCode. AssessmentCode is the only property all
''' three classes share. Each class also has its own serial-number property. String fields start as
''' empty text and numeric fields as zero, so a new object returns no Nothing until a caller assigns
''' one.
''' </summary>
Public NotInheritable Class AssessmentRoomsDto
    Inherits DTO
    Public Sub New()
    End Sub
    Private _AssRoomSlNo As Long
    Private _AssessmentCode As Long
    Private _AssessmentRoomDet As String = ""
    Private _AssessmentRoomCode As String = ""
    ''' <summary>
    ''' AssessmentRoomDays has no initializer, but an Integer still defaults to 0, so a new room
    ''' line reads as zero days.
    ''' </summary>
    Private _AssessmentRoomDays As Integer
    Private _AssessmentRoomRate As Double = 0
    ''' <summary>
    ''' TotalAmount is stored on its own and never derived here. Setting AssessmentRoomDays to 3 and
    ''' AssessmentRoomRate to 150 leaves TotalAmount at 0 until the caller assigns 450.
    ''' </summary>
    Private _TotalAmount As Double = 0
    Public Property AssRoomSlNo() As Long
        Get
            Return _AssRoomSlNo
        End Get
        Set(ByVal value As Long)
            ' VB names are not case-sensitive, so Value here is the setter's value parameter, as
            ' in every setter of this file.
            _AssRoomSlNo = Value
        End Set
    End Property
    Public Property AssessmentCode() As Long
        Get
            Return _AssessmentCode
        End Get
        Set(ByVal value As Long)
            _AssessmentCode = Value
        End Set
    End Property
    Public Property AssessmentRoomDet() As String
        Get
            Return _AssessmentRoomDet
        End Get
        Set(ByVal value As String)
            _AssessmentRoomDet = Value
        End Set
    End Property
    Public Property AssessmentRoomCode() As String
        Get
            Return _AssessmentRoomCode
        End Get
        Set(ByVal value As String)
            _AssessmentRoomCode = Value
        End Set
    End Property
    Public Property AssessmentRoomDays() As Integer
        Get
            Return _AssessmentRoomDays
        End Get
        Set(ByVal value As Integer)
            _AssessmentRoomDays = Value
        End Set
    End Property
    Public Property AssessmentRoomRate() As Double
        Get
            Return _AssessmentRoomRate
        End Get
        Set(ByVal value As Double)
            _AssessmentRoomRate = Value
        End Set
    End Property
    Public Property TotalAmount() As Double
        Get
            Return _TotalAmount
        End Get
        Set(ByVal value As Double)
            _TotalAmount = Value
        End Set
    End Property
End Class
''' <summary>
''' This class carries four of the room line's properties under the same names. It leaves out the
''' days, the rate and the detail text. Nothing here copies values to or from AssessmentRoomsDto, so
''' callers map the four properties themselves.
''' </summary>
Public NotInheritable Class AssessmentRecalculateReferenceDto
    Inherits DTO
    Public Sub New()
    End Sub
    Private _AssRoomSlNo As Long
    Private _AssessmentCode As Long
    Private _AssessmentRoomCode As String = ""
    Private _TotalAmount As Double = 0
    Public Property AssRoomSlNo() As Long
        Get
            Return _AssRoomSlNo
        End Get
        Set(ByVal value As Long)
            _AssRoomSlNo = Value
        End Set
    End Property
    Public Property AssessmentCode() As Long
        Get
            Return _AssessmentCode
        End Get
        Set(ByVal value As Long)
            _AssessmentCode = Value
        End Set
    End Property
    Public Property AssessmentRoomCode() As String
        Get
            Return _AssessmentRoomCode
        End Get
        Set(ByVal value As String)
            _AssessmentRoomCode = Value
        End Set
    End Property
    Public Property TotalAmount() As Double
        Get
            Return _TotalAmount
        End Get
        Set(ByVal value As Double)
            _TotalAmount = Value
        End Set
    End Property
End Class
''' <summary>
''' An investigation line has a code, a description and one TotalAmount, with no days or rate. The
''' amount is the only figure the caller supplies, and it is kept exactly as given.
''' </summary>
Public NotInheritable Class AssessmentInvestigationDto
    Inherits DTO
    Public Sub New()
    End Sub
    Private _AssInvestSlNo As Long
    Private _AssessmentCode As Long
    Private _InvestigationCode As String = ""
    Private _InvestigationDesc As String = ""
    Private _TotalAmount As Double = 0
    Public Property AssInvestSlNo() As Long
        Get
            Return _AssInvestSlNo
        End Get
        Set(ByVal value As Long)
            _AssInvestSlNo = Value
        End Set
    End Property
    Public Property AssessmentCode() As Long
        Get
            Return _AssessmentCode
        End Get
        Set(ByVal value As Long)
            _AssessmentCode = Value
        End Set
    End Property
    Public Property InvestigationCode() As String
        Get
            Return _InvestigationCode
        End Get
        Set(ByVal value As String)
            _InvestigationCode = Value
        End Set
    End Property
    Public Property InvestigationDesc() As String
        Get
            Return _InvestigationDesc
        End Get
        Set(ByVal value As String)
            _InvestigationDesc = Value
        End Set
    End Property
    Public Property TotalAmount() As Double
        Get
            Return _TotalAmount
        End Get
        Set(ByVal value As Double)
            _TotalAmount = Value
        End Set
    End Property
End Class
