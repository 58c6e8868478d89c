''' <summary>
''' Carries nine String properties, all initialized to empty strings, so a freshly created instance
''' yields "" rather than Nothing for each of them.
''' </summary>
Public Class PendingDetailsDto : Inherits DTO
    Public Property Doc_Name As String = ""
    Public Property Do_Code As String = ""
    Public Property Nur_Name As String = ""
    Public Property Nur_Code As String = ""
    Public Property Pt_No As String = ""
    Public Property Pr_Slno As String = ""
    Public Property Pd_Code As String = ""
    Public Property Item_Slno As String = ""
    Public Property sRemarks As String = ""
End Class
