' Forwards every inpatient discharge-bill request straight to IpDischargeBillDAL. Each public
' function creates a new DAL object, passes its arguments on in the same order, and returns the
' DAL's result unchanged. Nothing happens here beyond the declared Optional defaults: no
' validation, caching or error handling, so any exception from the DAL reaches the caller as it
' was thrown. The class has no fields, so calls share no state through it and can be made in any
' order; any sequence the billing workflow needs is kept by callers or by the DAL.
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web

''' <summary>
''' Stateless facade. Because there are no fields and no constructor logic, one instance can be
''' reused or a new one made per request with the same effect. A Nothing returned by the DAL is
''' passed on, not replaced.
''' </summary>
Public Class IpDischargeBillBLL
  ''' <summary>
  ''' Blank or unknown ptno values are not checked here, so how they behave is decided entirely in
  ''' the DAL.
  ''' </summary>
  Public Function GET_IPNO(ptno As String) As String
    Dim objAccess As New IpDischargeBillDAL
    Return objAccess.GET_IPNO(ptno)
  End Function
  ''' <summary>
  ''' The three keys go to the DAL in the order cacr, ptno, mhcode, so both signatures must change
  ''' together if the order changes.
  ''' </summary>
  Public Function GET_DMNO(cacr As String, ptno As String, mhcode As String) As String
    Dim objAccess As New IpDischargeBillDAL
    Return objAccess.GET_DMNO(cacr, ptno, mhcode)
  End Function

  ''' <summary>
  ''' Differs from GetDmcslno further down, which also takes a dmno; the underscore makes these two
  ''' separate names even though case does not matter.
  ''' </summary>
  Public Function GET_DMCSLNO(mhcode As String) As String

    Dim objAccess As New IpDischargeBillDAL
    Return objAccess.GET_DMCSLNO(mhcode)
  End Function
  ''' <summary>
  ''' Takes no arguments, so whatever selects the financial year is decided inside the DAL.
  ''' </summary>
  Public Function GET_FINYEAR() As String
    Dim objAccess As New IpDischargeBillDAL
    Return objAccess.GET_FINYEAR()
  End Function
  Public Function GET_PATIENTDATA(ptno As String) As DataTable
    Dim objAccess As New IpDischargeBillDAL
    Return objAccess.GET_PATIENTDATA(ptno)
  End Function
  Public Function GET_IPPARAMDATA(mhcode As String) As DataTable
    ' The lowercase spellings of the type and the method still bind to IpDischargeBillDAL and its
    ' matching member, because Visual Basic names are case-insensitive.
    Dim objAccess As New ipdischargebilldal
    Return objAccess.GET_ipparamdata(mhcode)
  End Function
  Public Function GET_IPADMISDATA(ipno As String, mhcode As String) As DataTable
    Dim objAccess As New ipdischargebilldal
    Return objAccess.get_ipadmisdata(ipno, mhcode)
  End Function
  ''' <summary>
  ''' The Optional dmcSlno default is sent to the DAL as is. The same pass-through pattern applies
  ''' to the other GET_ data readers that take an optional dmcSlno.
  ''' </summary>
  Public Function GET_PBILLDATA(ipno As String, Optional dmcSlno As String = "") As DataTable
    Dim objAccess As New ipdischargebilldal
    Return objAccess.get_pbilldata(ipno, dmcSlno)
  End Function
  Public Function GET_SERVICEDATA(ipno As String, Optional dmcSlno As String = "") As DataTable
    Dim objAccess As New ipdischargebilldal
    Return objAccess.get_ServiceData(ipno, dmcSlno)
  End Function
  Public Function GET_VISITDATA(ipno As String, Optional dmcSlno As String = "") As DataTable
    Dim objAccess As New ipdischargebilldal
    Return objAccess.get_visitdata(ipno, dmcSlno)
  End Function
  Public Function GET_LABBILLDATA(ipno As String, Optional dmcSlno As String = "") As DataTable
    Dim objAccess As New ipdischargebilldal
    Return objAccess.get_labbilldata(ipno, dmcSlno)
  End Function
  Public Function GET_PHARMACYDATA(ipno As String, Optional dmcSlno As String = "") As DataTable
    Dim objAccess As New ipdischargebilldal
    Return objAccess.get_pharmacydata(ipno, dmcSlno)
  End Function
  ''' <summary>
  ''' ByVal is written out here, but it is also the default mode in Visual Basic, so this behaves
  ''' the same as the neighbouring methods that omit it.
  ''' </summary>
  Public Function GetPharmacyScheme(ByVal bmcslno As String) As DataTable
    Dim objAccess As New ipdischargebilldal
    Return objAccess.GetPharmacyScheme(bmcslno)
  End Function
  ''' <summary>
  ''' The three optional filters all default to an empty string and are forwarded in the order
  ''' rtCode, rmslno, occupBy. To supply only occupBy, a caller must use a named argument or pass
  ''' the earlier two explicitly.
  ''' </summary>
  Public Function GET_ROOMRENTDATA(ipno As String, Optional rtCode As String = "", Optional rmslno As String = "", Optional occupBy As String = "") As DataTable
    Dim objAccess As New ipdischargebilldal
    Return objAccess.get_roomrentdata(ipno, rtCode, rmslno, occupBy)
  End Function
  Public Function GET_surgeryotherDATA(ipno As String, Optional dmcSlno As String = "") As DataTable
    Dim objAccess As New ipdischargebilldal
    Return objAccess.get_surgeryotherData(ipno, dmcSlno)
  End Function
  Public Function GET_patsurdetldata(ipno As String, Optional dmcSlno As String = "") As DataTable
    Dim objAccess As New ipdischargebilldal
    Return objAccess.get_patsurdetldata(ipno, dmcSlno)
  End Function
  Public Function GET_patsurgDATA(ipno As String, Optional dmcSlno As String = "") As DataTable
    Dim objAccess As New ipdischargebilldal
    Return objAccess.get_patsurgDATA(ipno, dmcSlno)
  End Function
  Public Function GET_ipadvanceDATA(ipno As String, Optional dmcSlno As String = "") As DataTable
    Dim objAccess As New ipdischargebilldal
    Return objAccess.get_ipadvanceDATA(ipno, dmcSlno)
  End Function
  ''' <summary>
  ''' The Filter text is handed to the DAL exactly as received, with no trimming or reshaping in
  ''' this layer.
  ''' </summary>
  Public Function SearchData(Filter As String) As DataTable
    Dim objAccess As New ipdischargebilldal
    Return objAccess.SearchData(Filter)
  End Function
  ''' <summary>
  ''' Four options have defaults: sHideDisbillHead and SplitBill are "N", bBystander is False, and
  ''' topUp and sPrint are empty. All six values are forwarded positionally, so the DAL parameter
  ''' order must match this one.
  ''' </summary>
  Public Function SearchResult(slno As String, Optional topUp As String = "", Optional sPrint As String = "", Optional sHideDisbillHead As String = "N", Optional bBystander As Boolean = False, Optional ByVal SplitBill As String = "N") As DataTable
    Dim objAccess As New ipdischargebilldal
    Return objAccess.SearchResult(slno, topUp, sPrint, sHideDisbillHead, bBystander, SplitBill)

  End Function
  Public Function GetSearchData(slno As String) As DataTable
    Dim objAccess As New ipdischargebilldal
    Return objAccess.GetSearchData(slno)
  End Function
  ''' <summary>
  ''' get_medret and get_refund below both take (slno, ipno, ptno) in that order and return a
  ''' DataTable, so they can be called the same way.
  ''' </summary>
  Public Function get_medret(slno As String, ipno As String, ptno As String) As DataTable
    Dim objAccess As New ipdischargebilldal
    Return objAccess.get_medret(slno, ipno, ptno)
  End Function
  Public Function get_refund(slno As String, ipno As String, ptno As String) As DataTable
    Dim objAccess As New ipdischargebilldal
    Return objAccess.get_refund(slno, ipno, ptno)
  End Function
  ''' <summary>
  ''' List(Of T) is a reference type, so the DAL receives the caller's own room-rent lists, not
  ''' copies; any changes it makes to their items are visible after the call returns.
  ''' allowMultiCredit defaults to an empty string.
  ''' </summary>
  Public Function save_disbill(objdisbill As Core.DischargebillDto, _RmListBilling As List(Of RoomRentdetlDto), _disRmListBilling As List(Of RoomRentdetlDto), Optional allowMultiCredit As String = "") As String
    Dim objAccess As New ipdischargebilldal
    Return objAccess.Save_Disbill(objdisbill, _RmListBilling, _disRmListBilling, allowMultiCredit)
  End Function
  ''' <summary>
  ''' fromdate is required and passed as a Date value; only rtCode is optional, and it is forwarded
  ''' last.
  ''' </summary>
  Public Function GetPatientRommRentDetails(ByVal rmslno As String, ByVal occcupby As String, ByVal ipno As String, ByVal mhcode As String, ByVal fromdate As Date, Optional ByVal rtCode As String = "") As DataTable
    Dim objAccess As New ipdischargebilldal
    Return objAccess.GetPatientRommRentDetails(rmslno, occcupby, ipno, mhcode, fromdate, rtCode)
  End Function
  Public Function GetRMDiscount(ByVal rmslno As String, ByVal ipno As String) As DataTable
    Dim objAccess As New IpDischargeBillDAL
    Return objAccess.GetRMDiscount(rmslno, ipno)
  End Function
  ''' <summary>
  ''' Returns the amount as a String, not a number, so callers must convert it before doing
  ''' arithmetic; the same applies to the day count from GetPatientRommRentDays.
  ''' </summary>
  Public Function GetPatientRommRentAmount(ByVal rmslno As String, ByVal occcupby As String, ByVal ipno As String, ByVal mhcode As String) As String
    Dim objAccess As New ipdischargebilldal
    Return objAccess.GetPatientRommRentAmount(rmslno, occcupby, ipno, mhcode)
  End Function
  Public Function GetPatientRommRentDays(ByVal rmslno As String, ByVal occcupby As String, ByVal ipno As String, ByVal mhcode As String) As String
    Dim objAccess As New ipdischargebilldal
    Return objAccess.GetPatientRommRentDays(rmslno, occcupby, ipno, mhcode)
  End Function
  ''' <summary>
  ''' Unlike the other surgery readers, this one needs a fromdate; dmcSlno is still optional and
  ''' defaults to an empty string.
  ''' </summary>
  Public Function GetMainSurgeryDetails(ByVal ipno As String, ByVal mhcode As String, ByVal fromdate As Date, Optional ByVal dmcSlno As String = "") As DataTable
    Dim objAccess As New ipdischargebilldal
    Return objAccess.GetMainSurgeryDetails(ipno, mhcode, fromdate, dmcSlno)
  End Function
  ''' <summary>
  ''' GetSurgeryProcedureDetails and GetOtherSurgery share the signature (ipno, mhcode, srslno) and
  ''' forward it unchanged.
  ''' </summary>
  Public Function GetSurgeryProcedureDetails(ByVal ipno As String, ByVal mhcode As String, ByVal srslno As String) As DataTable
    Dim objAccess As New ipdischargebilldal
    Return objAccess.GetSurgeryProcedureDetails(ipno, mhcode, srslno)
  End Function
  Public Function GetOtherSurgery(ByVal ipno As String, ByVal mhcode As String, ByVal srslno As String) As DataTable
    Dim objAccess As New IpDischargeBillDAL
    Return objAccess.GetOtherSurgery(ipno, mhcode, srslno)
  End Function
  Public Function GetPatientInsurance(ByVal ipno As String, ByVal mhcode As String) As DataTable
    Dim objaccess As New ipdischargebilldal
    Return objaccess.GetPatientInsurance(ipno, mhcode)
  End Function
  Public Function GetPatientScheme(ByVal ipno As String, ByVal mhcode As String) As DataTable
    Dim objaccess As New ipdischargebilldal
    Return objaccess.GetPatientScheme(ipno, mhcode)
  End Function
  ''' <summary>
  ''' GetScheme, GetCustomer and GetStaffcreditcustomer take no filters, so any restriction on which
  ''' rows come back lives in the DAL.
  ''' </summary>
  Public Function GetScheme() As DataTable
    Dim objaccess As New ipdischargebilldal
    Return objaccess.GetScheme()
  End Function
  Public Function GetCustomer() As DataTable
    Dim objaccess As New ipdischargebilldal
    Return objaccess.GetCustomer()
  End Function
  Public Function GetStaffcreditcustomer() As DataTable
    Dim objaccess As New ipdischargebilldal
    Return objaccess.GetStaffCreditCustomer()
  End Function
  ''' <summary>
  ''' The detailed-print readers for service, visit and lab take only ipno; the pharmacy one adds an
  ''' optional mhcode.
  ''' </summary>
  Public Function GetServiceDetailedPrint(ByVal ipno As String) As DataTable
    Dim objaccess As New ipdischargebilldal
    Return objaccess.GetServiceDetailedPrint(ipno)
  End Function
  Public Function GetVisitDetailedPrint(ByVal ipno As String) As DataTable
    Dim objaccess As New ipdischargebilldal
    Return objaccess.GetVisitDetailedPrint(ipno)
  End Function
  Public Function GetLabDetailedPrint(ByVal ipno As String) As DataTable
    Dim objaccess As New ipdischargebilldal
    Return objaccess.GetLabDetailedPrint(ipno)
  End Function
  Public Function GetPharmacyDetailedPrint(ByVal ipno As String, Optional ByVal mhcode As String = "") As DataTable
    Dim objaccess As New ipdischargebilldal
    Return objaccess.GetPharmacyDetailedPrint(ipno, mhcode)
  End Function
  Public Function GetPatientRoomRentdetailprint(ByVal ipno As String, ByVal mhcode As String) As DataTable
    Dim objaccess As New ipdischargebilldal
    Return objaccess.GetPatientRoomRentdetailprint(ipno, mhcode)
  End Function
  Public Function GetDmcslno(ByVal dmno As String, ByVal mhcode As String) As String
    Dim objaccess As New IpdischargeBillDal
    Return objaccess.GetDmcslno(dmno, mhcode)
  End Function
  ''' <summary>
  ''' Takes ten arguments; the last four (billno, netamount, cucode, paymenttype) are optional
  ''' Strings that default to empty. netamount travels as text, so any numeric parsing happens in
  ''' the DAL.
  ''' </summary>
  Public Function Bl_BillCancel(ByVal dmc_slno As String, ByVal usercode As String, ByVal remarks As String, daCode As String, ptno As String, ipno As String, Optional ByVal billno As String = "", Optional ByVal netamount As String = "", Optional ByVal cucode As String = "", Optional ByVal paymenttype As String = "") As String
    Dim objaccess As New ipdischargebilldal
    Return objaccess.BL_BillCancel(dmc_slno, usercode, remarks, daCode, ptno, ipno, billno, netamount, cucode, paymenttype)
  End Function
  ''' <summary>
  ''' GetReceiptAmount and CreditGetReceiptAmount take the same (dmcslno, mhcode) pair and both
  ''' return a String.
  ''' </summary>
  Public Function GetReceiptAmount(ByVal dmcslno As String, ByVal mhcode As String) As String
    Dim objAccess As New IpdischargeBillDal
    Return objAccess.GetReceiptAmount(dmcslno, mhcode)
  End Function
  Public Function CreditGetReceiptAmount(ByVal dmcslno As String, ByVal mhcode As String) As String
    Dim objAccess As New IpdischargeBillDal
    Return objAccess.CreditGetReceiptAmount(dmcslno, mhcode)
  End Function
  ''' <summary>
  ''' Returns a String, whereas CheckDuplicateBill and CheckDischargeBilled return an Integer, so
  ''' callers have to compare the results differently.
  ''' </summary>
  Public Function CheckDuplicateIpNo(ByVal pt_no As String, ByVal mhcode As String) As String
    Dim objAccess As New IpdischargeBillDal
    Return objAccess.CheckDuplicateIpNo(pt_no, mhcode)
  End Function
  Public Function CheckWhetherUserWiseCashClose(mhcode As String) As String
    Dim objaccess As New IpDischargeBillDal
    Return objaccess.CheckWhetherUserWiseCashClose(mhcode)

  End Function
  ''' <summary>
  ''' billdate is a Date value and the result is an Integer; both are passed through with no
  ''' conversion here.
  ''' </summary>
  Public Function GetCashCloseDetils(uscode As String, dmcslno As String, billdate As Date) As Integer

    Dim objaccess As New ipdischargebilldal
    Return objaccess.GetCashCloseDetils(uscode, dmcslno, billdate)
  End Function
  Public Function GetIPDayclose(dmcslno As String, cncode As String) As Integer
    Dim objaccess As New ipdischargebilldal
    Return objaccess.GetIPDayclose(dmcslno, cncode)
  End Function
  Public Function CheckDuplicateBill(ByVal ptno As String, ByVal ipno As String) As Integer
    Dim objaccess As New IpdischargeBillDal
    Return objaccess.CheckDuplicateBill(ptno, ipno)
  End Function
  Public Function CheckIPRefundStatus(ByVal dmcslno As String) As Integer
    Dim objaccess As New IpDischargeBillDal
    Return objaccess.CheckIPRefundStatus(dmcslno)
  End Function
  ''' <summary>
  ''' Despite the word Count in its name, the result is a String, so callers must parse it before
  ''' comparing it numerically.
  ''' </summary>
  Public Function GetModuleCount(dmcSlno As String) As String

    Dim objAccess As New IpdischargeBillDal
    Return objAccess.GetModuleCount(dmcSlno)


  End Function
  ''' <summary>
  ''' Checksystem and ChecksystemDetails are keyed only by dmcSlno and return the DAL's DataTable
  ''' unchanged.
  ''' </summary>
  Public Function Checksystem(dmcSlno As String) As DataTable
    Dim objAccess As New IpdischargeBillDal
    Return objAccess.Checksystem(dmcSlno)

  End Function
  Public Function ChecksystemDetails(dmcSlno As String) As DataTable
    Dim objAccess As New IpdischargeBillDal
    Return objAccess.ChecksystemDetails(dmcSlno)
  End Function
  Public Function GetUserById(uscode As String) As String
    Dim objAccess As New IpdischargeBillDal
    Return objAccess.GetUserById(uscode)
  End Function
  ''' <summary>
  ''' The name is kept exactly as spelled, because callers and the DAL both bind to this spelling.
  ''' </summary>
  Public Function CheckCreditnotetatus(dmcSlno As String) As String
    Dim objAccess As New IpDischargeBillDal
    Return objAccess.CheckCreditnotetatus(dmcSlno)
  End Function
  ''' <summary>
  ''' The release-request readers return Strings keyed by dmcslno; what those strings mean is
  ''' defined in the DAL.
  ''' </summary>
  Public Function GetPatientReleaseRequest(dmcslno As String) As String
    Dim objAccess As New IpDischargeBillDal
    Return objAccess.GetPatientReleaseRequest(dmcslno)
  End Function
  Public Function GetPatientReleaseRequestStatus(dmcslno As String) As String
    Dim objAccess As New IpDischargeBillDal
    Return objAccess.GetPatientReleaseRequestStatus(dmcslno)
  End Function
  ''' <summary>
  ''' Groupby defaults to "O" when omitted; any other value the caller passes is forwarded
  ''' unchanged.
  ''' </summary>
  Public Function PharmacyDataForSummaryPrint(dmcslno As String, Optional Groupby As String = "O") As DataTable
    Dim objAccess As New ipdischargebilldal
    Return objAccess.PharmacyDataForSummaryPrint(dmcslno, Groupby)
  End Function
  ''' <summary>
  ''' Has four required and twelve optional arguments, all forwarded positionally. Adding or
  ''' reordering an option therefore means changing this signature and the DAL call together.
  ''' sHideDisbillHead and sTax are "N"/other string flags, while the remaining switches are
  ''' Booleans that default to False.
  ''' </summary>
  Public Function DischargeBillForDetailPrint(dmcSlno As String, ipNo As String, topUp As String, sSplit As String, Optional ByVal batInMedicine As Boolean = False, Optional ByVal bMedicineHead As Boolean = False, Optional bSingleSurgeryHead As Boolean = False, Optional pkCode As String = "", Optional sHideDisbillHead As String = "N", Optional sTax As String = "N", Optional sOrderBy As String = "", Optional sDocnameInVisitOnly As Boolean = False, Optional bBystander As Boolean = False, Optional bShowBillingPackage As Boolean = False, Optional bShowOnlyCreditPay As Boolean = False, Optional bShowBystanderInBed As Boolean = False) As DataTable
    Dim objAccess As New IpdischargeBillDal
    Return objAccess.DischargeBillForDetailPrint(dmcSlno, ipNo, topUp, sSplit, batInMedicine, bMedicineHead, bSingleSurgeryHead, pkCode, sHideDisbillHead, sTax, sOrderBy, sDocnameInVisitOnly, bBystander, bShowBillingPackage, bShowOnlyCreditPay, bShowBystanderInBed)
  End Function
  Public Function MedicineReturnForDetailPrint(dmcSlno As String, ipNo As String) As DataTable
    Dim objAccess As New IpdischargeBillDal
    Return objAccess.MedicineReturnForDetailPrint(dmcSlno, ipNo)
  End Function
  ''' <summary>
  ''' Returns a single Double, unlike its DataTable neighbours, so the value can be added directly
  ''' to print totals.
  ''' </summary>
  Public Function LabRefundForDetailPrint(dmcSlno As String, ipNo As String) As Double
    Dim objAccess As New IpdischargeBillDal
    Return objAccess.LabRefundForDetailPrint(dmcSlno, ipNo)
  End Function
  Public Function SurgeryForDetailPrint(dmcSlno As String, ipNo As String, topUp As String) As DataTable
    Dim objAccess As New IpdischargeBillDal
    Return objAccess.SurgeryForDetailPrint(dmcSlno, ipNo, topUp)
  End Function
  ''' <summary>
  ''' GetProcedureInsurance returns a Boolean, while GetProcedureScheme returns a String. Both share
  ''' the first five arguments (ipno, ptno, mhcode, sccode, insslno) and differ only in their
  ''' optional trailing arguments.
  ''' </summary>
  Public Function GetProcedureInsurance(ByVal ipno As String, ByVal ptno As String, ByVal mhcode As String, ByVal sccode As String, ByVal insslno As String, Optional rccode As String = "", Optional frm As String = "", Optional rtCode As String = "") As Boolean
    Dim objAccess As New IpdischargeBillDal
    Return objAccess.GetProcedureInsurance(ipno, ptno, mhcode, sccode, insslno, rccode, frm, rtCode)
  End Function
  Public Function GetProcedureScheme(ByVal ipno As String, ByVal ptno As String, ByVal mhcode As String, ByVal sccode As String, ByVal insslno As String, Optional sFrom As String = "") As String
    Dim objAccess As New IpdischargeBillDal
    Return objAccess.GetProcedureScheme(ipno, ptno, mhcode, sccode, insslno, sFrom)
  End Function
  ''' <summary>
  ''' All filters after rmslno are optional and default to empty, and they are forwarded in the
  ''' order ipno, rtCode, occupBy, pcCode.
  ''' </summary>
  Public Function GetCategoryWiseDetl(rmslno As String, Optional ipno As String = "", Optional rtCode As String = "", Optional occupBy As String = "", Optional ByVal pcCode As String = "") As DataTable
    Dim objAccess As New IpdischargeBillDal
    Return objAccess.GetCategoryWiseDetl(rmslno, ipno, rtCode, occupBy, pcCode)
  End Function
  Public Function GetCategoryByCode(Optional ByVal pccode As String = "") As DataTable
    Dim objAccess As New IpdischargeBillDal
    Return objAccess.GetCategoryByCode(pccode)
  End Function
  ''' <summary>
  ''' sFrom defaults to "R" when omitted; the list is passed by reference value, so the DAL works on
  ''' the caller's items.
  ''' </summary>
  Public Function UpdateRoomRentDetl(_ListBilling As List(Of RoomRentdetlDto), Optional sFrom As String = "R") As Boolean
    Dim objAccess As New IpdischargeBillDal
    Return objAccess.UpdateRoomRentDetl(_ListBilling, sFrom)
  End Function
  Public Function GetLabBillRefundDetailBuBillNo(Optional bmcslno As String = "") As DataTable
    Dim objAccess As New IpdischargeBillDal
    Return objAccess.GetLabBillRefundDetailBuBillNo(bmcslno)
  End Function
  ''' <summary>
  ''' The flag comes back as a String, and bdcode is optional with an empty default.
  ''' </summary>
  Public Function GetIsHalfDayFromBed(Optional bdcode As String = "") As String
    Dim objAccess As New IpdischargeBillDal
    Return objAccess.GetIsHalfDayFromBed(bdcode)
  End Function
  ''' <summary>
  ''' The filter order here (ipno, pcCode, rtCode) differs from GetCategoryWiseDetl's (ipno, rtCode,
  ''' occupBy, pcCode), so positional calls must not be copied between the two.
  ''' </summary>
  Public Function GetRentDettlByPcCpde(rmslno As String, Optional ipno As String = "", Optional pcCode As String = "", Optional rtCode As String = "") As DataTable
    Dim objAccess As New ipdischargebilldal
    Return objAccess.GetRentDettlByPcCpde(rmslno, ipno, pcCode, rtCode)
  End Function
  Public Function GetRoomCategoryList(ipNo As String) As DataTable
    Dim objAccess As New ipdischargebilldal
    Return objAccess.GetRoomCategoryList(ipNo)
  End Function

  Public Function GetIpNoFromDischargebill(dmcSlno As String) As String
    Dim objaccess As New IpdischargeBillDal
    Return objaccess.GetIpNoFromDischargebill(dmcSlno)
  End Function
  ''' <summary>
  ''' GetRoomRentDetailsOnEdit and GetRmRentDetailsOnEdit differ only in name; both forward dmcSlno
  ''' alone.
  ''' </summary>
  Public Function GetRoomRentDetailsOnEdit(dmcSlno As String) As DataTable
    Dim objAccess As New ipdischargebilldal
    Return objAccess.GetRoomRentDetailsOnEdit(dmcSlno)
  End Function
  Public Function GetRmRentDetailsOnEdit(dmcSlno As String) As DataTable
    Dim objAccess As New IpDischargeBillDal
    Return objAccess.GetRmRentDetailsOnEdit(dmcSlno)
  End Function
  ''' <summary>
  ''' Takes the same bill object and two room-rent lists as save_disbill, plus reason and daCode.
  ''' unSettled is optional and defaults to an empty string.
  ''' </summary>
  Public Function UpdateDischargeBill(objdisbill As Core.DischargebillDto, _RmListBilling As List(Of RoomRentdetlDto), _disRmListBilling As List(Of RoomRentdetlDto), ByVal reason As String, daCode As String, Optional unSettled As String = "") As String
    Dim objAccess As New ipdischargebilldal
    Return objAccess.UpdateDischargeBill(objdisbill, _RmListBilling, _disRmListBilling, reason, daCode, unSettled)
  End Function
  Public Function CheckPostingOfIP(ByVal dmcslno As String) As String
    Dim objaccess As New IpDischargeBillDal
    Return objaccess.CheckPostingOfIP(dmcslno)
  End Function
  ''' <summary>
  ''' Both keys are required Strings and are forwarded in the order (insSlno, mhcode).
  ''' </summary>
  Public Function GetTopupDetails(insSlno As String, mhcode As String) As DataTable
    Dim objAccess As New ipdischargebilldal
    Return objAccess.GetTopupDetails(insSlno, mhcode)
  End Function
  Public Function GetMasterDetailDifference(dmcSlno As String, ipNo As String, topInsSlno As String) As DataTable
    Dim objAccess As New ipdischargebilldal
    Return objAccess.GetMasterDetailDifference(dmcSlno, ipNo, topInsSlno)
  End Function
  ''' <summary>
  ''' This class keeps no record of what it inserts. Nothing here links an InsertBlockDischargeBill
  ''' call to a later SelectBlockListForEditing or ReleaseLock call, so callers must pass the
  ''' matching Blockitem and mode themselves.
  ''' </summary>
  Public Function InsertBlockDischargeBill(Blockitem As DischargebillDto, Optional mode As String = "") As Boolean
    Dim objAccess As New ipdischargebilldal
    Return objAccess.InsertBlockDischargeBill(Blockitem, mode)
  End Function
  Public Function SelectBlockListForEditing(trcpkslno As String, Optional ByVal mode As String = "") As DataTable
    Dim objAccess As New ipdischargebilldal
    Return objAccess.SelectBlockListForEditing(trcpkslno, mode)

  End Function
  ''' <summary>
  ''' sMode is required here, whereas the mode argument of the insert and select calls is optional.
  ''' </summary>
  Public Function ReleaseLock(Blockitem As DischargebillDto, sMode As String) As Boolean
    Dim objAccess As New ipdischargebilldal
    Return objAccess.ReleaseLock(Blockitem, sMode)
  End Function
  ''' <summary>
  ''' Takes no arguments, so whatever scopes the session rows is decided inside the DAL.
  ''' </summary>
  Public Function GetSessionDetails() As DataTable
    Dim objAccess As New ipdischargebilldal
    Return objAccess.GetSessionDetails()
  End Function
  Public Function GetSubmissionStatus(dmcSlno As String) As String

    Dim objAccess As New ipdischargebilldal
    Return objAccess.GetSubmissionStatus(dmcSlno)
  End Function
  ''' <summary>
  ''' Uses the same five required arguments as GetProcedureInsurance but none of its optional ones,
  ''' and returns the DAL's Boolean.
  ''' </summary>
  Public Function ReloadProcedureInsurance(ByVal ipno As String, ByVal ptno As String, ByVal mhcode As String, ByVal sccode As String, ByVal insslno As String) As Boolean
    Dim objAccess As New IpdischargeBillDal
    Return objAccess.ReloadProcedureInsurance(ipno, ptno, mhcode, sccode, insslno)
  End Function
  Public Function GetRecalcFlagForInsurance(insSlno As String) As String
    Dim objAccess As New IpdischargeBillDal
    Return objAccess.GetRecalcFlagForInsurance(insSlno)
  End Function
  ''' <summary>
  ''' Both codes are required; the status comes back as a String.
  ''' </summary>
  Public Function GetExcludedCategoryStatus(insSlno As String, pcCode As String) As String
    Dim objAccess As New ipdischargebilldal
    Return objAccess.GetExcludedCategoryStatus(insSlno, pcCode)
  End Function
  ''' <summary>
  ''' Returns a String, while GetBillAllocatonDetails right below it returns a DataTable and also
  ''' needs ipNo.
  ''' </summary>
  Public Function GetAllocationDetails(dmcSlno As String) As String
    Dim objAccess As New ipdischargebilldal
    Return objAccess.GetAllocationDetails(dmcSlno)
  End Function
  Public Function GetBillAllocatonDetails(dmcSlno As String, ipNo As String) As DataTable
    Dim objAccess As New ipdischargebilldal
    Return objAccess.GetBillAllocatonDetails(dmcSlno, ipNo)
  End Function
  Public Function GetRoomtypeWiseTaxDetails(rtCode As String, pcCode As String) As DataTable
    Dim objAccess As New IpdischargeBillDal
    Return objAccess.GetRoomtypeWiseTaxDetails(rtCode, pcCode)
  End Function
  ''' <summary>
  ''' sFrom is optional and defaults to an empty string.
  ''' </summary>
  Public Function GetReceiptdetails(dmcSlno As String, Optional ByVal sFrom As String = "") As DataTable
    Dim objaccess As New ipdischargebilldal
    Return objaccess.GetReceiptdetails(dmcSlno, sFrom)
  End Function
  ''' <summary>
  ''' All four codes are required and are forwarded in the order rtCode, rcCode, scCode, pcCode.
  ''' </summary>
  Public Function GetRoomtypeWiseDetails(rtCode As String, rcCode As String, scCode As String, pcCode As String) As DataTable
    Dim objAccess As New IpdischargeBillDal
    Return objAccess.GetRoomtypeWiseDetails(rtCode, rcCode, scCode, pcCode)
  End Function
  ''' <summary>
  ''' ApprDate has no ByVal keyword, but Visual Basic passes by value by default, so it behaves like
  ''' the other parameters. The nine arguments are forwarded in declaration order.
  ''' </summary>
  Public Function ChangeIPCustomer(ByVal IPno As String, ByVal PtNo As String, ByVal CuCode As String, ByVal BillType As String, ByVal ApprCode As String, ApprDate As Date, ByVal Sccode As String, ByVal PrevSccode As String, insslno As String) As String
    Dim objaccess As New IpdischargeBillDal
    Return objaccess.ChangeIPCustomer(IPno, PtNo, CuCode, BillType, ApprCode, ApprDate, Sccode, PrevSccode, insslno)
  End Function
  ''' <summary>
  ''' Has the same (ptno, ipno) order and Integer result as CheckDuplicateBill, but calls a
  ''' different DAL method.
  ''' </summary>
  Public Function CheckDischargeBilled(ByVal ptno As String, ByVal ipno As String) As Integer
    Dim objaccess As New ipdischargebilldal
    Return objaccess.CheckDischargeBilled(ptno, ipno)
  End Function
  ''' <summary>
  ''' iPcount defaults to 1 when omitted. For example, UpdateBillForPrint(x, "Y") forwards iPcount =
  ''' 1.
  ''' </summary>
  Public Function UpdateBillForPrint(dmcSlno As String, sPrint As String, Optional iPcount As Integer = 1) As Boolean
    Dim objAccess As New IpDischargeBillDal
    Return objAccess.UpdateBillForPrint(dmcSlno, sPrint, iPcount)
  End Function
  Public Function CheckBackdaysEditing(dmcSlno As String) As String
    Dim objAccess As New IpdischargeBillDal
    Return objAccess.CheckBackdaysEditing(dmcSlno)
  End Function
  Public Function LabGrossRefundForDetailPrint(dmcSlno As String, ipNo As String) As DataTable
    Dim objAccess As New IpdischargeBillDal
    Return objAccess.LabGrossRefundForDetailPrint(dmcSlno, ipNo)
  End Function
  ''' <summary>
  ''' sFilter is forwarded verbatim, as in SearchData.
  ''' </summary>
  Public Function RelieveRequestList(sFilter As String) As DataTable
    Dim objaccess As New IpDischargeBillDal
    Return objaccess.RelieveRequestList(sFilter)
  End Function
  ''' <summary>
  ''' The DAL receives the caller's own list instance, not a copy.
  ''' </summary>
  Public Function SendRelieveRequest(ByVal _RelreqList As List(Of RelieveRequestDto)) As Boolean
    Dim objaccess As New ipdischargebilldal
    Return objaccess.SendRelieveRequest(_RelreqList)
  End Function
  Public Function AllocationCustomer(ByVal dmcSlno As String, ipNo As String) As DataTable
    Dim objaccess As New ipdischargebilldal
    Return objaccess.AllocationCustomer(dmcSlno, ipNo)
  End Function
  ''' <summary>
  ''' GetDiscountCategory is keyed by scheme code, while GetReceiptDiscountCategory just below is
  ''' keyed by dmcSlno.
  ''' </summary>
  Public Function GetDiscountCategory(ByVal ScCode As String) As DataTable
    Dim objaccess As New IpDischargeBillDal
    Return objaccess.GetDiscountCategory(ScCode)
  End Function
  Public Function GetReceiptDiscountCategory(ByVal dmcSlno As String) As DataTable
    Dim objaccess As New ipdischargebilldal
    Return objaccess.GetReceiptDiscountCategory(dmcSlno)
  End Function
  ''' <summary>
  ''' The dates default to Nothing, which for a Date means its default value (DateTime.MinValue).
  ''' Date is a value type, so the DAL always receives an actual date and cannot tell an omitted
  ''' argument from one explicitly set to that value.
  ''' </summary>
  Public Function GetPackageBillingDetails(ByVal ipNo As String, sMode As String, Optional ByVal dFdte As Date = Nothing, Optional ByVal dTdte As Date = Nothing) As DataTable
    Dim objAccess As New IpdischargeBillDal
    Return objAccess.GetPackageBillingDetails(ipNo, sMode, dFdte, dTdte)
  End Function
  ''' <summary>
  ''' _ListPackage is ByRef, so whatever the parameter holds when the call returns is also what the
  ''' caller's variable holds afterwards.
  ''' </summary>
  Public Function SavePatientPackageDetails(ByRef _ListPackage As List(Of PatientPackageDto), Optional ByVal ipNo As String = "") As String
    Dim objAccess As New IpdischargeBillDal
    Return objAccess.SavePatientPackageDetails(_ListPackage, ipNo)
  End Function
  ''' <summary>
  ''' The two amounts are Doubles and are forwarded in the order pknAppamount, then pkgAmount, with
  ''' ipNo between them, so positional callers must keep that order.
  ''' </summary>
  Public Function SavePatientPackageBillDetails(ByRef _ListPackage As List(Of PatientPackageBillDto), sRemarks As String, selpkCode As String, pknAppamount As Double, ipNo As String, pkgAmount As Double) As String
    Dim objAccess As New IpdischargeBillDal
    Return objAccess.SavePatientPackageBillDetails(_ListPackage, sRemarks, selpkCode, pknAppamount, ipNo, pkgAmount)
  End Function
  ''' <summary>
  ''' sFrom is both Optional and ByRef. When the caller omits it, Visual Basic passes a temporary
  ''' copy of the empty default, so any value written back is discarded.
  ''' </summary>
  Public Function GetPatientPackageDetails(ByVal ipNo As String, Optional ByRef sFrom As String = "", Optional ByVal pkCode As String = "", Optional ByVal sMode As String = "") As DataTable
    Dim objAccess As New IpdischargeBillDal
    Return objAccess.GetPatientPackageDetails(ipNo, sFrom, pkCode, sMode)
  End Function
  ''' <summary>
  ''' pkCode is optional with an empty default; GetPackageMasterDetails below requires pkCode, ipNo
  ''' and sMode.
  ''' </summary>
  Public Function GetPackageBillingAmountDetails(ByVal ipNo As String, Optional ByVal pkCode As String = "") As DataTable
    Dim objAccess As New IpdischargeBillDal
    Return objAccess.GetPackageBillingAmountDetails(ipNo, pkCode)
  End Function
  Public Function GetPackageMasterDetails(ByVal pkCode As String, ByVal ipNo As String, sMode As String) As DataTable
    Dim objAccess As New IpdischargeBillDal
    Return objAccess.GetPackageMasterDetails(pkCode, ipNo, sMode)
  End Function

  Public Function GetPackageDataDetails(ByVal pkCode As String) As DataTable
    Dim objAccess As New IpdischargeBillDal
    Return objAccess.GetPackageDataDetails(pkCode)
  End Function
  ''' <summary>
  ''' The call passes ipno while the parameter is named ipNo; because Visual Basic names are
  ''' case-insensitive, both refer to the same argument.
  ''' </summary>
  Public Function GetOverlappedPackages(ByVal ipNo As String, ByVal stDate As Date, ByVal endDate As Date) As String
    Dim objAccess As New IpdischargeBillDal
    Return objAccess.GetOverlappedPackages(ipno, stDate, endDate)
  End Function
  ''' <summary>
  ''' Takes a single Double amount and returns whatever DataTable the DAL produces for it.
  ''' </summary>
  Public Function GetSlabDetails(ByVal dAmount As Double) As DataTable
    Dim objAccess As New IpdischargeBillDal
    Return objAccess.GetSlabDetails(dAmount)
  End Function
  ''' <summary>
  ''' The Boolean result is the DAL's own and is returned unchanged.
  ''' </summary>
  Public Function SaveCoveredAllProcedures(ByVal sIpno As String) As Boolean
    Dim objaccess As New IpdischargeBillDal
    Return objaccess.SaveCoveredAllProcedures(sIpno)
  End Function
  ''' <summary>
  ''' Follows the same optional-dmcSlno pattern as the other GET_ data readers.
  ''' </summary>
  Public Function GET_PASTRYDATA(ipno As String, Optional dmcSlno As String = "") As DataTable
    Dim objAccess As New ipdischargebilldal
    Return objAccess.GET_PastryData(ipno, dmcSlno)
  End Function
  Public Function GetSplitBillDetails(dmcSlno As String) As DataTable
    Dim objaccess As New IpdischargeBillDal
    Return objaccess.GetSplitBillDetails(dmcSlno)
  End Function
  ''' <summary>
  ''' Takes a patient code and mhcode, while GET_IPNO takes only ptno; both return a String.
  ''' </summary>
  Public Function FindInPatientNo(PatientCode As String, MhCode As String) As String
    Dim objaccess As New IpdischargeBillDal
    Return objaccess.FindInPatientNo(PatientCode, MhCode)
  End Function
  ''' <summary>
  ''' nDiscPer defaults to 100.0 when omitted. Passing an Integer such as 50 widens it to 50.0
  ''' before it is forwarded.
  ''' </summary>
  Public Function ApplyFullDiscount(ByVal sTrans As String, ByVal sIpno As String, ptno As String, ByVal mhcode As String, ByVal insslno As String, Optional ByVal nDiscPer As Double = 100.0) As Boolean
    Dim objaccess As New IpdischargeBillDal
    Return objaccess.ApplyFullDiscount(sTrans, sIpno, ptno, mhcode, insslno, nDiscPer)
  End Function
  ''' <summary>
  ''' All four keys are required and are forwarded in the order pkCode, ipNo, sMode, pd_code.
  ''' </summary>
  Public Function GetPackageBillDetails(ByVal pkCode As String, ByVal ipNo As String, sMode As String, pd_code As String) As DataTable
    Dim objAccess As New IpdischargeBillDal
    Return objAccess.GetPackageBillDetails(pkCode, ipNo, sMode, pd_code)
  End Function
End Class
