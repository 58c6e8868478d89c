''' <summary>
''' Carries five string settings with a TALLY_ prefix, used for general-journal mapping, in a DTO
''' subclass. Every backing field starts as an empty string, so a new instance reads "" rather than
''' Nothing. A setter still stores Nothing if given it, so the empty value holds only until the
''' first assignment.
''' </summary>
Public Class FAGeneralJournalMappingDto : Inherits DTO

#Region "Fields"
    ''' <summary>
    ''' The empty-string defaults let callers concatenate or compare these values on a fresh
    ''' instance without first checking for Nothing.
    ''' </summary>
    Private _TALLY_CASH As String = ""
    Private _TALLY_ADVANCE As String = ""
    Private _TALLY_DISCOUNT As String = ""
    Private _TALLY_CAUTIONDEPOSIT As String = ""
    Private _TALLY_WRITEOFF As String = ""


#End Region

    Public Property TALLY_CASH() As String
        Get
            Return _TALLY_CASH
        End Get
        Set(ByVal Value As String)
            _TALLY_CASH = Value
        End Set
    End Property
    Public Property TALLY_ADVANCE() As String
        Get
            Return _TALLY_ADVANCE
        End Get
        Set(ByVal Value As String)
            _TALLY_ADVANCE = Value
        End Set
    End Property
    Public Property TALLY_DISCOUNT() As String
        Get
            Return _TALLY_DISCOUNT
        End Get
        Set(ByVal Value As String)
            _TALLY_DISCOUNT = Value
        End Set
    End Property
    Public Property TALLY_CAUTIONDEPOSIT() As String
        Get
            Return _TALLY_CAUTIONDEPOSIT
        End Get
        Set(ByVal Value As String)
            _TALLY_CAUTIONDEPOSIT = Value
        End Set
    End Property
    Public Property TALLY_WRITEOFF() As String
        Get
            Return _TALLY_WRITEOFF
        End Get
        Set(ByVal Value As String)
            _TALLY_WRITEOFF = Value
        End Set
    End Property
End Class
