''' <summary>
''' Holds twelve values as plain get/set properties with no checks, so each getter returns exactly
''' what was last assigned. The constructor gives every String property an empty string and both
''' DateTime properties the current local time. A fresh instance therefore never returns Nothing
''' from a string getter unless a caller later assigns Nothing. Unlike
''' EMRIPDynamicPageGenerationDto, it inherits from no base class and carries no list of entries.
''' </summary>
Public Class EMRIPDynamicPageDisplayDto

    ''' <summary>
    ''' The constructor assigns through the properties, not these backing fields, so any logic later
    ''' added to a setter also runs when an instance is created.
    ''' </summary>
    Private _OpnKey As String
    Private _EdnType As String
    Private _IcnSlno As String

    Private _IpNo As String
    Private _PtNo As String
    Private _DoctorCode As String
    Private _TransSlNo As String
    Private _CVSlNo As String
    Private _CdEntDate As DateTime
    Private _EditDate As DateTime
    Private _VisitNo As String
    Private _OPIP As String

    Public Sub New()
        OpnKey = ""
        EdnType = ""
        IcnSlno = ""
        IpNo = ""
        PtNo = ""
        DoctorCode = ""
        TransSlNo = ""
        CVSlNo = ""
        ' Date.Now is read twice, once here and once for EditDate, so the two stamps can differ by
        ' a few ticks; compare them with a tolerance rather than for strict equality.
        CdEntDate = Date.Now
        EditDate = Date.Now
        VisitNo = ""
        OPIP = ""
    End Sub

    Public Property OpnKey() As String
        Get
            Return _OpnKey
        End Get
        Set(ByVal value As String)
            _OpnKey = value
        End Set
    End Property

    Public Property EdnType() As String
        Get
            Return _EdnType
        End Get
        Set(ByVal value As String)
            _EdnType = value
        End Set
    End Property

    Public Property IcnSlno() As String
        Get
            Return _IcnSlno
        End Get
        Set(ByVal value As String)
            _IcnSlno = value
        End Set
    End Property

    Public Property IpNo() As String
        Get
            Return _IpNo
        End Get
        Set(ByVal value As String)
            _IpNo = value
        End Set
    End Property

    Public Property PtNo() As String
        Get
            Return _PtNo
        End Get
        Set(ByVal value As String)
            _PtNo = value
        End Set
    End Property

    Public Property DoctorCode() As String
        Get
            Return _DoctorCode
        End Get
        Set(ByVal value As String)
            _DoctorCode = value
        End Set
    End Property

    Public Property TransSlNo() As String
        Get
            Return _TransSlNo
        End Get
        Set(ByVal value As String)
            _TransSlNo = value
        End Set
    End Property

    Public Property CVSlNo() As String
        Get
            Return _CVSlNo
        End Get
        Set(ByVal value As String)
            _CVSlNo = value
        End Set
    End Property

    Public Property CdEntDate() As DateTime
        Get
            Return _CdEntDate
        End Get
        Set(ByVal value As DateTime)
            _CdEntDate = value
        End Set
    End Property

    Public Property EditDate() As DateTime
        Get
            Return _EditDate
        End Get
        Set(ByVal value As DateTime)
            _EditDate = value
        End Set
    End Property

    Public Property VisitNo() As String
        Get
            Return _VisitNo
        End Get
        Set(ByVal value As String)
            _VisitNo = value
        End Set
    End Property

    Public Property OPIP() As String
        Get
            Return _OPIP
        End Get
        Set(ByVal value As String)
            _OPIP = value
        End Set
    End Property

End Class
