Imports System.Web.UI.WebControls

Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports System.Reflection
Imports System.Text.RegularExpressions

Partial Public Class PharmacyStoreBLL

    ''' <summary>
    ''' The master and detail lookups below take the same Quslno value.
    ''' </summary>
    Public Function GetManufAndSupplierWiseQutationMasterData(ByVal Quslno As String) As DataTable
        Return (New PharmacyStoreDAL).GetManufAndSupplierWiseQutationMasterData(Quslno)
    End Function


    ''' <summary>
    ''' This uses the same Quslno as the master lookup above.
    ''' </summary>
    Public Function GetManufAndSupplierWiseQutationDetailData(ByVal Quslno As String) As DataTable
        Return (New PharmacyStoreDAL).GetManufAndSupplierWiseQutationDetailData(Quslno)
    End Function

    Public Function GetSavedManufAndSupplierWiseQuotations(ByVal Filter As String, ByVal StCode As String, ByVal MhCode As String) As DataTable
        Return (New PharmacyStoreDAL).GetSavedManufAndSupplierWiseQuotations(Filter, StCode, MhCode)
    End Function

    ''' <summary>
    ''' Get the Generic list for filtering Selection Process.
    ''' </summary>
    ''' <returns></returns>
    Public Function GetGeneric(Optional SearchVal As String = "") As DataTable
        ' An omitted SearchVal is passed on as an empty string, not Nothing.
        Return (New PharmacyStoreDAL).GetGeneric(SearchVal)
    End Function

    ''' <summary>
    '''  Get Selection Process levels grid.
    ''' </summary>
    ''' <param name="fromDate"></param>
    ''' <param name="toDate"></param>
    ''' <param name="LevelType"></param>
    ''' <param name="GenericCount"></param>
    ''' <returns></returns>
    Public Function GetSelectionProcessLevels(fromDate As Date, toDate As Date, LevelType As String, GenericCount As Integer, genericCode As String) As DataTable
        Return (New PharmacyStoreDAL).GetSelectionProcessLevels(fromDate, toDate, LevelType, GenericCount, genericCode)
    End Function

    ''' <summary>
    '''  Save selction process
    ''' </summary>
    ''' <param name="selectionProcessList"></param>
    ''' <param name="UserCode"></param>
    ''' <param name="LevelType"></param>
    ''' <returns></returns>
    Public Function SaveSelectionProcessLevels(ByVal selectionProcessList As System.Collections.Generic.List(Of Cylaza.Sysatro.CAS.Core.SelectionProcessLevelsDTO), ByVal UserCode As String, ByVal LevelType As String)
        ' No return type is declared, so the result is typed Object. Callers must convert whatever
        ' the data layer returns.
        Return (New PharmacyStoreDAL).SaveSelectionProcessLevels(selectionProcessList, UserCode, LevelType)
    End Function

#Region "Quotation Comparison Status Report"
    ''' <summary>
    ''' Get quotation serial number. Incremented before saving.
    ''' </summary>
    ''' <param name="_ST_CODE"></param>
    ''' <returns></returns>
    Public Function SelectSlNo(ByVal _ST_CODE As String)
        ' No return type is declared, so the serial number comes back as Object and must be
        ' converted by the caller.
        Return (New PharmacyStoreDAL).SelectSlNo(_ST_CODE)
    End Function


    ''' <summary>
    '''  Confirm Quotation
    ''' </summary>
    ''' <param name="Store"></param>
    ''' <returns></returns>
    Public Function ConfirmQuotationSupOrManufWise(ByVal Store As String)
        ' No return type is declared, so the confirmation result comes back as Object.
        Return (New PharmacyStoreDAL).ConfirmQuotationSupOrManufWise(Store)
    End Function

#End Region

#Region "Quotation Conversion"

    ''' <summary>
    '''  Get all the details for grid display
    ''' </summary>
    ''' <param name="MHCODE"></param>
    ''' <param name="FrmDate"></param>
    ''' <param name="ToDate"></param>
    ''' <returns></returns>
    Public Function GetData_QuotationConversion(ByVal MHCODE As String, ByVal FrmDate As Date, ByVal ToDate As Date) As DataTable
        Return (New PharmacyStoreDAL).GetData_QuotationConversion(MHCODE, FrmDate, ToDate)
    End Function

    ''' <summary>
    '''  Save the quotation conversiond details selected
    ''' </summary>
    ''' <param name="_Suppliers"></param>
    ''' <param name="_Manufs"></param>
    ''' <returns></returns>
    Public Function SaveQuotationConversion(ByVal _Suppliers As String, ByVal _Manufs As String) As Boolean
        Return (New PharmacyStoreDAL).SaveQuotationConversion(_Suppliers, _Manufs)
    End Function
#End Region

#Region "PO Conversion"
    ''' <summary>
    '''  Get list for PO Conversion.
    ''' </summary>
    ''' <param name="MHCODE"></param>
    ''' <param name="Store"></param>
    ''' <param name="FrmDate"></param>
    ''' <param name="ToDate"></param>
    ''' <returns></returns>
    Public Function GetPOConversionMastListData(ByVal MHCODE As String, ByVal Store As String, Optional ByVal FrmDate As Date = Nothing, Optional ByVal ToDate As Date = Nothing) As DataTable
        ' An omitted date arrives as Nothing, which for a Date is DateTime.MinValue. The data
        ' layer cannot tell an omitted date from a caller passing that same value.
        Return (New PharmacyStoreDAL).GetPOConversionMastListData(MHCODE, Store, FrmDate, ToDate)
    End Function


    ''' <summary>
    '''  Get itemdetail wise deatail for selected PO generation.
    ''' </summary>
    ''' <param name="QUC_SLNO"></param>
    ''' <returns></returns>
    Public Function GetPOConversionDetailListData(ByVal QUC_SLNO As String) As DataTable
        Return (New PharmacyStoreDAL).GetPOConversionDetailListData(QUC_SLNO)
    End Function

    ''' <summary>
    '''  Save Selected PO Generation
    ''' </summary>
    ''' <param name="_POmasterList"></param>
    ''' <returns></returns>
    Public Function SavePOconversion(ByVal _POmasterList As List(Of POconversionMastDto)) As Boolean
        ' The whole list of PO masters is saved by one data-layer call. The single Boolean result
        ' covers the batch.
        Return (New PharmacyStoreDAL).SavePOconversion(_POmasterList)
    End Function

