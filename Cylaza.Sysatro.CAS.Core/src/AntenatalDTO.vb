''' <summary>
''' Carries a patient number with a large set of antenatal history, examination, ultrasound,
''' counselling and diet fields, plus three child lists of PrevPregDTO, AntenatalCourseDTO and
''' ObstetricsRemarks items. Every property is a plain pass-through: the getter returns its private
''' backing field and the setter overwrites it, with no validation, conversion, derived value or
''' change notification, so the next reader sees exactly what a caller stored. Many findings come as
''' a Boolean flag beside a free-text string, and the class never links the two. Defaults differ by
''' block: strings from MedicalHistory onward start empty and earlier strings start as Nothing,
''' dates start at Date.MinValue, numbers at zero and lists as new empty lists. No call order is
''' required between properties.
''' </summary>
Public Class AntenatalDTO
    Inherits DTO
    ''' <summary>
    ''' Stored as free text with no format, length or emptiness check. It has no initializer, so it
    ''' reads as Nothing on a new instance, and code that trims or compares it must handle Nothing
    ''' first.
    ''' </summary>
    Private _PatientNo As String
    Public Property PatientNo() As String
        Get
            Return _PatientNo
        End Get
        Set(ByVal value As String)
            _PatientNo = value
        End Set
    End Property
    ''' <summary>
    ''' Kept as a String, not a number, so nothing here relates it arithmetically to TotalPregnancy
    ''' or to the Int32 totals below. A caller that needs a numeric value must parse it and decide
    ''' what to do with blank or non-numeric text. Like the other early strings, it starts as
    ''' Nothing.
    ''' </summary>
    Private _Gravida As String
    Public Property Gravida() As String
        Get
            Return _Gravida
        End Get
        Set(ByVal value As String)
            _Gravida = value
        End Set
    End Property
    ''' <summary>
    ''' Also a String beside the Int32 counts. Storing "2" here and 3 in TotallivBirth is accepted
    ''' as given, because no property checks one value against another.
    ''' </summary>
    Private _Para As String
    Public Property Para() As String
        Get
            Return _Para
        End Get
        Set(ByVal value As String)
            _Para = value
        End Set
    End Property
    ''' <summary>
    ''' An Int32 with the language default of 0, so a new instance cannot tell "not recorded" from a
    ''' recorded zero. There is no range check, and a negative value is stored unchanged.
    ''' </summary>
    Private _TotallivBirth As Int32
    Public Property TotallivBirth() As Int32
        Get
            Return _TotallivBirth
        End Get
        Set(ByVal value As Int32)
            _TotallivBirth = value
        End Set
    End Property
    ''' <summary>
    ''' Independent of the other totals. Setting TotalPregnancy to 3, TotallivBirth to 2 and this to
    ''' 2 is accepted even though the parts exceed the whole, since the class keeps no sum rule.
    ''' </summary>
    Private _TotalAbortions As Int32
    Public Property TotalAbortions() As Int32
        Get
            Return _TotalAbortions
        End Get
        Set(ByVal value As Int32)
            _TotalAbortions = value
        End Set
    End Property
    ''' <summary>
    ''' Int32 count starting at 0. Nothing fills it from lstPrevPreg entries, so it changes only
    ''' when a caller assigns it.
    ''' </summary>
    Private _TotalEctopic As Int32
    Public Property TotalEctopic() As Int32
        Get
            Return _TotalEctopic
        End Get
        Set(ByVal value As Int32)
            _TotalEctopic = value
        End Set
    End Property
    ''' <summary>
    ''' Same plain Int32 count as the other totals. It starts at 0 and is never recomputed from any
    ''' list in this class.
    ''' </summary>
    Private _TotalStillbirths As Int32
    Public Property TotalStillbirths() As Int32
        Get
            Return _TotalStillbirths
        End Get
        Set(ByVal value As Int32)
            _TotalStillbirths = value
        End Set
    End Property
    ''' <summary>
    ''' Int32 starting at 0. The class reads it nowhere and ties it to no other property, so its
    ''' meaning rests wholly with the callers that set and read it.
    ''' </summary>
    Private _StartOpnKey As Int32
    Public Property StartOpnKey() As Int32
        Get
            Return _StartOpnKey
        End Get
        Set(ByVal value As Int32)
            _StartOpnKey = value
        End Set
    End Property
    ''' <summary>
    ''' Created as an empty list with each instance, so callers can Add to it straight after
    ''' construction without a null check. The getter hands out this same list object, so items
    ''' added or removed through it change this DTO directly. The setter swaps in whatever reference
    ''' it is given, including Nothing. After that, a For Each over the property throws
    ''' NullReferenceException, so code that may receive a replaced list must check it first.
    ''' </summary>
    Private _lstPrevPreg As New List(Of PrevPregDTO)
    Public Property lstPrevPreg() As List(Of PrevPregDTO)
        Get
            Return _lstPrevPreg
        End Get
        Set(ByVal value As List(Of PrevPregDTO))
            _lstPrevPreg = value
        End Set
    End Property
    ''' <summary>
    ''' Follows the same rules as lstPrevPreg. It is an empty list from construction, it is returned
    ''' by reference so edits through the getter land here, and the setter can replace it with any
    ''' list or with Nothing.
    ''' </summary>
    Private _lstAntenatalcourse As New List(Of AntenatalCourseDTO)
    Public Property lstAntenatalcourse() As List(Of AntenatalCourseDTO)
        Get
            Return _lstAntenatalcourse
        End Get
        Set(ByVal value As List(Of AntenatalCourseDTO))
            _lstAntenatalcourse = value
        End Set
    End Property
    ''' <summary>
    ''' Plain string that starts as Nothing. The class attaches no format or allowed values to it.
    ''' </summary>
    Private _ML As String
    Public Property ML() As String
        Get
            Return _ML
        End Get
        Set(ByVal value As String)
            _ML = value
        End Set
    End Property
    ''' <summary>
    ''' Free text with no default, so it reads Nothing until a caller assigns it.
    ''' </summary>
    Private _PastMc As String
    Public Property PastMc() As String
        Get
            Return _PastMc
        End Get
        Set(ByVal value As String)
            _PastMc = value
        End Set
    End Property
    ''' <summary>
    ''' Date is a value type, so this can never hold Nothing. Assigning Nothing in VB stores
    ''' Date.MinValue, the same value a new instance already has. A reader that wants to treat the
    ''' date as missing must compare it against Date.MinValue.
    ''' </summary>
    Private _UPT As Date
    Public Property UPT() As Date
        Get
            Return _UPT
        End Get
        Set(ByVal value As Date)
            _UPT = value
        End Set
    End Property
    ''' <summary>
    ''' Plain string, Nothing until set, with no link to any flag or date property.
    ''' </summary>
    Private _ICT As String
    Public Property ICT() As String
        Get
            Return _ICT
        End Get
        Set(ByVal value As String)
            _ICT = value
        End Set
    End Property
    ''' <summary>
    ''' Starts as Nothing, while sHusOccupation and sHusBloodGroup further down start as empty
    ''' strings. Code that reads all three together must treat Nothing and the empty default alike.
    ''' </summary>
    Private _HusName As String
    Public Property HusName() As String
        Get
            Return _HusName
        End Get
        Set(ByVal value As String)
            _HusName = value
        End Set
    End Property
    ''' <summary>
    ''' Starts at Date.MinValue. Setting it recalculates nothing: EDD, RevisedEDD and the USgestAge
    ''' fields keep their values, so any date arithmetic must be done by the caller before assigning
    ''' them.
    ''' </summary>
    Private _LMP As Date
    Public Property LMP() As Date
        Get
            Return _LMP
        End Get
        Set(ByVal value As Date)
            _LMP = value
        End Set
    End Property
    ''' <summary>
    ''' Explicitly False on a new instance, the same as the Boolean default. No code in this class
    ''' reads it, so it has no effect on how LMP or EDD are stored.
    ''' </summary>
    Private _LMPconfident As Boolean = False
    Public Property LMPconfident() As Boolean
        Get
            Return _LMPconfident
        End Get
        Set(ByVal value As Boolean)
            _LMPconfident = value
        End Set
    End Property
    ''' <summary>
    ''' Stored, not derived. It holds whatever the caller assigns and keeps that value when LMP
    ''' changes. It starts at Date.MinValue.
    ''' </summary>
    Private _EDD As Date
    Public Property EDD() As Date
        Get
            Return _EDD
        End Get
        Set(ByVal value As Date)
            _EDD = value
        End Set
    End Property
    ''' <summary>
    ''' Held separately from EDD, and assigning one never overwrites the other. A reader choosing
    ''' between them must decide which applies, for instance by checking whether this is still
    ''' Date.MinValue.
    ''' </summary>
    Private _RevisedEDD As Date
    Public Property RevisedEDD() As Date
        Get
            Return _RevisedEDD
        End Get
        Set(ByVal value As Date)
            _RevisedEDD = value
        End Set
    End Property
    ''' <summary>
    ''' One of two ultrasound date properties, this one and UltraSounddate. They are separate
    ''' fields, and setting either leaves the other untouched.
    ''' </summary>
    Private _UltraSound As Date
    Public Property UltraSound() As Date
        Get
            Return _UltraSound
        End Get
        Set(ByVal value As Date)
            _UltraSound = value
        End Set
    End Property
    ''' <summary>
    ''' Int32 count starting at 0 with no range check. It is not derived from the other totals.
    ''' </summary>
    Private _TotalNeonatalDeath As Int32
    Public Property TotalNeonatalDeath() As Int32
        Get
            Return _TotalNeonatalDeath
        End Get
        Set(ByVal value As Int32)
            _TotalNeonatalDeath = value
        End Set
    End Property
    ''' <summary>
    ''' Not computed from the per-outcome totals. A caller who changes TotallivBirth or
    ''' TotalAbortions must also update this if the two are meant to agree.
    ''' </summary>
    Private _TotalPregnancy As Int32
    Public Property TotalPregnancy() As Int32
        Get
            Return _TotalPregnancy
        End Get
        Set(ByVal value As Int32)
            _TotalPregnancy = value
        End Set
    End Property
    ''' <summary>
    ''' Double with a default of 0.0. No unit is attached or converted, so every writer and reader
    ''' must agree on one unit.
    ''' </summary>
    Private _HeavyBirthWt As Double
    Public Property HeavyBirthWt() As Double
        Get
            Return _HeavyBirthWt
        End Get
        Set(ByVal value As Double)
            _HeavyBirthWt = value
        End Set
    End Property
    ''' <summary>
    ''' Kept independently of HeavyBirthWt, with no check that it is the smaller of the two. Both
    ''' read 0.0 until assigned, which cannot be told apart from a recorded zero.
    ''' </summary>
    Private _LowBirthWt As Double
    Public Property LowBirthWt() As Double
        Get
            Return _LowBirthWt
        End Get
        Set(ByVal value As Double)
            _LowBirthWt = value
        End Set
    End Property
    ''' <summary>
    ''' Free text, Nothing until set.
    ''' </summary>
    Private _HistoryOthers As String
    Public Property HistoryOthers() As String
        Get
            Return _HistoryOthers
        End Get
        Set(ByVal value As String)
            _HistoryOthers = value
        End Set
    End Property
    ''' <summary>
    ''' This and the following text fields through PMB are plain strings with no initializer. Each
    ''' reads Nothing on a new instance and keeps whatever text is assigned, with no parsing.
    ''' </summary>
    Private _TorchInfections As String
    Public Property TorchInfections() As String
        Get
            Return _TorchInfections
        End Get
        Set(ByVal value As String)
            _TorchInfections = value
        End Set
    End Property
    Private _UTI As String
    Public Property UTI() As String
        Get
            Return _UTI
        End Get
        Set(ByVal value As String)
            _UTI = value
        End Set
    End Property
    Private _Aanemia As String
    Public Property Aanemia() As String
        Get
            Return _Aanemia
        End Get
        Set(ByVal value As String)
            _Aanemia = value
        End Set
    End Property
    ''' <summary>
    ''' Stored as a String, while MaritalYear is an Int32. Comparing the two means parsing this
    ''' value, and a non-numeric entry makes Integer.Parse throw, so the caller must guard that
    ''' conversion.
    ''' </summary>
    Private _Menarcheyear As String
    Public Property Menarcheyear() As String
        Get
            Return _Menarcheyear
        End Get
        Set(ByVal value As String)
            _Menarcheyear = value
        End Set
    End Property
    Private _PrevCycles As String
    Public Property PrevCycles() As String
        Get
            Return _PrevCycles
        End Get
        Set(ByVal value As String)
            _PrevCycles = value
        End Set
    End Property
    ''' <summary>
    ''' Int32 starting at 0 with no check that it is a plausible year. A value of 0 reads the same
    ''' as unset.
    ''' </summary>
    Private _MaritalYear As Int32
    Public Property MaritalYear() As Int32
        Get
            Return _MaritalYear
        End Get
        Set(ByVal value As Int32)
            _MaritalYear = value
        End Set
    End Property
    Private _Micturition As String
    Public Property Micturition() As String
        Get
            Return _Micturition
        End Get
        Set(ByVal value As String)
            _Micturition = value
        End Set
    End Property
    Private _Bowels As String
    Public Property Bowels() As String
        Get
            Return _Bowels
        End Get
        Set(ByVal value As String)
            _Bowels = value
        End Set
    End Property
    Private _Flow As String
    Public Property Flow() As String
        Get
            Return _Flow
        End Get
        Set(ByVal value As String)
            _Flow = value
        End Set
    End Property
    Private _Dymenorr As String
    Public Property Dymenorr() As String
        Get
            Return _Dymenorr
        End Get
        Set(ByVal value As String)
            _Dymenorr = value
        End Set
    End Property
    Private _IMB As String
    Public Property IMB() As String
        Get
            Return _IMB
        End Get
        Set(ByVal value As String)
            _IMB = value
        End Set
    End Property
    Private _PCB As String
    Public Property PCB() As String
        Get
            Return _PCB
        End Get
        Set(ByVal value As String)
            _PCB = value
        End Set
    End Property
    Private _PMB As String
    Public Property PMB() As String
        Get
            Return _PMB
        End Get
        Set(ByVal value As String)
            _PMB = value
        End Set
    End Property
    ''' <summary>
    ''' Starts at Date.MinValue. The flag-and-text findings below keep no reference to it, so
    ''' changing this date neither clears nor stamps them.
    ''' </summary>
    Private _PhyExamdate As Date
    Public Property PhyExamdate() As Date
        Get
            Return _PhyExamdate
        End Get
        Set(ByVal value As Date)
            _PhyExamdate = value
        End Set
    End Property
    ''' <summary>
    ''' First of many flag-and-text pairs: the Boolean starts False and the string beside it starts
    ''' as Nothing. Setting the text does not set the flag, and clearing the flag does not clear the
    ''' text. A reader that should show the text only when the flag is True must apply that rule
    ''' itself.
    ''' </summary>
    Private _IsHeadNeck As Boolean = False
    Public Property IsHeadNeck() As Boolean
        Get
            Return _IsHeadNeck
        End Get
        Set(ByVal value As Boolean)
            _IsHeadNeck = value
        End Set
    End Property
    ''' <summary>
    ''' Text half of the IsHeadNeck pair. It keeps its value whatever IsHeadNeck holds.
    ''' </summary>
    Private _headNeckThyroid As String
    Public Property headNeckThyroid() As String
        Get
            Return _headNeckThyroid
        End Get
        Set(ByVal value As String)
            _headNeckThyroid = value
        End Set
    End Property
    ''' <summary>
    ''' Same flag-and-text pairing as IsHeadNeck, with ENT as the text. Each half is set
    ''' independently.
    ''' </summary>
    Private _IsENT As Boolean = False
    Public Property IsENT() As Boolean
        Get
            Return _IsENT
        End Get
        Set(ByVal value As Boolean)
            _IsENT = value
        End Set
    End Property
    Private _ENT As String
    Public Property ENT() As String
        Get
            Return _ENT
        End Get
        Set(ByVal value As String)
            _ENT = value
        End Set
    End Property
    ''' <summary>
    ''' Teeth pair: the flag is False by default and the text is Nothing, with no coupling between
    ''' them.
    ''' </summary>
    Private _IsTeeth As Boolean = False
    Public Property IsTeeth() As Boolean
        Get
            Return _IsTeeth
        End Get
        Set(ByVal value As Boolean)
            _IsTeeth = value
        End Set
    End Property
    Private _Teeth As String
    Public Property Teeth() As String
        Get
            Return _Teeth
        End Get
        Set(ByVal value As String)
            _Teeth = value
        End Set
    End Property
    ''' <summary>
    ''' The IsBreast flag pairs with BreastOrNipple, whose name does not match the flag's. Code that
    ''' matches pairs by stripping the "Is" prefix would miss this one.
    ''' </summary>
    Private _IsBreast As Boolean = False
    Public Property IsBreast() As Boolean
        Get
            Return _IsBreast
        End Get
        Set(ByVal value As Boolean)
            _IsBreast = value
        End Set
    End Property
    Private _BreastOrNipple As String
    Public Property BreastOrNipple() As String
        Get
            Return _BreastOrNipple
        End Get
        Set(ByVal value As String)
            _BreastOrNipple = value
        End Set
    End Property
    ''' <summary>
    ''' Respiratory pair, independent like the others. The flag can be True while the text is still
    ''' Nothing.
    ''' </summary>
    Private _IsRespiratory As Boolean = False
    Public Property IsRespiratory() As Boolean
        Get
            Return _IsRespiratory
        End Get
        Set(ByVal value As Boolean)
            _IsRespiratory = value
        End Set
    End Property
    Private _Respiratory As String
    Public Property Respiratory() As String
        Get
            Return _Respiratory
        End Get
        Set(ByVal value As String)
            _Respiratory = value
        End Set
    End Property
    ''' <summary>
    ''' Abdomen pair. ANC_GYNPERABDOMEN further down is a separate string, so writing one leaves the
    ''' other unchanged.
    ''' </summary>
    Private _IsAbdomen As Boolean = False
    Public Property IsAbdomen() As Boolean
        Get
            Return _IsAbdomen
        End Get
        Set(ByVal value As Boolean)
            _IsAbdomen = value
        End Set
    End Property
    Private _Abdomen As String
    Public Property Abdomen() As String
        Get
            Return _Abdomen
        End Get
        Set(ByVal value As String)
            _Abdomen = value
        End Set
    End Property
    ''' <summary>
    ''' Cytology pair with no coupling between the flag and the text.
    ''' </summary>
    Private _IsCytology As Boolean = False
    Public Property IsCytology() As Boolean
        Get
            Return _IsCytology
        End Get
        Set(ByVal value As Boolean)
            _IsCytology = value
        End Set
    End Property
    Private _Cytology As String
    Public Property Cytology() As String
        Get
            Return _Cytology
        End Get
        Set(ByVal value As String)
            _Cytology = value
        End Set
    End Property
    ''' <summary>
    ''' Nueorological pair. The flag and the text are kept in separate fields and never
    ''' synchronised.
    ''' </summary>
    Private _IsNueorological As Boolean = False
    Public Property IsNueorological() As Boolean
        Get
            Return _IsNueorological
        End Get
        Set(ByVal value As Boolean)
            _IsNueorological = value
        End Set
    End Property
    Private _Nueorological As String
    Public Property Nueorological() As String
        Get
            Return _Nueorological
        End Get
        Set(ByVal value As String)
            _Nueorological = value
        End Set
    End Property
    ''' <summary>
    ''' HeartVascular pair, following the same independent flag-and-text rule.
    ''' </summary>
    Private _IsHeartVascular As Boolean = False
    Public Property IsHeartVascular() As Boolean
        Get
            Return _IsHeartVascular
        End Get
        Set(ByVal value As Boolean)
            _IsHeartVascular = value
        End Set
    End Property
    Private _HeartVascular As String
    Public Property HeartVascular() As String
        Get
            Return _HeartVascular
        End Get
        Set(ByVal value As String)
            _HeartVascular = value
        End Set
    End Property
    ''' <summary>
    ''' Vulva pair. ANC_GYNVULVA below is a separate field with an empty-string default, so the two
    ''' can disagree.
    ''' </summary>
    Private _IsVulva As Boolean = False
    Public Property IsVulva() As Boolean
        Get
            Return _IsVulva
        End Get
        Set(ByVal value As Boolean)
            _IsVulva = value
        End Set
    End Property
    Private _Vulva As String
    Public Property Vulva() As String
        Get
            Return _Vulva
        End Get
        Set(ByVal value As String)
            _Vulva = value
        End Set
    End Property
    ''' <summary>
    ''' Isvagina pair with vagina as its text. ANC_GYNVAGINA below holds separate text and is not
    ''' synced with it.
    ''' </summary>
    Private _Isvagina As Boolean = False
    Public Property Isvagina() As Boolean
        Get
            Return _Isvagina
        End Get
        Set(ByVal value As Boolean)
            _Isvagina = value
        End Set
    End Property
    Private _vagina As String
    Public Property vagina() As String
        Get
            Return _vagina
        End Get
        Set(ByVal value As String)
            _vagina = value
        End Set
    End Property
    ''' <summary>
    ''' Fornices pair. ANC_GYNFORCINES is a separate string and is not updated from here.
    ''' </summary>
    Private _IsFornices As Boolean = False
    Public Property IsFornices() As Boolean
        Get
            Return _IsFornices
        End Get
        Set(ByVal value As Boolean)
            _IsFornices = value
        End Set
    End Property
    Private _Fornices As String
    Public Property Fornices() As String
        Get
            Return _Fornices
        End Get
        Set(ByVal value As String)
            _Fornices = value
        End Set
    End Property
    ''' <summary>
    ''' Uterus pair: the flag starts False, the text starts as Nothing, and each changes only when
    ''' assigned.
    ''' </summary>
    Private _IsUterus As Boolean = False
    Public Property IsUterus() As Boolean
        Get
            Return _IsUterus
        End Get
        Set(ByVal value As Boolean)
            _IsUterus = value
        End Set
    End Property
    Private _Uterus As String
    Public Property Uterus() As String
        Get
            Return _Uterus
        End Get
        Set(ByVal value As String)
            _Uterus = value
        End Set
    End Property
    ''' <summary>
    ''' Cervix pair, set independently like the other examination pairs.
    ''' </summary>
    Private _IsCervix As Boolean = False
    Public Property IsCervix() As Boolean
        Get
            Return _IsCervix
        End Get
        Set(ByVal value As Boolean)
            _IsCervix = value
        End Set
    End Property
    Private _Cervix As String
    Public Property Cervix() As String
        Get
            Return _Cervix
        End Get
        Set(ByVal value As String)
            _Cervix = value
        End Set
    End Property
    ''' <summary>
    ''' Adnexa pair, the last of the examination pairs before the ultrasound fields.
    ''' </summary>
    Private _IsAdnexa As Boolean = False
    Public Property IsAdnexa() As Boolean
        Get
            Return _IsAdnexa
        End Get
        Set(ByVal value As Boolean)
            _IsAdnexa = value
        End Set
    End Property
    Private _Adnexa As String
    Public Property Adnexa() As String
        Get
            Return _Adnexa
        End Get
        Set(ByVal value As String)
            _Adnexa = value
        End Set
    End Property
    ''' <summary>
    ''' Separate from UltraSound. The class keeps both dates, each starting at Date.MinValue, and
    ''' neither is copied into the other.
    ''' </summary>
    Private _UltraSounddate As Date
    Public Property UltraSounddate() As Date
        Get
            Return _UltraSounddate
        End Get
        Set(ByVal value As Date)
            _UltraSounddate = value
        End Set
    End Property
    ''' <summary>
    ''' Int32 starting at 0. The class holds this number and the text in USAgeDuration side by side
    ''' without converting between them. Setting this to 12 leaves USAgeDuration at Nothing, so a
    ''' writer that fills one must fill the other if readers use both.
    ''' </summary>
    Private _USgestAge As Int32
    Public Property USgestAge() As Int32
        Get
            Return _USgestAge
        End Get
        Set(ByVal value As Int32)
            _USgestAge = value
        End Set
    End Property
    ''' <summary>
    ''' Text form held apart from USgestAge. Nothing parses it back into the number.
    ''' </summary>
    Private _USAgeDuration As String
    Public Property USAgeDuration() As String
        Get
            Return _USAgeDuration
        End Get
        Set(ByVal value As String)
            _USAgeDuration = value
        End Set
    End Property
    ''' <summary>
    ''' String counterpart of USGestAgedays. As with USgestAge and USAgeDuration, no conversion runs
    ''' in either direction.
    ''' </summary>
    Private _USAgedurationDays As String
    Public Property USAgedurationDays() As String
        Get
            Return _USAgedurationDays
        End Get
        Set(ByVal value As String)
            _USAgedurationDays = value
        End Set
    End Property
    ''' <summary>
    ''' Int32, 0 by default, with no limits. Any value is stored as given, with no normalisation
    ''' against USgestAge.
    ''' </summary>
    Private _USGestAgedays As Int32
    Public Property USGestAgedays() As Int32
        Get
            Return _USGestAgedays
        End Get
        Set(ByVal value As Int32)
            _USGestAgedays = value
        End Set
    End Property
    ''' <summary>
    ''' This and the ultrasound measurement and finding fields through USComments are all Strings
    ''' with no default. They read Nothing until set and keep whatever text was entered, units and
    ''' decimal separators included.
    ''' </summary>
    Private _USAmnofluid As String
    Public Property USAmnofluid() As String
        Get
            Return _USAmnofluid
        End Get
        Set(ByVal value As String)
            _USAmnofluid = value
        End Set
    End Property
    Private _USPresentations As String
    Public Property USPresentations() As String
        Get
            Return _USPresentations
        End Get
        Set(ByVal value As String)
            _USPresentations = value
        End Set
    End Property
    Private _USmaturity As String
    Public Property USmaturity() As String
        Get
            Return _USmaturity
        End Get
        Set(ByVal value As String)
            _USmaturity = value
        End Set
    End Property
    Private _USPlacenta As String
    Public Property USPlacenta() As String
        Get
            Return _USPlacenta
        End Get
        Set(ByVal value As String)
            _USPlacenta = value
        End Set
    End Property
    ''' <summary>
    ''' Stored as text, not as a number, so comparing or sorting these values as strings is ordinal:
    ''' "10" sorts before "9". Callers that need numeric checks must parse the value and handle
    ''' blank or malformed entries.
    ''' </summary>
    Private _USBPD As String
    Public Property USBPD() As String
        Get
            Return _USBPD
        End Get
        Set(ByVal value As String)
            _USBPD = value
        End Set
    End Property
    Private _USFL As String
    Public Property USFL() As String
        Get
            Return _USFL
        End Get
        Set(ByVal value As String)
            _USFL = value
        End Set
    End Property
    ''' <summary>
    ''' Text that is not computed from USBPD, USFL, USAC or USHC. It holds only what a caller
    ''' writes.
    ''' </summary>
    Private _USEFW As String
    Public Property USEFW() As String
        Get
            Return _USEFW
        End Get
        Set(ByVal value As String)
            _USEFW = value
        End Set
    End Property
    Private _USAC As String
    Public Property USAC() As String
        Get
            Return _USAC
        End Get
        Set(ByVal value As String)
            _USAC = value
        End Set
    End Property
    Private _USCRL As String
    Public Property USCRL() As String
        Get
            Return _USCRL
        End Get
        Set(ByVal value As String)
            _USCRL = value
        End Set
    End Property
    Private _USPL As String
    Public Property USPL() As String
        Get
            Return _USPL
        End Get
        Set(ByVal value As String)
            _USPL = value
        End Set
    End Property
    Private _USGS As String
    Public Property USGS() As String
        Get
            Return _USGS
        End Get
        Set(ByVal value As String)
            _USGS = value
        End Set
    End Property
    Private _USYS As String
    Public Property USYS() As String
        Get
            Return _USYS
        End Get
        Set(ByVal value As String)
            _USYS = value
        End Set
    End Property
    Private _USNT As String
    Public Property USNT() As String
        Get
            Return _USNT
        End Get
        Set(ByVal value As String)
            _USNT = value
        End Set
    End Property
    Private _USHC As String
    Public Property USHC() As String
        Get
            Return _USHC
        End Get
        Set(ByVal value As String)
            _USHC = value
        End Set
    End Property
    Private _USAFI As String
    Public Property USAFI() As String
        Get
            Return _USAFI
        End Get
        Set(ByVal value As String)
            _USAFI = value
        End Set
    End Property
    Private _USFH As String
    Public Property USFH() As String
        Get
            Return _USFH
        End Get
        Set(ByVal value As String)
            _USFH = value
        End Set
    End Property
    Private _USDOPPLER As String
    Public Property USDOPPLER() As String
        Get
            Return _USDOPPLER
        End Get
        Set(ByVal value As String)
            _USDOPPLER = value
        End Set
    End Property
    ''' <summary>
    ''' Free text. Nothing in the class divides any two measurements to fill it.
    ''' </summary>
    Private _USRATIO As String
    Public Property USRATIO() As String
        Get
            Return _USRATIO
        End Get
        Set(ByVal value As String)
            _USRATIO = value
        End Set
    End Property
    Private _USECTOPIC As String
    Public Property USECTOPIC() As String
        Get
            Return _USECTOPIC
        End Get
        Set(ByVal value As String)
            _USECTOPIC = value
        End Set
    End Property
    ''' <summary>
    ''' Free text with no fixed set of values enforced.
    ''' </summary>
    Private _USGenderDesc As String
    Public Property USGenderDesc() As String
        Get
            Return _USGenderDesc
        End Get
        Set(ByVal value As String)
            _USGenderDesc = value
        End Set
    End Property
    Private _USComments As String
    Public Property USComments() As String
        Get
            Return _USComments
        End Get
        Set(ByVal value As String)
            _USComments = value
        End Set
    End Property
    ''' <summary>
    ''' Free text, Nothing until set. The separate PelvicAssessdate is not updated when this
    ''' changes.
    ''' </summary>
    Private _DeliveryAssesss As String
    Public Property DeliveryAssesss() As String
        Get
            Return _DeliveryAssesss
        End Get
        Set(ByVal value As String)
            _DeliveryAssesss = value
        End Set
    End Property
    ''' <summary>
    ''' Starts at Date.MinValue and is independent of PhyExamdate.
    ''' </summary>
    Private _PelvicAssessdate As Date
    Public Property PelvicAssessdate() As Date
        Get
            Return _PelvicAssessdate
        End Get
        Set(ByVal value As Date)
            _PelvicAssessdate = value
        End Set
    End Property
    ''' <summary>
    ''' Free text with no length check in this class, Nothing until assigned.
    ''' </summary>
    Private _AntenatalNotes As String
    Public Property AntenatalNotes() As String
        Get
            Return _AntenatalNotes
        End Get
        Set(ByVal value As String)
            _AntenatalNotes = value
        End Set
    End Property
    ''' <summary>
    ''' Plain string, Nothing until assigned. ANC_COUNSELING further down is a separate field.
    ''' </summary>
    Private _GeneticCounselling As String
    Public Property GeneticCounselling() As String
        Get
            Return _GeneticCounselling
        End Get
        Set(ByVal value As String)
            _GeneticCounselling = value
        End Set
    End Property
    ''' <summary>
    ''' Lifestyle flag-and-text pairs begin here and follow the same rule as the examination pairs:
    ''' each Boolean starts False, each string starts as Nothing, and neither updates the other.
    ''' </summary>
    Private _IsSmoking As Boolean = False
    Public Property IsSmoking() As Boolean
        Get
            Return _IsSmoking
        End Get
        Set(ByVal value As Boolean)
            _IsSmoking = value
        End Set
    End Property
    Private _Smoking As String
    Public Property Smoking() As String
        Get
            Return _Smoking
        End Get
        Set(ByVal value As String)
            _Smoking = value
        End Set
    End Property
    ''' <summary>
    ''' Alcohol pair. Setting Alcohol to text leaves IsAlcohol at False unless a caller sets it as
    ''' well.
    ''' </summary>
    Private _IsAlcohol As Boolean = False
    Public Property IsAlcohol() As Boolean
        Get
            Return _IsAlcohol
        End Get
        Set(ByVal value As Boolean)
            _IsAlcohol = value
        End Set
    End Property
    Private _Alcohol As String
    Public Property Alcohol() As String
        Get
            Return _Alcohol
        End Get
        Set(ByVal value As String)
            _Alcohol = value
        End Set
    End Property
    ''' <summary>
    ''' DrugUse pair, independent halves as above.
    ''' </summary>
    Private _IsDrugUse As Boolean = False
    Public Property IsDrugUse() As Boolean
        Get
            Return _IsDrugUse
        End Get
        Set(ByVal value As Boolean)
            _IsDrugUse = value
        End Set
    End Property
    Private _DrugUse As String
    Public Property DrugUse() As String
        Get
            Return _DrugUse
        End Get
        Set(ByVal value As String)
            _DrugUse = value
        End Set
    End Property
    ''' <summary>
    ''' WorkPlan pair. The flag and the text are stored and returned exactly as assigned.
    ''' </summary>
    Private _IsWorkPlan As Boolean = False
    Public Property IsWorkPlan() As Boolean
        Get
            Return _IsWorkPlan
        End Get
        Set(ByVal value As Boolean)
            _IsWorkPlan = value
        End Set
    End Property
    Private _WorkPlan As String
    Public Property WorkPlan() As String
        Get
            Return _WorkPlan
        End Get
        Set(ByVal value As String)
            _WorkPlan = value
        End Set
    End Property
    ''' <summary>
    ''' Excercise pair, same independent flag-and-text storage.
    ''' </summary>
    Private _IsExcercise As Boolean = False
    Public Property IsExcercise() As Boolean
        Get
            Return _IsExcercise
        End Get
        Set(ByVal value As Boolean)
            _IsExcercise = value
        End Set
    End Property
    Private _Excercise As String
    Public Property Excercise() As String
        Get
            Return _Excercise
        End Get
        Set(ByVal value As String)
            _Excercise = value
        End Set
    End Property
    Private _IsCoitus As Boolean = False
    Public Property IsCoitus() As Boolean
        Get
            Return _IsCoitus
        End Get
        Set(ByVal value As Boolean)
            _IsCoitus = value
        End Set
    End Property
    Private _Coitus As String
    Public Property Coitus() As String
        Get
            Return _Coitus
        End Get
        Set(ByVal value As String)
            _Coitus = value
        End Set
    End Property
    ''' <summary>
    ''' Rest pair. Clearing IsRest does not reset Rest to Nothing.
    ''' </summary>
    Private _IsRest As Boolean = False
    Public Property IsRest() As Boolean
        Get
            Return _IsRest
        End Get
        Set(ByVal value As Boolean)
            _IsRest = value
        End Set
    End Property
    Private _Rest As String
    Public Property Rest() As String
        Get
            Return _Rest
        End Get
        Set(ByVal value As String)
            _Rest = value
        End Set
    End Property
    Private _IsTravel As Boolean = False
    Public Property IsTravel() As Boolean
        Get
            Return _IsTravel
        End Get
        Set(ByVal value As Boolean)
            _IsTravel = value
        End Set
    End Property
    Private _Travel As String
    Public Property Travel() As String
        Get
            Return _Travel
        End Get
        Set(ByVal value As String)
            _Travel = value
        End Set
    End Property
    ''' <summary>
    ''' Premature pair, not linked to any of the Int32 totals above.
    ''' </summary>
    Private _IsPremature As Boolean = False
    Public Property IsPremature() As Boolean
        Get
            Return _IsPremature
        End Get
        Set(ByVal value As Boolean)
            _IsPremature = value
        End Set
    End Property
    Private _Premature As String
    Public Property Premature() As String
        Get
            Return _Premature
        End Get
        Set(ByVal value As String)
            _Premature = value
        End Set
    End Property
    ''' <summary>
    ''' PregComplication pair, kept apart from HistoryOthers and the other text fields.
    ''' </summary>
    Private _IsPregComplication As Boolean = False
    Public Property IsPregComplication() As Boolean
        Get
            Return _IsPregComplication
        End Get
        Set(ByVal value As Boolean)
            _IsPregComplication = value
        End Set
    End Property
    Private _PregComplication As String
    Public Property PregComplication() As String
        Get
            Return _PregComplication
        End Get
        Set(ByVal value As String)
            _PregComplication = value
        End Set
    End Property
    ''' <summary>
    ''' Prenatalcourse pair. It is separate from lstAntenatalcourse, and adding list items does not
    ''' touch this flag or text.
    ''' </summary>
    Private _IsPrenatalcourse As Boolean = False
    Public Property IsPrenatalcourse() As Boolean
        Get
            Return _IsPrenatalcourse
        End Get
        Set(ByVal value As Boolean)
            _IsPrenatalcourse = value
        End Set
    End Property
    Private _Prenatalcourse As String
    Public Property Prenatalcourse() As String
        Get
            Return _Prenatalcourse
        End Get
        Set(ByVal value As String)
            _Prenatalcourse = value
        End Set
    End Property
    Private _IsDentalCare As Boolean = False
    Public Property IsDentalCare() As Boolean
        Get
            Return _IsDentalCare
        End Get
        Set(ByVal value As Boolean)
            _IsDentalCare = value
        End Set
    End Property
    Private _DentalCare As String
    Public Property DentalCare() As String
        Get
            Return _DentalCare
        End Get
        Set(ByVal value As String)
            _DentalCare = value
        End Set
    End Property
    ''' <summary>
    ''' RiskIVD pair with independent flag and text.
    ''' </summary>
    Private _IsRiskIVD As Boolean = False
    Public Property IsRiskIVD() As Boolean
        Get
            Return _IsRiskIVD
        End Get
        Set(ByVal value As Boolean)
            _IsRiskIVD = value
        End Set
    End Property
    Private _RiskIVD As String
    Public Property RiskIVD() As String
        Get
            Return _RiskIVD
        End Get
        Set(ByVal value As String)
            _RiskIVD = value
        End Set
    End Property
    ''' <summary>
    ''' Breastfeeding pair. BreastCare further down is a different pair, and IsBreast with
    ''' BreastOrNipple is a third, so the three are read and written separately.
    ''' </summary>
    Private _IsBreastfeeding As Boolean = False
    Public Property IsBreastfeeding() As Boolean
        Get
            Return _IsBreastfeeding
        End Get
        Set(ByVal value As Boolean)
            _IsBreastfeeding = value
        End Set
    End Property
    Private _Breastfeeding As String
    Public Property Breastfeeding() As String
        Get
            Return _Breastfeeding
        End Get
        Set(ByVal value As String)
            _Breastfeeding = value
        End Set
    End Property
    ''' <summary>
    ''' Nutrition pair. It is separate from the Diet pair below and from the ANC_ diet strings.
    ''' </summary>
    Private _IsNutrition As Boolean = False
    Public Property IsNutrition() As Boolean
        Get
            Return _IsNutrition
        End Get
        Set(ByVal value As Boolean)
            _IsNutrition = value
        End Set
    End Property
    Private _Nutrition As String
    Public Property Nutrition() As String
        Get
            Return _Nutrition
        End Get
        Set(ByVal value As String)
            _Nutrition = value
        End Set
    End Property
    ''' <summary>
    ''' Diet pair. No diet string further down is filled from it.
    ''' </summary>
    Private _IsDiet As Boolean = False
    Public Property IsDiet() As Boolean
        Get
            Return _IsDiet
        End Get
        Set(ByVal value As Boolean)
            _IsDiet = value
        End Set
    End Property
    Private _Diet As String
    Public Property Diet() As String
        Get
            Return _Diet
        End Get
        Set(ByVal value As String)
            _Diet = value
        End Set
    End Property
    Private _IsBreastCare As Boolean = False
    Public Property IsBreastCare() As Boolean
        Get
            Return _IsBreastCare
        End Get
        Set(ByVal value As Boolean)
            _IsBreastCare = value
        End Set
    End Property
    Private _BreastCare As String
    Public Property BreastCare() As String
        Get
            Return _BreastCare
        End Get
        Set(ByVal value As String)
            _BreastCare = value
        End Set
    End Property
    ''' <summary>
    ''' FMCounts pair, with its text kept as free text rather than a number.
    ''' </summary>
    Private _IsFMCounts As Boolean = False
    Public Property IsFMCounts() As Boolean
        Get
            Return _IsFMCounts
        End Get
        Set(ByVal value As Boolean)
            _IsFMCounts = value
        End Set
    End Property
    Private _FMCounts As String
    Public Property FMCounts() As String
        Get
            Return _FMCounts
        End Get
        Set(ByVal value As String)
            _FMCounts = value
        End Set
    End Property
    Private _IsPainrelief As Boolean = False
    Public Property IsPainrelief() As Boolean
        Get
            Return _IsPainrelief
        End Get
        Set(ByVal value As Boolean)
            _IsPainrelief = value
        End Set
    End Property
    Private _Painrelief As String
    Public Property Painrelief() As String
        Get
            Return _Painrelief
        End Get
        Set(ByVal value As String)
            _Painrelief = value
        End Set
    End Property
    ''' <summary>
    ''' DeliveryType pair. It is independent of DeliveryAssesss above, and setting one leaves the
    ''' other as it was.
    ''' </summary>
    Private _IsDeliveryType As Boolean = False
    Public Property IsDeliveryType() As Boolean
        Get
            Return _IsDeliveryType
        End Get
        Set(ByVal value As Boolean)
            _IsDeliveryType = value
        End Set
    End Property
    Private _DeliveryType As String
    Public Property DeliveryType() As String
        Get
            Return _DeliveryType
        End Get
        Set(ByVal value As String)
            _DeliveryType = value
        End Set
    End Property
    ''' <summary>
    ''' IslabourSupport pair, same independent storage.
    ''' </summary>
    Private _IslabourSupport As Boolean = False
    Public Property IslabourSupport() As Boolean
        Get
            Return _IslabourSupport
        End Get
        Set(ByVal value As Boolean)
            _IslabourSupport = value
        End Set
    End Property
    Private _labourSupport As String
    Public Property labourSupport() As String
        Get
            Return _labourSupport
        End Get
        Set(ByVal value As String)
            _labourSupport = value
        End Set
    End Property
    Private _IsEarlyDischarge As Boolean = False
    Public Property IsEarlyDischarge() As Boolean
        Get
            Return _IsEarlyDischarge
        End Get
        Set(ByVal value As Boolean)
            _IsEarlyDischarge = value
        End Set
    End Property
    Private _EarlyDischarge As String
    Public Property EarlyDischarge() As String
        Get
            Return _EarlyDischarge
        End Get
        Set(ByVal value As String)
            _EarlyDischarge = value
        End Set
    End Property
    ''' <summary>
    ''' Circumcision pair. The flag is False and the text Nothing until assigned.
    ''' </summary>
    Private _IsCircumcision As Boolean = False
    Public Property IsCircumcision() As Boolean
        Get
            Return _IsCircumcision
        End Get
        Set(ByVal value As Boolean)
            _IsCircumcision = value
        End Set
    End Property
    Private _Circumcision As String
    Public Property Circumcision() As String
        Get
            Return _Circumcision
        End Get
        Set(ByVal value As String)
            _Circumcision = value
        End Set
    End Property
    Private _IsRoomIn As Boolean = False
    Public Property IsRoomIn() As Boolean
        Get
            Return _IsRoomIn
        End Get
        Set(ByVal value As Boolean)
            _IsRoomIn = value
        End Set
    End Property
    Private _RoomIn As String
    Public Property RoomIn() As String
        Get
            Return _RoomIn
        End Get
        Set(ByVal value As String)
            _RoomIn = value
        End Set
    End Property
    ''' <summary>
    ''' Last flag-and-text pair. As with the others, readers must check IsDisccusionOthers
    ''' themselves before using DisccusionOthers.
    ''' </summary>
    Private _IsDisccusionOthers As Boolean = False
    Public Property IsDisccusionOthers() As Boolean
        Get
            Return _IsDisccusionOthers
        End Get
        Set(ByVal value As Boolean)
            _IsDisccusionOthers = value
        End Set
    End Property
    Private _DisccusionOthers As String
    Public Property DisccusionOthers() As String
        Get
            Return _DisccusionOthers
        End Get
        Set(ByVal value As String)
            _DisccusionOthers = value
        End Set
    End Property

    ''' <summary>
    ''' First of the strings initialised to an empty string rather than Nothing, so a new instance
    ''' can be trimmed, measured or concatenated without a null check. The setter still accepts
    ''' Nothing, and that guarantee holds only until a caller assigns Nothing.
    ''' </summary>
    Private _MedicalHistory As String = ""
    Public Property MedicalHistory() As String
        Get
            Return _MedicalHistory
        End Get
        Set(ByVal value As String)
            _MedicalHistory = value
        End Set
    End Property

    ''' <summary>
    ''' Empty string by default, unlike HusName above, which starts as Nothing.
    ''' </summary>
    Private _sPatOccupation As String = ""
    Public Property sPatOccupation() As String
        Get
            Return _sPatOccupation
        End Get
        Set(ByVal value As String)
            _sPatOccupation = value
        End Set
    End Property

    Private _sHusOccupation As String = ""
    Public Property sHusOccupation() As String
        Get
            Return _sHusOccupation
        End Get
        Set(ByVal value As String)
            _sHusOccupation = value
        End Set
    End Property

    ''' <summary>
    ''' Free text with no allowed values enforced. BG_CODE below is a separate string and is not
    ''' synced with it.
    ''' </summary>
    Private _sHusBloodGroup As String = ""
    Public Property sHusBloodGroup() As String
        Get
            Return _sHusBloodGroup
        End Get
        Set(ByVal value As String)
            _sHusBloodGroup = value
        End Set
    End Property

    ''' <summary>
    ''' Empty by default. ANC_GYNDIAGNOSIS is a separate field that this one never feeds.
    ''' </summary>
    Private _sOtherDiagnosis As String = ""
    Public Property sOtherDiagnosis() As String
        Get
            Return _sOtherDiagnosis
        End Get
        Set(ByVal value As String)
            _sOtherDiagnosis = value
        End Set
    End Property

    ''' <summary>
    ''' This and the ANC_ history strings through ANC_REVIEW all start empty and keep free text.
    ''' None of them is parsed or cross-checked against the flag-and-text pairs above.
    ''' </summary>
    Private _ANC_MENSTRUALHIST As String = ""
    Public Property ANC_MENSTRUALHIST() As String
        Get
            Return _ANC_MENSTRUALHIST
        End Get
        Set(ByVal value As String)
            _ANC_MENSTRUALHIST = value
        End Set
    End Property

    Private _ANC_MARITALHIST As String = ""
    Public Property ANC_MARITALHIST() As String
        Get
            Return _ANC_MARITALHIST
        End Get
        Set(ByVal value As String)
            _ANC_MARITALHIST = value
        End Set
    End Property

    Private _ANC_INFERTTREATMENT As String = ""
    Public Property ANC_INFERTTREATMENT() As String
        Get
            Return _ANC_INFERTTREATMENT
        End Get
        Set(ByVal value As String)
            _ANC_INFERTTREATMENT = value
        End Set
    End Property

    Private _ANC_PASTSURGICAL As String = ""
    Public Property ANC_PASTSURGICAL() As String
        Get
            Return _ANC_PASTSURGICAL
        End Get
        Set(ByVal value As String)
            _ANC_PASTSURGICAL = value
        End Set
    End Property

    Private _ANC_FAMILYHIST As String = ""
    Public Property ANC_FAMILYHIST() As String
        Get
            Return _ANC_FAMILYHIST
        End Get
        Set(ByVal value As String)
            _ANC_FAMILYHIST = value
        End Set
    End Property

    Private _ANC_CONGENITAL As String = ""
    Public Property ANC_CONGENITAL() As String
        Get
            Return _ANC_CONGENITAL
        End Get
        Set(ByVal value As String)
            _ANC_CONGENITAL = value
        End Set
    End Property

    Private _ANC_ALLERGIES As String = ""
    Public Property ANC_ALLERGIES() As String
        Get
            Return _ANC_ALLERGIES
        End Get
        Set(ByVal value As String)
            _ANC_ALLERGIES = value
        End Set
    End Property

    ''' <summary>
    ''' String starting empty, with no lookup or validation against any list of codes.
    ''' </summary>
    Private _BG_CODE As String = ""
    Public Property BG_CODE() As String
        Get
            Return _BG_CODE
        End Get
        Set(ByVal value As String)
            _BG_CODE = value
        End Set
    End Property

    ''' <summary>
    ''' Free text that starts empty and is independent of ANC_FOLLOWUP and ANC_GYNFOLLOWUP.
    ''' </summary>
    Private _ANC_REVIEW As String = ""
    Public Property ANC_REVIEW() As String
        Get
            Return _ANC_REVIEW
        End Get
        Set(ByVal value As String)
            _ANC_REVIEW = value
        End Set
    End Property

    ''' <summary>
    ''' The five dates from here have no initializer, so they start at Date.MinValue even though the
    ''' strings around them start empty. A reader must test for Date.MinValue to treat one as unset.
    ''' </summary>
    Private _AND_TD1 As Date
    Public Property AND_TD1() As Date
        Get
            Return _AND_TD1
        End Get
        Set(ByVal value As Date)
            _AND_TD1 = value
        End Set
    End Property

    ''' <summary>
    ''' No ordering rule is kept. AND_TD2 may be set earlier than AND_TD1, or set while AND_TD1 is
    ''' still Date.MinValue.
    ''' </summary>
    Private _AND_TD2 As Date
    Public Property AND_TD2() As Date
        Get
            Return _AND_TD2
        End Get
        Set(ByVal value As Date)
            _AND_TD2 = value
        End Set
    End Property

    ''' <summary>
    ''' Independent Date with no link to AND_TD1 or AND_TD2.
    ''' </summary>
    Private _AND_TDAP As Date
    Public Property AND_TDAP() As Date
        Get
            Return _AND_TDAP
        End Get
        Set(ByVal value As Date)
            _AND_TDAP = value
        End Set
    End Property

    ''' <summary>
    ''' Date starting at Date.MinValue. It stays unchanged unless assigned.
    ''' </summary>
    Private _AND_ANTID As Date
    Public Property AND_ANTID() As Date
        Get
            Return _AND_ANTID
        End Get
        Set(ByVal value As Date)
            _AND_ANTID = value
        End Set
    End Property

    ''' <summary>
    ''' Last of the five dates, also starting at Date.MinValue.
    ''' </summary>
    Private _AND_INFLUVAC As Date
    Public Property AND_INFLUVAC() As Date
        Get
            Return _AND_INFLUVAC
        End Get
        Set(ByVal value As Date)
            _AND_INFLUVAC = value
        End Set
    End Property

    ''' <summary>
    ''' Six fixed slots, ANC_USG1 through ANC_USG6, each starting empty, rather than a list. A
    ''' seventh entry would need a new property, and code that loops over them must name each one.
    ''' </summary>
    Private _ANC_USG1 As String = ""
    Public Property ANC_USG1() As String
        Get
            Return _ANC_USG1
        End Get
        Set(ByVal value As String)
            _ANC_USG1 = value
        End Set
    End Property

    Private _ANC_USG2 As String = ""
    Public Property ANC_USG2() As String
        Get
            Return _ANC_USG2
        End Get
        Set(ByVal value As String)
            _ANC_USG2 = value
        End Set
    End Property

    Private _ANC_USG3 As String = ""
    Public Property ANC_USG3() As String
        Get
            Return _ANC_USG3
        End Get
        Set(ByVal value As String)
            _ANC_USG3 = value
        End Set
    End Property

    Private _ANC_USG4 As String = ""
    Public Property ANC_USG4() As String
        Get
            Return _ANC_USG4
        End Get
        Set(ByVal value As String)
            _ANC_USG4 = value
        End Set
    End Property

    Private _ANC_USG5 As String = ""
    Public Property ANC_USG5() As String
        Get
            Return _ANC_USG5
        End Get
        Set(ByVal value As String)
            _ANC_USG5 = value
        End Set
    End Property

    Private _ANC_USG6 As String = ""
    Public Property ANC_USG6() As String
        Get
            Return _ANC_USG6
        End Get
        Set(ByVal value As String)
            _ANC_USG6 = value
        End Set
    End Property

    ''' <summary>
    ''' Each diet from here is its own string starting empty. Nothing keeps them mutually exclusive,
    ''' so several can hold text at once and a reader must decide how to combine them.
    ''' </summary>
    Private _ANC_THERAPEUTICDIET As String = ""
    Public Property ANC_THERAPEUTICDIET() As String
        Get
            Return _ANC_THERAPEUTICDIET
        End Get
        Set(ByVal value As String)
            _ANC_THERAPEUTICDIET = value
        End Set
    End Property

    Private _ANC_POSTNATALDIET As String = ""
    Public Property ANC_POSTNATALDIET() As String
        Get
            Return _ANC_POSTNATALDIET
        End Get
        Set(ByVal value As String)
            _ANC_POSTNATALDIET = value
        End Set
    End Property

    Private _ANC_LOWSODIUM As String = ""
    Public Property ANC_LOWSODIUM() As String
        Get
            Return _ANC_LOWSODIUM
        End Get
        Set(ByVal value As String)
            _ANC_LOWSODIUM = value
        End Set
    End Property

    Private _ANC_LOWCHOLESTROL As String = ""
    Public Property ANC_LOWCHOLESTROL() As String
        Get
            Return _ANC_LOWCHOLESTROL
        End Get
        Set(ByVal value As String)
            _ANC_LOWCHOLESTROL = value
        End Set
    End Property

    Private _ANC_PCOSDIET As String = ""
    Public Property ANC_PCOSDIET() As String
        Get
            Return _ANC_PCOSDIET
        End Get
        Set(ByVal value As String)
            _ANC_PCOSDIET = value
        End Set
    End Property

    ''' <summary>
    ''' Separate from ANC_GYNFOLLOWUP further down. Writing one does not fill the other.
    ''' </summary>
    Private _ANC_FOLLOWUP As String = ""
    Public Property ANC_FOLLOWUP() As String
        Get
            Return _ANC_FOLLOWUP
        End Get
        Set(ByVal value As String)
            _ANC_FOLLOWUP = value
        End Set
    End Property

    ''' <summary>
    ''' Free text starting empty, kept apart from the ANC_USG slots.
    ''' </summary>
    Private _ACC_NIPT As String = ""
    Public Property ACC_NIPT() As String
        Get
            Return _ACC_NIPT
        End Get
        Set(ByVal value As String)
            _ACC_NIPT = value
        End Set
    End Property

    Private _ANC_DIABETICDIET As String = ""
    Public Property ANC_DIABETICDIET() As String
        Get
            Return _ANC_DIABETICDIET
        End Get
        Set(ByVal value As String)
            _ANC_DIABETICDIET = value
        End Set
    End Property

    Private _ANC_ANTENATALDIET As String = ""
    Public Property ANC_ANTENATALDIET() As String
        Get
            Return _ANC_ANTENATALDIET
        End Get
        Set(ByVal value As String)
            _ANC_ANTENATALDIET = value
        End Set
    End Property

    Private _ANC_IRONRICHDIET As String = ""
    Public Property ANC_IRONRICHDIET() As String
        Get
            Return _ANC_IRONRICHDIET
        End Get
        Set(ByVal value As String)
            _ANC_IRONRICHDIET = value
        End Set
    End Property

    ''' <summary>
    ''' Independent of GeneticCounselling above. Both can hold different text at the same time.
    ''' </summary>
    Private _ANC_COUNSELING As String = ""
    Public Property ANC_COUNSELING() As String
        Get
            Return _ANC_COUNSELING
        End Get
        Set(ByVal value As String)
            _ANC_COUNSELING = value
        End Set
    End Property

    Private _ANC_HIGHPROTEIN As String = ""
    Public Property ANC_HIGHPROTEIN() As String
        Get
            Return _ANC_HIGHPROTEIN
        End Get
        Set(ByVal value As String)
            _ANC_HIGHPROTEIN = value
        End Set
    End Property

    ''' <summary>
    ''' Stored apart from ANC_GYNNormalDiet below, with no sync between the two.
    ''' </summary>
    Private _ANC_NORMALDIET As String = ""
    Public Property ANC_NORMALDIET() As String
        Get
            Return _ANC_NORMALDIET
        End Get
        Set(ByVal value As String)
            _ANC_NORMALDIET = value
        End Set
    End Property

    ''' <summary>
    ''' Third child list, created empty with the instance and returned by reference like
    ''' lstPrevPreg, so edits through the getter change this DTO. The setter accepts Nothing, so
    ''' callers must check for it before enumerating.
    ''' </summary>
    Private _ObsterticsRemarksList As New List(Of ObstetricsRemarks)
    Public Property ObsterticsRemarksList() As List(Of ObstetricsRemarks)
        Get
            Return _ObsterticsRemarksList
        End Get
        Set(ByVal value As List(Of ObstetricsRemarks))
            _ObsterticsRemarksList = value
        End Set
    End Property

    ''' <summary>
    ''' The ANC_GYN strings from here start empty and are stored apart from the earlier
    ''' flag-and-text examination pairs. Writing ANC_GYNBREAST does not change BreastOrNipple or
    ''' IsBreast.
    ''' </summary>
    Private _ANC_GYNBREAST As String = ""
    Public Property ANC_GYNBREAST() As String
        Get
            Return _ANC_GYNBREAST
        End Get
        Set(ByVal value As String)
            _ANC_GYNBREAST = value
        End Set
    End Property
    Private _ANC_GYNPERABDOMEN As String = ""
    Public Property ANC_GYNPERABDOMEN() As String
        Get
            Return _ANC_GYNPERABDOMEN
        End Get
        Set(ByVal value As String)
            _ANC_GYNPERABDOMEN = value
        End Set
    End Property
    ''' <summary>
    ''' Free text starting empty with no paired flag.
    ''' </summary>
    Private _ANC_GYNSUI As String = ""
    Public Property ANC_GYNSUI() As String
        Get
            Return _ANC_GYNSUI
        End Get
        Set(ByVal value As String)
            _ANC_GYNSUI = value
        End Set
    End Property
    Private _ANC_GYNVULVA As String = ""
    Public Property ANC_GYNVULVA() As String
        Get
            Return _ANC_GYNVULVA
        End Get
        Set(ByVal value As String)
            _ANC_GYNVULVA = value
        End Set
    End Property

    Private _ANC_GYNVAGINA As String = ""
    Public Property ANC_GYNVAGINA() As String
        Get
            Return _ANC_GYNVAGINA
        End Get
        Set(ByVal value As String)
            _ANC_GYNVAGINA = value
        End Set
    End Property
    ''' <summary>
    ''' Independent string that starts empty. No other property reads or writes it.
    ''' </summary>
    Private _ANC_GYNSPECULAUM As String = ""
    Public Property ANC_GYNSPECULAUM() As String
        Get
            Return _ANC_GYNSPECULAUM
        End Get
        Set(ByVal value As String)
            _ANC_GYNSPECULAUM = value
        End Set
    End Property

    ''' <summary>
    ''' Separate from ANC_GYNVAGINA and from the vagina pair. Each of the three keeps its own text.
    ''' </summary>
    Private _ANC_GYNVIGINALEXAM As String = ""
    Public Property ANC_GYNVIGINALEXAM() As String
        Get
            Return _ANC_GYNVIGINALEXAM
        End Get
        Set(ByVal value As String)
            _ANC_GYNVIGINALEXAM = value
        End Set
    End Property
    Private _ANC_GYNFORCINES As String = ""
    Public Property ANC_GYNFORCINES() As String
        Get
            Return _ANC_GYNFORCINES
        End Get
        Set(ByVal value As String)
            _ANC_GYNFORCINES = value
        End Set
    End Property
    ''' <summary>
    ''' Separate from sOtherDiagnosis. Both start empty and neither feeds the other.
    ''' </summary>
    Private _ANC_GYNDIAGNOSIS As String = ""
    Public Property ANC_GYNDIAGNOSIS() As String
        Get
            Return _ANC_GYNDIAGNOSIS
        End Get
        Set(ByVal value As String)
            _ANC_GYNDIAGNOSIS = value
        End Set
    End Property
    Private _ANC_GYNSPCOMMENTS As String = ""
    Public Property ANC_GYNSPCOMMENTS() As String
        Get
            Return _ANC_GYNSPCOMMENTS
        End Get
        Set(ByVal value As String)
            _ANC_GYNSPCOMMENTS = value
        End Set
    End Property
    ''' <summary>
    ''' Free text starting empty, kept apart from ANC_COUNSELING.
    ''' </summary>
    Private _ANC_GYNADVICE As String = ""
    Public Property ANC_GYNADVICE() As String
        Get
            Return _ANC_GYNADVICE
        End Get
        Set(ByVal value As String)
            _ANC_GYNADVICE = value
        End Set
    End Property

    ''' <summary>
    ''' Independent of ANC_FOLLOWUP, so the two can hold different text.
    ''' </summary>
    Private _ANC_GYNFOLLOWUP As String = ""
    Public Property ANC_GYNFOLLOWUP() As String
        Get
            Return _ANC_GYNFOLLOWUP
        End Get
        Set(ByVal value As String)
            _ANC_GYNFOLLOWUP = value
        End Set
    End Property
    ''' <summary>
    ''' The weight-category strings from here to ANC_GYNMorbidObese each start empty. The class does
    ''' not keep exactly one of them filled, so more than one may hold text.
    ''' </summary>
    Private _ANC_GYNWELLBUILT As String = ""
    Public Property ANC_GYNWELLBUILT() As String
        Get
            Return _ANC_GYNWELLBUILT
        End Get
        Set(ByVal value As String)
            _ANC_GYNWELLBUILT = value
        End Set
    End Property
    Private _ANC_GYNUnderWeight As String = ""
    Public Property ANC_GYNUnderWeight() As String
        Get
            Return _ANC_GYNUnderWeight
        End Get
        Set(ByVal value As String)
            _ANC_GYNUnderWeight = value
        End Set
    End Property
    Private _ANC_GYNOverWeight As String = ""
    Public Property ANC_GYNOverWeight() As String
        Get
            Return _ANC_GYNOverWeight
        End Get
        Set(ByVal value As String)
            _ANC_GYNOverWeight = value
        End Set
    End Property
    Private _ANC_GYNObese As String = ""
    Public Property ANC_GYNObese() As String
        Get
            Return _ANC_GYNObese
        End Get
        Set(ByVal value As String)
            _ANC_GYNObese = value
        End Set
    End Property
    Private _ANC_GYNMorbidObese As String = ""
    Public Property ANC_GYNMorbidObese() As String
        Get
            Return _ANC_GYNMorbidObese
        End Get
        Set(ByVal value As String)
            _ANC_GYNMorbidObese = value
        End Set
    End Property
    ''' <summary>
    ''' The GYN diet strings from here parallel the ANC_ diet strings above in storage only. Setting
    ''' ANC_DIABETICDIET leaves ANC_GYNDiabeticDiet unchanged.
    ''' </summary>
    Private _ANC_GYNNormalDiet As String = ""
    Public Property ANC_GYNNormalDiet() As String
        Get
            Return _ANC_GYNNormalDiet
        End Get
        Set(ByVal value As String)
            _ANC_GYNNormalDiet = value
        End Set
    End Property

    Private _ANC_GYNDiabeticDiet As String = ""
    Public Property ANC_GYNDiabeticDiet() As String
        Get
            Return _ANC_GYNDiabeticDiet
        End Get
        Set(ByVal value As String)
            _ANC_GYNDiabeticDiet = value
        End Set
    End Property
    Private _ANC_GYNIronRich As String = ""
    Public Property ANC_GYNIronRich() As String
        Get
            Return _ANC_GYNIronRich
        End Get
        Set(ByVal value As String)
            _ANC_GYNIronRich = value
        End Set
    End Property
    Private _ANC_GYNHighProtein As String = ""
    Public Property ANC_GYNHighProtein() As String
        Get
            Return _ANC_GYNHighProtein
        End Get
        Set(ByVal value As String)
            _ANC_GYNHighProtein = value
        End Set
    End Property
    Private _ANC_GYNRenalDiet As String = ""
    Public Property ANC_GYNRenalDiet() As String
        Get
            Return _ANC_GYNRenalDiet
        End Get
        Set(ByVal value As String)
            _ANC_GYNRenalDiet = value
        End Set
    End Property
    ''' <summary>
    ''' Starts empty. No other diet property is derived from it.
    ''' </summary>
    Private _ANC_GYNHighSodium As String = ""
    Public Property ANC_GYNHighSodium() As String
        Get
            Return _ANC_GYNHighSodium
        End Get
        Set(ByVal value As String)
            _ANC_GYNHighSodium = value
        End Set
    End Property
    Private _ANC_GYNLowFat As String = ""
    Public Property ANC_GYNLowFat() As String
        Get
            Return _ANC_GYNLowFat
        End Get
        Set(ByVal value As String)
            _ANC_GYNLowFat = value
        End Set
    End Property
    Private _ANC_GYNLowPurine As String = ""
    Public Property ANC_GYNLowPurine() As String
        Get
            Return _ANC_GYNLowPurine
        End Get
        Set(ByVal value As String)
            _ANC_GYNLowPurine = value
        End Set
    End Property

    ''' <summary>
    ''' Last GYN diet string, separate from ANC_PCOSDIET.
    ''' </summary>
    Private _ANC_GYNPCODiet As String = ""
    Public Property ANC_GYNPCODiet() As String
        Get
            Return _ANC_GYNPCODiet
        End Get
        Set(ByVal value As String)
            _ANC_GYNPCODiet = value
        End Set
    End Property

    ''' <summary>
    ''' ANC_OBSTETRICSCHART and ANC_OBSTETRICS are separate strings. Neither is built from
    ''' ObsterticsRemarksList, so changes to the list do not show up here.
    ''' </summary>
    Private _ANC_OBSTETRICSCHART As String = ""
    Public Property ANC_OBSTETRICSCHART() As String
        Get
            Return _ANC_OBSTETRICSCHART
        End Get
        Set(ByVal value As String)
            _ANC_OBSTETRICSCHART = value
        End Set
    End Property

    ''' <summary>
    ''' Free text starting empty. It is returned exactly as stored.
    ''' </summary>
    Private _ANC_OBSTETRICS As String = ""
    Public Property ANC_OBSTETRICS() As String
        Get
            Return _ANC_OBSTETRICS
        End Get
        Set(ByVal value As String)
            _ANC_OBSTETRICS = value
        End Set
    End Property
End Class
