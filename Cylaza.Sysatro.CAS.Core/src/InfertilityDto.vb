' Holds one record's values as auto-implemented properties with no logic of their own, extending
' DTO. Data moves in and out only through direct get and set by callers. No property validates or
' converts its value. Apart from OpnKey and the DateTime fields, every property is a String, and
' whether an unset String reads as "" or Nothing depends on whether it has an initializer.
Imports System
Public Class InfertilityDto
    Inherits DTO
#Region "Properties"
    ''' <summary>
    ''' Int32 defaults to 0 when never assigned, so this class alone cannot tell an explicit 0 from
    ''' an unset key.
    ''' </summary>
    Public Property OpnKey() As Int32

    Public Property PtNo() As String

    Public Property VisitSlno() As String

    Public Property DoCode() As String

    ''' <summary>
    ''' The "" initializer makes a fresh instance return an empty string here, whereas String
    ''' properties without one, such as IN_HUSAGE below, return Nothing until set; code that calls
    ''' methods on these values must allow for both.
    ''' </summary>
    Public Property IN_HUSOCC() As String = ""

    Public Property IN_HUSEDU() As String = ""

    ''' <summary>
    ''' No initializer, so this and the String properties that follow, up to IFC_SURLSOTHER, read as
    ''' Nothing on a new instance.
    ''' </summary>
    Public Property IN_HUSAGE() As String

    Public Property IN_WIFEOCC() As String

    Public Property IN_WIFEEDU() As String

    Public Property IN_WIFEAGE() As String

    Public Property INFERTILITY() As String

    Public Property IN_PAIN() As String

    Public Property IN_CLOT() As String

    Public Property IN_MYEAR() As String

    Public Property IN_MMONTH() As String

    Public Property IN_TYEAR() As String

    Public Property IN_TMONTH() As String

    Public Property IN_PRESS() As String

    Public Property IN_DM() As String

    Public Property IN_DB() As String

    Public Property IN_THYROID() As String

    Public Property IN_PRESSDATA() As String

    Public Property IN_DMDATA() As String

    Public Property IN_DBDATA() As String

    Public Property IN_THYROIDDATA() As String

    Public Property IN_ILLNESS() As String

    Public Property IN_ILLNESSDATA() As String

    ''' <summary>
    ''' DateTime is a non-nullable value type, so an unassigned date reads as DateTime.MinValue
    ''' rather than Nothing; callers that need "no date" must compare against that value.
    ''' </summary>
    Public Property IN_LMPDATE() As DateTime

    Public Property IN_LAP_DATE() As DateTime

    Public Property IN_LAP_UTRUS() As String

    Public Property IN_LAP_UTRUSDATA() As String

    Public Property IN_LAP_ROVARY() As String

    Public Property IN_LAP_ROVARYDATA() As String

    Public Property IN_LAP_LOVARY() As String

    Public Property IN_LAP_LOVARYDATA() As String

    Public Property IN_LAP_CYSTECTOMY() As String

    Public Property IN_LAP_LOD() As String

    Public Property IN_LAP_RTUBE() As String

    Public Property IN_LAP_LTUBE() As String

    Public Property IN_LAP_ADHESION() As String

    Public Property IN_LAP_ENDOMETRIOSIS() As String

    Public Property IN_HYS_CAVITY() As String

    Public Property IN_HYS_CAVITYDATA() As String

    Public Property IN_GALACTORHEA() As String

    Public Property IN_BAS_SCAN() As String

    Public Property IN_BAS_UTRUS() As String

    Public Property IN_BAS_UTRYSDATA() As String

    Public Property IN_BAS_ROVARY() As String

    Public Property IN_BAS_ROVARYDATA() As String

    Public Property IN_BAS_LOVARY() As String

    Public Property IN_BAS_LOVARYDATA() As String

    Public Property IN_HIRSUITISM() As String

    Public Property IN_SEMREMARKS() As String

    Public Property IN_MORPHOLOGY() As String

    ''' <summary>
    ''' Same as the other DateTime properties: unset means DateTime.MinValue, with no link enforced
    ''' to IN_LMPDATE.
    ''' </summary>
    Public Property IN_LMPSTARTDATE() As DateTime

    Public Property IN_MORPHOLOGYDATA() As String

    Public Property IN_HUSNAME() As String

    Public Property IN_WIFENAME() As String

    ''' <summary>
    ''' Unset reads as DateTime.MinValue; the String properties beside it, such as IFN_FSDAY, have
    ''' no initializer and start as Nothing.
    ''' </summary>
    Public Property IFD_FSDATE() As DateTime

    Public Property IFN_FSDAY() As String

    Public Property IFN_FSENDOM() As String

    Public Property IFC_FSUNIT() As String

    Public Property IFC_FSROV() As String

    Public Property IFC_FSLOV() As String

    Public Property IFC_FSPOM() As String

    Public Property IFC_FSREMARKS() As String

    Public Property IFC_SURLSOTHER() As String

    ''' <summary>
    ''' From here to the end of the class, every String property is initialised to "", so none of
    ''' them returns Nothing unless a caller assigns it.
    ''' </summary>
    Public Property IFC_SURBSOTHER() As String = ""

    Public Property IFC_CHIEFCOMPLAINT() As String = ""

    Public Property IFC_MARRIEDLIFR() As String = ""

    Public Property IFC_MEDICALHISTORY() As String = ""

    Public Property IFC_SURGICALHISTORY() As String = ""

    Public Property IFC_PREVTREATMENT() As String = ""

    ''' <summary>
    ''' Like every DateTime here, IFD_LMP and IFD_PMP start at DateTime.MinValue and carry no
    ''' ordering rule between them.
    ''' </summary>
    Public Property IFD_LMP() As DateTime

    Public Property IFD_PMP() As DateTime

    ''' <summary>
    ''' IFN_P through IFN_E are Strings, so any text is accepted; a caller that wants a number must
    ''' parse it and handle "" or non-numeric input.
    ''' </summary>
    Public Property IFN_P() As String = ""

    Public Property IFN_L() As String = ""

    Public Property IFN_A() As String = ""

    Public Property IFN_E() As String = ""

    Public Property IFC_LCB() As String = ""

    Public Property IFC_FAMILYHISTORY() As String = ""

    Public Property IFC_DRUGHISTORY() As String = ""

    Public Property IFC_SMOKING() As String = ""

    Public Property IFC_INFERTREMARKS() As String = ""

    Public Property IFC_ALCOHOLIC() As String = ""

    Public Property IFC_PASTMEDHISTORY() As String = ""

    Public Property IFC_PASTSURGHISTORY() As String = ""

    Public Property IFC_DYSPAREUNIA() As String = ""

    Public Property IFC_COITALDYSINFUNCTION() As String = ""

    Public Property IFC_KNOWLEDGE() As String = ""

    ''' <summary>
    ''' Stored as text with no unit or range check, so IFN_WEIGHT and IFN_HEIGHT can hold "" or any
    ''' string.
    ''' </summary>
    Public Property IFN_WEIGHT() As String = ""

    Public Property IFN_HEIGHT() As String = ""

    Public Property IFC_GENERALEXAM() As String = ""

    Public Property IFC_BREASTEXAM() As String = ""

    Public Property IFC_ABDOMINALEXAM() As String = ""

    Public Property IFC_SUI() As String = ""

    Public Property IFC_VULVA() As String = ""

    Public Property IFC_LOCALREMARKS() As String = ""

    Public Property IFC_VAGINA() As String = ""

    Public Property IFC_PERSPECULUM() As String = ""

    Public Property IFC_PERVIGINALEXAM() As String = ""

    Public Property IFC_BLOOD() As String = ""

    Public Property IFC_URINE() As String = ""

    Public Property IFC_USG() As String = ""

    Public Property IFC_SEMEN() As String = ""

    Public Property IFC_HSG() As String = ""

    Public Property IFC_DISGNOSIS() As String = ""

    Public Property IFC_ADVICE() As String = ""

    Public Property IFC_FOLLOWUP() As String = ""

    ''' <summary>
    ''' IFC_WELLBUILT through IFC_MORBIDOBESE are independent Strings; nothing in the class keeps
    ''' more than one of them from being set at once.
    ''' </summary>
    Public Property IFC_WELLBUILT() As String = ""

    Public Property IFC_UNDERWEIGHT() As String = ""

    Public Property IFC_OVERWEIGHT() As String = ""

    Public Property IFC_OBESE() As String = ""

    Public Property IFC_MORBIDOBESE() As String = ""

    ''' <summary>
    ''' The diet properties from here through IFC_HIGHPROTEIN are likewise separate Strings with no
    ''' shared rule.
    ''' </summary>
    Public Property IFC_DIABETICDIET() As String = ""

    Public Property IFC_PCODIET() As String = ""

    Public Property IFC_IRONRICH() As String = ""

    Public Property IFC_LOWSODIUM() As String = ""

    Public Property IFC_LOWCHOLESTROL() As String = ""

    Public Property IFC_HIGHPROTEIN() As String = ""

    Public Property IFC_CYCLE() As String = ""

    ''' <summary>
    ''' Defaults to "" like the other late properties; IFC_CYCLE and IFC_CYCLEREMARKS are not tied
    ''' together by any check.
    ''' </summary>
    Public Property IFC_CYCLEREMARKS() As String = ""
#End Region
End Class
