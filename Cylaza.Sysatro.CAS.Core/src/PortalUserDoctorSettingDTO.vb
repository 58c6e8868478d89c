''' <summary>
''' Holds portal appointment settings for one doctor and session pair as plain properties on the DTO
''' base type. NetToken, StartingToken, Steps and AppointmentCount start at 0. SessionCode,
''' DoctorCode, NonConsDays and the two Enable flags start as Nothing. No setter enforces a relation
''' between the token numbers, such as StartingToken being no more than NetToken.
''' </summary>
Public Class PortalUserDoctorSettingDTO
    Inherits DTO

    'Portal User Doctor Settings
    Private _SessionCode As String
    Private _DoctorCode As String
    Private _NetToken As Integer
    Private _StartingToken As Integer
    ''' <summary>
    ''' Stays 0 unless set, and no setter rejects zero or negative values.
    ''' </summary>
    Private _Steps As Integer
    ''' <summary>
    ''' A free-form string whose layout is not parsed or checked here.
    ''' </summary>
    Private _NonConsDays As String
    Private _AppointmentCount As Integer
    ''' <summary>
    ''' Both Enable flags are strings rather than Booleans, so any value is accepted, and an unset
    ''' flag reads Nothing rather than a "no" value.
    ''' </summary>
    Private _EnableWebAppointment As String
    Private _EnableTeleconsult As String

    Public Property SessionCode() As String
        Get
            Return _SessionCode
        End Get
        Set(ByVal value As String)
            _SessionCode = value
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

    Public Property NetToken() As Integer
        Get
            Return _NetToken
        End Get
        Set(ByVal value As Integer)
            _NetToken = value
        End Set
    End Property

    Public Property StartingToken() As Integer
        Get
            Return _StartingToken
        End Get
        Set(ByVal value As Integer)
            _StartingToken = value
        End Set
    End Property

    Public Property Steps() As Integer
        Get
            Return _Steps
        End Get
        Set(ByVal value As Integer)
            _Steps = value
        End Set
    End Property

    Public Property NonConsDays() As String
        Get
            Return _NonConsDays
        End Get
        Set(ByVal value As String)
            _NonConsDays = value
        End Set
    End Property

    Public Property AppointmentCount() As Integer
        Get
            Return _AppointmentCount
        End Get
        Set(ByVal value As Integer)
            _AppointmentCount = value
        End Set
    End Property

    Public Property EnableWebAppointment() As String
        Get
            Return _EnableWebAppointment
        End Get
        Set(ByVal value As String)
            _EnableWebAppointment = value
        End Set
    End Property

    Public Property EnableTeleconsult() As String
        Get
            Return _EnableTeleconsult
        End Get
        Set(ByVal value As String)
            _EnableTeleconsult = value
        End Set
    End Property
End Class
