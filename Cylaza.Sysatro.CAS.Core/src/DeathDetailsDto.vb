''' <summary>
''' Carries one death record as plain state: twenty-eight private fields, each behind a public
''' read-write property whose getter returns the field and whose setter stores the incoming value
''' unchanged. No member validates, converts or cross-checks another, so any rule about required
''' values, formats or consistency must be kept by whoever fills or reads the object. Until
''' assigned, String properties return Nothing, Integer properties return 0 and DateTime properties
''' return DateTime.MinValue. Because DateTime is a value type, a caller cannot tell an unset date
''' from one set to DateTime.MinValue.
''' </summary>
Public Class DeathDetailsDto
    ''' <summary>
    ''' DrSlno, DrNo and the other identifiers here are Strings, so leading zeros survive and two
    ''' values compare as text; nothing trims, pads or checks their format.
    ''' </summary>
    Private _DrSlno As String
    Private _DrNo As String
    ''' <summary>
    ''' DrdDate is separate from DRDAdmitDate and DRDDeathDate; setting one never changes the
    ''' others.
    ''' </summary>
    Private _DrdDate As DateTime
    Private _PatientNo As String
    Private _SACode As String
    Private _PTName As String
    ''' <summary>
    ''' The address is held as four separate lines that no member joins. A caller building one
    ''' address string must concatenate them and allow for lines left as Nothing: in Visual Basic,
    ''' Nothing &amp; "x" yields "x", but calling Trim on a Nothing line throws a
    ''' NullReferenceException.
    ''' </summary>
    Private _Address1 As String
    Private _Address2 As String
    Private _Address3 As String
    Private _Address4 As String
    ''' <summary>
    ''' Gender is free text; no allowed set of values is enforced here.
    ''' </summary>
    Private _Gender As String
    ''' <summary>
    ''' Age is split across three Integers stored independently; the class neither normalizes nor
    ''' derives one from another, so DayAge 45 with MonthAge 0 and YearAge 0 stays exactly as given.
    ''' </summary>
    Private _DayAge As Integer
    Private _MonthAge As Integer
    Private _YearAge As Integer
    Private _RECode As String
    Private _Relative As String
    ''' <summary>
    ''' Admit and death dates are independent, and nothing enforces that DRDAdmitDate comes first. A
    ''' stay computed as DRDDeathDate minus DRDAdmitDate comes out negative if the two were swapped,
    ''' and spans nearly the whole calendar range if DRDAdmitDate was left at DateTime.MinValue.
    ''' </summary>
    Private _DRDAdmitDate As DateTime
    Private _DRDDeathDate As DateTime
    ''' <summary>
    ''' BedCode, AdDocCode and DeclareDocCode hold codes only; no matching names are kept in this
    ''' object.
    ''' </summary>
    Private _BedCode As String
    Private _AdDocCode As String
    Private _DeclareDocCode As String
    ''' <summary>
    ''' DRCType, IPOP and DataFrom are unvalidated strings. DataFrom here has no default, unlike
    ''' DischargeDiagnosisDto.DATAFROM, which starts as "E".
    ''' </summary>
    Private _DRCType As String
    Private _IPOP As String
    Private _UserCode As String
    ''' <summary>
    ''' AnticedentCause and UnderlyingCause are free text stored as given, with no length limit or
    ''' trimming applied here.
    ''' </summary>
    Private _AnticedentCause As String
    Private _UnderlyingCause As String
    Private _DataFrom As String
    ''' <summary>
    ''' IpNo has no link to PatientNo; nothing checks that the two belong together.
    ''' </summary>
    Private _IpNo As String


    Public Property DrSlno() As String
        Get
            Return _DrSlno
        End Get
        Set(ByVal value As String)
            _DrSlno = value
        End Set
    End Property

    Public Property DrNo() As String
        Get
            Return _DrNo
        End Get
        Set(ByVal value As String)
            _DrNo = value
        End Set
    End Property

    Public Property DrdDate() As DateTime
        Get
            Return _DrdDate
        End Get
        Set(ByVal value As DateTime)
            _DrdDate = value
        End Set
    End Property

    Public Property PatientNo() As String
        Get
            Return _PatientNo
        End Get
        Set(ByVal value As String)
            _PatientNo = value
        End Set
    End Property

    Public Property SACode() As String
        Get
            Return _SACode
        End Get
        Set(ByVal value As String)
            _SACode = value
        End Set
    End Property


    Public Property PTName() As String
        Get
            Return _PTName
        End Get
        Set(ByVal value As String)
            _PTName = value
        End Set
    End Property

    Public Property Address1() As String
        Get
            Return _Address1
        End Get
        Set(ByVal value As String)
            _Address1 = value
        End Set
    End Property

    Public Property Address2() As String
        Get
            Return _Address2
        End Get
        Set(ByVal value As String)
            _Address2 = value
        End Set
    End Property

    Public Property Address3() As String
        Get
            Return _Address3
        End Get
        Set(ByVal value As String)
            _Address3 = value
        End Set
    End Property


    Public Property Address4() As String
        Get
            Return _Address4
        End Get
        Set(ByVal value As String)
            _Address4 = value
        End Set
    End Property


    Public Property Gender() As String
        Get
            Return _Gender
        End Get
        Set(ByVal value As String)
            _Gender = value
        End Set
    End Property

    Public Property DayAge() As Integer
        Get
            Return _DayAge
        End Get
        Set(ByVal value As Integer)
            ' The setter accepts any Integer, including negatives, so an age of -1 is stored as
            ' given.
            _DayAge = value
        End Set
    End Property
    Public Property MonthAge() As Integer
        Get
            Return _MonthAge
        End Get
        Set(ByVal value As Integer)
            _MonthAge = value
        End Set
    End Property

    Public Property YearAge() As Integer
        Get
            Return _YearAge
        End Get
        Set(ByVal value As Integer)
            _YearAge = value
        End Set
    End Property


    Public Property RECode() As String
        Get
            Return _RECode
        End Get
        Set(ByVal value As String)
            _RECode = value
        End Set
    End Property
    Public Property Relative() As String
        Get
            Return _Relative
        End Get
        Set(ByVal value As String)
            _Relative = value
        End Set
    End Property


    Public Property DRDAdmitDate() As DateTime
        Get
            Return _DRDAdmitDate
        End Get
        Set(ByVal value As DateTime)
            _DRDAdmitDate = value
        End Set
    End Property
    Public Property DRDDeathDate() As DateTime
        Get
            Return _DRDDeathDate
        End Get
        Set(ByVal value As DateTime)
            _DRDDeathDate = value
        End Set
    End Property

    Public Property BedCode() As String
        Get
            Return _BedCode
        End Get
        Set(ByVal value As String)
            _BedCode = value
        End Set
    End Property

    Public Property AdDocCode() As String
        Get
            Return _AdDocCode
        End Get
        Set(ByVal value As String)
            _AdDocCode = value
        End Set
    End Property

    Public Property DeclareDocCode() As String
        Get
            Return _DeclareDocCode
        End Get
        Set(ByVal value As String)
            _DeclareDocCode = value
        End Set
    End Property


    Public Property DRCType() As String
        Get
            Return _DRCType
        End Get
        Set(ByVal value As String)
            _DRCType = value
        End Set
    End Property


    Public Property IPOP() As String
        Get
            Return _IPOP
        End Get
        Set(ByVal value As String)
            _IPOP = value
        End Set
    End Property


    Public Property UserCode() As String
        Get
            Return _UserCode
        End Get
        Set(ByVal value As String)
            _UserCode = value
        End Set
    End Property
    Public Property AnticedentCause() As String
        Get
            Return _AnticedentCause
        End Get
        Set(ByVal value As String)
            _AnticedentCause = value
        End Set
    End Property
    Public Property UnderlyingCause() As String
        Get
            Return _UnderlyingCause
        End Get
        Set(ByVal value As String)
            _UnderlyingCause = value
        End Set
    End Property

    Public Property DataFrom() As String
        Get
            Return _DataFrom
        End Get
        Set(ByVal value As String)
            _DataFrom = value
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

End Class