#End Region

    ''' <summary>
    '''  Get margine ranges.
    ''' </summary>
    ''' <param name="StCode"></param>
    ''' <returns></returns>
    Public Function GetMargineRanges(ByVal StCode As String) As DataTable
        Return (New PharmacyStoreDAL).GetMargineRanges(StCode)
    End Function

    ''' <summary>
    '''  Check if hospital is multihospital
    ''' </summary>
    ''' <param name="HoCode"></param>
    ''' <returns></returns>
    Public Function GetMultiHostpitalCheck(ByVal HoCode As String) As String
        ' The public name is spelled differently from the data-layer method it calls. Search for
        ' both spellings when tracing usages.
        Return (New PharmacyStoreDAL).GetMultiHospitalCheck(HoCode)
    End Function

    ''' <summary>
    '''  Get Clinic
    ''' </summary>
    ''' <returns></returns>
    Public Function GetClinic() As DataTable
        Return (New PharmacyStoreDAL).GetClinic()
    End Function

    ''' <summary>
    '''  Get Single Hospital Name
    ''' </summary>
    Public Function GetSingleHospitalName()
        ' No return type is declared, so the hospital name comes back as Object and must be
        ' converted by the caller.
        Return (New PharmacyStoreDAL).GetSingleHospitalName()
    End Function

#Region "via Form Name (StoreCancelRemarkParameterCheck)"
    ''' <summary>
    ''' Via Form Name (StoreCancelRemarkParameterCheck)
    ''' </summary>
    ''' <param name="HoCode"></param>
    ''' <returns></returns>
    Public Function GetCancelRemarkParameter(ByVal HoCode As String) As String
        Return (New PharmacyStoreDAL).GetCancelRemarkParameter(HoCode)
    End Function

    ''' <summary>
    ''' Via Form Name (StoreCancelRemarkMaster)
    ''' </summary>
    ''' 
    ''' <returns></returns>
    Public Function GetCancelReasonMaster(Optional type As Char = "S") As DataTable
        ' type is a single Char. "S" is passed when the caller gives none.
        Return (New PharmacyStoreDAL).GetCancelReasonMaster(type)
    End Function
#End Region

#Region "via Form Name ('StockVerification'.)"
    ''' <summary>
    ''' Via Form Name (StockVerification)
    ''' </summary>
    ''' <param name="StoreCode"></param>
    ''' <param name="ItemCode"></param>
    ''' <returns></returns>
    Public Function GetNilQtyBatchesByItemCode(ByVal StoreCode As String, ByVal ItemCode As String) As DataTable

        Return (New PharmacyStoreDAL).GetNilQtyBatchesByItemCode(StoreCode, ItemCode)
    End Function
    ''' <summary>
    ''' Via Form Name (StockVerification)
    ''' </summary>
    ''' <param name="_lstStockVerificationDto"></param>
    ''' <returns></returns>
    Public Function SaveStockVerification(ByVal _lstStockVerificationDto As List(Of StockVerificationDto)) As Boolean
        ' All verification rows are handed over together. One Boolean reports the outcome for the
        ' whole list.
        Return (New PharmacyStoreDAL).SaveStockVerification(_lstStockVerificationDto)
    End Function
    ''' <summary>
    ''' Via Form Name (StockVerification)
    ''' </summary>
    ''' <param name="Itcode"></param>
    ''' <returns></returns>
    Public Function GetItemDetailsByItCode(ByVal Itcode As String) As DataTable
        Return (New PharmacyStoreDAL).GetItemDetailsByItCode(Itcode)
    End Function
    ''' <summary>
    ''' Via Form Name (StockVerificationHistory)
    ''' </summary>
    ''' <param name="StCode"></param>
    ''' <param name="sFromDate"></param>
    ''' <param name="sToDate"></param>
    ''' <param name="sItCode"></param>
    ''' <returns></returns>
    Public Function GetStockVerifiedHistory(ByVal StCode As String, ByVal sFromDate As String, ByVal sToDate As String, ByVal sItCode As String) As DataTable
        ' The dates are passed through as strings without any parsing here. Their format must be
        ' the one the data layer expects.
        Return (New PharmacyStoreDAL).GetStockVerifiedHistory(StCode, sFromDate, sToDate, sItCode)
    End Function
#End Region


#Region "SR Marking"

    ''' <summary>
    ''' Get Master Data For SR Marking
    ''' </summary>
    ''' <param name="St_Code"></param>
    ''' <returns>Datatable</returns>
    ''' <remarks></remarks>
    Public Function GetMasterDataForSRMarking(ByVal St_Code As String) As DataTable
        Return (New PharmacyStoreDAL).GetMasterDataForSRMarking(St_Code)
    End Function
#End Region

    ''' <summary>
    ''' For GRN
    ''' </summary>
    ''' <param name="POCSLNO">Get Other Charge Details by PO SLNO </param>
    ''' <returns></returns>
    Public Function GetOtherChargeData(ByVal POCSLNO As String, Optional ByVal Type As Char = "E") As List(Of OtherChargesData)
        ' Type is a single Char, and "E" is passed when none is given. The result is a typed list,
        ' not a DataTable.
        Return (New PharmacyStoreDAL).GetOtherChargeData(POCSLNO, Type)
    End Function

    ''' <summary>For Staff Master</summary>
    ''' <param name="POCSLNO"></param>
    ''' <param name="Type"></param>
    ''' <returns></returns>
    Public Function GetCommonOtherChargeData(ByVal POCSLNO As String, Optional ByVal Type As Char = "E") As DataTable
        ' This takes the same arguments as GetOtherChargeData but returns a DataTable instead of a
        ' typed list.
        Return (New PharmacyStoreDAL).GetCommonOtherChargeData(POCSLNO, Type)
    End Function

