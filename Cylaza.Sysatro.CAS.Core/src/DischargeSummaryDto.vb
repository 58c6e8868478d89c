''' <summary>
''' Describes one discharge-summary section together with its approval, signing and doctor details.
''' The first group of fields carries column name, display text, sort order and selection flags. The
''' rest record who prepared, approved, cancelled or signed the summary, and the doctors and
''' department attached. Each property is a direct get/set on its field with no validation, so
''' flags, codes and dates are never reconciled with each other here. Several fields start with
''' explicit defaults ("", "N", 0 or False), while the others start as Nothing or DateTime.MinValue,
''' which matters when callers test for "not set".
''' </summary>
Public Class DischargeSummaryDto

    ''' <summary>
    ''' These display strings start as "", so they can be concatenated or bound without a Nothing
    ''' check.
    ''' </summary>
    Private _Description As String = ""
    Private _ColumnName As String = ""
    Private _DisplayDesc As String = ""
    ''' <summary>
    ''' Assigning Nothing to a DateTime gives DateTime.MinValue, the same value an uninitialised
    ''' DateTime field has, so this initializer changes nothing observable.
    ''' </summary>
    Private _EDate As DateTime = Nothing
    Private _USCode As String
    ''' <summary>
    ''' SortOrder and SlNo are Integers defaulting to 0; nothing prevents two sections from sharing
    ''' either value.
    ''' </summary>
    Private _SortOrder As Integer
    Private _SlNo As Integer
    Private _Status As String
    Private _DpCode As String
    ''' <summary>
    ''' The report variants are kept apart from DisplayDesc and SortOrder, so a section can read and
    ''' sort differently in a report than on screen; setting one pair never touches the other.
    ''' </summary>
    Private _DisplayDescRpt As String = ""
    Private _SortOrderRpt As Integer
    Private _Type As String = ""
    ''' <summary>
    ''' Selected is an Integer starting at 0, not a Boolean, and the class does not limit it to 0
    ''' and 1; any value assigned is kept as given.
    ''' </summary>
    Private _Selected As Integer = 0
    Private _SourceType As String = ""
    Private _TemplateReqd As String = ""
    ''' <summary>
    ''' DeathSumSel starts as "N" but, being a String, accepts any text.
    ''' </summary>
    Private _DeathSumSel As String = "N"
    Private _DSSlno As String
    ''' <summary>
    ''' DisChargeApproval defaults to False and is independent of ApprovedDocode, ApprovedUserCode
    ''' and ApprovedDate. Setting the flag does not fill those fields, and filling them does not set
    ''' the flag.
    ''' </summary>
    Private _DisChargeApproval As Boolean = False
    Private _PreparedDoCode As String

    Private _ApprovedDocode As String
    Private _ApprovedUserCode As String
    ''' <summary>
    ''' ApprovedDate and ApprCancelDate read DateTime.MinValue until set. With no Nullable type,
    ''' that value is the only marker of "unset", so a real date equal to it cannot be told apart.
    ''' </summary>
    Private _ApprovedDate As DateTime
    Private _ApprCancelDate As DateTime
    Private _ApprCancelUserCode As String
    Private _SignedUserCode As String
    ''' <summary>
    ''' SigAuthorisation and DefaultSigAuthorisation are two separate Booleans, both False at first.
    ''' Nothing copies the default into SigAuthorisation; a caller wanting that must assign it.
    ''' </summary>
    Private _SigAuthorisation As Boolean = False
    ''' <summary>
    ''' DischrgeDate is independent of EDate and ApprovedDate, and no ordering between them is
    ''' checked.
    ''' </summary>
    Private _DischrgeDate As DateTime
    ''' <summary>
    ''' The main doctor, doctor and referring doctor, and the department, are each stored as a name
    ''' or description plus a code with no link between the two. Changing a code here does not
    ''' update the matching name.
    ''' </summary>
    Private _MainDoctoName As String
    Private _mainDoctCode As String
    Private _spcDesc As String
    Private _Rank As String
    Private _TypeHeadAsst As String
    Private _QualHeadAsst As String
    Private _DepartmentCode As String
    Private _DeptDesc As String
    Private _DoctorName As String
    Private _DoctorCode As String
    Private _DoctorQual As String
    Private _RefDocname As String
    Private _RefDoCode As String
    ''' <summary>
    ''' EmpPrepared starts as "N" and is independent of PreparedDoCode, so the two can disagree.
    ''' </summary>
    Private _EmpPrepared As String = "N"
    Private _DefaultSigAuthorisation As Boolean = False

    Public Property Description() As String
        Get
            Return _Description
        End Get
        Set(ByVal value As String)
            _Description = value
        End Set
    End Property

    Public Property ColumnName() As String
        Get
            Return _ColumnName
        End Get
        Set(ByVal value As String)
            _ColumnName = value
        End Set
    End Property
    Public Property DisplayDesc() As String
        Get
            Return _DisplayDesc
        End Get
        Set(ByVal value As String)
            _DisplayDesc = value
        End Set
    End Property
    Public Property EDate() As DateTime
        Get
            Return _EDate
        End Get
        Set(ByVal value As DateTime)
            _EDate = value
        End Set
    End Property
    Public Property USCode() As String
        Get
            Return _USCode
        End Get
        Set(ByVal value As String)
            _USCode = value
        End Set
    End Property
    Public Property SortOrder() As Integer
        Get
            Return _SortOrder
        End Get
        Set(ByVal value As Integer)
            _SortOrder = value
        End Set
    End Property
    Public Property SlNo() As Integer
        Get
            Return _SlNo
        End Get
        Set(ByVal value As Integer)
            _SlNo = value
        End Set
    End Property
    Public Property Status() As String
        Get
            Return _Status
        End Get
        Set(ByVal value As String)
            _Status = value
        End Set
    End Property
    Public Property DpCode() As String
        Get
            Return _DpCode
        End Get
        Set(ByVal value As String)
            _DpCode = value
        End Set
    End Property
    Public Property DisplayDescRpt() As String
        Get
            Return _DisplayDescRpt
        End Get
        Set(ByVal value As String)
            _DisplayDescRpt = value
        End Set
    End Property
    Public Property SortOrderRpt() As Integer
        Get
            Return _SortOrderRpt
        End Get
        Set(ByVal value As Integer)
            _SortOrderRpt = value
        End Set
    End Property
    ''' <summary>
    ''' Type here is a String, while DischargeDiagnosisDto.type is an Integer; mapping between them
    ''' needs an explicit conversion.
    ''' </summary>
    Public Property Type() As String
        Get
            Return _Type
        End Get
        Set(ByVal value As String)
            _Type = value
        End Set
    End Property

    Public Property Selected() As Integer
        Get
            Return _Selected
        End Get
        Set(ByVal value As Integer)
            _Selected = value
        End Set
    End Property

    Public Property SourceType() As String
        Get
            Return _SourceType
        End Get
        Set(ByVal value As String)
            _SourceType = value
        End Set
    End Property


    Public Property TemplateReqd() As String
        Get
            Return _TemplateReqd
        End Get
        Set(ByVal value As String)
            _TemplateReqd = value
        End Set
    End Property
    Public Property DeathSumSel() As String
        Get
            Return _DeathSumSel
        End Get
        Set(ByVal value As String)
            _DeathSumSel = value
        End Set
    End Property
    Public Property DSSlno() As String
        Get
            Return _DSSlno
        End Get
        Set(ByVal value As String)
            _DSSlno = value
        End Set
    End Property

    Public Property DisChargeApproval() As Boolean
        Get
            Return _DisChargeApproval
        End Get
        Set(ByVal value As Boolean)
            _DisChargeApproval = value
        End Set
    End Property


    Public Property PreparedDoCode() As String
        Get
            Return _PreparedDoCode
        End Get
        Set(ByVal value As String)
            _PreparedDoCode = value
        End Set
    End Property
    Public Property ApprovedDocode() As String
        Get
            Return _ApprovedDocode
        End Get
        Set(ByVal value As String)
            _ApprovedDocode = value
        End Set
    End Property
    Public Property ApprovedUserCode() As String
        Get
            Return _ApprovedUserCode
        End Get
        Set(ByVal value As String)
            _ApprovedUserCode = value
        End Set
    End Property
    Public Property ApprovedDate() As DateTime
        Get
            Return _ApprovedDate
        End Get
        Set(ByVal value As DateTime)
            _ApprovedDate = value
        End Set
    End Property

    Public Property ApprCancelDate() As DateTime
        Get
            Return _ApprCancelDate
        End Get
        Set(ByVal value As DateTime)
            _ApprCancelDate = value
        End Set
    End Property
    Public Property ApprCancelUserCode() As String
        Get
            Return _ApprCancelUserCode
        End Get
        Set(ByVal value As String)
            _ApprCancelUserCode = value
        End Set
    End Property
    Public Property SignedUserCode() As String
        Get
            Return _SignedUserCode
        End Get
        Set(ByVal value As String)
            _SignedUserCode = value
        End Set
    End Property

    Public Property SigAuthorisation() As Boolean
        Get
            Return _SigAuthorisation
        End Get
        Set(ByVal value As Boolean)
            _SigAuthorisation = value
        End Set
    End Property
    Public Property DischrgeDate() As DateTime
        Get
            Return _DischrgeDate
        End Get
        Set(ByVal value As DateTime)
            _DischrgeDate = value
        End Set
    End Property
    Public Property MainDoctoName() As String
        Get
            Return _MainDoctoName
        End Get
        Set(ByVal value As String)
            _MainDoctoName = value
        End Set
    End Property
    ''' <summary>
    ''' Visual Basic is case-insensitive, so this property can also be referenced as MainDoctCode.
    ''' </summary>
    Public Property mainDoctCode() As String
        Get
            Return _mainDoctCode
        End Get
        Set(ByVal value As String)
            _mainDoctCode = value
        End Set
    End Property

    Public Property spcDesc() As String
        Get
            Return _spcDesc
        End Get
        Set(ByVal value As String)
            _spcDesc = value
        End Set
    End Property

    Public Property Rank() As String
        Get
            Return _Rank
        End Get
        Set(ByVal value As String)
            _Rank = value
        End Set
    End Property
    Public Property TypeHeadAsst() As String
        Get
            Return _TypeHeadAsst
        End Get
        Set(ByVal value As String)
            _TypeHeadAsst = value
        End Set
    End Property
    Public Property QualHeadAsst() As String
        Get
            Return _QualHeadAsst
        End Get
        Set(ByVal value As String)
            _QualHeadAsst = value
        End Set
    End Property

    Public Property DepartmentCode() As String
        Get
            Return _DepartmentCode
        End Get
        Set(ByVal value As String)
            _DepartmentCode = value
        End Set
    End Property

    Public Property DeptDesc() As String
        Get
            Return _DeptDesc
        End Get
        Set(ByVal value As String)
            _DeptDesc = value
        End Set
    End Property
    Public Property DoctorName() As String
        Get
            Return _DoctorName
        End Get
        Set(ByVal value As String)
            _DoctorName = value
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
    Public Property DoctorQual() As String
        Get
            Return _DoctorQual
        End Get
        Set(ByVal value As String)
            _DoctorQual = value
        End Set
    End Property

    Public Property RefDocname() As String
        Get
            Return _RefDocname
        End Get
        Set(ByVal value As String)
            _RefDocname = value
        End Set
    End Property

    Public Property RefDoCode() As String
        Get
            Return _RefDoCode
        End Get
        Set(ByVal value As String)
            _RefDoCode = value
        End Set
    End Property

    Public Property EmpPrepared() As String
        Get
            Return _EmpPrepared
        End Get
        Set(ByVal value As String)
            _EmpPrepared = value
        End Set
    End Property
    Public Property DefaultSigAuthorisation() As Boolean
        Get
            Return _DefaultSigAuthorisation
        End Get
        Set(ByVal value As Boolean)
            _DefaultSigAuthorisation = value
        End Set
    End Property

End Class
