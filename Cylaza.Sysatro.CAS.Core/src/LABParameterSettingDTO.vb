''' <summary>
''' Holds one laboratory parameter setting record as private fields behind get/set properties, and
''' inherits from DTO. Most switches are Char values that start as "N". The rest are Strings or
''' Integers, apart from a single Boolean, BillCounterPresent. No property validates, converts or
''' cross-checks its input, and no setter touches any field but its own. Related settings such as
''' SampNoGeneration and SampNoGenType can therefore hold any combination. Because every member is
''' independent, properties may be filled in any order, and the only state is the fields themselves.
''' </summary>
Public Class LABParameterSettingDTO
    Inherits DTO

#Region " Declaration "


    ''' <summary>
    ''' Every String field here except _CallMode starts as "", so its getter returns an empty string
    ''' rather than Nothing until a caller assigns Nothing.
    ''' </summary>
    Private _LBCode As String = ""

    ''' <summary>
    ''' Default Lab
    ''' </summary>
    Private _DefaultLab As String = ""

    ''' <summary>
    ''' IP Bill Coutner
    ''' </summary>
    Private _IPBillCounter As String = ""

    ''' <summary>
    ''' Age required is necessary
    ''' </summary>
    Private _AgeRequired As Char = "N"

    ''' <summary>
    ''' Result Verification is necessary
    ''' </summary>
    Private _ResultVerification As Char = "N"

    ''' <summary>
    ''' The four Integer settings (this one, the next two and _InterfaceFrmDateBeforeCrnDate)
    ''' default to 0 and are stored with no range check. A negative or very large value passes
    ''' through unchanged.
    ''' </summary>
    Private _LastResultDetlDays As Integer = 0

    Private _PendingProDispDuration As Integer = 0

    Private _TestResultDispFromCrntDate As Integer = 0

    ''' <summary>
    ''' Is SC from Billing always, set as Yes
    ''' </summary>
    Private _SCFromBilling As Char = "N"

    ''' <summary>
    ''' Is SC Entry required
    ''' </summary>
    Private _SCRequired As Char = "N"

    ''' <summary>
    ''' Is sample No generation required
    ''' </summary>
    Private _SampNoGeneration As Char = "N"

    ''' <summary>
    ''' Sample No Generation Type
    ''' </summary>
    Private _SampNoGenType As Char = ""

    ''' <summary>
    ''' Char switches like this one hold a single character. The setter does not restrict it to "Y"
    ''' or "N", so a lowercase or other letter is stored as is.
    ''' </summary>
    Private _ShowAllSampAsMarked As Char = "N"

    ''' <summary>
    ''' Integer like the three above. Because 0 is both the default and a storable value, a caller
    ''' cannot tell an unset value from an explicit 0.
    ''' </summary>
    Private _InterfaceFrmDateBeforeCrnDate As Integer = 0

    Private _WorkListRequired As Char = "N"

    ''' <summary>
    ''' Declared next to _ShwPanicAlert; both start as "N" and are unrelated fields with no shared
    ''' logic.
    ''' </summary>
    Private _ResltDelInResltPrint As Char = "N"
    Private _ShwPanicAlert As Char = "N"


    ''' <summary>
    ''' Free-text caption, stored as given, including Nothing if a caller assigns it.
    ''' </summary>
    Private _DblVerfiTestCaption As String = ""

    Private _DefltResultDelvRemarks As String = ""

    ''' <summary>
    ''' Default Result print footer note technician name
    ''' </summary>
    Private _ResultPrintFooterNote As String = ""
    ''' <summary>
    ''' Allowing Result set for Entry user
    ''' </summary>
    Private _AllowMechineResltForEntryUser As Char = "N"

    ''' <summary>
    ''' Default Lab Technician
    ''' </summary>
    Private _DefaultLabTechnician As String = ""

    ''' <summary>
    ''' Histo Pato Sample No Generation
    ''' </summary>
    Private _HistoPathoSamNoGen As Char = ""
    ''' <summary>
    ''' These two close the Declaration region. Every later setting declares its field beside its
    ''' property, so listing all fields means reading the property region too.
    ''' </summary>
    Private _OrgGrpWiseAntiEntry As Char = "N"
    Private _formattedformpathologist As Char = "N"
#End Region

