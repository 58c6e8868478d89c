' Gives callers a refund-request layer over one data-access object. Every public method passes its
' arguments, unchanged and in the same order, to the method of the same name on the
' RefundRequestDAL held in _billing, and returns that method's result directly. No validation,
' conversion or caching happens here. Empty, null or duplicate inputs therefore reach the data
' layer exactly as given, and any rules about them are enforced there. Calls need no particular
' order on this class's side, and save, approval and cancel calls simply pass their DTOs through.
Imports Cylaza.Sysatro.CAS.Core
Public Class RefundRequestBLL
    ''' <summary>
    ''' Created when a RefundRequestBLL is constructed, so each instance owns its own data-access
    ''' object and all of that instance's methods share it.
    ''' </summary>
    Dim _billing As New SqlDataLayer.RefundRequestDAL
    Dim _ProcreqDal As New SqlDataLayer.IPProceRequestDAL
    ''' <summary>
    ''' The four optional strings default to empty and are sent through as empty, so whatever an
    ''' empty filter, code or number means is decided by the data layer. fromdate and todate are
    ''' passed as Date values with no range check here, so a todate earlier than fromdate is not
    ''' rejected at this level.
    ''' </summary>
    Public Function GetBillingDetailsForRefundApprovalByatient(ByVal fromdate As Date, ByVal todate As Date, Optional ByVal sFilterConditions As String = "", Optional ByVal mhcode As String = "", Optional ByVal ptno As String = "", Optional ByVal billno As String = "") As DataTable
        Return _billing.GetBillingDetailsForRefundApprovalByatient(fromdate, todate, sFilterConditions, mhcode, ptno, billno)
    End Function
    Public Function GetProcedureForrefund(ByVal bmcslno As String, ByVal billtype As String, ByVal mhcode As String) As DataTable
        Return _billing.GetProcedureForrefund(bmcslno, billtype, mhcode)
    End Function
    ''' <summary>
    ''' The header DTO and its list of detail DTOs go to the data layer in a single call, and the
    ''' String that call returns is handed straight back to the caller without being interpreted.
    ''' </summary>
    Public Function SaveRefundRequest(ByVal _refundRequestDto As RefundRequestDto, ByVal _ListRefundRequest As List(Of RefundRequestDtlDto)) As String
        Return _billing.SaveRefundRequest(_refundRequestDto, _ListRefundRequest)

    End Function
    Public Function CheckDuplicateforRefundRequest(ByVal moduleslno As String, ByVal pdcode As String, ByVal mhcode As String) As DataTable
        Return _billing.CheckDuplicateforRefundRequest(moduleslno, pdcode, mhcode)

    End Function
    Public Function CheckLabBillCollectedStatus(ByVal billtype As String, ByVal bmcslno As String, ByVal oucode As String, ByVal mhcode As String) As DataTable
        Return _billing.CheckLabBillCollectedStatus(billtype, bmcslno, oucode, mhcode)

    End Function
    Public Function GetAssameBillType(ByVal mhcode As String) As DataTable
        Return _billing.GetAssameBillType(mhcode)
    End Function
    Public Function GetAdmitIpNo(ByVal ptno As String) As String
        Return _billing.GetAdmitIpNo(ptno)
    End Function
    Public Function GetBillGenerateStatus(ByVal billdate As Date, ByVal ptno As String, ByVal mhcode As String) As DataTable
        Return _billing.GetBillGenerateStatus(billdate, ptno, mhcode)
    End Function
    ''' <summary>
    ''' The status comes back as a String exactly as the data layer produced it; no parsing or
    ''' mapping to a typed value happens here.
    ''' </summary>
    Public Function GetConsolidatedBillStatus(ByVal billtype As String, ByVal bmcslno As String, ByVal mhcode As String, ByVal ptno As String, ByVal pdcode As String) As String
        Return _billing.GetConsolidatedBillStatus(billtype, bmcslno, mhcode, ptno, pdcode)
    End Function
    ''' <summary>
    ''' BmcCnt stays a String here, and no conversion to a number is attempted before it is passed
    ''' on.
    ''' </summary>
    Public Function CheckSampleCollectionStatus(ByVal pdcode As String, ByVal bmcslno As String, ByVal mhcode As String, ByVal BmcCnt As String) As String
        Return _billing.CheckSampleCollectionStatus(pdcode, bmcslno, mhcode, BmcCnt)
    End Function
    Public Function CheckTestEnteredStatus(ByVal bmcslno As String, ByVal pdcode As String) As String
        Return _billing.CheckTestEnteredStatus(bmcslno, pdcode)
    End Function
    Public Function GetPaymentTypeWhileDischarge(ByVal ptno As String, ByVal mhcode As String) As DataTable
        Return _billing.GetPaymentTypeWhileDischarge(ptno, mhcode)
    End Function
    Public Function GetPaymentTypeWhileConsolidateBill(ByVal ptno As String, ByVal mhcode As String) As String
        Return _billing.GetPaymentTypeWhileConsolidateBill(ptno, mhcode)
    End Function
    Public Function GetTotalQuantityRequested(ByVal bmcslno As String, ByVal pdCode As String, ByVal MhCode As String) As DataTable
        Return _billing.GetTotalQuantityRequested(bmcslno, pdCode, MhCode)
    End Function
    Public Function GetProcedurerefundAmount(ByVal bmcslno As String, ByVal billtype As String, ByVal pdcode As String, ByVal mhcode As String) As DataTable
        Return _billing.GetProcedurerefundAmount(bmcslno, billtype, pdcode, mhcode)
    End Function
    Public Function GetProcedurerefundAmountForSave(ByVal bmcslno As String, ByVal billtype As String, ByVal pdcode As String, ByVal mhcode As String) As DataTable
        Return _billing.GetProcedurerefundAmountForSave(bmcslno, billtype, pdcode, mhcode)
    End Function
    Public Function CheckScanEnteredStatus(ByVal bmcslno As String, ByVal pdcode As String) As String
        Return _billing.CheckScanEnteredStatus(bmcslno, pdcode)
    End Function
    Public Function GetCashCollectedStatus(ByVal bmcslno As String, ByVal mhcode As String, ByVal oucode As String) As DataTable
        Return _billing.GetCashCollectedStatus(bmcslno, mhcode, oucode)
    End Function
    Public Function GetBillGenerateStatusForOP(ByVal rpcslno As String, ByVal pdcode As String, ByVal mhcode As String) As DataTable
        Return _billing.GetBillGenerateStatusForOP(rpcslno, pdcode, mhcode)
    End Function
    Public Function GetBillStatusFromOpParam() As DataTable
        Return _billing.GetBillStatusFromOpParam()
    End Function
    Public Function GetRefundedQuantityRequested(ByVal bmcslno As String, ByVal pdCode As String, ByVal MhCode As String) As DataTable
        Return _billing.GetRefundedQuantityRequested(bmcslno, pdCode, MhCode)
    End Function
    Public Function GetCashCollectedStatusBasedOnOp(ByVal bmcslno As String, ByVal mhcode As String) As DataTable
        Return _billing.GetCashCollectedStatusBasedOnOp(bmcslno, mhcode)
    End Function
    Public Function RefundRequestStatus(ByVal oucode As String) As String
        Return _billing.RefundRequestStatus(oucode)
    End Function
    Public Function RefundRequestCount(ByVal bmcslno As String, ByVal mhcode As String) As String
        Return _billing.RefundRequestCount(bmcslno, mhcode)
    End Function
    Public Function BL_BilledDetails(ByVal bmcslno As String) As DataTable
        Return _billing.BL_BilledDetails(bmcslno)
    End Function
    Public Function BL_PrintBilledDetails(ByVal bmcslno As String, ByVal billtype As String) As DataTable
        Return _billing.BL_PrintBilledDetails(bmcslno, billtype)
    End Function
    ''' <summary>
    ''' A caller that omits ipno and erx sends an empty string and False respectively.
    ''' </summary>
    Public Function BL_Patientinfo(ByVal ptno As String, Optional ByVal ipno As String = "", Optional ByVal erx As Boolean = False) As DataTable
        Return _billing.BL_Patientinfo(ptno, ipno, erx)
    End Function
    ''' <summary>
    ''' The print count is typed Integer here, unlike most lookups in this class, which return a
    ''' String or a DataTable.
    ''' </summary>
    Public Function GetPrintCount(ByVal bmcslno As String) As Integer
        Return _billing.GetPrintCount(bmcslno)
    End Function
    Public Function GetOutlet(ByVal oucode As String) As String
        Return _billing.GetOutlet(oucode)
    End Function
    Public Function GetRadOrderNo(ByVal bmcslno As String, ByVal pdcode As String) As DataTable
        Return _billing.GetRadOrderNo(bmcslno, pdcode)
    End Function
    Public Function GetSmcSlnoFromSampleCollection(ByVal BmcSlno As String, ByVal PdCode As String, ByVal MhCode As String, ByVal cnt As String) As DataTable
        Return _billing.GetSmcSlnoFromSampleCollection(BmcSlno, PdCode, MhCode, cnt)
    End Function
    Public Function GetDiscountAmount(ByVal pdcode As String, ByVal bmcslno As String, ByVal mhcode As String) As String
        Return _billing.GetDiscountAmount(pdcode, bmcslno, mhcode)
    End Function
    ''' <summary>
    ''' sTransType defaults to "ALL" rather than to an empty string like the other optional
    ''' arguments. A caller that omits it still sends a non-empty transaction type, while the other
    ''' three filters go through as empty.
    ''' </summary>
    Public Function GetProcedureForRefundRequestApproval(Optional ByVal sFilterConditions As String = "", Optional ByVal mhcode As String = "", Optional ByVal billType As String = "", Optional ByVal ModeCaNCEL As String = "", Optional ByVal sTransType As String = "ALL") As DataTable
        Return _billing.GetProcedureForRefundRequestApproval(sFilterConditions, mhcode, billType, ModeCaNCEL, sTransType)
    End Function
    ''' <summary>
    ''' The whole list of DTOs is passed as one collection, and the Boolean result comes directly
    ''' from the data layer.
    ''' </summary>
    Public Function SaveProcedureApprovalStaus(ByVal ProcList As List(Of RefundRequestDto)) As Boolean
        Return _billing.SaveProcedureApprovalStaus(ProcList)
    End Function
    ''' <summary>
    ''' This function has no As clause, so its declared return type is Object. The DAL result
    ''' reaches callers untyped, and they must cast it themselves.
    ''' </summary>
    Public Function CancelRefundRequest(ByVal ProcList As List(Of RefundRequestDto))
        Return _billing.CancelRefundRequest(ProcList)
    End Function
    ''' <summary>
    ''' This function also has no As clause and returns Object. An omitted sFilterConditions is sent
    ''' as an empty string.
    ''' </summary>
    Public Function GetPendingAdvanceRefund(Optional ByVal sFilterConditions As String = "")
        Return _billing.GetPendingAdvanceRefund(sFilterConditions)
    End Function
End Class
