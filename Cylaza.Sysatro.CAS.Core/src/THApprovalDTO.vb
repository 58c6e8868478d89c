''' <summary>
''' Wraps a list of THApprovalList entries in a single object, and THApprovalList holds one entry's
''' values as String properties. The default constructor leaves ItemList as Nothing, so a caller
''' must assign a List before adding entries. The getter returns the same list instance that was
''' assigned, so a change made through it is seen by every holder of that list.
''' </summary>
Public Class THApprovalDTO
#Region "Declaration"

#Region "Default Constructor"
    Public Sub New()
    End Sub

#End Region
    Private _ItemList As List(Of THApprovalList)
    Public Property ItemList() As List(Of THApprovalList)
        Get
            Return _ItemList
        End Get
        Set(ByVal value As List(Of THApprovalList))
            _ItemList = value
        End Set
    End Property
#End Region

End Class
''' <summary>
''' Each field is a String with no initializer, so every property reads as Nothing until it is set.
''' </summary>
Public Class THApprovalList
    Public Sub New()

    End Sub
    Private _TBC_TYPE As String
    Public Property TBC_TYPE() As String
        Get
            Return _TBC_TYPE
        End Get
        Set(ByVal value As String)
            _TBC_TYPE = Value
        End Set
    End Property

    Private _User_CODE As String
    Public Property User_CODE() As String
        Get
            Return _User_CODE
        End Get
        Set(ByVal value As String)
            _User_CODE = Value
        End Set
    End Property

    Private _TB_SLNO As String
    Public Property TB_SLNO() As String
        Get
            Return _TB_SLNO
        End Get
        Set(ByVal value As String)
            _TB_SLNO = Value
        End Set
    End Property

    Private _TBC_APPROVED As String
    Public Property TBC_APPROVED() As String
        Get
            Return _TBC_APPROVED
        End Get
        Set(ByVal value As String)
            _TBC_APPROVED = Value
        End Set
    End Property

    ''' <summary>
    ''' TBD_APPROVEDON is stored as text rather than as a Date, so no format is checked here and any
    ''' parsing or comparison is left to the reader.
    ''' </summary>
    Private _TBD_APPROVEDON As String
    Public Property TBD_APPROVEDON() As String
        Get
            Return _TBD_APPROVEDON
        End Get
        Set(ByVal value As String)
            _TBD_APPROVEDON = Value
        End Set
    End Property

    Private _TBC_APPROVEDBY As String
    Public Property TBC_APPROVEDBY() As String
        Get
            Return _TBC_APPROVEDBY
        End Get
        Set(ByVal value As String)
            _TBC_APPROVEDBY = Value
        End Set
    End Property

    Private _MH_CODE As String
    Public Property MH_CODE() As String
        Get
            Return _MH_CODE
        End Get
        Set(ByVal value As String)
            _MH_CODE = Value
        End Set
    End Property
End Class
