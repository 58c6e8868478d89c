''' <summary>
''' Holds one record of hospital-level settings as private fields behind plain get/set properties,
''' with no logic beyond what it inherits from DTO. Callers fill an instance by assigning properties
''' and read it back the same way. No setter validates, trims or converts, so whatever goes in comes
''' out unchanged. Unlike NSBedSoresentryformDto and NSBloodTransfusionMonitoringDto, these fields
''' have no initializers, so an unassigned string property reads as Nothing, not an empty string.
''' The class is NotInheritable and cannot be subclassed to add behaviour.
''' </summary>
Public NotInheritable Class MultiHospitalDto
    Inherits DTO

#Region "Properties Declaration"
    ''' <summary>
    ''' _MH_Code has no initializer, so it stays Nothing until MH_Code is set; code that
    ''' concatenates or compares it before assignment has to allow for Nothing.
    ''' </summary>
    Private _MH_Code As String
    Private _MultiHospitalName As String
    Private _MultiHospitalAlias As String
    ''' <summary>
    ''' The four address lines are independent fields; nothing joins them or requires earlier lines
    ''' to be filled before later ones.
    ''' </summary>
    Private _MultiAddress1 As String
    Private _MultiAddress2 As String
    Private _MultiAddress3 As String
    Private _MultiAddress4 As String
    Private _MultiPhone As String
    Private _MultiEmail As String
    Private _MultiStaticIP As String
    Private _MultiColour As String
    ''' <summary>
    ''' DateTime is a value type, so an instance whose EditDate was never assigned reports
    ''' DateTime.MinValue rather than Nothing.
    ''' </summary>
    Private _EditDate As DateTime
    ''' <summary>
    ''' _Active defaults to False, so a newly created instance reads as inactive until Active is set
    ''' to True.
    ''' </summary>
    Private _Active As Boolean
    ''' <summary>
    ''' From here on, several settings are kept as String rather than Boolean or numeric types; this
    ''' class does no parsing, so how each stored text is interpreted is decided entirely by the
    ''' code that reads it.
    ''' </summary>
    Private _Mhc_Retassamebilltype As String
    Private _Mhc_Printlonglogo As String
    Private _Mhc_Blpartialpay As String
    Private _Mhc_Billingprocroom As String
    Private _Mhc_Creditbillvalidation As String
    Private _Laboutlet As String
    Private _Radoutlet As String
    Private _Mhc_Nonptaddreq_Bill As String
    Private _Mhc_Stockadj_Physicalqty As String
    ''' <summary>
    ''' These three properties read and write their fields without the Me qualifier, which behaves
    ''' exactly like the Me-qualified access used elsewhere in the class.
    ''' </summary>
    Private _tinNumber As String
    Private _gstBasedOn As String
    Private _gstforIp As String
    Private _MHC_IPMRPCALCBASEDON As String
    Private _MHC_ALLOWPROFITRLESSPRATE As String

#End Region

    ''' <summary>
    ''' MH_Code stores the given value as is; Nothing or an empty string is accepted, and no
    ''' uniqueness check happens here.
    ''' </summary>
    Public Property MH_Code() As String
        Get
            Return Me._MH_Code
        End Get
        Set(ByVal value As String)
            Me._MH_Code = value
        End Set
    End Property
    Public Property MultiHospitalName() As String
        Get
            Return Me._MultiHospitalName
        End Get
        Set(ByVal value As String)
            Me._MultiHospitalName = value
        End Set
    End Property
    Public Property MultiHospitalAlias() As String
        Get
            Return Me._MultiHospitalAlias
        End Get
        Set(ByVal value As String)
            Me._MultiHospitalAlias = value
        End Set
    End Property
    Public Property MultiAddress1() As String
        Get
            Return Me._MultiAddress1
        End Get
        Set(ByVal value As String)
            Me._MultiAddress1 = value
        End Set
    End Property
    Public Property MultiAddress2() As String
        Get
            Return Me._MultiAddress2
        End Get
        Set(ByVal value As String)
            Me._MultiAddress2 = value
        End Set
    End Property
    Public Property MultiAddress3() As String
        Get
            Return Me._MultiAddress3
        End Get
        Set(ByVal value As String)
            Me._MultiAddress3 = value
        End Set
    End Property
    Public Property MultiAddress4() As String
        Get
            Return Me._MultiAddress4
        End Get
        Set(ByVal value As String)
            Me._MultiAddress4 = value
        End Set
    End Property
    ''' <summary>
    ''' MultiPhone and MultiEmail are free text; no format check runs on set, so a malformed value
    ''' is kept and returned unchanged.
    ''' </summary>
    Public Property MultiPhone() As String
        Get
            Return Me._MultiPhone
        End Get
        Set(ByVal value As String)
            Me._MultiPhone = value
        End Set
    End Property
    Public Property MultiEmail() As String
        Get
            Return Me._MultiEmail
        End Get
        Set(ByVal value As String)
            Me._MultiEmail = value
        End Set
    End Property
    ''' <summary>
    ''' MultiStaticIP is kept as a plain string and is not parsed as an address here.
    ''' </summary>
    Public Property MultiStaticIP() As String
        Get
            Return Me._MultiStaticIP
        End Get
        Set(ByVal value As String)
            Me._MultiStaticIP = value
        End Set
    End Property
    Public Property MultiColour() As String
        Get
            Return Me._MultiColour
        End Get
        Set(ByVal value As String)
            Me._MultiColour = value
        End Set
    End Property
    ''' <summary>
    ''' EditDate is not refreshed when other properties change; a caller that wants it current has
    ''' to assign it explicitly.
    ''' </summary>
    Public Property EditDate() As DateTime
        Get
            Return Me._EditDate
        End Get
        Set(ByVal value As DateTime)
            Me._EditDate = value
        End Set
    End Property
    ''' <summary>
    ''' Active is the only Boolean property in the class; every other setting except EditDate is a
    ''' string.
    ''' </summary>
    Public Property Active() As Boolean
        Get
            Return Me._Active
        End Get
        Set(ByVal value As Boolean)
            Me._Active = value
        End Set
    End Property
    Public Property Mhc_Retassamebilltype() As String
        Get
            Return Me._Mhc_Retassamebilltype
        End Get
        Set(ByVal value As String)
            Me._Mhc_Retassamebilltype = value
        End Set
    End Property
    Public Property Mhc_Printlonglogo() As String
        Get
            Return Me._Mhc_Printlonglogo
        End Get
        Set(ByVal value As String)
            Me._Mhc_Printlonglogo = value
        End Set
    End Property
    Public Property Mhc_Blpartialpay() As String
        Get
            Return Me._Mhc_Blpartialpay
        End Get
        Set(ByVal value As String)
            Me._Mhc_Blpartialpay = value
        End Set
    End Property
    Public Property Mhc_Billingprocroom() As String
        Get
            Return Me._Mhc_Billingprocroom
        End Get
        Set(ByVal value As String)
            Me._Mhc_Billingprocroom = value
        End Set
    End Property
    Public Property Mhc_Creditbillvalidation() As String
        Get
            Return Me._Mhc_Creditbillvalidation
        End Get
        Set(ByVal value As String)
            Me._Mhc_Creditbillvalidation = value
        End Set
    End Property
    Public Property Laboutlet() As String
        Get
            Return Me._Laboutlet
        End Get
        Set(ByVal value As String)
            Me._Laboutlet = value
        End Set
    End Property
    Public Property Radoutlet() As String
        Get
            Return Me._Radoutlet
        End Get
        Set(ByVal value As String)
            Me._Radoutlet = value
        End Set
    End Property
    Public Property Mhc_Nonptaddreq_Bill() As String
        Get
            Return Me._Mhc_Nonptaddreq_Bill
        End Get
        Set(ByVal value As String)
            Me._Mhc_Nonptaddreq_Bill = value
        End Set
    End Property
    Public Property Mhc_Stockadj_Physicalqty() As String
        Get
            Return Me._Mhc_Stockadj_Physicalqty
        End Get
        Set(ByVal value As String)
            Me._Mhc_Stockadj_Physicalqty = value
        End Set
    End Property

    ''' <summary>
    ''' Like the other properties, tinNumber returns exactly what was last stored, or Nothing if it
    ''' was never set.
    ''' </summary>
    Public Property tinNumber() As String
        Get
            Return _tinNumber
        End Get
        Set(ByVal value As String)
            _tinNumber = value
        End Set
    End Property
    Public Property gstBasedOn() As String
        Get
            Return _gstBasedOn
        End Get
        Set(ByVal value As String)
            _gstBasedOn = value
        End Set
    End Property
    Public Property gstforIp() As String
        Get
            Return _gstforIp
        End Get
        Set(ByVal value As String)
            _gstforIp = value
        End Set
    End Property

    ''' <summary>
    ''' MHC_IPMRPCALCBASEDON and MHC_ALLOWPROFITRLESSPRATE hold text settings with no allowed-value
    ''' check, so an unexpected string reaches readers unchanged.
    ''' </summary>
    Public Property MHC_IPMRPCALCBASEDON() As String
        Get
            Return Me._MHC_IPMRPCALCBASEDON
        End Get
        Set(ByVal value As String)
            Me._MHC_IPMRPCALCBASEDON = value
        End Set
    End Property
    Public Property MHC_ALLOWPROFITRLESSPRATE() As String
        Get
            Return Me._MHC_ALLOWPROFITRLESSPRATE
        End Get
        Set(ByVal value As String)
            Me._MHC_ALLOWPROFITRLESSPRATE = value
        End Set
    End Property
End Class
