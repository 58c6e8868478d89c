''' <summary>
''' Carries one dashboard task row: serial number, task name, posting and completion times,
''' completion flag, user code.
''' </summary>
Public Class CrmDashBoard
    Public Property CTN_SLNO As Integer
    Public Property CTC_TASKNAME As String
    Public Property CTD_POSTDATE As DateTime
    Public Property CTC_COMPLETED As String
    Public Property CTD_COMPLETEDON As DateTime
    Public Property US_CODE As String
End Class
