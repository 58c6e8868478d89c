''' <summary>
''' Sealed record with explicit backing fields; the empty constructor leaves the serial at 0, both
''' names Nothing and OptionStatus False.
''' </summary>
Public NotInheritable Class PFOptionsDto
    Inherits DTO
    ''' <summary>
    ''' Takes no arguments, so callers fill in every value afterwards through the property setters.
    ''' </summary>
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Stores and returns any Long unchanged, including zero or negative values; nothing here
    ''' checks it.
    ''' </summary>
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
    ''' Kept exactly as set, with no trimming or length check, so Nothing and empty strings both
    ''' pass through.
    ''' </summary>
    Public Property OptionName() As String
        Get
            Return m_OptionName
        End Get
        Set(ByVal value As String)
            m_OptionName = value
        End Set
    End Property

    Private m_OptionName As String
    ''' <summary>
    ''' Set independently of OptionName; nothing keeps the two names consistent.
    ''' </summary>
    Public Property OptionShortName() As String
        Get
            Return m_OptionShortName
        End Get
        Set(ByVal value As String)
            m_OptionShortName = value
        End Set
    End Property

    Private m_OptionShortName As String
    ''' <summary>
    ''' A plain flag; setting it triggers nothing else.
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
End Class