#Region " property "

    ''' <summary>
    ''' Plain pass-through property, like all the others below: the getter returns the field and the
    ''' setter overwrites it.
    ''' </summary>
    Public Property LBCode() As String
        Get
            Return _LBCode
        End Get
        Set(ByVal Value As String)
            _LBCode = Value
        End Set
    End Property

    Public Property DefaultLab() As String
        Get
            Return _DefaultLab
        End Get
        Set(ByVal Value As String)
            _DefaultLab = Value
        End Set
    End Property

    Public Property IPBillCounter() As String
        Get
            Return _IPBillCounter
        End Get
        Set(ByVal Value As String)
            _IPBillCounter = Value
        End Set
    End Property

    ''' <summary>
    ''' Char-typed like most switches. Assigning Nothing stores Chr(0), which equals neither "N" nor
    ''' "Y".
    ''' </summary>
    Public Property AgeRequired() As Char
        Get
            Return _AgeRequired
        End Get
        Set(ByVal value As Char)
            _AgeRequired = value
        End Set
    End Property

    Public Property ResultVerification() As Char
        Get
            Return _ResultVerification
        End Get
        Set(ByVal value As Char)
            _ResultVerification = value
        End Set
    End Property

    ''' <summary>
    ''' Declared without ByVal on the setter parameter, which VB treats the same as ByVal.
    ''' </summary>
    Public Property LastResultDetlDays As Integer
        Get
            Return _LastResultDetlDays
        End Get
        Set(value As Integer)
            _LastResultDetlDays = value
        End Set
    End Property

    Public Property PendingProDispDuration As Integer
        Get
            Return _PendingProDispDuration
        End Get
        Set(value As Integer)
            _PendingProDispDuration = value
        End Set
    End Property

    Public Property TestResultDispFromCrntDate As Integer
        Get
            Return _TestResultDispFromCrntDate
        End Get
        Set(value As Integer)
            _TestResultDispFromCrntDate = value
        End Set
    End Property

    Public Property SCFromBilling() As Char
        Get
            Return _SCFromBilling
        End Get
        Set(ByVal value As Char)
            _SCFromBilling = value
        End Set
    End Property

    Public Property SCRequired() As Char
        Get
            Return _SCRequired
        End Get
        Set(ByVal value As Char)
            _SCRequired = value
        End Set
    End Property

    Public Property SampNoGeneration() As Char
        Get
            Return _SampNoGeneration
        End Get
        Set(ByVal value As Char)
            _SampNoGeneration = value
        End Set
    End Property

    ''' <summary>
    ''' Independent of SampNoGeneration: setting that switch to "N" leaves this value untouched, and
    ''' the reverse also holds.
    ''' </summary>
    Public Property SampNoGenType() As Char
        Get
            Return _SampNoGenType
        End Get
        Set(ByVal value As Char)
            _SampNoGenType = value
        End Set
    End Property

    Public Property ShowAllSampAsMarked As Char
        Get
            Return _ShowAllSampAsMarked
        End Get
        Set(value As Char)
            _ShowAllSampAsMarked = value
        End Set
    End Property

    Public Property InterfaceFrmDateBeforeCrnDate As Integer
        Get
            Return _InterfaceFrmDateBeforeCrnDate
        End Get
        Set(value As Integer)
            _InterfaceFrmDateBeforeCrnDate = value
        End Set
    End Property

    Public Property WorkListRequired As Char
        Get
            Return _WorkListRequired
        End Get
        Set(value As Char)
            _WorkListRequired = value
        End Set
    End Property

    Public Property ResltDelInResltPrint As Char
        Get
            Return _ResltDelInResltPrint
        End Get
        Set(value As Char)
            _ResltDelInResltPrint = value
        End Set
    End Property

    Public Property ShwPanicAlert As Char
        Get
            Return _ShwPanicAlert
        End Get
        Set(value As Char)
            _ShwPanicAlert = value
        End Set
    End Property

    Public Property DblVerfiTestCaption() As String
        Get
            Return _DblVerfiTestCaption
        End Get
        Set(ByVal Value As String)
            _DblVerfiTestCaption = Value
        End Set
    End Property

    Public Property DefltResultDelvRemarks() As String
        Get
            Return _DefltResultDelvRemarks
        End Get
        Set(ByVal Value As String)
            _DefltResultDelvRemarks = Value
        End Set
    End Property

    ''' <summary>
    ''' A single string; the getter returns it as stored, with no line-break or length handling.
    ''' </summary>
    Public Property ResultPrintFooterNote() As String
        Get
            Return _ResultPrintFooterNote
        End Get
        Set(ByVal Value As String)
            _ResultPrintFooterNote = Value
        End Set
    End Property

    ''' <summary>
    ''' Allowing Result set for Entry user
    ''' </summary>
    Public Property AllowMechineResltForEntryUser() As Char
        Get
            Return _AllowMechineResltForEntryUser
        End Get
        Set(ByVal value As Char)
            _AllowMechineResltForEntryUser = value
        End Set
    End Property

    Public Property DefaultLabTechnician() As String
        Get
            Return _DefaultLabTechnician
        End Get
        Set(ByVal Value As String)
            _DefaultLabTechnician = Value
        End Set
    End Property

    Public Property HistoPathoSamNoGen() As Char
        Get
            Return _HistoPathoSamNoGen
        End Get
        Set(ByVal value As Char)
            _HistoPathoSamNoGen = value
        End Set
    End Property
    Public Property OrgGrpWiseAntiEntry() As Char
        Get
            Return _OrgGrpWiseAntiEntry
        End Get
        Set(ByVal Value As Char)
            _OrgGrpWiseAntiEntry = Value
        End Set
    End Property

    Public Property formattedformpathologist() As Char
        Get
            Return _formattedformpathologist
        End Get
        Set(ByVal Value As Char)
            _formattedformpathologist = Value
        End Set
    End Property

    'Added new properry for  panic alert in access loadin IP patient result entry stareed PanicResult as Manual/Auto
    Private _PanicResultAfterDRview As Char = "N"
    Public Property PanicResultAfterDRview() As Char
        Get
            Return _PanicResultAfterDRview
        End Get
        Set(ByVal Value As Char)
            _PanicResultAfterDRview = Value
        End Set
    End Property

    ''' <summary>
    ''' Organizational Code used for reporting variable using 'OU_Name' tag
    ''' </summary>
    Private _Ou_Code As String = ""
    ''' <summary>
    ''' String that defaults to empty. Nothing in this class ties it to LBCode or DefaultLab.
    ''' </summary>
    Public Property Ou_Code() As String
        Get
            Return _Ou_Code
        End Get
        Set(ByVal Value As String)
            _Ou_Code = Value
        End Set
    End Property

    Private _BillCounterPresent As Boolean = False
    ''' <summary>
    ''' The only Boolean setting here. It is separate from the IPBillCounter string, and changing
    ''' one does not update the other.
    ''' </summary>
    Public Property BillCounterPresent() As Boolean
        Get
            Return _BillCounterPresent
        End Get
        Set(ByVal Value As Boolean)
            _BillCounterPresent = Value
        End Set
    End Property

    ''' <summary>
    ''' Follows the same "N" default pattern as the earlier switches. The property has no
    ''' parentheses, which VB treats the same as an empty parameter list.
    ''' </summary>
    Private _PrintPageBreak As Char = "N"
    Public Property PrintPageBreak As Char
        Get
            Return _PrintPageBreak
        End Get
        Set(ByVal Value As Char)
            _PrintPageBreak = Value
        End Set
    End Property

    Private _AcceAuthRequired As Char = "N"
    Public Property AcceAuthRequired As Char
        Get
            Return _AcceAuthRequired
        End Get
        Set(ByVal Value As Char)
            _AcceAuthRequired = Value
        End Set
    End Property

    ''' <summary>
    ''' VB names are case-insensitive, so callers may write this lowercase property with any casing.
    ''' </summary>
    Private _blcksampleforpendingopbill As Char = "N"
    Public Property blcksampleforpendingopbill As Char
        Get
            Return _blcksampleforpendingopbill
        End Get
        Set(value As Char)
            _blcksampleforpendingopbill = value
        End Set
    End Property

    Private _HistoPathologySeparateList As Char = "N"
    Public Property HistoPathologySeparateList As Char
        Get
            Return _HistoPathologySeparateList
        End Get
        Set(value As Char)
            _HistoPathologySeparateList = value
        End Set
    End Property

    Private _ShowInterpretation As Char = "N"
    Public Property ShowInterpretation As Char
        Get
            Return _ShowInterpretation
        End Get
        Set(value As Char)
            _ShowInterpretation = value
        End Set
    End Property

    Private _ShowPagenumber As Char = "N"
    Public Property ShowPagenumber As Char
        Get
            Return _ShowPagenumber
        End Get
        Set(value As Char)
            _ShowPagenumber = value
        End Set
    End Property

    Private _ShowPagenumbertype As String = ""
    ''' <summary>
    ''' Separate from the ShowPagenumber switch. A type can be stored while that switch is "N", and
    ''' this class does not reject the mix.
    ''' </summary>
    Public Property ShowPagenumbertype() As String
        Get
            Return _ShowPagenumbertype
        End Get
        Set(ByVal Value As String)
            _ShowPagenumbertype = Value
        End Set
    End Property

    ''' <summary>
    ''' Only stores the switch; nothing in this class sends anything or reacts to the value.
    ''' </summary>
    Private _SendSMSResultReady As Char = "N"
    Public Property SendSMSResultReady() As Char
        Get
            Return _SendSMSResultReady
        End Get
        Set(ByVal Value As Char)
            _SendSMSResultReady = Value
        End Set
    End Property

    Private _ShowCancelReason As Char = "N"
    Public Property ShowCancelReason() As Char
        Get
            Return _ShowCancelReason
        End Get
        Set(ByVal Value As Char)
            _ShowCancelReason = Value
        End Set
    End Property

    ''' <summary>
    ''' Defaults to the character "0", not "N" like the neighbouring switches. A caller testing for
    ''' "Y" or "N" matches neither until a value is set.
    ''' </summary>
    Private _MinintubatorConcentrationYN As Char = "0"
    Public Property MinintubatorConcentrationYN() As Char
        Get
            Return _MinintubatorConcentrationYN
        End Get
        Set(ByVal Value As Char)
            _MinintubatorConcentrationYN = Value
        End Set
    End Property

    Private _BacodeQtyFromProgroup As Char = "N"
    Public Property BacodeQtyFromProgroup() As Char
        Get
            Return _BacodeQtyFromProgroup
        End Get
        Set(ByVal Value As Char)
            _BacodeQtyFromProgroup = Value
        End Set
    End Property

    Private _GroupwiseView As Char = "N"
    Public Property GroupwiseView() As Char
        Get
            Return _GroupwiseView
        End Get
        Set(ByVal Value As Char)
            _GroupwiseView = Value
        End Set
    End Property

    Private _OutsideResultEntry As Char = "N"
    Public Property OutsideResultEntry() As Char
        Get
            Return _OutsideResultEntry
        End Get
        Set(ByVal Value As Char)
            _OutsideResultEntry = Value
        End Set
    End Property
    ''' <summary>
    ''' Declared as a String, not a Char like the other switches, so it can hold more than one
    ''' character; it still starts as "N".
    ''' </summary>
    Private _CallPatient As String = "N"
    Public Property CallPatient() As String
        Get
            Return _CallPatient
        End Get
        Set(value As String)
            _CallPatient = value

        End Set
    End Property
    ''' <summary>
    ''' The only field in this class with no initializer, so CallMode returns Nothing until it is
    ''' set. Callers that call string methods on it need a Nothing check.
    ''' </summary>
    Private _CallMode As String
    Public Property CallMode() As String
        Get
            Return _CallMode
        End Get
        Set(value As String)
            _CallMode = value

        End Set
    End Property
    ''' <summary>
    ''' Starts as "N". This class does not link it to ResultVerification, so the two may be set
    ''' independently.
    ''' </summary>
    Private _AutoResultVerify As Char = "N"
    Public Property AutoResultVerify As Char
        Get
            Return _AutoResultVerify
        End Get
        Set(ByVal Value As Char)
            _AutoResultVerify = Value
        End Set

    End Property
    Private _EnableSrvceNosearch As Char = "N"
    Public Property EnableSrvceNosearch As Char
        Get
            Return _EnableSrvceNosearch
        End Get
        Set(ByVal Value As Char)
            _EnableSrvceNosearch = Value
        End Set
    End Property
    ''' <summary>
    ''' Starts as "Y" rather than "N", so a freshly created object already carries "Y" here.
    ''' </summary>
    Private _TestGroupWiseFilter As Char = "Y"
    Public Property TestGroupWiseFilter As Char
        Get
            Return _TestGroupWiseFilter
        End Get
        Set(ByVal Value As Char)
            _TestGroupWiseFilter = Value
        End Set
    End Property
    Private _PrintStatusRV As Char = "N"
    Public Property PrintStatusRV As Char
        Get
            Return _PrintStatusRV
        End Get
        Set(ByVal Value As Char)
            _PrintStatusRV = Value
        End Set
    End Property

    Private _CheckedUserForMacineResultPrint As Char = "N"
    Public Property CheckedUserForMacineResultPrint As Char
        Get
            Return _CheckedUserForMacineResultPrint
        End Get
        Set(ByVal Value As Char)
            _CheckedUserForMacineResultPrint = Value
        End Set
    End Property

    Private _ReceiveddateInsteadofEntryDate As Char = "N"
    Public Property ReceiveddateInsteadofEntryDate As Char
        Get
            Return _ReceiveddateInsteadofEntryDate
        End Get
        Set(ByVal Value As Char)
            _ReceiveddateInsteadofEntryDate = Value
        End Set
    End Property

    Private _DigitalBill As Char = "N"
    ''' <summary>
    ''' Digital Bill is necessary
    ''' </summary>

    Public Property DigitalBill() As Char
        Get
            Return _DigitalBill
        End Get
        Set(ByVal value As Char)
            _DigitalBill = value
        End Set
    End Property

    Private _DiagnosticCenter As Char = "N"

    Public Property DiagnosticCenter() As Char
        Get
            Return _DiagnosticCenter
        End Get
        Set(ByVal value As Char)
            _DiagnosticCenter = value
        End Set
    End Property

#End Region

End Class
