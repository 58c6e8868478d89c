''' <summary>
''' Holds one inpatient consultation and ward-round record as plain auto-properties with no logic.
''' It carries visit, patient and doctor identifiers, free-text diagnosis, advice and investigation
''' notes, and parallel morning and evening round observations. Most string properties start as
''' empty strings, so only the few without an initializer can be Nothing.
''' </summary>
Public NotInheritable Class IPConsultDto : Inherits DTO

    Public Property OpnKey As Long

    ''' <summary>
    ''' Like PatientNo, DoctorCode, PrintDocName, CVSlno and TRSlno, this has no initializer and
    ''' stays Nothing until it is assigned.
    ''' </summary>
    Public Property VisitSlNo As String

    Public Property PatientNo As String

    Public Property DoctorCode As String

    ''' <summary>
    ''' The DateTime properties here have no initializer, so an unset date reads as
    ''' DateTime.MinValue rather than as a missing value.
    ''' </summary>
    Public Property VisitDate As DateTime

    Public Property IPOthrDiagnosis As String = ""

    Public Property IPOthrAdvice As String = ""

    Public Property IPOthrInvestigation As String = ""

    Public Property RoundNotesMorning As String = ""

    Public Property RoundNotesEvening As String = ""

    Public Property USCode As String = ""

    Public Property ENTDate As DateTime

    Public Property RoundNotes As String = ""

    Public Property Notes As String = ""

    Public Property Summary As String = ""

    Public Property RoundsDoctCode As String = ""

    Public Property PrintDocName As String

    Public Property PainDetail As String = ""

    Public Property SleepDetail As String = ""

    Public Property MotionDetail As String = ""

    Public Property Urine As String = ""

    Public Property Drainage As String = ""

    Public Property Dressing As String = ""

    Public Property Remarks As String = ""

    ''' <summary>
    ''' Defaults to 0, so an unrecorded volume looks the same as a recorded zero; EveningDrainageVol
    ''' behaves the same way.
    ''' </summary>
    Public Property DranaigeVolume As Integer

    Public Property EveningPain As String = ""

    Public Property EveningMotion As String = ""

    Public Property EveningUrine As String = ""

    Public Property EveningDrainage As String = ""

    Public Property EveningDressing As String = ""

    Public Property EveningRemarks As String = ""

    Public Property EveningDrainageVol As Integer

    Public Property EveningSleep As String = ""

    Public Property EvenRoundDoctCode As String = ""

    Public Property EvengPrintDocName As String = ""

    Public Property CVSlno As String

    Public Property TRSlno As String

    Public Property Priority As String = ""

    Public Property InsuranceNo As String = ""

    Public Property CurrentDateTime As DateTime

    Public Property BedCode As String = ""

    Public Property ReviewDate As DateTime

    Public Property PrevEntDate As DateTime

    Public Property ApproxDischargeDate As DateTime
End Class
