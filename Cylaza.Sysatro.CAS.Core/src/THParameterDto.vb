''' <summary>
''' Theatre settings. The string settings start as "", so a fresh instance can be compared
''' without null checks. The three lists start as Nothing.
''' </summary>
Public Class THParameterDto
    ''' <summary>
    ''' changeOutletStatus, DefaultOutlet and IEmode are pass-through properties. The getter returns
    ''' the backing field as stored, and the setter writes the incoming value with no trimming or
    ''' check. Assigning Nothing therefore replaces the "" default, and readers lose the null-free
    ''' comparison the class summary describes.
    ''' </summary>
    Public Property changeOutletStatus() As String
        Get
            Return m_changeOutletStatus
        End Get
        Set(value As String)
            m_changeOutletStatus = value
        End Set
    End Property
    ''' <summary>
    ''' Field initializers run during construction, before any setter can be called. A new
    ''' THParameterDto therefore reports "" here until something assigns it.
    ''' </summary>
    Private m_changeOutletStatus As String = ""
    Public Property DefaultOutlet() As String
        Get
            Return m_DefaultOutlet
        End Get
        Set(value As String)
            m_DefaultOutlet = value
        End Set
    End Property
    ''' <summary>
    ''' An empty DefaultOutlet looks the same whether it was never set or was set to "" on purpose.
    ''' </summary>
    Private m_DefaultOutlet As String = ""
    Public Property IEmode() As String
        Get
            Return m_IEmode
        End Get
        Set(value As String)
            m_IEmode = value
        End Set
    End Property
    ''' <summary>
    ''' Same "" default as the other two strings. Callers comparing it with = or String.Equals get
    ''' False rather than an exception on a fresh instance.
    ''' </summary>
    Private m_IEmode As String = ""
    ''' <summary>
    ''' QueryBackDays and BlockBackDays default to 0. Their setters take any Integer, including
    ''' negatives, with no range check.
    ''' </summary>
    Public Property QueryBackDays() As Integer
        Get
            Return m_QueryBackDays
        End Get
        Set(value As Integer)
            m_QueryBackDays = value
        End Set
    End Property
    ''' <summary>
    ''' The explicit = 0 matches Integer's own default. Since 0 is also an ordinary assigned value,
    ''' reading 0 does not show whether the setting was ever set.
    ''' </summary>
    Private m_QueryBackDays As Integer = 0
    Public Property BlockBackDays() As Integer
        Get
            Return m_BlockBackDays
        End Get
        Set(value As Integer)
            ' A value such as -3 is stored and returned unchanged, so any code turning it into a
            ' date offset decides what a negative means.
            m_BlockBackDays = value
        End Set
    End Property
    Private m_BlockBackDays As Integer = 0
    ''' <summary>
    ''' MedicalStores, NurseParamList and SurgeryRequestparamlist stay Nothing until assigned.
    ''' Callers must create the lists before adding items.
    ''' </summary>
    Public Property MedicalStores() As List(Of MedicalStoresInTHParameterDto)
        Get
            ' The getter hands out the list reference held in the field. Items a caller adds
            ' through it change this object's contents. Before assignment it returns Nothing, so
            ' MedicalStores.Add throws NullReferenceException.
            Return m_MedicalStores
        End Get
        Set(value As List(Of MedicalStoresInTHParameterDto))
            ' The setter keeps the reference it is given, so the caller and this object share one
            ' list. Later changes by either side show up in both.
            m_MedicalStores = value
        End Set
    End Property
    ''' <summary>
    ''' There is no initializer here, unlike the string fields, so this stays Nothing until
    ''' assigned.
    ''' </summary>
    Private m_MedicalStores As List(Of MedicalStoresInTHParameterDto)
    Public Property NurseParamList() As List(Of NurseparamInTHParameterDto)
        Get
            Return m_NurseParamList
        End Get
        Set(value As List(Of NurseparamInTHParameterDto))
            m_NurseParamList = value
        End Set
    End Property
    ''' <summary>
    ''' This also starts as Nothing. A For Each over NurseParamList needs a Nothing check first, or
    ''' it throws.
    ''' </summary>
    Private m_NurseParamList As List(Of NurseparamInTHParameterDto)
    Public Property SurgeryRequestparamlist() As List(Of SurgeryRequestparamDto)
        Get
            Return m_SurgeryRequestparamlist
        End Get
        Set(value As List(Of SurgeryRequestparamDto))
            m_SurgeryRequestparamlist = value
        End Set
    End Property
    ''' <summary>
    ''' This also starts as Nothing. Its elements are SurgeryRequestparamDto instances, each
    ''' carrying its own defaults, so a new element already has "" flags and an ApprovalTimingRange
    ''' of 12.
    ''' </summary>
    Private m_SurgeryRequestparamlist As List(Of SurgeryRequestparamDto)
