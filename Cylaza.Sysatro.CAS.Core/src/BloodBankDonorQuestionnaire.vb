''' <summary>
''' Holds one questionnaire answer. The constructor presets ModuleCode to "BB", CCC_ANSWER to "D",
''' and both answer texts to empty strings.
''' </summary>
Public Class BloodBankDonorQuestionnaire
    Inherits DTO
    Public Sub New()
        ModuleCode = "BB"
        CCC_ANSWER = "D"
        CCC_YESANS = ""
        CCC_NOANS = ""
    End Sub

    Public Property CCN_SLNO As Integer
    Public Property DNC_CODE As String
    Public Property ModuleCode As String
    Public Property CCC_ANSWER As String
    Public Property CCC_YESANS As String
    Public Property CCC_NOANS As String
End Class
