''' <summary>
''' Keeps one record's values in read-write properties over private fields. Getters return each
''' field and setters store it unchanged, and no property checks or affects another. The class
''' derives from DTO but none of its own code calls into that base, and NotInheritable stops any
''' further subclassing.
''' </summary>
Public NotInheritable Class IPDiagnosisDto
    Inherits DTO

    ''' <summary>
    ''' _OpnKey, _Type and _Level are Integers that read 0 until set. Within this class, a stored 0
    ''' cannot be told apart from a value that was never assigned.
    ''' </summary>
    Private _OpnKey As Integer
    Private _ICD_Code As String
    Private _ICD_Version As String
    Private _PatientNo As String
    Private _Do_Code As String
    Private _Type As Integer
    Private _Level As Integer
    ''' <summary>
    ''' _EditDate is not refreshed when other properties change; callers must set it themselves.
    ''' Until then it reads DateTime.MinValue.
    ''' </summary>
    Private _EditDate As DateTime
    ''' <summary>
    ''' The explicit False matches the default value of a Boolean field, so a new object reports
    ''' Favourite as False until a caller sets it.
    ''' </summary>
    Private _Favourite As Boolean = False
    Private _ItemCode As String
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
End Class
