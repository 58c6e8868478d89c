' Exposes business-layer entry points for purchase returns, goods receipts (including temporary
' ones), quotations, purchase order marking, purchase claims, supplier evaluation, rate editing
' and stock adjustment. Nearly every method creates a new PharmacyStoreDAL, forwards its arguments
' in the same order and returns that object's result unchanged. The rate editing calls
' GetMedItems, GetParamForRateEditing, GetMinMaxRateForRateEditing and SaveRateEditing go through
' PharmacyStore instead. SaveTemporaryGRN is the one method that chains two data-layer calls: the
' save runs first, then barcode generation runs on the record the save returned. Callers that load
' a master and its details make two separate calls with the same key, and these calls share no
' connection or transaction at this level.
Imports System.Data.SqlClient
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports System.Web.UI.WebControls

Partial Public Class PharmacyStoreBLL


    ''' Method to get Purchase Return details based on Purchase Slno

    Public Function GetPurchaseReturnDetails(ByVal PurSlNo As String) As DataTable
        ' The data-layer object lives only for this call, so this class keeps no state between
        ' requests.
        Dim pharmacyDal As New PharmacyStoreDAL
        ' The data layer's table is returned by reference with no filtering here, so a Nothing
        ' result reaches the caller as Nothing.
        Return pharmacyDal.GetPurchaseReturnDetails(PurSlNo)

    End Function

    ''' Get Purchase Return Master

    Public Function GetPurchaseReturnMaster(ByVal PurSlNo As String) As DataTable
        Dim pharmacyDal As New PharmacyStoreDAL
        ' Takes the same PurSlNo key as GetPurchaseReturnDetails, so a header and its lines can be
        ' loaded with one serial number.
        Return pharmacyDal.GetPurchaseReturnMaster(PurSlNo)

    End Function

    ''' <summary>
    ''' No return type is declared, so callers receive Object carrying whatever the data layer
    ''' returns. The same holds for every other method here that has no As clause.
    ''' </summary>
    Public Function CancelPurchaseReturn(ByVal PurSlno As String, ByVal StCode As String, ByVal PRNo As String, Optional ByVal sReason As String = "")
        Dim pharmacyDal As New PharmacyStoreDAL
        ' sReason defaults to the empty string, so a cancel without a reason still sends a String.
        ' It sends Nothing only if the caller passes Nothing explicitly.
        Return pharmacyDal.CancelPurchaseReturn(PurSlno, StCode, PRNo, sReason)

    End Function

    ''' Get Purchase Return expiry based on grn expdate


    Public Function GetPurchaseReturnExpiryDetails(ByVal suppcode As String, ByVal expDate As Date, ByVal st_code As String) As DataTable
        Dim pharmacyDal As New PharmacyStoreDAL
        ' expDate is a Date, so any time part the caller set is handed on too. This layer does not
        ' truncate it.
        Return pharmacyDal.GetPurchaseReturnExpiryDetails(suppcode, expDate, st_code)

    End Function
    ''' <summary>
    ''' Unlike GetPurchaseReturnExpiryDetails, the expiry date here is a string. It defaults to the
    ''' empty string and is not parsed in this layer.
    ''' </summary>
    Public Function GetItemStockDetails(ByVal itemCode As String, Optional ByVal expDate As String = "") As DataTable
        Dim pharmacyDal As New PharmacyStoreDAL
        Return pharmacyDal.GetItemStockDetails(itemCode, expDate)
    End Function

    ''' <summary>
    ''' StCode has no declared type, so it is passed through as Object.
    ''' </summary>
    Public Function getGrnNo(ByVal StCode) As String
        Dim pharmacyDal As New PharmacyStoreDAL
        Return pharmacyDal.getGrnNo(StCode)

    End Function

    Public Function SaveDirectIssuetoStore(ByVal StoreIssueMasterdto As StoreIssueMasterDto)
        Dim pharmacyDal As New PharmacyStoreDAL
        ' This entry point always passes False as the second argument.
        Return pharmacyDal.SaveDirectIssuetoStore(StoreIssueMasterdto, False)
    End Function

    Public Function GetStockDetailsItemDetails(ByVal ItemCode As String) As DataTable
        Dim pharmacyDal As New PharmacyStoreDAL
        Return pharmacyDal.GetStockDetailsItemDetails(ItemCode)
    End Function

    ''' <summary>
    ''' HoCode is passed second, after the item code. GetStockDetailsOfItemPharmacy takes the same
    ''' pair in the same order.
    ''' </summary>
    Public Function GetStockDetailsOfItemStore(ByVal ItemCode As String, ByVal HoCode As String) As DataTable
        Dim pharmacyDal As New PharmacyStoreDAL
        Return pharmacyDal.GetStockDetailsOfItemStore(ItemCode, HoCode)
    End Function

    ''' <summary>
    ''' Takes the store code first and a serial number second. GetStoreReturnDetailsForCancel
    ''' follows the same order.
    ''' </summary>
    Public Function GetStoreReturnMaster(ByVal St_Code As String, ByVal smcslno As String) As DataTable
        Dim pharmacyDal As New PharmacyStoreDAL
        Return pharmacyDal.GetStoreReturnMaster(St_Code, smcslno)

    End Function

    Public Function GetStoreReturnDetailsForCancel(ByVal St_Code As String, ByVal slNo As String) As DataTable
        ' The data-layer object is created inline and used for one call, which behaves the same as
        ' the two-line form used elsewhere in the file.
        Return New PharmacyStoreDAL().GetStoreReturnDetailsForCancel(St_Code, slNo)

    End Function


    ''' <summary>
    ''' McCode and sWord default to empty strings, so callers that give only store, unit and mode
    ''' still send five arguments.
    ''' </summary>
    Public Function MedStockReturnFromStore(ByVal Str_StoreCode As String, ByVal Str_OuCode As String, ByVal Mode As String, Optional ByVal McCode As String = "", Optional ByVal sWord As String = "") As DataTable
        Dim pharmacyDal As New PharmacyStoreDAL
        Return pharmacyDal.MedStockReturnFromStore(Str_StoreCode, Str_OuCode, Mode, McCode, sWord)
    End Function


    ''' <summary>
    ''' days defaults to 0 and dType to the empty string. The data layer gets them as given, so it
    ''' cannot tell an explicit 0 from an omitted value.
    ''' </summary>
    Public Function getItemIssue(ByVal Oucode As String, ByVal itCode As String, Optional ByVal dType As String = "", Optional ByVal days As Integer = 0)
        Dim pharmacyDal As New PharmacyStoreDAL
        Return pharmacyDal.getItemIssue(Oucode, itCode, dType, days)
    End Function

    ''' <summary>
    ''' GRN from Purchase Order Module
    ''' </summary>
    Public Function GetPendingPurchaseOrderForGRN(ByVal StoreCode As String, Optional ByVal MfCode As String = "", Optional ByVal SupplierCode As String = "") As DataTable
        Dim PurchaseOrderDAL As New PharmacyStoreDAL
        Dim dt As New DataTable
        ' MfCode and SupplierCode default to empty strings, while the store code is always sent.
        ' dt ends up holding the data layer's own table.
        dt = PurchaseOrderDAL.GetPendingPurchaseOrderForGRN(StoreCode, MfCode, SupplierCode)
        Return dt

    End Function


    Public Function GetPendingPurchaseOrderItemsByPocSlNo(ByVal StoreCode As String, ByVal PocSlno As String) As DataTable

        Dim PurchaseOrderDAL As New PharmacyStoreDAL
        Dim dt As DataTable
        ' StoreCode and PocSlno pass through unchanged, and the result is held in dt only to be
        ' returned.
        dt = PurchaseOrderDAL.GetPendingPurchaseOrderItemsByPocSlNo(StoreCode, PocSlno)

        Return dt
    End Function
    Public Function CheckParameterForPOApproval(ByVal StoreCode As String, ByVal PocSlno As String) As DataTable
        Dim PurchaseOrderDAL As New PharmacyStoreDAL
        Dim dt As DataTable
        ' Takes the same store and purchase order keys as GetPendingPurchaseOrderItemsByPocSlNo,
        ' so both can be called for one selected order.
        dt = PurchaseOrderDAL.CheckParameterForPOApproval(StoreCode, PocSlno)

        Return dt
    End Function

    ''' <summary>
    ''' Omitted charge lists reach the data layer as Nothing, not as empty lists.
    ''' </summary>
    Public Function SaveGRN(ByVal GRNMasterDto As GRNMasterDTO, Optional ByVal _BatchOtherChargesList As List(Of GRNbatchOtherCharges) = Nothing, Optional ByVal _GRNCommonChargesList As List(Of GRNCommonCharges) = Nothing, Optional ByVal HeldGRNPucSlNo As String = "") As String
        Dim PharmacydDAL As New PharmacyStoreDAL
        ' HeldGRNPucSlNo defaults to the empty string. The string the data layer returns is handed
        ' back unchanged.
        Return PharmacydDAL.SaveGRN(GRNMasterDto, _BatchOtherChargesList, _GRNCommonChargesList, HeldGRNPucSlNo)
    End Function


    ''' <summary>
    ''' Both arguments are required here, unlike the cancel methods whose reason is optional.
    ''' </summary>
    Public Function CancelGRN(ByVal PucSlno As String, ByVal cancelReason As String)
        Dim PharmacydDAL As New PharmacyStoreDAL
        Return PharmacydDAL.CancelGRN(PucSlno, cancelReason)
    End Function

    ''' <summary>
    ''' Type defaults to the empty string. System.Data.DataTable is the same type written as
    ''' DataTable elsewhere through the Imports.
    ''' </summary>
    Public Function GetDetailsForProcessTempGRNFromPO(ByVal PoslNo As String, Optional ByVal Type As String = "") As System.Data.DataTable
        Dim pharmacyDal As New PharmacyStoreDAL
        Return pharmacyDal.GetDetailsForProcessTempGRNFromPO(PoslNo, Type)
    End Function
    ''' <summary>
    ''' Takes the same GrcSLNO key as GetTemporaryGRNDetailsBySlNo and GetTemperoryGrnMasterBySlNo.
    ''' </summary>
    Public Function LoadTemperoryGrn(ByVal GrcSLNO As String)
        Dim dal As New PharmacyStoreDAL
        Return dal.LoadTemperoryGrn(GrcSLNO)
    End Function


