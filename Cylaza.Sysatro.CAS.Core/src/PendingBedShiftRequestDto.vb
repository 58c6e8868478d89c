''' <summary>
''' Holds one request as plain properties with no checks, inheriting DTO. Besides the requested
''' codes and IPC_SHIFTREQAUTOAPPROVE, its fields form two parallel sets, BSC_IPAPROV* with
''' BSD_IPAPROVDATE and BSC_REQNSAPP* with BSD_REQNSAPPDATE, each holding three strings and a Date.
''' The class acts on none of them, so callers must keep the two sets consistent.
''' </summary>
Public Class PendingBedShiftRequestDto : Inherits DTO

    ''' <summary>
    ''' No string field has an initializer, so unset values read as Nothing; test with
    ''' String.IsNullOrEmpty rather than calling members on them.
    ''' </summary>
    Private _BSC_SLNO As String
    Private _BSC_REQBDCODE As String
    Private _BSC_REQNSCODE As String
    Private _BSC_IPAPROVSTATUS As String
    Private _BSC_IPAPROVUSCODE As String
    ''' <summary>
    ''' An unassigned BSD_IPAPROVDATE or BSD_REQNSAPPDATE reads as Date.MinValue, midnight on 1
    ''' January 0001, so compare with Date.MinValue to tell an unset date from a real one.
    ''' </summary>
    Private _BSD_IPAPROVDATE As Date
    Private _BSC_IPAPROVREMARKS As String
    ''' <summary>
    ''' IPC_SHIFTREQAUTOAPPROVE is only stored; setting it fills in none of the approval fields, so
    ''' a caller that acts on it must set those itself.
    ''' </summary>
    Private _IPC_SHIFTREQAUTOAPPROVE As String
    Private _BSC_REQNSAPPROVAL As String
    Private _BSC_REQNSAPPUSCODE As String
    Private _BSD_REQNSAPPDATE As Date
    Private _BSC_REQNSAPPREMARK As String

    ''' <summary>
    ''' These properties read and write through Me, which behaves the same as the unqualified field
    ''' access in the sibling classes.
    ''' </summary>
    Public Property BSC_SLNO() As String
        Get
            Return Me._BSC_SLNO
        End Get
        Set(ByVal Value As String)
            Me._BSC_SLNO = Value
        End Set
    End Property

    Public Property BSC_REQBDCODE() As String
        Get
            Return Me._BSC_REQBDCODE
        End Get
        Set(ByVal Value As String)
            Me._BSC_REQBDCODE = Value
        End Set
    End Property

    Public Property BSC_REQNSCODE() As String
        Get
            Return Me._BSC_REQNSCODE
        End Get
        Set(ByVal Value As String)
            Me._BSC_REQNSCODE = Value
        End Set
    End Property

    Public Property BSC_IPAPROVSTATUS() As String
        Get
            Return Me._BSC_IPAPROVSTATUS
        End Get
        Set(ByVal Value As String)
            Me._BSC_IPAPROVSTATUS = Value
        End Set
    End Property

    Public Property BSC_IPAPROVUSCODE() As String
        Get
            Return Me._BSC_IPAPROVUSCODE
        End Get
        Set(ByVal Value As String)
            Me._BSC_IPAPROVUSCODE = Value
        End Set
    End Property

    Public Property BSD_IPAPROVDATE() As Date
        Get
            Return Me._BSD_IPAPROVDATE
        End Get
        Set(ByVal Value As Date)
            Me._BSD_IPAPROVDATE = Value
        End Set
    End Property

    Public Property BSC_IPAPROVREMARKS() As String
        Get
            Return Me._BSC_IPAPROVREMARKS
        End Get
        Set(ByVal Value As String)
            Me._BSC_IPAPROVREMARKS = Value
        End Set
    End Property

    Public Property IPC_SHIFTREQAUTOAPPROVE() As String
        Get
            Return Me._IPC_SHIFTREQAUTOAPPROVE
        End Get
        Set(ByVal Value As String)
            Me._IPC_SHIFTREQAUTOAPPROVE = Value
        End Set
    End Property

    Public Property BSC_REQNSAPPROVAL() As String
        Get
            Return Me._BSC_REQNSAPPROVAL
        End Get
        Set(ByVal Value As String)
            Me._BSC_REQNSAPPROVAL = Value
        End Set
    End Property

    Public Property BSC_REQNSAPPUSCODE() As String
        Get
            Return Me._BSC_REQNSAPPUSCODE
        End Get
        Set(ByVal Value As String)
            Me._BSC_REQNSAPPUSCODE = Value
        End Set
    End Property

    Public Property BSD_REQNSAPPDATE() As Date
        Get
            Return Me._BSD_REQNSAPPDATE
        End Get
        Set(ByVal Value As Date)
            Me._BSD_REQNSAPPDATE = Value
        End Set
    End Property

    Public Property BSC_REQNSAPPREMARK() As String
        Get
            Return Me._BSC_REQNSAPPREMARK
        End Get
        Set(ByVal Value As String)
            Me._BSC_REQNSAPPREMARK = Value
        End Set
    End Property

End Class
