''' <summary>
''' Data record for one central venous line check. Yes/no flags start as "N", like
''' DrainsTubesDto; UserMode "D" means InsertedDoCode is a doctor, "N" a nurse.
''' </summary>
Public Class CentralVenousLineDto

    ''' <summary>
    ''' These six identifying properties have no initializer, so they start as Nothing, unlike the
    ''' other text properties here, which start as "" or a flag value.
    ''' </summary>
    Public Property PatNo As String
    Public Property IpNo As String
    Public Property DoCode As String
    Public Property BedCode As String
    Public Property ThCode As String
    Public Property UsCode As String
    Public Property Activity As String = ""
    ''' <summary>
    ''' A DateTime with no initializer starts at DateTime.MinValue, not Nothing.
    ''' </summary>
    Public Property ActivityDate As DateTime
    Public Property InsertedDoCode As String = ""
    ''' <summary>
    ''' Starts as "D". The class does not limit it to "D" or "N", and InsertedDoCode is never
    ''' checked against it.
    ''' </summary>
    Public Property UserMode As String = "D"
    Public Property HandWashingDone As String = "N"
    Public Property PPEUsed As String = "N"
    Public Property WideDrapingDone As String = "N"
    Public Property ChlorhexidineSkinPrepDone As String = "N"
    Public Property AllergicChlorhexidineSkinPrep As String = "N"
    ''' <summary>
    ''' The catheter type, laterality and site flags are each a separate string starting "N", so
    ''' nothing here stops two flags of one group from being "Y" together.
    ''' </summary>
    Public Property TypeSingleLumen As String = "N"
    Public Property TypeDoubleLumen As String = "N"
    Public Property TypeTrippleLumen As String = "N"
    Public Property TypePICC As String = "N"
    Public Property TypeHickManCath As String = "N"
    Public Property TypePortCath As String = "N"
    Public Property TypeUmblicalVenousCath As String = "N"
    Public Property TypeDualLumenStraight As String = "N"
    Public Property TypeDualLumenCurved As String = "N"
    ''' <summary>
    ''' CatheterSize, InsertIndication, Others, SlnoInsertion and DateRqd start empty rather than
    ''' "N".
    ''' </summary>
    Public Property CatheterSize As String = ""
    Public Property LaterallyLeft As String = "N"
    Public Property LaterallyRight As String = "N"
    Public Property LaterallyUmblical As String = "N"
    Public Property SiteInternalJugular As String = "N"
    Public Property SiteSubclavian As String = "N"
    Public Property SiteFemoral As String = "N"
    Public Property SiteBrachial As String = "N"
    Public Property SiteUmbilicus As String = "N"
    Public Property InsertIndication As String = ""
    ''' <summary>
    ''' The site assessment and care flags also start "N", and each is set independently of the
    ''' others.
    ''' </summary>
    Public Property SiteAssesNormalCleanIntact As String = "N"
    Public Property SiteAssesRedness As String = "N"
    Public Property SiteAssesSwelling As String = "N"
    Public Property SiteAssesOozing As String = "N"
    Public Property SiteAssesLeaking As String = "N"
    Public Property SiteAssesKinked As String = "N"
    Public Property SiteAssesPartialOut As String = "N"
    Public Property SiteAssesAccidentalRemoval As String = "N"
    Public Property SiteAssesBackFlowAbsent As String = "N"
    Public Property SiteAssesDressingDryIntact As String = "N"
    Public Property SiteCleaned As String = "N"
    Public Property DressingApplied As String = "N"
    Public Property DressingChanged As String = "N"
    Public Property TransparentDressing As String = "N"
    Public Property BiopetchApplied As String = "N"
    Public Property LineSecured As String = "N"
    Public Property PressureBagConnected As String = "N"
    Public Property LineRemoved As String = "N"
    Public Property HemostasisAchieved As String = "N"
    Public Property Others As String = ""
    Public Property SlnoInsertion As String = ""
    ''' <summary>
    ''' Held as text, not a DateTime, so whatever format is assigned is kept as given and is never
    ''' parsed here.
    ''' </summary>
    Public Property DateRqd As String = ""

End Class
