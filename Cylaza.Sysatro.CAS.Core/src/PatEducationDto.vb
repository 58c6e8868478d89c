''' <summary>
''' A sealed property bag holds one PatEducation entry: a subject, a description, a ShareTypes
''' scope, an Active flag, three code strings and a creation time, each passed straight through with
''' no checks. Unset strings are Nothing, Active is False and CreatedDate is DateTime.MinValue.
''' </summary>
Public NotInheritable Class PatEducationDto
    Inherits DTO
    Public Enum ShareTypes
        ''' <summary>
        ''' Private and Public are VB keywords, so the brackets let them serve as member names. The
        ''' names stay exactly as written, so ShareTypes.public.ToString() returns "public" and a
        ''' case-sensitive Enum.Parse of "Public" fails.
        ''' </summary>
        [Private] = 1
        MyDepartment = 2
        CurrentClinic = 3
        [public] = 4
        ' The short names the data layer uses for the same values.
        MyDept = MyDepartment
        ''' <summary>
        ''' MyDept and CurClinic share the values 2 and 3 with the long names. Formatting either
        ''' value may yield either name, so compare ShareType by value rather than by its text.
        ''' </summary>
        CurClinic = CurrentClinic
    End Enum


    Private _SerialNo As Long
    Private _Subject As String
    Private _Description As String
    ''' <summary>
    ''' A new object's ShareType is 0, which no member names, until a caller assigns one.
    ''' </summary>
    Private _ShareType As ShareTypes
    Private _Active As Boolean
    Private _DoCode As String
    Private _SpecialityCode As String
    Private _DepartmentCode As String
    Private _CreatedDate As DateTime

    Public Sub New()
    End Sub

    Public Property SerialNo() As Long
        Get
            Return _SerialNo
        End Get
        Set(ByVal value As Long)
            _SerialNo = value
        End Set
    End Property

    Public Property Subject() As String
        Get
            Return _Subject
        End Get
        Set(ByVal value As String)
            _Subject = value
        End Set
    End Property

    Public Property Description() As String
        Get
            Return _Description
        End Get
        Set(ByVal value As String)
            _Description = value
        End Set
    End Property

    Public Property ShareType() As ShareTypes
        Get
            Return _ShareType
        End Get
        Set(ByVal value As ShareTypes)
            _ShareType = value
        End Set
    End Property

    Public Property Active() As Boolean
        Get
            Return _Active
        End Get
        Set(ByVal value As Boolean)
            _Active = value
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

    Public Property SpecialityCode() As String
        Get
            Return _SpecialityCode
        End Get
        Set(ByVal value As String)
            _SpecialityCode = value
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

    Public Property CreatedDate() As DateTime
        Get
            Return _CreatedDate
        End Get
        Set(ByVal value As DateTime)
            _CreatedDate = value
        End Set
    End Property


End Class