''' <summary>
''' Both arguments are required. The table is returned without inspection, so any test on its rows
''' is left to the caller.
''' </summary>
Public Function CheckDeliveryNoDuplication(ByVal GRC_DELNO As String, ByVal SU_CODE As String) As DataTable

        Dim dal As New PharmacyStoreDAL
        Return dal.CheckDeliveryNoDuplication(GRC_DELNO, SU_CODE)
    End Function

    ''' <summary>
    ''' Saves a temporary goods receipt and then generates its barcodes, unless the saved record
    ''' comes back with RetFlag set to "Y". Returns the DTO produced by the data layer, not the one
    ''' passed in, or Nothing when the save yields nothing.
    ''' </summary>
    Public Function SaveTemporaryGRN(ByVal MainDTO As TemporaryGrnMasterDTO) As TemporaryGrnMasterDTO

        ' The data-layer result is held as Object and cast to TemporaryGrnMasterDTO below. A
        ' result of any other type fails that cast with an InvalidCastException.
        Dim _GrnMaster As Object = New PharmacyStoreDAL().SaveTemporaryGRN(MainDTO, "")

        ' When the save returns Nothing, no barcode is generated and the caller gets Nothing.
        If Not IsNothing(_GrnMaster) Then

            'Generate Barcode for the GRN
            If CType(_GrnMaster, TemporaryGrnMasterDTO).RetFlag <> "Y" Then

                ' Barcodes are built from the DTO the save returned, on a second data-layer
                ' object, after the save call has finished. The returned string is not kept, and
                ' the DTO is returned whatever it holds.
                Dim rtu As String = New PharmacyStoreDAL().GenerateBarcode(CType(_GrnMaster, TemporaryGrnMasterDTO))
            End If

            ' The cast here cannot throw, because the same object already passed the cast in the
            ' RetFlag test above.
            Return CType(_GrnMaster, TemporaryGrnMasterDTO)

        Else
            ' Callers must test for Nothing before reading any field of the result.
            Return Nothing
        End If

    End Function

    ''' <summary>
    ''' The reason is required here, as in CancelGRN.
    ''' </summary>
    Public Function CancelTemporaryGRN(ByVal Grcslno As String, ByVal cancelReason As String)

        Dim dal As New PharmacyStoreDAL
        Return dal.CancelTemporaryGRN(Grcslno, cancelReason)
    End Function

    ''' <summary>
    ''' The store code and date range are required. The four filters default to empty strings and
    ''' are sent in the order item, order number, GRN number, supplier.
    ''' </summary>
    Public Function GetTempGRNList(ByVal StoreCode As String, ByVal DateFrom As Date, ByVal DateTo As Date, Optional ByVal itcode As String = "", Optional ByVal pono As String = "", Optional ByVal sGrnNo As String = "", Optional ByVal sSuCode As String = "") As DataTable
        Dim dal As New PharmacyStoreDAL
        Return dal.GetTempGRNList(StoreCode, DateFrom, DateTo, itcode, pono, sGrnNo, sSuCode)
    End Function

    ''' <summary>
    ''' Detail rows and master row of one temporary GRN come from separate calls that share the same
    ''' GrcSLNO.
    ''' </summary>
    Public Function GetTemporaryGRNDetailsBySlNo(ByVal GrcSLNO As String)
        Dim dal As New PharmacyStoreDAL
        Return dal.GetTemporaryGRNDetailsBySlNo(GrcSLNO)
    End Function
    ''' <summary>
    ''' Reads the master for the same GrcSLNO used by GetTemporaryGRNDetailsBySlNo, on its own
    ''' data-layer object.
    ''' </summary>
    Public Function GetTemperoryGrnMasterBySlNo(ByVal GrcSLNO As String)
        Dim dal As New PharmacyStoreDAL
        Return dal.GetTemperoryGrnMasterBySlNo(GrcSLNO)
    End Function

    ''' <summary>
    ''' Argument order matches GetStockDetailsOfItemStore: item code, then HoCode.
    ''' </summary>
    Public Function GetStockDetailsOfItemPharmacy(ByVal ItemCode As String, ByVal HoCode As String)

        Dim pharmacyDal As New PharmacyStoreDAL
        Return pharmacyDal.GetStockDetailsOfItemPharmacy(ItemCode, HoCode)

    End Function

    ''' <summary>
    ''' method to cancel Issue To Outlet 
    ''' </summary>
    Public Function CancelDirectIssuetoOutlet(ByVal SicSlno As String, ByVal StCode As String, Optional ByVal reason As String = "")
        ' reason defaults to the empty string. SicSlno is sent before StCode.
        Dim pharmacyDal As New PharmacyStoreDAL
        Return pharmacyDal.CancelDirectIssuetoOutlet(SicSlno, StCode, reason)

    End Function

    ''' <summary>
    ''' An omitted SelDate arrives as Date.MinValue, because Nothing for a Date is its default value
    ''' and not a null. The data layer cannot tell "not given" from that date.
    ''' </summary>
    Public Function GetItemExpiryAndBatch(ByVal StoreCode As String, ByVal ItemCode As String, Optional ByVal SelDate As Date = Nothing) As DataTable
        Dim pharmacyDal As New PharmacyStoreDAL
        Return pharmacyDal.GetItemExpiryAndBatch(StoreCode, ItemCode, SelDate)

    End Function

    ''' <summary>
    ''' Takes only a store code, and the whole result comes back as one table.
    ''' </summary>
    Public Function GetGRNbasedParameters(ByVal StoreCode As String) As DataTable
        Dim pharmacyDal As New PharmacyStoreDAL
        Return pharmacyDal.GetGRNbasedParameters(StoreCode)

    End Function

    ''' <summary>
    ''' SearchVal is required and sent first. ChargeTyle defaults to the empty string.
    ''' </summary>
    Public Function GetCharges(ByVal SearchVal As String, Optional ByVal ChargeTyle As String = "") As DataTable
        Dim pharmacyDal As New PharmacyStoreDAL
        Return pharmacyDal.GetCharges(SearchVal, ChargeTyle)

    End Function

    ' Method to get Purchase Return Details based on Store Code

    Public Function GetPurchaseNO(ByVal St_Code As String) As DataTable
        ' Takes only the store code and returns the data layer's table as is.
        Dim pharmacyDal As New PharmacyStoreDAL
        Return pharmacyDal.GetPurchaseNO(St_Code)

    End Function

    ''' <summary>
    ''' Takes no arguments. Each call creates a fresh data-layer object and queries again, because
    ''' nothing is cached here.
    ''' </summary>
    Public Function GetSupplierlist() As DataTable
        Dim pharmacyDal As New PharmacyStoreDAL
        Return pharmacyDal.GetSupplierlist()

    End Function
    ''' <summary>
    ''' suCode has no declared type, so it is passed through as Object.
    ''' </summary>
    Public Function GetSupplierTermslist(ByVal suCode) As DataTable
        Dim pharmacyDal As New PharmacyStoreDAL
        Return pharmacyDal.GetSupplierTermslist(suCode)

    End Function

    ''' <summary>
    ''' Omitted dates reach the data layer as Date.MinValue rather than as a database null, so both
    ''' ends of an unset range carry the same value.
    ''' </summary>
    Public Function GetSupplierwiseDetails(Optional ByVal frmdate As Date = Nothing, Optional ByVal todate As Date = Nothing, Optional ByVal suppliercode As String = "") As DataTable
        Dim pharmacyDal As New PharmacyStoreDAL
        Return pharmacyDal.GetSupplierwiseDetails(frmdate, todate, suppliercode)

    End Function


    ''' <summary>
    ''' Takes the same SicSlno as GetStoreIssueItemDetailsFromRequest. The two differ only in the
    ''' data-layer method they call.
    ''' </summary>
    Public Function GetStoreIssueItemDetails(ByVal SicSlno As String) As DataTable
        Dim pharmacyDal As New PharmacyStoreDAL
        Return pharmacyDal.GetStoreIssueItemDetails(SicSlno)

    End Function


    ''' <summary>
    ''' Shares its key with GetStoreIssueItemDetails and returns a separate table.
    ''' </summary>
    Public Function GetStoreIssueItemDetailsFromRequest(ByVal SicSlno As String) As DataTable
        Dim pharmacyDal As New PharmacyStoreDAL
        Return pharmacyDal.GetStoreIssueItemDetailsFromRequest(SicSlno)

    End Function

    ''' <summary>
    ''' Takes no arguments and returns the parameter table unchanged.
    ''' </summary>
    Public Function LoadSupplyerEvaluationParameters() As DataTable
        Dim dal As New PharmacyStoreDAL
        Return dal.LoadSupplyerEvaluationParameters()
    End Function
    ''' <summary>
    ''' The whole list goes to the data layer in one call, and its Boolean is returned unchanged. An
    ''' empty list is forwarded without any check here.
    ''' </summary>
    Public Function SaveSupplyerEvaluationParameters(ByVal dataList As List(Of StoreSupplyerEvalParametersMaster)) As Boolean
        Dim dal As New PharmacyStoreDAL
        Return dal.SaveSupplyerEvaluationParameters(dataList)
    End Function

    ' Rate Edit 
    Public Function GetMedItems(ByVal filteData As String) As DataTable
        ' This and the other PharmacyStore calls in the rate editing group make no
        ' PharmacyStoreDAL instance in this method.
        Return PharmacyStore.GetMedItems(filteData)
    End Function

    Public Function GetParamForRateEditing() As DataTable
        Return PharmacyStore.GetParamForRateEditing()
    End Function

    Public Function GetMinMaxRateForRateEditing(ByVal ItemCode As String, ByVal StoreCode As String) As DataTable
        Return PharmacyStore.GetMinMaxRateForRateEditing(ItemCode, StoreCode)
    End Function

    Public Function GetItemCatDetailsForRateEditing(ByVal ItemCode As String, ByVal StoreCode As String) As DataTable
        ' This rate editing query and the next use a PharmacyStoreDAL instance, while their
        ' neighbours go through PharmacyStore.
        Dim rateDAL As New PharmacyStoreDAL
        Return rateDAL.GetItemCatDetailsForRateEditing(ItemCode, StoreCode)
    End Function

    Public Function GetItemStockDetailsByItemCodeForRateEditing(ByVal ItemCode As String, ByVal StoreCode As String) As DataTable
        Dim rateDAL As New PharmacyStoreDAL
        Return rateDAL.GetItemStockDetailsByItemCodeForRateEditing(ItemCode, StoreCode)
    End Function

    Public Function SaveRateEditing(ByVal RateEditingList As List(Of RateEditingDto), ByVal ItemCode As String, ByVal StoreCode As String, ByVal ItemName As String, Optional ByVal Reason As String = "")
        ' Reason defaults to the empty string. The item name is sent along with the item and store
        ' codes.
        Return PharmacyStore.SaveRateEditing(RateEditingList, ItemCode, StoreCode, ItemName, Reason)
    End Function

    ''' <summary>
    ''' This method is used to get the list of suppliers and purchase order date days; and for these suppliers, will return their days for auto GRN generation
    ''' </summary>
    Function GetSupplierListandDays(Optional ByVal sFilterConditions As String = "") As DataTable
        ' No access modifier is given, and a Function declared in a class defaults to Public. The
        ' filter text is passed on unchanged.
        Return New PharmacyStoreDAL().GetSupplierListandDays(sFilterConditions)
    End Function

    Public Function GetStoreParameters() As DataTable


        Dim pharmacyDal As New PharmacyStoreDAL
        ' Takes no arguments, so every call returns the full parameter table from the data layer.
        Return pharmacyDal.GetStoreParameters()

    End Function

    ''' <summary>
    ''' for supplier Analysis
    ''' </summary>

    Public Function GetSalesMedicineOnDates(ByVal frmDate As Date, ByVal toDate As Date, ByVal medCode As String) As DataTable

        ' Takes the same date range and medicine code as GetSalesPharmacyMedicineOnDates. The two
        ' differ only in the data-layer method they call.
        Dim PharmDal As New PharmacyStoreDAL
        Return PharmDal.GetSalesMedicineOnDates(frmDate, toDate, medCode)

    End Function
    ''' <summary>
    ''' Takes only the medicine code, with no date range, as does GetPharmacyStoreSales.
    ''' </summary>
    Public Function GetStoreIssueSales(ByVal medCode As String) As DataTable

        Dim PharmDal As New PharmacyStoreDAL
        Return PharmDal.GetStoreIssueSales(medCode)

    End Function
    Public Function GetPharmacyStoreSales(ByVal medCode As String) As DataTable

        Dim PharmDal As New PharmacyStoreDAL
        Return PharmDal.GetPharmacyStoreSales(medCode)

    End Function
    Public Function GetSalesPharmacyMedicineOnDates(ByVal frmDate As Date, ByVal toDate As Date, ByVal medCode As String) As DataTable

        Dim PharmDal As New PharmacyStoreDAL
        ' Both dates are required Date values and are passed in from, to order.
        Return PharmDal.GetSalesPharmacyMedicineOnDates(frmDate, toDate, medCode)

    End Function

    ''' <summary>
    ''' return categoty if retuned any
    ''' </summary>
    Public Function GetSalesCategory(Optional ByVal sfilter As String = "") As DataTable

        ' The filter text defaults to the empty string and is forwarded without escaping or
        ' validation in this layer.
        Dim PharmDal As New PharmacyStoreDAL
        Return PharmDal.GetSalesCategory(sfilter)

    End Function


    Public Function GetSupplierdetandManuf(Optional ByVal sfilter As String = "") As DataTable

        ' Like GetSalesCategory, the filter is optional and reaches the data layer unchanged.
        Dim PharmDal As New PharmacyStoreDAL
        Return PharmDal.GetSupplierdetandManuf(sfilter)

    End Function


    Public Function GetStockCheckDetails(Optional ByVal sfilter As String = "") As DataTable

        ' An omitted filter reaches the data layer as the empty string.
        Dim PharmDal As New PharmacyStoreDAL
        Return PharmDal.GetStockCheckDetails(sfilter)

    End Function
    Public Function GetQuotationNo(ByVal St_Code As String) As String

        Dim pharmacyDal As New PharmacyStoreDAL
        ' Declared to return String, so the data layer's value is handed back as text.
        Return pharmacyDal.GetQuotationNo(St_Code)

    End Function

    ''' <summary>
    ''' StCode and the date range are required. QtNo and itcode default to empty strings.
    ''' </summary>
    Public Function GetQutationList(ByVal StCode As String, ByVal DateFrm As Date, ByVal DateTo As Date, Optional ByVal QtNo As String = "", Optional ByVal itcode As String = "") As DataTable

        Dim pharmacyDal As New PharmacyStoreDAL
        Return pharmacyDal.GetQutationList(StCode, DateFrm, DateTo, QtNo, itcode)

    End Function

    Public Function GetQutationMaster(ByVal QtNo As String) As DataTable

        Dim pharmacyDal As New PharmacyStoreDAL
        ' Quotation master and details are fetched by separate calls with the same QtNo.
        Return pharmacyDal.GetQutationMaster(QtNo)

    End Function

    Public Function getQutationDetail(ByVal QtNo As String) As DataTable

        Dim pharmacyDal As New PharmacyStoreDAL
        ' Uses the same QtNo as GetQutationMaster, on a new data-layer object.
        Return pharmacyDal.getQutationDetail(QtNo)

    End Function


    ''' <summary>
    ''' Returns the DTO the data layer gives back, which may be a different object from QutDTO.
    ''' </summary>
    Public Function SaveQuotation(ByVal QutDTO As StoreQuotationDTO) As StoreQuotationDTO
        Dim pharmacyDal As New PharmacyStoreDAL
        Return pharmacyDal.SaveQuotation(QutDTO)
    End Function

    Public Function LoadSupplierDetailsforMarking(Optional ByVal scounter As String = "") As DataTable
        Dim pharmacyDal As New PharmacyStoreDAL
        ' scounter defaults to the empty string, so a call with no arguments still sends one.
        Return pharmacyDal.LoadSupplierDetailsforMarking(scounter)
    End Function

    Public Function LoadLastpurchases(Optional ByVal suCode As String = "", Optional ByVal scounter As String = "") As DataTable
        Dim pharmacyDal As New PharmacyStoreDAL
        ' suCode and scounter both default to empty strings, with supplier first.
        ' LoadpurchaseforPrint uses the same signature.
        Return pharmacyDal.LoadLastpurchases(suCode, scounter)
    End Function

    Public Function LoadpurchaseforPrint(Optional ByVal suCode As String = "", Optional ByVal scounter As String = "") As DataTable
        Dim pharmacyDal As New PharmacyStoreDAL
        ' Same optional arguments, in the same order, as LoadLastpurchases.
        Return pharmacyDal.LoadpurchaseforPrint(suCode, scounter)
    End Function


    Public Function Getlastpurchasefordisp(Optional ByVal itcode As String = "") As DataTable
        Dim pharmacyDal As New PharmacyStoreDAL
        ' itcode defaults to the empty string.
        Return pharmacyDal.Getlastpurchasefordisp(itcode)
    End Function

    Public Function UpdatePruchases(ByVal _PurchaseOrderMarkingDTO As PurchaseOrderMarkingDTO) As Boolean
        Dim pharmacyDal As New PharmacyStoreDAL
        ' Returns the data layer's Boolean unchanged.
        Return pharmacyDal.UpdatePruchases(_PurchaseOrderMarkingDTO)
    End Function

    Public Function SavePurchaseOrderMarking(ByVal _PurchaseOrderMarkingDTO As PurchaseOrderMarkingDTO) As String
        Dim pharmacyDal As New PharmacyStoreDAL
        ' Saves the same DTO type that UpdatePruchases takes, but returns a String instead of a
        ' Boolean.
        Return pharmacyDal.SavePurchaseOrderMarking(_PurchaseOrderMarkingDTO)
    End Function

    Public Function LoadParamforpurchaseordermarking(Optional ByVal scounter As String = "") As DataTable
        Dim pharmacyDal As New PharmacyStoreDAL
        Return pharmacyDal.LoadParamforpurchaseordermarking(scounter)
    End Function

    Public Function GetQutationLinkingData(ByVal Fdate As Date, ByVal Todate As Date, ByVal stCode As String) As DataTable
        Dim Dall As New PharmacyStoreDAL
        ' The range is passed as Date values, unlike GetStockAdjustmentHistory, which takes
        ' strings.
        Return Dall.GetQutationLinkingData(Fdate, Todate, stCode)
    End Function

    Public Function GetQutationsAgainstItem(ByVal ItemCode As String, ByVal Fdate As Date) As DataTable
        Dim Dall As New PharmacyStoreDAL
        ' Takes a single date, not a range, along with the item code.
        Return Dall.GetQutationsAgainstItem(ItemCode, Fdate)
    End Function

#Region "Purchase Claim"

    Public Function GetPurchaseClaimNumber(ByVal StoreCode As String) As String
        Dim dal As New PharmacyStoreDAL
        ' Takes only the store code and returns the data layer's string.
        Return dal.GetPurchaseClaimNumber(StoreCode)
    End Function

    Public Function SavePurchaseClaim(ByVal PurchaseClaimDto As PurchaseClaimDTO, Optional ByVal Mode As String = "")
        ' Mode defaults to the empty string.
        Return New PharmacyStoreDAL().SavePurchaseClaim(PurchaseClaimDto, Mode)
    End Function

    Public Function GetPurchaseClaimMaster(ByVal PurClaimSlNo As String) As DataTable
        ' Master and details of a claim come from separate calls that share PurClaimSlNo.
        Return New PharmacyStoreDAL().GetPurchaseClaimMaster(PurClaimSlNo)
    End Function

    Public Function GetPurchaseClaimDetails(ByVal PurClaimSlNo As String) As DataTable
        Return New PharmacyStoreDAL().GetPurchaseClaimDetails(PurClaimSlNo)
    End Function

    Public Function GetTinNumber() As String
        ' Takes no arguments and returns the data layer's string unchanged.
        Return New PharmacyStoreDAL().GetTinNumber()
    End Function

    Public Function GetDrugLicenseNo(ByVal StoreCode As String) As DataTable
        ' Unlike GetTinNumber, this is keyed by store code and returns a table.
        Return New PharmacyStoreDAL().GetDrugLicenseNo(StoreCode)
    End Function

    Public Function CancelPurchaseClaim(ByVal PurClaimSlNo As String, ByVal StoreCode As String, Optional ByVal CancelReason As String = "")
        Return New PharmacyStoreDAL().CancelPurchaseClaim(PurClaimSlNo, StoreCode, "")
    End Function

    Public Function GetPurchaseClaimList(ByVal StoreCode As String, ByVal DateFrm As Date, ByVal DateTo As Date, Optional ByVal sFilter As String = "") As DataTable
        ' The store and date range are required. sFilter defaults to the empty string.
        Return New PharmacyStoreDAL().GetPurchaseClaimList(StoreCode, DateFrm, DateTo, sFilter)
    End Function

    Public Function GetCurrency() As DataTable
        ' Takes no arguments and returns the data layer's table unchanged.
        Return New PharmacyStoreDAL().GetCurrency()

    End Function

#End Region

    Public Function EvaluationDateCheck(ByVal fDate As Date, ByVal tDate As Date) As Integer
        Dim Dall As New PharmacyStoreDAL
        ' The Integer from the data layer is returned unchanged, with no meaning added here.
        Return Dall.EvaluationDateCheck(fDate, tDate)
    End Function


    ''' <summary>
    ''' The four supplier evaluation wrappers differ only in the code passed first to
    ''' SupplierEvaluationDetails: "CP", "DL", "RK" or "QA". The dates and store code pass through
    ''' unchanged.
    ''' </summary>
    Public Function SupplyerCPEvaluationDetails(ByVal fDate As Date, ByVal tDate As Date, ByVal stcode As String) As DataTable
        Dim Dall As New PharmacyStoreDAL
        ' "CP" is sent ahead of the dates and store code.
        Return Dall.SupplierEvaluationDetails("CP", fDate, tDate, stcode)
    End Function


    Public Function SupplyerDLEvaluationDetails(ByVal fDate As Date, ByVal tDate As Date, ByVal stcode As String) As DataTable
        Dim Dall As New PharmacyStoreDAL
        ' "DL" is sent ahead of the dates and store code.
        Return Dall.SupplierEvaluationDetails("DL", fDate, tDate, stcode)
    End Function


    Public Function SupplyerRKEvaluationDetails(ByVal fDate As Date, ByVal tDate As Date, ByVal stcode As String) As DataTable
        Dim Dall As New PharmacyStoreDAL
        ' "RK" is sent ahead of the dates and store code.
        Return Dall.SupplierEvaluationDetails("RK", fDate, tDate, stcode)
    End Function

    Public Function SupplyerQAEvaluationDetails(ByVal fDate As Date, ByVal tDate As Date, ByVal stcode As String) As DataTable
        Dim Dall As New PharmacyStoreDAL
        ' "QA" is sent ahead of the dates and store code.
        Return Dall.SupplierEvaluationDetails("QA", fDate, tDate, stcode)
    End Function

    ''' <summary>
    ''' Unlike the four coded wrappers above, this takes no store code, only the date range.
    ''' </summary>
    Public Function GetSupplyerEvaluationDetails(ByVal fDate As Date, ByVal tDate As Date)
        Dim Dall As New PharmacyStoreDAL
        Return Dall.GetSupplyerEvaluationDetails(fDate, tDate)
    End Function

    ''' <summary>
    ''' The single pucslno string is forwarded as given, and this layer does not split it.
    ''' </summary>
    Public Function getPoNoFromPuCSlnoList(ByVal pucslno As String)
        Dim Dall As New PharmacyStoreDAL
        Return Dall.getPoNoFromPuCSlnoList(pucslno)
    End Function

    Public Function getVENSno() As Integer
        Dim Dall As New PharmacyStoreDAL
        ' Takes no arguments and returns an Integer straight from the data layer.
        Return Dall.getVENSno()
    End Function

    ''' <summary>
    ''' Master and detail lists are saved by separate calls, each on its own data-layer object. A
    ''' caller saving both makes two independent requests, master first only if it calls them in
    ''' that order.
    ''' </summary>
    Public Function saveVenderEavlMastData(ByVal _venListMast As List(Of venerEvalMast)) As Boolean
        Dim Dall As New PharmacyStoreDAL
        Return Dall.saveVenderEavlMastData(_venListMast)
    End Function

    ''' <summary>
    ''' Takes the detail list type, venerEvalDet, even though the parameter is named the same as in
    ''' the master save.
    ''' </summary>
    Public Function saveVenderEavlDetData(ByVal _venListMast As List(Of venerEvalDet)) As Boolean
        Dim Dall As New PharmacyStoreDAL
        Return Dall.saveVenderEavlDetData(_venListMast)
    End Function

#Region "Stock Adjustment"

    ''' <summary>
    ''' Mode defaults to the empty string.
    ''' </summary>
    Public Function SaveStockAdjustment(ByVal StockAdjustmentDto As StoreStockAdjustmentDto, Optional ByVal Mode As String = "")
        Return New PharmacyStoreDAL().SaveStockAdjustment(StockAdjustmentDto, Mode)
    End Function

    Public Function GetStockAdjustmentParams() As String
        ' Returns the parameters as one String rather than a table.
        Return New PharmacyStoreDAL().GetStockAdjustmentParams()
    End Function

    ''' <summary>
    ''' The dates stay strings here. This layer does no parsing or format checking before handing
    ''' them on.
    ''' </summary>
    Public Function GetStockAdjustmentHistory(ByVal StoreCode As String, ByVal FromDate As String, ByVal ToDate As String, Optional ByVal ItemCode As String = "") As DataTable
        Return New PharmacyStoreDAL().GetStockAdjustmentHistory(StoreCode, FromDate, ToDate, ItemCode)
    End Function

    Public Function CancelStockAdjustment(ByVal StockAdjSlNo As String, ByVal StoreCode As String)
        ' Unlike most cancel methods here, this one takes no reason parameter.
        Return New PharmacyStoreDAL().CancelStockAdjustment(StockAdjSlNo, StoreCode)
    End Function

    Public Function GetItemDetailsByItemCode_DocNo_DocType(ByVal ItemCode As String, ByVal DocNo As String, ByVal DocType As String, ByVal StoreCode As String) As DataTable
        ' The four keys are sent in the order item, document number, document type, store.
        Return New PharmacyStoreDAL().GetItemDetailsByItemCode_DocNo_DocType(ItemCode, DocNo, DocType, StoreCode)
    End Function

    Public Function GetStockAdjustmentByID(ByVal StSlNo As String, ByVal StoreCode As String) As DataTable
        Return New PharmacyStoreDAL().GetStockAdjustmentByID(StSlNo, StoreCode)
    End Function

    Public Function GetBatchDetailsForstockAdjustment(ByVal sWord As String, ByVal ItemCode As String, ByVal StoreCode As String) As DataTable
        ' sWord goes first, ahead of the item and store codes.
        Return New PharmacyStoreDAL().GetBatchDetailsForstockAdjustment(sWord, ItemCode, StoreCode)
    End Function

    Public Function GetBatchDetailsForMultipleItemStockAdjustment(ByVal ItemCode As String, ByVal StoreCode As String) As DataTable
        ' Item code comes before store code here. GetNilQtyBatchesForMultiStockAdjByItemCode uses
        ' the reverse order.
        Return New PharmacyStoreDAL().GetBatchDetailsForMultipleItemStockAdjustment(ItemCode, StoreCode)
    End Function

    Public Function GetBatchDetailsForBATCHRQD(ByVal ItemCode As String) As DataTable
        ' Takes only the item code, with no store.
        Return New PharmacyStoreDAL().GetBatchDetailsForBATCHRQD(ItemCode)
    End Function

    Public Function GetNilQtyBatchesForMultiStockAdjByItemCode(ByVal StoreCode As String, ByVal ItemCode As String) As DataTable
        ' Store code comes first here, the opposite of
        ' GetBatchDetailsForMultipleItemStockAdjustment.
        Return New PharmacyStoreDAL().GetNilQtyBatchesForMultiStockAdjByItemCode(StoreCode, ItemCode)
    End Function

    Public Function SaveMultipleStockAdjustment(ByVal _stockAdjList As List(Of StoreStockAdjustmentDto))
        ' The whole list is handed to the data layer in one call, unlike SaveStockAdjustment,
        ' which takes a single DTO.
        Return New PharmacyStoreDAL().SaveMultipleStockAdjustment(_stockAdjList)
    End Function
