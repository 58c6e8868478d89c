' Gives the laundry and uniform screens a business layer in which every method builds a new
' LaundryDAL, hands its arguments to one data-layer routine and returns that routine's result. No
' state is shared between calls, so call order matters only through what the database already
' holds. The saves for uniform requests, collection washing, dress-making tailor requests and
' vendor issue/return first ask CheckDataExists whether the document's serial number is already
' stored. They then pass "goForEdit" or "goForAdd" to the matching insert routine. The other
' methods, covering lookups, search grids, stock, amendments, damage, cancellation and dashboard
' figures, pass the data layer's DataTables or scalars back as they are.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports System.Web

''' <summary>
''' The class has no fields, so one instance can serve many requests, or a new one can be made for
''' each call, with the same results.
''' </summary>
Public Class LaundryBLL

    ''' <summary>
    ''' All four arguments default to empty strings and reach GetItems in this order: the two
    ''' filters, then the type, then the department/outlet code. With no arguments, any narrowing
    ''' depends on how GetItems treats empty values.
    ''' </summary>
    Function loadItemData(Optional ByVal sfilter As String = "", Optional _FilterString As String = "", Optional Type As String = "", Optional DeptOuCode As String = "") As DataTable
        Dim DAL As New LaundryDAL
        Return DAL.GetItems(sfilter, _FilterString, Type, DeptOuCode)
    End Function

    ''' <summary>
    ''' senderName goes through unchanged beside the filter. When the caller names no sender, an
    ''' empty string is sent.
    ''' </summary>
    Function GetDepartments(Optional sfilter As String = "", Optional senderName As String = "") As DataTable
        Dim DAL As New LaundryDAL
        Return DAL.GetDepartments(sfilter, senderName)
    End Function

    ''' <summary>
    ''' The outlet code comes first here, unlike the filter-first order of the other lookups, and
    ''' GetNurseStations receives it in that same first position.
    ''' </summary>
    Function GetNurseStations(Optional OutletCode As String = "", Optional sfilter As String = "") As DataTable
        Dim DAL As New LaundryDAL
        Return DAL.GetNurseStations(OutletCode, sfilter)
    End Function

    ''' <summary>
    ''' numLength defaults to 4 and is forwarded as it is. How the number is built to that length is
    ''' decided by LaundryDAL.NextDocNo.
    ''' </summary>
    Public Function GetNextDocNo(Optional ByVal numLength As Integer = 4) As String
        Dim DAL As New LaundryDAL
        Return DAL.NextDocNo(numLength)
    End Function

    ''' <summary>
    ''' Declared without an As clause, so the result reaches callers as Object and must be cast. No
    ''' existence check is made here: AddorEdit, "goForAdd" by default, chooses insert or edit, so a
    ''' caller changing a saved document must pass "goForEdit" itself.
    ''' </summary>
    Public Function SaveLLissueReceipt(ByVal _LLissueReceiptDto As LLissueReceiptDto, Optional AddorEdit As String = "goForAdd")
        Try
            Dim DAL As New LaundryDAL
            Return DAL.InsertLLissueReceipt(_LLissueReceiptDto, AddorEdit)
        Catch ex As Exception
            ' Any failure in the data layer reaches the caller as a plain Exception that carries
            ' only the original message, not the original exception type.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' The data layer always receives the fixed value 5 as its fourth argument, and callers have no
    ''' way to change it.
    ''' </summary>
    Public Function GetDocNumbers(ByVal type As String, ByVal DEPTnsName As String, ByVal ProcessDate As DateTime) As DataTable
        Dim DAL As New LaundryDAL
        Return DAL.ListofDOCnumbers(type, DEPTnsName, ProcessDate, 5)
    End Function

    Public Function GetHeaderSearchResult(ByVal serialno As Integer, Optional ByVal senderName As String = "") As DataTable
        Dim DAL As New LaundryDAL
        Return DAL.HeaderSearchResultDATA(serialno, senderName)
    End Function

    ''' <summary>
    ''' An omitted frmDate or toDate arrives as DateTime.MinValue, because Nothing for a DateTime is
    ''' its default value. Leaving a bound open therefore depends on how DtlsSearchResultDATA treats
    ''' that value.
    ''' </summary>
    Public Function GetDtlsSearchResult(ByVal serialno As Integer, Optional ByVal senderName As String = "", _
   Optional ByVal frmDate As DateTime = Nothing, Optional ByVal toDate As DateTime = Nothing) As DataTable
        Dim DAL As New LaundryDAL
        Return DAL.DtlsSearchResultDATA(serialno, senderName, frmDate, toDate)
    End Function

    ''' <summary>
    ''' Takes the same inputs and gives omitted dates the same DateTime.MinValue as
    ''' GetDtlsSearchResult, but calls DtlsSearchResultDATA__withDepAlias, whose name has a double
    ''' underscore.
    ''' </summary>
    Public Function GetDtlsSearchResult_withDepAlias(ByVal serialno As Integer, Optional ByVal senderName As String = "", _
  Optional ByVal frmDate As DateTime = Nothing, Optional ByVal toDate As DateTime = Nothing) As DataTable
        Dim DAL As New LaundryDAL
        Return DAL.DtlsSearchResultDATA__withDepAlias(serialno, senderName, frmDate, toDate)
    End Function

    ''' <summary>
    ''' Forwards the reference date, entry date, department/nurse-station code and its name, and the
    ''' document number to SearchGridInfo in that order.
    ''' </summary>
    Public Function GetSearchGrid(ByVal RefDT As Date, ByVal EntryDT As Date, ByVal DEPTNS As String, ByVal nameDEPTNS As String, ByVal docno As Integer) As Data.DataTable
        Dim DAL As New LaundryDAL
        Return DAL.SearchGridInfo(RefDT, EntryDT, DEPTNS, nameDEPTNS, docno)
    End Function

