' Exposes pharmacy store operations as methods of the partial PharmacyStoreBLL class: medicine
' search, quotation and purchase-order lookups and cancellations, reorder-level queries, month-end
' stock processing, print data, canteen returns, PO mail data and medicine approval. Nearly every
' method builds a new PharmacyStoreDAL, passes its arguments through unchanged and in the same
' order, and returns the DAL's result as is. Any filtering, validation and database work therefore
' sits below this layer. The three purchase-order follow-up methods instead call through
' PharmacyStore. No field is read or written here, so as far as this layer goes the methods share
' no state and need no particular call order.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports System.Data.SqlClient

Partial Public Class PharmacyStoreBLL
#Region "MEDICINE SERVICEs"


    '========Nightwatch2010 Purchase CounterCount 23-10-2010============================
#Region "Medicine Search WithCounterCount"

    ''' <summary>
    ''' sFilter and SuCode default to empty strings and reach the DAL as empty strings, so what an
    ''' empty filter means is decided by the DAL, not here.
    ''' </summary>
    Function GetMedicineListForSearch(ByVal stcode As String, Optional ByVal sFilter As String = "", Optional ByVal SuCode As String = "") As DataTable

        ' A fresh DAL object is made on every call and dropped on return, so no DAL instance is
        ' ever shared between two calls of this class.
        Dim _categoryDal As New PharmacyStoreDAL
        Dim _dt As DataTable = _categoryDal.GetMedicineListForSearch(stcode, sFilter, SuCode)
        Return _dt
    End Function
#End Region
    ' =============Cancel manufacturer wise medicine count===================
    Function CheckIfPOIssues(ByVal slno As String)
        ' CheckIfPOIssues has no As clause, so VB gives it a declared return type of Object;
        ' whatever the DAL returns reaches the caller as Object and must be converted there.
        Dim _category As New PharmacyStoreDAL
        Return _category.CheckIfPOIssues(slno)
    End Function
    '========TempGrnCancel or not...==================
    Function CheckTempGrnCancelStatus(ByVal slno As String)
        ' Same Object return as CheckIfPOIssues, with slno forwarded unchanged.
        Dim _category As New PharmacyStoreDAL
        Return _category.CheckTempGrnCancelStatus(slno)
    End Function
    '========TempGrnclosed or Not...=============
    Function CheckTempGrnClosedStatus(ByVal slno As String)
        ' Same shape as the two checks above: Object return, slno forwarded as given.
        Dim _category As New PharmacyStoreDAL
        Return _category.CheckTempGrnClosedStatus(slno)
    End Function

    'NightWatch2010-purchaseReturnlist-20-10-2010
#Region "RetunList"
    Public Function GetPurchaseReturnDataList(ByVal _FromDate As Date, ByVal _ToDate As Date, ByVal _MhCode As String, Optional ByVal _RetNo As String = "", Optional ByVal _SuCode As String = "") As DataTable
        ' The two Date arguments go through as Date values, while _RetNo and _SuCode default to
        ' empty strings when the caller leaves them out.
        Dim _PharmacyStoreDAL As New PharmacyStoreDAL
        Dim _dt As DataTable = _PharmacyStoreDAL.GetPurchaseReturnDataList(_FromDate, _ToDate, _MhCode, _RetNo, _SuCode)
        Return _dt
    End Function
#End Region

    'NightWatch2010-CANCEL MANUFACTURER WISE-19-10-2010
#Region "REMOVE QUNTATIONS"
    Function CancelQuotationManuFacturAndSupplierWise(ByVal QuotSlNo As String, ByVal Reason As String, ByVal UsCode As String, ByVal MHCode As String) As Boolean
        ' The Boolean comes straight from the DAL; nothing here checks Reason, UsCode or MHCode
        ' first, so empty or duplicate values reach the cancel as given.
        Dim _category As New PharmacyStoreDAL
        Return _category.CancelQuotationManuFacturAndSupplierWise(QuotSlNo, Reason, UsCode, MHCode)
    End Function
