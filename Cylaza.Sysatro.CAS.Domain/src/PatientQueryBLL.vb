' Patient queries for visits, admissions, bills of several kinds, lab results, bed transfers,
' deposits, doctors, advances, IP credit and settlements. Each query is forwarded to a fresh
' PatientQueryDAL and returned as the DAL produced it. Most are keyed by patient number, a from/to
' DateTime range and p_mhcode, while some inpatient queries take an IP number alone. No method
' adds logic of its own, so all filtering and date handling happen in the DAL.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer
Public Class PatientQueryBLL
    Public Function GetVisitDetails(ByVal pt_no As String, ByVal p_fromdate As DateTime, ByVal p_todate As DateTime, ByVal p_mhcode As String) As DataTable
        Dim _PQueryDAL As New PatientQueryDAL
        Return _PQueryDAL.GetVisitDetails(pt_no, p_fromdate, p_todate, p_mhcode)
    End Function
    ''' <summary>
    ''' The three Optional parameters let callers pass only pt_no. An omitted DateTime arrives as
    ''' Nothing, which in VB is DateTime.MinValue, and an omitted p_mhcode arrives as an empty
    ''' string.
    ''' </summary>
    Public Function GetPatientAdmissionDetails(ByVal pt_no As String, Optional ByVal p_fromdate As DateTime = Nothing, Optional ByVal p_todate As DateTime = Nothing, Optional ByVal p_mhcode As String = "") As DataTable
        Dim _PQueryDAL As New PatientQueryDAL
        Return _PQueryDAL.GetPatientAdmissionDetails(pt_no, p_fromdate, p_todate, p_mhcode)
    End Function
    Public Function GetCategory() As DataTable
        Dim _PQueryDAL As New PatientQueryDAL
        Return _PQueryDAL.GetCategory()
    End Function

    ''' <summary>
    ''' Counter bills take both cacr and pccode, while the pharmacy query and
    ''' GetPatientCounterBillSummary take cacr without pccode. These strings are positional, so
    ''' their order must match the signature.
    ''' </summary>
    Public Function GetPatientCounterBillDetails(ByVal pt_no As String, ByVal p_fromdate As DateTime, ByVal p_todate As DateTime, ByVal cacr As String, ByVal pccode As String, ByVal p_mhcode As String) As DataTable
        Dim _PQueryDAL As New PatientQueryDAL
        Return _PQueryDAL.GetPatientCounterBillDetails(pt_no, p_fromdate, p_todate, cacr, pccode, p_mhcode)
    End Function
    Public Function GetPatientPharmacyBillDetails(ByVal pt_no As String, ByVal p_fromdate As DateTime, ByVal p_todate As DateTime, ByVal cacr As String, ByVal p_mhcode As String) As DataTable
        Dim _PQueryDAL As New PatientQueryDAL
        Return _PQueryDAL.GetPatientPharmacyBillDetails(pt_no, p_fromdate, p_todate, cacr, p_mhcode)
    End Function
    Public Function GetPatientLabDetails(ByVal pt_no As String, ByVal p_fromdate As DateTime, ByVal p_todate As DateTime, ByVal pdc_reptype As String, ByVal p_mhcode As String) As DataTable
        Dim _PQueryDAL As New PatientQueryDAL
        Return _PQueryDAL.GetPatientLabDetails(pt_no, p_fromdate, p_todate, pdc_reptype, p_mhcode)
    End Function

    ''' <summary>
    ''' Has the same signature as GetPatientLabDetails and differs only in which DAL method it
    ''' calls.
    ''' </summary>
    Public Function GetNormalPatientLabDetails(ByVal pt_no As String, ByVal p_fromdate As DateTime, ByVal p_todate As DateTime, ByVal pdc_reptype As String, ByVal p_mhcode As String) As DataTable
        Dim _PQueryDAL As New PatientQueryDAL
        Return _PQueryDAL.GetNormalPatientLabDetails(pt_no, p_fromdate, p_todate, pdc_reptype, p_mhcode)
    End Function
    ''' <summary>
    ''' Keyed by IP number alone, whereas GetPatientDischargeBill below searches by patient number,
    ''' date range and p_mhcode.
    ''' </summary>
    Public Function GetPatientDischargeBillDetails(ByVal Ip_no As String) As DataTable
        Dim _PQueryDAL As New PatientQueryDAL
        Return _PQueryDAL.GetPatientDischargeBillDetails(Ip_no)
    End Function
    Public Function GetPatientDischargeBill(ByVal pt_no As String, ByVal p_fromdate As DateTime, ByVal p_todate As DateTime, ByVal p_mhcode As String) As DataTable
        Dim _PQueryDAL As New PatientQueryDAL
        Return _PQueryDAL.GetPatientDischargeBill(pt_no, p_fromdate, p_todate, p_mhcode)
    End Function
    ''' <summary>
    ''' Takes a single DateTime rather than a from/to range.
    ''' </summary>
    Public Function GetPatientBedTransferDetails(ByVal ip_no As String, ByVal p_date As DateTime) As DataTable
        Dim _PQueryDAL As New PatientQueryDAL
        Return _PQueryDAL.GetPatientBedTransferDetails(ip_no, p_date)
    End Function
    ''' <summary>
    ''' ip_no is always forwarded, and PtNo is optional.
    ''' </summary>
    Public Function GetPatientDepositDetails(ByVal ip_no As String, Optional ByVal PtNo As String = "") As DataTable
        Dim _PQueryDAL As New PatientQueryDAL
        Return _PQueryDAL.GetPatientDepositDetails(ip_no, PtNo)
    End Function
    Public Function GetDoctorByPatient(ByVal pt_no As String, ByVal p_fromdate As DateTime, ByVal p_todate As DateTime, ByVal p_mhcode As String) As DataTable
        Dim _PQueryDAL As New PatientQueryDAL
        Return _PQueryDAL.GetDoctorByPatient(pt_no, p_fromdate, p_todate, p_mhcode)
    End Function
    Public Function GetConsolidateBillingDetails(ByVal pt_no As String, ByVal p_fromdate As DateTime, ByVal p_todate As DateTime, ByVal p_mhcode As String) As DataTable
        Dim _PQueryDAL As New PatientQueryDAL
        Return _PQueryDAL.GetConsolidateBillingDetails(pt_no, p_fromdate, p_todate, p_mhcode)
    End Function

    Public Function GetAdvanceBillingDetails(ByVal pt_no As String, ByVal p_fromdate As DateTime, ByVal p_todate As DateTime, ByVal p_mhcode As String) As DataTable
        Dim _PQueryDAL As New PatientQueryDAL
        Return _PQueryDAL.GetAdvanceBillingDetails(pt_no, p_fromdate, p_todate, p_mhcode)
    End Function

    Public Function GetIPCreditDetails(ByVal IPNo As String) As DataTable
        Dim _PQueryDAL As New PatientQueryDAL
        Return _PQueryDAL.GetIPCreditDetails(IPNo)
    End Function
    ''' <summary>
    ''' The only query here that takes both IPNo and PatientNo. Date is VB's name for DateTime, so
    ''' these bounds are the same type as the ranges elsewhere in this class.
    ''' </summary>
    Public Function GetSettlementSummary(ByVal IPNo As String, ByVal PatientNo As String, ByVal FromDate As Date, ByVal ToDate As Date) As DataTable
        Dim _PQueryDAL As New PatientQueryDAL
        Return _PQueryDAL.GetSettlementSummary(IPNo, PatientNo, FromDate, ToDate)
    End Function
    ''' <summary>
    ''' Settlement receipts are looked up by SerialNo alone, with no patient or date keys.
    ''' </summary>
    Public Function GetSettlementReceiptDetails(ByVal SerialNo As String) As DataTable
        Dim _PQueryDAL As New PatientQueryDAL
        Return _PQueryDAL.GetSettlementReceiptDetails(SerialNo)
    End Function

    Public Function GetPatientCounterBillSummary(ByVal pt_no As String, ByVal p_fromdate As DateTime, ByVal p_todate As DateTime, ByVal cacr As String, ByVal p_mhcode As String) As DataTable
        Dim _PQueryDAL As New PatientQueryDAL
        Return _PQueryDAL.GetPatientCounterBillSummary(pt_no, p_fromdate, p_todate, cacr, p_mhcode)
    End Function
    ''' <summary>
    ''' Returns a single String for ip_no rather than a DataTable.
    ''' </summary>
    Public Function GetPatientDmcSlno(ByVal ip_no As String) As String
        Dim _PQueryDAL As New PatientQueryDAL
        Return _PQueryDAL.GetPatientDmcSlno(ip_no)
    End Function

End Class
