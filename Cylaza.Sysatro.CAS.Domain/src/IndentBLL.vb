' Acts as a thin business layer over IndentDAL for outlet, store and pharmacy stock work:
' requisitions and returns, approvals, issue marking, stock consumption, adjustments, damage
' entries, rate editing, opening stock and settings lookups. Every method builds a new IndentDAL,
' passes its arguments on and returns the DAL's result. The class holds no fields, so no state
' links one call to the next. Only a few methods change data on the way. Requisition reads and
' inserts blank out the store or pharmacy code according to StoreRqtTo, and requisition and return
' inserts stamp the financial year and a running item order before saving. The class enforces no
' call order; the stock-consumption inserts, for example, receive their serial numbers as
' arguments rather than generating them.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

''' <summary>
''' The class has no fields, so one instance can serve any number of calls. Each method opens its
''' own IndentDAL and drops it when it returns, and this class does no connection or transaction
''' handling of its own.
''' </summary>
Public Class IndentBLL

    Public Function GetOutletList(Optional MhCode As String = "", Optional UsCode As String = "", Optional sWord As String = "") As DataTable
        ' All three filters default to empty strings and are passed on unchanged, so an omitted
        ' filter reaches the DAL as "" rather than Nothing. How "" affects the outlet list is
        ' decided there.
        Dim _triageDal As New IndentDAL
        Return _triageDal.GetOutletList(MhCode, UsCode, sWord)
    End Function

    '\\ common fucntions starts here
    Public Function GetMultiHospitalList(Optional sWord As String = "", Optional CurMhCode As String = "", Optional sFilter As String = "") As DataTable
        ' The arguments are forwarded in the order sWord, CurMhCode, sFilter, which is not the
        ' MhCode-first order used by GetOutletList. Keep the positional order intact if either
        ' signature changes.
        Dim _triageDal As New IndentDAL
        Return _triageDal.GetMultiHospitalList(sWord, CurMhCode, sFilter)
    End Function

    Public Function GetMedicineGroup(Optional sWord As String = "", Optional MhCode As String = "") As DataTable
        Dim _triageDal As New IndentDAL
        Return _triageDal.GetMedicineGroup(sWord)
    End Function

    Public Function GetMedicineCategory(Optional sWord As String = "", Optional SelAll As String = "") As DataTable
        ' SelAll is a string flag, not a Boolean, and is forwarded verbatim. A caller must supply
        ' exactly the value the DAL compares against; a near match such as a different case or
        ' extra spaces is not normalised here.
        Dim _triageDal As New IndentDAL
        Return _triageDal.GetMedicineCategory(sWord, SelAll)
    End Function

    Public Function GetMedicine(Optional sWord As String = "", Optional MgCode As String = "") As DataTable
        ' Both filters are optional strings forwarded unchanged, so calling with no arguments
        ' sends two empty strings to the DAL.
        Dim _triageDal As New IndentDAL
        Return _triageDal.GetMedicine(sWord, MgCode)
    End Function
    Public Function GetStoreReqPendingList(Type As String, US_CODE As String, MhCode As String, OuCode As String, FrmDate As DateTime, ToDate As DateTime, Optional SelStPhCode As String = "") As DataTable
        ' The date range is passed as full DateTime values with no truncation. Any time-of-day
        ' part left on FrmDate or ToDate reaches the DAL untouched, so callers who want whole days
        ' must set the times themselves.
        Dim _triageDal As New IndentDAL
        Return _triageDal.GetStoreReqPendingList(Type, US_CODE, MhCode, OuCode, FrmDate, ToDate, SelStPhCode)
    End Function
    Public Function GetStoreList(Optional sWord As String = "", Optional MhCode As String = "", Optional Mode As String = "") As DataTable
        ' Mode is an optional string forwarded as-is after sWord and MhCode; an omitted Mode
        ' arrives at the DAL as "".
        Dim _triageDal As New IndentDAL
        Return _triageDal.GetStoreList(sWord, MhCode, Mode)
    End Function

    Public Function MedStockFromPharmacy(Str_PhCode As String, Str_OuCode As String, Optional McCode As String = "",
    Optional sWord As String = "", Optional Mode As String = "", Optional Clinic As String = "", Optional ItCode As String = "") As DataTable
        ' The pharmacy and outlet codes are required; the five optional filters follow in the
        ' order McCode, sWord, Mode, Clinic, ItCode. MedStockFromStore below has the same shape
        ' without ItCode, so the two line up by position only up to Clinic.
        Dim _triageDal As New IndentDAL
        Return _triageDal.MedStockFromPharmacy(Str_PhCode, Str_OuCode, McCode, sWord, Mode, Clinic, ItCode)
    End Function
    Public Function MedStockFromStore(Str_StoreCode As String, Str_OuCode As String, Optional McCode As String = "",
    Optional sWord As String = "", Optional Mode As String = "", Optional Clinic As String = "") As DataTable
        ' This is the store counterpart of MedStockFromPharmacy. It sends six arguments with no
        ' item-code slot, so a single-item store lookup has to go through
        ' MedStockDetailsForRequest instead.
        Dim _triageDal As New IndentDAL
        Return _triageDal.MedStockFromStore(Str_StoreCode, Str_OuCode, McCode, sWord, Mode, Clinic)
    End Function

    Public Function MedStockDetailsForRequest(Str_StoreCode As String, Str_OuCode As String, Optional McCode As String = "", Optional itCode As String = "", Optional Mode As String = "", Optional Clinic As String = "") As DataTable
        ' The fourth argument here is an item code, not a search word as in the stock lookups
        ' above. Passing a search term in that slot would be read by the DAL as itCode.
        Dim _triageDal As New IndentDAL
        Return _triageDal.MedStockDetailsforRequest(Str_StoreCode, Str_OuCode, McCode, itCode, Mode, Clinic)
    End Function
    Public Function MedStockReturnFromStore(Str_StoreCode As String, Str_OuCode As String, Mode As String, Optional McCode As String = "",
    Optional sWord As String = "") As DataTable
        ' Mode is required here and comes third, ahead of the optional McCode and sWord. In the
        ' other stock lookups Mode is optional and later, so arguments cannot be copied across by
        ' position.
        Dim _triageDal As New IndentDAL
        Return _triageDal.MedStockReturnFromStore(Str_StoreCode, Str_OuCode, Mode, McCode, sWord)
    End Function

    '\\ common fucntions ends here
    '\\ store requisition fucntions starts here
    Public Function GetNewStoreRequisitionNo() As String
        Dim _indDb As New IndentDAL
        ' Returns the DAL's requisition number as a string with no formatting or checks added
        ' here.
        Return _indDb.GetNewStoreRequisitionNo
    End Function
    Public Function GetOutlets(Optional outletCode As String = "") As DataTable
        ' The default empty outletCode is forwarded as-is; the DAL decides what an empty code
        ' selects.
        Dim _Db As New IndentDAL
        Return _Db.GetOutlets(outletCode)
    End Function

    Public Function GetAllPharmacies(Optional pharmCode As String = "", Optional ClinicCode As String = "", Optional OuCode As String = "") As DataTable
        ' All three codes are optional and forwarded as empty strings when omitted.
        Dim _indentDb As New IndentDAL
        Return _indentDb.GetAllPharmacies(pharmCode, ClinicCode, OuCode)
    End Function
    Public Function GetAllStores(Optional storeCode As String = "", Optional ClinicCode As String = "") As DataTable
        ' This takes a store code and a clinic code but, unlike GetAllPharmacies, no outlet code.
        Dim _indentDb As New IndentDAL
        Return _indentDb.GetAllStores(storeCode, ClinicCode)
    End Function
    Public Function GetStoreRequestsList(Optional _storeReqDto As StoreNewRequisitionDto = Nothing, Optional frmPrint As Boolean = True) As DataTable
        ' The DTO defaults to Nothing and is passed on even then, so the DAL receives a null DTO
        ' when the caller omits it. frmPrint defaults to True, so callers that leave it out get
        ' the frmPrint = True variant of the query.
        Dim _indentDb As New IndentDAL
        Return _indentDb.GetStoreRequestsList(_storeReqDto, frmPrint)
    End Function
    Public Function PendingStoreReqestMaster(outlet As String) As String
        ' Returns a single string rather than a table, built by the DAL from the outlet code
        ' alone.
        Dim _IndDb As New IndentDAL
        Return _IndDb.PendingStoreReqestMaster(outlet)
    End Function
    Public Function GetpendingQty(itemCode As String, outletCode As String) As DataTable
        Dim _IndentDal As New IndentDAL
        ' The DAL's third argument is always an empty string here, so callers of this layer cannot
        ' set it; only the item and outlet codes vary.
        Return _IndentDal.GetpendingQty(itemCode, outletCode, "")
    End Function

    Public Function GetReorderLevel(itemCode As String, outletCode As String) As DataTable
        Dim _IndentDal As New IndentDAL
        ' Both codes are required and forwarded unchanged.
        Return _IndentDal.GetReorderLevel(itemCode, outletCode)
    End Function
    Public Function CheckForIntentAuthentication(_storereqDto As StoreNewRequisitionDto) As Boolean
        Dim _indentDal As New IndentDAL
        ' Returns the DAL's Boolean verdict for the whole DTO; nothing in the DTO is adjusted
        ' first.
        Return _indentDal.CheckForIntentAuthentication(_storereqDto)
    End Function
    Public Function GetRequestedItemList(_storeReqDto As StoreNewRequisitionDto) As DataTable
        ' The caller's DTO is changed in place before the query, and the blank code it gets here
        ' stays on that object after the call returns.
        Dim _Db As New IndentDAL
        ' When StoreRqtTo trims to "P" the store code is blanked, otherwise the pharmacy code is,
        ' so the DAL sees only one source code. For example, StoreRqtTo " P " with both codes set
        ' leaves only PharmCode. StoreRqtTo must not be Nothing, because Trim is called on it.
        If _storeReqDto.StoreRqtTo.Trim() = "P" Then
            _storeReqDto.StoreCode = ""
        Else
            _storeReqDto.PharmCode = ""
        End If
        Return _Db.GetRequestedItemList(_storeReqDto)
    End Function
    Public Function InsertRequisitionRequest(_StoreReq As StoreNewRequisitionDto) As StoreNewRequisitionDto
        ' The DTO is prepared in three steps before saving: financial year, source-code blanking
        ' and item ordering. All three write into the caller's object.
        Dim _Db As New IndentDAL
        Dim _Settings As New SettingsBLL
        ' The year comes from SettingsBLL for today's date on the machine running this code, not
        ' from any date on the DTO. A requisition saved just after a year boundary is filed under
        ' the new year even if it was filled in earlier.
        _StoreReq.StoreReqFinYear = _Settings.GetFinancialYear(DateTime.Now.Date)
        ' This is the same "P" rule as GetRequestedItemList, so a saved requisition and its later
        ' item listing blank the same code field.
        If _StoreReq.StoreRqtTo.Trim() = "P" Then
            _StoreReq.StoreCode = ""
        Else
            _StoreReq.PharmCode = ""
        End If
        ' Every item is renumbered 1, 2, 3 and so on in list order, and the number is stored as a
        ' string, overwriting any order the caller set; three items get "1", "2", "3". An empty
        ' list saves with nothing numbered, and a ReqStoreItem of Nothing makes the For Each
        ' throw.
        Dim no = 1
        For Each Storereq In _StoreReq.ReqStoreItem
            Storereq.SrItem_Order = CStr(no)
            no += 1
        Next
        ' Returns the DTO the DAL's insert gives back, not necessarily _StoreReq itself.
        Return _Db.InsertRequisitionRequest(_StoreReq)
    End Function
    Public Function UpdateRequisitionRequest(_storeReqDto As StoreNewRequisitionDto) As Boolean
        ' Unlike the insert, no financial year, code blanking or renumbering is applied; the DTO
        ' is saved exactly as the caller built it.
        Dim _Db As New IndentDAL
        Return _Db.UpdateRequisitionRequest(_storeReqDto)
    End Function
    Public Function CancelRequisitionRequset(_storeReqDto As StoreNewRequisitionDto)
        ' The function has no As clause, so its return type is Object and the DAL's result reaches
        ' callers untyped.
        Dim _Db As New IndentDAL
        Return _Db.CancelRequisitionRequset(_storeReqDto)
    End Function

    Function GetMarkedOulets(sUserCode As String, Optional sOutCode As String = "", Optional MhCode As String = "", Optional Cmodule As String = "", Optional AssignedOutletsOnly As String = "") As DataTable
        Dim _setDB As New IndentDAL
        Return _setDB.GetMarkedOulets(sUserCode, sOutCode, MhCode, Cmodule)
    End Function

    Public Function SaveUsersOutletMarking(sUserCode As String, sOutlets As String, Rights As String, sMhCodes As String, CModule As String) As Boolean
        ' sOutlets and sMhCodes each arrive as one string and are passed on unparsed, so any
        ' splitting of them happens below this layer.
        Dim _setDB As New IndentDAL
        Return _setDB.SaveUsersOutletMarking(sUserCode, sOutlets, Rights, sMhCodes, CModule)
    End Function
    Function GetJHospList(Optional sWord As String = "") As DataTable
        Dim _invDB As New IndentDAL
        Return _invDB.GetJHospList(sWord)
    End Function
    Function GetJOutletList(Optional sWord As String = "", Optional MhCode As String = "", Optional Cmodule As String = "", Optional UserCode As String = "", Optional AssignedOutletsOnly As String = "") As DataTable
        Dim _invDB As New IndentDAL
        ' AssignedOutletsOnly is a string flag forwarded together with UserCode; how it narrows
        ' the outlet list is decided in the DAL.
        Return _invDB.GetJOutletList(sWord, MhCode, Cmodule, UserCode, AssignedOutletsOnly)
    End Function

    '\\  store requisition fucntions ends here

    '\\  store return fucntions starts here
    Public Function InsertReturnRequest(_StoreRet As StoreNewReturnDto) As StoreNewReturnDto
        Dim _Db As New IndentDAL
        Dim _Settings As New SettingsBLL
        ' The financial year is taken from today's date through SettingsBLL, the same as for
        ' requisition inserts.
        _StoreRet.StoreRetFinYear = _Settings.GetFinancialYear(DateTime.Now.Date)
        ' Items are renumbered 1..n into SmcItem_Order in list order, overwriting caller values;
        ' two items get "1" and "2". Unlike requisition inserts, no store or pharmacy code is
        ' blanked, so the DTO's codes reach the DAL as given.
        Dim no = 1
        For Each Storeret In _StoreRet.RetStoreItem
            Storeret.SmcItem_Order = CStr(no)
            no += 1
        Next
        Return _Db.InsertReturnRequest(_StoreRet)
    End Function
    Public Function UpdateReturnRequest(_storeRetDto As StoreNewReturnDto) As Boolean
        Return Nothing
    End Function

    Public Function getStoreReturnNo(storeCode As String) As DataTable
        ' The return number is looked up with a store code, whereas GetNewStoreRequisitionNo takes
        ' no argument at all.
        Dim _Db As New IndentDAL
        Return _Db.getStoreReturnNo(storeCode)
    End Function
    Public Function getItemIssue(itCode As String, Optional dType As String = "", Optional days As Integer = 0)
        ' The function has no As clause, so it returns Object. dType and days default to "" and 0
        ' and are forwarded, so an omitted day count reaches the DAL as zero.
        Dim _Db As New IndentDAL
        Return _Db.getItemIssue(itCode, dType, days)
    End Function
    Public Function GetStoreReturnList(Optional _storeRetDto As StoreNewReturnDto = Nothing, Optional frmPrint As Boolean = True) As DataTable
        ' This follows the same pattern as GetStoreRequestsList: the DTO may be Nothing, and
        ' frmPrint defaults to True.
        Dim _Db As New IndentDAL
        Return _Db.GetStoreReturnList(_storeRetDto, frmPrint)
    End Function
    Public Function GetReturnItemList(_storeReqDto As StoreNewReturnDto) As DataTable
        Dim _Db As New IndentDAL
        ' Unlike GetRequestedItemList, the DTO is not modified before the query, so both its store
        ' and pharmacy codes reach the DAL.
        Return _Db.GetReturnItemList(_storeReqDto)
    End Function

    Public Function CheckForStoreRet(_storeretDto As StoreNewReturnDto) As Boolean
        Dim _Db As New IndentDAL
        ' Returns the DAL's Boolean check for the return DTO with no preparation of the DTO.
        Return _Db.CheckForStoreRet(_storeretDto)
    End Function
    Public Function CancelReturnRequest(_storeRetDto As StoreNewReturnDto) As Boolean
        Dim _Db As New IndentDAL
        ' Cancellation is passed straight through; CheckForCancelReturnStatus further down is a
        ' separate call and is not invoked here.
        Return _Db.CancelReturnRequest(_storeRetDto)
    End Function
    '\\  store return fucntions ends here
    '=====================Reorder Settings ==============
    Public Function GetReorderListForUpdate(_ReorderDto As ReorderSettingsDto, Optional sModule As String = "") As DataTable
        Dim _IndDb As New IndentDAL
        ' sModule defaults to "" in this method, in GetReorderList and in both
        ' InsertReorderSettings variants, and all four take a ReorderSettingsDto.
        Return _IndDb.GetReorderListForUpdate(_ReorderDto, sModule)
    End Function
    Public Function GetReorderList(_ReorderDto As ReorderSettingsDto, Optional sModule As String = "") As DataTable
        Dim _indDb As New IndentDAL()
        Return _indDb.GetReorderList(_ReorderDto, sModule)
    End Function

    Public Function GetGeneralApprItemDetails(SrcSlno As String, st_code As String, mhcode As String, srcreqto As String, Outletcode As String) As DataTable
        Dim _Db As New IndentDAL
        ' Five required strings are passed by position in the order SrcSlno, st_code, mhcode,
        ' srcreqto, Outletcode. GetDeptApproDetails uses srcslno, mhcode, src_reqto, st_code, so
        ' arguments cannot be copied between the two calls.
        Return _Db.GetGeneralApprItemDetails(SrcSlno, st_code, mhcode, srcreqto, Outletcode)

    End Function
    Public Function GeneApprovalKey(AppScrslno As String, Mhcode As String) As DataTable
        Dim _Db As New IndentDAL
        ' Looks up by approval serial and MhCode only, with no store or outlet code.
        Return _Db.GeneApprovalKey(AppScrslno, Mhcode)

    End Function
    Public Function FillOutlet(Mhcode As String) As DataTable
        Dim _Db As New IndentDAL
        ' Returns the DAL's outlet table for one MhCode.
        Return _Db.FillOutlet(Mhcode)
    End Function
    Public Function GetRequisitionDetails(Fdate As DateTime, Tdate As DateTime, Outlet_Code As String, User_Code As String, ReqType As String, MhCode As String) As DataTable

        Dim _Db As New IndentDAL

        ' The DAL's seventh argument is always an empty string here, so this layer offers no way
        ' to set it.
        Return _Db.GetRequisitionDetails(Fdate, Tdate, Outlet_Code, User_Code, ReqType, MhCode, "")

    End Function
    Public Function GetKeyVal(SrcSlno As String, mode As String) As DataTable

        Dim _Db As New IndentDAL

        ' mode is a required string forwarded with the serial number.
        Return _Db.GetKeyVal(SrcSlno, mode)

    End Function


    '==------------Department Approval ================

    Public Function GetDeptApproDetails(srcslno As String, mhcode As String, src_reqto As String, st_code As String) As DataTable

        Dim _Db As New IndentDAL
        ' The argument order here is serial, MhCode, request-to, store code. Compare
        ' GetGeneralApprItemDetails, which puts the store code second.
        Return _Db.GetDeptApproDetails(srcslno, mhcode, src_reqto, st_code)

    End Function
    Public Function ApproveDetails(SrcSlno As String, StCode As String, SrcReqTo As String) As DataTable

        Dim _Db As New IndentDAL
        ' Unlike GetDeptApproDetails, this takes no MhCode.
        Return _Db.ApproveDetails(SrcSlno, StCode, SrcReqTo)
    End Function
    Public Function GetItemApproveDetails(SrcSlno As String) As DataTable

        Dim _Db As New IndentDAL
        ' Takes only the serial number and returns the DAL's item approval rows.
        Return _Db.GetItemApproveDetails(SrcSlno)

    End Function
    Public Function UpdateApproveDetails(StrStatus As String, Qty As String, key As String, Itcode As String, MHCode As String, GenAppr As String) As Boolean
        Dim _Db As New IndentDAL
        ' Qty is passed as a string, so any numeric parsing or range check of the approved
        ' quantity happens in the DAL, not here.
        Return _Db.UpdateApproveDetails(StrStatus, Qty, key, Itcode, MHCode, GenAppr)
    End Function
    Public Function UpdateMasterDetails(key As String, MHCode As String, GenAppr As String) As Boolean
        Dim _Db As New IndentDAL
        ' GenAppr is forwarded as a string flag alongside the key and MhCode.
        Return _Db.UpdateMasterDetails(key, MHCode, GenAppr)
    End Function
    Public Function DeleteDeptArrovalDetails(srcslno As String, multihos As String, Mhcode As String) As Boolean
        Dim _Db As New IndentDAL
        ' multihos and Mhcode travel as separate strings, and the same trio of serial, multihos
        ' and MhCode is used by UpdateIndentAuthGeneralAppr and countkey.
        Return _Db.DeleteDeptArrovalDetails(srcslno, multihos, Mhcode)
    End Function
    Public Function UpdateIndentAuthGeneralAppr(srcslno As String, multihos As String, Mhcode As String) As Boolean
        Dim _Db As New IndentDAL
        Return _Db.UpdateIndentAuthGeneralAppr(srcslno, multihos, Mhcode)
    End Function
    Public Function countkey(srcslno As String, multihos As String, mhcode As String) As DataTable
        Dim _db As New IndentDAL
        ' The lower-case countkey here calls the DAL's CountKey; VB identifiers are
        ' case-insensitive, so both spellings resolve to the same members.
        Return _db.CountKey(srcslno, multihos, mhcode)
    End Function

    Public Function InsertAuthDetails(srcslno As String, keyval As String, concat As String, Iac_Status As String, Mhcode As String) As Boolean
        Dim _db As New IndentDAL
        ' Status and concat are plain strings forwarded without checks.
        Return _db.InsertAuthDetails(srcslno, keyval, concat, Iac_Status, Mhcode)
    End Function

    Public Function InsertGenIndentAuth(AppScrslno As String, AicSlno As String, concat As String, Iactype As String, IacStatus As String, Uscode As String, Mhcode As String) As Boolean
        Dim _db As New IndentDAL
        ' Seven strings are passed by position; Uscode sits between IacStatus and Mhcode.
        Return _db.InsertGenIndentAuth(AppScrslno, AicSlno, concat, Iactype, IacStatus, Uscode, Mhcode)
    End Function


    Function PendingListForGenApproval(Fdate As DateTime, Tdate As DateTime, ReqType As String, MhCode As String, Usercode As String, Outlet_code As String) As DataTable
        Dim _db As New IndentDAL
        ' As with the other date-range methods, Fdate and Tdate keep any time part the caller
        ' gives.
        Return _db.PendingListForGenApproval(Fdate, Tdate, ReqType, MhCode, Usercode, Outlet_code)
    End Function

    Public Function updateStrmeddetlGenAppr(SrcSlno As String, ItCode As String, MultiHos As String, mhcode As String) As Boolean
        Dim _db As New IndentDAL
        ' The item-level general-approval update is keyed by serial and ItCode plus the two
        ' hospital codes.
        Return _db.updateStrmeddetlGenAppr(SrcSlno, ItCode, MultiHos, mhcode)
    End Function

    Public Function UpdateIndentAuthMasterGenAppr(Scrslno As String, MultiHos As String, MhCode As String) As Boolean
        Dim _db As New IndentDAL
        ' This is the master-level counterpart of updateStrmeddetlGenAppr and takes no item code.
        Return _db.UpdateIndentAuthMasterGenAppr(Scrslno, MultiHos, MhCode)
    End Function

    '\\ PENDING REQUEST FROM OUTLET FOR STORE ISSUE MARKING STARTS HERE
    Function GetMasterDataForSRMarking(oucode As String, Optional reqno As String = "") As DataTable
        Dim _triageDal As New IndentDAL
        ' reqno defaults to "" and is forwarded unchanged.
        Return _triageDal.GetMasterDataForSRMarking(oucode, reqno)
    End Function

    Function GetChildDataForSRMarkingBySlNo(SIC_SLNO As String) As DataTable
        Dim _triageDal As New IndentDAL
        ' Looks up child rows by a single SIC_SLNO string.
        Return _triageDal.GetChildDataForSRMarkingBySlNo(SIC_SLNO)
    End Function

    Function SaveSRMarkingData(ListSRMarkingDto As List(Of StoreIssueMarkingDto), Optional CountOfItems As String = "") As Boolean
        Dim _triageDal As New IndentDAL
        ' CountOfItems is a string, not a number, and defaults to "". The whole list goes to the
        ' DAL in one call, so per-item handling lives in the DAL.
        Return _triageDal.SaveSRMarkingData(ListSRMarkingDto, CountOfItems)
    End Function

    Function GetMasterDataForDeptIssueMarking(oucode As String, Optional _Filter As String = "", Optional _ckhKitName As Boolean = False) As DataTable
        Dim _triageDal As New IndentDAL
        ' _ckhKitName is a Boolean defaulting to False, forwarded after the filter string.
        Return _triageDal.GetMasterDataForDeptIssueMarking(oucode, _Filter, _ckhKitName)
    End Function

    Function GetChildDataForDeptIssueMarkingBySlNo(IMC_SLNO As String) As DataTable
        Dim _triageDal As New IndentDAL
        Return _triageDal.GetChildDataForDeptIssueMarkingBySlNo(IMC_SLNO)
    End Function

    Function SaveDeptIssueMarkingData(ListSRMarkingDto As List(Of DeptIssueMarkingDto), Optional CountOfItems As String = "") As Boolean
        Dim _triageDal As New IndentDAL
        ' This takes a list of DeptIssueMarkingDto, the same DTO type SaveConsumptionMarkingData
        ' uses, with the same string CountOfItems.
        Return _triageDal.SaveDeptIssueMarkingData(ListSRMarkingDto, CountOfItems)
    End Function
    '\\ PENDING REQUEST FROM OUTLET FOR STORE ISSUE MARKING ENDS HERE
    '\\ PARAMETERS FOR STOCK CONSUMPTION

    Function GetClinic(Mhcode As String) As DataTable
        Dim _trailDal As New IndentDAL
        ' Returns the DAL's clinic table for one MhCode.
        Return _trailDal.GetClinic(Mhcode)
    End Function

    Function GetMedcategory(SWord As String) As DataTable

        Dim _DtCom As New IndentDAL
        ' This is distinct from GetMedicineCategory above: it takes only a search word and calls
        ' the DAL's GetMedcategory.
        Return _DtCom.GetMedcategory(SWord)
    End Function

    Public Function GetMedDesc(sCurWord As String, Outletcode As String, Optional Mccode As String = "") As DataTable
        Dim _Db As New IndentDAL
        ' Mccode is optional and comes after the outlet code.
        Return _Db.GetMedDesc(sCurWord, Outletcode, Mccode)
    End Function

    Public Function GetCategoryForItem(ItemCode As String) As DataTable
        Dim _db As New IndentDAL
        ' Returns the DAL's category rows for one item code.
        Return _db.GetCategoryForItem(ItemCode)
    End Function

    Public Function GetBatchList(ItemCode As String, OutletCode As String, Optional mode As String = "", Optional SearchVal As String = "", Optional CalFrom As String = "") As DataTable
        Dim _INVDal As New IndentDAL
        ' The optional arguments run mode, SearchVal, CalFrom, while GetOutletBatchList below
        ' orders them mode, CalFrom, SearchVal. Mixing the two by position swaps the search value
        ' and CalFrom.
        Return _INVDal.GetBatchList(ItemCode, OutletCode, mode, SearchVal, CalFrom)
    End Function
    Public Function StockConsumGetMedList(sword As String, OutletCode As String, Optional mc_code As String = "", Optional ByVal mode As String = "") As DataTable
        Dim _invDB As New IndentDAL
        ' The signature matches StockConsumGetMedListWROutlet further down, but the two call
        ' different DAL methods.
        Return _invDB.StockConsumGetMedList(sword, OutletCode, mc_code, mode)
    End Function

    Function StockConsumGetMedCat(sword As String) As DataTable
        Dim _invDB As New IndentDAL
        ' Takes a search word only and forwards it.
        Return _invDB.StockConsumGetMedCat(sword)
    End Function


    Function GetStmon() As DataTable
        Dim _trailDal As New IndentDAL
        ' Takes no arguments and returns the DAL's table as is.
        Return _trailDal.GetStmon()
    End Function

    Function GetFinYr(finyear As String) As DataTable
        Dim _trailDal As New IndentDAL
        ' finyear is passed as a string, not a date.
        Return _trailDal.GetFinYr(finyear)
    End Function

    Function InsertReorderSettings(_ReorderSet As ReorderSettingsDto, Optional sModule As String = "") As Boolean
        Dim _ReorderDb As New IndentDAL
        ' This insert and InsertReorderSettingsForUpdate take identical arguments but call
        ' different DAL methods.
        Return _ReorderDb.InsertReorderSettings(_ReorderSet, sModule)
    End Function
    Public Function InsertReorderSettingsForUpdate(_ReorderSet As ReorderSettingsDto, Optional sModule As String = "") As Boolean
        Dim _ReorderDb As New IndentDAL
        Return _ReorderDb.InsertReorderSettingsForUpdate(_ReorderSet, sModule)
    End Function

    Function getExpiryList(ou_code As String, mh_code As String, Optional TabType As String = "") As DataTable
        Dim _exp_days As Integer = 0
        ' The day count comes first from getExpiryDays for ou_code and is then passed to the list
        ' query, so the list depends on that per-outlet value and not on mh_code.
        _exp_days = getExpiryDays(ou_code)
        If Not IsNothing(_exp_days) Then
            Dim _ExpiryDal As New IndentDAL
            Return _ExpiryDal.getExpiryList(ou_code, mh_code, _exp_days, TabType)
        End If

        Return Nothing

    End Function
    Function getExpiryDays(ou_code As String) As Integer
        Dim _ExpiryDal As New IndentDAL
        ' Returns the DAL's Integer for one outlet code.
        Return _ExpiryDal.getExpiryDays(ou_code)

    End Function

    '\\Stock Consumption Starts here
    Function GenStockConsumSlno(yr As String, MhCode As String) As DataTable

        Dim _strConsumptionDBDAL As New IndentDAL
        ' Takes a year and MhCode, whereas GetStockConsumLastSlno below takes only the year.
        Return _strConsumptionDBDAL.GenStockConsumSlno(yr, MhCode)

    End Function
    Function GetStockConsumLastSlno(yr As String) As DataTable

        Dim _strConsumptionDBDAL As New IndentDAL
        ' Year-only lookup of the last consumption serial.
        Return _strConsumptionDBDAL.GetStockConsumLastSlno(yr)

    End Function

    Function GetStockConsumDec_No(finyr As String) As DataTable

        Dim _strConsumptionDBDAL As New IndentDAL
        ' Looks up by financial year string.
        Return _strConsumptionDBDAL.GetStockConsumDec_No(finyr)

    End Function
    Function GetstockConsumLA_Year(yr As String) As DataTable

        Dim _strConsumptionDBDAL As New IndentDAL
        ' Both this method and GetstockLAyear take a year string but call different DAL methods.
        Return _strConsumptionDBDAL.GetstockConsumLA_Year(yr)

    End Function
    Function GetstockLAyear(yr As String) As DataTable

        Dim _strConsumptionDBDAL As New IndentDAL
        Return _strConsumptionDBDAL.GetstockLAyear(yr)

    End Function
    Function InsertStockConsum(ItemCode As String, item_batch As String, QtyConsum As String,
                               remarks As String, dec_no As String, dec_slno As String, docdte As String, Bqty As String, Amount As String, Cfinyear As String, Doctype As String, itc_docno As String, itc_slno As String) As Boolean

        ' Every quantity, amount and date arrives as a string (QtyConsum, Bqty, Amount, docdte)
        ' and is forwarded without parsing. The thirteen arguments are positional, with Doctype,
        ' itc_docno and itc_slno last.
        Dim _strConsumptionDBDAL As New IndentDAL
        Return _strConsumptionDBDAL.InsertStockConsum(ItemCode, item_batch, QtyConsum, remarks, dec_no, dec_slno, docdte, Bqty, Amount, Cfinyear, Doctype, itc_docno, itc_slno)
    End Function

    Function GetStockConsumBQty(itemcode As String) As DataTable
        Dim _ExpiryDal As New IndentDAL
        ' Looks up by item code alone, with no outlet or batch.
        Return _ExpiryDal.GetStockConsumBQty(itemcode)
    End Function
    Function GetStockConsumPhamedDetails(itemcode As String, batch As String, itc_doctype As String, itc_docno As String, itc_slno As String) As DataTable
        Dim _strDeptWiseDBDAL As New IndentDAL
        ' The item, batch, doc type, doc number and serial are all required strings.
        Return _strDeptWiseDBDAL.GetStockConsumPhamedDetails(itemcode, batch, itc_doctype, itc_docno, itc_slno)
    End Function

    Function GetPatient(Ptno As String) As DataTable
        Dim _trailDal As New IndentDAL
        ' Returns the DAL's patient rows for one patient number.
        Return _trailDal.GetPatient(Ptno)
    End Function

    Function InsertPatientConsum(ItemCode As String, item_batch As String, QtyConsum As String,
                               remarks As String, dec_no As String, dec_slno As String, docdte As String, Bqty As String, Amount As String, Cfinyear As String, Optional Pt_No As String = "") As Boolean

        ' This shares the first ten arguments of InsertStockConsum, but instead of the doc type
        ' and itc references it takes an optional Pt_No that defaults to "".
        Dim _strConsumptionDBDAL As New IndentDAL
        Return _strConsumptionDBDAL.InsertPatientConsum(ItemCode, item_batch, QtyConsum, remarks, dec_no, dec_slno, docdte, Bqty, Amount, Cfinyear, Pt_No)
    End Function
    Function UpdateLastSlno(Dec_slno As String) As Boolean

        Dim _strConsumptionDBDAL As New IndentDAL
        ' Takes only Dec_slno, with no year, whereas GenStockConsumSlno takes a year and MhCode.
        Return _strConsumptionDBDAL.UpdateLastSlno(Dec_slno)
    End Function
    Function GetStockConsumHistory(Fdate As DateTime, Tdate As DateTime, type As String, Optional DocId As String = "", Optional PtNo As String = "") As DataTable

        Dim _strConsumptionDBDAL As New IndentDAL
        ' DocId and PtNo default to "", so an unfiltered call sends two empty strings after the
        ' date range and type.
        Return _strConsumptionDBDAL.GetStockConsumHistory(Fdate, Tdate, type, DocId, PtNo)

    End Function

    Function GetHistoryDetails(_Decslno As String) As DataTable
        Dim _strConsumptionDBDAL As New IndentDAL
        ' Detail rows are fetched by one serial number.
        Return _strConsumptionDBDAL.GetHistoryDetails(_Decslno)
    End Function
    Function GetStore(st_code As String, type As String) As DataTable
        Dim _StoreTransDbDA As New IndentDAL
        ' Both st_code and type are required.
        Return _StoreTransDbDA.GetStore(st_code, type)
    End Function

    Function GetPatientDetails(_Decslno As String) As DataTable
        ' Returns patient rows keyed by the same serial as GetHistoryDetails.
        Dim _StrConsumptionDbDal As New IndentDAL
        Return _StrConsumptionDbDal.GetPatientDetails(_Decslno)
    End Function


    '\\Stock Consumption Ends here

    '\\Stock Adjustment Start
    Function StockAdjGetItemALias(Optional Sword As String = "") As DataTable
        Dim _StockAdjDbDA As New IndentDAL
        ' Sword is optional and defaults to "".
        Return _StockAdjDbDA.StockAdjGetItemALias(Sword)
    End Function

    Function StockAdjGetItemDesc(typeval As String, Optional Sword As String = "") As DataTable
        Dim _StockAdjDbDA As New IndentDAL
        ' typeval is required and comes before the optional search word.
        Return _StockAdjDbDA.StockAdjGetItemDesc(typeval, Sword)
    End Function

    Function ItemCheck(SrcSlno As String, MhCode As String, Src_ReqTo As String, St_Code As String) As DataTable

        Dim _Db As New IndentDAL

        ' The argument order is SrcSlno, MhCode, Src_ReqTo, St_Code; GenApprovalItemCheck below
        ' puts St_Code second and adds an outlet code.
        Return _Db.ItemCheck(SrcSlno, MhCode, Src_ReqTo, St_Code)

    End Function

    Public Function GenApprovalItemCheck(SrcSlno As String, St_Code As String, MhCode As String, srcreqto As String, Outlet_Code As String) As DataTable
        Dim _Db As New IndentDAL
        ' The argument order is SrcSlno, St_Code, MhCode, srcreqto, Outlet_Code, matching
        ' GetGeneralApprItemDetails.
        Return _Db.GenApprovalItemCheck(SrcSlno, St_Code, MhCode, srcreqto, Outlet_Code)
    End Function

    Function GetConsumpMastDetails(slno As String) As DataTable
        Dim _Db As New IndentDAL
        ' Returns the DAL's master row for a consumption serial.
        Return _Db.GetConsumpMastDetails(slno)
    End Function
    Function GetRequisitionStatus(Fdate As DateTime, Tdate As DateTime, Optional It_code As String = "", Optional Type As String = "", Optional docno As String = "", Optional outlet As String = "", Optional ot_mhcode As String = "") As DataTable

        Dim _Db As New IndentDAL

        ' All five filters after the dates are optional and forwarded as "" when omitted.
        Return _Db.GetRequisitionStatus(Fdate, Tdate, It_code, Type, docno, outlet, ot_mhcode)

    End Function
    Function GetRequisitionStoreStatus(docno As String) As DataTable
        Dim _Db As New IndentDAL
        ' This overload finds store status by document number alone. The overload below searches
        ' by date range with an optional docno.
        Return _Db.GetRequisitionStoreStatus(docno)
    End Function
    Function GetRequisitionStoreStatus(Fdate As DateTime, Tdate As DateTime, Optional ByVal outlet As String = "", Optional ByVal ot_mhcode As String = "", Optional ByVal docno As String = "") As DataTable
        Dim _Db As New IndentDAL
        ' ByVal on the optional arguments is the VB default, so it changes nothing here.
        Return _Db.GetRequisitionStoreStatus(Fdate, Tdate, outlet, ot_mhcode, docno)
    End Function

    'Reagent consumption

    Function GetProcedure(Optional sWord As String = "", Optional Code As String = "", Optional CatCode As String = "", Optional Type As String = "") As DataTable
        Dim _DtCom As New IndentDAL
        ' All four filters are optional and default to "".
        Return _DtCom.GetProcedure(sWord, Code, CatCode, Type)
    End Function

    Function GetProcedureCategory(Optional sWord As String = "", Optional Code As String = "", Optional Type As String = "") As DataTable
        Dim _DtCom As New IndentDAL
        ' This mirrors GetProcedure without the category code.
        Return _DtCom.GetProcedureCategory(sWord, Code, Type)
    End Function

    Public Function GetReAgentConspList(_ReAgConspDto As ReagentConsumptionDto) As DataTable
        Dim _Db As New IndentDAL
        ' The whole ReagentConsumptionDto is passed on unchanged.
        Return _Db.GetReAgentConspList(_ReAgConspDto)
    End Function
    Public Function GetOutletsList(Optional outletCode As String = "") As DataTable
        Dim _Db As New IndentDAL
        ' This is a separate call from GetOutlets even though both take one optional outlet code.
        Return _Db.GetOutletsList(outletCode)
    End Function
    Public Function GetReAgentConspData(_ReAgConspDto As ReagentConsumptionDto) As DataTable
        Dim _Db As New IndentDAL
        ' Same DTO as GetReAgentConspList, different DAL method.
        Return _Db.GetReAgentConspData(_ReAgConspDto)
    End Function
    Public Function GetReAgentConspItemDetails(ItCode As String, OuCode As String) As DataTable
        Dim _Db As New IndentDAL
        ' Item and outlet codes are both required.
        Return _Db.GetReAgentConspItemDetails(ItCode, OuCode)
    End Function
    Public Function InsertReagentItemConsumption(_ReagentConsumptionDto As ReagentConsumptionDto) As Boolean
        Dim _Db As New IndentDAL
        ' InsertConsumption further down calls this same DAL method with the same DTO type.
        Return _Db.InsertReagentItemConsumption(_ReagentConsumptionDto)
    End Function
    Public Function GetConspDate(Optional MH_Code As String = "") As String
        Dim _Db As New IndentDAL
        ' MH_Code is trimmed before the call, so " X " reaches the DAL as "X". The default ""
        ' stays "", but an explicit Nothing throws on Trim.
        Return _Db.GetConspDate(MH_Code.Trim)
    End Function
    '-------------------------------------------------------------
    Public Function GetItemStockMedCategory(Optional mode As String = "", Optional srchwrd As String = "") As DataTable

        Dim _Db As New IndentDAL
        ' mode and srchwrd are both optional and default to "".
        Return _Db.GetItemStockMedCategory(mode, srchwrd)

    End Function

    Public Function GetItemStock(stext As String, strcon As Integer) As DataTable

        Dim _ITSDbDA As New IndentDAL

        ' strcon is an Integer, unlike most filters in this class, which are strings.
        Return _ITSDbDA.GetItemStock(stext, strcon)

    End Function

    Function StockAjdGetstore(Sword As String, It_code As String) As DataTable
        Dim _StockAdjDbDA As New IndentDAL
        ' Both the search word and item code are required.
        Return _StockAdjDbDA.StockAjdGetstore(Sword, It_code)
    End Function

    Function StockAjdGetSupplier(Sword As String) As DataTable
        Dim _StockAdjDbDA As New IndentDAL
        ' Takes a search word only.
        Return _StockAdjDbDA.StockAjdGetSupplier(Sword)
    End Function

    Function _GenStockAdSlno(Year As String) As DataTable
        Dim _StockAdjDbDA As New IndentDAL
        ' The year is passed as a string to the DAL's serial generator.
        Return _StockAdjDbDA._GenStockAdSlno(Year)
    End Function

    Function SaveStockAdj(_ObjStockAdj As StockAdjustmentDto, Optional ByRef callfrom As String = "IT") As Boolean
        Dim _StockAdjDbDA As New IndentDAL
        ' callfrom is ByRef and starts as "IT" when omitted. If the DAL also takes it ByRef, any
        ' value written there comes back to the caller's variable.
        Return _StockAdjDbDA.SaveStockAdj(_ObjStockAdj, callfrom)
    End Function
    Public Function GetBreakQty(ItemCode As String) As DataTable
        Dim _StockAdjDbDA As New IndentDAL
        ' Takes an item code only.
        Return _StockAdjDbDA.GetBreakQty(ItemCode)
    End Function
    Function GetStockAdjHistory(Fdate As DateTime, Tdate As DateTime, Optional ItAlias As String = "", Optional ItDesc As String = "", Optional Mode As String = "") As DataTable
        Dim _StockAdjDbDA As New IndentDAL
        ' Mode and both item filters default to "".
        Return _StockAdjDbDA.GetStockAdjHistory(Fdate, Tdate, ItAlias, ItDesc, Mode)
    End Function

    Public Function CancelStkAdj(St_Slno As String) As Boolean
        Dim _StockAdjDbDA As New IndentDAL
        ' This returns Boolean and sends only the serial. CancelStockAdj further down has no
        ' declared type, also forwards an optional reason, and calls a different DAL method.
        Return _StockAdjDbDA.CancelStkAdj(St_Slno)
    End Function


    '\\Stock Adjustment End

    '\\ Department wise Issue Starts here

    Public Function GetDeptIssueOutletList(Optional Clinic As String = "") As DataTable
        Dim _DeptwiseIssueDbDA As New IndentDAL
        ' Clinic is optional and defaults to "".
        Return _DeptwiseIssueDbDA.GetDeptIssueOutletList(Clinic)
    End Function

    Public Function SaveDeptWiseIssue(_objDeptWiseIssueDtoc As DeptWiseIssueDto, ImcRecvd As String, GrantAmount As Double, ImcOuCodeVal As String, DestClinic As String, Optional SrcSlno As String = "") As String
        Dim _DeptwiseIssueDbDA As New IndentDAL
        ' Returns the DAL's string result. GrantAmount is a Double, while the other codes are
        ' strings, and SrcSlno is optional and last.
        Return _DeptwiseIssueDbDA.SaveDeptWiseIssue(_objDeptWiseIssueDtoc, ImcRecvd, GrantAmount, ImcOuCodeVal, DestClinic, SrcSlno)
    End Function
    Public Function GetDeptIssueHistory(Fdate As DateTime, Tdate As DateTime, Optional DocId As String = "", Optional searchClinic As String = "", Optional searchOutlet As String = "") As DataTable
        Dim _DeptwiseIssueDbDA As New IndentDAL
        ' DocId and both search filters default to "".
        Return _DeptwiseIssueDbDA.GetDeptIssueHistory(Fdate, Tdate, DocId, searchClinic, searchOutlet)
    End Function
    Public Function GetDeptWiseIssueItemDetails(Imc_slno As String) As DataTable
        Dim _DeptWiseIssueDbDA As New IndentDAL
        ' Detail rows for one Imc_slno.
        Return _DeptWiseIssueDbDA.GetDeptWiseIssueItemDetails(Imc_slno)
    End Function
    Public Function CancelDeptIssue(Imc_Slno As String)
        Dim _trailDal As New IndentDAL
        ' The function has no As clause, so it returns Object. CheckforCancelDeptIssue further
        ' down is a separate Boolean check and is not called here.
        Return _trailDal.CancelDeptIssue(Imc_Slno)
    End Function

    '\\ Department wise Issue Ends here


    '\\ Damage Medicine starts here'
    Public Function GetDamageMedDM_No() As String
        Dim _DamageMedicneDbDA As New IndentDAL
        ' Returns the damage document number as the DAL's string.
        Return _DamageMedicneDbDA.GetDamageMedDM_No
    End Function
    Public Function SaveDamageMedicine(_ObjDamageMedicne As DamageMedicineDto, Dmc_Slno As String, _Desc As String, GrantAmount As Double) As Boolean
        Dim _DamageMedicneDbDA As New IndentDAL
        ' GrantAmount is a Double, while Dmc_Slno and _Desc are strings.
        Return _DamageMedicneDbDA.SaveDamageMedicine(_ObjDamageMedicne, Dmc_Slno, _Desc, GrantAmount)
    End Function
    Public Function GetDamageMedicneHistory(Fdate As Date, Tdate As Date, Optional DocId As String = "") As DataTable
        Dim _DamageMedicneDbDA As New IndentDAL
        ' Unlike the other history methods, this uses Date rather than DateTime parameters; both
        ' map to the same .NET type.
        Return _DamageMedicneDbDA.GetDamageMedicneHistory(Fdate, Tdate, DocId)
    End Function
    Public Function GetDamageItemItemDetails(Dmc_slno As String) As DataTable
        Dim _DmgMedicineDbDA As New IndentDAL
        ' Detail rows for one Dmc_slno.
        Return _DmgMedicineDbDA.GetDamageItemItemDetails(Dmc_slno)
    End Function

    Public Function CancelDamageEntry(dmc_slno As String) As Boolean
        Dim _DmgMedicineDbDA As New IndentDAL
        ' Returns the DAL's Boolean for cancelling a damage entry.
        Return _DmgMedicineDbDA.CancelDamageEntry(dmc_slno)
    End Function
    Public Function CheckForStoreReqPendingList() As DataTable
        Dim _DmgMedicineDbDA As New IndentDAL
        ' Takes no arguments.
        Return _DmgMedicineDbDA.CheckForStoreReqPendingList()
    End Function
    Public Function CheckForStoreReqPendingListDetails(_Chkdate As Date, _Daysval As Integer) As DataTable
        Dim _DmgMedicineDbDA As New IndentDAL
        ' The check date and day count go to the DAL unchanged; _Daysval is an Integer.
        Return _DmgMedicineDbDA.CheckForStoreReqPendingListDetails(_Chkdate, _Daysval)
    End Function
    '\\ Damage Medicine ends here'

    Function GetStockAdjHistoryDetail(Imc_slno As String) As DataTable
        Dim _StockAdjDbDA As New IndentDAL
        ' Despite its name, Imc_slno here is forwarded to the stock-adjustment detail query.
        Return _StockAdjDbDA.GetStockAdjHistoryDetail(Imc_slno)
    End Function

    Function CancelStockAdj(St_slno As String, Optional ByVal _DeleteReason As String = "")
        Dim _StockAdjDbDA As New IndentDAL
        ' The function has no As clause, so it returns Object; _DeleteReason defaults to "".
        Return _StockAdjDbDA.CancelStockAdj(St_slno, _DeleteReason)
    End Function


    Function GetStockItem(Stext As String, strcond As Integer) As DataTable

        Dim _ITSDbDA As New IndentDAL
        ' strcond is an Integer, as in GetItemStock, but this calls the DAL's GetStockItem.
        Return _ITSDbDA.GetStockItem(Stext, strcond)

    End Function

    Public Function GetPatientName(PatientId As String) As String
        Dim _DeptwiseIssueDbDA As New IndentDAL
        ' Returns the DAL's name string for one patient id.
        Return _DeptwiseIssueDbDA.GetPatientName(PatientId)
    End Function

    Public Function CheckForCancelReturnStatus(_storeRetDto As StoreNewReturnDto)
        Dim _IndentDbDA As New IndentDAL
        ' The function has no As clause, so the DAL's status result comes back as Object.
        Return _IndentDbDA.CheckForCancelReturnStatus(_storeRetDto)
    End Function

    Public Function CheckForCancelRequisitionStatus(_storeReqDto As StoreNewRequisitionDto)
        Dim _Db As New IndentDAL
        ' Same untyped pattern as CheckForCancelReturnStatus, for requisitions.
        Return _Db.CheckForCancelRequisitionStatus(_storeReqDto)
    End Function
    Public Function GetDecimalFormat() As String
        Dim _OutletDbDA As New IndentDAL
        ' Returns the DAL's format string with no arguments.
        Return _OutletDbDA.GetDecimalFormat()
    End Function

    Public Function CheckForCancelRequisitionDetailStatus(_storeReqDto As StoreNewRequisitionDto, Optional ByVal ItCode As String = "") As Boolean
        Dim _OutletDbDA As New IndentDAL
        ' ItCode defaults to "" and is forwarded with the requisition DTO.
        Return _OutletDbDA.CheckForCancelRequisitionDetailStatus(_storeReqDto, ItCode)
    End Function

    Function GetgroupCodeForUser(UserCode As String, MhCode As String) As DataTable
        Dim _IndentDA As New IndentDAL
        ' User and MhCode are both required.
        Return _IndentDA.GetgroupCodeForUser(UserCode, MhCode)
    End Function

    Public Function GetHospitalSettings() As IndentHospitalSettingsDto
        Dim _Db As New IndentDAL
        ' Returns the DAL's settings DTO as is.
        Return _Db.GetHospitalSettings()
    End Function
    Public Function GetFinancialYear(dDate As Date) As String

        Dim _Dbda As New IndentDAL
        ' The inserts in this class take their year from SettingsBLL.GetFinancialYear, not from
        ' this method. The two go through different classes, so changing one source does not
        ' affect the other path.
        Return _Dbda.GetFinancialYear(dDate)

    End Function

    Function DeleteUsersOutletMarking(sUsCode As String, sOuCode As String, CModule As String) As Boolean
        Dim _setDB As New IndentDAL
        ' Assigning to the function name is VB's older way to set the return value and behaves
        ' like Return here.
        DeleteUsersOutletMarking = _setDB.DeleteUsersOutletMarking(sUsCode, sOuCode, CModule)
    End Function

    Public Function GetOutletMedicineList(_OutReqDto As StoreNewRequisitionDto) As DataTable
        Dim _IndentDb As New IndentDAL
        ' The DTO is forwarded unchanged; no "P" rule is applied here.
        Return _IndentDb.GetOutletMedicineList(_OutReqDto)

    End Function
    Public Function GetStores(Optional storeCode As String = "", Optional ByVal storeWord As String = "", Optional OutletCode As String = "") As DataTable
        Dim _indentDb As New IndentDAL
        ' All three filters are optional; storeCode comes first.
        Return _indentDb.GetStores(storeCode, storeWord, OutletCode)

    End Function
    Public Function GetRequisitionQOH(storeCode As String) As String
        Dim _indentDb As New IndentDAL
        ' Returns a string from the DAL for one store code.
        Return _indentDb.GetRequisitionQOH(storeCode)

    End Function
    Public Function GetAutoRequistionDate(storeCode As String, OutletCode As String) As DataTable
        Dim _indentDb As New IndentDAL
        ' Store and outlet codes are both required.
        Return _indentDb.GetAutoRequistionDate(storeCode, OutletCode)

    End Function
    '//- Outlet Settings 8.06.17
    Public Function GetOutletSettings(Optional OutletCode As String = "", Optional ByVal OutletMhCode As String = "") As IndentOutletSettingsDto
        Dim _Db As New IndentDAL
        ' Both codes default to "" and are passed on.
        Return _Db.GetOutletSettings(OutletCode, OutletMhCode)
    End Function


    '\\ Rate Editing Starts Here 3.10.17
    Public Function CheckForOutletItemStockMaximum(ReqQty As String, ItCode As String, OuCode As String) As Boolean
        Dim _Db As New IndentDAL
        ' ReqQty is passed as a string, so any numeric comparison happens in the DAL.
        Return _Db.CheckForOutletItemStockMaximum(ReqQty, ItCode, OuCode)
    End Function

    '//- Pharmacy Settings 10.10.17
    Public Function GetPharmacySettings() As PharmacySettingsDto
        Dim _Db As New IndentDAL
        ' Always sends two empty strings to the DAL, so callers of this layer cannot narrow the
        ' settings lookup.
        Return _Db.GetPharmacySettings("", "")
    End Function

    Public Function CheckforCancelDeptIssue(Imc_Slno As String) As Boolean
        Dim _Db As New IndentDAL
        ' This Boolean check is separate from CancelDeptIssue and is not called by it.
        Return _Db.CheckforCancelDeptIssue(Imc_Slno)
    End Function

    Public Function GetItemStockDetailsByItemCodeForRateEditing(ItemCode As String, OutletCode As String) As DataTable
        Dim _IndentDb As New IndentDAL
        ' Item and outlet codes are both required.
        Return _IndentDb.GetItemStockDetailsByItemCodeForRateEditing(ItemCode, OutletCode)

    End Function

    Public Function GetTax(Optional ByVal SearchVal As String = "") As DataTable
        Dim _TaxMaster As New IndentDAL
        ' SearchVal is optional and defaults to "".
        Return _TaxMaster.GetTax(SearchVal)
    End Function

    Public Function GetParamForRateEditing() As DataTable
        '\\ GetParamForRateEditing
        Dim _IndentDb As New IndentDAL
        ' Takes no arguments and returns the DAL's table.
        Return _IndentDb.GetParamForRateEditing()

    End Function

    Function SaveRateEditing(RateEditingList As List(Of OutletRateEditingDto), ItemCode As String, OutletCode As String, ItemName As String, Optional Reason As String = "", Optional ByRef callfrom As String = "IT")
        Dim _Db As New IndentDAL
        ' The function has no As clause, so it returns Object. callfrom is ByRef and defaults to
        ' "IT", and Reason defaults to "".
        Return _Db.SaveRateEditing(RateEditingList, ItemCode, OutletCode, ItemName, Reason, callfrom)

    End Function

    Public Function GetItemCatDetailsForRateEditing(ItemCode As String) As DataTable
        Dim _IndentDb As New IndentDAL
        ' Takes an item code only.
        Return _IndentDb.GetItemCatDetailsForRateEditing(ItemCode)

    End Function
    '//- Save Parameters
    Public Function SaveParameters(Dto As IndentOutletSettingsDto) As Boolean
        Dim _Db As New IndentDAL
        ' Saves the whole outlet settings DTO and returns the DAL's Boolean.
        Return _Db.SaveParameters(Dto)
    End Function
    Public Function GetNillStockBatchList(ItemCode As String, OutletCode As String, BackDays As Integer) As DataTable
        Dim _Db As New IndentDAL
        ' BackDays is an Integer forwarded unchanged.
        Return _Db.GetNillStockBatchList(ItemCode, OutletCode, BackDays)
    End Function
    Public Function GetItemsByStore(OuCode As String, Optional ByVal ItCode As String = "", Optional McCode As String = "", Optional MgCode As String = "") As DataTable
        Dim _Db As New IndentDAL
        ' OuCode is required; the three filters default to "".
        Return _Db.GetItemsByStore(OuCode, ItCode, McCode, MgCode)
    End Function
    Public Function CheckMonthlyProcessDate(OuCode As String) As DataTable
        Dim _Db As New IndentDAL
        ' Takes an outlet code only.
        Return _Db.CheckMonthlyProcessDate(OuCode)
    End Function
    Public Function GetOpeningStock(ItemCode As String, OuCode As String) As DataTable
        Dim _Db As New IndentDAL
        ' Item and outlet codes are both required.
        Return _Db.GetOpeningStock(ItemCode, OuCode)
    End Function

    Function SaveOpeningStock(OpeningStockList As List(Of OutletOpeningStockDTO), Optional ByRef callfrom As String = "IT")
        Dim _Db As New IndentDAL
        ' The function has no As clause, so it returns Object; callfrom is ByRef with default
        ' "IT", as in SaveStockAdj.
        Return _Db.SaveOpeningStock(OpeningStockList, callfrom)
    End Function

    Public Function GetOutletBatchList(ItemCode As String, OutletCode As String, Optional mode As String = "", Optional CalFrom As String = "", Optional SearchVal As String = "") As DataTable
        Dim _INVDal As New IndentDAL
        ' The optional order here is mode, CalFrom, SearchVal, the reverse of the last two in
        ' GetBatchList.
        Return _INVDal.GetOutletBatchList(ItemCode, OutletCode, mode, CalFrom, SearchVal)
    End Function

    Public Function AllItemStockList(OutletCode As String, Optional Searchitem As String = "", Optional SearchAlias As String = "", Optional SearchCat As String = "", Optional StockType As String = "S") As DataTable
        Dim _IndentDbDA As New IndentDAL
        ' StockType defaults to "S", so an omitted type reaches the DAL as "S", not "".
        Return _IndentDbDA.AllItemStockList(OutletCode, Searchitem, SearchAlias, SearchCat, StockType)
    End Function
    Public Function StockConsumGetMedListWROutlet(sword As String, OutletCode As String, Optional mc_code As String = "", Optional ByVal mode As String = "") As DataTable
        Dim _indentDal As New IndentDAL
        ' Same signature as StockConsumGetMedList but a different DAL method.
        Return _indentDal.StockConsumGetMedListWROutlet(sword, OutletCode, mc_code, mode)
    End Function
    Public Function IT_CheckBatch(Optional SearchVal As String = "", Optional Mode As String = "", Optional ItemCode As String = "", Optional OutletCode As String = "") As DataTable
        Dim _indentDal As New IndentDAL
        ' All four arguments are optional, with SearchVal first.
        Return _indentDal.IT_CheckBatch(SearchVal, Mode, ItemCode, OutletCode)
    End Function
    Public Function SaveOutletStockAdj(_ObjStockAdj As StockAdjustmentDto)
        Dim _IndentDbDA As New IndentDAL
        ' The function has no As clause, so it returns Object; unlike SaveStockAdj it forwards no
        ' callfrom.
        Return _IndentDbDA.SaveOutletStockAdj(_ObjStockAdj)
    End Function

    Public Function GetTop10ItemsForDashboard(OuCode As String, CompType As String) As DataTable
        Dim _Db As New IndentDAL
        ' Both the outlet code and CompType are required.
        Return _Db.GetTop10ItemsForDashboard(OuCode, CompType)
    End Function

    Public Function InsertConsumption(ConsumptionDto As ReagentConsumptionDto)
        Dim _Db As New IndentDAL
        ' This calls the same DAL method as InsertReagentItemConsumption and differs only in
        ' having no declared return type.
        Return _Db.InsertReagentItemConsumption(ConsumptionDto)
    End Function
    Public Function DeleteConsumption(decSlno As String)
        Dim _Db As New IndentDAL
        ' The function has no As clause, so it returns Object.
        Return _Db.DeleteConsumption(decSlno)
    End Function

    Public Function CheckingConsumptionStatus(decSlno As String)
        Dim _Db As New IndentDAL
        ' The function has no As clause, so the status comes back as Object.
        Return _Db.CheckingConsumptionStatus(decSlno)

    End Function


    Public Function GetMedicineList(_sfilter As String, Optional OuCode As String = "") As DataTable
        Dim _trailDal As New IndentDAL
        ' OuCode defaults to "".
        Return _trailDal.GetMedicineList(_sfilter, OuCode)

    End Function

#Region " TABLE FUNCTIONS"
    Function GetTableData(sTable As String, Optional sFilter As String = "", Optional sOrder As String = "") As DataTable
        Dim _exeDB As New IndentDAL
        ' sTable, sFilter and sOrder are forwarded exactly as given; their syntax must match what
        ' the DAL expects.
        Return _exeDB.GetTableData(sTable, sFilter, sOrder)

    End Function

#End Region

    Public Function GetMultiHospitalSettings(Optional sWord As String = "", Optional sMHCode As String = "", Optional sFilter As String = "") As DataTable
        Dim _Db As New IndentDAL
        ' All three filters default to "".
        Return _Db.GetMultiHospitalSettings(sWord, sMHCode, sFilter)
    End Function

    Public Function SaveApproveDetails(_ApprovalDto As ApprovalRequisitionDto)
        Dim _Db As New IndentDAL
        ' The function has no As clause, so it returns Object, and the whole approval DTO is
        ' passed on.
        Return _Db.SaveApproveDetails(_ApprovalDto)
    End Function

    Public Function GetStoreRequestionByItem(ItCode As String, OuCode As String, MHCode As String, ReqTo As String, Optional Day As Integer = 1, Optional ByVal reqStPhCode As String = "", Optional ByVal ToMHCode As String = "")
        Dim _Db As New IndentDAL
        ' Day defaults to 1, not 0, and both trailing codes default to "". The function has no As
        ' clause, so it returns Object.
        Return _Db.GetStoreRequestionByItem(ItCode, OuCode, MHCode, ReqTo, Day, reqStPhCode, ToMHCode)
    End Function

    Public Function CancelApproveDetails(SrcSlno As String, AprType As String, Optional StatusCheck As String = "", Optional ByVal _ApplogDTO As ApplogDto = Nothing)
        Dim _Db As New IndentDAL
        ' _ApplogDTO defaults to Nothing and is forwarded even then; StatusCheck defaults to "".
        Return _Db.CancelApproveDetails(SrcSlno, AprType, StatusCheck, _ApplogDTO)
    End Function

    Public Function GetUser(Sword As String, MhCode As String, Optional sFilter As String = "") As DataTable
        Dim _Db As New IndentDAL
        ' sFilter is optional and defaults to "".
        Return _Db.GetUser(Sword, MhCode, sFilter)
    End Function

    Public Function GetUserMultiHospitalList(User As String, Optional ByVal CurMhCode As String = "", Optional ByVal sFilter As String = "") As DataTable
        Dim _Db As New IndentDAL
        ' Both hospital filters default to "".
        Return _Db.GetUserMultiHospitalList(User, CurMhCode, sFilter)
    End Function

    Public Function GetOutletItemBatchList(ItemCode As String, Optional OutletCode As String = "", Optional sFilter As String = "") As DataTable
        Dim _Db As New IndentDAL
        ' OutletCode and sFilter default to "".
        Return _Db.GetOutletItemBatchList(ItemCode, OutletCode, sFilter)
    End Function

    Public Function GetOutletTransaction(OuCode As String, Type As String, TransFrom As DateTime, TransTo As DateTime, Optional ByVal sFilter As String = "") As DataTable
        Dim _Db As New IndentDAL
        ' The DateTime range keeps any time part the caller supplies.
        Return _Db.GetOutletTransaction(OuCode, Type, TransFrom, TransTo, sFilter)
    End Function

    Public Function GetReorderLevelItem(ReqType As String, ReorderLevel As String, OuCode As String, StPhCode As String, MhCode As String, Optional sCategoryCode As String = "")
        Dim _Db As New IndentDAL
        ' ReorderLevel is passed as a string. The function has no As clause, so it returns Object.
        Return _Db.GetReorderLevelItem(ReqType, ReorderLevel, OuCode, StPhCode, MhCode, sCategoryCode)
    End Function

    Public Function GetMedList(sword As String, Store As String, Optional mc_code As String = "") As DataTable
        Dim _invDB As New IndentDAL
        ' mc_code defaults to "".
        Return _invDB.GetMedList(sword, Store, mc_code)
    End Function

    Public Function GetPHSTStockList(ItCode As String, Optional sFilter As String = "") As DataTable
        Dim _Db As New IndentDAL
        ' sFilter defaults to "".
        Return _Db.GetPHSTStockList(ItCode, sFilter)
    End Function

    Function SaveTaxRateEditing(RateEditingList As List(Of OutletRateEditingDto), ItemCode As String)
        Dim _Db As New IndentDAL
        ' Unlike SaveRateEditing, this takes no outlet, name, reason or callfrom.
        Return _Db.SaveTaxRateEditing(RateEditingList, ItemCode)

    End Function

    Public Function GetReqBasedonSales(Fdate As Date, Tdate As Date, Days As String, OuCode As String, StCode As String, MhCode As String, MtCode As String) As DataTable
        Dim _Db As New IndentDAL
        ' Days is a string, while Fdate and Tdate are Date values.
        Return _Db.GetReqBasedonSales(Fdate, Tdate, Days, OuCode, StCode, MhCode, MtCode)
    End Function

    Public Function GetSaleQty(ItCode As String, OuCode As String, FDate As Date, TDate As Date) As DataTable
        Dim _Db As New IndentDAL
        ' The date range is passed as Date values.
        Return _Db.GetSaleQty(ItCode, OuCode, FDate, TDate)
    End Function
    Public Function GetMedType(Optional sWord As String = "", Optional sFilter As String = "") As DataTable
        Dim _Db As New IndentDAL
        ' Both filters default to "".
        Return _Db.GetMedType(sWord, sFilter)

    End Function

    '\\Marking Starts here
    Public Function CheckSavedOutletMarking(sUsCode As String, sOuCode As String, CModule As String) As Integer
        Dim _Db As New IndentDAL
        ' Returns an Integer rather than a Boolean.
        Return _Db.CheckSavedOutletMarking(sUsCode, sOuCode, CModule)
    End Function

    '\\SR MARKING STARTS HERE

    Function GetPendingDepartmentRequest(sFilterConditions As String) As DataTable
        Dim _Db As New IndentDAL
        ' The whole filter arrives as one string, sFilterConditions, and is forwarded unchanged.
        Return _Db.GetPendingDepartmentRequest(sFilterConditions)
    End Function

    Function GetDepartmentRequestedItemList(SrcSlno As String) As DataTable
        Dim _Db As New IndentDAL
        ' Item rows for one serial number.
        Return _Db.GetDepartmentRequestedItemList(SrcSlno)
    End Function

#Region "STOCK CONSUMPTION MARKING"

    Function GetMasterDataForConsumptionMarking(oucode As String, Optional _filter As String = "") As DataTable
        Dim _Db As New IndentDAL
        ' _filter defaults to "".
        Return _Db.GetMasterDataForConsumptionMarking(oucode, _filter)
    End Function

    Function GetChildDataForConsumptionMarkingBySlNo(Dec_Slno As String) As DataTable
        Dim _Db As New IndentDAL
        ' Child rows are looked up by Dec_Slno.
        Return _Db.GetChildDataForConsumptionMarkingBySlNo(Dec_Slno)
    End Function

    Function SaveConsumptionMarkingData(ListSRMarkingDto As List(Of DeptIssueMarkingDto), Optional CountOfItems As String = "") As Boolean
        Dim _Db As New IndentDAL
        ' This uses DeptIssueMarkingDto, like SaveDeptIssueMarkingData, with a string CountOfItems
        ' that defaults to "".
        Return _Db.SaveConsumptionMarkingData(ListSRMarkingDto, CountOfItems)
    End Function
#End Region

End Class