#End Region

    'NightWatch2010-CANCEL MANUFACTURER WISE-18-10-2010
#Region "QUOTATIONES"
    Public Function GetQutationsAgainstItemSuppAndManuf(ByVal ItemCode As String, ByVal Fdate As Date) As DataTable
        Dim _PharmacyStoreDAL As New PharmacyStoreDAL
        ' Fdate is forwarded as a Date together with ItemCode, with no defaults on either.
        Dim _dt As DataTable = _PharmacyStoreDAL.GetQutationsAgainstItemSuppAndManuf(ItemCode, Fdate)
        Return _dt
    End Function
#End Region

#Region "PO DETAILS OF SPECIFIED NUMBER OF PO BASED ON ITEM CODE"
    ''' <summary>
    ''' numberOfPOToBeListed is a String defaulting to "3", not an Integer, so a caller that omits
    ''' it sends the text "3"; any conversion to a count is left to the DAL.
    ''' </summary>
    Public Function GetLast_N_PurchaseOrderForItems(ByVal ItemCode As String, Optional ByVal numberOfPOToBeListed As String = "3", Optional ByVal stcode As String = "") As DataTable
        Dim _PharmacyStoreDAL As New PharmacyStoreDAL
        Dim _dt As DataTable = _PharmacyStoreDAL.GetLast_N_PurchaseOrderForItems(ItemCode, numberOfPOToBeListed, stcode)
        Return _dt
    End Function
    ''' <summary>
    ''' Takes the same parameters and defaults as GetLast_N_PurchaseOrderForItems and forwards them
    ''' positionally in the same order.
    ''' </summary>
    Public Function GePreviousOrderForItems(ByVal ItemCode As String, Optional ByVal numberOfPOToBeListed As String = "3", Optional ByVal stcode As String = "") As DataTable
        Dim _PharmacyStoreDAL As New PharmacyStoreDAL
        Dim _dt As DataTable = _PharmacyStoreDAL.GePreviousOrderForItems(ItemCode, numberOfPOToBeListed, stcode)
        Return _dt
    End Function

    ''' <summary>
    ''' _pendingPO defaults to "N", so unless the caller passes another value the DAL always
    ''' receives "N" along with the default count "3".
    ''' </summary>
    Public Function GePendingPoDetails(ByVal ItemCode As String, Optional ByVal numberOfPOToBeListed As String = "3", Optional ByVal stcode As String = "", Optional ByVal _pendingPO As String = "N") As DataTable
        Dim _PharmacyStoreDAL As New PharmacyStoreDAL
        Dim _dt As DataTable = _PharmacyStoreDAL.GePendingPoDetails(ItemCode, numberOfPOToBeListed, stcode, _pendingPO)
        Return _dt
    End Function
#End Region

