''' <summary>
''' Holds one group record as three get/set properties with no logic. A new instance reads GroupCode
''' 0, GroupName Nothing and Active False until each is assigned.
''' </summary>
Public Class UserGroupDto

    Private _GroupCode As Long
    Private _GroupName As String
    Private _Active As Boolean

    Public Property GroupCode() As Long
        Get
            Return _GroupCode
        End Get
        Set(ByVal value As Long)
            _GroupCode = value
        End Set
    End Property

    Public Property GroupName() As String
        Get
            Return _GroupName
        End Get
        Set(ByVal value As String)
            _GroupName = value
        End Set
    End Property

    Public Property Active() As Boolean
        Get
            Return _Active
        End Get
        Set(ByVal value As Boolean)
            _Active = value
        End Set
    End Property

End Class
