' Exposes pharmacy store operations (hospitals, stores, pending and expiring stock, requisitions,
' store parameters, damage entries and opening stock) by forwarding each call to PharmacyStoreDAL
' and handing back whatever it returns. Nothing here validates inputs, caches results or opens
' transactions, so any rule on codes, filters or defaults is not applied at this level. Most
' members share the single DAL instance held in a field, while SaveDamageEntry, GetCategories and
' GetBatches build a fresh one per call. The class keeps no other state between calls and imposes
' no order in which they must be made.
Imports SautinSoft.RtfToHtml
Imports System.Data.SqlClient
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports Cylaza.Sysatro.CAS.Core
Partial Public Class PharmacyStoreBLL
    ''' <summary>
    ''' Created with each BLL object and reused by every method except the three that construct
    ''' their own DAL, so any state the DAL keeps between calls is shared by those methods for the
    ''' lifetime of this object.
    ''' </summary>
    Private PharmacyStore As New PharmacyStoreDAL()
    Public Function GetHospital(ByVal HoCode As String) As DataTable
        Return PharmacyStore.GetHospital(HoCode)
    End Function
    ''' <summary>
    ''' The optional code, search word and outlet flag are all strings and pass through untouched,
    ''' so how they narrow the store list is decided by the DAL.
    ''' </summary>
    Public Function GetStore(ByVal HoCode As String, Optional ByVal StCode As String = "", Optional ByVal word As String = "", Optional ByVal AssignedOutletsOnly As String = "") As DataTable
        Return PharmacyStore.GetStore(HoCode, StCode, word, AssignedOutletsOnly)
    End Function
    Public Function GetPendingStock(ByVal HoCode As String) As DataTable
        Return PharmacyStore.GetPendingStock(HoCode)
    End Function
    ''' <summary>
    ''' A Date parameter defaulting to Nothing holds DateTime.MinValue, so a caller that omits
    ''' _ExpDate still sends a concrete date. days and type stay strings and are forwarded unparsed.
    ''' </summary>
    Public Function GetExpiryItem(ByVal days As String, ByVal type As String, ByVal HoCode As String, ByVal stcode As String, Optional ByVal _ExpDate As Date = Nothing) As DataTable
        Return PharmacyStore.GetExpiryItem(days, type, HoCode, stcode, _ExpDate)
    End Function
    Public Function GetDate() As Date
        Return PharmacyStore.GetDate()
    End Function
    Public Function Getstoreno(ByVal stcode As String) As DataTable
        Return PharmacyStore.Getstoreno(stcode)
    End Function
    Public Function GetSISlNo(ByVal finyear As String, ByVal HoCode As String) As String
        Return PharmacyStore.GetSISlNo(finyear, HoCode)
    End Function
    ''' <summary>
    ''' This method and GetStoreReqNumberofStoreRequest take identical parameters but reach
    ''' different DAL queries, so pick by which DAL query is wanted, not by the signature.
    ''' </summary>
    Public Function getstorereqno(ByVal srno As String, ByVal stcode As String, Optional ByVal srcSlno As String = "") As DataTable
        Return PharmacyStore.getstorereqno(srno, stcode, srcSlno)
    End Function
    Public Function GetStoreReqNumberofStoreRequest(ByVal srno As String, ByVal stcode As String, Optional ByVal srcSlno As String = "") As DataTable
        Return PharmacyStore.GetStoreReqNumberofStoreRequest(srno, stcode, srcSlno)
    End Function
    Public Function getreqcount(ByVal srslno As String) As Integer
        Return PharmacyStore.getreqcount(srslno)
    End Function
    Public Function getreqapprv(ByVal oucode As String, ByVal stcode As String) As String
        Return PharmacyStore.getreqapprv(oucode, stcode)
    End Function
    Public Function getitem(ByVal srslno As String, ByVal oucode As String, ByVal stcode As String, ByVal approvaltype As String) As DataTable
        Return PharmacyStore.getitem(srslno, oucode, stcode, approvaltype)
    End Function
    Public Function getitemBatch(ByVal itcode As String, ByVal stcode As String, ByVal itdate As String) As DataTable
        Return PharmacyStore.getitemBatch(itcode, stcode, itdate)
    End Function
    Public Function LoadstoreDetails(ByVal stcode As String, ByVal filter As String) As DataTable
        Return PharmacyStore.LoadstoreDetails(stcode, filter)
    End Function
    Public Function LoadstoreMast(ByVal sislno As String) As DataTable
        Return PharmacyStore.LoadstoreMast(sislno)
    End Function
    Public Function LoadstoreDetl(ByVal sislno As String) As DataTable
        Return PharmacyStore.LoadstoreDetl(sislno)
    End Function
    ''' <summary>
    ''' One StoreParameterDto is read here and written back by the Save methods below. Common, GRN
    ''' and request-issue saves also take hocode, while PO, indent-versus-quotation and
    ''' reorder-level saves take only stcode.
    ''' </summary>
    Public Function LoadCommonParameters(ByVal stcode As String, ByVal mhcode As String) As StoreParameterDto
        Return PharmacyStore.LoadCommonParameters(stcode, mhcode)
    End Function
    ''' <summary>
    ''' Forwards to a DAL method with a different name, SaveStoreCommonParameters, so searches for
    ''' SaveCommonParameters in the data layer will not find it.
    ''' </summary>
    Public Function SaveCommonParameters(ByVal storeParameter As StoreParameterDto, ByVal stcode As String, ByVal hocode As String) As Boolean
        Return PharmacyStore.SaveStoreCommonParameters(storeParameter, stcode, hocode)
    End Function
    Public Function SaveGrnParameters(ByVal storeParameter As StoreParameterDto, ByVal stcode As String, ByVal hocode As String) As Boolean
        Return PharmacyStore.SaveGrnParameters(storeParameter, stcode, hocode)
    End Function
    Public Function SavePOParameters(ByVal storeParameter As StoreParameterDto, ByVal stcode As String) As Boolean
        Return PharmacyStore.SavePOParameters(storeParameter, stcode)
    End Function
    Public Function SaveIndentVsQuotationParameters(ByVal storeParameter As StoreParameterDto, ByVal stcode As String) As Boolean
        Return PharmacyStore.SaveIndentVsQuotationParameters(storeParameter, stcode)
    End Function
    Public Function SaveStoreRequestIssueParameters(ByVal storeParameter As StoreParameterDto, ByVal stcode As String, ByVal hocode As String) As Boolean
        Return PharmacyStore.SaveStoreRequestIssueParameters(storeParameter, stcode, hocode)
    End Function
    Public Function SaveReorderLevelParameters(ByVal storeParameter As StoreParameterDto, ByVal stcode As String) As Boolean
        Return PharmacyStore.SaveReorderLevelParameters(storeParameter, stcode)
    End Function
    Public Function GetHospitalParam() As Integer
        Return PharmacyStore.GetHospitalParam()
    End Function
    Public Function GetCentralHospitalParam(ByVal HoCode As String) As String
        Return PharmacyStore.GetCentralHospitalParam(HoCode)
    End Function
    ''' <summary>
    ''' The three filters and the item code are forwarded positionally in the same order, so
    ''' swapping _Filter arguments at a call site changes which DAL filter each value feeds.
    ''' </summary>
    Public Function GetPurchaseOrderList(ByVal StCode As String, ByVal DateFrm As Date, ByVal DateTo As Date, Optional ByVal _Filter As String = "", Optional ByVal _Filter1 As String = "", Optional ByVal _Filter2 As String = "", Optional ByVal itcode As String = "") As DataTable
        Return PharmacyStore.GetPurchaseOrderList(StCode, DateFrm, DateTo, _Filter, _Filter1, _Filter2, itcode)

    End Function
    Public Function GetREquesitionDetailsList(ByVal StCode As String, ByVal DateFrm As Date, ByVal DateTo As Date, Optional ByVal reqID As String = "") As DataTable
        Return PharmacyStore.GetREquesitionDetailsList(StCode, DateTo, DateFrm, reqID)

    End Function
    Function GetItemWiseInformation(ByVal StCode As String, Optional ByVal SrStr As String = "") As DataTable
        Return PharmacyStore.GetItemWiseInformation(StCode, SrStr)
    End Function

    ''' <summary>
    ''' With no As clause the function returns Object, so callers get the DAL result untyped and
    ''' must cast it themselves.
    ''' </summary>
    Function GetItemSupplyerInformation(ByVal ItCode As String)
        Return PharmacyStore.GetItemSupplyerInformation(ItCode)
    End Function

    Function GetGenericList(ByVal CmCode As String) As DataTable
        Return PharmacyStore.GetGenericList(CmCode)
    End Function
    Public Function GetREquesitionitemList(ByVal sr_no As String) As DataTable
        Return PharmacyStore.GetREquesitionitemList(sr_no)
    End Function
    ''' <summary>
    ''' All date and outlet bounds are optional strings, so callers can pass any text and no date
    ''' format is checked before the DAL receives it.
    ''' </summary>
    Function GetCancellingRequisitions(ByVal stcode As String, ByVal mhcode As String, Optional ByVal fdate As String = "", Optional ByVal tdate As String = "", Optional ByVal oucode As String = "") As DataTable
        Return PharmacyStore.GetCancellingRequisitions(stcode, mhcode, fdate, tdate, oucode)
    End Function
    ''' <summary>
    ''' The ApplogDto travels with the cancellation data, so the DAL receives the log details in the
    ''' same call as the requisition update.
    ''' </summary>
    Public Function UpdateRequisition(ByVal srcSlNo As String, ByVal srNo As String, ByVal reason As String, ByVal _ApplogDTO As ApplogDto) As Boolean
        Return PharmacyStore.UpdateRequisition(srcSlNo, srNo, reason, _ApplogDTO)
    End Function
    ''' <summary>
    ''' Uses a new DAL instance rather than the shared field, so this save does not go through the
    ''' object used by the other methods. The returned string comes straight from the DAL.
    ''' </summary>
    Public Function SaveDamageEntry(ByVal _DamageDto As DamageDto) As String
        Dim Mydata As New PharmacyStoreDAL
        Return Mydata.SaveDamageEntry(_DamageDto)
    End Function
    Function GetSlNo() As Integer
        Return PharmacyStore.GetSlNo()
    End Function

    ''' <summary>
    ''' Also builds its own DAL per call; the search word defaults to an empty string and is
    ''' forwarded as is.
    ''' </summary>
    Public Function GetCategories(Optional ByVal word As String = "") As DataTable
        Dim storeDal As New PharmacyStoreDAL
        Return storeDal.GetCategories(word)
    End Function
    ''' <summary>
    ''' Same per-call DAL pattern as GetCategories, with the item code and search word both
    ''' optional.
    ''' </summary>
    Public Function GetBatches(ByVal stcode As String, Optional ByVal itCode As String = "", Optional ByVal word As String = "") As DataTable
        Dim storeDal As New PharmacyStoreDAL
        Return storeDal.GetBatches(stcode, itCode, word)
    End Function
    Public Function GetItemsByStore(ByVal StoreCode As String, Optional ByVal itcode As String = "", Optional ByVal _filter As String = "") As DataTable
        Return PharmacyStore.GetItemsByStore(StoreCode, itcode, _filter)
    End Function

