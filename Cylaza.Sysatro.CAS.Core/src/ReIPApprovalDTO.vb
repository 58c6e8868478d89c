''' <summary>
''' A plain property bag: every string except RI_SLNO defaults to empty, while RI_SLNO starts as
''' Nothing.
''' </summary>
Public Class ReIPApprovalDTO
    Public Property RI_SLNO As String
    Public Property RIC_PTNO As String = ""
    Public Property RIC_PREIPNO As String = ""
    ''' <summary>
    ''' The Date properties have no initialiser, so unset ones hold Date.MinValue (1 January 0001).
    ''' </summary>
    Public Property RID_PREADMNDATE As Date
    Public Property RID_PREDISDATE As Date
    Public Property RIC_PREDISDOCODE As String = ""
    Public Property RIC_PREDISFROM As String = ""
    Public Property RID_REQDATE As Date
    Public Property RIC_REQREASON As String = ""
    Public Property RIC_REQUSCODE As String = ""
    Public Property RIC_STATUS As String = ""
    Public Property RIC_ARUSCODE As String = ""
    Public Property RID_ARDATETIME As Date
    Public Property RIC_ARREASON As String = ""
End Class
