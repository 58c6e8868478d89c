''' <summary>
''' Holds one item of EMRIPDynamicPageGenerationDto.ListOfEntry as four plain properties with no
''' checks. The constructor starts the three strings empty and the flag False, so a new item counts
''' as inactive until a caller sets Active.
''' </summary>
Public Class EMRIPDynamicPageGenerationEntry

    Private _ControlIndxNo As String
    Private _EdnSlno As String
    Private _IccData As String
    Private _Active As Boolean


    Public Sub New()

        ControlIndxNo = ""
        EdnSlno = ""
        IccData = ""
        ' False is already the Boolean default; setting it here just makes the starting state
        ' explicit.
        Active = False


    End Sub

    Public Property ControlIndxNo() As String
        Get
            Return _ControlIndxNo
        End Get
        Set(ByVal value As String)
            _ControlIndxNo = value
        End Set
    End Property

    Public Property EdnSlno() As String
        Get
            Return _EdnSlno
        End Get
        Set(ByVal value As String)
            _EdnSlno = value
        End Set
    End Property

    Public Property IccData() As String
        Get
            Return _IccData
        End Get
        Set(ByVal value As String)
            _IccData = value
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
