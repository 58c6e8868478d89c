''' <summary>
''' Holds one record of named values as private fields, each exposed through a read/write property
''' that stores and returns the value unchanged, with no checks or conversion. The constructor gives
''' most fields a starting value: the yes/no style fields get "N", the free-text and code fields
''' such as Activity, Size and Details get "", and UserMode gets "D". PatNo, IpNo, DoCode, BedCode,
''' ThCode and UsCode are not touched by the constructor, so they read as Nothing until a caller
''' assigns them. ActivityDate is the only Date field and starts at Date.MinValue. Because setters
''' accept anything, including Nothing, the defaults hold only until a caller overwrites them.
''' </summary>
Public Class EndotrachealTubeCareDto
    ''' <summary>
    ''' Not set in New, so this and the five identifier fields after it hold Nothing until assigned;
    ''' code that reads them before assignment gets Nothing rather than "".
    ''' </summary>
    Private _PatNo As String
    Private _IpNo As String
    Private _DoCode As String
    Private _BedCode As String
    Private _ThCode As String
    Private _UsCode As String
    ''' <summary>
    ''' Defaults to "" in New, unlike the identifier fields above it, so it is never Nothing unless
    ''' a caller assigns Nothing.
    ''' </summary>
    Private _Activity As String
    ''' <summary>
    ''' A Date is a value type, so an object that never had this set reads as Date.MinValue
    ''' (01/01/0001 00:00:00), not Nothing.
    ''' </summary>
    Private _ActivityDate As Date


    ''' <summary>
    ''' From here on, every field is given a starting value in New: most get "N", and the free-text
    ''' or code fields get "".
    ''' </summary>
    Private _Sedated As String
    Private _Accessories As String
    Private _Suction As String
    Private _AmbuConnOxygen As String
    Private _VentilatorStandBy As String
    ''' <summary>
    ''' Stored apart from VAP_NotApplicable further down; the two are separate fields, and setting
    ''' one does not change the other.
    ''' </summary>
    Private _NotApplicable As String
    Private _InsertedDoCode As String
    Private _InsertIndication As String
    ''' <summary>
    ''' The four Site_ fields are independent strings, each defaulting to "N"; the class keeps no
    ''' rule linking them, so any combination can be stored.
    ''' </summary>
    Private _Site_Oral As String
    Private _Site_Nasal As String
    Private _Site_Cuffed As String
    Private _Site_Uncuffed As String
    ''' <summary>
    ''' Held as text and defaulting to "", so a size arrives here exactly as the caller supplies it,
    ''' with no numeric parsing or range check.
    ''' </summary>
    Private _Size As String
    Private _LipLevel As String
    Private _Auscultation As String
    Private _ChestXray As String
    Private _Capnography As String
    Private _BilateralChestMvmt As String
    Private _O2Saturation As String
    Private _TubeSecured As String
    Private _Suctioned As String
    Private _Ventilator As String
    Private _OralCare As String
    Private _SubglotticSuction As String
    Private _CuffDeflated As String
    Private _OropharyngealSuction As String
    Private _O2byFaceMask As String
    Private _FowlerPosition As String
    Private _HeadOfBedElevation As String
    Private _MouthWash As String
    Private _DailySedation As String
    Private _ProtonPumpInhibitors As String
    Private _H2ReceptorAntagonist As String
    Private _Antacid As String
    Private _LowMolecularWeight As String
    Private _UnfractionatedHeparin As String
    Private _OtherBloodThinners As String
    Private _TEDApplied As String
    Private _DVTPump As String
    Private _FrqntPositionChange As String
    Private _VAP_NotApplicable As String
    ''' <summary>
    ''' Free text defaulting to "", in contrast to the flag fields around it that start at "N".
    ''' </summary>
    Private _Details As String
    Private _SpontaneousBreathing As String
    Private _AccidentalRmvl As String
    Private _tracheostomyTube As String
    ''' <summary>
    ''' Starts at "N" like the flag fields, not "" like Details or InsertIndication.
    ''' </summary>
    Private _ReasonNotApplicable As String
    ''' <summary>
    ''' Defaults to "" and is stored as text, so it is not checked against any insertion record
    ''' here.
    ''' </summary>
    Private _SlnoInsertion As String
    ''' <summary>
    ''' A String rather than a Date, defaulting to "", so any format the caller passes is kept as is
    ''' and must be interpreted by whoever reads it.
    ''' </summary>
    Private _DateRqd As String
    ''' <summary>
    ''' The only field whose starting value is "D"; an object built with New and never updated
    ''' reports UserMode "D".
    ''' </summary>
    Private _UserMode As String

    ''' <summary>
    ''' Sets starting values so that a freshly built object returns "" or "N" from most getters
    ''' instead of Nothing. Callers that rely on those defaults must not assign Nothing afterwards,
    ''' because the setters store whatever they receive.
    ''' </summary>
    Public Sub New()
        _Activity = ""
        _Sedated = "N"
        _Accessories = "N"
        _Suction = "N"
        _AmbuConnOxygen = "N"
        _VentilatorStandBy = "N"
        ' Defaults to "N" like VAP_NotApplicable set further down; the two fields are not linked
        ' in any way.
        _NotApplicable = "N"
        _InsertedDoCode = ""
        _InsertIndication = ""
        _Site_Oral = "N"
        _Site_Nasal = "N"
        _Site_Cuffed = "N"
        _Site_Uncuffed = "N"
        _Size = ""
        _LipLevel = ""
        _Auscultation = "N"
        _ChestXray = "N"
        _Capnography = "N"
        _BilateralChestMvmt = "N"
        _O2Saturation = "N"
        _TubeSecured = "N"
        _Suctioned = "N"
        _Ventilator = "N"
        _OralCare = "N"
        _SubglotticSuction = "N"
        _CuffDeflated = "N"
        _OropharyngealSuction = "N"
        _O2byFaceMask = "N"
        _FowlerPosition = "N"
        _HeadOfBedElevation = "N"
        _MouthWash = "N"
        _DailySedation = "N"
        _ProtonPumpInhibitors = "N"
        _H2ReceptorAntagonist = "N"
        _Antacid = "N"
        _LowMolecularWeight = "N"
        _UnfractionatedHeparin = "N"
        _OtherBloodThinners = "N"
        _TEDApplied = "N"
        _DVTPump = "N"
        _FrqntPositionChange = "N"
        _VAP_NotApplicable = "N"
        _Details = ""
        _SpontaneousBreathing = "N"
        _AccidentalRmvl = "N"
        _tracheostomyTube = "N"
        _ReasonNotApplicable = "N"
        ' SlnoInsertion and DateRqd both start empty rather than "N", so an empty string is the
        ' "not given" state for these two.
        _SlnoInsertion = ""
        _DateRqd = ""
        ' Gives UserMode the single non-"N", non-empty default in this constructor.
        _UserMode = "D"
    End Sub
    ''' <summary>
    ''' Returns Nothing for an object built with New until PatNo is assigned, because the
    ''' constructor leaves _PatNo unset.
    ''' </summary>
    Public Property PatNo() As String
        Get
            Return _PatNo
        End Get
        Set(ByVal value As String)
            _PatNo = value
        End Set
    End Property

    Public Property IpNo() As String
        Get
            Return _IpNo
        End Get
        Set(ByVal value As String)
            _IpNo = value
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

    Public Property BedCode() As String
        Get
            Return _BedCode
        End Get
        Set(ByVal value As String)
            _BedCode = value
        End Set
    End Property

    ''' <summary>
    ''' ThCode and UsCode are both left unset by the constructor, so each reads as Nothing until
    ''' assigned.
    ''' </summary>
    Public Property ThCode() As String
        Get
            Return _ThCode
        End Get
        Set(ByVal value As String)
            _ThCode = value
        End Set
    End Property

    Public Property UsCode() As String
        Get
            Return _UsCode
        End Get
        Set(ByVal value As String)
            _UsCode = value
        End Set
    End Property

    Public Property Activity() As String
        Get
            Return _Activity
        End Get
        Set(ByVal value As String)
            _Activity = value
        End Set
    End Property

    ''' <summary>
    ''' Assigning Nothing to this Date property in VB stores Date.MinValue, so a reader cannot tell
    ''' "never set" from "set to Nothing".
    ''' </summary>
    Public Property ActivityDate() As Date
        Get
            Return _ActivityDate
        End Get
        Set(ByVal value As Date)
            _ActivityDate = value
        End Set
    End Property
    ''' <summary>
    ''' The flag properties from here to tracheostomyTube pass values straight through; a value such
    ''' as "Y", "y" or "" is stored exactly as given.
    ''' </summary>
    Public Property Sedated() As String
        Get
            Return _Sedated
        End Get
        Set(ByVal value As String)
            _Sedated = value
        End Set

    End Property
    Public Property Accessories() As String
        Get
            Return _Accessories
        End Get
        Set(ByVal value As String)
            _Accessories = value
        End Set

    End Property
    Public Property Suction() As String
        Get
            Return _Suction
        End Get
        Set(ByVal value As String)
            _Suction = value
        End Set

    End Property
    Public Property AmbuConnOxygen() As String
        Get
            Return _AmbuConnOxygen
        End Get
        Set(ByVal value As String)
            _AmbuConnOxygen = value
        End Set

    End Property
    Public Property VentilatorStandBy() As String
        Get
            Return _VentilatorStandBy
        End Get
        Set(ByVal value As String)
            _VentilatorStandBy = value
        End Set

    End Property
    Public Property NotApplicable() As String
        Get
            Return _NotApplicable
        End Get
        Set(ByVal value As String)
            _NotApplicable = value
        End Set

    End Property
    Public Property InsertedDoCode() As String
        Get
            Return _InsertedDoCode
        End Get
        Set(ByVal value As String)
            _InsertedDoCode = value
        End Set

    End Property
    Public Property InsertIndication() As String
        Get
            Return _InsertIndication
        End Get
        Set(ByVal value As String)
            _InsertIndication = value
        End Set

    End Property
    ''' <summary>
    ''' The four Site_ properties can all read "N" or all hold other values at once, because each
    ''' setter writes only its own field.
    ''' </summary>
    Public Property Site_Oral() As String
        Get
            Return _Site_Oral
        End Get
        Set(ByVal value As String)
            _Site_Oral = value
        End Set

    End Property
    Public Property Site_Nasal() As String
        Get
            Return _Site_Nasal
        End Get
        Set(ByVal value As String)
            _Site_Nasal = value
        End Set

    End Property
    Public Property Site_Cuffed() As String
        Get
            Return _Site_Cuffed
        End Get
        Set(ByVal value As String)
            _Site_Cuffed = value
        End Set

    End Property
    Public Property Site_Uncuffed() As String
        Get
            Return _Site_Uncuffed
        End Get
        Set(ByVal value As String)
            _Site_Uncuffed = value
        End Set

    End Property
    ''' <summary>
    ''' The value stays a String, so "7.5" and "7.50" are stored and returned as different values.
    ''' </summary>
    Public Property Size() As String
        Get
            Return _Size
        End Get
        Set(ByVal value As String)
            _Size = value
        End Set

    End Property
    Public Property LipLevel() As String
        Get
            Return _LipLevel
        End Get
        Set(ByVal value As String)
            _LipLevel = value
        End Set

    End Property
    Public Property Auscultation() As String
        Get
            Return _Auscultation
        End Get
        Set(ByVal value As String)
            _Auscultation = value
        End Set

    End Property
    Public Property ChestXray() As String
        Get
            Return _ChestXray
        End Get
        Set(ByVal value As String)
            _ChestXray = value
        End Set

    End Property
    Public Property Capnography() As String
        Get
            Return _Capnography
        End Get
        Set(ByVal value As String)
            _Capnography = value
        End Set

    End Property
    Public Property BilateralChestMvmt() As String
        Get
            Return _BilateralChestMvmt
        End Get
        Set(ByVal value As String)
            _BilateralChestMvmt = value
        End Set

    End Property
    Public Property O2Saturation() As String
        Get
            Return _O2Saturation
        End Get
        Set(ByVal value As String)
            _O2Saturation = value
        End Set

    End Property
    Public Property TubeSecured() As String
        Get
            Return _TubeSecured
        End Get
        Set(ByVal value As String)
            _TubeSecured = value
        End Set

    End Property
    Public Property Suctioned() As String
        Get
            Return _Suctioned
        End Get
        Set(ByVal value As String)
            _Suctioned = value
        End Set

    End Property
    Public Property Ventilator() As String
        Get
            Return _Ventilator
        End Get
        Set(ByVal value As String)
            _Ventilator = value
        End Set

    End Property
    Public Property OralCare() As String
        Get
            Return _OralCare
        End Get
        Set(ByVal value As String)
            _OralCare = value
        End Set

    End Property
    Public Property SubglotticSuction() As String
        Get
            Return _SubglotticSuction
        End Get
        Set(ByVal value As String)
            _SubglotticSuction = value
        End Set

    End Property
    Public Property CuffDeflated() As String
        Get
            Return _CuffDeflated
        End Get
        Set(ByVal value As String)
            _CuffDeflated = value
        End Set

    End Property
    Public Property OropharyngealSuction() As String
        Get
            Return _OropharyngealSuction
        End Get
        Set(ByVal value As String)
            _OropharyngealSuction = value
        End Set

    End Property
    Public Property O2byFaceMask() As String
        Get
            Return _O2byFaceMask
        End Get
        Set(ByVal value As String)
            _O2byFaceMask = value
        End Set

    End Property
    Public Property FowlerPosition() As String
        Get
            Return _FowlerPosition
        End Get
        Set(ByVal value As String)
            _FowlerPosition = value
        End Set

    End Property
    Public Property HeadOfBedElevation() As String
        Get
            Return _HeadOfBedElevation
        End Get
        Set(ByVal value As String)
            _HeadOfBedElevation = value
        End Set

    End Property
    Public Property MouthWash() As String
        Get
            Return _MouthWash
        End Get
        Set(ByVal value As String)
            _MouthWash = value
        End Set

    End Property
    Public Property DailySedation() As String
        Get
            Return _DailySedation
        End Get
        Set(ByVal value As String)
            _DailySedation = value
        End Set

    End Property
    Public Property ProtonPumpInhibitors() As String
        Get
            Return _ProtonPumpInhibitors
        End Get
        Set(ByVal value As String)
            _ProtonPumpInhibitors = value
        End Set

    End Property
    Public Property H2ReceptorAntagonist() As String
        Get
            Return _H2ReceptorAntagonist
        End Get
        Set(ByVal value As String)
            _H2ReceptorAntagonist = value
        End Set

    End Property
    Public Property Antacid() As String
        Get
            Return _Antacid
        End Get
        Set(ByVal value As String)
            _Antacid = value
        End Set

    End Property
    Public Property LowMolecularWeight() As String
        Get
            Return _LowMolecularWeight
        End Get
        Set(ByVal value As String)
            _LowMolecularWeight = value
        End Set

    End Property
    Public Property UnfractionatedHeparin() As String
        Get
            Return _UnfractionatedHeparin
        End Get
        Set(ByVal value As String)
            _UnfractionatedHeparin = value
        End Set

    End Property
    Public Property OtherBloodThinners() As String
        Get
            Return _OtherBloodThinners
        End Get
        Set(ByVal value As String)
            _OtherBloodThinners = value
        End Set

    End Property
    Public Property TEDApplied() As String
        Get
            Return _TEDApplied
        End Get
        Set(ByVal value As String)
            _TEDApplied = value
        End Set

    End Property
    Public Property DVTPump() As String
        Get
            Return _DVTPump
        End Get
        Set(ByVal value As String)
            _DVTPump = value
        End Set

    End Property
    Public Property FrqntPositionChange() As String
        Get
            Return _FrqntPositionChange
        End Get
        Set(ByVal value As String)
            _FrqntPositionChange = value
        End Set

    End Property
    ''' <summary>
    ''' This is a separate flag from NotApplicable; setting this property leaves _NotApplicable
    ''' unchanged.
    ''' </summary>
    Public Property VAP_NotApplicable() As String
        Get
            Return _VAP_NotApplicable
        End Get
        Set(ByVal value As String)
            _VAP_NotApplicable = value
        End Set

    End Property
    Public Property Details() As String
        Get
            Return _Details
        End Get
        Set(ByVal value As String)
            _Details = value
        End Set

    End Property
    Public Property SpontaneousBreathing() As String
        Get
            Return _SpontaneousBreathing
        End Get
        Set(ByVal value As String)
            _SpontaneousBreathing = value
        End Set

    End Property
    Public Property AccidentalRmvl() As String
        Get
            Return _AccidentalRmvl
        End Get
        Set(ByVal value As String)
            _AccidentalRmvl = value
        End Set

    End Property
    Public Property tracheostomyTube() As String
        Get
            Return _tracheostomyTube
        End Get
        Set(ByVal value As String)
            _tracheostomyTube = value
        End Set

    End Property
    ''' <summary>
    ''' Returns "N" by default, the same starting value as the flag properties, until a caller
    ''' assigns text.
    ''' </summary>
    Public Property ReasonNotApplicable() As String
        Get
            Return _ReasonNotApplicable
        End Get
        Set(ByVal value As String)
            _ReasonNotApplicable = value
        End Set

    End Property
    Public Property SlnoInsertion() As String
        Get
            Return _SlnoInsertion
        End Get
        Set(ByVal value As String)
            _SlnoInsertion = value
        End Set

    End Property
    ''' <summary>
    ''' No parsing takes place here, so an unparsable date string is accepted and returned
    ''' unchanged.
    ''' </summary>
    Public Property DateRqd() As String
        Get
            Return _DateRqd
        End Get
        Set(ByVal value As String)
            _DateRqd = value
        End Set

    End Property
    ''' <summary>
    ''' Reads "D" until a caller assigns another value.
    ''' </summary>
    Public Property UserMode() As String
        Get
            Return _UserMode
        End Get
        Set(ByVal value As String)
            _UserMode = value
        End Set
    End Property

End Class
