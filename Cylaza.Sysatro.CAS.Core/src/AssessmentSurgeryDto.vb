''' <summary>
''' Holds one surgery line as plain get/set properties, each reading and writing only its own
''' backing field, with no validation, conversion or derived values. It carries an AssessmentCode,
''' as PAssessmentDto does, and PAssessmentDto keeps objects of this type in its AssSurgeryDtoList.
''' Strings start as empty strings and amounts as 0.0, so a fresh instance reads blank rather than
''' Nothing. AssSurgerySlNo and AssessmentCode start at 0, and AssSurgeryExptDate starts at
''' Date.MinValue. The class derives from DTO and is NotInheritable.
''' </summary>
Public NotInheritable Class AssessmentSurgeryDto
    Inherits DTO

    Private _AssSurgerySlNo As Long
    Private _AssessmentCode As Long
    ''' <summary>
    ''' This field has no initializer, so it reads Date.MinValue until it is set; assigning Nothing
    ''' also yields Date.MinValue, so that value is the only "unset" marker a caller can test for.
    ''' </summary>
    Private _AssSurgeryExptDate As Date
    Private _SurgeryCode As String = ""
    Private _SurgeryDesc As String = ""
    Private _AnathesiaType As String = ""
    Private _AnathesiaCode As String = ""
    Private _RoomCatCode As String = ""
    ''' <summary>
    ''' TotalAmount is stored exactly as given; nothing in this class adds AnesthesiaCharge,
    ''' TheatreCharge or any other amount into it, so setting those charges leaves it unchanged.
    ''' </summary>
    Private _TotalAmount As Double = 0.0
    Private _SurgenCode As String = ""
    Private _SurgName As String = ""
    ''' <summary>
    ''' The balance is likewise independent: no code here subtracts anything from TotalAmount to
    ''' produce it, so it changes only when it is assigned directly.
    ''' </summary>
    Private _SurgeryBalenceAmount As Double = 0.0

    Private _AnesthesiaCharge As Double = 0.0
    Private _TheatreCharge As Double = 0.0

    Public Property AssSurgerySlNo() As Long
        Get
            Return Me._AssSurgerySlNo
        End Get
        Set(ByVal value As Long)
            Me._AssSurgerySlNo = value
        End Set
    End Property
    Public Property AssessmentCode() As Long
        Get
            Return Me._AssessmentCode
        End Get
        Set(ByVal value As Long)
            Me._AssessmentCode = value
        End Set
    End Property
    Public Property AssSurgeryExptDate() As Date
        Get
            Return Me._AssSurgeryExptDate
        End Get
        Set(ByVal value As Date)
            Me._AssSurgeryExptDate = value
        End Set
    End Property
    Public Property SurgeryCode() As String
        Get
            Return Me._SurgeryCode
        End Get
        Set(ByVal value As String)
            ' Assigning Nothing replaces the empty-string default, so a string property is only
            ' guaranteed non-null on an instance whose setters have not been called.
            Me._SurgeryCode = value
        End Set
    End Property
    Public Property SurgeryDesc() As String
        Get
            Return Me._SurgeryDesc
        End Get
        Set(ByVal value As String)
            Me._SurgeryDesc = value
        End Set
    End Property
    Public Property AnathesiaType() As String
        Get
            Return Me._AnathesiaType
        End Get
        Set(ByVal value As String)
            Me._AnathesiaType = value
        End Set
    End Property
    Public Property AnathesiaCode() As String
        Get
            Return Me._AnathesiaCode
        End Get
        Set(ByVal value As String)
            Me._AnathesiaCode = value
        End Set
    End Property
    Public Property RoomCatCode() As String
        Get
            Return Me._RoomCatCode
        End Get
        Set(ByVal value As String)
            Me._RoomCatCode = value
        End Set
    End Property
    Public Property TotalAmount() As Double
        Get
            Return Me._TotalAmount
        End Get
        Set(ByVal value As Double)
            Me._TotalAmount = value
        End Set
    End Property
    Public Property SurgenCode() As String
        Get
            Return Me._SurgenCode
        End Get
        Set(ByVal value As String)
            Me._SurgenCode = value
        End Set
    End Property
    Public Property SurgName() As String
        Get
            Return Me._SurgName
        End Get
        Set(ByVal value As String)
            Me._SurgName = value
        End Set
    End Property
    Public Property SurgeryBalenceAmount() As Double
        Get
            Return Me._SurgeryBalenceAmount
        End Get
        Set(ByVal value As Double)
            Me._SurgeryBalenceAmount = value
        End Set
    End Property
    Public Property AnesthesiaCharge() As Double
        Get
            Return Me._AnesthesiaCharge
        End Get
        Set(ByVal value As Double)
            Me._AnesthesiaCharge = value
        End Set
    End Property
    Public Property TheatreCharge() As Double
        Get
            Return Me._TheatreCharge
        End Get
        Set(ByVal value As Double)
            Me._TheatreCharge = value
        End Set
    End Property
End Class
