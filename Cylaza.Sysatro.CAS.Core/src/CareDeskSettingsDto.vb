''' <summary>
''' Carries settings through the DTO base type. Its text properties start empty, its Boolean flags
''' start False, and ImmunizationDays starts at zero.
''' </summary>
Public Class CareDeskSettingsDto
    Inherits DTO

    Property MedHistHead As String = ""
    Property PastMedHistHead As String = ""
    Property PAINSCALE As String = ""
    Property ShowSignificantData As Boolean = False
    Property ImmunizationDays As Integer = 0
    Property BlockAssessmentEdit As Boolean = False
    Property ShowOPResult As Boolean = False
    Property ShowMigratedClobData As String = ""
End Class
