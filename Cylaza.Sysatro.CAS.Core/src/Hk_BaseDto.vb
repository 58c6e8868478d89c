''' <summary>
''' Holds the four strings sPlanCode, sBldCode, sFlCode and userCode, all Nothing until set.
''' HK_DutyPlanDto inherits them, so they are set on the same object as the plan's own fields, and
''' any subclass gains them.
''' </summary>
Public Class Hk_BaseDto
    Private _sPlanCode As String
    Private _sBldCode As String
    Private _sFlCode As String
    Private _userCode As String
    Public Property sPlanCode() As String
        Set(value As String)
            _sPlanCode = value
        End Set
        Get
            Return _sPlanCode
        End Get
    End Property

    Public Property sBldCode() As String
        Set(value As String)
            _sBldCode = value
        End Set
        Get
            Return _sBldCode
        End Get
    End Property

    Public Property sFlCode() As String
        Set(value As String)
            _sFlCode = value
        End Set
        Get
            Return _sFlCode
        End Get
    End Property

    Public Property userCode() As String
        Set(value As String)
            _userCode = value
        End Set
        Get
            Return _userCode
        End Get
    End Property
End Class