#Region "GRN Approval/Dispatch/Issue  " '2

    ''' <summary>
    ''' Function used for Update  GRN Approve
    ''' </summary>
    ''' <returns></returns>
    Public Function GetGRNListForApproal(ByVal StoreCode As String, type As String, Optional grnDispatchCheck As Boolean = False) As DataTable
        Return (New PharmacyStoreDAL).GetGRNListForApproal(StoreCode, type, grnDispatchCheck)
    End Function

    ''' <summary>
    ''' Used for Approve details in Dispatch in Grid View
    ''' </summary>
    ''' <param name="PUCSLNO"></param>
    ''' <param name="STCODE"></param>
    ''' <returns></returns>
    Public Function GetGrnApprovalItemDetails(ByVal PUCSLNO As String, ByVal STCODE As String) As DataTable
        Return (New PharmacyStoreDAL).GetGrnApprovalItemDetails(PUCSLNO, STCODE)
    End Function

    ''' <summary>
    ''' Get purc ordering data by Updating the GRN 'A' - Approved and 'D' - Dispatched
    ''' </summary>
    ''' <param name="PUCSLNO"></param>
    ''' <param name="STCODE"></param>
    ''' <param name="type"></param>
    ''' <returns></returns>
    Public Function UpdateGrnApprDisp(ByVal PUCSLNO As List(Of GRnApprovDispatch), ByVal STCODE As String, type As String, Optional _STOCKAFTERAPPROVAL As String = "N") As Boolean
        ' The whole list goes to the data layer in one call, and one Boolean answers for all of
        ' it, not for each GRN. _STOCKAFTERAPPROVAL is "N" when omitted.
        Return (New PharmacyStoreDAL).UpdateGrnApprDisp(PUCSLNO, STCODE, type, _STOCKAFTERAPPROVAL)
    End Function
#End Region

#Region "GRN Details  " '3

    ''' <summary>
    ''' Get Batch wise Other Charges Details 
    ''' </summary>
    ''' <param name="PUC_SLNO"></param>
    ''' <param name="ITC_SLNO"></param>
    ''' <param name="IT_CODE"></param>
    ''' <param name="PDC_TYPE"></param>
    ''' <returns></returns>
    Public Function GetBatchWiseOtherCharges(ByVal PUC_SLNO As String, ByVal ITC_SLNO As String, ByVal IT_CODE As String, ByVal PDC_TYPE As String) As DataTable
        Return (New PharmacyStoreDAL).GetBatchWiseOtherCharges(PUC_SLNO, ITC_SLNO, IT_CODE, PDC_TYPE)
    End Function

    Public Function GetCommonOtherCharges(ByVal PUC_SLNO As String) As DataTable
        Return (New PharmacyStoreDAL).GetCommonOtherCharges(PUC_SLNO)
    End Function



#End Region


#Region "Batch Details " '4

    ''' <summary>
    ''' For Checking the Itc Flag is added or not while entering a Batch
    ''' </summary>
    ''' <param name="GrcSlno"></param>
    ''' <param name="ITC_SLNO"></param>
    ''' <param name="StoreCode"></param>
    ''' <param name="ItemCode"></param>
    ''' <returns></returns>
    Public Function CheckingItcFlagOnBatchAdding(ByVal GrcSlno As String, ByVal ITC_SLNO As String, ByVal StoreCode As String, ByVal ItemCode As String) As String
        Return (New PharmacyStoreDAL).CheckingItcFlagOnBatchAdding(GrcSlno, ITC_SLNO, StoreCode, ItemCode)
    End Function

#End Region

#Region "GRN Qty Conversion"
    ''' <summary>
    ''' Get Pack Strip Quantity for GRN
    ''' </summary>
    ''' <param name="ItcCodes"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetPackStripQty(ByVal ItcCodes As String) As DataTable
        Return (New PharmacyStoreDAL).GetPackStripQty(ItcCodes)
    End Function
#End Region

#Region "STORE ISSUE"

    ''' <summary>
    ''' Get Details  For the Issue Grid
    ''' </summary>
    ''' <param name="stcode"></param>
    ''' <param name="sFilter"></param>
    ''' <param name="SuCode"></param>
    ''' <param name="sfrom"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetMedicineDetailsForIssue(ByVal stcode As String, Optional ByVal sFilter As String = "", Optional ByVal SuCode As String = "", Optional ByVal sFrom As String = "") As DataTable
        ' Every omitted filter is passed on as an empty string, never as Nothing.
        Return (New PharmacyStoreDAL).GetMedicineDetailsForIssue(stcode, sFilter, SuCode, sFrom)
    End Function

#End Region

#Region "PO Details"


    ''' <summary>
    ''' PO Item Wise Other Charges
    ''' </summary>
    ''' <param name="POC_SLNO"></param>
    ''' <param name="IT_CODE"></param>
    ''' <returns></returns>
    Public Function GetPOItemWiseOtherCharges(ByVal POC_SLNO As String, ByVal IT_CODE As String) As DataTable
        Return (New PharmacyStoreDAL).GetPOItemWiseOtherCharges(POC_SLNO, IT_CODE)
    End Function

#Region "PO Common Charges  Staff Master"

    Public Function GetPOCommonOtherCharges(ByVal POC_SLNO As String) As DataTable
        Return (New PharmacyStoreDAL).GetPOCommonOtherCharges(POC_SLNO)
    End Function

#End Region

#End Region

#Region "Store to Store Issue"
    ''' <summary>
    ''' GET Store to Store Issue Details
    ''' </summary>
    ''' <param name="SicSlno"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetStoreToStoreIssueDetails(ByVal SicSlno As String, Optional ByVal ST_CODE As String = "", Optional ByVal amountType As String = "M") As DataTable
        ' ST_CODE is an empty string when omitted, and amountType is "M". Both reach the data
        ' layer as they are.
        Return (New PharmacyStoreDAL).GetStoreToStoreIssueDetails(SicSlno, ST_CODE, amountType)

    End Function
#End Region

#Region "Store Issue Cancellation"
    ''' <summary>
    ''' to get item name 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetItemName(ByVal Itemcode As String) As DataTable
        Return (New PharmacyStoreDAL).GetItemName(Itemcode)
    End Function


