''' <summary>
''' A property bag for one drug-marking entry, where each setter stores its value as given, without
''' validation. Most strings start as empty strings rather than Nothing, so callers can compare them
''' without null checks unless they assign Nothing. Omit and OmitOld both start as "N", so a new
''' object shows no difference between them. RemarkChanged starts False and is never set by this
''' class. The two Date properties start at Date's default value, and ExternalMedicineCode starts at
''' zero.
''' </summary>
Public Class DrugMarkingDto
    Inherits DTO
#Region "Properties"
    Private _DrgMrkSlno As String = ""
    Public Property DrgMrkSlno() As String
        Get
            Return _DrgMrkSlno
        End Get
        Set(ByVal Value As String)
            _DrgMrkSlno = Value
        End Set
    End Property


    Private _ipNo As String = ""
    Public Property ipNo() As String
        Get
            Return _ipNo
        End Get
        Set(ByVal Value As String)
            _ipNo = Value
        End Set
    End Property

    Private _dateTime As Date
    Public Property dateTime() As Date
        Get
            Return _dateTime
        End Get
        Set(ByVal Value As Date)
            _dateTime = Value
        End Set
    End Property
    Private _itemCode As String = ""
    Public Property itemCode() As String
        Get
            Return _itemCode
        End Get
        Set(ByVal Value As String)
            _itemCode = Value
        End Set
    End Property

    Private _GivenTime As Date
    Public Property GivenTime() As Date
        Get
            Return _GivenTime
        End Get
        Set(ByVal Value As Date)
            _GivenTime = Value
        End Set
    End Property

    Private _Marked As String = ""
    Public Property Marked() As String
        Get
            Return _Marked
        End Get
        Set(ByVal Value As String)
            _Marked = Value
        End Set
    End Property

    Private _MarkedUser As String = ""
    Public Property MarkedUser() As String
        Get
            Return _MarkedUser
        End Get
        Set(ByVal Value As String)
            _MarkedUser = Value
        End Set
    End Property

    Private _DblVerifReq As String = ""
    Public Property DblVerifReq() As String
        Get
            Return _DblVerifReq
        End Get
        Set(ByVal Value As String)
            _DblVerifReq = Value
        End Set
    End Property

    Private _DblVerifChked As String = ""
    Public Property DblVerifChked() As String
        Get
            Return _DblVerifChked
        End Get
        Set(ByVal Value As String)
            _DblVerifChked = Value
        End Set
    End Property

    Private _DblVerifUserCode As String = ""
    Public Property DblVerifUserCode() As String
        Get
            Return _DblVerifUserCode
        End Get
        Set(ByVal Value As String)
            _DblVerifUserCode = Value
        End Set
    End Property

    Private _PtcGivenRemarks As String = ""
    Public Property PtcGivenRemarks() As String
        Get
            Return _PtcGivenRemarks
        End Get
        Set(ByVal Value As String)
            _PtcGivenRemarks = Value
        End Set
    End Property

    Private _RemarkChanged As Boolean = False
    Public Property RemarkChanged() As Boolean
        Get
            Return _RemarkChanged
        End Get
        Set(ByVal Value As Boolean)
            _RemarkChanged = Value
        End Set
    End Property

    Private _PtcRejectedRemarks As String = ""
    Public Property PtcRejectedRemarks() As String
        Get
            Return _PtcRejectedRemarks
        End Get
        Set(ByVal Value As String)
            _PtcRejectedRemarks = Value
        End Set
    End Property

    Private _Omit As String = "N"
    Public Property Omit() As String
        Get
            Return _Omit
        End Get
        Set(ByVal Value As String)
            _Omit = Value
        End Set
    End Property

    Private _ControlledDrug As String = ""
    Public Property ControlledDrug() As String
        Get
            Return _ControlledDrug
        End Get
        Set(ByVal Value As String)
            _ControlledDrug = Value
        End Set
    End Property

    Private _OmitOld As String = "N"
    Public Property OmitOld() As String
        Get
            Return _OmitOld
        End Get
        Set(ByVal Value As String)
            _OmitOld = Value
        End Set
    End Property
    Private _ExternalMedicineCode As Long
    Public Property ExternalMedicineCode() As Long
        Get
            Return _ExternalMedicineCode
        End Get
        Set(ByVal value As Long)
            _ExternalMedicineCode = value
        End Set
    End Property

#End Region

End Class
