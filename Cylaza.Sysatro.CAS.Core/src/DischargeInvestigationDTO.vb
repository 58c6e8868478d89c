''' <summary>
''' Groups the values for one investigation entry tied to a patient and an admission: eight strings
''' and one DateTime, each behind a public property that stores and returns the value unchanged. No
''' field is initialised, so unset strings read Nothing and VisitDate reads DateTime.MinValue.
''' </summary>
Public Class DischargeInvestigationDTO
    Private _PatientNo As String
    Private _IPNo As String
    Private _VisitDate As DateTime
    Private _CvSlno As String
    Private _TrSlno As String
    ''' <summary>
    ''' BedNo and DoCode are codes only; no names or lookups are held here.
    ''' </summary>
    Private _BedNo As String
    Private _DoCode As String
    ''' <summary>
    ''' Priority is free text; no allowed set of values is enforced, so it holds whatever the caller
    ''' assigns.
    ''' </summary>
    Private _Priority As String
    ''' <summary>
    ''' DoctorsComment has no length limit or trimming applied here.
    ''' </summary>
    Private _DoctorsComment As String

    Public Property PatientNo() As String
        Get
            Return _PatientNo
        End Get
        Set(ByVal value As String)
            _PatientNo = value
        End Set
    End Property

    Public Property IPNo() As String
        Get
            Return _IPNo
        End Get
        Set(ByVal value As String)
            _IPNo = value
        End Set
    End Property

    Public Property VisitDate() As DateTime
        Get
            Return _VisitDate
        End Get
        Set(ByVal value As DateTime)
            _VisitDate = value
        End Set
    End Property

    Public Property CvSlno() As String
        Get
            Return _CvSlno
        End Get
        Set(ByVal value As String)
            _CvSlno = value
        End Set
    End Property

    Public Property TrSlno() As String
        Get
            Return _TrSlno
        End Get
        Set(ByVal value As String)
            _TrSlno = value
        End Set
    End Property

    Public Property BedNo() As String
        Get
            Return _BedNo
        End Get
        Set(ByVal value As String)
            _BedNo = value
        End Set
    End Property

    Public Property DoCode() As String
        Get
            Return _DoCode
        End Get
        Set(ByVal value As String)
            _DoCode = value
        End Set
    End Property

    Public Property Priority() As String
        Get
            Return _Priority
        End Get
        Set(ByVal value As String)
            _Priority = value
        End Set
    End Property

    Public Property DoctorsComment() As String
        Get
            Return _DoctorsComment
        End Get
        Set(ByVal value As String)
            _DoctorsComment = value
        End Set
    End Property

End Class
