''' <summary>
''' OPBill Transfer DTO
''' </summary>
Public Class OPBillTransferDto
    Inherits DTO

    ''' <summary>
    ''' Every String property in this class starts as an empty string rather than Nothing, so a
    ''' freshly created instance can be read or serialized field by field without null checks.
    ''' Values are held as text, so any arithmetic on them needs parsing first.
    ''' </summary>
    Public Property BMC_CACR As String = ""
    Public Property BMC_IPOP As String = ""
    Public Property PT_NO As String = ""
    Public Property SA_CODE As String = ""
    Public Property HOC_PTNAME As String = ""
    Public Property DO_CODE As String = ""
    Public Property CU_CODE As String = ""
    Public Property BMN_DISPER As String = ""
    Public Property OU_CODE As String = ""
    Public Property BD_CODE As String = ""
    ''' <summary>
    ''' A DateTime property has no initializer, so it holds the default DateTime value until
    ''' assigned. An unset date therefore cannot be told apart from one deliberately set to that
    ''' minimum.
    ''' </summary>
    Public Property BMD_DATE As DateTime
    Public Property BM_NO As String = ""
    Public Property BMC_SLNO As String = ""
    Public Property PC_CNTRCODE As String = ""
    Public Property BMN_GRAMT As String = ""
    Public Property BMN_NETAMT As String = ""
    Public Property BMC_CANCEL As String = ""
    Public Property BMC_CLOSE As String = ""
    Public Property BMN_COLLECTED As String = ""
    Public Property BMN_BALANCE As String = ""
    Public Property BMN_ADJPAID As String = ""
    Public Property BMN_ADJRECV As String = ""
    Public Property US_CODE As String = ""
    Public Property BMN_DISAMT As String = ""
    Public Property BMC_PATIENT As String = ""
    Public Property BMN_OUTSTAND As String = ""
    Public Property IP_NO As String = ""
    Public Property BMC_FINYEAR As String = ""
    Public Property MRC_SLNO As String = ""
    ''' <summary>
    ''' Like the other DateTime members, this stays at the default DateTime value when never
    ''' assigned.
    ''' </summary>
    Public Property BMD_CANDATE As DateTime
    Public Property DMC_SLNO As String = ""
    Public Property DA_CODE As String = ""
    Public Property BMC_CASHTYPE As String = ""
    Public Property BMC_NAME As String = ""
    Public Property BMC_ACCNO As String = ""
    Public Property BMD_CHQDATE As DateTime
    Public Property BMC_NO As String = ""
    Public Property BMN_ADVAMOUNT As String = ""
    Public Property BMN_MRETAMTOP As String = ""
    Public Property INS_SLNO As String = ""
    Public Property SC_CODE As String = ""
    Public Property RPN_PTPAYABLE As String = ""
    Public Property BMN_CREDIT As String = ""
    Public Property RPN_TOTCOPAYMENT As String = ""
    Public Property BMD_EDDATE As DateTime
    Public Property BMC_TRANSFER As String = ""
    Public Property BMC_CONVSLNO As String = ""
    Public Property MH_CODE As String = ""
    Public Property BMC_MACHINE As String = ""
    Public Property BMC_OSUSER As String = ""
    Public Property BMC_MODULE As String = ""
    Public Property RPN_FIANLPTPAYABLE As String = ""
    Public Property BMC_NATIONALITY As String = ""
    Public Property BMC_PTCODE As String = ""
    Public Property PTC_SEX As String = ""
    Public Property BMC_MOBILENO As String = ""


    ''' <summary>
    ''' Unlike the String members, this list has no initializer and is Nothing on a new instance. A
    ''' caller must assign a List before adding pbilldetlDto rows to it.
    ''' </summary>
    Public Property pbilldetlDtoList As List(Of pbilldetlDto)

End Class
''' <summary>
''' PBillDetail DTO
''' </summary>
Public NotInheritable Class pbilldetlDto

    ''' <summary>
    ''' Every String property in this class also defaults to an empty string. This class does not
    ''' inherit DTO, unlike the class that holds it in a list.
    ''' </summary>
    Public Property BDC_CANCEL As String = ""
    Public Property ITC_DOCTYPE As String = ""
    Public Property IT_CODE As String = ""
    Public Property ITC_SLNO As String = ""
    Public Property ITC_DOCNO As String = ""
    Public Property ITC_BATCHNO As String = ""
    Public Property BDN_QTY As String = ""
    Public Property BDN_LOOSE As String = ""
    Public Property ITN_MRP As String = ""
    ''' <summary>
    ''' Both dates here keep the default DateTime value until set, as in the header class.
    ''' </summary>
    Public Property ITD_EXPDATE As DateTime
    Public Property ITD_DOCDT As DateTime
    Public Property ITN_PRATE As String = ""
    Public Property ITN_STRIP As String = ""
    Public Property SU_CODE As String = ""
    Public Property ITN_PACK As String = ""
    Public Property TX_CODE As String = ""
    Public Property MCC_STOCKABLE As String = ""
    Public Property MCC_BATCHRQD As String = ""
    Public Property TXN_SALPER As String = ""
    Public Property BDN_AMOUNT As String = ""
    Public Property BDN_QOH As String = ""
    Public Property BDN_LQOH As String = ""
    Public Property ITC_PURTYPE As String = ""
    Public Property ITC_MRPTYPE As String = ""
    Public Property BDN_RETQTY As String = ""
    Public Property BDN_RETLOS As String = ""
    Public Property ITN_ACTMRP As String = ""
    Public Property BDN_SLNO As String = ""
    Public Property ITN_ORIGINALMRP As String = ""
    Public Property RPN_COPAYMENTPER As String = ""
    Public Property RPN_COPAYMENT As String = ""
    Public Property RPC_SCHEME As String = ""
    Public Property BMN_DISAMT As String = ""
    Public Property BMN_DISPER As String = ""
    ''' <summary>
    ''' As a Decimal this starts at zero, unlike its String neighbours.
    ''' </summary>
    Public Property BMN_SALETAX As Decimal
    ''' <summary>
    ''' This is the only property in either class with a non-empty default, so a new row carries "N"
    ''' unless the caller overwrites it.
    ''' </summary>
    Public Property BDC_TAXONNET As String = "N"
    ''' <summary>
    ''' Both Decimal percentages default to zero when not assigned.
    ''' </summary>
    Public Property BDN_CGSTPER As Decimal
    Public Property BDN_SGSTPER As Decimal
    Public Property PBC_ACTTXCODE As String = ""
End Class
