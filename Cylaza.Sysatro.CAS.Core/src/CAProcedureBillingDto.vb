''' <summary>
''' Carries the header-level values of a procedure bill as a bag of auto-properties, with no
''' methods, validation or derived fields. Several members share names with CAProcedureBillDetlsDto,
''' such as BL_CODE, RP_NO, RPC_SLNO, RPD_DATE, RPN_NETAMT and MH_CODE, but nothing in either class
''' links or copies them, so any code that fills both must keep them consistent itself. The same
''' goes for the amount members: none is computed from the others, and assigning RPN_GROAMT or
''' RPN_DISAMT leaves RPN_NETAMT, RPN_BALANCE and RPN_OUTSTAND unchanged. String members default to
''' an empty string and Decimal members to 0. The four Date members, RPD_DATE, RPD_CHQDATE,
''' RPD_EXPDATE and the two ESI dates, default to Date.MinValue, so an unset date cannot be told
''' apart from one deliberately set to that value.
''' </summary>
Public Class CAProcedureBillingDto
    Public Property BL_CODE As String = ""
    Public Property RpcType As String = ""
    Public Property PtNo As String = ""
    Public Property SaCode As String = ""
    Public Property PtcName As String = ""
    Public Property RPCCACR As String = ""
    Public Property CU_CODE As String = ""
    Public Property DO_CODE As String = ""
    Public Property RPN_NETAMT As Decimal
    Public Property RPD_DATE As Date
    Public Property RP_NO As String = ""
    Public Property RPC_ENT As String = ""
    Public Property CN_CODE As String = ""
    Public Property RPC_SLNO As String = ""
    Public Property RPN_GROAMT As Decimal
    Public Property RPN_DISAMT As Decimal
    Public Property RPN_REFUND As Decimal
    Public Property RPN_COLLECTED As Decimal
    Public Property RPN_ADJPAID As Decimal
    Public Property RPN_ADJRECV As Decimal
    Public Property RPN_BALANCE As Decimal
    Public Property RPN_OUTSTAND As Decimal
    Public Property RPC_CANCEL As String = ""
    Public Property RPC_PATIENT As String = ""
    Public Property RPC_FINYEAR As String = ""
    Public Property RPC_WESTBILL As String = ""
    Public Property RPC_COLLPRINT As String = ""
    Public Property RPC_CASHTYPE As String = ""
    Public Property RPC_NAME As String = ""
    Public Property RPC_ACCNO As String = ""
    Public Property RPD_CHQDATE As Date
    Public Property RPC_CARDNO As String = ""
    Public Property RPD_EXPDATE As Date
    Public Property RPC_CARDNAME As String = ""
    Public Property RPC_NO As String = ""
    Public Property VSC_SLNO As String = ""
    Public Property RPN_TOTDEDUCT As Decimal
    Public Property RPN_TOTCOPAYMENT As Decimal
    Public Property RPN_PTPAYABLE As Decimal
    Public Property RPN_CREDIT As Decimal
    Public Property RPN_CASH As Decimal
    Public Property RPN_CARD As Decimal
    Public Property RPN_CHEQUE As Decimal
    Public Property INS_SLNO As String = ""
    Public Property SC_CODE As String = ""
    Public Property RPN_ROUND As Decimal
    Public Property RPC_ESIBILLNO As String = ""
    Public Property RPC_ESINO As String = ""
    Public Property RPD_ESIADMOPDATE As Date
    Public Property RPD_ESIDISDATE As Date
    Public Property MH_CODE As String = ""
    Public Property RPC_MACHINE As String = ""
    Public Property RPC_OSUSER As String = ""
    Public Property RPC_MODULE As String = ""
    Public Property RPC_INHOUSE As String = ""
End Class