#End Region
#Region "Store Issue Cancellation"
    ''' <summary>
    ''' An omitted SearchVal reaches the data layer as an empty string.
    ''' </summary>
    Public Function GetMedicineGroups(Optional ByVal SearchVal As String = "") As DataTable
        Return (New PharmacyStoreDAL).GetMedicineGroups(SearchVal)
    End Function

    ''' <summary>
    ''' An omitted SearchVal reaches the data layer as an empty string.
    ''' </summary>
    Public Function GetMedicineCategory(Optional ByVal SearchVal As String = "") As DataTable
        Return (New PharmacyStoreDAL).GetMedicineCategory(SearchVal)
    End Function

    ''' <summary>
    '''  Pharmacy store - purchase return master
    ''' </summary>
    ''' <param name="PurSlNo"></param>
    ''' <returns></returns>
    Public Function GetPurchaseReturnMasterforPrint(PurSlNo As String) As DataTable
        Return (New PharmacyStoreDAL).GetPurchaseReturnMasterforPrint(PurSlNo)
    End Function

    ''' <summary>
    '''  Get Issue Search Details
    ''' </summary>
    ''' <param name="StoreCode"></param>
    ''' <param name="FromDate"></param>
    ''' <param name="ToDate"></param>
    ''' <returns></returns>
    Public Function GetStoreIssueSearchDetails(ByVal StoreCode As String, ByVal FromDate As String, ByVal ToDate As String) As DataTable
        ' FromDate and ToDate stay strings all the way through this layer. No conversion or range
        ' check is done before the call.
        Return (New PharmacyStoreDAL).GetStoreIssueSearchDetails(StoreCode, FromDate, ToDate)
    End Function

#End Region

    ''' <summary>
    ''' Get medicine stock from store
    ''' </summary>
    ''' <param name="Str_StoreCode"></param>
    ''' <param name="sWord">Item Search Keyword</param>
    ''' <param name="McCode">Medicine Category Code</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function MedStockFromStore(ByVal Str_StoreCode As String, Optional ByVal McCode As String = "", Optional ByVal sWord As String = "", Optional ByVal Mode As String = "", Optional ByVal ReqHoCode As String = "", Optional ByVal sFromStCode As String = "") As DataTable
        ' The optional arguments default to empty strings. They are passed on in the order McCode,
        ' sWord, Mode, ReqHoCode, sFromStCode, which differs from the order of the doc comment's
        ' params.
        Return (New PharmacyStoreDAL).MedStockFromStore(Str_StoreCode, McCode, sWord, Mode, ReqHoCode, sFromStCode)
    End Function

#Region "Item Master Enquiry"

    ''' <summary>
    ''' Get Item Details For View 
    ''' </summary>
    ''' <param name="ItemCode"></param>
    ''' <param name="StoreCode"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetItemMasterEnquiry(ByVal ItemCode As String, ByVal StoreCode As String) As DataTable

        Return (New PharmacyStoreDAL).GetItemMasterEnquiry(ItemCode, StoreCode)

    End Function

#End Region

    ''' <summary>
    ''' Get Requested Item list
    ''' </summary>
    ''' <param name="_storeReqDto"></param>
    ''' <returns></returns>
    Public Function GetRequestedItemList(_storeReqDto As StoreNewRequisitionDto) As DataTable
        ' Only one target code reaches the data layer. When StoreRqtTo, after trimming, is exactly
        ' "P", the store code is blanked and the pharmacy code kept. Any other value, including an
        ' empty one, blanks the pharmacy code instead. StoreRqtTo must not be Nothing, because
        ' Trim is called on it.
        If _storeReqDto.StoreRqtTo.Trim = "P" Then
            _storeReqDto.StoreCode = ""
        Else
            _storeReqDto.PharmCode = ""
        End If
        ' Trim returns a new string that is not stored back, so StoreRqtTo still reaches the data
        ' layer exactly as the caller set it, surrounding spaces included.
        Return New PharmacyStoreDAL().GetRequestedItemList(_storeReqDto)
    End Function

    ''' <summary>
    ''' Get Is Batch Required For Item
    ''' </summary>
    ''' <param name="ItemCode"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetIsBatchRequired(ByVal ItemCode As String) As String

        Return (New PharmacyStoreDAL).GetIsBatchRequired(ItemCode)
    End Function

#Region "BATCH HISTORY"
    Public Function GetBatchHistory(ByVal StoreCode As String, ByVal ItemCode As String) As DataTable
        Return (New PharmacyStoreDAL).GetBatchHistory(StoreCode, ItemCode)
    End Function

#End Region

    ''' <summary>
    ''' Save Transaction Lock
    ''' </summary>
    ''' <param name="LstTransBlockLoc"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SaveTrasactionLock(ByVal LstTransBlockLoc As List(Of TransBlockLoc)) As Boolean
        ' The lock entries go through as one list. The Boolean result covers them all, not each
        ' entry.
        Return (New PharmacyStoreDAL).SaveTrasactionLock(LstTransBlockLoc)
    End Function

    ''' <summary>
    ''' Unlock The transaction
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function UnlockTrasaction(strPo As String, moduleCode As String, screenCode As String) As Boolean
        Return (New PharmacyStoreDAL).UnlockTrasaction(strPo, moduleCode, screenCode)
    End Function

    ''' <summary>
    ''' GET List of locked Purchase Order
    ''' </summary>
    ''' <param name="LstTransBlockLoc"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetLockedPurchaseOrderes(ByVal LstTransBlockLoc As List(Of TransBlockLoc), Optional ByVal _ScreenCode As String = "") As String
        ' _ScreenCode is an empty string when omitted. The locked orders come back as one string,
        ' not as a list.
        Return (New PharmacyStoreDAL).GetLockedPurchaseOrderes(LstTransBlockLoc, _ScreenCode)
    End Function

