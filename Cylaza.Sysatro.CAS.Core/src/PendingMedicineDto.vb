''' <summary>
''' Holds ten String properties, CLOSEDDATE and DOC_DT among them, and does not inherit DTO; only
''' UserCode and APC_REASON start empty, the rest start as Nothing.
''' </summary>
Public Class PendingMedicineDto
    Public Property UserCode As String = ""
    Public Property MRC_CLOSE As String
    Public Property MRC_CLOSEDUSCODE As String
    Public Property CLOSEDDATE As String
    Public Property MRQ_SLNO As String
    Public Property MRQ_NO As String
    Public Property PT_NO As String
    Public Property DOC_NO As String
    Public Property DOC_DT As String
    Public Property APC_REASON As String = ""
End Class
