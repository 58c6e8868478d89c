''' <summary>
''' One PatDrugGiven record is held as a property bag, and each property reads and writes its own
''' private field with no validation, parsing or cross-field checks. Unlike the sealed DTOs beside
''' it, this class is not NotInheritable, so it can be subclassed. No constructor is declared, so
''' the compiler supplies a public parameterless one. Every field therefore starts at its
''' initializer or its type's default. Most values are held as String, even PtnReqQty, PdnDosage and
''' PdcDosage, so no number is parsed or range-checked here and the stored text is whatever the
''' caller wrote.
''' </summary>
Public Class PatDrugGivenDto
    Inherits DTO

    ''' <summary>
    ''' String fields start as empty text rather than Nothing. A new object's string properties can
    ''' be used without a Nothing check until a caller assigns Nothing.
    ''' </summary>
    Private _IpNo As String = ""
    Private _PdcSlNo As String = ""
    Private _MultiDoseSlno As String = ""
    ''' <summary>
    ''' The Date fields have no initializer, so an unset date reads as Date.MinValue. Code that
    ''' needs to know whether a date was filled in must compare against that value.
    ''' </summary>
    Private _PtdDate As Date
    Private _PdnDosage As String = ""
    Private _ItCode As String = ""
    ''' <summary>
    ''' PtcGiven is a String, not a Boolean, and its content is not interpreted here. The same holds
    ''' for PdcSOS, PtcOnceOnly, PtcDoubleVerified and sOmit.
    ''' </summary>
    Private _PtcGiven As String = ""
    Private _PtdGivTime As Date
    Private _PtcGivenBy As String = ""
    Private _DoCode As String = ""
    Private _PdcSOS As String = ""
    Private _PtcOnceOnly As String = ""
    Private _PdcDosage As String = ""
    Private _PtnOpnKey As String = ""
    ''' <summary>
    ''' PtcDoubleVerified, PtcDoubleVerifiedUser and PtcDoubleVerifiedTime are set independently.
    ''' Nothing here requires a user or a time when PtcDoubleVerified is filled, so callers keep the
    ''' three in step.
    ''' </summary>
    Private _PtcDoubleVerified As String = ""
    Private _PtcDoubleVerifiedUser As String = ""
    Private _PtcDoubleVerifiedTime As Date
    Private _PtdMarkedDate As Date
    Private _PtnReqQty As String = ""
    Private _PtcSchedulFrm As String = ""
    Private _PtcStopedDate As Date
    Private _PtcNurseFinDate As Date
    Private _PdcDrSlno As String = ""
    ''' <summary>
    ''' IsTestDose is the only Boolean field and starts False. TestDoseRemark is independent of it,
    ''' so a remark can be stored while IsTestDose is False.
    ''' </summary>
    Private _IsTestDose As Boolean = False
    Private _TestDoseRemark As String = ""
    ''' <summary>
    ''' ExternalMedicineCode is numeric, unlike ItCode and DoCode, and reads 0 when never set.
    ''' </summary>
    Private _ExternalMedicineCode As Long
    Private _GivenRemarks As String = ""
    ''' <summary>
    ''' The field and its property keep the lower-case s of sOmit. Name matching that is
    ''' case-sensitive, such as reflection with default binding, must use that exact spelling.
    ''' </summary>
    Private _sOmit As String = ""

    Public Property IpNo() As String
        Get
            Return _IpNo
        End Get
        Set(ByVal value As String)
            _IpNo = value
        End Set
    End Property
    Public Property PdcSlNo() As String
        Get
            Return _PdcSlNo
        End Get
        Set(ByVal value As String)
            _PdcSlNo = value
        End Set
    End Property
    Public Property MultiDoseSlno() As String
        Get
            Return _MultiDoseSlno
        End Get
        Set(ByVal value As String)
            _MultiDoseSlno = value
        End Set
    End Property
    Public Property PtdDate() As Date
        Get
            Return _PtdDate
        End Get
        Set(ByVal value As Date)
            _PtdDate = value
        End Set
    End Property
    Public Property PdnDosage() As String
        Get
            Return _PdnDosage
        End Get
        Set(ByVal value As String)
            _PdnDosage = value
        End Set
    End Property
    Public Property ItCode() As String
        Get
            Return _ItCode
        End Get
        Set(ByVal value As String)
            _ItCode = value
        End Set
    End Property
    Public Property PtcGiven() As String
        Get
            Return _PtcGiven
        End Get
        Set(ByVal value As String)
            _PtcGiven = value
        End Set
    End Property
    Public Property PtdGivTime() As Date
        Get
            Return _PtdGivTime
        End Get
        Set(ByVal value As Date)
            _PtdGivTime = value
        End Set
    End Property
    Public Property PtcGivenBy() As String
        Get
            Return _PtcGivenBy
        End Get
        Set(ByVal value As String)
            _PtcGivenBy = value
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
    Public Property PdcSOS() As String
        Get
            Return _PdcSOS
        End Get
        Set(ByVal value As String)
            _PdcSOS = value
        End Set
    End Property
    Public Property PtcOnceOnly() As String
        Get
            Return _PtcOnceOnly
        End Get
        Set(ByVal value As String)
            _PtcOnceOnly = value
        End Set
    End Property
    Public Property PdcDosage() As String
        Get
            Return _PdcDosage
        End Get
        Set(ByVal value As String)
            _PdcDosage = value
        End Set
    End Property
    Public Property PtnOpnKey() As String
        Get
            Return _PtnOpnKey
        End Get
        Set(ByVal value As String)
            _PtnOpnKey = value
        End Set
    End Property
    Public Property PtcDoubleVerified() As String
        Get
            Return _PtcDoubleVerified
        End Get
        Set(ByVal value As String)
            _PtcDoubleVerified = value
        End Set
    End Property
    Public Property PtcDoubleVerifiedUser() As String
        Get
            Return _PtcDoubleVerifiedUser
        End Get
        Set(ByVal value As String)
            _PtcDoubleVerifiedUser = value
        End Set
    End Property
    Public Property PtcDoubleVerifiedTime() As Date
        Get
            Return _PtcDoubleVerifiedTime
        End Get
        Set(ByVal value As Date)
            _PtcDoubleVerifiedTime = value
        End Set
    End Property
    Public Property PtdMarkedDate() As Date
        Get
            Return _PtdMarkedDate
        End Get
        Set(ByVal value As Date)
            _PtdMarkedDate = value
        End Set
    End Property
    Public Property PtnReqQty() As String
        Get
            Return _PtnReqQty
        End Get
        Set(ByVal value As String)
            _PtnReqQty = value
        End Set
    End Property
    Public Property PtcSchedulFrm() As String
        Get
            Return _PtcSchedulFrm
        End Get
        Set(ByVal value As String)
            _PtcSchedulFrm = value
        End Set
    End Property
    Public Property PtcStopedDate() As Date
        Get
            Return _PtcStopedDate
        End Get
        Set(ByVal value As Date)
            _PtcStopedDate = value
        End Set
    End Property
    Public Property PtcNurseFinDate() As Date
        Get
            Return _PtcNurseFinDate
        End Get
        Set(ByVal value As Date)
            _PtcNurseFinDate = value
        End Set
    End Property
    Public Property PdcDrSlno() As String
        Get
            Return _PdcDrSlno
        End Get
        Set(ByVal value As String)
            _PdcDrSlno = value
        End Set
    End Property
    Public Property IsTestDose() As Boolean
        Get
            Return _IsTestDose
        End Get
        Set(ByVal value As Boolean)
            _IsTestDose = value
        End Set
    End Property
    Public Property TestDoseRemark() As String
        Get
            Return _TestDoseRemark
        End Get
        Set(ByVal value As String)
            _TestDoseRemark = value
        End Set
    End Property

    Public Property ExternalMedicineCode() As Long
        Get
            Return _ExternalMedicineCode
        End Get
        Set(ByVal value As Long)
            _ExternalMedicineCode = value
        End Set
    End Property

    Public Property GivenRemarks() As String
        Get
            Return _GivenRemarks
        End Get
        Set(ByVal value As String)
            _GivenRemarks = value
        End Set
    End Property

    Public Property sOmit() As String
        Get
            Return _sOmit
        End Get
        Set(ByVal value As String)
            _sOmit = value
        End Set
    End Property
End Class
