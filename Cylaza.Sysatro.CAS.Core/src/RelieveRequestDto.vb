''' <summary>
''' Five string properties, derived from DTO, each starting as an empty string rather than Nothing.
''' </summary>
Public Class RelieveRequestDto
    Inherits DTO

    Public Property Pt_No As String = ""
    Public Property Ip_No As String = ""
    Public Property Dmc_Slno As String = ""
    Public Property Pt_Name As String = ""
    Public Property Remarks As String = ""

End Class
