''' <summary>
''' Carries one operation note as a single object. It holds scalar fields for timing, blood,
''' tourniquet, findings and instructions, plus typed lists of child rows such as surgeon,
''' assistant, circulating, scrub and anaesthesia entries. The constructor seeds most string fields
''' with "" and the two nullable times with Nothing. Because of this, a fresh instance reads blank
''' rather than null for those fields, while the child lists stay Nothing until a caller assigns
''' them.
''' </summary>
Public NotInheritable Class OperationNotesDto
    Inherits DTO
    ''' <summary>
    ''' Only the listed fields are seeded. Non-string scalars such as Ot_Code, OT_DATE, OtTableCode
    ''' and SpongeCount keep their type defaults of 0 or Date.MinValue.
    ''' </summary>
    Public Sub New()
        OPERAT_CODE = ""
        ' Nothing leaves both nullable times without a value, so HasValue is False until a start
        ' or end is recorded.
        OTSTARTTIME = Nothing
        OTENDTIME = Nothing
        ESTBLOODLOSS = ""
        BLOODTRUNITS = ""
        BG_ALIAS = ""
        SPEC_CODE = ""
        SENTOBIOPSYYESNO = ""
        INTRA_CODE = ""
        POS_CODE = ""
        DESC_PROC = ""
        OPER_FINDINGS = ""
        DRES_CODE = ""
        DRAINTYPE_CODE = ""
        DRAIN_NO = ""
        SUTUREDTOSKINYESNO = ""
        SPONGECHECKYESNO = ""
        RECOVER_CODE = ""
        RT_CODE = ""
        SPECI_CODE = ""
        PREP_BY = ""
        FROZENSECTIONYESNO = ""
        CULTUREYESNO = ""
        OTHERADV = ""
        DO_CODE = ""
        REMARKS = ""
        FATPAD = ""
        FATPADDN = ""
        KLEBISH = ""
        KLEBISHDN = ""
        PATELLAR = ""
        PATELLARDN = ""
        LATERALRELDN = ""
        GUTTERS = ""
        GUTTERSDN = ""
        ACL = ""
        ACLDN = ""
        LATERALMENI = ""
        LATERALMENIDN = ""
        LOOSE = ""
        LOOSEDN = ""
        OPIP = ""
        TOURNIQUETDURN = ""
        ADMBED = ""
        POSTOPER = ""
        APPROACHINCISION = ""
        OPRPROCEDURE = ""
        PREOPER = ""
        TOURNIQUET = ""
        US_CODE = ""
        COURSESURG = ""
        SpongeWhome = ""
        ONC_ENTRYFROM = ""
        imagePath = ""
        imageSlno = 0
        PatientFileType = ""
        PatientFileSize = ""
        PostOPInstructions = ""
        CvSlno = ""
        TrSlno = ""
    End Sub
    Public Property Ot_Code() As Long
    ''' <summary>
    ''' PT_NO, IP_NO and DEPT_CODE are not seeded by the constructor, so they start as Nothing until
    ''' a caller sets them.
    ''' </summary>
    Public Property PT_NO() As [String]
    Public Property IP_NO() As [String]
    Public Property DEPT_CODE() As [String]
    ''' <summary>
    ''' OT_DATE is a non-nullable Date, so an unset value reads as Date.MinValue rather than
    ''' Nothing.
    ''' </summary>
    Public Property OT_DATE() As Date
    Public Property OPERAT_CODE() As [String]
    ''' <summary>
    ''' Nullable times let a missing start or end be told apart from a real date. In VB, OTENDTIME
    ''' minus OTSTARTTIME yields Nothing if either side has no value, so a duration needs HasValue
    ''' checks first.
    ''' </summary>
    Public Property OTSTARTTIME() As Date?
    Public Property OTENDTIME() As Date?
    Public Property ESTBLOODLOSS() As [String]
    Public Property BLOODTRUNITS() As [String]
    Public Property BG_ALIAS() As [String]
    Public Property SPEC_CODE() As [String]
    ''' <summary>
    ''' The YESNO fields are strings, not Boolean, and start at "" rather than at either answer.
    ''' </summary>
    Public Property SENTOBIOPSYYESNO() As [String]
    Public Property INTRA_CODE() As [String]
    ''' <summary>
    ''' OtTableCode is not seeded and starts at 0.
    ''' </summary>
    Public Property OtTableCode() As Integer
    ''' <summary>
    ''' Both tourniquet times are non-nullable, so an unrecorded time reads as Date.MinValue and
    ''' cannot be told apart from a set value by HasValue.
    ''' </summary>
    Public Property STARTTOUNIQUET() As Date
    Public Property ENDTOURNIQUET() As Date
    Public Property POS_CODE() As [String]
    Public Property DESC_PROC() As [String]
    Public Property OPER_FINDINGS() As [String]
    Public Property DRES_CODE() As [String]
    Public Property DRAINTYPE_CODE() As [String]
    Public Property DRAIN_NO() As [String]
    Public Property SUTUREDTOSKINYESNO() As [String]
    Public Property SPONGECHECKYESNO() As [String]
    Public Property RECOVER_CODE() As [String]
    Public Property RT_CODE() As [String]
    Public Property SPECI_CODE() As [String]
    Public Property PREP_BY() As [String]
    Public Property FROZENSECTIONYESNO() As [String]
    Public Property CULTUREYESNO() As [String]
    Public Property OTHERADV() As [String]
    Public Property DO_CODE() As [String]
    Public Property REMARKS() As [String]
    Public Property FATPAD() As [String]
    Public Property FATPADDN() As [String]
    Public Property KLEBISH() As [String]
    Public Property KLEBISHDN() As [String]
    Public Property PATELLAR() As [String]
    Public Property PATELLARDN() As [String]
    Public Property LATERALREL() As [String]
    Public Property LATERALRELDN() As [String]
    Public Property GUTTERS() As [String]
    Public Property GUTTERSDN() As [String]
    Public Property ACL() As [String]
    Public Property ACLDN() As [String]
    Public Property LATERALMENI() As [String]
    Public Property LATERALMENIDN() As [String]
    Public Property LOOSE() As [String]
    Public Property LOOSEDN() As [String]
    Public Property OPIP() As [String]
    ''' <summary>
    ''' The duration is kept as text and is not derived from STARTTOUNIQUET and ENDTOURNIQUET
    ''' anywhere in this class.
    ''' </summary>
    Public Property TOURNIQUETDURN() As [String]
    Public Property ADMBED() As [String]
    Public Property POSTOPER() As [String]
    Public Property APPROACHINCISION() As [String]
    Public Property OPRPROCEDURE() As [String]
    Public Property PREOPER() As [String]
    Public Property TOURNIQUET() As [String]
    Public Property US_CODE() As [String]
    Public Property COURSESURG() As [String]
    ''' <summary>
    ''' SpongeCount starts at 0 while SpongeWhome is seeded to "".
    ''' </summary>
    Public Property SpongeCount() As Integer
    Public Property SpongeWhome() As [String]
    ''' <summary>
    ''' The constructor creates none of these lists, so each is Nothing until assigned. Code that
    ''' iterates them must assign or check them first.
    ''' </summary>
    Public Property OPNotesSurgeonList() As List(Of OPNotesSurgeonDto)
    Public Property OPNotesAssistList() As List(Of OPNotesAssistDto)
    Public Property OPNotesCircList() As List(Of OPNotesCircDto)
    Public Property OPNotesScrubList() As List(Of OPNotesScrubDto)
    Public Property OPNotesanasthList() As List(Of OPNotesAnasthDto)
    Public Property OPNotesAnasthTypeList() As List(Of OPNotesAnasthTypeDto)
    Public Property OPNotesWoundList() As List(Of OPNotesWoundDto)
    Public Property OPNotesImplantsList() As List(Of OPNotesImplantsDto)
    Public Property OPProcedureList() As List(Of OPProceduresDto)
    Public Property AnasthesiaAirwaylist() As List(Of AnasthesiaAirwayDto)
    Public Property AnasthesiaIVAccsessList() As List(Of AnasthesiaIVAccsessDto)
    Public Property AnasthesiaRegionalList() As List(Of AnasthesiaRegionalDto)
    ''' <summary>
    ''' OpImageList sits beside the single imagePath and imageSlno fields, which the constructor
    ''' starts at "" and 0.
    ''' </summary>
    Public Property OpImageList() As List(Of OPImageDto)
    Public Property ONC_ENTRYFROM() As [String]
    Public Property imagePath() As [String]
    Public Property imageSlno() As Integer
    Public Property PatientFileType() As [String]
    Public Property PatientFileSize() As [String]
    Public Property PostOPInstructions() As [String]
    ''' <summary>
    ''' CvSlno and TrSlno are string-typed, unlike the Integer slno fields of the row types, and
    ''' both start at "".
    ''' </summary>
    Public Property CvSlno() As [String]
    Public Property TrSlno() As [String]
End Class