#Region "Monthly Item Issue Limit"

    ''' <summary>
    '''  Monthly Issue Limit Load
    ''' </summary>
    ''' <param name="MHCode"></param>
    ''' <returns></returns>
    Public Function LoadMonthlyIssueLimit(ByVal MHCode As String) As List(Of StoreIssueLimitDto)
        Return (New PharmacyStoreDAL).LoadMonthlyIssueLimit(MHCode)
    End Function

    ''' <summary>
    ''' Monthly Issue Limit Load DDl
    ''' </summary>
    ''' <param name="MHCode"></param>
    ''' <param name="Item"></param>
    ''' <returns></returns>
    Public Function LoadMonthlyIssueLimitDDL(ByVal MHCode As String, ByVal Item As String) As List(Of StoreIssueLimitDto)
        Return (New PharmacyStoreDAL).LoadMonthlyIssueLimitDDL(MHCode, Item)
    End Function

    ''' <summary>
    '''  Monthly Issue Limit Save
    ''' </summary>
    ''' <param name="storeIssueList"></param>
    ''' <param name="MHCODE"></param>
    ''' <returns></returns>
    Public Function SaveMonthlyIssueLimit(ByVal storeIssueList As List(Of StoreIssueLimitDto), ByVal MHCODE As String) As List(Of StoreIssueLimitDto)
        ' The return is the list the data layer gives back after saving, not a status flag.
        Return (New PharmacyStoreDAL).SaveMonthlyIssueLimit(storeIssueList, MHCODE)
    End Function

    ''' <summary>
    ''' for deleting
    ''' </summary>
    ''' <param name="ItCode"></param>
    ''' <param name="Oucode"></param>
    ''' <param name="Year"></param>
    ''' <param name="Mhcode"></param>
    ''' <returns></returns>
    Public Function DeleteItemIssueLimit(ItCode As String, Oucode As String, Year As String, Mhcode As String) As List(Of StoreIssueLimitDto)
        ' The remaining limits come back as a list after the delete, not as a success flag.
        Return New PharmacyStoreDAL().DeleteItemIssueLimit(ItCode, Oucode, Year, Mhcode)
    End Function

#End Region

    ''' <summary>
    ''' Get Drug License No of an Outlet
    ''' </summary>
    ''' <param name="OUCode"></param>
    ''' <returns></returns>
    Public Function GetDrugLicenseNoOutlet(ByVal OUCode As String) As DataTable
        Return (New PharmacyStoreDAL).GetDrugLicenseNoOutlet(OUCode)
    End Function

#Region "User Security Approval"
    ''' <summary>
    ''' get all multihospitals
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetHospitals() As DataTable
        Return (New PharmacyStoreDAL).GetHospitals()
    End Function

    ''' <summary>
    ''' get all User Group
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetUserGroup() As DataTable
        Return (New PharmacyStoreDAL).GetUserGroup()
    End Function

    ''' <summary>
    ''' Save MultipleUserApprvl 
    ''' </summary>
    ''' <param name="_storeParameterDto"></param>
    Public Function SaveMultipleUserApprvl(_storeParameterDto As StoreParameterDto) As String
        ' The save result comes back as a string, while the matching delete returns a Boolean.
        Return (New PharmacyStoreDAL).SaveMultipleUserApprvl(_storeParameterDto)
    End Function

    ''' <summary>
    ''' GET MultipleUserApprvl 
    ''' </summary>
    ''' <param name="mhcode"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetMultipleUserApprvl(Optional mhcode As String = "") As DataTable
        Return (New PharmacyStoreDAL).GetMultipleUserApprvl(mhcode)
    End Function
    ''' <summary>
    ''' DELETE MultipleUserApprvl
    ''' </summary>
    ''' <param name="storeParameter"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function DeleteMultipleUserApprvl(storeParameter As StoreParameterDto) As Boolean
        Return (New PharmacyStoreDAL).DeleteMultipleUserApprvl(storeParameter)
    End Function
#End Region


#Region "HOC - Stock Adjustment "

    ''' <summary>
    ''' Get Hoc Stock Adjustment Parameter
    ''' </summary>
    ''' <returns></returns>
    Public Function GetHOCStockAdjvalParam() As String
        Return New PharmacyStoreDAL().GetHOCStockAdjvalParam()
    End Function

    ''' <summary>
    ''' Get Details  For the Hoc Stock Adjustemnt Grid
    ''' </summary>
    ''' <param name="stcode"></param>
    ''' <param name="sFilter"></param>
    ''' <param name="SuCode"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetMedicineFrStkAdj(ByVal stcode As String, Optional ByVal sFilter As String = "", Optional ByVal SuCode As String = "") As DataTable
        ' An omitted sFilter or SuCode is passed on as an empty string.
        Return (New PharmacyStoreDAL).GetMedicineFrStkAdj(stcode, sFilter, SuCode)
    End Function
#End Region

#Region "GRN 3 latest Purchase Bill"

    ''' <summary>
    ''' Get three latest or 1 latest purchase details of an item
    ''' </summary>
    ''' <param name="ItmCode">Item code</param>
    ''' <param name="ForBatchCheck">Bool for checking batc or grn</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetlastThreePurchaseDetailsGRN(ByVal ItmCode As String, Optional ByVal ForBatchCheck As Boolean = False) As DataTable
        Return (New PharmacyStoreDAL).GetlastThreePurchaseDetailsGRN(ItmCode, ForBatchCheck)
    End Function


    Public Function GetLatestBachDetails(ByVal ItemCode As String, ByVal StoreCode As String) As DataTable
        Return (New PharmacyStoreDAL).GetLatestBachDetails(ItemCode, StoreCode)
    End Function

#End Region

#Region "Pending Transferred Stock"

    ''' <summary>
    ''' Get Pending Request to Back days 
    ''' </summary>
    ''' <param name="stcode"></param>
    ''' <param name="mhcode"></param>
    ''' <returns></returns>
    Public Function Getpendingreqbackday(ByVal stcode As String, ByVal mhcode As String) As DataTable
        Return (New PharmacyStoreDAL).Getpendingreqbackday(stcode, mhcode)
    End Function

    ''' <summary>
    ''' Pending Transferred Stock List
    ''' </summary>
    ''' <param name="Fdate"></param>
    ''' <param name="Tdate"></param>
    ''' <param name="filter"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function PendingTransferredStockList(Optional ByVal Fdate As Date = Nothing, Optional ByVal Tdate As Date = Nothing, Optional ByVal filter As String = "") As DataTable
        ' Omitted dates become DateTime.MinValue, because Nothing for a Date is that value. An
        ' empty filter is passed on as an empty string.
        Return (New PharmacyStoreDAL).PendingTransferredStockList(Fdate, Tdate, filter)
    End Function

    ''' <summary>
    ''' Get Purchase tax For the Pending Transferred GRN 
    ''' </summary>
    ''' <returns></returns>
    Public Function GetPurchasetax() As DataTable
        Return (New PharmacyStoreDAL).GetPurchasetax()
    End Function

#Region "GetSupplierCount"
    ''' <summary>
    ''' Get Supplier count
    ''' </summary>
    ''' <param name="sucode">Default Nothing</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetSupplierCount(Optional ByVal sucode As String = "") As DataTable
        Return (New PharmacyStoreDAL).GetSupplierCount(sucode)
    End Function
#End Region
    ''' <summary>
    ''' Save Pending Tranferred Stock - Temp GRN
    ''' </summary>
    ''' <param name="slno"></param>
    ''' <param name="hocode"></param>
    ''' <param name="stcode"></param>
    ''' <param name="uscode"></param>
    ''' <param name="txcode"></param>
    ''' <returns></returns>
    Public Function SavePendingTranferredStock(ByVal slno As String, ByVal hocode As String, ByVal stcode As String, ByVal uscode As String, ByVal txcode As String) As String
        ' The outcome comes back as a string from the data layer, not as a Boolean.
        Return (New PharmacyStoreDAL).SavePendingTranferredStock(slno, hocode, stcode, uscode, txcode)
    End Function

    ''' <summary>
    ''' Get Req Items in ReqSystem new for Saving grn
    ''' </summary>
    ''' <param name="slno"></param>
    ''' <param name="hocode"></param>
    ''' <returns></returns>
    Public Function GetReqItems(ByVal slno As String, ByVal hocode As String) As DataTable
        Return (New PharmacyStoreDAL).GetReqItems(slno, hocode)
    End Function

    Public Function CheckGRNIssued(ByVal PucSlno As String)
        ' No return type is declared, so the issued check comes back as Object. Callers must
        ' convert it before testing it.
        Return New PharmacyStoreDAL().CheckGRNIssued(PucSlno)
    End Function