#Region "Uniform Items Master"


    ''' <summary>
    ''' An empty filter is passed when none is given. What GetUniforms returns for it is decided
    ''' there.
    ''' </summary>
    Function loadUniformItems(Optional ByVal sfilter As String = "") As DataTable
        Dim DAL As New LaundryDAL
        Return DAL.GetUniforms(sfilter)
    End Function
    ''' <summary>
    ''' desig is read through its Length, so passing Nothing explicitly throws a
    ''' NullReferenceException before the data layer is reached. The empty-string default avoids
    ''' this.
    ''' </summary>
    Function loadEmployees(Optional ByVal DeptCode As String = "", Optional ByVal sfilter As String = "", Optional desig As String = "") As DataTable
        Dim DAL As New LaundryDAL
        If desig.Length > 0 Then
            Return DAL.Getemployees(DeptCode, sfilter, desig)
        Else
            Return DAL.Getemployees(DeptCode, sfilter, "")
        End If

    End Function
    ''' <summary>
    ''' Only DeptCode and sfilter come from the caller here. The data layer's third argument is
    ''' always an empty string.
    ''' </summary>
    Function GetemployeesForYearlyRequest(Optional ByVal DeptCode As String = "", Optional ByVal sfilter As String = "", Optional desig As String = "") As DataTable
        Dim DAL As New LaundryDAL
        Return DAL.GetemployeesForYearlyRequest(DeptCode, sfilter, "")
    End Function
#End Region

#Region "Uniform Forms"
#Region "Uniform Request (HR & HOD)"
    ''' <summary>
    ''' Takes its numbers from its own data-layer routine for HR/HOD uniform requests, so they do
    ''' not follow the sequence that GetNextDocNo returns.
    ''' </summary>
    Public Function GetNextDocNoUnfrmRqstHRHOD(Optional ByVal numLength As Integer = 4) As String
        Dim DAL As New LaundryDAL
        Return DAL.NextDocNoUnfrmRqstHRHOD(numLength)
    End Function

    ''' <summary>
    ''' Suppose SerialNo converts through CInt to 105. If a "uniformRequestHRHODheader" record
    ''' exists for 105, the DTO is saved with "goForEdit"; otherwise with "goForAdd". A SerialNo
    ''' that CInt cannot convert throws, and the Catch below raises that again. The method has no As
    ''' clause, so it returns Object.
    ''' </summary>
    Public Function SaveLLuniformRequestHRHOD(ByVal _LLuniformRequestHRHODhdrDto As LLuniformRequestHRHODhdrDto)
        Try
            Dim DAL As New LaundryDAL
            ''''''''''''''''''''''''''''''''''''''''''''
            ' ADDING Check for Edit
            ''''''''''''''''''''''''''''''''''''''''''''
            If DAL.CheckDataExists(CInt(_LLuniformRequestHRHODhdrDto.SerialNo), "uniformRequestHRHODheader") = True Then
                ' EDIT
                Return DAL.InsertLLuniformRequestHRHOD(_LLuniformRequestHRHODhdrDto, "goForEdit")
            Else
                Return DAL.InsertLLuniformRequestHRHOD(_LLuniformRequestHRHODhdrDto, "goForAdd")
            End If
        Catch ex As Exception
            ' The existence check and the save share this one handler, so a failure in either
            ' surfaces as a plain Exception with the same message.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' HRorHOD and nameHRorHOD travel as a code-and-name pair, beside the two dates and the
    ''' document number.
    ''' </summary>
    Public Function GetSearchGridUniformRequestHRHOD(ByVal RefDT As Date, ByVal EntryDT As Date, ByVal HRorHOD As String, ByVal nameHRorHOD As String, ByVal docno As Integer) As Data.DataTable
        Dim DAL As New LaundryDAL
        Return DAL.SearchGridInfoUniformRequestHRHOD(RefDT, EntryDT, HRorHOD, nameHRorHOD, docno)
    End Function

    ''' <summary>
    ''' Returns the single name string that the data layer finds for the code, with an empty code as
    ''' the default.
    ''' </summary>
    Function GetEmpNameVIAempCode(Optional ByVal EmpCode As String = "") As String
        Dim DAL As New LaundryDAL
        Return DAL.EmpNameVIAempCode(EmpCode)
    End Function

#End Region

#Region "Uniform Issue Form"
    ''' <summary>
    ''' Only HoCode is required. Omitted names and codes go through as empty strings, and omitted
    ''' dates as DateTime.MinValue.
    ''' </summary>
    Function GetSavedWahingListByCriteria(ByVal HoCode As String, Optional ByVal OutletName As String = "", _
                                Optional ByVal DepartmentName As String = "", Optional ByVal RequestedCode As String = "", _
                                Optional ByVal FRMdate As DateTime = Nothing, Optional ByVal TOdate As DateTime = Nothing) As DataTable
        Dim DAL As New LaundryDAL
        Return DAL.SavedWahingListByCriteria(HoCode, OutletName, DepartmentName, RequestedCode, FRMdate, TOdate)
    End Function

    ''' <summary>
    ''' All five criteria are required here, unlike the optional ones in the criteria search above.
    ''' </summary>
    Function GetHRHODrequestedData(ByVal FRMdate As Date, ByVal TOdate As Date, ByVal RequestedCode As String, ByVal EMPname As String, ByVal docno As Integer) As DataTable
        Dim DAL As New LaundryDAL
        Return DAL.HRHODrequestedData(FRMdate, TOdate, RequestedCode, EMPname, docno)
    End Function

    ''' <summary>
    ''' The mode passed is an empty string, not "goForAdd" or "goForEdit", and there is no existence
    ''' check or Try. What an empty mode does is set by InsertLLuniformIssue, and its exceptions
    ''' reach the caller unchanged.
    ''' </summary>
    Function SaveLLuniformIssue(ByVal _LLuniformIssue As LLuniformIssue) As Boolean
        Dim DAL As New LaundryDAL
        Return DAL.InsertLLuniformIssue(_LLuniformIssue, "")
    End Function
#End Region

#Region "Uniform Collection Washing Form"
    ''' <summary>
    ''' Works like the HR/HOD request save but looks the serial number up under
    ''' "uniformCollectionWashing", and it is declared to return Boolean.
    ''' </summary>
    Public Function SaveLLuniformCollectionWashing(ByVal _LLuniformCollectionWashingDtoMain As LLuniformCollectionWashingDtoMain) As Boolean
        Try
            Dim DAL As New LaundryDAL
            ''''''''''''''''''''''''''''''''''''''''''''
            ' ADDING Check for Edit
            ''''''''''''''''''''''''''''''''''''''''''''
            If DAL.CheckDataExists(CInt(_LLuniformCollectionWashingDtoMain.SerialNo), "uniformCollectionWashing") = True Then
                ' EDIT
                Return DAL.InsertLLuniformCollectionWashing(_LLuniformCollectionWashingDtoMain, "goForEdit")
            Else
                Return DAL.InsertLLuniformCollectionWashing(_LLuniformCollectionWashingDtoMain, "goForAdd")
            End If
        Catch ex As Exception
            ' Failures from the check or the save come back as a plain Exception holding only the
            ' message.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Has its own numbering routine for collection-washing documents. numLength defaults to 4.
    ''' </summary>
    Public Function GetNextDocNoUnfrmCollectionWashing(Optional ByVal numLength As Integer = 4) As String
        Dim DAL As New LaundryDAL
        Return DAL.NextDocNoUnfrmCollectionWashing(numLength)
    End Function

    ''' <summary>
    ''' The Remarks text is one of the search criteria, next to the two dates and the document
    ''' number.
    ''' </summary>
    Public Function GetSearchGridUniformCollectionWashing(ByVal RefDT As Date, ByVal EntryDT As Date, ByVal Remarks As String, ByVal docno As Integer) As Data.DataTable
        Dim DAL As New LaundryDAL
        Return DAL.SearchGridUniformCollectionWashing(RefDT, EntryDT, Remarks, docno)
    End Function
