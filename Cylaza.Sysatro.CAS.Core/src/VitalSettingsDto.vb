''' <summary>
''' Holds one set of vital-sign limits: for each measure, a normal-range minimum and maximum and a
''' separate panic-range minimum and maximum, plus an overall EWS range of both kinds, an edit
''' timestamp, an age-group code and a gender. It has no logic of its own, since every member is an
''' auto-implemented property, so any comparison of readings against these limits happens elsewhere.
''' The class is sealed and gets any further behaviour only from its DTO base.
''' </summary>
Public NotInheritable Class VitalSettingsDto
    Inherits DTO

    'Min and Max Values for NEWS Vital Signs
    ''Defining the Variable
    '**TEMPERATURE
    Public Property TempNormalValMin As Double
    ''' <summary>
    ''' Each measure is a Min/Max pair, and nothing here checks that Min is not greater than Max, so
    ''' a reversed pair is stored as given.
    ''' </summary>
    Public Property TempNormalValMax As Double

    '**PULSE
    Public Property PulseNormalValMin As Integer
    ''' <summary>
    ''' Pulse limits are Integer while temperature limits are Double, so a fractional bound such as
    ''' 60.5 cannot be held exactly here; keep the numeric type in mind when mapping these values
    ''' from a data source.
    ''' </summary>
    Public Property PulseNormalValMax As Integer

    '**RESPIRATION
    Public Property RespirationNormalValMin As Integer
    Public Property RespirationNormalValMax As Integer

    '**BP
    Public Property SBPNormalValMin As Integer
    Public Property SBPNormalValMax As Integer
    Public Property DBPNormalValMin As Integer
    Public Property DBPNormalValMax As Integer

    '**WEIGHT
    Public Property WeightMinValue As Double
    Public Property WeightMaxValue As Double

    '** HEIGHT
    Public Property HeightMinValue As Double
    Public Property HeightMaxValue As Double

    ''' <summary>
    ''' An unset EditDate keeps DateTime.MinValue rather than Nothing, because DateTime is a
    ''' non-nullable structure.
    ''' </summary>
    Public Property EditDate As System.DateTime

    '** Spo2
    Public Property Spo2NorValMin As Integer
    Public Property Spo2NorValMax As Integer

    '** HR
    Public Property HrMinVal As Integer
    Public Property HrMaxVal As Integer

    '** HeadCircum
    Public Property HeadCircumMinVal As Double
    Public Property HeadCircumMaxVal As Double

    '** ApgarScore
    Public Property ApgarScoreMinVal As Double
    Public Property ApgarScoreMaxVal As Double

    '** AbdominalGirth
    Public Property AbdominalGirthMinVal As Double
    Public Property AbdominalGirthMaxVal As Double

    '** BirthWeight
    Public Property BirthWeightMinVal As Double
    Public Property BirthWeightMaxVal As Double
    ''' <summary>
    ''' These circumference, Crt, blood glucose and pain score normal ranges have no section
    ''' headings but follow the same Min/Max pairing.
    ''' </summary>
    Public Property WaistCircumMin As Double
    Public Property WaistCircumMax As Double
    Public Property HipCircumMin As Double
    Public Property HipCircumMax As Double
    Public Property MidArmCircumMin As Double
    Public Property MidArmCircumMax As Double
    Public Property HeadNeckCircmMin As Double
    Public Property HeadNeckCircmMax As Double
    Public Property CrtMinValue As Integer
    Public Property CrtMaxValue As Integer
    Public Property BloodGloucoseMinVal As Integer
    Public Property BloodGloucoseMaxVal As Integer
    Public Property PainScoreMinVal As Double
    Public Property PainScoreMaxVal As Double


    '**TEMPERATURE
    Public Property TempPanicMin As Double
    ''' <summary>
    ''' The panic ranges mirror the normal ranges measure by measure with matching numeric types:
    ''' Temp is Double in both sets and Pulse is Integer in both.
    ''' </summary>
    Public Property TempPanicMax As Double

    '**PULSE
    Public Property PulsePanicMin As Integer
    Public Property PulsePanicMax As Integer

    '**RESPIRATION
    Public Property RespirationPanicMin As Integer
    Public Property RespirationPanicMax As Integer

    '**BP
    Public Property SBPPanicMin As Integer
    Public Property SBPPanicMax As Integer
    Public Property DBPPanicMin As Integer
    Public Property DBPPanicMax As Integer

    '**WEIGHT
    Public Property WeightPanicMin As Double
    Public Property WeightPanicMax As Double

    '** HEIGHT
    Public Property HeightPanicMin As Double
    Public Property HeightPanicMax As Double

    '** Spo2
    Public Property Spo2PanicMin As Integer
    Public Property Spo2PanicMax As Integer

    '** HR
    Public Property HrPanicMin As Integer
    Public Property HrPanicMax As Integer

    '** HeadCircum
    Public Property HeadCircumPanicMin As Double
    Public Property HeadCircumPanicMax As Double

    '** ApgarScore
    Public Property ApgarScorePanicMin As Double
    Public Property ApgarScorePanicMax As Double

    '** AbdominalGirth
    Public Property AbdominalGirthPanicMin As Double
    Public Property AbdominalGirthPanicMax As Double

    '** BirthWeight
    Public Property BirthWeightPanicMin As Double
    Public Property BirthWeightPanicMax As Double

    '** WaistCircum
    Public Property WaistCircumPanicMin As Double
    Public Property WaistCircumPanicMax As Double

    '** HipCircum
    Public Property HipCircumPanicMin As Double
    Public Property HipCircumPanicMax As Double

    '** MidArmCircum
    Public Property MidArmCircumPanicMin As Double
    Public Property MidArmCircumPanicMax As Double

    '** HeadNeckCircm
    Public Property HeadNeckCircmPanicMin As Double
    Public Property HeadNeckCircmPanicMax As Double

    '** Crt
    Public Property CrtPanicMin As Integer
    Public Property CrtPanicMax As Integer

    '** BloodGloucose
    Public Property BloodGloucosePanicMin As Integer
    Public Property BloodGloucosePanicMax As Integer

    '** PainScore
    Public Property PainScorePanicMin As Double
    Public Property PainScorePanicMax As Double

    ''** EWS OBSERVATION PANIC RANGE
    Public Property EwsPanicMin As Double
    Public Property EwsPanicMax As Double

    ''** EWS OBSERVATION NORMAL RANGE
    Public Property EwsMin As Double
    Public Property EwsMax As Double

    ''** Age Group Code
    Public Property AgrGroupCode As String

    ''** Gender
    Public Property Gender As String

End Class