#End Region

#Region "GRN Covert TO Signale Store TO store Issue"

    ''' <summary>
    ''' Save GrnConvert To StoreToStoreIssus
    ''' </summary>
    ''' <param name="GRNConvertDTO"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SaveGRNConversionToStoretoStoreIssue(GRNConvertDTO As GRNCoverionToDirectStoreIssueDTO) As String
        ' The conversion result comes back as a string, not as a success flag.
        Return New PharmacyStoreDAL().SaveGRNConversionToStoretoStoreIssue(GRNConvertDTO)
    End Function


#End Region

#Region "Medicine Requisition"

    ''' <summary>
    ''' Get External Medicine list For Requisition 
    ''' </summary>
    ''' <param name="Fdate"></param>
    ''' <param name="Tdate"></param>
    ''' <param name="docode"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetExternalMedicines(Optional ByVal Fdate As Date = Nothing, Optional ByVal Tdate As Date = Nothing, Optional ByVal docode As String = "") As DataTable
        ' Omitted dates become DateTime.MinValue, and an omitted docode becomes an empty string.
        ' Both are passed unchanged to the data layer.
        Return (New PharmacyStoreDAL).GetExternalMedicines(Fdate, Tdate, docode)
    End Function

#End Region

#Region "PO Approval"

    Public Function POListforApproval(ByVal Fdate As Date, ByVal Tdate As Date, Optional ByVal stcode As String = "", Optional ByVal hocode As String = "", Optional ByVal sucode As String = "", Optional ByVal _limit As String = "B") As DataTable
        ' The optional codes default to empty strings and _limit defaults to "B". All of them are
        ' passed to the data layer unchanged.
        Return (New PharmacyStoreDAL).POListforApproval(Fdate, Tdate, stcode, hocode, sucode, _limit)

    End Function

    ''' <summary>
    ''' Get Po Details for Dispatch Creen
    ''' </summary>
    ''' <param name="PoSlno"></param>
    ''' <param name="hocode"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetPOINDetl(ByVal PoSlno As String, Optional ByVal hocode As String = "") As DataTable
        ' An omitted hocode is passed on as an empty string.
        Return (New PharmacyStoreDAL).GetPOINDetl(PoSlno, hocode)

    End Function

    Public Function UpdatePOApprDisp(ByVal POCSLNO As List(Of POApprove)) As Boolean
        ' The approval list is passed as a whole. The result is a single Boolean for every entry
        ' in it.
        Return (New PharmacyStoreDAL).UpdatePOApprDisp(POCSLNO)
    End Function

    Public Function GetPOApprovalUser(ByVal UserCode As String) As DataTable
        ' The data layer's general user-details lookup is returned for UserCode. Nothing in this
        ' call limits it to PO approval users.
        Return New PharmacyStoreDAL().GetUserDetails(UserCode)
    End Function

    Public Function UpdatePOApprDispMultiLevel(ByVal POCSLNO As List(Of POApprove)) As Boolean
        ' This forwards to UpdatePOMultiLevelApproval, a different data-layer method from the one
        ' UpdatePOApprDisp uses. Single-level and multi-level approval therefore take separate
        ' paths.
        Return (New PharmacyStoreDAL).UpdatePOMultiLevelApproval(POCSLNO)
    End Function

    Public Function GetIndentNo(ByVal SerialNo As String) As String
        Return (New PharmacyStoreDAL).GetIndentNo(SerialNo)
    End Function


#End Region

#Region "QuotationEnquiry"

    ''' <summary>
    ''' For Supplier List.
    ''' </summary>
    ''' <param name="StoreCode"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetAllSupplier(StoreCode As String) As DataTable
        Return (New PharmacyStoreDAL).GetAllSupplier(StoreCode)
    End Function

    Public Function GetQuotationEnquiryNo(StoreCode As String, HoCode As String) As String
        Return (New PharmacyStoreDAL).GetQuotationEnquiryNo(StoreCode, HoCode)
    End Function

    ''' <summary>
    ''' Save Quotation Enquiry
    ''' </summary>
    ''' <param name="_QEDto"></param>
    ''' <returns></returns>
    Public Function SaveQuotationEnquiry(_QEDto As QuotationEnquiryDto) As String
        ' The outcome comes back as a string from the data layer.
        Return (New PharmacyStoreDAL).SaveQuotationEnquiry(_QEDto)
    End Function

    ''' <summary>
    ''' Get Quotation Enquiry Master
    ''' </summary>
    ''' <param name="enqdate"></param>
    ''' <param name="filter"></param>
    ''' <returns></returns>
    Public Function GetEnquiryMaster(Optional ByVal enqdate As Date = Nothing, Optional ByVal filter As String = "") As DataTable
        ' An omitted enqdate becomes DateTime.MinValue, not a missing value. The data layer must
        ' treat that value as "no date" if that is the intent.
        Return (New PharmacyStoreDAL).GetEnquiryMaster(enqdate, filter)
    End Function

    ''' <summary>
    ''' Get Quotation Enquiry Details
    ''' </summary>
    ''' <param name="filter"></param>
    ''' <returns></returns>
    Public Function GetEnquiryDetails(Optional ByVal filter As String = "") As DataTable
        Return (New PharmacyStoreDAL).GetEnquiryDetails(filter)
    End Function

    ''' <summary>
    ''' Cancel Quotation Enquiry
    ''' </summary>
    ''' <param name="slno"></param>
    ''' <param name="reason"></param>
    ''' <returns></returns>
    Public Function CancelQuotationEnquiry(Optional ByVal slno As String = "", Optional ByVal reason As String = "") As String
        ' Both arguments are optional, so a call with neither passes two empty strings.
        Return (New PharmacyStoreDAL).CancelQuotationEnquiry(slno, reason)
    End Function

#End Region


#Region "Hold GRN"

    ''' <summary>
    '''  Hold a new GRN
    ''' </summary>
    ''' <param name="GRNMasterDto"></param>
    ''' <param name="_BatchOtherChargesList"></param>
    ''' <param name="_GRNCommonChargesList"></param>
    ''' <returns></returns>
    Public Function HoldingGRN(ByVal GRNMasterDto As GRNMasterDTO, Optional ByVal _BatchOtherChargesList As List(Of GRNbatchOtherCharges) = Nothing, Optional ByVal _GRNCommonChargesList As List(Of GRNCommonCharges) = Nothing) As String
        ' Omitted charge lists are passed as Nothing, not as empty lists. The data layer must
        ' accept Nothing for either of them.
        Return (New PharmacyStoreDAL).HoldingGRN(GRNMasterDto, _BatchOtherChargesList, _GRNCommonChargesList)
    End Function

    ''' <summary>
    ''' GET Temp GRn for Store Individual
    ''' </summary>
    ''' <param name="User"></param>
    ''' <param name="Store"></param>
    ''' <param name="Manfactr"></param>
    ''' <returns></returns>
    Public Function GetHeldGRNs(Optional ByVal User As String = "", Optional ByVal Store As String = "", Optional ByVal Manfactr As String = "") As DataTable
        ' All three filters default to empty strings.
        Return (New PharmacyStoreDAL).GetHeldGRNs(User, Store, Manfactr)
    End Function

    ''' <summary>
    ''' Get Common other charges for Held GRN
    ''' </summary>
    ''' <param name="PUC_SLNO"></param>
    ''' <returns></returns>
    Public Function GetHeldCommonOtherCharges(ByVal PUC_SLNO As String) As DataTable
        Return (New PharmacyStoreDAL).GetHeldCommonOtherCharges(PUC_SLNO)
    End Function

    ''' <summary>
    ''' Get Temp GrnMaster data for converting to GRN
    ''' </summary>
    ''' <param name="pucslno"></param>
    ''' <returns></returns>
    Public Function GetHeldGRNmasterInfo(ByVal pucslno As String) As DataTable
        Return (New PharmacyStoreDAL).GetHeldGRNmasterInfo(pucslno)
    End Function


    ''' <summary>
    ''' Get Tempgrn detail for converting to grn
    ''' </summary>
    ''' <param name="pucslno"></param>
    ''' <returns></returns>
    Public Function GetHeldGRNdetailInfo(ByVal pucslno As String) As DataTable
        Return (New PharmacyStoreDAL).GetHeldGRNdetailInfo(pucslno)
    End Function

    ''' <summary>
    ''' Get Batch wise Other Charges Details 
    ''' </summary>
    ''' <param name="PUC_SLNO"></param>
    ''' <param name="ITC_SLNO"></param>
    ''' <param name="IT_CODE"></param>
    ''' <param name="PDC_TYPE"></param>
    ''' <returns></returns>
    Public Function GetHeldBatchWiseOtherCharges(ByVal PUC_SLNO As String, ByVal ITC_SLNO As String, ByVal IT_CODE As String, ByVal PDC_TYPE As String) As DataTable
        Return (New PharmacyStoreDAL).GetHeldBatchWiseOtherCharges(PUC_SLNO, ITC_SLNO, IT_CODE, PDC_TYPE)
    End Function

