''' <summary>
''' Carries one set of header keys and a list of EMRIPDynamicPageGenerationEntry items, all as plain
''' get/set properties with no validation. The constructor gives the String properties empty-string
''' starts and stamps CdEntDate, EditDate and LogDate with the current time. It also creates an
''' empty ListOfEntry, so callers can add entries at once without a null check. EntDate and
''' DynVisitDate start at DateTime.MinValue instead, which lets a reader tell an unset date from a
''' real one. The class inherits DTO.
''' </summary>
Public Class EMRIPDynamicPageGenerationDto
    Inherits DTO
    Private _OpnKey As String
    Private _EdnType As String
    Private _IcnSlno As String
    Private _LogSlno As String
    Private _IpNo As String
    Private _VisitSlNo As String
    Private _PtNo As String
    Private _DoctorCode As String
    Private _TransSlNo As String
    Private _CVSlNo As String
    Private _CdEntDate As DateTime
    Private _EditDate As DateTime
    ''' <summary>
    ''' The getter hands out this same list object, so a caller that adds or removes items changes
    ''' the DTO's contents directly, with no copy in between.
    ''' </summary>
    Private _ListOfEntry As List(Of EMRIPDynamicPageGenerationEntry)
    Private _LogDate As DateTime
    Private _OPIP As String
    Private _FormAction As String
    Private _DFC_SLNO As String
    Private _CModule As String
    ''' <summary>
    ''' AdmitDate, FromDate and ToDate are Strings, not DateTime, so nothing here checks their
    ''' format or that FromDate comes before ToDate.
    ''' </summary>
    Private _AdmitDate As String
    Private _FromDate As String
    Private _ToDate As String

    ''' <summary>
    ''' PriorOpnKey and PriorIcnSlno are separate from OpnKey and IcnSlno; no code here copies one
    ''' pair into the other, so each pair keeps whatever was last assigned to it.
    ''' </summary>
    Private _PriorOpnKey As String
    Private _PriorIcnSlno As String

    Private _EntDate As DateTime
    ''' <summary>
    ''' EdnSlno also exists on each EMRIPDynamicPageGenerationEntry; nothing in these classes copies
    ''' this value to or from the entries, so the two can disagree.
    ''' </summary>
    Private _EdnSlno As String
    Private _sPdCode As String
    ''' <summary>
    ''' DynVisitDate is not set in the constructor, so it keeps the DateTime default of 0001-01-01
    ''' 00:00:00 until a caller assigns it.
    ''' </summary>
    Private _DynVisitDate As DateTime

    Public Sub New()
        OpnKey = ""
        EdnType = ""
        IcnSlno = ""
        LogSlno = ""
        IpNo = ""
        VisitSlNo = ""
        PtNo = ""
        DoctorCode = ""
        TransSlNo = ""
        CVSlNo = ""
        ' CdEntDate, EditDate and LogDate each call Date.Now separately, so they can differ by a
        ' few ticks even on the same instance.
        CdEntDate = Date.Now
        EditDate = Date.Now
        ' Starting with an empty list rather than Nothing lets code call ListOfEntry.Add or loop
        ' over it on a fresh instance; assigning Nothing through the setter later takes that away.
        ListOfEntry = New List(Of EMRIPDynamicPageGenerationEntry)
        LogDate = Date.Now
        OPIP = ""
        FormAction = ""
        DFC_SLNO = ""
        CModule = ""
        AdmitDate = ""
        FromDate = ""
        ToDate = ""
        PriorOpnKey = ""
        PriorIcnSlno = ""
        ' Assigning Nothing to a DateTime stores DateTime.MinValue, the same value DynVisitDate
        ' gets by default, not a null date.
        EntDate = Nothing
        EdnSlno = ""
        sPdCode = ""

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

    Public Property LogSlno() As String
        Get
            Return _LogSlno
        End Get
        Set(ByVal value As String)
            _LogSlno = value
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

    Public Property VisitSlNo() As String
        Get
            Return _VisitSlNo
        End Get
        Set(ByVal value As String)
            _VisitSlNo = value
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

    Public Property ListOfEntry() As List(Of EMRIPDynamicPageGenerationEntry)
        Get
            Return _ListOfEntry
        End Get
        Set(ByVal value As List(Of EMRIPDynamicPageGenerationEntry))
            ' Replaces the list reference outright, so entries added to the old list are no longer
            ' reachable through this property.
            _ListOfEntry = value
        End Set
    End Property

    Public Property LogDate() As DateTime
        Get
            Return _LogDate
        End Get
        Set(ByVal value As DateTime)
            _LogDate = value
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

    Public Property FormAction() As String
        Get
            Return _FormAction
        End Get
        Set(ByVal value As String)
            _FormAction = value
        End Set
    End Property

    Public Property DFC_SLNO() As String
        Get
            Return _DFC_SLNO
        End Get
        Set(ByVal value As String)
            _DFC_SLNO = value
        End Set
    End Property

    Public Property CModule() As String
        Get
            Return _CModule
        End Get
        Set(ByVal value As String)
            _CModule = value
        End Set
    End Property

    Public Property AdmitDate() As String
        Get
            Return _AdmitDate
        End Get
        Set(ByVal value As String)
            _AdmitDate = value
        End Set
    End Property

    Public Property FromDate() As String
        Get
            Return _FromDate
        End Get
        Set(ByVal value As String)
            _FromDate = value
        End Set
    End Property

    Public Property ToDate() As String
        Get
            Return _ToDate
        End Get
        Set(ByVal value As String)
            _ToDate = value
        End Set
    End Property

    Public Property PriorOpnKey() As String
        Get
            Return _PriorOpnKey
        End Get
        Set(ByVal value As String)
            _PriorOpnKey = value
        End Set
    End Property

    Public Property PriorIcnSlno() As String
        Get
            Return _PriorIcnSlno
        End Get
        Set(ByVal value As String)
            _PriorIcnSlno = value
        End Set
    End Property

    Public Property EntDate() As DateTime
        Get
            Return _EntDate
        End Get
        Set(ByVal value As DateTime)
            _EntDate = value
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

    Public Property sPdCode() As String
        Get
            Return _sPdCode
        End Get
        Set(ByVal value As String)
            _sPdCode = value
        End Set
    End Property

    Public Property DynVisitDate() As DateTime
        Get
            Return _DynVisitDate
        End Get
        Set(ByVal value As DateTime)
            _DynVisitDate = value
        End Set
    End Property
End Class
