''' <summary>
''' Sealed, DTO-derived holder of values with no logic of its own. Only ptc_nationality starts as an
''' empty string. Every other String property starts as Nothing, so readers must handle null. Date
''' and Integer properties start at their type defaults.
''' </summary>
Public NotInheritable Class CeedDto
    Inherits DTO

    Property pt_no As String
    Property ptc_nationality As String = ""
    Property ptd_dob As Date
    Property ptc_sex As String
    Property opn_weight As String
    Property ECC_VALUE As String
    Property SC_CODE As String
    Property ICD_CODE As String
    Property ICC_VERSION As String
    Property LevelType As String
    Property InvId As String
    Property CodeTerm As String
    Property Start As Date
    Property ProcedureCode As String
    Property Quantity As Integer
    Property DocName As String
    Property total As String
    Property ObId As String
    Property ObType As String
    Property ObCode As String
    Property ObValue As String
    Property ObValueType As String

End Class
