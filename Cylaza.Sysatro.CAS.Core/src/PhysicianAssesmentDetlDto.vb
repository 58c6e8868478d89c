''' <summary>
''' Carries one patient and doctor detail row with a checked flag. The constructor starts it
''' unchecked with empty EditDate and Remarks, and the numeric keys stay zero.
''' </summary>
Public NotInheritable Class PhysicianAssesmentDetlDto
    Inherits DTO
    Public Sub New()
        EDCChecked = False
        EditDate = ""
        Remarks = ""
    End Sub

    Property OpnKey() As Long
    Property PatientNo() As String
    Property DocCode() As String
    Property EDNSlNo() As Long
    Property EDCDesc() As String
    Property EDNType() As Long
    Property EDCChecked() As Boolean
    Property EditDate() As String
    Property Remarks() As String
End Class
