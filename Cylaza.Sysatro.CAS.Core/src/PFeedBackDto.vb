''' <summary>
''' Defines five sealed data holders for feedback ranks, groups, sub groups, forms and form option
''' rows. Each property is a plain get/set over a private field, with no checks. A FeedBackFormDto
''' carries its option rows in OptionsList, and each FeedBackFormDetlDto places itself by FormSlNo,
''' GroupID, SubGroupID and OptionSlNo, while PFeedBackSubGroupDto carries a GroupID; these links
''' are plain Long values that nothing here validates. PFeedBackRankDto alone does not inherit DTO.
''' Strings and OptionsList start as Nothing, Booleans as False, Longs as 0 and Dates as
''' Date.MinValue.
''' </summary>
Public NotInheritable Class PFeedBackRankDto
    Public Sub New()
    End Sub
    Public Property RankID() As Long
        Get
            Return m_RankID
        End Get
        Set(ByVal value As Long)
            m_RankID = value
        End Set
    End Property

    Private m_RankID As Long
    Public Property RankName() As String
        Get
            Return m_RankName
        End Get
        Set(ByVal value As String)
            m_RankName = value
        End Set
    End Property

    Private m_RankName As String
    Public Property RankShortName() As String
        Get
            Return m_RankShortName
        End Get
        Set(ByVal value As String)
            m_RankShortName = value
        End Set
    End Property

    Private m_RankShortName As String
    ''' <summary>
    ''' Kept as a String, so comparing or sorting ranks by this value is textual unless callers
    ''' convert it; for example "10" sorts before "9".
    ''' </summary>
    Public Property RankValue() As String
        Get
            Return m_RankValue
        End Get
        Set(ByVal value As String)
            m_RankValue = value
        End Set
    End Property

    Private m_RankValue As String
    ''' <summary>
    ''' A Boolean with no initializer, so a new rank reads False here until a caller sets it.
    ''' </summary>
    Public Property RankStatus() As Boolean
        Get
            Return m_RankStatus
        End Get
        Set(ByVal value As Boolean)
            m_RankStatus = value
        End Set
    End Property

    Private m_RankStatus As Boolean
End Class

''' <summary>
''' Its GroupID has the same name and type as the GroupID on PFeedBackSubGroupDto and
''' FeedBackFormDetlDto, but nothing in these classes checks that the values match.
''' </summary>
Public NotInheritable Class PFeedBackGroupDto
    Inherits DTO
    Public Sub New()
    End Sub
    Public Property GroupID() As Long
        Get
            Return m_GroupID
        End Get
        Set(ByVal value As Long)
            m_GroupID = value
        End Set
    End Property

    Private m_GroupID As Long
    Public Property GroupName() As String
        Get
            Return m_GroupName
        End Get
        Set(ByVal value As String)
            m_GroupName = value
        End Set
    End Property

    Private m_GroupName As String
    Public Property GroupShortName() As String
        Get
            Return m_GroupShortName
        End Get
        Set(ByVal value As String)
            m_GroupShortName = value
        End Set
    End Property

    Private m_GroupShortName As String
    Public Property GroupStatus() As Boolean
        Get
            Return m_GroupStatus
        End Get
        Set(ByVal value As Boolean)
            m_GroupStatus = value
        End Set
    End Property

    Private m_GroupStatus As Boolean
    ''' <summary>
    ''' Date is a value type, so an unset EditDate reads as Date.MinValue rather than Nothing; code
    ''' that must tell "never set" apart has to test for that value.
    ''' </summary>
    Public Property EditDate() As Date
        Get
            Return m_EditDate
        End Get
        Set(ByVal value As Date)
            m_EditDate = value
        End Set
    End Property

    Private m_EditDate As Date
End Class

''' <summary>
''' Refers to its group only through the Long in GroupID; no reference to a PFeedBackGroupDto object
''' is held.
''' </summary>
Public NotInheritable Class PFeedBackSubGroupDto
    Inherits DTO
    Public Sub New()
    End Sub
    Public Property SubGroupID() As Long
        Get
            Return m_SubGroupID
        End Get
        Set(ByVal value As Long)
            m_SubGroupID = value
        End Set
    End Property

    Private m_SubGroupID As Long
    Public Property GroupID() As Long
        Get
            Return m_GroupID
        End Get
        Set(ByVal value As Long)
            m_GroupID = value
        End Set
    End Property

    Private m_GroupID As Long
    Public Property SubGroupName() As String
        Get
            Return m_SubGroupName
        End Get
        Set(ByVal value As String)
            m_SubGroupName = value
        End Set
    End Property

    Private m_SubGroupName As String
    Public Property SubGroupStatus() As Boolean
        Get
            Return m_SubGroupStatus
        End Get
        Set(ByVal value As Boolean)
            m_SubGroupStatus = value
        End Set
    End Property

    Private m_SubGroupStatus As Boolean
    Public Property EditDate() As Date
        Get
            Return m_EditDate
        End Get
        Set(ByVal value As Date)
            m_EditDate = value
        End Set
    End Property

    Private m_EditDate As Date
