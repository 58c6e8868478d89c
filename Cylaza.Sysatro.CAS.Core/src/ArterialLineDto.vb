''' <summary>
''' Holds one record's fields as auto-implemented properties and has no methods of its own.
''' Identifier fields start as Nothing, free-text fields as empty strings, and every single-letter
''' flag as "N", so a newly created instance already has a value in each flag without any setup
''' call.
''' </summary>
Public Class ArterialLineDto
    ''' <summary>
    ''' These six identifier properties have no initializer, so they stay Nothing until assigned,
    ''' unlike the text and flag properties below, which never start as Nothing.
    ''' </summary>
    Public Property PatNo As String
    Public Property IpNo As String
    Public Property DoCode As String
    Public Property BedCode As String
    Public Property ThCode As String
    Public Property UsCode As String
    Public Property Activity As String = ""
    ''' <summary>
    ''' ActivityDate is a non-nullable DateTime, so if it is never assigned it holds
    ''' DateTime.MinValue rather than Nothing.
    ''' </summary>
    Public Property ActivityDate As DateTime
    Public Property LineType As String = ""
    ''' <summary>
    ''' The flags from here on are Strings, not Booleans, and each starts as "N", so code that reads
    ''' them must compare string values.
    ''' </summary>
    Public Property LaterallyRight As String = "N"
    Public Property LaterallyLeft As String = "N"
    Public Property LaterallyUmbilical As String = "N"
    Public Property SiteRadial As String = "N"
    Public Property SiteFemoral As String = "N"
    Public Property SiteBrachial As String = "N"
    Public Property SiteUmbilicus As String = "N"
    Public Property DorsalisPedis As String = "N"
    Public Property InsertIndication As String = ""
    Public Property InsertedDoCode As String = ""
    Public Property SiteAssesNormalCleanIntact As String = "N"
    Public Property SiteAssesRedness As String = "N"
    Public Property SiteAssesLeaking As String = "N"
    Public Property SiteAssesOozing As String = "N"
    Public Property SiteAssesBackFlowAbsent As String = "N"
    Public Property SiteAssesDressingDryIntact As String = "N"
    Public Property SiteAssesSwelling As String = "N"
    Public Property SiteAssesPartialOut As String = "N"
    Public Property SiteAssesKinked As String = "N"
    Public Property SiteAssesAccidentalRemoval As String = "N"
    Public Property LineSecured As String = "N"
    Public Property SiteCleaned As String = "N"
    Public Property TransparentDressing As String = "N"
    Public Property IntermittentFlushing As String = "N"
    Public Property PressureBagConnected As String = "N"
    Public Property DressingChanged As String = "N"
    Public Property LineRemoved As String = "N"
    Public Property HemostasisAchieved As String = "N"
    Public Property DressingApplied As String = "N"
    Public Property Others As String = ""
    Public Property SlnoInsertion As String = ""
    ''' <summary>
    ''' DateRqd is a String defaulting to "", kept apart from the typed ActivityDate.
    ''' </summary>
    Public Property DateRqd As String = ""
    ''' <summary>
    ''' UserMode is the only property in this class whose default is "D".
    ''' </summary>
    Public Property UserMode As String = "D"
End Class
