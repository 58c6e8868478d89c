''' <summary>
''' Data record for one peripheral line check (LinesandTubesCarePeripheral). Yes/no flags start as
''' "N", like DrainsTubesDto; the two scores stay "" when not given and are then stored as null.
''' </summary>
Public Class LinesAndTubesCareDto

    ''' <summary>
    ''' PatNo through UsCode have no initializer, so each stays Nothing rather than "" until a
    ''' caller sets it.
    ''' </summary>
    Public Property PatNo As String
    Public Property IpNo As String
    Public Property DoCode As String
    Public Property BedCode As String
    Public Property ThCode As String
    Public Property UsCode As String
    Public Property Activity As String = ""
    ''' <summary>
    ''' ActivityDate has no default, so an unset value is DateTime.MinValue (1 January 0001,
    ''' midnight).
    ''' </summary>
    Public Property ActivityDate As DateTime
    Public Property PerformUsCode As String = ""
    ''' <summary>
    ''' Every flag is a plain String. Nothing in this class limits a flag to "Y" or "N" or makes one
    ''' flag exclude another, so LateralityLeft and LateralityRight can both be "Y" at once.
    ''' </summary>
    Public Property SiteHand As String = "N"
    Public Property SiteForeArm As String = "N"
    Public Property SiteAntecubital As String = "N"
    Public Property SiteUpperArm As String = "N"
    Public Property SiteFoot As String = "N"
    Public Property SiteScalp As String = "N"
    Public Property SiteDigital As String = "N"
    Public Property SiteThumb As String = "N"
    Public Property SiteEJV As String = "N"
    Public Property SiteLeftSubclavian As String = "N"
    Public Property SiteLeg As String = "N"
    Public Property LateralityLeft As String = "N"
    Public Property LateralityRight As String = "N"
    ''' <summary>
    ''' The seven G flags are also independent of each other, so several can hold "Y" together.
    ''' </summary>
    Public Property G14 As String = "N"
    Public Property G16 As String = "N"
    Public Property G18 As String = "N"
    Public Property G20 As String = "N"
    Public Property G22 As String = "N"
    Public Property G24 As String = "N"
    Public Property G26 As String = "N"
    Public Property Leaking As String = "N"
    Public Property PartialOut As String = "N"
    Public Property Kinked As String = "N"
    Public Property AccidentalRemoval As String = "N"
    Public Property SiteAssessScore As String = ""
    Public Property VIPScore As String = ""
    Public Property LineFlushed As String = "N"
    Public Property TransparentDressing As String = "N"
    Public Property DressingChanged As String = "N"
    Public Property CannulaRemoved As String = "N"
    Public Property HemostasisAchieved As String = "N"
    Public Property BandAidApplied As String = "N"
    Public Property DressingDryAndIntact As String = "N"
    Public Property PressureLimitsPumpsReset As String = "N"
    Public Property Others As String = ""
    Public Property SlnoInsertion As String = ""
    ''' <summary>
    ''' DateRqd holds its date as text, so this class does not check its format.
    ''' </summary>
    Public Property DateRqd As String = ""

End Class
