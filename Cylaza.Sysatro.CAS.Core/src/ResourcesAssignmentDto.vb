''' <summary>
''' Carries one resource assignment record: a resource type, separate DocCode, NurseSlNo and
''' EquipmentCode values, two ordering values, user and creation text, and two status flags. Every
''' property is a plain pass-through to its private field, so the class enforces no rule between its
''' values. TheaterBookDTO gathers these objects in its EquipmentList.
''' </summary>
Public Class ResourcesAssignmentDto
    Public Property TheatBookSlNo() As String
        Get
            Return m_TheatBookSlNo
        End Get
        Set(value As String)
            m_TheatBookSlNo = value
        End Set
    End Property
    ''' <summary>
    ''' Every string field in this class starts as an empty string, so any text property read before
    ''' assignment returns "" rather than Nothing.
    ''' </summary>
    Private m_TheatBookSlNo As String = ""
    ''' <summary>
    ''' ResourceType is stored apart from DocCode, NurseSlNo and EquipmentCode, and nothing here
    ''' ties them together, so any combination of the three codes can be filled whatever the type
    ''' says.
    ''' </summary>
    Public Property ResourceType() As String
        Get
            Return m_ResourceType
        End Get
        Set(value As String)
            m_ResourceType = value
        End Set
    End Property
    Private m_ResourceType As String = ""
    Public Property DocCode() As String
        Get
            Return m_DocCode
        End Get
        Set(value As String)
            m_DocCode = value
        End Set
    End Property
    Private m_DocCode As String = ""
    Public Property NurseSlNo() As String
        Get
            Return m_NurseSlNo
        End Get
        Set(value As String)
            m_NurseSlNo = value
        End Set
    End Property
    Private m_NurseSlNo As String = ""
    Public Property EquipmentCode() As String
        Get
            Return m_EquipmentCode
        End Get
        Set(value As String)
            m_EquipmentCode = value
        End Set
    End Property
    Private m_EquipmentCode As String = ""
    ''' <summary>
    ''' This Integer ordering value is independent of the string ResourcePriority below; setting one
    ''' leaves the other unchanged, and both start empty or zero.
    ''' </summary>
    Public Property PriorityOrder() As Integer
        Get
            Return m_PriorityOrder
        End Get
        Set(value As Integer)
            m_PriorityOrder = value
        End Set
    End Property
    Private m_PriorityOrder As Integer = 0
    Public Property UserCode() As String
        Get
            Return m_UserCode
        End Get
        Set(value As String)
            m_UserCode = value
        End Set
    End Property
    Private m_UserCode As String = ""
    ''' <summary>
    ''' The creation date is kept as text, so no parsing or format check happens here, and whatever
    ''' string the caller supplies is returned unchanged.
    ''' </summary>
    Public Property CreatedDate() As String
        Get
            Return m_CreatedDate
        End Get
        Set(value As String)
            m_CreatedDate = value
        End Set
    End Property
    Private m_CreatedDate As String = ""
    Public Property HoCode() As String
        Get
            Return m_HoCode
        End Get
        Set(value As String)
            m_HoCode = value
        End Set
    End Property
    Private m_HoCode As String = ""
    Public Property ResourcePriority() As String
        Get
            Return m_ResourcePriority
        End Get
        Set(value As String)
            m_ResourcePriority = value
        End Set
    End Property
    Private m_ResourcePriority As String = ""
    ''' <summary>
    ''' Saved and Removed are separate Booleans that both start False; nothing here stops both being
    ''' True at once.
    ''' </summary>
    Public Property Saved() As Boolean
        Get
            Return m_Saved
        End Get
        Set(value As Boolean)
            m_Saved = value
        End Set
    End Property
    Private m_Saved As Boolean
    Public Property Removed() As Boolean
        Get
            Return m_Removed
        End Get
        Set(value As Boolean)
            m_Removed = value
        End Set
    End Property
    Private m_Removed As Boolean
End Class
