''' <summary>
''' Carries one record of ICD-coded values as plain properties with no logic; values pass in only
''' through setters and out through getters, and the class is sealed while inheriting DTO. Besides
''' the code fields it holds verification values (ICD_Verify, verifyuscode, verifydate) and
''' tooth-related fields (ToothNo, ToothSurface, ToothSlno, Coords, ToothPdcode), each independent
''' of the others. Defaults differ by type: unset strings are Nothing except IccOrigCdCode, integers
''' are 0, booleans False and dates DateTime.MinValue.
''' </summary>
Public NotInheritable Class DiagnosisDto
    Inherits DTO
#Region "Declarations"

    ''' <summary>
    ''' OpnKey defaults to 0, which a caller cannot tell apart from a key set explicitly to 0.
    ''' </summary>
    Private _OpnKey As Integer
    ''' <summary>
    ''' Unlike the DeptReturn classes, these strings have no initializer and stay Nothing until set,
    ''' so reading ICD_Code or PatientNo before assignment and calling a string method on it throws
    ''' a NullReferenceException.
    ''' </summary>
    Private _ICD_Code As String
    Private _ICD_Version As String
    Private _PatientNo As String
    Private _Do_Code As String
    ''' <summary>
    ''' Type and Level are plain Integers with no range check; any value, including negatives, is
    ''' kept.
    ''' </summary>
    Private _Type As Integer
    Private _Level As Integer
    Private _EditDate As DateTime
    ''' <summary>
    ''' Favourite and Removed are explicitly initialized to False, which is also the Boolean
    ''' default; Removed is only a stored flag and nothing here filters on it.
    ''' </summary>
    Private _Favourite As Boolean = False
    Private _ItemCode As String
    Private _CatCode As String
    Private _Removed As Boolean = False
    ''' <summary>
    ''' The only string field given "" as its start value, so IccOrigCdCode reads as empty rather
    ''' than Nothing on a new object.
    ''' </summary>
    Private _IccOrigCdCode As String = ""
    Private _ICD_Verify As String
    Private _verifyuscode As String
    ''' <summary>
    ''' verifydate reads as DateTime.MinValue until set, and nothing ties it to ICD_Verify or
    ''' verifyuscode being filled.
    ''' </summary>
    Private _verifydate As DateTime
    Private _PA_CODE As String
    Private _ToothNo As String
    Private _ToothSurface As String
    Private _ToothSlno As String
    ''' <summary>
    ''' Coords is free text; no coordinate format is parsed or enforced here.
    ''' </summary>
    Private _Coords As String
    Private _ToothPdcode As String

#End Region

#Region "Properties"

    Public Property OpnKey() As Integer
        Get
            Return _OpnKey
        End Get
        Set(ByVal value As Integer)
            _OpnKey = value
        End Set
    End Property

    Public Property ICD_Code() As String
        Get
            Return _ICD_Code
        End Get
        Set(ByVal value As String)
            _ICD_Code = value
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

    Public Property PatientNo() As String
        Get
            Return _PatientNo
        End Get
        Set(ByVal value As String)
            _PatientNo = value
        End Set
    End Property

    Public Property Do_Code() As String
        Get
            Return _Do_Code
        End Get
        Set(ByVal value As String)
            _Do_Code = value
        End Set
    End Property

    Public Property Type() As Integer
        Get
            Return _Type
        End Get
        Set(ByVal value As Integer)
            _Type = value
        End Set
    End Property

    Public Property Level() As Integer
        Get
            Return _Level
        End Get
        Set(ByVal value As Integer)
            _Level = value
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

    Public Property Favourite() As Boolean
        Get
            Return _Favourite
        End Get
        Set(ByVal value As Boolean)
            _Favourite = value
        End Set
    End Property

    Public Property ItemCode() As String
        Get
            Return _ItemCode
        End Get
        Set(ByVal value As String)
            _ItemCode = value
        End Set
    End Property
    Public Property CatCode() As String
        Get
            Return _CatCode
        End Get
        Set(ByVal value As String)
            _CatCode = value
        End Set
    End Property
    Public Property Removed() As Boolean
        Get
            Return _Removed
        End Get
        Set(ByVal value As Boolean)
            _Removed = value
        End Set
    End Property

    Public Property IccOrigCdCode() As String
        Get
            Return _IccOrigCdCode
        End Get
        Set(ByVal value As String)
            _IccOrigCdCode = value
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
     Public Property verifyuscode() As String
        Get
            Return _verifyuscode
        End Get
        Set(ByVal value As String)
            _verifyuscode = value
        End Set
    End Property
    Public Property verifydate() As DateTime
        Get
            Return _verifydate
        End Get
        Set(ByVal value As DateTime)
            _verifydate = value
        End Set
    End Property


    Public Property PA_CODE() As String
        Get
            Return _PA_CODE
        End Get
        Set(ByVal value As String)
            _PA_CODE = value
        End Set
    End Property
    Public Property ToothNo() As String
        Get
            Return _ToothNo
        End Get
        Set(ByVal value As String)
            _ToothNo = value
        End Set
    End Property
    Public Property ToothSurface() As String
        Get
            Return _ToothSurface
        End Get
        Set(ByVal value As String)
            _ToothSurface = value
        End Set
    End Property
    Public Property ToothSlno() As String
        Get
            Return _ToothSlno
        End Get
        Set(ByVal value As String)
            _ToothSlno = value
        End Set
    End Property

    Public Property Coords() As String
        Get
            Return _Coords
        End Get
        Set(ByVal value As String)
            _Coords = value
        End Set
    End Property

    Public Property ToothPdcode() As String
        Get
            Return _ToothPdcode
        End Get
        Set(ByVal value As String)
            _ToothPdcode = value
        End Set
    End Property
#End Region

End Class
