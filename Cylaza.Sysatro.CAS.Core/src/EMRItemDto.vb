''' <summary>
''' Holds one item as plain properties over private fields, with no logic: a description, an
''' EMRItemType category, two usage counts, remarks, a period with a PeriodTypes unit, an active
''' flag, an entry date, EdnRepKey and a sort order. It is NotInheritable, so it cannot be a base
''' class, and it derives from DTO. Text fields start empty, and the enum, numeric, Boolean and Date
''' fields take their type defaults. As a result, a new instance has ItemType and PeriodType equal
''' to 0, which names no member of either enum.
''' </summary>
Public NotInheritable Class EMRItemDto
    Inherits DTO

    Private _SerialNo As String = ""
    Private _Description As String = ""
    ''' <summary>
    ''' Stays 0 until set, which is outside the 1 to 8 range the EMRItemType members cover, so
    ''' Enum.IsDefined reports it as undefined.
    ''' </summary>
    Private _ItemType As EMRItemType
    Private _UsedNo As Integer
    Private _UsedYes As Integer
    Private _Remarks As String = ""
    Private _Period As Integer
    Private _PeriodType As PeriodTypes
    Private _Active As Boolean
    ''' <summary>
    ''' Holds Date.MinValue (1 January of year 1) until a caller sets it.
    ''' </summary>
    Private _EntryDate As Date
    Private _EdnRepKey As String = ""
    ''' <summary>
    ''' Numeric, so 10 sorts after 9; a new instance has 0.
    ''' </summary>
    Private _SortOrder As Long

    ''' <summary>
    ''' Each member has an explicit value, so the stored numbers stay the same if members are
    ''' reordered.
    ''' </summary>
    Public Enum EMRItemType
        Complaint = 1
        HistoryComplaint = 2
        MedicalHistory = 3
        SurgicalHistory = 4
        ReviewOfSystem = 5
        PhysicalExamination = 6
        SocialHistory = 7
        ReportsAndNotes = 8
    End Enum

    ''' <summary>
    ''' Each plural member equals its singular one, so Hours = Hour compares True and both are
    ''' stored as 1. Turning a value back into a name with ToString may give either spelling, so
    ''' compare values, not names.
    ''' </summary>
    Public Enum PeriodTypes
        Hour = 1
        Day = 2
        Week = 3
        Month = 4
        Year = 5
        ' The plural names the data and domain layers use for the same values.
        Hours = Hour
        Days = Day
        Weeks = Week
        Months = Month
        Years = Year
    End Enum

    Public Property SerialNo() As String
        Get
            Return Me._SerialNo
        End Get
        Set(ByVal value As String)
            Me._SerialNo = value
        End Set
    End Property

    Public Property Description() As String
        Get
            Return Me._Description
        End Get
        Set(ByVal value As String)
            Me._Description = value
        End Set
    End Property

    Public Property ItemType() As EMRItemType
        Get
            Return Me._ItemType
        End Get
        Set(ByVal value As EMRItemType)
            Me._ItemType = value
        End Set
    End Property

    Public Property UsedNo() As Integer
        Get
            Return Me._UsedNo
        End Get
        Set(ByVal value As Integer)
            Me._UsedNo = value
        End Set
    End Property

    Public Property UsedYes() As Integer
        Get
            Return Me._UsedYes
        End Get
        Set(ByVal value As Integer)
            Me._UsedYes = value
        End Set
    End Property

    Public Property Remarks() As String
        Get
            Return Me._Remarks
        End Get
        Set(ByVal value As String)
            Me._Remarks = value
        End Set
    End Property

    Public Property Period() As Integer
        Get
            Return Me._Period
        End Get
        Set(ByVal value As Integer)
            Me._Period = value
        End Set
    End Property

    Public Property PeriodType() As PeriodTypes
        Get
            Return Me._PeriodType
        End Get
        Set(ByVal value As PeriodTypes)
            Me._PeriodType = value
        End Set
    End Property

    Public Property Active() As Boolean
        Get
            Return Me._Active
        End Get
        Set(ByVal value As Boolean)
            Me._Active = value
        End Set
    End Property

    Public Property EntryDate() As Date
        Get
            Return Me._EntryDate
        End Get
        Set(ByVal value As Date)
            Me._EntryDate = value
        End Set
    End Property

    Public Property EdnRepKey() As String
        Get
            Return Me._EdnRepKey
        End Get
        Set(ByVal value As String)
            Me._EdnRepKey = value
        End Set
    End Property
    Public Property SortOrder() As Long
        Get
            Return _SortOrder
        End Get
        Set(ByVal value As Long)
            _SortOrder = value
        End Set
    End Property
End Class