End Class

''' <summary>
''' Form header whose option rows live in OptionsList; the header's FormSlNo is not copied into or
''' checked against those rows.
''' </summary>
Public NotInheritable Class FeedBackFormDto
    Inherits DTO
    Public Sub New()
    End Sub
    Public Property FormSlNo() As Long
        Get
            Return m_FormSlNo
        End Get
        Set(ByVal value As Long)
            m_FormSlNo = value
        End Set
    End Property

    Private m_FormSlNo As Long
    Public Property FormName() As String
        Get
            Return m_FormName
        End Get
        Set(ByVal value As String)
            m_FormName = value
        End Set
    End Property

    Private m_FormName As String
    Public Property FormShortName() As String
        Get
            Return m_FormShortName
        End Get
        Set(ByVal value As String)
            m_FormShortName = value
        End Set
    End Property

    Private m_FormShortName As String
    Public Property EditDate() As Date
        Get
            Return m_EditDate
        End Get
        Set(ByVal value As Date)
            m_EditDate = value
        End Set
    End Property

    Private m_EditDate As Date
    Public Property FormStatus() As Boolean
        Get
            Return m_FormStatus
        End Get
        Set(ByVal value As Boolean)
            m_FormStatus = value
        End Set
    End Property

    Private m_FormStatus As Boolean
    ''' <summary>
    ''' The backing field starts as Nothing, so callers must assign a list before adding to it or
    ''' looping over it. The setter stores the given list reference, so the form and the caller then
    ''' share one list, and later changes made through either are seen by both.
    ''' </summary>
    Public Property OptionsList() As List(Of FeedBackFormDetlDto)
        Get
            Return m_OptionsList
        End Get
        Set(ByVal value As List(Of FeedBackFormDetlDto))
            m_OptionsList = value
        End Set
    End Property

    Private m_OptionsList As List(Of FeedBackFormDetlDto)
End Class

''' <summary>
''' One option row of a form. Its FormSlNo, GroupID and SubGroupID repeat keys held elsewhere, and
''' nothing keeps them in step with the FeedBackFormDto whose OptionsList holds this row.
''' </summary>
Public NotInheritable Class FeedBackFormDetlDto
    Inherits DTO
    Public Sub New()
    End Sub
    Public Property FormSlNo() As Long
        Get
            Return m_FormSlNo
        End Get
        Set(ByVal value As Long)
            m_FormSlNo = value
        End Set
    End Property

    Private m_FormSlNo As Long
    Public Property GroupID() As Long
        Get
            Return m_GroupID
        End Get
        Set(ByVal value As Long)
            m_GroupID = value
        End Set
    End Property

    Private m_GroupID As Long
    Public Property SubGroupID() As Long
        Get
            Return m_SubGroupID
        End Get
        Set(ByVal value As Long)
            m_SubGroupID = value
        End Set
    End Property

    Private m_SubGroupID As Long
    Public Property OptionSlNo() As Long
        Get
            Return m_OptionSlNo
        End Get
        Set(ByVal value As Long)
            m_OptionSlNo = value
        End Set
    End Property

    Private m_OptionSlNo As Long
    ''' <summary>
    ''' Defaults to False, like the other status flags, until it is set.
    ''' </summary>
    Public Property OptionStatus() As Boolean
        Get
            Return m_OptionStatus
        End Get
        Set(ByVal value As Boolean)
            m_OptionStatus = value
        End Set
    End Property

    Private m_OptionStatus As Boolean
    ''' <summary>
    ''' Nothing here sorts OptionsList by this value; a List keeps insertion order, so consumers
    ''' that need rows by Order must sort them themselves.
    ''' </summary>
    Public Property Order() As Long
        Get
            Return m_Order
        End Get
        Set(ByVal value As Long)
            m_Order = value
        End Set
    End Property

    Private m_Order As Long
End Class