#End Region


#Region "Dress Making Tailor Request"
    ''' <summary>
    ''' Searches tailor requests by the same four criteria as the collection-washing grid: two
    ''' dates, a remarks text and a document number.
    ''' </summary>
    Public Function GetSearchGridTailorRequest(ByVal RefDT As Date, ByVal EntryDT As Date, ByVal Remarks As String, ByVal docno As Integer) As Data.DataTable
        Dim DAL As New LaundryDAL
        Return DAL.SearchGridTailorRequest(RefDT, EntryDT, Remarks, docno)
    End Function
    ''' <summary>
    ''' An empty filter is the default and is passed on unchanged.
    ''' </summary>
    Function loadVendors(Optional ByVal sfilter As String = "") As DataTable
        Dim DAL As New LaundryDAL
        Return DAL.GetVendors(sfilter)
    End Function
    ''' <summary>
    ''' The rate comes back as a Double. The value given when the vendor has no rate for the item is
    ''' decided by IroningRateOFvendor.
    ''' </summary>
    Function GetIroningRateOFvendor(Optional ByVal VendorCode As String = "", Optional ByVal ItemCode As String = "") As Double
        Dim DAL As New LaundryDAL
        Return DAL.IroningRateOFvendor(VendorCode, ItemCode)
    End Function

    ''' <summary>
    ''' An empty filter is the default and is passed on unchanged.
    ''' </summary>
    Function loadTailors(Optional ByVal sfilter As String = "") As DataTable
        Dim DAL As New LaundryDAL
        Return DAL.GetTailors(sfilter)
    End Function
    ''' <summary>
    ''' Returns the tailor's rate for the item as a Double, computed entirely by the data layer.
    ''' </summary>
    Function GetTailoringRateOFTailor(Optional ByVal TailorCode As String = "", Optional ByVal ItemCode As String = "") As Double
        Dim DAL As New LaundryDAL
        Return DAL.TailoringRateOFtailor(TailorCode, ItemCode)
    End Function

    ''' <summary>
    ''' Uses the add-or-edit choice of the other header saves, with "DressMakingRequestTailorHDR" as
    ''' the name looked up for the serial number.
    ''' </summary>
    Public Function SaveLLdressMakingRequestTailor(ByVal _LLdressMakingTailorRequestDtoHDR As LLdressMakingTailorRequestDtoHDR) As Boolean
        Try
            Dim DAL As New LaundryDAL
            ''''''''''''''''''''''''''''''''''''''''''''
            ' ADDING Check for Edit
            ''''''''''''''''''''''''''''''''''''''''''''
            If DAL.CheckDataExists(CInt(_LLdressMakingTailorRequestDtoHDR.SerialNo), "DressMakingRequestTailorHDR") = True Then
                ' EDIT
                Return DAL.InsertLLdressMakingRequestTailor(_LLdressMakingTailorRequestDtoHDR, "goForEdit")
            Else
                Return DAL.InsertLLdressMakingRequestTailor(_LLdressMakingTailorRequestDtoHDR, "goForAdd")
            End If
        Catch ex As Exception
            ' Failures come back as a plain Exception holding only the message.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Dress-making tailor requests get their own document number sequence. numLength defaults to
    ''' 4.
    ''' </summary>
    Public Function GetNextDocNoDressMakingRequestTailor(Optional ByVal numLength As Integer = 4) As String
        Dim DAL As New LaundryDAL
        Return DAL.NextDocNoDressMakingRequestTailor(numLength)
    End Function
    ''' <summary>
    ''' The tailor and document number come first and both dates are optional. An omitted date
    ''' reaches SearchGridDressMakingRequestTailor as DateTime.MinValue.
    ''' </summary>
    Public Function GetSearchGridDressMakingRequestTailor(ByVal Tailor As String, ByVal docno As Integer, Optional ByVal RefDate As Date = Nothing, Optional ByVal EntryDate As Date = Nothing) As Data.DataTable

        Dim DAL As New LaundryDAL
        Return DAL.SearchGridDressMakingRequestTailor(Tailor, docno, RefDate, EntryDate)
    End Function
    ''' <summary>
    ''' Both the required RefDT/EntryDT pair and the optional RefDate/EntryDate pair are forwarded,
    ''' six arguments in all, and omitted optional dates arrive as DateTime.MinValue.
    ''' </summary>
    Public Function SearchGridDressMakingRequest(ByVal RefDT As Date, ByVal EntryDT As Date, ByVal Tailor As String, ByVal docno As Integer, Optional ByVal RefDate As Date = Nothing, Optional ByVal EntryDate As Date = Nothing) As Data.DataTable
        Dim DAL As New LaundryDAL
        Return DAL.SearchGridDressMakingRequest(RefDT, EntryDT, Tailor, docno, RefDate, EntryDate)
    End Function

    ''' <summary>
    ''' All four criteria are required and forwarded unchanged.
    ''' </summary>
    Public Function GetTailorDeliveryDressData(ByVal FRMdate As Date, ByVal TOdate As Date, ByVal Tailor As String, ByVal docno As Integer) As DataTable
        Dim DAL As New LaundryDAL
        Return DAL.TailorDeliveryDressData(FRMdate, TOdate, Tailor, docno)
    End Function

    ''' <summary>
    ''' Like the uniform issue save, this passes an empty mode string and makes no existence check,
    ''' so InsertDressDeliveryTailor alone decides how the delivery is stored.
    ''' </summary>
    Public Function SaveLLDressDeliveryTailor(ByVal _LLdressDeliveryInfo As LLdressDeliveryTailorDto) As Boolean
        Dim DAL As New LaundryDAL
        Return DAL.InsertDressDeliveryTailor(_LLdressDeliveryInfo, "")
    End Function
