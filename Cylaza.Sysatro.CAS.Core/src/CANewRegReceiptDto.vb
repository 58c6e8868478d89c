''' <summary>
''' Holds a flat set of receipt values as public auto-properties with no logic, so any calculation
''' or checking of the amounts happens wherever the object is filled or read. Strings start as empty
''' text and Decimal amounts start at zero, so an unset field reads as "" or 0 rather than Nothing;
''' emergency has no initializer and starts as Nothing. Date properties hold Date's default
''' (midnight, 1 January of year 1) until assigned, and callers must tell that apart from a real
''' date. Rpn_Deduct, Rpn_Copayment and Rpn_CopaymentPer are strings, unlike the other Rpn_ amounts,
''' and need converting before arithmetic.
''' </summary>
Public Class CANewRegReceiptDto
    Inherits DTO
    Public Property Rpd_Date As Date
    Public Property Rpc_SlNo As String = ""
    Public Property Rpc_Cacr As String = ""
    Public Property Rpc_Ent As String = ""
    Public Property Cn_Code As String = ""
    Public Property Pt_No As String = ""
    Public Property Ptc_Name As String = ""
    Public Property Cu_Code As String = ""
    Public Property Rpn_GroAmt As Decimal = 0
    Public Property Rpn_DisAmt As Decimal = 0
    Public Property Rpn_NetAmt As Decimal = 0
    Public Property Rpn_Refund As Decimal = 0
    Public Property Rpn_Collected As Decimal = 0
    Public Property Rpn_AdjPaid As Decimal = 0
    Public Property Rpn_AdjReceived As Decimal = 0
    Public Property Rpn_DisPerc As Decimal = 0
    Public Property Rpn_Balance As Decimal = 0
    Public Property Rpn_OutStand As Decimal = 0
    Public Property Us_Code As String = ""
    Public Property Rpc_Cancel As String = ""
    Public Property Bl_Code As String = ""
    Public Property Do_Code As String = ""
    Public Property Rpc_Patient As String = ""
    Public Property Rpc_FinYear As String = ""
    Public Property Rpc_Type As String = ""
    Public Property Rpc_CollPrint As String = ""
    Public Property Rpc_CashType As String = ""
    Public Property Rpc_Name As String = ""
    Public Property Rpc_AccNo As String = ""
    Public Property Rpd_ChqDate As Date
    Public Property Rpc_No As String = ""
    Public Property Vsc_SlNo As String = ""
    Public Property Sa_Code As String = ""
    Public Property Ins_SlNo As String = ""
    Public Property Sc_Code As String = ""
    Public Property Rpn_TotDeduct As Decimal = 0
    Public Property Rpn_TotCoPayment As Decimal = 0
    Public Property Rpn_PtPayable As Decimal = 0
    Public Property Rpn_Credit As Decimal = 0
    Public Property Rpn_Cash As Decimal = 0
    Public Property Rpn_Cheque As Decimal = 0
    Public Property Rpn_Card As Decimal = 0
    Public Property Rpc_EmpCode As String = ""
    Public Property Cmt_Code As String = ""
    Public Property Rpc_CardNo As String = ""
    Public Property Rpc_CardName As String = ""
    Public Property Rpd_ExpiryDate As Date
    Public Property Mh_Code As String = ""
    Public Property Rpc_Machine As String = ""
    Public Property Rpc_OsUser As String = ""
    Public Property Rpc_Module As String = ""
    Public Property Rpc_InHouse As String = ""
    Public Property Rpc_OpdCode As String = ""
    Public Property Rpc_CardAppCode As String = ""
    Public Property Rpc_CcAuthCode As String = ""
    Public Property Rpn_CollectedCash As Decimal = 0
    Public Property Rpn_BalanceCashReturn As Decimal = 0
    Public Property Rpc_CanRemark As String = ""
    Public Property CardAmt As Decimal = 0
    Public Property Rpc_Cnt As String = ""
    Public Property Pd_Code As String = ""
    Public Property Rpc_Scheme As String = ""
    Public Property Rpn_Deduct As String = ""
    Public Property Rpn_Copayment As String = ""
    Public Property Rpn_CopaymentPer As String = ""
    Public Property Dc_Code As String = ""
    Public Property slno As Integer = 0
    Public Property Rpc_Code As String = ""
    Public Property Rpc_PtCode As String = ""
    Public Property Da_Code As String = ""
    Public Property firstname As String = ""
    Public Property sessioncode As String = ""
    Public Property tokenno As String = ""
    Public Property rpcslno As String = ""
    Public Property vsclno As String = ""
    Public Property rp_no As String = ""
    Public Property roomcode As String = ""
    Public Property IsEdited As Boolean
    Public Property IsRemoved As Boolean
    Public Property IsSaved As Boolean
    Public Property emergency As String
    Public Property PUN_SLNO As String = ""
    Public Property APBK_BKSLNO As String = ""
    Public Property IsPortalRegistration As String = ""
    Public Property VSD_APPTIME As Date
    Public Property VSD_TOAPPTIME As Date
    Public Property Rpc_Banktranstype As String = ""
    Public Property Bp_Code As String = ""
    Public Property Bkc_Code As String = ""
    Public Property Sw_Code As String = ""
    Public Property rpd_colldate As Date
    Public Property rpc_colluscode As String = ""
End Class