#End Region

#Region "Pharmacy Store reports"

    ''' <summary>
    ''' Get Purchase Order Transactions.
    ''' </summary>
    ''' <param name="FrmDate"></param>
    ''' <param name="ToDate"></param>
    ''' <param name="ItemCode"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetPurchaseOrderTransactions(FrmDate As Date, ToDate As Date, ItemCode As String) As DataTable
        Return (New PharmacyStoreDAL).GetPurchaseOrderTransactions(FrmDate, ToDate, ItemCode)
    End Function

    ''' <summary>
    ''' Get Purchase Transactions.
    ''' </summary>
    ''' <param name="FrmDate"></param>
    ''' <param name="ToDate"></param>
    ''' <param name="ItemCode"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetPurchaseTransactionsDtls(FrmDate As Date, ToDate As Date, ItemCode As String) As DataTable
        Return (New PharmacyStoreDAL).GetPurchaseTransactionsDtls(FrmDate, ToDate, ItemCode)
    End Function

    ''' <summary>
    ''' Get Purchase return 
    ''' </summary>
    ''' <param name="FrmDate"></param>
    ''' <param name="ToDate"></param>
    ''' <param name="ItemCode"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetPurchaseReturnDtls(FrmDate As Date, ToDate As Date, ItemCode As String) As DataTable
        Return (New PharmacyStoreDAL).GetPurchaseReturnDtls(FrmDate, ToDate, ItemCode)
    End Function

    ''' <summary>
    ''' Get OutletReturn or enmasseIssue or store return details
    ''' </summary>
    ''' <param name="FrmDate"></param>
    ''' <param name="ToDate"></param>
    ''' <param name="ItemCode"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetOutletIssueReturnDtls(FrmDate As Date, ToDate As Date, ItemCode As String) As DataTable
        Return (New PharmacyStoreDAL).GetOutletIssueReturnDtls(FrmDate, ToDate, ItemCode)
    End Function

    ''' <summary>
    ''' Get Supplier offers
    ''' </summary>
    ''' <param name="mhcode"></param>
    ''' <param name="ItemCode"></param>
    ''' <param name="supcode"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetSupplierOffers(mhcode As String, Optional ItemCode As String = "", Optional supcode As String = "") As DataTable
        ' ItemCode and supcode default to empty strings. Only mhcode must be given.
        Return (New PharmacyStoreDAL).GetSupplierOffers(mhcode, ItemCode, supcode)
    End Function