#End Region

#Region "UniformIssueReturnVendorHead "
    ''' <summary>
    ''' Applies the add-or-edit choice of the other header saves, with "UniformIssueReturnVendorHDR"
    ''' as the name looked up for the serial number.
    ''' </summary>
    Public Function SaveLLuniformIssueReturnVendor(ByVal _LLuniformIssueReturnVendorDtoHDR As LLuniformIssueReturnVendorDtoHDR) As Boolean
        Try
            Dim DAL As New LaundryDAL
            ''''''''''''''''''''''''''''''''''''''''''''
            ' ADDING Check for Edit
            ''''''''''''''''''''''''''''''''''''''''''''
            If DAL.CheckDataExists(CInt(_LLuniformIssueReturnVendorDtoHDR.SerialNo), "UniformIssueReturnVendorHDR") = True Then
                ' EDIT
                Return DAL.InsertLLuniformIssueReturnVendor(_LLuniformIssueReturnVendorDtoHDR, "goForEdit")
            Else
                Return DAL.InsertLLuniformIssueReturnVendor(_LLuniformIssueReturnVendorDtoHDR, "goForAdd")
            End If
        Catch ex As Exception
            ' Failures come back as a plain Exception holding only the message.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Vendor issue/return documents have their own numbering routine. numLength defaults to 4.
    ''' </summary>
    Public Function GetNextDocNoUnfrmIssueReturn(Optional ByVal numLength As Integer = 4) As String
        Dim DAL As New LaundryDAL
        Return DAL.NextDocNoUnfrmIssueReturn(numLength)
    End Function
    ''' <summary>
    ''' The vendor code is one criterion among six. Omitted optional dates arrive as
    ''' DateTime.MinValue.
    ''' </summary>
    Public Function GetSearchGridUnifromIRVendor(ByVal RefDT As Date, ByVal EntryDT As Date, ByVal vendor As String, ByVal docno As Integer, Optional ByVal RefDate As Date = Nothing, Optional ByVal EntryDate As Date = Nothing) As Data.DataTable
        Dim DAL As New LaundryDAL
        Return DAL.SearchGridUnifromIRVendor(RefDT, EntryDT, vendor, docno, RefDate, EntryDate)
    End Function
#End Region
    ''' <summary>
    ''' Returns the name string that the data layer finds for the department code.
    ''' </summary>
    Function GetDeptNameVIAdeptCode(Optional ByVal DeptCode As String = "") As String
        Dim DAL As New LaundryDAL
        Return DAL.GetDeptNameVIAdeptCode(DeptCode)
    End Function
