''' <summary>
''' Settings for the patient mobile app; unlike the other DTOs here it does not inherit DTO.
''' Switches are "Y"/"N" strings, but the setters take any string, including lowercase or Nothing,
''' so compare with care.
''' </summary>
Public Class PatientAppSettingsDto
    ''' <summary>
    ''' A fresh instance has every switch off except MultipleAppointment, Enabledischargesummary and
    ''' Enableappnt_patientapp, which start as "Y". Code that builds settings without loading them
    ''' gets those three on.
    ''' </summary>
    Private _AppCancel As String = "N"
    ''' <summary>
    ''' Field initializers like this one run each time an instance is constructed, before any setter
    ''' is called, so every new object gets its own starting values and no instance shares state
    ''' with another.
    ''' </summary>
    Private _MemberOtpRequired As String = "N"
    Private _ArrivalMarking As String = "N"
    Private _BillScreenEnable As String = "N"
    Private _PacsEnable As String = "N"
    Private _EnableEmailAppointment As String = "N"
    Private _Mrdmandatory As String = "N"
    Private _Immunization As String = "N"
    Private _DoctorRating As String = "N"
    Private _SignUpMandatory As String = "N"
    ''' <summary>
    ''' EnableAppointments starts as "N" while the separately named Enableappnt_patientapp starts as
    ''' "Y". They are independent fields, so setting one never changes the other.
    ''' </summary>
    Private _EnableAppointments As String = "N"
    Private _Showtimewithtoken As String = "N"
    Private _ConsultHistory As String = "N"
    Private _TreatmentSummary As String = "N"
    Private _Prescription As String = "N"
    Private _FeedbackForm As String = "N"
    Private _Investigation As String = "N"
    Private _Documents As String = "N"
    ''' <summary>
    ''' Turning this on does not fill or check PasswordHint; the hint stays Nothing until it is set
    ''' on its own.
    ''' </summary>
    Private _EnablePasswordProtection As String = "N"
    Private _EnableTeleConsultation As String = "N"
    ''' <summary>
    ''' From here on, free-text settings start as Nothing unless an initial value is shown.
    ''' </summary>
    Private _PasswordHint As String
    ''' <summary>
    ''' The class checks no format here, so an empty string, Nothing or text without an at sign is
    ''' stored and returned unchanged.
    ''' </summary>
    Private _CallcenterEmail As String
    ''' <summary>
    ''' Starts at 90 when not loaded. There is no range check, so 0 or a negative number passes
    ''' through unchanged.
    ''' </summary>
    Private _DateLimit As Integer = 90
    ''' <summary>
    ''' Kept as a string so the leading zero survives. As a number, "091" would become 91.
    ''' </summary>
    Private _DefCountryCode As String = "091"
    Private _Apptoken As String
    Private _MessageUrl As String
    ''' <summary>
    ''' This is the only URL that starts as "". The others start as Nothing, so test them with
    ''' String.IsNullOrEmpty rather than against "".
    ''' </summary>
    Private _PaymentgatewayUrl As String = ""
    Private _HospitalAddress As String
    Private _AboutDescription As String
    Private _Website As String
    Private _TermsnConditions As String
    Private _PolicyLink As String
    Private _OtptextFormat As String
    Private _AppoinmentHint As String
    Private _LoginScreenLbl1 As String
    Private _EmergencyLbl As String
    Private _LoginScreenLbl2 As String
    ''' <summary>
    ''' Like MessageUrl and HostUrl, this starts as Nothing. Visual Basic's &amp; treats Nothing as
    ''' "", so HostUrl &amp; "/x" on a fresh instance yields "/x" rather than raising an error.
    ''' </summary>
    Private _FtpfilespublicUrl As String
    Private _LoginScreenLbl3 As String
    ''' <summary>
    ''' Unlike the "Y"/"N" fields above it, this has no default and reads as Nothing until set.
    ''' </summary>
    Private _TokenTracking As String
    ''' <summary>
    ''' Starts as "N", like the switches at the top, even though it is declared among the free-text
    ''' settings.
    ''' </summary>
    Private _ShowBookingId As String = "N"
    ''' <summary>
    ''' Unlike SerialNo in PatEducationDto, which is a Long, this serial number is text. An ordinal
    ''' comparison puts "10" before "9", so parse it before comparing numerically.
    ''' </summary>
    Private _FeedbackSlNo As String
    Private _HostUrl As String
    Private _MultipleAppointment As String = "Y"
    Private _Enabledischargesummary As String = "Y"
    Private _Enableadmitpatient As String = "N"
    Private _Enableappnt_patientapp As String = "Y"

    ''' <summary>
    ''' Each property below is a plain get and set over its backing field. Nothing trims, changes
    ''' case, validates or raises a change notice, so callers read back exactly what a loader wrote.
    ''' </summary>
    Public Property AppCancel() As String
        Get
            ' Visual Basic's = on strings treats Nothing as "". If the field is Nothing, AppCancel
            ' = "N" is False and AppCancel = "" is True, but AppCancel.Equals("N") throws
            ' NullReferenceException.
            Return _AppCancel
        End Get
        Set(ByVal value As String)
            ' The value is stored as given. Under an ordinal comparison, "y" or " Y" does not
            ' equal "Y", so a switch set that way reads as off to a test for "Y".
            _AppCancel = value
        End Set
    End Property
    Public Property MemberOtpRequired() As String
        Get
            Return _MemberOtpRequired
        End Get
        Set(ByVal value As String)
            _MemberOtpRequired = value
        End Set
    End Property
    Public Property ArrivalMarking() As String
        Get
            Return _ArrivalMarking
        End Get
        Set(ByVal value As String)
            _ArrivalMarking = value
        End Set
    End Property
    Public Property BillScreenEnable() As String
        Get
            Return _BillScreenEnable
        End Get
        Set(ByVal value As String)
            _BillScreenEnable = value
        End Set
    End Property
    Public Property PacsEnable() As String
        Get
            Return _PacsEnable
        End Get
        Set(ByVal value As String)
            _PacsEnable = value
        End Set
    End Property
    Public Property EnableEmailAppointment() As String
        Get
            Return _EnableEmailAppointment
        End Get
        Set(ByVal value As String)
            _EnableEmailAppointment = value
        End Set
    End Property
    Public Property Mrdmandatory() As String
        Get
            Return _Mrdmandatory
        End Get
        Set(ByVal value As String)
            _Mrdmandatory = value
        End Set
    End Property
    Public Property Immunization() As String
        Get
            Return _Immunization
        End Get
        Set(ByVal value As String)
            _Immunization = value
        End Set
    End Property
    Public Property DoctorRating() As String
        Get
            Return _DoctorRating
        End Get
        Set(ByVal value As String)
            _DoctorRating = value
        End Set
    End Property
    Public Property SignUpMandatory() As String
        Get
            Return _SignUpMandatory
        End Get
        Set(ByVal value As String)
            _SignUpMandatory = value
        End Set
    End Property
    Public Property EnableAppointments() As String
        Get
            Return _EnableAppointments
        End Get
        Set(ByVal value As String)
            _EnableAppointments = value
        End Set
    End Property
    Public Property Showtimewithtoken() As String
        Get
            Return _Showtimewithtoken
        End Get
        Set(ByVal value As String)
            _Showtimewithtoken = value
        End Set
    End Property
    Public Property ConsultHistory() As String
        Get
            Return _ConsultHistory
        End Get
        Set(ByVal value As String)
            _ConsultHistory = value
        End Set
    End Property
    Public Property TreatmentSummary() As String
        Get
            Return _TreatmentSummary
        End Get
        Set(ByVal value As String)
            _TreatmentSummary = value
        End Set
    End Property
    Public Property Prescription() As String
        Get
            Return _Prescription
        End Get
        Set(ByVal value As String)
            _Prescription = value
        End Set
    End Property
    Public Property FeedbackForm() As String
        Get
            Return _FeedbackForm
        End Get
        Set(ByVal value As String)
            _FeedbackForm = value
        End Set
    End Property
    Public Property Investigation() As String
        Get
            Return _Investigation
        End Get
        Set(ByVal value As String)
            _Investigation = value
        End Set
    End Property
    Public Property Documents() As String
        Get
            Return _Documents
        End Get
        Set(ByVal value As String)
            _Documents = value
        End Set
    End Property
    Public Property EnablePasswordProtection() As String
        Get
            Return _EnablePasswordProtection
        End Get
        Set(ByVal value As String)
            _EnablePasswordProtection = value
        End Set
    End Property
    Public Property EnableTeleConsultation() As String
        Get
            Return _EnableTeleConsultation
        End Get
        Set(ByVal value As String)
            _EnableTeleConsultation = value
        End Set
    End Property
    Public Property PasswordHint() As String
        Get
            Return _PasswordHint
        End Get
        Set(ByVal value As String)
            _PasswordHint = value
        End Set
    End Property
    Public Property CallcenterEmail() As String
        Get
            Return _CallcenterEmail
        End Get
        Set(ByVal value As String)
            _CallcenterEmail = value
        End Set
    End Property
    ''' <summary>
    ''' Because Integer is a value type, DateLimit can never be Nothing. A settings load that skips
    ''' it still reads 90, so callers cannot tell a loaded 90 from the default.
    ''' </summary>
    Public Property DateLimit() As Integer
        Get
            Return _DateLimit
        End Get
        Set(ByVal value As Integer)
            _DateLimit = value
        End Set
    End Property
    ''' <summary>
    ''' The setter does no padding. Assigning "91" stores "91", and code that compares against the
    ''' default "091" then sees a different value.
    ''' </summary>
    Public Property DefCountryCode() As String
        Get
            Return _DefCountryCode
        End Get
        Set(ByVal value As String)
            _DefCountryCode = value
        End Set
    End Property
    Public Property Apptoken() As String
        Get
            Return _Apptoken
        End Get
        Set(ByVal value As String)
            _Apptoken = value
        End Set
    End Property
    Public Property MessageUrl() As String
        Get
            Return _MessageUrl
        End Get
        Set(ByVal value As String)
            _MessageUrl = value
        End Set
    End Property
    ''' <summary>
    ''' On a fresh instance, String.IsNullOrEmpty treats this the same as the Nothing-valued URLs.
    ''' However, PaymentgatewayUrl Is Nothing is False, while MessageUrl Is Nothing is True.
    ''' </summary>
    Public Property PaymentgatewayUrl() As String
        Get
            Return _PaymentgatewayUrl
        End Get
        Set(ByVal value As String)
            _PaymentgatewayUrl = value
        End Set
    End Property
    Public Property HospitalAddress() As String
        Get
            Return _HospitalAddress
        End Get
        Set(ByVal value As String)
            _HospitalAddress = value
        End Set
    End Property
    Public Property AboutDescription() As String
        Get
            Return _AboutDescription
        End Get
        Set(ByVal value As String)
            _AboutDescription = value
        End Set
    End Property
    Public Property Website() As String
        Get
            Return _Website
        End Get
        Set(ByVal value As String)
            _Website = value
        End Set
    End Property
    Public Property TermsnConditions() As String
        Get
            Return _TermsnConditions
        End Get
        Set(ByVal value As String)
            _TermsnConditions = value
        End Set
    End Property
    Public Property PolicyLink() As String
        Get
            Return _PolicyLink
        End Get
        Set(ByVal value As String)
            _PolicyLink = value
        End Set
    End Property
    Public Property OtptextFormat() As String
        Get
            Return _OtptextFormat
        End Get
        Set(ByVal value As String)
            _OtptextFormat = value
        End Set
    End Property
    Public Property AppoinmentHint() As String
        Get
            Return _AppoinmentHint
        End Get
        Set(ByVal value As String)
            _AppoinmentHint = value
        End Set
    End Property
    Public Property LoginScreenLbl1() As String
        Get
            Return _LoginScreenLbl1
        End Get
        Set(ByVal value As String)
            _LoginScreenLbl1 = value
        End Set
    End Property
    Public Property EmergencyLbl() As String
        Get
            Return _EmergencyLbl
        End Get
        Set(ByVal value As String)
            _EmergencyLbl = value
        End Set
    End Property
    Public Property LoginScreenLbl2() As String
        Get
            Return _LoginScreenLbl2
        End Get
        Set(ByVal value As String)
            _LoginScreenLbl2 = value
        End Set
    End Property
    Public Property FtpfilespublicUrl() As String
        Get
            Return _FtpfilespublicUrl
        End Get
        Set(ByVal value As String)
            _FtpfilespublicUrl = value
        End Set
    End Property
    Public Property LoginScreenLbl3() As String
        Get
            Return _LoginScreenLbl3
        End Get
        Set(ByVal value As String)
            _LoginScreenLbl3 = value
        End Set
    End Property
    ''' <summary>
    ''' TokenTracking = "N" is False on a fresh instance, because the field is Nothing and compares
    ''' as "", even though nothing turned the switch on. Testing for "Y" treats the unset value as
    ''' off.
    ''' </summary>
    Public Property TokenTracking() As String
        Get
            Return _TokenTracking
        End Get
        Set(ByVal value As String)
            _TokenTracking = value
        End Set
    End Property
    Public Property ShowBookingId() As String
        Get
            Return _ShowBookingId
        End Get
        Set(ByVal value As String)
            _ShowBookingId = value
        End Set
    End Property
    Public Property FeedbackSlNo() As String
        Get
            Return _FeedbackSlNo
        End Get
        Set(ByVal value As String)
            _FeedbackSlNo = value
        End Set
    End Property
    Public Property HostUrl() As String
        Get
            Return _HostUrl
        End Get
        Set(ByVal value As String)
            _HostUrl = value
        End Set
    End Property
    ''' <summary>
    ''' On a fresh instance, MultipleAppointment &lt;&gt; "N" and MultipleAppointment = "Y" agree.
    ''' After the property is set to Nothing, the first test is True and the second is False, so
    ''' pick one test and use it everywhere.
    ''' </summary>
    Public Property MultipleAppointment() As String
        Get
            Return _MultipleAppointment
        End Get
        Set(ByVal value As String)
            _MultipleAppointment = value
        End Set
    End Property
    Public Property Enabledischargesummary() As String
        Get
            Return _Enabledischargesummary
        End Get
        Set(ByVal value As String)
            _Enabledischargesummary = value
        End Set
    End Property
    ''' <summary>
    ''' This starts as "N" although it sits between two switches that start as "Y", so a new
    ''' instance reports discharge summary on and admit patient off.
    ''' </summary>
    Public Property Enableadmitpatient() As String
        Get
            Return _Enableadmitpatient
        End Get
        Set(ByVal value As String)
            _Enableadmitpatient = value
        End Set
    End Property
    ''' <summary>
    ''' The name contains an underscore, so anything that matches properties by name must spell it
    ''' exactly as written.
    ''' </summary>
    Public Property Enableappnt_patientapp() As String
        Get
            Return _Enableappnt_patientapp
        End Get
        Set(ByVal value As String)
            ' A Boolean assigned here compiles only with Option Strict Off. It is stored as "True"
            ' or "False", not "Y" or "N", so a later = "Y" test reads it as off.
            _Enableappnt_patientapp = value
        End Set
    End Property


End Class