#End Region
#Region "Find Batches of an item in order to return the item as per that batch."

    ''' <summary>
    ''' Used to find batch details for return-claim module.
    ''' </summary>
    ''' <param name="sWord">search keyword</param>
    ''' <param name="ItemCode">used to find item code.</param>
    ''' <param name="StoreCode">Store code</param>
    ''' <param name="pucslno">used to leave out batches already returned.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetBatchDetailsForReturnAndClaim(ByVal sWord As String, ByVal ItemCode As String, ByVal StoreCode As String, Optional ByVal pucslno As String = "") As DataTable
        ' pucslno is an empty string when omitted.
        Return (New PharmacyStoreDAL).GetBatchDetailsForReturnAndClaim(sWord, ItemCode, StoreCode, pucslno)
    End Function
    ''' <summary>
    ''' Get Rogram Type 
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetRegType() As String
        Return (New PharmacyStoreDAL).GetRegType()
    End Function

    Public Function NumberToWords(ByVal amount As String, ByVal amountf As String, Optional ByVal regtype As String = "C") As String
        ' Both amounts arrive as strings and are not parsed here. regtype is "C" when omitted.
        Return (New PharmacyStoreDAL).NumberToWords(amount, amountf, regtype)
    End Function
#End Region


#Region "Pending PO List"

    Public Function GetPendingPOList(Fdate As Date, Tdate As Date, Optional stcode As String = "", Optional hocode As String = "") As DataTable
        ' stcode and hocode default to empty strings. The date range is always required.
        Return New PharmacyStoreDAL().GetPendingPOList(Fdate, Tdate, stcode, hocode)
    End Function

    Public Function UpdateRerequestQty(POCSLNO As List(Of POPendingList), NewPOCSLNO As List(Of POPendingList)) As Boolean
        ' Both lists go through in the same call, the current POs and the new ones. One Boolean
        ' answers for the pair.
        Return New PharmacyStoreDAL().UpdateRerequestQty(POCSLNO, NewPOCSLNO)
    End Function


#End Region

#Region "Temporary GRN"
    ''' <summary>
    ''' Load PurchaseBills for Temporary GRN
    ''' </summary>
    ''' <param name="Store"></param>
    ''' <param name="supplier"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GRNloadPurchasebills(Optional ByVal Store As String = "", Optional ByVal supplier As String = "", Optional ByVal sFilter As String = "") As DataTable
        ' Every argument is optional and reaches the data layer as an empty string when omitted.
        Return (New PharmacyStoreDAL).GRNloadPurchasebills(Store, supplier, sFilter)
    End Function

    ''' <summary>
    ''' Get detailed Temp Grns list for a gr
    ''' </summary>
    ''' <param name="GrcSlno"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetDetailedTempGRNs(Optional ByVal GrcSlno As String = "") As DataTable
        ' An omitted GrcSlno is passed on as an empty string.
        Return (New PharmacyStoreDAL).GetDetailedTempGRNs(GrcSlno)
    End Function

#End Region

    Public Function Getdetails() As DataTable
        Dim objdalpharmacy As New PharmacyStoreDAL
        Return objdalpharmacy.Getdetails()
    End Function

    Public Function GetdetailsforMANDT(Optional ByVal field As String = "") As String
        Dim objdalpharmacy As New PharmacyStoreDAL
        ' An omitted field is passed on as an empty string.
        Return objdalpharmacy.GetdetailsforMANDT(field)
    End Function

    Public Function Updatemandatoryfields(List As List(Of MandatoryfieldDTO)) As Boolean
        Dim objdalpharmacy As New PharmacyStoreDAL
        Return objdalpharmacy.Updatemandatoryfields(List)
    End Function

    Public Function GenerateMandatory(mandatory As MandatoryfieldDTO) As Boolean
        Dim objdalpharmacy As New PharmacyStoreDAL
        ' This forwards to GenerateMandatoryFields, so the public name and the data-layer name
        ' differ.
        Return objdalpharmacy.GenerateMandatoryFields(mandatory)
    End Function

#Region "SetupTempGrnOutlet"
    ''' <summary>
    ''' Get Temporary grns - setup temp grn outlet form has saved records and records to process.
    ''' </summary>
    ''' <param name="GrcSlno"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetSelectTempGRNdetails(Optional ByVal GrcSlno As String = "", Optional ByVal savedstatus As String = "") As DataTable
        ' Both arguments default to empty strings.
        Return (New PharmacyStoreDAL).GetSelectTempGRNdetails(GrcSlno, savedstatus)
    End Function

#End Region


#Region "POTemplate"

    ''' <summary>
    ''' Save PO Templates
    ''' </summary>
    ''' <param name="TemplateDTO"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SavePOTemplate(TemplateDTO As POTemplate) As Boolean
        Return (New PharmacyStoreDAL).SavePOTemplate(TemplateDTO)
    End Function


    ''' <summary>
    ''' GET Storer
    ''' </summary>
    ''' <param name="HoCode"></param>
    ''' <param name="StCode"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetStorer(ByVal HoCode As String, Optional ByVal StCode As String = "", Optional word As String = "") As DataTable
        Return PharmacyStore.GetStorer(HoCode, StCode, word)
    End Function
    Public Function GetPOTemplatesNames(Optional _filter As String = "") As DataTable
        Dim objdalpharmacy As New PharmacyStoreDAL
        ' An omitted _filter is passed on as an empty string.
        Return objdalpharmacy.GetPOTemplatesNames(_filter)
    End Function

    Public Function GetPOTemplates(Optional _filter As String = "") As DataTable
        Dim objdalpharmacy As New PharmacyStoreDAL
        ' An omitted _filter is passed on as an empty string.
        Return objdalpharmacy.GetPOTemplates(_filter)
    End Function

    Public Function GetSavedPOterms(Optional _filter As String = "") As DataTable
        Dim objdalpharmacy As New PharmacyStoreDAL
        ' An omitted _filter is passed on as an empty string.
        Return objdalpharmacy.GetSavedPOterms(_filter)
    End Function

#End Region

End Class