#End Region


    ''' <summary>
    ''' The vendor's opening stock is asked for as at FrmDate.
    ''' </summary>
    Function GetVenderOpenStock(ByVal VenderCode As String, ByVal FrmDate As Date) As DataTable
        Dim DAL As New LaundryDAL
        Return DAL.GetVenderOpenStock(VenderCode, FrmDate)
    End Function

    ''' <summary>
    ''' Both date bounds are required and go through unchanged.
    ''' </summary>
    Function GetVenderStock(ByVal vendCode As String, ByVal fdate As Date, ByVal todate As Date) As DataTable
        Dim DAL As New LaundryDAL
        Return DAL.GetVenderStock(vendCode, fdate, todate)
    End Function

    ''' <summary>
    ''' Takes all items under the given HoCode as the starting rows for an opening-stock entry.
    ''' </summary>
    Function GetAllItemsForOpeningstock(ByVal HoCode As String) As DataTable
        Dim DAl As New LaundryDAL
        Return DAl.GetAllItemsForOpeningstock(HoCode)
    End Function

    ''' <summary>
    ''' The whole list goes to the data layer in one call. The method has no As clause, so its
    ''' result is Object.
    ''' </summary>
    Function SaveLLOpeningStock(ByVal LLOpeningStockList As List(Of LLOpeningstockDto))
        Dim DAL As New LaundryDAL
        Return DAL.SaveLLOpeningStock(LLOpeningStockList)
    End Function
    ''' <summary>
    ''' All three arguments default to empty strings, and otype is passed last.
    ''' </summary>
    Public Function GetOutlets(Optional ByVal OutletCode As String = "", Optional ByVal sfilter As String = "", Optional ByVal otype As String = "") As DataTable
        Dim DAL As New LaundryDAL
        Return DAL.GetOutlets(OutletCode, sfilter, otype)
    End Function
    ''' <summary>
    ''' The DTO and the two optional outlet/hospital strings are forwarded together. The result is
    ''' Object because the method declares no return type.
    ''' </summary>
    Function SaveOutletMapping(ByVal LLDeptOutletmappingDto As LaundryOutletMappingDto, Optional ByVal LaundryOutlet As String = "", Optional ByVal LaundryHsptl As String = "")
        Dim DAL As New LaundryDAL
        Return DAL.SaveOutletMapping(LLDeptOutletmappingDto, LaundryOutlet, LaundryHsptl)
    End Function
    ''' <summary>
    ''' Returns the outlet mappings saved under MhCode.
    ''' </summary>
    Function GetSavedOutlets(ByVal MhCode As String) As DataTable
        Dim DAL As New LaundryDAL
        Return DAL.GetSavedOutlets(MhCode)
    End Function

    ''' <summary>
    ''' Returns the washing rate for the vendor and item as a Double, computed by the data layer.
    ''' </summary>
    Function GetWashingRateOFvendor(Optional ByVal VendorCode As String = "", Optional ByVal ItemCode As String = "") As Double
        Dim DAL As New LaundryDAL
        Return DAL.WashingRateOFvendor(VendorCode, ItemCode)
    End Function

    ''' <summary>
    ''' An empty filter is the default and is passed on unchanged.
    ''' </summary>
    Function loadLaundryItems(Optional ByVal sfilter As String = "") As DataTable
        Dim DAL As New LaundryDAL
        Return DAL.loadLaundryItems(sfilter)
    End Function

    ''' <summary>
    ''' ldn_slno defaults to 0 and is forwarded with the DTO. What 0 means is up to
    ''' InsertDamageItmes.
    ''' </summary>
    Public Function InsertDamageItmes(ByVal _laundrydto As LLDamageEntryDto, Optional ByVal ldn_slno As Integer = 0) As Boolean
        Dim DAL As New LaundryDAL
        Return DAL.InsertDamageItmes(_laundrydto, ldn_slno)

    End Function
    ''' <summary>
    ''' A call with no argument passes serial number 0 to CancelDamageItmes.
    ''' </summary>
    Public Function CancelDamageItmes(Optional ByVal ldn_slno As Integer = 0) As Boolean
        Dim DAL As New LaundryDAL
        Return DAL.CancelDamageItmes(ldn_slno)

    End Function

    ''' <summary>
    ''' Every criterion is optional: numbers default to 0, strings to empty, and dates to
    ''' DateTime.MinValue.
    ''' </summary>
    Function GetDamagedItems(Optional ByVal slno As Integer = 0, Optional ByVal FRMdate As Date = Nothing, Optional ByVal TOdate As Date = Nothing, Optional ByVal item As String = "", Optional ByVal Remarks As String = "") As DataTable
        Dim DAL As New LaundryDAL
        Return DAL.GetDamagedItems(slno, FRMdate, TOdate, item, Remarks)
    End Function

    ''' <summary>
    ''' Takes no arguments and returns the main laundry stock as the data layer builds it.
    ''' </summary>
    Public Function GetLaundryMainStock() As DataTable
        Dim DAL As New LaundryDAL
        Return DAL.GetLaundryMainStock()
    End Function
    ''' <summary>
    ''' Each stock query below takes one optional department code that defaults to empty and is
    ''' passed on unchanged.
    ''' </summary>
    Public Function GetLaundryDepartmentStock(Optional ByVal deptcode As String = "") As DataTable
        Dim DAL As New LaundryDAL
        Return DAL.GetLaundryDepartmentStock(deptcode)
    End Function
    Public Function GetLaundryNursingStationStock(Optional ByVal deptcode As String = "") As DataTable
        Dim DAL As New LaundryDAL
        Return DAL.GetLaundryNursingStationStock(deptcode)
    End Function
    Public Function GetLaundryTheatreStock(Optional ByVal deptcode As String = "") As DataTable
        Dim DAL As New LaundryDAL
        Return DAL.GetLaundryTheatreStock(deptcode)
    End Function
    Public Function GetLaundryOthersStock(Optional ByVal deptcode As String = "") As DataTable
        Dim DAL As New LaundryDAL
        Return DAL.GetLaundryOthersStock(deptcode)
    End Function

    ''' <summary>
    ''' The damage, issue/receipt and amendment DTOs go to the data layer together in one call.
    ''' </summary>
    Public Function InsertAmendingItems(ByVal _laundrydto As LLDamageEntryDto, ByVal _LLissueReceiptDto As LLissueReceiptDto, ByVal _LLamendmentdto As LLAmendment) As Boolean
        Dim DAL As New LaundryDAL
        Return DAL.InsertAmendingItems(_laundrydto, _LLissueReceiptDto, _LLamendmentdto)

    End Function
    ''' <summary>
    ''' Omitted dates reach Getamendeddetails as DateTime.MinValue.
    ''' </summary>
    Function Getamendeddetails(Optional ByVal Fromdate As DateTime = Nothing, Optional ByVal Todate As DateTime = Nothing) As DataTable
        Dim DAL As New LaundryDAL
        Return DAL.Getamendeddetails(Fromdate, Todate)
    End Function
    ''' <summary>
    ''' The first three arguments are required. The department-or-outlet flag and its code are
    ''' optional and default to empty strings.
    ''' </summary>
    Function GetItemStockForIssueAndReceipt(ByVal HoCode As String, ByVal ItemCode As String, ByVal IssueOrReturn As String, Optional ByVal IsDeptOrOutlet As String = "", Optional ByVal DeptOrNSCode As String = "") As DataTable
        Dim DAL As New LaundryDAL
        Return DAL.GetItemStockForIssueAndReceipt(HoCode, ItemCode, IssueOrReturn, IsDeptOrOutlet, DeptOrNSCode)
    End Function
    ''' <summary>
    ''' Looks up one issue/receipt document by HoCode and serial number.
    ''' </summary>
    Function GetIssueAndRecieptBySlNo(ByVal HoCode As String, ByVal SlNo As Integer) As DataTable
        Dim DAL As New LaundryDAL
        Return DAL.GetIssueAndRecieptBySlNo(HoCode, SlNo)
    End Function
    ''' <summary>
    ''' serial number defaults to 0 for this lookup and the next one. Each queries its own
    ''' data-layer routine.
    ''' </summary>
    Function GetAmendmentItems(Optional ByVal slno As Integer = 0) As DataTable
        Dim DAL As New LaundryDAL
        Return DAL.GetAmendmentItems(slno)
    End Function
    Function GetAmendmentItemsfromhd(Optional ByVal slno As Integer = 0) As DataTable
        Dim DAL As New LaundryDAL
        Return DAL.GetAmendmentItemsfromhd(slno)
    End Function
    ''' <summary>
    ''' serial number defaults to 0 and is forwarded unchanged. The Boolean comes straight from
    ''' cancelAmendingItems.
    ''' </summary>
    Function cancelAmendingItems(Optional ByVal slno As Integer = 0) As Boolean
        Dim DAL As New LaundryDAL
        Return DAL.cancelAmendingItems(slno)

    End Function
    ''' <summary>
    ''' Takes the same six criteria as the vendor issue/return grid, with Remarks in the third
    ''' position.
    ''' </summary>
    Public Function NameWiseCollectionWashing(ByVal RefDT As Date, ByVal EntryDT As Date, ByVal Remarks As String, ByVal docno As Integer, Optional ByVal RefDate As Date = Nothing, Optional ByVal EntryDate As Date = Nothing) As Data.DataTable
        Dim DAL As New LaundryDAL
        Return DAL.NameWiseCollectionWashing(RefDT, EntryDT, Remarks, docno, RefDate, EntryDate)
    End Function
    ''' <summary>
    ''' Has no As clause, so the summed result is returned as Object.
    ''' </summary>
    Public Function NameWiseCollectionWashingReciveReturnSum(ByVal RefDT As Date, ByVal EntryDT As Date, ByVal Remarks As String, ByVal docno As Integer)
        Dim DAL As New LaundryDAL
        Return DAL.NameWiseCollectionWashingReciveReturnSum(RefDT, EntryDT, Remarks, docno)
    End Function
    ''' <summary>
    ''' Returns an Integer read for MhCode. The data layer decides its value.
    ''' </summary>
    Public Function GetLaundryQueryBackdays(Optional ByVal MhCode As String = "") As Integer
        Dim DAL As New LaundryDAL
        Return DAL.GetLaundryQueryBackdays(MhCode)
    End Function


    ''' <summary>
    ''' The dashboard queries below build the data layer inline instead of holding it in a variable,
    ''' which gives the same result.
    ''' </summary>
    Public Function GetDashboardSettings(ByVal UserGrp As String, ByVal CModule As String) As DataTable
        Return New LaundryDAL().GetDashboardSettings(UserGrp, CModule)
    End Function

    Public Function GetCurrentStockForDashboard(ByVal HoCode As String) As DataTable
        Return New LaundryDAL().GetCurrentStockForDashboard(HoCode)
    End Function

    Public Function GetTodaysIssueAndReceiptForDashboard(ByVal HoCode As String, ByVal Type As String, ByVal DayType As String) As DataTable
        Return New LaundryDAL().GetTodaysIssueAndReceiptForDashboard(HoCode, Type, DayType)
    End Function

    Public Function GetIssueAndReturnForDashboard(ByVal HoCode As String, ByVal Type As String) As DataTable
        Return New LaundryDAL().GetIssueAndReturnForDashboard(HoCode, Type)
    End Function

    Public Function GetUniformRequstAndIssueForDashboard(ByVal HoCode As String, ByVal Type As String) As DataTable
        Return New LaundryDAL().GetUniformRequstAndIssueForDashboard(HoCode, Type)
    End Function


    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' Added Function: ConfirmOutletMapped()
    ' Added For: BUG_ 0018855: [Laundry] Outlets column mapped with others are not updating.
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Public Function ConfirmOutletMapped(ByVal MHCODE As String, ByVal outlet As String) As Integer
        ' Returns the data layer's Integer for the MHCODE and outlet pair. Its meaning is set by
        ' ConfirmOutletMapped.
        Dim DAL As New LaundryDAL
        Return DAL.ConfirmOutletMapped(MHCODE, outlet)
    End Function
    ''' <summary>
    ''' Has no As clause, so callers get the parameters back as Object.
    ''' </summary>
    Function LoadParameterForLaundry(ByVal mhcode As String)
        Dim DAL As New LaundryDAL
        Return DAL.LoadParameterForLaundry(mhcode)

    End Function

    ''' <summary>
    ''' The data layer is always called with an empty string, so callers cannot narrow the reasons.
    ''' </summary>
    Public Function LoadCancelationReasonForLaundry()
        Dim DAL As New LaundryDAL
        Return DAL.LoadCancelationReasonForLaundry("")
    End Function
    Function CancelLaundryRequest(ByVal docNo As Integer, ByVal cnclBy As String, ByVal cnclReason As String)
        ' LaundryDAl names the same type as LaundryDAL, because Visual Basic identifiers ignore
        ' case.
        Dim DAL As New LaundryDAl
        Return DAL.CancelLaundryRequest(docNo, cnclBy, cnclReason)
    End Function

    ''' <summary>
    ''' Forwards the document number, the canceller and the reason unchanged. The result is Object.
    ''' </summary>
    Function CancelLaundryWashingVendorRequest(ByVal docNo As Integer, ByVal cnclBy As String, ByVal cnclReason As String)
        Dim DAL As New LaundryDAl
        Return DAL.CancelLaundryWashingVendorRequest(docNo, cnclBy, cnclReason)
    End Function
    ''' <summary>
    ''' Forwards the same three cancellation inputs to the dress-making header routine.
    ''' </summary>
    Function CancelDressMakingRequestHDR(ByVal docNo As Integer, ByVal cnclBy As String, ByVal cnclReason As String)
        Dim DAL As New LaundryDAl
        Return DAL.CancelDressMakingRequestHDR(docNo, cnclBy, cnclReason)
    End Function
    'Added for 0018968
    Function GetPendingDamagedItems(ByVal HoCode As String) As DataTable
        ' Returns, for the given HoCode, the DataTable that GetPendingDamagedItems builds.
        Return New LaundryDAL().GetPendingDamagedItems(HoCode)
    End Function
    ''' <summary>
    ''' The whole list of issue/receipt item DTOs goes to the data layer in one call, and its
    ''' Boolean is returned.
    ''' </summary>
    Function UpdateDamageMarking(ByVal _LLissueReceiptList As List(Of LLissueReceiptITEMdto)) As Boolean
        Return New LaundryDAL().UpdateDamageMarking(_LLissueReceiptList)
    End Function

    ''' <summary>
    ''' Returns the data layer's table of approved items for damage entry under HoCode.
    ''' </summary>
    Function GetApprovedItemsForDamageEntry(ByVal HoCode As String) As DataTable
        Return New LaundryDAL().GetApprovedItemsForDamageEntry(HoCode)
    End Function

    ''' <summary>
    ''' ActionType is passed through as given; no existence check chooses it here, unlike the header
    ''' saves above.
    ''' </summary>
    Function SaveWashingRequest(ByVal _WRdto As LLwashingRequestMasterDto, ByVal ActionType As String) As Boolean
        Return New LaundryDAL().SaveWashingRequest(_WRdto, ActionType)
    End Function
    ''' <summary>
    ''' Returns the saved washing list for HoCode, with no further criteria.
    ''' </summary>
    Function GetSavedWahingList(ByVal HoCode As String) As DataTable
        Return New LaundryDAL().GetSavedWahingList(HoCode)
    End Function

    ''' <summary>
    ''' WashingSerial is a String here, while the other serial parameters in this class are
    ''' Integers.
    ''' </summary>
    Function GetWashingRequestHeaderInfo(ByVal WashingSerial As String) As DataTable
        Return New LaundryDAL().GetWashingRequestHeaderInfo(WashingSerial)
    End Function

    ''' <summary>
    ''' Takes the same String serial as the header lookup, for the detail rows.
    ''' </summary>
    Function GetWashingRequestDetailInfo(ByVal WashingSerial As String) As DataTable
        Return New LaundryDAL().GetWashingRequestDetailInfo(WashingSerial)
    End Function

    ''' <summary>
    ''' Returns the washing requests for HoCode as GetWahingListforAcceptReject selects them.
    ''' </summary>
    Function GetWahingListforAcceptReject(ByVal HoCode As String) As DataTable
        Return New LaundryDAL().GetWahingListforAcceptReject(HoCode)
    End Function

    ''' <summary>
    ''' Returns a DataTable for the item code from GetItemRate, not a single number.
    ''' </summary>
    Function GetItemRate(ByVal ItemCode As String) As DataTable
        Return New LaundryDAL().GetItemRate(ItemCode)
    End Function

    ''' <summary>
    ''' Has no As clause, so the update result is returned as Object.
    ''' </summary>
    Function UpdateWashingRequestARstatus(ByVal ItemList As List(Of LLwashingApprovalRejectDto))
        Return New LaundryDAL().UpdateWashingRequestARstatus(ItemList)
    End Function
    ''' <summary>
    ''' Returns the data layer's default laundry outlet for MhCode as Object.
    ''' </summary>
    Function GetDefaultLLoutlet(ByVal MhCode As String)
        Return New LaundryDAL().GetDefaultLLoutlet(MhCode)
    End Function

    ''' <summary>
    ''' Returns the DataTable from GetDfltOUCInfo for Mhcode.
    ''' </summary>
    Function GetDfltOUCInfo(ByVal Mhcode As String) As DataTable
        Return New LaundryDAL().GetDfltOUCInfo(Mhcode)
    End Function
    ''' <summary>
    ''' Returns the Integer count from the data layer for MhCode.
    ''' </summary>
    Function GetGeneralStoreCount(ByVal MhCode As String) As Integer
        Return New LaundryDAL().GetGeneralStoreCount(MhCode)
    End Function

    ''' <summary>
    ''' Department and employee codes are optional here and default to empty. The quantity comes
    ''' back as a String.
    ''' </summary>
    Function GetQoh(ByVal Itemcode As String, Optional ByVal DeptCode As String = "", Optional ByVal Empcode As String = "") As String
        Return New LaundryDAL().GetQoh(Itemcode, DeptCode, Empcode)
    End Function

    ''' <summary>
    ''' Unlike GetQoh, all three codes are required, and the quantity is still returned as a String.
    ''' </summary>
    Function GetEmployeeQoh(ByVal Itemcode As String, ByVal DeptCode As String, ByVal Empcode As String) As String
        Return New LaundryDAL().GetEmployeeQoh(Itemcode, DeptCode, Empcode)
    End Function

End Class
