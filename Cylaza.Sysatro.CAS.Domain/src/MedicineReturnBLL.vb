' Passes medicine-return requests to the data layer. Each public function creates its own
' MedicineReturnDAL, forwards its arguments unchanged and returns that call's result, so no
' instance state is kept between calls. The only logic of its own is a payment check in
' SaveMedReturnDetails, which runs before the save is handed on and can stop it with an exception.
' Many functions share the key arguments bmcslno, mhcode and oucode, which reach the data layer
' under the same names.
Imports System
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Public Class MedicineReturnBLL

    Public Function GetPharmacyDate(ByVal phcode As String) As String
        Dim _PharmacyDAL As New MedicineReturnDAL
        Return _PharmacyDAL.GetPharmacyDate(phcode)
    End Function
    Public Function GetOpParam() As String
        Dim _PharmacyDAL As New MedicineReturnDAL
        Return _PharmacyDAL.GetOpParam()
    End Function
    Public Function GetMedicineReturnMarkCheck(ByVal HoCode As String) As String
        Dim _PharmacyDAL As New MedicineReturnDAL
        Return _PharmacyDAL.GetMedicineReturnMarkCheck(HoCode)
    End Function
    Public Function GetPharmacyDetails(ByVal oucode As String) As DataTable
        Dim _PharmacyDAL As New MedicineReturnDAL
        Return _PharmacyDAL.GetPharmacyDetails(oucode)
    End Function

    Public Function GetPhaparamDetails(ByVal oucode As String, ByVal mhcode As String) As DataTable
        Dim _PharmacyDAL As New MedicineReturnDAL
        Return _PharmacyDAL.GetPhaparamDetails(oucode, mhcode)
    End Function

    ''' <summary>
    ''' All four arguments are String and are passed in this order, so swapping the patient and bill
    ''' number values would not be caught here.
    ''' </summary>
    Public Function GeneratePharmacyReturnBillNo(ByVal v_rpccacr As String, ByVal v_patient As String, ByVal oucode As String, ByVal v_billno As String) As String
        Dim _PharmacyDAL As New MedicineReturnDAL
        Return _PharmacyDAL.GeneratePharmacyReturnBillNo(v_rpccacr, v_patient, oucode, v_billno)
    End Function

    ''' <summary>
    ''' sFilterConditions goes to the data layer as given, with no checking or escaping in this
    ''' layer.
    ''' </summary>
    Public Function GetDatatableForCustomer(Optional ByVal sFilterConditions As String = "") As DataTable
        Dim _PharmacyReturnDAL As New MedicineReturnDAL
        Return _PharmacyReturnDAL.GetDatatableForCustomer(sFilterConditions)

    End Function
    ''' <summary>
    ''' Both arguments are optional, so a caller can pass a number, a name or both. How they combine
    ''' is decided by the DAL.
    ''' </summary>
    Public Function GetPtName(Optional ByVal ptno As String = "", Optional ByVal ptname As String = "") As DataTable
        Dim _PharmacyDal As New MedicineReturnDAL
        Return _PharmacyDal.GetPtName(ptno, ptname)
    End Function


    ''' <summary>
    ''' This search overload takes patient, bill number, a date range and hospital and outlet codes.
    ''' billedFromOtherOutlet is optional and is forwarded as the eighth argument.
    ''' </summary>
    Public Function GetPatientPharmacyBillDetails(ByVal pt_no As String, ByVal pt_name As String, ByVal billno As String, ByVal p_fromdate As DateTime, ByVal p_todate As DateTime, ByVal p_mhcode As String, ByVal p_oucode As String, Optional billedFromOtherOutlet As String = "") As DataTable
        Dim _MedicineReturnDal As New MedicineReturnDAL
        Return _MedicineReturnDal.GetPatientPharmacyBillDetails(pt_no, pt_name, billno, p_fromdate, p_todate, p_mhcode, p_oucode, billedFromOtherOutlet)
    End Function
    ''' <summary>
    ''' Overload resolution picks this version when only one string is passed, and it returns
    ''' details for a single bill by its bmcslno.
    ''' </summary>
    Public Function GetPatientPharmacyBillDetails(ByVal bmcslno As String) As DataTable
        Dim _MedicineReturnDal As New MedicineReturnDAL
        Return _MedicineReturnDal.GetPatientPharmacyBillDetails(bmcslno)
    End Function
    Public Function GetIPPatientDetails(ByVal ipno As String, ByVal oucode As String) As DataTable
        Dim _MedicineReturnDal As New MedicineReturnDAL
        Return _MedicineReturnDal.GetIPPatientDetails(ipno, oucode)
    End Function


    Public Function findIpno(ByVal ptno As String) As String
        Dim _MedicineReturnDal As New MedicineReturnDAL
        Return _MedicineReturnDal.findIpno(ptno)
    End Function
    ''' <summary>
    ''' The DAL's string result is returned as is and is not turned into a Boolean here, so callers
    ''' compare the string themselves. The same holds for CheckDeathOfPatient below.
    ''' </summary>
    Public Function CheckValidOpNumber(ByVal Pt_No As String) As String
        Dim _MedicineReturnDAL As New MedicineReturnDAL
        Return _MedicineReturnDAL.CheckValidOpNumber(Pt_No)
    End Function
    Public Function CheckDeathOfPatient(ByVal Pt_No As String) As String
        Dim _MedicineReturnDAL As New MedicineReturnDAL
        Return _MedicineReturnDAL.CheckDeathOfPatient(Pt_No)
    End Function

    Public Function MedReturnStatusAfterDischarge(ByVal mhcode As String) As String
        Dim _MedicineReturnDAL As New MedicineReturnDAL
        Return _MedicineReturnDAL.MedReturnStatusAfterDischarge(mhcode)
    End Function
  
    ''' <summary>
    ''' Bill-generated status can be checked in two ways: here by doctor code and visit serial, and
    ''' in GetBillGeneratedStatusByDate by bill date and patient number. Both are scoped by mhcode.
    ''' </summary>
    Public Function GetBillGeneratedStatus(ByVal docode As String, ByVal visitslno As String, ByVal mhcode As String) As String
        Dim _MedicineReturnDal As New MedicineReturnDAL
        Return _MedicineReturnDal.GetBillGeneratedStatus(docode, visitslno, mhcode)
    End Function

    Public Function GetBillGeneratedStatusByDate(ByVal billdate As Date, ByVal ptno As String, ByVal mhcode As String) As String
        Dim _MedicineReturnDal As New MedicineReturnDAL
        Return _MedicineReturnDal.GetBillGeneratedStatusByDate(billdate, ptno, mhcode)
    End Function

    ''' <summary>
    ''' Five keys are forwarded together to identify one billed item line: bill, document type,
    ''' item, item serial and document number.
    ''' </summary>
    Public Function GetLooseQuantity(ByVal bmcslno As String, ByVal doctype As String, ByVal itcode As String, ByVal itcslno As String, ByVal docno As String) As DataTable
        Dim _MedicineReturnDal As New MedicineReturnDAL
        Return _MedicineReturnDal.GetLooseQuantity(bmcslno, doctype, itcode, itcslno, docno)
    End Function

    ''' <summary>
    ''' Validates the collected amounts and then saves the return header, the billing list and the
    ''' detail list in one DAL call. reqNum and sInsSlno are optional and forwarded. The returned
    ''' string comes straight from the DAL.
    ''' </summary>
    Public Function SaveMedReturnDetails(ByVal _medicineReturnDto As MedReturnMastDto, ByVal _ListBilling As List(Of MedReturnMastDto), ByVal _ListDetlBilling As List(Of MedicineReturnDetlDto), Optional ByVal reqNum As String = "", Optional ByVal sInsSlno As String = "") As String
        ' The check runs only when cash, cheque and card add up to more than zero, so a return
        ' with nothing collected skips it. Otherwise the sum is compared with finalrtptpayable
        ' read through Val, where a value that does not parse counts as 0. A gap of one or more
        ' throws: 100 collected against 99.5 differs by 0.5 and passes, while against 98 it
        ' differs by 2 and fails.
        If (_medicineReturnDto.bmc_cash + _medicineReturnDto.bmc_cheque + _medicineReturnDto.bmc_card > 0) AndAlso (Math.Abs(CDbl(_medicineReturnDto.bmc_cash + _medicineReturnDto.bmc_cheque + _medicineReturnDto.bmc_card) - Val(_medicineReturnDto.finalrtptpayable)) >= 1) Then
            Throw New Exception("Mismatch in collected amount and patient payable amount")
        End If
        ' The exception is raised before the DAL is created, so a mismatched payment never reaches
        ' the save.
        Dim _MedicineReturnDAL As New MedicineReturnDAL
        Return _MedicineReturnDAL.SaveMedReturnDetails(_medicineReturnDto, _ListBilling, _ListDetlBilling, reqNum, sInsSlno)

    End Function

    ''' <summary>
    ''' The Boolean result comes from the DAL unchanged.
    ''' </summary>
    Public Function CalculateBalanceAmount(ByVal _BmcSlno As String, ByVal _MhCode As String) As Boolean
        Dim _MedicineReturnDAL As New MedicineReturnDAL
        Return _MedicineReturnDAL.CalculateBalanceAmount(_BmcSlno, _MhCode)
    End Function


    Public Function GetPatientPharmacyBill(ByVal bmcslno As String, ByVal p_mhcode As String, ByVal p_oucode As String) As DataTable
        Dim _MedicineReturnDal As New MedicineReturnDAL
        Return _MedicineReturnDal.GetPatientPharmacyBill(bmcslno, p_mhcode, p_oucode)
    End Function

    Public Function GetMedicineReturnDetails(ByVal oucode As String, ByVal centercode As String) As DataTable
        Dim _MedicineReturnDal As New MedicineReturnDAL
        Return _MedicineReturnDal.GetMedicineReturnDetails(oucode, centercode)
    End Function
    ''' <summary>
    ''' Filter is passed through as given, with no checks in this layer.
    ''' </summary>
    Public Function SearchLabRefund(ByVal Filter As String) As DataTable
        Dim _MedicineReturnDal As New MedicineReturnDAL
        Return _MedicineReturnDal.SearchLabRefund(Filter)
    End Function

    Public Function GetSearchMedicineReturnDetails(ByVal mrcslno As String) As DataTable
        Dim _MedicineReturnDal As New MedicineReturnDAL
        Return _MedicineReturnDal.GetSearchMedicineReturnDetails(mrcslno)
    End Function

    Public Function GetBillNoFromMedicineReturn(ByVal returnno As String) As DataTable
        Dim _MedicineReturnDAL As New MedicineReturnDAL
        Return _MedicineReturnDAL.GetBillNoFromMedicineReturn(returnno)
    End Function
    Public Function GetBillCancelStatus(ByVal bmcslno As String) As String
        Dim _MedicineReturnDAL As New MedicineReturnDAL
        Return _MedicineReturnDAL.GetBillCancelStatus(bmcslno)
    End Function


    ''' <summary>
    ''' The deletion takes the return detail and its billing list. reason and sInsSlno are optional
    ''' and forwarded with them.
    ''' </summary>
    Public Function DeleteMedicineReturn(ByVal _medretnDto As MedicineReturnDetlDto, ByVal _ListmedretnBilling As List(Of MedicineReturnDetlDto), Optional reason As String = "", Optional sInsSlno As String = "") As Boolean
        Dim _medreturnDal As New MedicineReturnDAL
        Return _medreturnDal.DeleteMedicineReturn(_medretnDto, _ListmedretnBilling, reason, sInsSlno)
    End Function

    ''' <summary>
    ''' sLowerCase is only forwarded and is not interpreted in this layer. The same holds in
    ''' GetMedicineReturnBalanceDetails.
    ''' </summary>
    Public Function GetMedicineReturnDetailsForPrint(ByVal mrcslno As String, Optional ByVal sLowerCase As String = "") As DataTable
        Dim _medreturnDal As New MedicineReturnDAL
        Return _medreturnDal.GetMedicineReturnDetailsForPrint(mrcslno, sLowerCase)
    End Function

    Public Function GetPatientType(ByVal ptno As String, ByVal mhcode As String) As String
        Dim _medreturnDal As New MedicineReturnDAL
        Return _medreturnDal.GetPatientType(ptno, mhcode)
    End Function

    ''' <summary>
    ''' hidBillFromOtherOutlet is optional and reaches the DAL as the fourth argument.
    ''' </summary>
    Public Function GetPendingMedicineReturnDetails(ByVal mrqslno As String, ByVal p_mhcode As String, ByVal p_oucode As String, Optional hidBillFromOtherOutlet As String = "") As DataTable
        Dim _medreturnDal As New MedicineReturnDAL
        Return _medreturnDal.GetPendingMedicineReturnDetails(mrqslno, p_mhcode, p_oucode, hidBillFromOtherOutlet)
    End Function

    ''' <summary>
    ''' Split-bill tax is fetched for one item of a return, while GetMedicineReturnSplitBill below
    ''' takes only the return serial.
    ''' </summary>
    Public Function GetMedicineReturnSplitBillTax(ByVal MrSlno As String, ByVal itCode As String) As DataTable
        Dim _medreturnDal As New MedicineReturnDAL
        Return _medreturnDal.GetMedicineReturnSplitBillTax(MrSlno, itCode)
    End Function
    Public Function GetMedicineReturnSplitBill(ByVal MrSlno As String) As DataTable
        Dim _medreturnDal As New MedicineReturnDAL
        Return _medreturnDal.GetMedicineReturnSplitBill(MrSlno)
    End Function

    Public Function GetCashCollectedStatusForRefund(ByVal bmcslno As String, ByVal mhcode As String, ByVal oucode As String) As DataTable
        Dim _medreturnDal As New MedicineReturnDAL
        Return _medreturnDal.GetCashCollectedStatusForRefund(bmcslno, mhcode, oucode)
    End Function

    ''' <summary>
    ''' This works with UpdateBillForPrint. No increment happens in this class, so whatever count
    ''' the caller passes there is what gets stored.
    ''' </summary>
    Public Function GetPrintCount(ByVal bmcslno As String) As Integer
        Dim _MedicineReturnDal As New MedicineReturnDAL
        Return _MedicineReturnDal.GetPrintCount(bmcslno)
    End Function

    ''' <summary>
    ''' printcount is forwarded exactly as supplied, and the Boolean result comes from the DAL.
    ''' </summary>
    Public Function UpdateBillForPrint(ByVal bmcslno As String, ByVal printcount As Integer) As Boolean
        Dim _MedicineReturnDal As New MedicineReturnDAL
        Return _MedicineReturnDal.UpdateBillForPrint(bmcslno, printcount)
    End Function

    Public Function GetMultiHospitalDetails(ByVal mhcode As String) As DataTable
        Dim _MedicineReturnDal As New MedicineReturnDAL
        Return _MedicineReturnDal.GetMultiHospitalDetails(mhcode)

    End Function

    ''' <summary>
    ''' All six filters are optional, so any subset can be given. They are forwarded in the declared
    ''' order.
    ''' </summary>
    Public Function GetGSTDetails(Optional ByVal bmcslno As String = "", Optional ByVal itCode As String = "", Optional ByVal docNo As String = "", Optional ByVal doctype As String = "", Optional ByVal itcslno As String = "", Optional ByVal batchNo As String = "") As DataTable
        Dim _InvoiceDAL As New MedicineReturnDAL
        Return _InvoiceDAL.GetGSTDetails(bmcslno, itCode, docNo, doctype, itcslno, batchNo)
    End Function

    ''' <summary>
    ''' sBmcSlno is required, while mrcslno and sLowerCase are optional and forwarded after it.
    ''' </summary>
    Public Function GetMedicineReturnBalanceDetails(ByVal sBmcSlno As String, Optional ByVal mrcslno As String = "", Optional ByVal sLowerCase As String = "") As DataTable
        Dim _InvoiceDAL As New MedicineReturnDAL
        Return _InvoiceDAL.GetMedicineReturnBalanceDetails(sBmcSlno, mrcslno, sLowerCase)
    End Function

End Class
