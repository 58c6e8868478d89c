''' <summary>
''' One organism finding. Each resistance marker has a paired Desc string. The pairs are independent
''' fields, and nothing here keeps a marker and its description in step.
''' </summary>
Public Class MicroAgentDetails
    ''' <summary>
    ''' SerialNo and Organism start as Nothing while every marker and description starts empty, so
    ''' check these two before string use.
    ''' </summary>
    Private _SerialNo As String = Nothing
    ''' <summary>
    ''' Because no initializer is given, Organism reads back as Nothing until assigned. VB's =
    ''' operator treats Nothing as equal to "", so `Organism = ""` is True for an unset value, while
    ''' calling a member such as Length on it throws.
    ''' </summary>
    Private _Organism As String
    ''' <summary>
    ''' Each marker starts as "" so string members can be called on it right away. The setters store
    ''' whatever they receive, though, so assigning Nothing makes a marker null again.
    ''' </summary>
    Private _BetaLactamase As String = ""
    Private _ESBL As String = ""
    Private _ProbableContaminant As String = ""
    Private _VRE As String = ""
    Private _Carbapenemase As String = ""
    Private _AMPC As String = ""
    Private _MethicillinResistance As String = ""
    Private _Metallobetalactamase As String = ""
    Private _InducibleClindamycinResistance As String = ""
    ''' <summary>
    ''' The descriptions follow the same order as the markers above, one for each. Keep the two
    ''' lists aligned when adding a marker, because nothing else pairs them.
    ''' </summary>
    Private _BetaLactamaseDesc As String = ""
    Private _ESBLDesc As String = ""
    Private _ProbableContaminantDesc As String = ""
    Private _VREDesc As String = ""
    Private _CarbapenemaseDesc As String = ""
    Private _AMPCDesc As String = ""
    Private _MethicillinResistanceDesc As String = ""
    Private _MetallobetalactamaseDesc As String = ""
    Private _InducibleClindamycinResistanceDesc As String = ""

    ''' <summary>
    ''' EditDate is a non-nullable Date, so an unset value reads as Date.MinValue rather than
    ''' Nothing.
    ''' </summary>
    Private _EditDate As Date

    ''' <summary>
    ''' Every property in this class is a plain pass-through. Its setter keeps the value exactly as
    ''' given, with no trimming, validation or change notification.
    ''' </summary>
    Public Property SerialNo() As String
        Get
            Return _SerialNo
        End Get
        Set(ByVal value As String)
            _SerialNo = value
        End Set
    End Property
    ''' <summary>
    ''' No default is applied on read, so a caller that needs text must supply its own fallback for
    ''' Nothing.
    ''' </summary>
    Public Property Organism() As String
        Get
            Return _Organism
        End Get
        Set(ByVal value As String)
            _Organism = value
        End Set
    End Property
    ''' <summary>
    ''' Any string is accepted as a marker value. Setting it leaves BetaLactamaseDesc unchanged, so
    ''' a caller that changes one of the pair must update the other itself.
    ''' </summary>
    Public Property BetaLactamase() As String
        Get
            Return _BetaLactamase
        End Get
        Set(ByVal value As String)
            _BetaLactamase = value
        End Set
    End Property
    Public Property ESBL() As String
        Get
            Return _ESBL
        End Get
        Set(ByVal value As String)
            _ESBL = value
        End Set
    End Property
    Public Property ProbableContaminant() As String
        Get
            Return _ProbableContaminant
        End Get
        Set(ByVal value As String)
            _ProbableContaminant = value
        End Set
    End Property
    Public Property VRE() As String
        Get
            Return _VRE
        End Get
        Set(ByVal value As String)
            _VRE = value
        End Set
    End Property
    Public Property Carbapenemase() As String
        Get
            Return _Carbapenemase
        End Get
        Set(ByVal value As String)
            _Carbapenemase = value
        End Set
    End Property
    Public Property AMPC() As String
        Get
            Return _AMPC
        End Get
        Set(ByVal value As String)
            _AMPC = value
        End Set
    End Property
    ''' <summary>
    ''' This marker and MethicillinResistanceDesc are stored separately. Clearing one leaves the
    ''' other with whatever it held.
    ''' </summary>
    Public Property MethicillinResistance() As String
        Get
            Return _MethicillinResistance
        End Get
        Set(ByVal value As String)
            _MethicillinResistance = value
        End Set
    End Property
    Public Property Metallobetalactamase() As String
        Get
            Return _Metallobetalactamase
        End Get
        Set(ByVal value As String)
            _Metallobetalactamase = value
        End Set
    End Property
    Public Property InducibleClindamycinResistance() As String
        Get
            Return _InducibleClindamycinResistance
        End Get
        Set(ByVal value As String)
            _InducibleClindamycinResistance = value
        End Set
    End Property
    ''' <summary>
    ''' Writing a description never touches its marker. A record can therefore carry a description
    ''' for a marker that is still "", or the other way round.
    ''' </summary>
    Public Property BetaLactamaseDesc() As String
        Get
            Return _BetaLactamaseDesc
        End Get
        Set(ByVal value As String)
            _BetaLactamaseDesc = value
        End Set
    End Property
    Public Property ESBLDesc() As String
        Get
            Return _ESBLDesc
        End Get
        Set(ByVal value As String)
            _ESBLDesc = value
        End Set
    End Property
    Public Property ProbableContaminantDesc() As String
        Get
            Return _ProbableContaminantDesc
        End Get
        Set(ByVal value As String)
            _ProbableContaminantDesc = value
        End Set
    End Property
    Public Property VREDesc() As String
        Get
            Return _VREDesc
        End Get
        Set(ByVal value As String)
            _VREDesc = value
        End Set
    End Property
    Public Property CarbapenemaseDesc() As String
        Get
            Return _CarbapenemaseDesc
        End Get
        Set(ByVal value As String)
            _CarbapenemaseDesc = value
        End Set
    End Property
    Public Property AMPCDesc() As String
        Get
            Return _AMPCDesc
        End Get
        Set(ByVal value As String)
            _AMPCDesc = value
        End Set
    End Property
    Public Property MethicillinResistanceDesc() As String
        Get
            Return _MethicillinResistanceDesc
        End Get
        Set(ByVal value As String)
            _MethicillinResistanceDesc = value
        End Set
    End Property
    Public Property MetallobetalactamaseDesc() As String
        Get
            Return _MetallobetalactamaseDesc
        End Get
        Set(ByVal value As String)
            _MetallobetalactamaseDesc = value
        End Set
    End Property
    ''' <summary>
    ''' This is the last description in the list. A new marker would need its own Desc property here
    ''' and its own field in the list above.
    ''' </summary>
    Public Property InducibleClindamycinResistanceDesc() As String
        Get
            Return _InducibleClindamycinResistanceDesc
        End Get
        Set(ByVal value As String)
            _InducibleClindamycinResistanceDesc = value
        End Set
    End Property
    ''' <summary>
    ''' As a value type, EditDate can never be Nothing. In VB, `EditDate = Nothing` is True for an
    ''' unset value, because Nothing converts to Date.MinValue, while `Is Nothing` will not compile
    ''' against it.
    ''' </summary>
    Public Property EditDate() As Date
        Get
            Return _EditDate
        End Get
        Set(ByVal value As Date)
            ' The date is stored as given, including its Kind and time of day. No rounding or
            ' conversion happens here.
            _EditDate = value
        End Set
    End Property
End Class