#End Region

    Public Function GetSingleQuotations(ByVal ItemCodes As String) As DataSet
        ' Returns a DataSet, which can hold several tables, unlike the DataTable most methods here
        ' return.
        Return New PharmacyStoreDAL().GetSingleQuotations(ItemCodes)

    End Function

    Public Function GetLastQuotations(ByVal ItemCodes As String, ByVal Suppliers As String) As DataSet
        ' Also returns a DataSet. Item codes and suppliers each travel as one string.
        Return New PharmacyStoreDAL().GetLastQuotations(ItemCodes, Suppliers)
    End Function

    Public Function SaveQuotationLinking(ByVal ListStoreQuotationLinking As List(Of StoreQuotationLinking)) As Boolean
        ' The list goes in one call, and the Boolean result is returned unchanged.
        Return New PharmacyStoreDAL().SaveQuotationLinking(ListStoreQuotationLinking)

    End Function

    Public Function GetTemporaryGRNs(Optional ByVal Supplier As String = "", Optional ByVal Store As String = "", Optional ByVal Manfactr As String = "") As DataTable
        Dim pharmacyDal As New PharmacyStoreDAL
        ' All three filters default to empty strings, so a call with no arguments sends three
        ' empty strings.
        Return pharmacyDal.GetTemporaryGRNs(Supplier, Store, Manfactr)
    End Function

    Public Function GetDetailedTMPgrn(Optional ByVal TempGrnSlno As String = "", Optional ByVal savedstatus As String = "") As DataTable
        ' Both arguments default to empty strings.
        Return New PharmacyStoreDAL().GetDetailedTMPgrn(TempGrnSlno, savedstatus)

    End Function

    ''' <summary>
    ''' When sMode is omitted it is "PO", so a caller that leaves it out always gets that mode.
    ''' </summary>
    Public Function GRNloadPurchaseOrders(Optional ByVal Supplier As String = "", Optional ByVal Store As String = "", Optional ByVal Manfactr As String = "", Optional ByVal sMode As String = "PO") As DataTable
        Return New PharmacyStoreDAL().GRNloadPurchaseOrders(Supplier, Store, Manfactr, sMode)
    End Function

    Public Function GetDetailedPOs(Optional ByVal PoSlno As String = "") As DataTable
        ' PoSlno defaults to the empty string.
        Return New PharmacyStoreDAL().GetDetailedPOs(PoSlno)
    End Function

    Public Function ConfirmApprovalRequired(Optional ByVal Store As String = "")
        ' Store defaults to the empty string.
        Return New PharmacyStoreDAL().ConfirmApprovalRequired(Store)
    End Function

    Public Function ConfirmPOalreadyWithGRN(Optional ByVal pocslno As String = "") As Integer
        ' Returns the data layer's Integer. pocslno defaults to the empty string.
        Return New PharmacyStoreDAL().ConfirmPOalreadyWithGRN(pocslno)
    End Function

End Class
