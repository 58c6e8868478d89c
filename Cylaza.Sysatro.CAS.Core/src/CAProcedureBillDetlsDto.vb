''' <summary>
''' Holds one row of procedure bill detail values as plain auto-properties with no validation or
''' logic. Every String member starts as an empty string rather than Nothing, so callers can
''' concatenate or compare it without null checks. Integer and Decimal members start at 0, and
''' RPD_DATE starts at Date.MinValue until it is assigned.
''' </summary>
Public Class CAProcedureBillDetlsDto
    Public Property PD_CODE As String = ""
    Public Property DO_CODE As String = ""
    Public Property RPN_QTY As Integer
    Public Property RPN_RATE As Decimal
    Public Property RPN_DISPER As Decimal
    Public Property RPN_DISAMT As Decimal
    Public Property DA_CODE As String = ""
    Public Property RPN_NETAMT As Decimal
    Public Property RPN_GROAMT As Decimal
    Public Property RP_NO As String = ""
    Public Property RPD_DATE As Date
    Public Property RPC_SLNO As String = ""
    Public Property RPC_CNT As String = ""
    Public Property RPC_CACR As String = ""
    Public Property RPC_CODE As String = ""
    Public Property RPN_REFUND As Decimal
    Public Property RPC_CANCEL As String = ""
    Public Property US_CODE As String = ""
    Public Property BL_CODE As String = ""
    Public Property RPC_PATIENT As String = ""
    Public Property RPN_ACTUAL As Decimal
    Public Property RPC_SCHEME As String = ""
    Public Property RPN_COPAYMENT As Decimal
    Public Property RPN_COPAYMENTPER As Decimal
    Public Property MH_CODE As String = ""
End Class
