''' <summary>
''' Carries one portal appointment as private fields behind plain get/set properties, inheriting
''' from DTO, and no property checks or transforms its value. The defaults matter to callers: the
''' two flag strings start as "Y" and "N", Email and OpcKey start empty, the other strings start as
''' Nothing, and unset dates hold Date.MinValue.
''' </summary>
Public Class PortalAppointmnetDTO
    Inherits DTO
    ''' <summary>
    ''' Starts as "Y" rather than Nothing, so an appointment built without touching ADCCANCEL still
    ''' carries that value to whatever reads it.
    ''' </summary>
    Private _ADCCANCEL As String = "Y"
    Private _BkSlno As String
    Private _RefNumber As String
    Private _ResponseString As String
    Private _Mobile As String
    ''' <summary>
    ''' Date is a value type, so Fromdate, AppDate and dRenewaldate read as Date.MinValue, not
    ''' Nothing, until set. Test against that value to spot an unset date.
    ''' </summary>
    Private _Fromdate As Date
    Private _AppDate As Date
    ''' <summary>
    ''' tokenNo is an Integer and reads 0 until set, so a real 0 can't be told apart from an
    ''' unassigned token.
    ''' </summary>
    Private _tokenNo As Integer
    Private _PatientName As String
    Private _PatientNumber As String
    Private _DoCode As String
    Private _Email As String = ""
    ''' <summary>
    ''' Starts as "N". Like ADCCANCEL it is a plain string, so any check must compare text, and
    ''' nothing here rejects other values.
    ''' </summary>
    Private _ADCCONSULTFEE As String = "N"

    Private _OpcKey As String = ""
    Public Property ADCCANCEL() As String
        Get
            Return _ADCCANCEL
        End Get
        Set(ByVal value As String)
            _ADCCANCEL = value
        End Set
    End Property
    Public Property BkSlno() As String
        Get
            Return _BkSlno
        End Get
        Set(ByVal value As String)
            _BkSlno = value
        End Set
    End Property
    Public Property RefNumber() As String
        Get
            Return _RefNumber
        End Get
        Set(ByVal value As String)
            _RefNumber = value
        End Set
    End Property
    Public Property ResponseString() As String
        Get
            Return _ResponseString
        End Get
        Set(ByVal value As String)
            _ResponseString = value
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
    Public Property Fromdate() As Date
        Get
            Return _Fromdate
        End Get
        Set(ByVal value As Date)
            _Fromdate = value
        End Set
    End Property
    Public Property AppDate() As Date
        Get
            Return _AppDate
        End Get
        Set(ByVal value As Date)
            _AppDate = value
        End Set
    End Property
    Public Property tokenNo() As Integer
        Get
            Return _tokenNo
        End Get
        Set(ByVal value As Integer)
            _tokenNo = value
        End Set
    End Property
    Public Property PatientName() As String
        Get
            Return _PatientName
        End Get
        Set(ByVal value As String)
            _PatientName = value
        End Set
    End Property
    Public Property PatientNumber() As String
        Get
            Return _PatientNumber
        End Get
        Set(ByVal value As String)
            _PatientNumber = value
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
    Public Property Email() As String
        Get
            Return _Email
        End Get
        Set(ByVal value As String)
            _Email = value
        End Set
    End Property

    Public Property ADCCONSULTFEE() As String
        Get
            Return _ADCCONSULTFEE
        End Get
        Set(ByVal value As String)
            _ADCCONSULTFEE = value
        End Set
    End Property
    Public Property OpcKey() As String
        Get
            Return _OpcKey
        End Get
        Set(ByVal value As String)
            _OpcKey = value
        End Set
    End Property

    ''' <summary>
    ''' Declared after the properties but follows the same pattern. It reads Date.MinValue until
    ''' set, like the other dates.
    ''' </summary>
    Private _dRenewaldate As Date
    Public Property dRenewaldate() As Date
        Get
            Return _dRenewaldate
        End Get
        Set(ByVal value As Date)
            _dRenewaldate = value
        End Set
    End Property


End Class