#Region "Opening Stock"
    ''' <summary>
    ''' Lookup and save methods used while entering opening stock, all forwarding to the shared DAL.
    ''' </summary>
    Public Function GetSupplier(ByVal StoreCode As String, Optional ByVal SearchVal As String = "", Optional ByVal serWithCode As String = "") As DataTable
        Return PharmacyStore.GetSupplier(StoreCode, SearchVal, serWithCode)
    End Function
    Public Function GetManuf(Optional ByVal SearchVal As String = "") As DataTable
        Return PharmacyStore.GetManuf(SearchVal)
    End Function
    Public Function GetTax(Optional ByVal SearchVal As String = "") As DataTable
        Return PharmacyStore.GetTax(SearchVal)
    End Function
    ''' <summary>
    ''' Declared without a return type, so it returns Object carrying whatever the DAL save
    ''' produces; the whole list is passed in one call.
    ''' </summary>
    Public Function SaveOpeningStock(ByVal OpeningStockList As List(Of OpeningStockDTO))
        Return PharmacyStore.SaveOpeningStock(OpeningStockList)
    End Function
    Public Function GetOpeningStock(ByVal ItemCode As String, ByVal StoreCode As String) As DataTable
        Return PharmacyStore.GetOpeningStock(ItemCode, StoreCode)
    End Function
    ''' <summary>
    ''' Returns the DAL's answer as a string rather than a Boolean, so callers compare the text
    ''' themselves.
    ''' </summary>
    Public Function GetBatchRequired(ByVal ItemCode As String) As String
        Return PharmacyStore.GetBatchRequired(ItemCode)
    End Function
    ''' <summary>
    ''' Returns a DataTable rather than a yes or no answer, so callers inspect its rows to judge the
    ''' monthly process date for the store.
    ''' </summary>
    Public Function CheckMonthlyProcessDate(ByVal StoreCode As String) As DataTable
        Return PharmacyStore.CheckMonthlyProcessDate(StoreCode)
    End Function
    ''' <summary>
    ''' Takes no hospital code, like GetDate and GetHospitalParam, so the DAL alone decides which
    ''' hospital's currency is returned.
    ''' </summary>
    Public Function GetHospitalDefaultCurrency() As DataTable
        Return PharmacyStore.GetHospitalDefaultCurrency()
    End Function
#End Region

End Class
