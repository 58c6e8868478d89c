''' <summary>
''' Collects one screening result: donor and blood group fields, typing readings, infection markers,
''' vitals, a recommendation and a list of infection codes. Only MaxBloodDrown and HemoglobinLevel
''' get explicit initial values; the other strings and InfNames start as Nothing.
''' </summary>
Public NotInheritable Class BloodBankScreeningTestDto
    Public Property ScreeningCode As String
    Public Property DonorID As String
    ''' <summary>
    ''' Held as a String, unlike the Double Weight on BloodBankDonorDto, so callers must convert
    ''' when they move values between the two.
    ''' </summary>
    Public Property WeightONScreening As String
    Public Property BloodGroup As String
    Public Property NameBloodGroup As String
    Public Property RHtypeBloodGroup As String
    ''' <summary>
    ''' The explicit zero equals the Double default, so it does not change the starting value.
    ''' </summary>
    Public Property MaxBloodDrown As Double = 0
    Public Property HemoglobinLevel As Double = 0
    Public Property minusA As String
    Public Property minusAB As String
    Public Property AC As String
    Public Property AntiH As String
    Public Property minusB As String
    Public Property BC As String
    Public Property minusD As String
    Public Property Lectin As String
    Public Property OC As String
    Public Property SC As String
    Public Property AbnormalHemoglobin As String
    Public Property antiHIV As String

    Public Property HBSAG As String

    Public Property HCV As String

    Public Property HighlowBP As String

    Public Property IrregundantB As String

    Public Property MP As String

    Public Property VDRL As String

    Public Property RecommendedStatus As String

    Public Property Reason As String
    Public Property LabTech As String
    Public Property ScreeningDate As Date
    Public Property Remarks As String
    Public Property User As String
    ''' <summary>
    ''' The vitals are strings, so no numeric range is enforced here.
    ''' </summary>
    Public Property temperature As String
    Public Property pulse As String
    Public Property sbp As String
    Public Property dbp As String
    Public Property ReactionStatus As String
    Public Property Reactions As String
    Public Property InfNames As List(Of BloodInfectionDTO)
End Class

''' <summary>
''' Has the same single BIC_CODE shape as BloodInfectionamesDTO but is a distinct type, so a list of
''' one cannot be assigned to a property that expects the other.
''' </summary>
Public Class BloodInfectionDTO
    Public Sub New()
        BIC_CODE = ""
    End Sub
    Public Property BIC_CODE As String
End Class