End Class
''' <summary>
''' Surgery-request settings. Every member but ApprovalTimingRange is a string that defaults to
''' "". The setters accept any text, so the code that reads each value decides what it means.
''' </summary>
Public Class SurgeryRequestparamDto
    ''' <summary>
    ''' Each string property in this class follows the same pattern: the getter returns the field
    ''' and the setter stores the value without validation. A value like "Y", "1" or "true" passes
    ''' through unchanged.
    ''' </summary>
    Public Property EnableRegistration() As String
        Get
            Return m_EnableRegistration
        End Get
        Set(value As String)
            m_EnableRegistration = value
        End Set
    End Property
    ''' <summary>
    ''' A fresh instance has "" in every string setting. A reader that tests for a specific value
    ''' sees each option as not matching until it is assigned.
    ''' </summary>
    Private m_EnableRegistration As String = ""
    Public Property Anesthesiologistreq() As String
        Get
            Return m_Anesthesiologistreq
        End Get
        Set(value As String)
            m_Anesthesiologistreq = value
        End Set
    End Property
    Private m_Anesthesiologistreq As String = ""
    Public Property Diagnosistreq() As String
        Get
            Return m_Diagnosistreq
        End Get
        Set(value As String)
            m_Diagnosistreq = value
        End Set
    End Property
    Private m_Diagnosistreq As String = ""
    Public Property ShowPaymenttype() As String
        Get
            Return m_ShowPaymenttype
        End Get
        Set(value As String)
            m_ShowPaymenttype = value
        End Set
    End Property
    Private m_ShowPaymenttype As String = ""
    Public Property AlertAvlSurgeon() As String
        Get
            Return m_AlertAvlSurgeon
        End Get
        Set(value As String)
            m_AlertAvlSurgeon = value
        End Set
    End Property
    Private m_AlertAvlSurgeon As String = ""
    Public Property AlertAvlAnth() As String
        Get
            Return m_AlertAvlAnth
        End Get
        Set(value As String)
            m_AlertAvlAnth = value
        End Set
    End Property
    Private m_AlertAvlAnth As String = ""
    Public Property AlertAvlEquipt() As String
        Get
            Return m_AlertAvlEquipt
        End Get
        Set(value As String)
            m_AlertAvlEquipt = value
        End Set
    End Property
    Private m_AlertAvlEquipt As String = ""

    ''' <summary>
    ''' The AlertAvl settings for surgeon, anesthesiologist, equipment, circulating nurse and scrub
    ''' nurse are separate properties. Each must be set on its own; setting one does not affect the
    ''' others.
    ''' </summary>
    Public Property AlertAvlCircular() As String
        Get
            Return m_AlertAvlCircular
        End Get
        Set(value As String)
            m_AlertAvlCircular = value
        End Set
    End Property
    Private m_AlertAvlCircular As String = ""
    Public Property AlertAvlScruNurse() As String
        Get
            Return m_AlertAvlScruNurse
        End Get
        Set(value As String)
            m_AlertAvlScruNurse = value
        End Set
    End Property
    Private m_AlertAvlScruNurse As String = ""
    ''' <summary>
    ''' The Apro settings pair with the AlertAvl settings role by role, but nothing links a pair.
    ''' Setting AproSurgeon leaves AlertAvlSurgeon unchanged.
    ''' </summary>
    Public Property AproSurgeon() As String
        Get
            Return m_AproSurgeon
        End Get
        Set(value As String)
            m_AproSurgeon = value
        End Set
    End Property
    Private m_AproSurgeon As String = ""
    Public Property AproAnth() As String
        Get
            Return m_AproAnth
        End Get
        Set(value As String)
            m_AproAnth = value
        End Set
    End Property
    Private m_AproAnth As String = ""
    Public Property AproEquipt() As String
        Get
            Return m_AproEquipt
        End Get
        Set(value As String)
            m_AproEquipt = value
        End Set
    End Property
    Private m_AproEquipt As String = ""
    Public Property AproCirNurse() As String
        Get
            Return m_AproCirNurse
        End Get
        Set(value As String)
            m_AproCirNurse = value
        End Set
    End Property
    Private m_AproCirNurse As String = ""
    Public Property AproScrubNurse() As String
        Get
            Return m_AproScrubNurse
        End Get
        Set(value As String)
            m_AproScrubNurse = value
        End Set
    End Property
    Private m_AproScrubNurse As String = ""
    Public Property AllowNonConfirmedRqst() As String
        Get
            Return m_AllowNonConfirmedRqst
        End Get
        Set(value As String)
            m_AllowNonConfirmedRqst = value
        End Set
    End Property
    Private m_AllowNonConfirmedRqst As String = ""
    ''' <summary>
    ''' The three EMGSMS settings are likewise independent strings that default to "".
    ''' </summary>
    Public Property EMGSMSSurgeon() As String
        Get
            Return m_EMGSMSSurgeon
        End Get
        Set(value As String)
            m_EMGSMSSurgeon = value
        End Set
    End Property
    Private m_EMGSMSSurgeon As String = ""
    Public Property EMGSMSAnth() As String
        Get
            Return m_EMGSMSAnth
        End Get
        Set(value As String)
            m_EMGSMSAnth = value
        End Set
    End Property
    Private m_EMGSMSAnth As String = ""
    Public Property EMGSMSNurse() As String
        Get
            Return m_EMGSMSNurse
        End Get
        Set(value As String)
            m_EMGSMSNurse = value
        End Set
    End Property
    Private m_EMGSMSNurse As String = ""
    Public Property StenClosur() As String
        Get
            Return m_StenClosur
        End Get
        Set(value As String)
            m_StenClosur = value
        End Set
    End Property
    Private m_StenClosur As String = ""
    ''' <summary>
    ''' Unlike the other settings, ApprovalTimingRange does not start empty: it defaults to 12
    ''' when never set. A 0 here therefore means the value was assigned explicitly.
    ''' </summary>
    Public Property ApprovalTimingRange() As Integer
        Get
            ' The getter returns 12 on a fresh instance, not 0, because of the field initializer
            ' below.
            Return m_ApprovalTimingRange
        End Get
        Set(value As Integer)
            ' Any Integer is stored, negatives included. Once this is overwritten, only a new
            ' instance brings back the 12 default.
            m_ApprovalTimingRange = value
        End Set
    End Property
    ''' <summary>
    ''' This initializer is what sets the class's only non-empty default.
    ''' </summary>
    Private m_ApprovalTimingRange As Integer = 12
    ''' <summary>
    ''' The fee settings are strings like the flags around them, so any numeric use needs
    ''' parsing first.
    ''' </summary>
    Public Property SurgeonFee() As String
        Get
            ' With the "" default, Integer.Parse or Decimal.Parse on this value throws
            ' FormatException. A reader that may see an unset fee should use TryParse or check for
            ' "" first.
            Return m_SurgeonFee
        End Get
        Set(value As String)
            m_SurgeonFee = value
        End Set
    End Property
    Private m_SurgeonFee As String = ""
    Public Property AnesthesiologistFee() As String
        Get
            Return m_AnesthesiologistFee
        End Get
        Set(value As String)
            m_AnesthesiologistFee = value
        End Set
    End Property
    Private m_AnesthesiologistFee As String = ""
    Public Property AnesthesiaFee() As String
        Get
            Return m_AnesthesiaFee
        End Get
        Set(value As String)
            m_AnesthesiaFee = value
        End Set
    End Property
    Private m_AnesthesiaFee As String = ""
    ''' <summary>
    ''' AllowSurgeryFee is a string flag like the others, kept apart from the three fee amounts
    ''' above. Storing an amount does not turn it on.
    ''' </summary>
    Public Property AllowSurgeryFee() As String
        Get
            Return m_AllowSurgeryFee
        End Get
        Set(value As String)
            m_AllowSurgeryFee = value
        End Set
    End Property
    Private m_AllowSurgeryFee As String = ""
    ''' <summary>
    ''' ShowBookingType and ShowOtherDetl default to "", the same as ShowPaymenttype.
    ''' </summary>
    Public Property ShowBookingType() As String
        Get
            Return m_ShowBookingType
        End Get
        Set(value As String)
            m_ShowBookingType = value
        End Set
    End Property
    Private m_ShowBookingType As String = ""
    Public Property ShowOtherDetl() As String
        Get
            Return m_ShowOtherDetl
        End Get
        Set(value As String)
            m_ShowOtherDetl = value
        End Set
    End Property
    Private m_ShowOtherDetl As String = ""
End Class
''' <summary>
''' One store entry for the theatre settings. Store defaults to "" rather than Nothing.
''' </summary>
Public Class MedicalStoresInTHParameterDto
    ''' <summary>
    ''' The getter returns the stored text. It is "" until set, or Nothing if Nothing was assigned.
    ''' </summary>
    Public Property Store() As String
        Get
            Return m_Store
        End Get
        Set(value As String)
            m_Store = value
        End Set
    End Property
    ''' <summary>
    ''' Because this initializer gives Store an empty string, a new entry added to MedicalStores can
    ''' be compared by name without a null check.
    ''' </summary>
    Private m_Store As String = ""
End Class