#Region "MEDICINE SERVICEs"

    ''' <summary>
    ''' All five optional filters are Strings defaulting to empty and are passed positionally, so
    ''' reordering parameters here or in the DAL would silently swap filters without a compile
    ''' error.
    ''' </summary>
    Function GetMedicine(ByVal stcode As String, Optional ByVal sFilter As String = "", Optional ByVal SuCode As String = "", Optional ByVal medtype As String = "", Optional ByVal pucslno As String = "", Optional ByVal sWord As String = "") As DataTable
        Dim _categoryDal As New PharmacyStoreDAL
        Dim _dt As DataTable = _categoryDal.GetMedicine(stcode, sFilter, SuCode, medtype, pucslno, sWord)
        Return _dt
    End Function

    ''' <summary>
    ''' SUCODE and ITCODE are both optional and empty by default, so a call with no arguments sends
    ''' two empty strings.
    ''' </summary>
    Function GetItemsFromQutation(Optional ByVal SUCODE As String = "", Optional ByVal ITCODE As String = "") As DataTable
        Dim _categoryDal As New PharmacyStoreDAL
        Dim _dt As DataTable = _categoryDal.GetItemsFromQutation(SUCODE, ITCODE)
        Return _dt
    End Function

    ''' <summary>
    ''' Same optional pair and defaults as GetItemsFromQutation, forwarded in the same order.
    ''' </summary>
    Function GetQutationListForItem(Optional ByVal SUCODE As String = "", Optional ByVal ITCODE As String = "") As DataTable
        Dim _categoryDal As New PharmacyStoreDAL
        Dim _dt As DataTable = _categoryDal.GetQutationListForItem(SUCODE, ITCODE)
        Return _dt
    End Function

    ''' <summary>
    ''' No As clause, so the return type is Object and the caller must convert the DAL's result.
    ''' </summary>
    Function GetGenericInformationFromItem(ByVal itcode As String)
        Dim _Dal As New PharmacyStoreDAL
        Return _Dal.GetGenericInformationFromItem(itcode)
    End Function


    ''' <summary>
    ''' The whole DTO is handed to the DAL, which decides what the Integer result means.
    ''' </summary>
    Function CheckForCancelRequisitionStatus(ByVal _storeReqDto As StoreNewRequisitionDto) As Integer
        Dim _Dal As New PharmacyStoreDAL
        Return _Dal.CheckForCancelRequisitionStatus(_storeReqDto)
    End Function

    'REORDERLEVEL
    Function GetReorderLevel(ByVal itemCode As String, ByVal storeCode As String) As DataTable

        Dim _Dal As New PharmacyStoreDAL
        Return _Dal.GetReorderLevel(itemCode, storeCode)
    End Function
    ''' <summary>
    ''' All five arguments are Strings passed by position, so swapping the req... pair with the
    ''' Desc... pair at a call site compiles and goes unnoticed; the return type is Object.
    ''' </summary>
    Function GetReorderLevelItem(ByVal ReorderLevel As String, ByVal reqMhCode As String, ByVal reqStCode As String, ByVal DescMhCode As String, ByVal DescStcode As String)
        Dim _Dal As New PharmacyStoreDAL()
        Return _Dal.GetReorderLevelItem(ReorderLevel, reqMhCode, reqStCode, DescMhCode, DescStcode)
    End Function

    'NightWatch2010-CANCEL MANUFACTURER WISE-20-10-2010
    Public Function POApprovedList(ByVal Fdate As Date, ByVal Tdate As Date, Optional ByVal stcode As String = "", Optional ByVal hocode As String = "", Optional ByVal sucode As String = "") As DataTable
        ' stcode, hocode and sucode default to empty strings, while Fdate and Tdate are required.
        Dim _PharmacyStoreDAL As New PharmacyStoreDAL
        Dim _dt As DataTable = _PharmacyStoreDAL.POApprovedList(Fdate, Tdate, stcode, hocode, sucode)
        Return _dt
    End Function

    'NightWatch2010-Cancel PO Approval - 20-10-2010
    Function CancelPOApprDisp(ByVal POCSLNO As List(Of POApprove), ByVal appName As String, ByVal OsUser As String, ByVal MachineName As String)
        ' The list and the three identifying strings are forwarded unchanged; with no As clause
        ' the result comes back as Object.
        Dim _PharmacyStoreDAL As New PharmacyStoreDAL
        Return _PharmacyStoreDAL.CancelPOApprDisp(POCSLNO, appName, OsUser, MachineName)
    End Function
    '' Nightwatch2010 CancelIndent
    Function checkIssuetoStoreRequestCancelled(ByVal reqNo As String) As String

        Dim chkDal As New PharmacyStoreDAL
        ' Returns the DAL's String as is; nothing here interprets it.
        Return chkDal.checkIssuetoStoreRequestCancelled(reqNo)

    End Function
    ''' <summary>
    ''' validityDays defaults to 0 and is the only Integer among these arguments; the return type is
    ''' Object because no As clause is given.
    ''' </summary>
    Function GetReorderLevelItemForPO(ByVal ReorderLevel As String, ByVal MhCode As String, ByVal StCode As String, ByVal sucode As String, Optional ByVal validityDays As Integer = 0)
        Dim _Dal As New PharmacyStoreDAL()
        Return _Dal.GetReorderLevelItemForPO(ReorderLevel, MhCode, StCode, sucode, validityDays)
    End Function

    Function checkPendingPoBasedOnReorderLevel(ByVal stcode As String, ByVal sucode As String, ByVal mhcode As String) As Integer
        ' Returns the DAL's Integer unchanged for the stcode, sucode and mhcode combination.
        Dim _dal As New PharmacyStoreDAL
        Return _dal.checkPendingPoBasedOnReorderLevel(stcode, sucode, mhcode)
    End Function
    ''' <summary>
    ''' Four String keys are passed by position, so itcode, docno, doctype and itcslno must be given
    ''' in exactly this order.
    ''' </summary>
    Function GetGRNQtyAndFreeQty(ByVal itcode As String, ByVal docno As String, ByVal doctype As String, ByVal itcslno As String) As DataTable
        Dim _GetGRNQtyAndFreeQty As New PharmacyStoreDAL
        Return _GetGRNQtyAndFreeQty.GetGRNQtyAndFreeQty(itcode, docno, doctype, itcslno)
    End Function
    'permormance-GRN
    Function GetAlternateMedicineDetailsForIssue(ByVal stcode As String, Optional ByVal sFilter As String = "", Optional ByVal SuCode As String = "", Optional ByVal itemCode As String = "") As DataTable
        Dim _Dal As New PharmacyStoreDAL
        ' itemCode is optional here, so when omitted the DAL receives an empty string alongside
        ' the other filters.
        Dim _dt As DataTable = _Dal.GetAlternateMedicineDetailsForIssue(stcode, sFilter, SuCode, itemCode)
        Return _dt
    End Function
