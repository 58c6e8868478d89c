' Holds one allergy record for a patient as plain settable properties on a DTO subclass, with no
' logic beyond two starting values.
Option Strict Off

Public NotInheritable Class AllergiesDto
    Inherits DTO

    Public Property PatientNo() As String

    Public Property GenericCode() As String

    Public Property GenericName() As String

    Public Property ItemCode() As String

    Public Property MedicineItem() As String

    Public Property EditDate() As DateTime

    ''' <summary>
    ''' Each new instance starts with "D" here until a caller assigns another value.
    ''' </summary>
    Public Property AllergyType() As String = "D"

    Public Property OtherAllergy() As String

    Public Property ExtMedGenericCode() As String

    Public Property ExtMedicineCode() As String

    Public Property Remarks() As String

    ''' <summary>
    ''' Starts as an empty string rather than Nothing.
    ''' </summary>
    Public Property GenericItemCode() As String = ""
End Class
