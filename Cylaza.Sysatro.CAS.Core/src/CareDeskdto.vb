''' <summary>
''' Carries one patient's care-desk record as a flat set of public auto-properties: visit keys,
''' measured readings, lifestyle and screening answers, discharge and emergency details, plus four
''' child lists of related nursing records. Apart from the constructor it holds no logic; nothing
''' derives, checks or links one property to another. The constructor gives chosen strings empty
''' text, chosen numbers zero, the triage flag False and each list a fresh empty instance. Every
''' other property keeps its language default: Nothing for strings, zero for numbers,
''' DateTime.MinValue for dates, so an unset field looks the same as one set to that default.
''' </summary>
Public Class CareDeskdto
    Inherits DTO

    ''' <summary>
    ''' Runs once per instance before any caller sets values, so its assignments are the starting
    ''' state that consumers see for a record nobody has filled.
    ''' </summary>
    Public Sub New()
        ' Strings set to empty text here can have string members called on them straight away;
        ' strings left out of this list, such as VisltSlNo, DocCode or Complaints, still start as
        ' Nothing and need a null check.
        NextOfKin = ""
        KinMobNo = ""
        MobileNO = ""
        PageMode = 0
        PatientNo = ""
        ' Zero is already the Integer default, so these lines change nothing at run time, and a
        ' stored zero cannot be told apart from a reading that was never entered.
        Temperature = 0
        Respiration = 0
        SBP = 0
        DBP = 0
        Weight = 0
        Height = 0
        Pulse = 0
        BirthWeight = 0
        WC = 0
        HC = 0
        BMI = 0
        BloodGlucose = 0
        UserCode = ""
        Opn_No_People = 0
        No_Sig = 0
        NurseNotes = ""
        RESP_TYPE = ""
        CHANGE_HEARING = ""
        RADIATION_REMARK = ""
        FUNCT_SCREEN = ""
        HEADNECK_CIRC = 0
        HIP_CIRC = 0
        PSYCHO_DEPENDENT = ""
        OR_CLINICINFORM = ""
        FINAL_PRINTDISCHARGE = ""
        ALLERGY_OTHERREMARKS = ""
        ' Creating the lists here lets callers Add items or loop over them at once; because the
        ' setters are public, assigning Nothing later brings the null case back.
        lstNurseAssessFun = New List(Of NurseAssesFunctionality)
        lstNursePain = New List(Of NurseAssesPain)
        lstNurseProcedure = New List(Of NurseProcedures)
        ' The flag and the triage text are set side by side but stay independent; setting CATriage
        ' does not turn CATriageExist on, and callers must keep the two consistent.
        CATriageExist = False
        CATriage = ""
        lstNurseReports = New List(Of NursingReportsDto)
    End Sub
    Public Property NextOfKin As String
    Public Property KinMobNo As String
    ''' <summary>
    ''' VisltSlNoUniq and VisltSlNo are two separate strings, and neither is set in the constructor,
    ''' so both begin as Nothing.
    ''' </summary>
    Public Property VisltSlNoUniq As String
    Public Property MobileNO As String
    Public Property PageMode As Integer
    ''' <summary>
    ''' NASlno here and NA_SLNO further down are distinct properties with separate storage; writing
    ''' one leaves the other at its old value.
    ''' </summary>
    Public Property NASlno As Integer
    Public Property NACode As Integer
    Public Property OpnKey As Integer
    Public Property VisltSlNo As String
    Public Property PatientNo As String
    Public Property DocCode As String
    ''' <summary>
    ''' Not set in the constructor, so a record whose date was never filled reports
    ''' DateTime.MinValue rather than Nothing.
    ''' </summary>
    Public Property VisitDate As DateTime
    Public Property Temperature As Integer
    Public Property Respiration As Integer
    Public Property SBP As Integer
    Public Property DBP As Integer
    Public Property Weight As Integer
    Public Property Height As Integer
    Public Property Pulse As Integer
    Public Property BirthWeight As Integer
    Public Property WC As Integer
    Public Property HC As Integer
    ''' <summary>
    ''' BMI is stored, not computed from Weight and Height; as an Integer it holds whole numbers
    ''' only, so any fraction is lost when the value is assigned, and BMIRange on its own line is
    ''' likewise not derived from it.
    ''' </summary>
    Public Property BMI As Integer
    Public Property BloodGlucose As Integer
    Public Property UserCode As String
    Public Property EditDate As Date
    Public Property ModeofArrival As String
    Public Property othrmodeofArrival As String
    Public Property AccompaniedBy As String
    Public Property othrAccompanied As String
    Public Property ChangeBehaviour As String
    Public Property HyperActive As String
    Public Property WithDrawn As String
    Public Property Depression As String
    Public Property SchoolAnx As String
    Public Property Nervous As String
    Public Property ANX As String
    Public Property UnCoop As String
    Public Property Angry As String
    Public Property Agitated As String
    Public Property Combative As String
    Public Property Other As String
    Public Property OPC_PHY_OTHER As String
    Public Property opc_living As String
    Public Property Opc_relation As String
    Public Property Opn_No_People As Integer
    Public Property Father As String
    Public Property Insurance As String
    Public Property Smoking As String
    Public Property No_Sig As Integer
    Public Property Quit As String
    Public Property Quit_when As String
    Public Property Job As String
    Public Property NormalDiet As String
    Public Property SpecialDiet As String
    Public Property OpcSpecialDiet As String
    Public Property BMIRange As String
    Public Property Breastfeed As String
    Public Property BreastFreq As String
    Public Property BreastDuration As String
    Public Property BreastSolids As String
    Public Property BottleFormula As String
    Public Property BottleType As String
    Public Property BottleAmount As String
    Public Property BottleFrq As String
    Public Property TubeFeed As String
    Public Property TubeFormula As String
    Public Property TubeAmount As String
    Public Property TubeFrequency As String
    Public Property SelfCare As String
    Public Property SuperVision As String
    Public Property Feeding As String
    Public Property Toiletering As String
    Public Property Hygiene As String
    Public Property Ambutation As String
    Public Property Musculo As String
    Public Property Deformities As String
    Public Property Ambutee As String
    Public Property Contracta As String
    Public Property Bedridden As String
    Public Property Assist_None As String
    Public Property Assist_nune As String
    Public Property Assist_Use As String
    Public Property Medication As String
    Public Property Pain As String
    Public Property SocialSmile As String
    Public Property Teeth As String
    Public Property Sat As String
    Public Property Walk As String
    Public Property Words As String
    Public Property Sentence As String
    Public Property Toilet As String
    Public Property EDUCATION As String
    Public Property NurseNotes As String
    Public Property PSYCHO_NONE As String
    ''' <summary>
    ''' HR, SPO2 and CRT are absent from the constructor but, being Integers, start at zero just
    ''' like the readings that are set explicitly.
    ''' </summary>
    Public Property HR As Integer
    Public Property SPO2 As Integer
    Public Property CRT As Integer
    Public Property COMMUNICATE As String
    Public Property AGGRESSIVE As String
    Public Property IRRITABLE As String
    Public Property CRYING As String
    Public Property VIAGRA As String
    Public Property TRIAGE As String
    Public Property RESP_TYPE As String
    Public Property RESP_REMARKS As String
    ''' <summary>
    ''' RESP_PEFR is the only Long among the readings, giving it a wider range than the Integer
    ''' measurements around it.
    ''' </summary>
    Public Property RESP_PEFR As Long
    Public Property NEURO_ALERT As String
    Public Property NEURO_PAIN As String
    Public Property NEURO_VOICE As String
    Public Property NEURO_UNRESPONSE As String
    Public Property NEURO_REMARKS As String
    ''' <summary>
    ''' NEURO_GCS accepts any Integer; no range is enforced here, so limits must be checked by
    ''' whoever fills it.
    ''' </summary>
    Public Property NEURO_GCS As Integer
    Public Property CHANGE_VISION As String
    Public Property CHANGE_HEARING As String
    Public Property CHANGE_SPEAKING As String
    Public Property CHANGE_AMBULATION As String
    Public Property CHANGE_OTHER As String
    Public Property CHANGE_REMARKS As String
    Public Property BREATH_NORMAL As String
    Public Property BREATH_RIGHT As String
    Public Property BREATH_LEFT As String
    ''' <summary>
    ''' LMP_DATE and LMP_WEEKS are stored separately; the week count is not calculated from the
    ''' date.
    ''' </summary>
    Public Property LMP_DATE As DateTime
    Public Property LMP_WEEKS As Integer
    Public Property LMP_OTHER As String
    Public Property LMP_REMARKS As String
    Public Property TRIAGE_DATE As DateTime
    Public Property RADIATION As String
    Public Property RADIATION_REMARK As String
    Public Property ENT_DATE As DateTime
    Public Property BG_CODE As Integer
    Public Property INJ_CODE As Integer
    Public Property NEE_CODE As Integer
    Public Property IN_CODE As Integer
    Public Property MIDARM_CIRC As Integer
    Public Property FILE_REQUEST As String
    Public Property VISIT_HOURS As String
    Public Property INITIALID As Integer
    ''' <summary>
    ''' The pain score exists in two forms, an Integer in PAINSCORE_VITAL and a String in
    ''' PAIN_SCORE, with no conversion between them in this class.
    ''' </summary>
    Public Property PAINSCORE_VITAL As Integer
    Public Property PAIN_SCORE As String
    Public Property IMMUN_UPTODATE As String
    Public Property NUTRI_SCREEN As String
    Public Property NUTRI_SPECIFY As String
    Public Property FUNCT_SCREEN As String
    Public Property FUNCT_SPECIFY As String
    Public Property TETANUS As String
    Public Property TETANUS_DATE As Date
    Public Property PastHistory As String
    Public Property HEADNECK_CIRC As Integer
    Public Property HIP_CIRC As Integer
    Public Property NA_SLNO As Integer
    Public Property POPULATION As String

    Public Property ALCOHOL As String
    Public Property ALCOHOL_FREQUENCY As String
    Public Property NUMOFALCOHOL As Integer
    Public Property ALCOHOLQUIT As String
    Public Property ALCOHOLQUITWHEN As String
    ''' <summary>
    ''' SUPPLEMENTS is numeric while its remarks are free text, so a zero here carries no marker of
    ''' whether remarks were entered.
    ''' </summary>
    Public Property SUPPLEMENTS As Integer
    Public Property SUPPLEMENTS_REMARKS As String
    Public Property MENSTRUATION As String

    'Physcio Mobility assessment
    Public Property PSYCHO_NEUOROLOGICAL As String
    ''' <summary>
    ''' The mobility group below mixes String answers with one Date field; each property keeps its
    ''' own declared type, so a caller must match it.
    ''' </summary>
    Public Property PSYCHO_DROWSY As String
    Public Property PSYCHO_MOBILITY As String
    Public Property PSYCHO_DEPENDENT As String
    Public Property PSYCHO_LOSTWAIGHT As String
    Public Property PSYCHO_EATINGLESS As String
    Public Property PSYCHO_LOOSEWAIGHT As Date
    Public Property PSYCHO_SPECIALREASON As String
    Public Property PSYCHO_BOWELS As String
    Public Property PSYCHO_ABNORMAL As String
    Public Property PSYCHO_BLADDER As String
    Public Property PSYCHO_INCOTENENT As String
    Public Property PSYCHO_SKIN As String
    Public Property PSYCHO_SKINABNORMAL As String
    Public Property PSYCHO_SENSORY As String
    Public Property PSYCHO_SENSORYREMARKS As String
    Public Property PSYCHO_MOOD As String

    'Initial Screening: Risk screening 
    Public Property OR_PATIENTID As String
    ''' <summary>
    ''' The OR_ group and the INITIAL_ and FINAL_ groups below use plain strings for their answers,
    ''' so any allowed values are defined outside this class.
    ''' </summary>
    Public Property OR_PATIENTBILLS As String
    Public Property OR_FEEDBACK As String
    Public Property OR_CLINICINFORM As String
    Public Property OR_INSTRUCTION As String
    Public Property OR_SAFETY As String

    'Initial Screening: Other Physcio problems
    Public Property INITIAL_REFERRAL As Date
    Public Property INITIAL_REFERRALSPECIALITY As String
    Public Property INITIAL_REFERRALSPECIFY As String
    Public Property INITIAL_SPECIALNEEDS As String
    Public Property INITIAL_COMORBIDITIES As String
    Public Property INITIAL_SPECIALNEEDSOTHER As String
    Public Property INITIAL_FOLLOWUP As String
    Public Property INITIAL_FOLLOWUPDATE As Date
    Public Property INITIAL_FOLLOWUREASON As String
    Public Property INITIAL_PRINTDISCHARGE As String

    'Final Screening
    Public Property FINAL_DISCHARGEDATE As Date
    ''' <summary>
    ''' Dates in these sections, such as the discharge and follow-up dates, start as
    ''' DateTime.MinValue when unset.
    ''' </summary>
    Public Property FINAL_DISCHARGETO As String
    Public Property FINAL_DISCHARGEOTHER As String
    Public Property FINAL_FOLLOWUP As String
    Public Property FINAL_FOLLOWUREASON As String
    Public Property FINAL_PRINTDISCHARGE As String
    Public Property FINAL_DISCHARGESUMMARY As String
    Public Property POPULATION_REMARKS As String


    ''' <summary>
    ''' FINAL_FOLLOWUPDATE sits apart from the final-screening group above but belongs alongside
    ''' FINAL_FOLLOWUP in use; the two are not tied together by code.
    ''' </summary>
    Public Property FINAL_FOLLOWUPDATE As Date

    Public Property INITIAL_DISCHARGEPLAN As String
    Public Property FINAL_DISCHARGE As String

    ''' <summary>
    ''' The numeric scale value is kept as a String while the face scale is an Integer, so the two
    ''' pain scales need different handling when read.
    ''' </summary>
    Public Property NUMERIC_SCALEVALUE As String
    Public Property FACE_PAINSCALE As Integer

    Public Property ASSESSMENT_TYPE As String
    Public Property LEVEL_PAIN As String
    Public Property LIVES_ALONE As String
    Public Property LIVES_ALONECOMMENTS As String

    Public Property ALLERGY_MEDICATION As Date
    Public Property ALLERGY_MEDICATIONREMARKS As String

    Public Property ALLERGY_FOOD As String
    Public Property ALLERGY_FOODREMARKS As String

    Public Property ALLERGY_OTHER As String
    Public Property ALLERGY_OTHERREMARKS As String

    ''' <summary>
    ''' Both assessment lists are created empty in the constructor and can be filled directly.
    ''' </summary>
    Public Property lstNurseAssessFun As List(Of NurseAssesFunctionality)
    Public Property lstNursePain As List(Of NurseAssesPain)

    Public Property VisitStatus As String
    Public Property Complaints As String
    Public Property Location As String

    ''' <summary>
    ''' The procedure list is created in the constructor, while the Proc strings after it are not
    ''' set there and start as Nothing.
    ''' </summary>
    Public Property lstNurseProcedure As List(Of NurseProcedures)
    Public Property ProcUsCode As String
    Public Property ProcNurseRemarks As String
    Public Property ProcBmcSlno As String
    Public Property ProcPdCode As String

    Public Property vegOrNonVeg As String
    Public Property CATriageExist As Boolean
    Public Property CATriage As String
    ''' <summary>
    ''' CATRIAGE_DATE is not reset with the flag and text in the constructor, so it starts at
    ''' DateTime.MinValue.
    ''' </summary>
    Public Property CATRIAGE_DATE As Date
    Public Property FamilyHistory As String
    Public Property AttendedDDocode As String
    Public Property AttendedDateTime As Date
    Public Property EyeOpening As String
    Public Property MotorResponse As String
    Public Property VerbalResponse As String
    Public Property WaitingInformed As String
    Public Property ExpectedWaitingTime As String
    Public Property PastMedication As String
    Public Property ARRIVALTIME As Date
    ''' <summary>
    ''' GRAVIDA, PARA and ABORTION are Integers but ALIVE is a String, so code handling them
    ''' together must convert ALIVE itself.
    ''' </summary>
    Public Property GRAVIDA As Integer
    Public Property PARA As Integer
    Public Property ABORTION As Integer
    Public Property ALIVE As String
    Public Property FALLRISKSCORE As String
    Public Property TRIAGENURSE As String
    Public Property TRIAGENURSEDATE As Date
    Public Property ERNURSERECEIVED As String
    Public Property ERNURSEDATE As Date
    Public Property INFORMDATE As Date
    Public Property EDUCATIONRECORD As String
    Public Property EDUCATIONREMARKS As String
    Public Property EDUCATIONOTHER As String
    Public Property ADMISSIONTO As String
    Public Property DISCHARGEDBY As String
    Public Property DMDISTIME As Date
    Public Property DISCHARGETO As String
    Public Property PRESCRIPTION As String
    Public Property SICKLEAVE As String
    Public Property ATTESTED As String
    Public Property INSTRUCTIONGIVEN As String
    Public Property INSTRUCTIONS As String
    Public Property EWS As String
    Public Property LAB As String
    Public Property XRAY As String
    Public Property ECG As String
    Public Property REFERAL As String
    Public Property OTHERS As String
    Public Property PASTMEDHISTORY As String
    Public Property ERDISCHARGEBY As String
    Public Property LWBS As String
    ''' <summary>
    ''' Each INVGST string stands beside a same-named field above (LAB, REFERAL, ECG, XRAY, OTHERS)
    ''' with no link between them; both start as Nothing.
    ''' </summary>
    Public Property LABINVGST As String
    Public Property REFERALINVGST As String
    Public Property ECGINVGST As String
    Public Property XRAYINVGST As String
    Public Property OTHERSINVGST As String

    ''' <summary>
    ''' Created empty in the constructor like the other lists, so a record with no reports carries
    ''' an empty list rather than Nothing.
    ''' </summary>
    Public Property lstNurseReports As List(Of NursingReportsDto)
End Class
