''' <summary>
''' Holds one nursing note entry as plain read/write properties over private fields, with no
''' validation or logic between them. The length limits noted beside the fields (1200 for the note,
''' 500 for the plan) are not enforced here. Longer text is accepted, and any truncation or
''' rejection happens wherever the values are stored.
''' </summary>
Public NotInheritable Class IPNursingNotesDto
    Inherits DTO
    Private _PatNumber As String
    Private _IPNO As String
    Private _NursingNote As String ' CHAR(1200)
    Private _EntryDate As DateTime
    Private _OuCode As String
    Private _PlanOfAction As String '[nvarchar](500) NOT NULL
    ''' <summary>
    ''' A Char defaults to ChrW(0), not a letter, so an instance whose PrecAlert was never set
    ''' carries that null character.
    ''' </summary>
    Private _PrecAlert As Char '[char](1) NOT NULL

    Public Property PatNumber() As String
        Get
            Return _PatNumber
        End Get
        Set(ByVal Value As String)
            _PatNumber = Value
        End Set
    End Property
    Public Property IPNO() As String
        Get
            Return _IPNO
        End Get
        Set(ByVal Value As String)
            _IPNO = Value
        End Set
    End Property
    Public Property NursingNote() As String
        Get
            Return _NursingNote
        End Get
        Set(ByVal Value As String)
            _NursingNote = Value
        End Set
    End Property
    Public Property EntryDate() As DateTime
        Get
            Return _EntryDate
        End Get
        Set(ByVal Value As DateTime)
            _EntryDate = Value
        End Set
    End Property
    Public Property OuCode() As String
        Get
            Return _OuCode
        End Get
        Set(ByVal Value As String)
            _OuCode = Value
        End Set
    End Property
    Public Property PlanOfAction() As String
        Get
            Return _PlanOfAction
        End Get
        Set(ByVal Value As String)
            _PlanOfAction = Value
        End Set
    End Property
    Public Property PrecAlert() As Char
        Get
            Return _PrecAlert
        End Get
        Set(ByVal Value As Char)
            _PrecAlert = Value
        End Set
    End Property
End Class
