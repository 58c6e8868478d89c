''' <summary>
''' Models a diagnosis header and its rows. DischargeDiagnosisMastDto holds patient, admission and
''' date fields plus DischargeDiagList, a list of DischargeDiagnosisDto items, each carrying one
''' diagnosis code with its own verification fields. The two classes share field names such as
''' PT_NO, IPNO, DO_CODE and US_CODE, but nothing copies values between them. A caller filling the
''' header must therefore also set those fields on each row where the rows need them. Every member
''' is a plain get/set pair with no validation, so ordering, duplicate rows and empty lists are left
''' to callers.
''' </summary>
Public Class DischargeDiagnosisMastDto
    Private _PT_NO As String
    Private _IPNO As String
    Private _DSSlNo As String
    ''' <summary>
    ''' IPD_date and IPD_disc are independent DateTime values that read DateTime.MinValue until set;
    ''' no check keeps the second on or after the first.
    ''' </summary>
    Private _IPD_date As DateTime
    Private _IPD_disc As DateTime
    Private _OtherDiagnosis As String
    Private _DO_CODE As String
    Private _US_CODE As String
    ''' <summary>
    ''' This field starts as Nothing, so a caller must assign a list before adding rows or looping;
    ''' otherwise Add or For Each throws a NullReferenceException. The setter stores the reference
    ''' it receives, so when a List(Of T) is passed, rows the caller adds to it later are seen
    ''' through this property too.
    ''' </summary>
    Private _DischargeDiagList As IList(Of DischargeDiagnosisDto)
    Private _SeniorResidentCode As String
    ''' <summary>
    ''' These three age parts are stored independently and read 0 until set, with no normalization
    ''' between days, months and years.
    ''' </summary>
    Private _DayAge As Integer
    Private _MonthAge As Integer
    Private _YearAge As Integer
    ''' <summary>
    ''' CvSlno and TrSlno are plain strings matching same-named fields in DischargeInvestigationDTO;
    ''' the classes share no code, so equal values must be copied by the caller.
    ''' </summary>
    Private _CvSlno As String
    Private _TrSlno As String

    Property PT_NO() As String
        Get
            Return _PT_NO
        End Get
        Set(ByVal value As String)
            _PT_NO = value
        End Set
    End Property

    Property IPNO() As String
        Get
            Return _IPNO
        End Get
        Set(ByVal Value As String)
            _IPNO = Value
        End Set
    End Property

    Property DSSlNo() As String
        Get
            Return _DSSlNo
        End Get
        Set(ByVal value As String)
            _DSSlNo = value
        End Set
    End Property

    Property IPD_date() As DateTime
        Get
            Return _IPD_date
        End Get
        Set(ByVal value As DateTime)
            _IPD_date = value
        End Set
    End Property

    Property IPD_disc() As DateTime
        Get
            Return _IPD_disc
        End Get
        Set(ByVal value As DateTime)
            _IPD_disc = value
        End Set
    End Property

    Property OtherDiagnosis() As String
        Get
            Return _OtherDiagnosis
        End Get
        Set(ByVal value As String)
            _OtherDiagnosis = value
        End Set
    End Property

    Property DO_CODE() As String
        Get
            Return _DO_CODE
        End Get
        Set(ByVal value As String)
            _DO_CODE = value

        End Set
    End Property

    Property US_CODE() As String
        Get
            Return _US_CODE
        End Get
        Set(ByVal value As String)
            _US_CODE = value
        End Set
    End Property


    Public Property DischargeDiagList() As IList(Of DischargeDiagnosisDto)
        Get
            Return _DischargeDiagList
        End Get
        Set(ByVal value As IList(Of DischargeDiagnosisDto))
            _DischargeDiagList = value
        End Set
    End Property
 

    Property SeniorResidentCode() As String
        Get
            Return _SeniorResidentCode
        End Get
        Set(ByVal value As String)
            _SeniorResidentCode = value
        End Set
    End Property

    Property DayAge() As Integer
        Get
            Return _DayAge
        End Get
        Set(ByVal value As Integer)
            _DayAge = value
        End Set
    End Property

    Property MonthAge() As Integer
        Get
            Return _MonthAge
        End Get
        Set(ByVal value As Integer)
            _MonthAge = value
        End Set
    End Property

    Property YearAge() As Integer
        Get
            Return _YearAge
        End Get
        Set(ByVal value As Integer)

            _YearAge = value
        End Set
    End Property
    Property CvSlno() As String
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

End Class

Public Class DischargeDiagnosisDto
    Private _PT_NO As String
    Private _IPNO As String
    Private _DO_CODE As String
    Private _US_CODE As String
    Private _DGCAT_CODE As String
    ''' <summary>
    ''' Defaults to 1, so a row whose type is never assigned reads 1 rather than 0.
    ''' </summary>
    Private _type As Integer = 1
    Private _ICD_CODE As String
    ''' <summary>
    ''' Defaults to "E". Rows built without assigning DATAFROM carry that value, unlike most other
    ''' strings in this class, which start as Nothing.
    ''' </summary>
    Private _DATAFROM As String = "E"
    Private _level As String
    ''' <summary>
    ''' Each row's DS_SlNo is a separate field from the header's DSSlNo; nothing keeps the two
    ''' equal.
    ''' </summary>
    Private _DS_SlNo As String
    Private _ICD_Version As String
    ''' <summary>
    ''' ICD_Verify, DDC_VERIFYUSCODE and DDC_VERIFYDATE are stored independently. DDC_VERIFYDATE
    ''' reads DateTime.MinValue until set, and because no member ties it to ICD_Verify, a verify
    ''' value can sit beside an unset date.
    ''' </summary>
    Private _ICD_Verify As String
    Private _DDC_VERIFYUSCODE As String
    Private _DDC_VERIFYDATE As DateTime
    Private _PA_CODE As String

    Property PT_NO() As String
        Get
            Return _PT_NO
        End Get
        Set(ByVal value As String)
            _PT_NO = value
        End Set
    End Property

    Property IPNO() As String
        Get
            Return _IPNO
        End Get
        Set(ByVal value As String)
            _IPNO = value
        End Set
    End Property

    Property DO_CODE() As String
        Get
            Return _DO_CODE
        End Get
        Set(ByVal value As String)
            _DO_CODE = value
        End Set
    End Property

    Property US_CODE() As String
        Get
            Return _US_CODE
        End Get
        Set(ByVal value As String)
            _US_CODE = value
        End Set
    End Property
    Property DGCAT_CODE() As String
        Get
            Return _DGCAT_CODE
        End Get
        Set(ByVal value As String)
            _DGCAT_CODE = value
        End Set
    End Property


    Property type() As Integer
        Get
            Return _type
        End Get
        Set(ByVal value As Integer)
            _type = value
        End Set
    End Property

    Property ICD_CODE() As String
        Get
            Return _ICD_CODE
        End Get
        Set(ByVal value As String)
            _ICD_CODE = value
        End Set
    End Property

    Property DATAFROM() As String
        Get
            Return _DATAFROM
        End Get
        Set(ByVal value As String)
            _DATAFROM = value
        End Set
    End Property

    ''' <summary>
    ''' level is a String, so any sort on it compares as text and places "10" before "2".
    ''' </summary>
    Property level() As String
        Get
            Return _level
        End Get
        Set(ByVal value As String)
            _level = value
        End Set
    End Property



    Property DS_SlNo() As String
        Get
            Return _DS_SlNo
        End Get
        Set(ByVal value As String)
            _DS_SlNo = value
        End Set
    End Property

    Public Property ICD_Version() As String
        Get
            Return _ICD_Version
        End Get
        Set(ByVal value As String)
            _ICD_Version = value
        End Set
    End Property
    Public Property ICD_Verify() As String
        Get
            Return _ICD_Verify
        End Get
        Set(ByVal value As String)
            _ICD_Verify = value
        End Set
    End Property
    Public Property DDC_VERIFYUSCODE() As String
        Get
            Return _DDC_VERIFYUSCODE
        End Get
        Set(ByVal Value As String)
            _DDC_VERIFYUSCODE = Value
        End Set
    End Property

    Public Property DDC_VERIFYDATE() As DateTime
        Get
            Return _DDC_VERIFYDATE
        End Get
        Set(ByVal Value As DateTime)
            _DDC_VERIFYDATE = Value
        End Set
    End Property
    Public Property PA_CODE() As String
        Get
            Return _PA_CODE
        End Get
        Set(ByVal Value As String)
            _PA_CODE = Value
        End Set
    End Property
End Class
