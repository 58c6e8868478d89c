''' <summary>
''' Carries one free-form result record as plain auto-implemented properties. It inherits from
''' nothing, and every String field starts as Nothing because none has an initializer.
''' </summary>
Public Class FreeFormDTO

    Public Property RPD_DATE As DateTime
    Public Property PD_CODE As String
    Public Property PD_CODEmain As String
    Public Property BMC_SLNO As String
    Public Property BMC_CNT As String
    Public Property DF_CODE As String
    Public Property RPC_HEAD As String
    Public Property RPC_DETAILS As String
    Public Property RPC_DONE As String
    Public Property RPC_SLNO As String
    Public Property US_CODE As String
    Public Property OU_CODE As String
    Public Property RPC_CHECK As String
    Public Property RPC_CANCEL As String
    Public Property BDC_PRINTED As String
    Public Property MH_CODE As String
    ''' <summary>
    ''' These three Char flags are the only fields given a starting value, so a new record carries
    ''' "N" in each until a caller sets another value.
    ''' </summary>
    Public Property ResultHide() As Char = "N"
    Public Property ProResult() As Char = "N"
    Public Property Fprint() As Char = "N"

End Class