#End Region

#Region "PODetails"

    ''' <summary>
    ''' The PO serial number goes through untouched and the DAL's table is returned directly.
    ''' </summary>
    Function GetPOApprovalDetails(ByVal POSerialNo As String) As DataTable
        Dim _PharmacyStoreDAL As New PharmacyStoreDAL
        Return _PharmacyStoreDAL.GetPOApprovalDetails(POSerialNo)
    End Function

#End Region
#Region "MONTHLY STOCK PROCESSING "

    ''' <summary>
    ''' For Month End Process
    ''' </summary>
    ''' <param name="sFilterConditions"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>

    Function GetMonthlyStockOutletDetails(Optional ByVal sFilterConditions As String = "", Optional ByVal sFilterConditions1 As String = "") As DataTable
        Dim _PharmacyStoreDAL As New PharmacyStoreDAL
        ' Both filter strings are passed through exactly as the caller built them; this layer
        ' neither builds nor checks them, and both default to empty.
        Return _PharmacyStoreDAL.GetMonthlyStockOutletDetails(sFilterConditions, sFilterConditions1)
    End Function

    Function GetMonthlyStockStoreDetails(Optional ByVal sFilterConditions As String = "") As DataTable
        Dim _PharmacyStoreDAL As New PharmacyStoreDAL
        ' Single-filter counterpart of GetMonthlyStockOutletDetails, with sFilterConditions empty
        ' by default.
        Return _PharmacyStoreDAL.GetMonthlyStockStoreDetails(sFilterConditions)
    End Function
    ''' <summary>
    ''' For Month End Validation
    ''' </summary>
    ''' <param name="sCode"></param>
    ''' <param name="sType"></param>
    ''' <param name="opendate"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function ValidateStoreorOutlet(ByVal sCode As String, ByVal sType As String, ByVal opendate As Date, ByVal mhCode As String, Optional ByVal processdate As Date = Nothing) As Object
        ' When processdate is omitted, its Nothing default for a Date is Date.MinValue, so the DAL
        ' receives that value rather than a null; the result is returned as Object.
        Dim _PharmacyStoreDAL As New PharmacyStoreDAL
        Return _PharmacyStoreDAL.ValidateStoreorOutlet(sCode, sType, opendate, mhCode, processdate)
    End Function
    ''' Added For Getting Next Date
    ''' <summary>
    ''' For Month End Processing
    ''' </summary>
    ''' <param name="procesdate"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>

    Function LastDate(ByVal procesdate As Date) As Date
        ' The returned Date is whatever the DAL works out from procesdate; no date arithmetic
        ' happens in this layer.
        Dim _PharmacyStoreDAL As New PharmacyStoreDAL
        Return _PharmacyStoreDAL.LastDate(procesdate)
    End Function

    ''' For Month End Processing
    Function MonthlyStockProcessing(ByVal _PharmacyStoreDTO As PharmacyStoreDTO) As String
        ' The whole DTO is handed over and the DAL's String result is returned unchanged.
        Dim _PharmacyStoreDAL As New PharmacyStoreDAL
        Return _PharmacyStoreDAL.MonthlyStockProcessing(_PharmacyStoreDTO)
    End Function
#End Region


#Region "ITEMWISEREORDERLEVELUPDATION"
    Public Function GetItemwiseReorderUpdation(ByVal StoreCode As String, ByVal MedCat As String) As DataTable
        ' StoreCode and MedCat are both required and forwarded as given.
        Dim _PharmacyStoreDAL As New PharmacyStoreDAL
        Return _PharmacyStoreDAL.GetItemwiseReorderUpdation(StoreCode, MedCat)
    End Function
#End Region


    Function GetMedicineByItemCode(ByVal itCode As String, ByVal stcode As String) As DataTable
        ' itCode comes before stcode here, the reverse of GetMedicine's leading stcode, so
        ' argument order needs care at call sites.
        Dim _categoryDal As New PharmacyStoreDAL
        Dim _dt As DataTable = _categoryDal.GetMedicineByItemCode(itCode, stcode)
        Return _dt
    End Function
    Function GetRacklist(Optional ByVal SearchVal As String = "") As DataTable
        ' SearchVal defaults to an empty string when omitted.
        Dim _Dal As New PharmacyStoreDAL
        Return _Dal.GetRacklist(SearchVal)
    End Function

    Function CancelIndent(ByVal incslno As String, ByVal itemcode As String, ByVal nQty As Double, ByVal incCanremarks As String) As Boolean

        Dim _Dal As New PharmacyStoreDAL
        ' nQty is a Double forwarded without any range check, so zero or negative quantities reach
        ' the DAL as given.
        Return _Dal.CancelIndent(incslno, itemcode, nQty, incCanremarks)
    End Function

    Function GetPODetailsfromPOPrint(ByVal PUCSLNO As String) As DataTable

        Dim _pdal As New PharmacyStoreDAL
        ' PUCSLNO is forwarded unchanged and the print table is returned directly.
        Return _pdal.GetPODetailsfromPOPrint(PUCSLNO)


    End Function
    '''' ====================== 25-10-2010 for avoid same month POPrint
    Function CheckMonthlyProcessExists(ByVal StCode As String, ByVal TranDate As Date, Optional ByVal sType As String = "") As Integer
        Dim _PharmacyStoreDAL As New PharmacyStoreDAL
        ' sType defaults to empty; the Integer result comes straight from the DAL.
        Return _PharmacyStoreDAL.CheckMonthlyProcessExists(StCode, TranDate, sType)
    End Function
    Function GetReturnStatementForPrint(ByVal CrSlno As String) As DataTable
        ' CrSlno is forwarded unchanged.
        Dim dal As New PharmacyStoreDAL()
        Return dal.GetReturnStatementForPrint(CrSlno)
    End Function
    'Nightwatch2010[Nov 4] StoreIssue Details Print
    Function GetStoreIssueDetailsPrint(ByVal SicSlno As String, Optional ByVal _sFrom As String = "") As DataTable
        Dim _PharmacyStoreDAL As New PharmacyStoreDAL

        ' _sFrom defaults to an empty string when the caller leaves it out.
        Return _PharmacyStoreDAL.GetStoreIssueDetailsPrint(SicSlno, _sFrom)
    End Function
    'Nightwatch2010[Nov 4] StoreIssueDeptWise Details Print
    Function GetDeptWiseIssueDetailsPrint(ByVal Imc_slno As String) As DataTable
        Dim _PharmacyStoreDAL As New PharmacyStoreDAL

        ' Imc_slno is forwarded unchanged.
        Return _PharmacyStoreDAL.GetDeptWiseIssueDetailsPrint(Imc_slno)
    End Function

    'Nightwatch2010 Nov5 POPayment
    Function GetPoPayment(Optional ByVal SearchVal As String = "") As DataTable
        Dim Dal As New PharmacyStoreDAL
        ' SearchVal defaults to an empty string when omitted.
        Return Dal.GetPoPayment(SearchVal)
    End Function
    'Nightwatch2010Nov6 Purchase order Follow up
    Function GetPurchaseOrderListFollowup(ByVal StCode As String, ByVal DateFrm As Date, ByVal DateTo As Date, ByVal itCode As String, ByVal suCode As String) As DataTable
        ' This method and the next two call PharmacyStore directly rather than building a
        ' PharmacyStoreDAL for the call.
        Return PharmacyStore.GetPurchaseOrderListFollowup(StCode, DateFrm, DateTo, itCode, suCode)
    End Function

    'Nightwatch2010 Nov6 Purchase Order Follow up Item
    Function GetPurchaseOrderFollowupItem(ByVal pocSlno As String, ByVal itCode As String, ByVal stCode As String) As DataTable
        ' The three keys are passed to PharmacyStore in the same order they are declared here.
        Return PharmacyStore.GetPurchaseOrderFollowupItem(pocSlno, itCode, stCode)
    End Function

    Function UpdateFollowup(ByVal pocSlno As String, ByVal sRemarks As String, ByVal dDeldate As Date, ByVal itCode As String, Optional ByVal ItemList As List(Of PurchaseOrderDetailDTO) = Nothing) As Boolean
        ' ItemList defaults to Nothing and is forwarded as Nothing when omitted, so the callee
        ' sees no list rather than an empty one.
        Return PharmacyStore.UpdateFollowup(pocSlno, sRemarks, dDeldate, itCode, ItemList)
    End Function
    Function GetCanteenOutletCode() As DataTable
        Dim pharDal As New PharmacyStoreDAL
        ' Takes no arguments and returns the DAL's table as is.
        Return pharDal.GetCanteenOutletCode()
    End Function
    Function GetStoreReturn_mediware(Optional itcode As String = "") As DataTable
        Dim _categoryDal As New PharmacyStoreDAL
        ' itcode is optional and defaults to an empty string.
        Dim _dt As DataTable = _categoryDal.GetStoreReturn_mediware(itcode)
        Return _dt
    End Function
    Function GetStockReturnDetails(ByVal slNo As String, ByVal RefNO As String) As DataTable
        Dim sDal As New PharmacyStoreDAL
        ' slNo and RefNO are both Strings passed by position.
        Return sDal.GetStockReturnDetails(slNo, RefNO)
    End Function
    'Added to add Validation in issue add of the staffcanteenissue screen
    Function GetItemDetails(itcode As String, sicslno As String, doctype As String, docno As String, itemslno As String) As DataTable
        Dim sDal As New PharmacyStoreDAL
        ' All five keys are required Strings passed by position, so their order must match the
        ' DAL's.
        Return sDal.GetItemDetails(itcode, sicslno, doctype, docno, itemslno)
    End Function

    Function GetOutletstock(ByVal oucode As String) As String
        Dim Dal As New PharmacyStoreDAL
        ' Returns a String from the DAL, not a table.
        Return Dal.GetOutletstock(oucode)
    End Function
    Function SaveCanteenReturn(ByVal _pharstoreList As List(Of StoreReturnMedMasterDTO), Optional ByVal Type As String = "") As Object
        Dim _pharstoreDAL As New PharmacyStoreDAL
        ' Type defaults to empty and the result comes back as Object.
        Return _pharstoreDAL.SaveCanteenReturn(_pharstoreList, Type)
    End Function
    '' Item list in Purchase Order Without Quotation
    Function GetINDENTSitemDetailsNoQuotation(ByVal STCODE As String, ByVal SUCODE As String, ByVal MFCODE As String) As DataTable
        Dim _PharmacyStoreDAL As New PharmacyStoreDAL
        ' STCODE, SUCODE and MFCODE are all required here.
        Dim dt As DataTable = _PharmacyStoreDAL.GetINDENTSitemDetailsNoQuotation(STCODE, SUCODE, MFCODE)
        Return dt
    End Function

    ''To update mail text on update of mail

    Public Function UpdateMailData(ByVal poSlno As String, ByVal sMailData As String) As Boolean

        ' Stores sMailData against poSlno; the Boolean comes straight from the DAL.
        Dim _Dal As New PharmacyStoreDAL
        Return _Dal.UpdateMailData(poSlno, sMailData)

    End Function

    Public Function UpdateSendMailFlag(ByVal poSlno As String) As Boolean

        ' Only poSlno is passed, so which flag value gets written is decided entirely by the DAL.
        Dim _Dal As New PharmacyStoreDAL
        Return _Dal.UpdateSendMailFlag(poSlno)

    End Function

    Public Function GetMailData(ByVal pocSlno As String) As DataTable

        Dim _Dal As New PharmacyStoreDAL
        ' Reads back, by pocSlno, the data that UpdateMailData writes by poSlno.
        Return _Dal.GetMailData(pocSlno)

    End Function
    ''MedicineApproval
    Function MedicineListforApproval(Optional ByVal _From As String = "", Optional ByVal sDocode As String = "", Optional ByVal nSlno As Integer = 0) As DataTable
        Dim _PharmacyStoreDAL As New PharmacyStoreDAL
        ' nSlno is an Integer defaulting to 0, while _From and sDocode default to empty strings.
        Dim dt As DataTable = _PharmacyStoreDAL.MedicineListforApproval(_From, sDocode, nSlno)
        Return dt
    End Function

    Function UpdateMedApproval(ByVal NRNSLNO As List(Of MedApprove)) As Boolean
        Dim _category As New PharmacyStoreDAL
        ' Takes the same List(Of MedApprove) as DeleteMedApproval and returns the DAL's Boolean.
        Return _category.UpdateMedApproval(NRNSLNO)
    End Function
    Function DeleteMedApproval(ByVal NRNSLNO As List(Of MedApprove)) As Boolean
        Dim _category As New PharmacyStoreDAL
        ' Takes the same list type as UpdateMedApproval; the DAL decides what is deleted.
        Return _category.DeleteMedApproval(NRNSLNO)
    End Function
    '''''/ Function for Work order  
    Function GetWorkOrderList(ByVal sPocSlno As String) As DataTable
        Dim _PharmacyStoreDAL As New PharmacyStoreDAL
        ' sPocSlno is required and forwarded unchanged.
        Dim dt As DataTable = _PharmacyStoreDAL.GetWorkOrderList(sPocSlno)
        Return dt
    End Function
    Function GetWorkOrderMedicine(Optional ByVal Word As String = "", Optional ByVal ItcSlno As String = "") As DataTable
        Dim _PharmacyStoreDAL As New PharmacyStoreDAL
        ' Both Word and ItcSlno are optional and default to empty strings.
        Dim dt As DataTable = _PharmacyStoreDAL.GetWorkOrderMedicine(Word, ItcSlno)
        Return dt
    End Function

    Public Function GetWOPOAmount(ByVal PocSlno As String) As Decimal
        Dim _PharmacyStoreDAL As New PharmacyStoreDAL
        ' Returns a Decimal amount from the DAL for the given PocSlno.
        Return _PharmacyStoreDAL.GetWOPOAmount(PocSlno)
    End Function
#End Region
End Class
