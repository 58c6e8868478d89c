''' <summary>
''' Gathers everything one result record carries into a single object: identifying codes, patient
''' details, flags, report text, and four child lists. Each scalar property maps to one private
''' field with a default and no validation. The four lists are created when the object is
''' constructed, so a fresh instance can be filled with Add calls straight away. The getters return
''' the same list objects rather than copies, so changes made through them change this instance.
''' Flags mix Char and String types, which callers must match when comparing.
''' </summary>
Public Class RadiologyResultMainDTO


#Region "Field Decleration"


    ''' <summary>
    ''' These identifying fields have no initializer, so they read Nothing until assigned; the
    ''' print-status class has the same four Strings under the same names, so values copy across
    ''' without conversion.
    ''' </summary>
    Private _BmcSlno As String
    Private _PdCode As String
    Private _UsCode As String
    Private _BmcCnt As String

    Private _BmcNo As String
    ''' <summary>
    ''' A Date with no initializer, so it reads Date.MinValue until set.
    ''' </summary>
    Private _BillDate As Date
    ''' <summary>
    ''' ScanNo is an Integer here but a Double in the verification class and a String in the
    ''' print-status and report-return classes, so copying it needs a conversion; CInt rounds halves
    ''' to even, so a Double 2.5 becomes 2 and 3.5 becomes 4.
    ''' </summary>
    Private _ScanNo As Integer = 0


    ''' <summary>
    ''' Integer with no initializer, so it reads 0 until set.
    ''' </summary>
    Private _FormId As Integer

    Private _EqCode As String
    Private _RadDoCode As String
    Private _RadOrderNo As String = ""
    ''' <summary>
    ''' RadResultEntered defaults to "Y" while the other Char flags default to "N", so a new
    ''' instance reads "Y" here unless the caller changes it.
    ''' </summary>
    Private _RadResultEntered As Char = "Y"
    Private _RadResultChecked As Char = "N"
    Private _OnCall As Char = "N"

    ''' <summary>
    ''' From here the String fields default to empty strings, so Length checks and concatenation
    ''' work on a new instance; Sex defaults to "O" rather than "N".
    ''' </summary>
    Private _PtNo As String = ""
    Private _TestRepeatCount As Integer = 0
    Private _TestRepeatRemark As String = ""
    Private _RefDocCode As String = ""
    Private _Ptcname As String = ""
    Private _SaCode As String = ""
    Private _Sex As Char = "O"
    ''' <summary>
    ''' The three age parts are separate Integers starting at 0, and nothing here keeps them in
    ''' range or consistent with each other, so all three being 0 cannot be told apart from an age
    ''' that was never set.
    ''' </summary>
    Private _monthAge As Integer = 0
    Private _YearAge As Integer = 0
    Private _DayAge As Integer = 0
    Private _IPNo As String = ""
    Private _RadOuCode As String = ""
    Private _Mh_Code As String = ""

    ''' <summary>
    ''' Both report text fields start empty, not Nothing, so an unsaved instance yields empty text
    ''' rather than a null reference.
    ''' </summary>
    Private _ScanReportData As String = ""
    Private _ScanImpression As String = ""

    Private _PrevUser As String = ""

    ''' <summary>
    ''' The flag is a String defaulting to "N", but the three fields after it have no initializer
    ''' and read Nothing, so they need a Nothing check before use whatever the flag says.
    ''' </summary>
    Private _IsAnaesRequired As String = "N"
    Private _AnaesCode As String
    Private _AnaesRemarks As String
    Private _AnaesDoctor As String

    ''' <summary>
    ''' Each instance creates its own four lists, so they are never Nothing unless a caller assigns
    ''' Nothing through a setter.
    ''' </summary>
    Private _ListContrastDTO As New List(Of RadiologyResultContrastAgentDTO)
    Private _ListFilimDTO As New List(Of RadiologyResultFilimDetailsDTO)
    Private _ListMedDTO As New List(Of RadiologyMedicationDTO)
    Private _ListAttachDTO As New List(Of RadiologyAttachmentDTO)

    ''' <summary>
    ''' These trailing flags are Strings defaulting to "N", unlike the Char flags above;
    ''' SRC_PRILIMINARYUSER has no initializer and reads Nothing.
    ''' </summary>
    Private _SRC_PRILIMINARY As String = "N"
    Private _SRC_PRILIMINARYUSER As String
    Private _src_modified As String = "N"

#End Region

#Region "Property Decleration"

    Public Property BmcSlno As String
        Get
            Return _BmcSlno
        End Get
        Set(value As String)
            _BmcSlno = value
        End Set
    End Property

    Public Property PdCode As String
        Get
            Return _PdCode
        End Get
        Set(value As String)
            _PdCode = value
        End Set
    End Property

    Public Property UsCode As String
        Get
            Return _UsCode
        End Get
        Set(value As String)
            _UsCode = value
        End Set
    End Property

    Public Property BmcCnt As String
        Get
            Return _BmcCnt
        End Get
        Set(value As String)
            _BmcCnt = value
        End Set
    End Property

    Public Property BmcNo As String
        Get
            Return _BmcNo
        End Get
        Set(value As String)
            _BmcNo = value
        End Set
    End Property

    Public Property BillDate As Date
        Get
            Return _BillDate
        End Get
        Set(value As Date)
            _BillDate = value
        End Set
    End Property

    Public Property ScanNo As Integer
        Get
            Return _ScanNo
        End Get
        Set(value As Integer)
            _ScanNo = value
        End Set
    End Property

    Public Property FormId As Integer
        Get
            Return _FormId
        End Get
        Set(value As Integer)
            _FormId = value
        End Set
    End Property

    Public Property EqCode As String
        Get
            Return _EqCode
        End Get
        Set(value As String)
            _EqCode = value
        End Set
    End Property

    Public Property RadDoCode As String
        Get
            Return _RadDoCode
        End Get
        Set(value As String)
            _RadDoCode = value
        End Set
    End Property

    Public Property RadOrderNo As String
        Get
            Return _RadOrderNo
        End Get
        Set(value As String)
            _RadOrderNo = value
        End Set
    End Property

    Public Property RadResultEntered As Char
        Get
            Return _RadResultEntered
        End Get
        Set(value As Char)
            _RadResultEntered = value
        End Set
    End Property

    Public Property RadResultChecked As Char
        Get
            Return _RadResultChecked
        End Get
        Set(value As Char)
            _RadResultChecked = value
        End Set
    End Property

    Public Property OnCall As Char
        Get
            Return _OnCall
        End Get
        Set(value As Char)
            _OnCall = value
        End Set
    End Property

    Public Property PtNo As String
        Get
            Return _PtNo
        End Get
        Set(value As String)
            _PtNo = value
        End Set
    End Property

    Public Property TestRepeatCount As Integer
        Get
            Return _TestRepeatCount
        End Get
        Set(value As Integer)
            _TestRepeatCount = value
        End Set
    End Property

    Public Property TestRepeatRemark As String
        Get
            Return _TestRepeatRemark
        End Get
        Set(value As String)
            _TestRepeatRemark = value
        End Set
    End Property

    Public Property RefDocCode As String
        Get
            Return _RefDocCode
        End Get
        Set(value As String)
            _RefDocCode = value
        End Set
    End Property

    Public Property Ptcname As String
        Get
            Return _Ptcname
        End Get
        Set(value As String)
            _Ptcname = value
        End Set
    End Property

    Public Property SaCode As String
        Get
            Return _SaCode
        End Get
        Set(value As String)
            _SaCode = value
        End Set
    End Property

    Public Property Sex As Char
        Get
            Return _Sex
        End Get
        Set(value As Char)
            _Sex = value
        End Set
    End Property

    Public Property monthAge As Integer
        Get
            Return _monthAge
        End Get
        Set(value As Integer)
            _monthAge = value
        End Set
    End Property

    Public Property YearAge As Integer
        Get
            Return _YearAge
        End Get
        Set(value As Integer)
            _YearAge = value
        End Set
    End Property

    Public Property DayAge As Integer
        Get
            Return _DayAge
        End Get
        Set(value As Integer)
            _DayAge = value
        End Set
    End Property

    Public Property IPNo As String
        Get
            Return _IPNo
        End Get
        Set(value As String)
            _IPNo = value
        End Set
    End Property

    Public Property RadOuCode As String
        Get
            Return _RadOuCode
        End Get
        Set(value As String)
            _RadOuCode = value
        End Set
    End Property

    Public Property Mh_Code As String
        Get
            Return _Mh_Code
        End Get
        Set(value As String)
            _Mh_Code = value
        End Set
    End Property

    Public Property ScanReportData As String
        Get
            Return _ScanReportData
        End Get
        Set(value As String)
            _ScanReportData = value
        End Set
    End Property

    Public Property ScanImpression As String
        Get
            Return _ScanImpression
        End Get
        Set(value As String)
            _ScanImpression = value
        End Set
    End Property

    Public Property PrevUser As String
        Get
            Return _PrevUser
        End Get
        Set(value As String)
            _PrevUser = value
        End Set
    End Property

    Public Property IsAnaesRequired As String
        Get
            Return _IsAnaesRequired
        End Get
        Set(value As String)
            _IsAnaesRequired = value
        End Set
    End Property

    Public Property AnaesCode As String
        Get
            Return _AnaesCode
        End Get
        Set(value As String)
            _AnaesCode = value
        End Set
    End Property

    Public Property AnaesRemarks As String
        Get
            Return _AnaesRemarks
        End Get
        Set(value As String)
            _AnaesRemarks = value
        End Set
    End Property

    Public Property AnaesDoctor As String
        Get
            Return _AnaesDoctor
        End Get
        Set(value As String)
            _AnaesDoctor = value
        End Set
    End Property

    Public Property ListContrastDTO As List(Of RadiologyResultContrastAgentDTO)
        Get
            ' Returns the stored list, not a copy, so Add or Remove through this getter alters
            ' this instance's contents directly; the other three list getters behave the same way.
            Return _ListContrastDTO
        End Get
        Set(value As List(Of RadiologyResultContrastAgentDTO))
            ' Stores the given list reference itself, so later changes the caller makes to that
            ' list also appear here, and assigning Nothing makes the getter return Nothing.
            _ListContrastDTO = value
        End Set
    End Property

    Public Property ListFilimDTO As List(Of RadiologyResultFilimDetailsDTO)
        Get
            Return _ListFilimDTO
        End Get
        Set(value As List(Of RadiologyResultFilimDetailsDTO))
            _ListFilimDTO = value
        End Set
    End Property

    Public Property ListMedDTO As List(Of RadiologyMedicationDTO)
        Get
            Return _ListMedDTO
        End Get
        Set(value As List(Of RadiologyMedicationDTO))
            _ListMedDTO = value
        End Set
    End Property

    Public Property ListAttachDTO As List(Of RadiologyAttachmentDTO)
        Get
            Return _ListAttachDTO
        End Get
        Set(value As List(Of RadiologyAttachmentDTO))
            _ListAttachDTO = value
        End Set
    End Property

    Public Property SRC_PRILIMINARY As String
        Get
            Return _SRC_PRILIMINARY
        End Get
        Set(value As String)
            _SRC_PRILIMINARY = value
        End Set
    End Property

    Public Property SRC_PRILIMINARYUSER As String
        Get
            Return _SRC_PRILIMINARYUSER
        End Get
        Set(value As String)
            _SRC_PRILIMINARYUSER = value
        End Set
    End Property

    Public Property src_modified As String
        Get
            Return _src_modified
        End Get
        Set(value As String)
            _src_modified = value
        End Set
    End Property
#End Region
End Class
