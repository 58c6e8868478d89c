''' <summary>
''' Holds portal-wide settings: fee, procedure codes and amounts; grace periods and booking days;
''' enable flags; mobile number rules; payment gateway parameters; outlet, counter and location
''' codes; and a list of attachments. Each property returns or replaces its backing field without
''' checks, so a new instance carries the defaults set in the field declarations until callers
''' assign other values. The flags are Strings defaulting to "N", apart from GateWay, Payment and
''' Mode, which are Chars. The numbers default to zero except AdvbookDays at 7, NoofValidDigits at
''' 10 and NextGraceHrs at 2.
''' </summary>
Public Class PortalGenSettingsDTO
    Inherits DTO

    ''' <summary>
    ''' FeeAmt is an Integer, so it holds only whole amounts. AdvBookingAmt, ConsultationAmt and
    ''' RegistrationAmt further down are Doubles and can carry fractions.
    ''' </summary>
    Private _FeeAmt As Integer = 0
    ''' <summary>
    ''' AppoinmentProcedure starts as "" rather than Nothing, so a caller can test it for emptiness
    ''' without a Nothing check.
    ''' </summary>
    Private _AppoinmentProcedure As String = ""
    ''' <summary>
    ''' GracePeriod starts at zero. This class fixes no unit for it and does not relate it to
    ''' NextGraceHrs.
    ''' </summary>
    Private _GracePeriod As Integer = 0
    ''' <summary>
    ''' NewUser is a text flag starting at "N", not a Boolean, so callers compare it as a string.
    ''' </summary>
    Private _NewUser As String = "N"
    ''' <summary>
    ''' AdvbookDays starts at 7 rather than zero, so a fresh instance already reports 7 without any
    ''' assignment.
    ''' </summary>
    Private _AdvbookDays As Integer = 7
    Private _LabResult As String = "N" '28-JAN-2021 Hospital Customization
    Private _DonorRegistration As String = "N" '28-JAN-2021 Hospital Customization
    Private _TreatmentView As String = "N" '28-JAN-2021 Hospital Customization
    Private _PackageRequired As String = "N" '28-JAN-2021 Hospital Customization
    Private _EnableRadResult As String = "N" '20-SEP-2021 Radiology Result Enabled/Disabled
    Private _EnableTabularView As String = "N" '20-SEP-2021 Tabular View Enabled/Disabled
    Private _EnableFileAttachments As String = "N" '20-SEP-2021 File Attachments Enabled/Disabled
    Private _EnableMobileNoValidation As String = "N" '14-OCT-2021 Mobile no validation Enable/Disabled
    ''' <summary>
    ''' NoofValidDigits defaults to 10. It is only a stored number, and nothing in this class checks
    ''' a mobile number's length against it.
    ''' </summary>
    Private _NoofValidDigits As Integer = 10 '14-OCT-2021 Mobile no validation Enable/Disabled
    ''' <summary>
    ''' DefCountryCode is kept as a String so the leading zero survives. Stored as an Integer, "091"
    ''' would read back as 91.
    ''' </summary>
    Private _DefCountryCode As String = "091" '14-OCT-2021 Mobile no validation Enable/Disabled
    Private _ResultViewAfterDrView As String = "N" '12-NOV-2021 Radiology Result view after doctor view in MyReports
    Private _EnableDrAvailability As String = "N" '12-NOV-2021 Doctor Availability Flag
    Private _Enablemultidbclinic As String = "N" '12-NOV-2021 multi db clinic showing Flag
    Private _HideBillNo As String = "N" '16-NOV-2021 Hiding the Billno in MyReports
    ''' <summary>
    ''' Each of these Char fields holds exactly one character. GateWay and Payment start at "N"c,
    ''' while Mode starts at "S"c.
    ''' </summary>
    Private _GateWay As Char = "N"c '23-NOV-2021 Billonline payment Gateway param
    Private _Payment As Char = "N"c '23-NOV-2021 Billonline payment type param
    Private _Mode As Char = "S"c '23-NOV-2021 Billonline payment mode param
    Private _AllowDistributedDB As String = "N" '05-MAY-2022 for loading Distributed database
    Private _AllowOTPGeneration As String = "N" '13-MAY-2022 for enable or disable OTP
    Private _AllowInsValidation As String = "N" '05-OCT-2023 For insurance validation enable/disable
    ''' <summary>
    ''' OtpTimeOut and NoAppSlots start at zero, and this class gives neither a unit or range.
    ''' </summary>
    Private _OtpTimeOut As Integer = 0
    Private _NoAppSlots As Integer = 0
    ''' <summary>
    ''' NextGraceHrs is one of only three numeric settings with a non-zero default. A new instance
    ''' reports 2.
    ''' </summary>
    Private _NextGraceHrs As Integer = 2
    ''' <summary>
    ''' OuCode, DoCode, LabBillingOutletCode and OPCounterCode have no initializer and read Nothing
    ''' until assigned. Location just below starts as "".
    ''' </summary>
    Private _OuCode As String
    Private _DoCode As String
    Private _LabBillingOutletCode As String
    Private _OPCounterCode As String
    Private _Location As String = ""

    ''' <summary>
    ''' The three procedure codes start as "", so each can be compared or concatenated before it is
    ''' assigned.
    ''' </summary>
    Private _AdvBookingProcedure As String = ""
    Private _ConsultationProcedure As String = ""
    Private _RegistrationProcedure As String = ""

    ''' <summary>
    ''' These amounts are Doubles, so a value such as 0.1 is held as the nearest binary fraction.
    ''' Each starts at 0.
    ''' </summary>
    Private _AdvBookingAmt As Double = 0
    Private _ConsultationAmt As Double = 0
    Private _RegistrationAmt As Double = 0
    ''' <summary>
    ''' PaymentGatewayName and PaymentGatewayCode both start as "". Nothing ties them to the GateWay
    ''' Char above.
    ''' </summary>
    Private _PaymentGatewayName As String = "" '22-AUG-2022 Payment gateway
    Private _PaymentGatewayCode As String = "" '22-AUG-2022 Payment gateway
    ''' <summary>
    ''' DefaultHospital is another "N"-defaulting text flag.
    ''' </summary>
    Private _DefaultHospital As String = "N"
    ''' <summary>
    ''' ListOfAttachments is not created here, so it is Nothing on a new instance. A list must be
    ''' assigned before items can be added through the property.
    ''' </summary>
    Private _ListOfAttachments As List(Of PortalAttachmentsDTO)

    Public Property FeeAmt() As Integer
        Get
            Return _FeeAmt
        End Get
        Set(value As Integer)
            _FeeAmt = value
        End Set
    End Property

    Public Property AppoinmentProcedure() As String
        Get
            Return _AppoinmentProcedure
        End Get
        Set(value As String)
            _AppoinmentProcedure = value
        End Set
    End Property

    ''' <summary>
    ''' GracePeriod's setter takes any Integer, including a negative one.
    ''' </summary>
    Public Property GracePeriod() As Integer
        Get
            Return _GracePeriod
        End Get
        Set(ByVal value As Integer)
            _GracePeriod = value
        End Set
    End Property

    Public Property NewUser() As String
        Get
            Return _NewUser
        End Get
        Set(value As String)
            _NewUser = value
        End Set
    End Property
    Public Property AdvbookDays() As Integer
        Get
            Return _AdvbookDays
        End Get
        Set(value As Integer)
            _AdvbookDays = value
        End Set
    End Property
    '28-JAN-2021 Hospital Customization
    Public Property LabResult() As String
        Get
            Return _LabResult
        End Get
        Set(value As String)
            _LabResult = value
        End Set
    End Property
    '28-JAN-2021 Hospital Customization
    Public Property DonorRegistration() As String
        Get
            Return _DonorRegistration
        End Get
        Set(value As String)
            _DonorRegistration = value
        End Set
    End Property
    '28-JAN-2021 Hospital Customization
    Public Property TreatmentView() As String
        Get
            Return _TreatmentView
        End Get
        Set(value As String)
            _TreatmentView = value
        End Set
    End Property
    '28-JAN-2021 Hospital Customization
    Public Property PackageRequired() As String
        Get
            Return _PackageRequired
        End Get
        Set(value As String)
            _PackageRequired = value
        End Set
    End Property
    '20-SEP-2021 Radiology Result Enabled/Disabled
    Public Property EnableRadResult() As String
        Get
            Return _EnableRadResult
        End Get
        Set(value As String)
            _EnableRadResult = value
        End Set
    End Property
    '20-SEP-2021 Tabular View Enabled/Disabled
    Public Property EnableTabularView() As String
        Get
            Return _EnableTabularView
        End Get
        Set(value As String)
            _EnableTabularView = value
        End Set
    End Property
    '20-SEP-2021 File Attachments Enabled/Disabled
    Public Property EnableFileAttachments() As String
        Get
            Return _EnableFileAttachments
        End Get
        Set(value As String)
            _EnableFileAttachments = value
        End Set
    End Property
    '14-OCT-2021 Mobile no validation Registration Screen
    Public Property EnableMobileNoValidation() As String
        Get
            Return _EnableMobileNoValidation
        End Get
        Set(value As String)
            _EnableMobileNoValidation = value
        End Set
    End Property
    '14-OCT-2021 Max no of digits for Mobile no Registration Screen
    Public Property NoofValidDigits() As Integer
        Get
            Return _NoofValidDigits
        End Get
        Set(value As Integer)
            _NoofValidDigits = value
        End Set
    End Property
    '14-OCT-2021 Default country code for Mobile no Registration Screen
    Public Property DefCountryCode() As String
        Get
            Return _DefCountryCode
        End Get
        Set(value As String)
            _DefCountryCode = value
        End Set
    End Property

    '12-NOV-2021 Radiology Result view after doctor view in MyReports
    Public Property ResultViewAfterDrView() As String
        Get
            Return _ResultViewAfterDrView
        End Get
        Set(value As String)
            _ResultViewAfterDrView = value
        End Set
    End Property

    '12-NOV-2021 Doctor Availability Flag
    Public Property EnableDrAvailability() As String
        Get
            Return _EnableDrAvailability
        End Get
        Set(value As String)
            _EnableDrAvailability = value
        End Set
    End Property

    '12-NOV-2021 multi db clinic showing Flag
    Public Property Enablemultidbclinic() As String
        Get
            Return _Enablemultidbclinic
        End Get
        Set(value As String)
            _Enablemultidbclinic = value
        End Set
    End Property

    '16-NOV-2021 Hiding the Billno in MyReports
    Public Property HideBillNo() As String
        Get
            Return _HideBillNo
        End Get
        Set(value As String)
            _HideBillNo = value
        End Set
    End Property
    '23-NOV-2021 Billonline payment Gateway param
    Public Property GateWay() As Char
        Get
            Return _GateWay
        End Get
        Set(value As Char)
            _GateWay = value
        End Set
    End Property
    '23-NOV-2021 Billonline payment type param
    Public Property Payment() As Char
        Get
            Return _Payment
        End Get
        Set(value As Char)
            _Payment = value
        End Set
    End Property
    '23-NOV-2021 Billonline payment mode param
    Public Property Mode() As Char
        Get
            Return _Mode
        End Get
        Set(value As Char)
            _Mode = value
        End Set
    End Property
    '05-MAY-2022 for loading Distributed database
    Public Property AllowDistributedDB() As String
        Get
            Return _AllowDistributedDB
        End Get
        Set(value As String)
            _AllowDistributedDB = value
        End Set
    End Property
    '13-MAY-2022 for enable or disable OTP
    Public Property AllowOTPGeneration() As String
        Get
            Return _AllowOTPGeneration
        End Get
        Set(value As String)
            _AllowOTPGeneration = value
        End Set
    End Property
    '05-OCT-2023 For insurance validation enable/disable
    Public Property AllowInsValidation() As String
        Get
            Return _AllowInsValidation
        End Get
        Set(value As String)
            _AllowInsValidation = value
        End Set
    End Property
    '01-APR-2023 For OTPGenerationTimeout
    Public Property OtpTimeOut() As Integer
        Get
            Return _OtpTimeOut
        End Get
        Set(value As Integer)
            _OtpTimeOut = value
        End Set
    End Property
    '02-MAY-2023 For consultation time slot based on total no of appos slot in a day
    Public Property NoAppSlots() As Integer
        Get
            Return _NoAppSlots
        End Get
        Set(value As Integer)
            _NoAppSlots = value
        End Set
    End Property
    '29-AUG-2023 For Next Grace Hrs
    Public Property NextGraceHrs() As Integer
        Get
            Return _NextGraceHrs
        End Get
        Set(value As Integer)
            _NextGraceHrs = value
        End Set
    End Property
    ''' <summary>
    ''' OuCode and the three codes that follow have no default, so a caller reading them before
    ''' assignment gets Nothing.
    ''' </summary>
    Public Property OuCode() As String
        Get
            Return _OuCode
        End Get
        Set(ByVal value As String)
            _OuCode = value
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

    Public Property LabBillingOutletCode() As String
        Get
            Return _LabBillingOutletCode
        End Get
        Set(ByVal value As String)
            _LabBillingOutletCode = value
        End Set
    End Property

    Public Property OPCounterCode() As String
        Get
            Return _OPCounterCode
        End Get
        Set(ByVal value As String)
            _OPCounterCode = value
        End Set
    End Property
    Public Property Location() As String
        Get
            Return _Location
        End Get
        Set(ByVal value As String)
            _Location = value
        End Set
    End Property

    Public Property AdvBookingProcedure() As String
        Get
            Return _AdvBookingProcedure
        End Get
        Set(value As String)
            _AdvBookingProcedure = value
        End Set
    End Property

    Public Property ConsultationProcedure() As String
        Get
            Return _ConsultationProcedure
        End Get
        Set(value As String)
            _ConsultationProcedure = value
        End Set
    End Property

    Public Property RegistrationProcedure() As String
        Get
            Return _RegistrationProcedure
        End Get
        Set(value As String)
            _RegistrationProcedure = value
        End Set
    End Property

    Public Property AdvBookingAmt() As Double
        Get
            Return _AdvBookingAmt
        End Get
        Set(ByVal value As Double)
            _AdvBookingAmt = value
        End Set
    End Property

    Public Property ConsultationAmt() As Double
        Get
            Return _ConsultationAmt
        End Get
        Set(ByVal value As Double)
            _ConsultationAmt = value
        End Set
    End Property

    Public Property RegistrationAmt() As Double
        Get
            Return _RegistrationAmt
        End Get
        Set(ByVal value As Double)
            _RegistrationAmt = value
        End Set
    End Property

    '22-AUG-2022 Payment gateway
    Public Property PaymentGatewayName() As String
        Get
            Return _PaymentGatewayName
        End Get
        Set(ByVal value As String)
            _PaymentGatewayName = value
        End Set
    End Property

    '22-AUG-2022 Payment gateway
    Public Property PaymentGatewayCode() As String
        Get
            Return _PaymentGatewayCode
        End Get
        Set(ByVal value As String)
            _PaymentGatewayCode = value
        End Set
    End Property
    ''' <summary>
    ''' DefaultHospital's getter returns "N" on a fresh instance because of the field's initializer.
    ''' </summary>
    Public Property DefaultHospital() As String
        Get
            Return _DefaultHospital
        End Get
        Set(ByVal value As String)
            _DefaultHospital = value
        End Set
    End Property
    ''' <summary>
    ''' The getter returns the stored List itself, not a copy, so items added or removed through it
    ''' change this object's list. Assigning a new list replaces the old reference.
    ''' </summary>
    Public Property ListOfAttachments() As List(Of PortalAttachmentsDTO)
        Get
            Return _ListOfAttachments
        End Get
        Set(value As List(Of PortalAttachmentsDTO))
            _ListOfAttachments = value
        End Set
    End Property
End Class
