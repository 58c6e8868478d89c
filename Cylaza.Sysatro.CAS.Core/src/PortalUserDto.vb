''' <summary>
''' Carries one portal user account: a Long code, login name and password, display name, mobile and
''' email, active state, balance, patient and civil card numbers, and sub-patient, doctor and family
''' fields. Each property stores and returns its field as given, with no checks or transformations.
''' Most Strings start as "" so they can be read without a Nothing check, but NewPatient and
''' Relation start as Nothing. Numbers start at zero and both Booleans at False. The class is
''' NotInheritable, so it cannot be subclassed.
''' </summary>
Public NotInheritable Class PortalUserDto
    Inherits DTO

    ''' <summary>
    ''' PunCode is a Long, so it holds values beyond the Integer range. It is 0 on a new instance.
    ''' </summary>
    Private _PunCode As Long
    ''' <summary>
    ''' These String fields start as "", so UserName, Password, DisplayName, Mobile and EMail are
    ''' never Nothing unless a caller assigns Nothing.
    ''' </summary>
    Private _UserName As String = ""
    Private _Password As String = ""
    Private _DisplayName As String = ""
    Private _Mobile As String = ""
    Private _EMail As String = ""
    ''' <summary>
    ''' Active starts as False, so a new instance reports the account as not active until it is set
    ''' to True.
    ''' </summary>
    Private _Active As Boolean
    ''' <summary>
    ''' Balance is a Double starting at 0, and the setter accepts negative values.
    ''' </summary>
    Private _Balance As Double
    Private _PatientNo As String = ""
    Private _civilcardno As String = ""
    Private _ActivationId As String = ""
    ''' <summary>
    ''' mobileverification is a text flag starting at "N", not a Boolean.
    ''' </summary>
    Private _mobileverification As String = "N"
    ''' <summary>
    ''' SubPatientNo and FamilyName start as "", separate from PatientNo. Setting one never changes
    ''' the other.
    ''' </summary>
    Private _SubPatientNo As String = "" '27-FEB-2020 For sub patient login CasCr1356
    Private _FamilyName As String = "" '27-FEB-2020 For sub patient login CasCr1356
    Private _Doctor As String = "" '06-MAR-2020 For Doctor Delegate CasCr1356
    ''' <summary>
    ''' IsNewPatient and NewPatient are independent fields. Setting the Boolean leaves the String
    ''' unchanged, and the reverse also holds.
    ''' </summary>
    Private _IsNewPatient As Boolean
    ''' <summary>
    ''' NewPatient has no initializer, so it reads Nothing, not "", until assigned.
    ''' </summary>
    Private _NewPatient As String
    ''' <summary>
    ''' MemberID is an Integer that defaults to 0 when it is not set.
    ''' </summary>
    Private _MemberID As Integer
    ''' <summary>
    ''' Relation also lacks an initializer and reads Nothing on a new instance, unlike most other
    ''' Strings here.
    ''' </summary>
    Private _Relation As String

    Public Property PunCode() As Long
        Get
            Return _PunCode
        End Get
        Set(ByVal value As Long)
            _PunCode = value
        End Set
    End Property

    Public Property UserName() As String
        Get
            Return _UserName
        End Get
        Set(ByVal value As String)
            _UserName = value
        End Set
    End Property

    ''' <summary>
    ''' The Password setter stores the value exactly as given, and the getter returns it unchanged.
    ''' </summary>
    Public Property Password() As String
        Get
            Return _Password
        End Get
        Set(ByVal value As String)
            _Password = value
        End Set
    End Property

    Public Property DisplayName() As String
        Get
            Return _DisplayName
        End Get
        Set(ByVal value As String)
            _DisplayName = value
        End Set
    End Property

    Public Property Mobile() As String
        Get
            Return _Mobile
        End Get
        Set(ByVal value As String)
            _Mobile = value
        End Set
    End Property

    Public Property EMail() As String
        Get
            Return _EMail
        End Get
        Set(ByVal value As String)
            _EMail = value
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

    Public Property Balance() As Double
        Get
            Return _Balance
        End Get
        Set(ByVal value As Double)
            _Balance = value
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

    Public Property civilcardno() As String
        Get
            Return _civilcardno
        End Get
        Set(ByVal value As String)
            _civilcardno = value
        End Set
    End Property

    Public Property ActivationId() As String
        Get
            Return _ActivationId
        End Get
        Set(ByVal value As String)
            _ActivationId = value
        End Set
    End Property

    Public Property mobileverification() As String
        Get
            Return _mobileverification
        End Get
        Set(ByVal value As String)
            _mobileverification = value
        End Set
    End Property

    '27-FEB-2020 For sub patient login CasCr1356
    Public Property SubPatientNo() As String
        Get
            Return _SubPatientNo
        End Get
        Set(ByVal value As String)
            _SubPatientNo = value
        End Set
    End Property

    '27-FEB-2020 For sub patient login CasCr1356
    Public Property FamilyName() As String
        Get
            Return _FamilyName
        End Get
        Set(ByVal value As String)
            _FamilyName = value
        End Set
    End Property

    '06-MAR-2020 For Doctor Delegate CasCr1356
    Public Property Doctor() As String
        Get
            Return _Doctor
        End Get
        Set(ByVal value As String)
            _Doctor = value
        End Set
    End Property

    Public Property IsNewPatient() As Boolean
        Get
            Return _IsNewPatient
        End Get
        Set(ByVal value As Boolean)
            _IsNewPatient = value
        End Set
    End Property

    Public Property NewPatient() As String
        Get
            Return _NewPatient
        End Get
        Set(ByVal value As String)
            _NewPatient = value
        End Set
    End Property

    Public Property MemberID() As Integer
        Get
            Return _MemberID
        End Get
        Set(ByVal value As Integer)
            _MemberID = value
        End Set
    End Property

    Public Property Relation() As String
        Get
            Return _Relation
        End Get
        Set(ByVal value As String)
            _Relation = value
        End Set
    End Property

End Class
