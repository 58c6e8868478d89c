''' <summary>
''' Holds a remarks string against a feedback serial number and a group id, plus an edit date, as
''' four independent get/set properties with no checks. An unset Long reads 0, the unset Date reads
''' Date.MinValue and the unset Remarks reads Nothing.
''' </summary>
Public NotInheritable Class PFGroupRemarksDto
    Inherits DTO

    Private _Remarks As String
    Private _FeedBackSlNo As Long
    Private _GroupId As Long
    Private _EditDate As Date

    Public Property Remarks() As String
        Get
            Return _Remarks
        End Get
        Set(ByVal value As String)
            _Remarks = value
        End Set
    End Property

    Public Property FeedBackSlNo() As Long
        Get
            Return _FeedBackSlNo
        End Get
        Set(ByVal value As Long)
            _FeedBackSlNo = value
        End Set
    End Property

    Public Property GroupId() As Long
        Get
            Return _GroupId
        End Get
        Set(ByVal value As Long)
            _GroupId = value
        End Set
    End Property

    Public Property EditDate() As Date
        Get
            Return _EditDate
        End Get
        Set(ByVal value As Date)
            _EditDate = value
        End Set
    End Property
End Class
