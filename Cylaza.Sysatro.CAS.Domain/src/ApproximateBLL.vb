' Passes each request for approximate-billing data straight through to the data layer. Every
' public function builds a new ApproximateDAL (or, for PatientNumberConvert, a PatientDAL), calls
' the data-layer method of the same name with its arguments unchanged, and returns that result as
' is. The class has no fields, so calls share no state, need no particular order, and each gets
' its own data-layer object. No argument is checked or converted here, and any exception from the
' data layer reaches the caller unhandled. Optional parameters only supply defaults before
' forwarding, and the tables, strings and integers come back exactly as the data layer produced
' them.
Imports System
Imports Cylaza.Sysatro.CAS.SqlDataLayer


Public Class ApproximateBLL
   ''' <summary>
   ''' Every function below follows this shape: a fresh data-layer object per call, arguments passed
   ''' through in the same order, and the result returned without checks, caching or error handling.
   ''' </summary>
   Public Function GetIPParamDetails(ByVal mhcode As String) As DataTable
      Dim oApproximateDAL As New ApproximateDAL()
      Return oApproximateDAL.GetIPParamDetails(mhcode)
   End Function

   ''' <summary>
   ''' Takes no arguments, so the table it returns depends only on what the data layer reads.
   ''' </summary>
   Public Function GetRentFromIpParam() As DataTable
      Dim oApproximateDAL As New ApproximateDAL()
      Return oApproximateDAL.GetRentFromIpParam()
   End Function

   ''' <summary>
   ''' Looks up by ipno alone; GetPatientTypeDetails below is the wider search with optional
   ''' filters.
   ''' </summary>
   Public Function GetPatientTypeDetailsByIpNo(ByVal ipno As String) As DataTable
      Dim oApproximateDAL As New ApproximateDAL()
      Return oApproximateDAL.GetPatientTypeDetailsByIpNo(ipno)
   End Function

   ''' <summary>
   ''' All ten parameters are optional and are forwarded in declaration order, so a caller can name
   ''' only the filters it needs. mhcode defaults to a single space rather than the empty string
   ''' used by the other string defaults, so omitting it sends " " to the data layer; flag defaults
   ''' to False.
   ''' </summary>
   Public Function GetPatientTypeDetails(Optional ByVal Nursing As String = "", Optional ByVal ptno As String = "", Optional ByVal ptName As String = "", Optional ByVal flag As Boolean = False, Optional ByVal uscode As String = "", Optional ByVal callFrom As String = "", Optional ByVal oucode As String = "", Optional ByVal nscode As String = "", Optional ByVal mhcode As String = " ", Optional ByVal DoCode As String = "") As DataTable
      Dim oApproximateDAL As New ApproximateDAL()
      Return oApproximateDAL.GetPatientTypeDetails(Nursing, ptno, ptName, flag, uscode, callFrom, oucode, nscode, mhcode, DoCode)
   End Function

   ''' <summary>
   ''' Keyed by ipno, billdate and mhcode; most of the billdate-based getters that follow take ipno
   ''' and billdate only.
   ''' </summary>
   Public Function GetPatientwiseApproximateBillingDetails(ByVal ipno As String, ByVal billdate As Date, ByVal mhcode As String) As DataTable
      Dim oApproximateDAL As New ApproximateDAL()
      Return oApproximateDAL.GetPatientwiseApproximateBillingDetails(ipno, billdate, mhcode)
   End Function

   Public Function GetHospitalDetails() As DataTable
      Dim oApproximateDAL As New ApproximateDAL()
      Return oApproximateDAL.GetHospitalDetails()
   End Function

   ''' <summary>
   ''' Unlike the neighbouring getters, this one takes no billdate and no mhcode, only ipno.
   ''' </summary>
   Public Function GetRoomRentalDetails(ByVal ipno As String) As DataTable
      Dim oApproximateDAL As New ApproximateDAL()
      Return oApproximateDAL.GetRoomRentalDetails(ipno)
   End Function

   Public Function GetPatServiceDetails(ByVal ipno As String, ByVal billdate As Date) As DataTable
      Dim oApproximateDAL As New ApproximateDAL()
      Return oApproximateDAL.GetPatServiceDetails(ipno, billdate)
   End Function

   Public Function GetVisitDetails(ByVal ipno As String, ByVal billdate As Date) As DataTable
      Dim oApproximateDAL As New ApproximateDAL()
      Return oApproximateDAL.GetVisitDetails(ipno, billdate)
   End Function

   Public Function GetOtherSurgeryDetails(ByVal ipno As String, ByVal billdate As Date) As DataTable
      Dim oApproximateDAL As New ApproximateDAL()
      Return oApproximateDAL.GetOtherSurgeryDetails(ipno, billdate)
   End Function

   Public Function GetMedicineDetails(ByVal ipno As String, ByVal billdate As Date) As DataTable
      Dim oApproximateDAL As New ApproximateDAL()
      Return oApproximateDAL.GetMedicineDetails(ipno, billdate)
   End Function

   ''' <summary>
   ''' bmcslno is required here, while GetPharmacyBillDetails below makes it optional with an
   ''' empty-string default.
   ''' </summary>
   Public Function GetSummaryPharmacyBillDetails(ByVal ipno As String, ByVal billdate As Date, ByVal bmcslno As String) As DataTable
      Dim oApproximateDAL As New ApproximateDAL()
      Return oApproximateDAL.GetSummaryPharmacyBillDetails(ipno, billdate, bmcslno)
   End Function

   ''' <summary>
   ''' mhcode and bmcslno both default to the empty string when omitted, and the four arguments
   ''' reach the data layer in the same order.
   ''' </summary>
   Public Function GetPharmacyBillDetails(ByVal ipno As String, ByVal billdate As Date, Optional ByVal mhcode As String = "", Optional ByVal bmcslno As String = "") As DataTable
      Dim oApproximateDAL As New ApproximateDAL()
      Return oApproximateDAL.GetPharmacyBillDetails(ipno, billdate, mhcode, bmcslno)
   End Function

   Public Function GetLabOrGeneralBillDetails(ByVal ipno As String, ByVal billdate As Date) As DataTable
      Dim oApproximateDAL As New ApproximateDAL()
      Return oApproximateDAL.GetLabOrGeneralBillDetails(ipno, billdate)
   End Function

   ''' <summary>
   ''' Calls a separate data-layer method from GetLabOrGeneralBillDetails with identical arguments;
   ''' any difference in the returned rows comes from that method.
   ''' </summary>
   Public Function GetLabOrGeneralBillDetailsForDetail(ByVal ipno As String, ByVal billdate As Date) As DataTable
      Dim oApproximateDAL As New ApproximateDAL()
      Return oApproximateDAL.GetLabOrGeneralBillDetailsForDetail(ipno, billdate)
   End Function

   Public Function GetPatientAdvanceDetails(ByVal ipno As String, ByVal billdate As Date) As DataTable
      Dim oApproximateDAL As New ApproximateDAL()
      Return oApproximateDAL.GetPatientAdvanceDetails(ipno, billdate)
   End Function

   ''' <summary>
   ''' Takes the same ipno, billdate and mhcode as GetPharmacyBillDetails but returns a table rather
   ''' than a single bmcslno value.
   ''' </summary>
   Public Function GetBmcslnoForPharmacyBilling(ByVal ipno As String, ByVal billdate As Date, ByVal mhcode As String) As DataTable
      Dim oApproximateDAL As New ApproximateDAL()
      Return oApproximateDAL.GetBmcslnoForPharmacyBilling(ipno, billdate, mhcode)
   End Function

   ''' <summary>
   ''' GetPolicyDetails keys on ipno and mhcode, while GetPatInsuranceDetails and
   ''' GetCpaymentDetailsByIpNo key on insslno.
   ''' </summary>
   Public Function GetPolicyDetails(ByVal ipno As String, ByVal mhcode As String) As DataTable
      Dim oApproximateDAL As New ApproximateDAL()
      Return oApproximateDAL.GetPolicyDetails(ipno, mhcode)
   End Function

   Public Function GetPatInsuranceDetails(ByVal insslno As String) As DataTable
      Dim oApproximateDAL As New ApproximateDAL()
      Return oApproximateDAL.GetPatInsuranceDetails(insslno)
   End Function

   ''' <summary>
   ''' ptno, IpNo, mhcode and billdate are passed in that order; GetRefundAmount below uses the
   ''' identical signature.
   ''' </summary>
   Public Function GetMedicineReturnAmount(ByVal ptno As String, ByVal IpNo As String, ByVal mhcode As String, ByVal billdate As Date) As DataTable
      Dim oApproximateDAL As New ApproximateDAL()
      Return oApproximateDAL.GetMedicineReturnAmount(ptno, IpNo, mhcode, billdate)
   End Function
   Public Function GetRefundAmount(ByVal ptno As String, ByVal IpNo As String, ByVal mhcode As String, ByVal billdate As Date) As DataTable
      Dim oApproximateDAL As New ApproximateDAL()
      Return oApproximateDAL.GetRefundAmount(ptno, IpNo, mhcode, billdate)
   End Function
   ''' <summary>
   ''' The GetInpatient family keys on ipno and MhCode only, with no date bound, unlike the billdate
   ''' and fromdate variants.
   ''' </summary>
   Public Function GetInpatientServiceDetails(ByVal ipno As String, ByVal MhCode As String) As DataTable
      Dim oApproximateDAL As New ApproximateDAL()
      Return oApproximateDAL.GetInpatientServiceDetails(ipno, MhCode)
   End Function
   Public Function GetInpatientVisitDetails(ByVal ipno As String, ByVal MhCode As String) As DataTable
      Dim oApproximateDAL As New ApproximateDAL()
      Return oApproximateDAL.GetInpatientVisitDetails(ipno, MhCode)
   End Function
   Public Function GetInpatientPharmacyBillDetails(ByVal ipno As String, ByVal MhCode As String) As DataTable
      Dim oApproximateDAL As New ApproximateDAL()
      Return oApproximateDAL.GetInpatientPharmacyBillDetails(ipno, MhCode)
   End Function
   Public Function GetInpatientLabAdGeneralBillDetails(ByVal ipno As String, ByVal MhCode As String) As DataTable
      Dim oApproximateDAL As New ApproximateDAL()
      Return oApproximateDAL.GetInpatientLabAdGeneralBillDetails(ipno, MhCode)
   End Function
   ''' <summary>
   ''' GetInpatientPatSurgeryBetails and GetInpatientPatSurgeryDetails are distinct methods that
   ''' call distinct data-layer methods of the same names.
   ''' </summary>
   Public Function GetInpatientPatSurgeryBetails(ByVal ipno As String, ByVal MhCode As String) As DataTable
      Dim oApproximateDAL As New ApproximateDAL()
      Return oApproximateDAL.GetInpatientPatSurgeryBetails(ipno, MhCode)
   End Function
   Public Function GetInpatientPatOtherSurgeryDetails(ByVal ipno As String, ByVal MhCode As String) As DataTable
      Dim oApproximateDAL As New ApproximateDAL()
      Return oApproximateDAL.GetInpatientPatOtherSurgeryDetails(ipno, MhCode)
   End Function
   Public Function GetInpatientPatSurgeryDetails(ByVal ipno As String, ByVal MhCode As String) As DataTable
      Dim oApproximateDAL As New ApproximateDAL()
      Return oApproximateDAL.GetInpatientPatSurgeryDetails(ipno, MhCode)
   End Function
   Public Function GetInpatientRoomRentDetails(ByVal ipno As String, ByVal MhCode As String) As DataTable
      Dim oApproximateDAL As New ApproximateDAL()
      Return oApproximateDAL.GetInpatientRoomRentDetails(ipno, MhCode)
   End Function
   Public Function GetInpatientRMalltDetails(ByVal ipno As String, ByVal MhCode As String) As DataTable
      Dim oApproximateDAL As New ApproximateDAL()
      Return oApproximateDAL.GetInpatientRMalltDetails(ipno, MhCode)
   End Function
   ''' <summary>
   ''' Uses PatientDAL, not ApproximateDAL, despite the variable name, and always passes the empty
   ''' string as the second argument, so callers cannot set it through this method.
   ''' </summary>
   Public Function PatientNumberConvert(ByVal PatientNo As String) As String
      Dim oApproximateDAL As New PatientDAL()
      Return oApproximateDAL.PatientNumberConvert(PatientNo, "")
   End Function

   Public Function GetCategoryDescription(ByVal ipno As String) As DataTable
      Dim oApproximateDAL As New ApproximateDAL()
      Return oApproximateDAL.GetCategoryDescription(ipno)
   End Function

   ''' <summary>
   ''' GetRoomRentAmount and GetRmallDetailsByIpNo take ipno alone, without the mhcode that the
   ''' room-rent getters further down require.
   ''' </summary>
   Public Function GetRoomRentAmount(ByVal ipno As String) As DataTable
      Dim oApproximateDAL As New ApproximateDAL()
      Return oApproximateDAL.GetRoomRentAmount(ipno)
   End Function

   Public Function GetRmallDetailsByIpNo(ByVal ipno As String) As DataTable
      Dim oApproximateDAL As New ApproximateDAL()
      Return oApproximateDAL.GetRmallDetailsByIpNo(ipno)
   End Function
   ''' <summary>
   ''' Returns the data layer's String as is; nothing here parses it into a number.
   ''' </summary>
   Public Function GetSurgeryCount(ByVal ipno As String) As String
      Dim oApproximateDAL As New ApproximateDAL()
      Return oApproximateDAL.GetSurgeryCount(ipno)
   End Function

   Public Function GetNurSurgeryCharge(ByVal rtcode As String) As DataTable
      Dim oApproximateDAL As New ApproximateDAL()
      Return oApproximateDAL.GetNurSurgeryCharge(rtcode)
   End Function

   Public Function GetPatientAdmittedDetails(ByVal ipno As String) As DataTable
      Dim oApproximateDAL As New ApproximateDAL()
      Return oApproximateDAL.GetPatientAdmittedDetails(ipno)
   End Function

   Public Function GetRoomCategoryCode(ByVal ipno As String) As String
      Dim oApproximateDAL As New ApproximateDAL()
      Return oApproximateDAL.GetRoomCategoryCode(ipno)
   End Function

   Public Function GetDoctorFee(ByVal mhcode As String) As DataTable
      Dim oApproximateDAL As New ApproximateDAL()
      Return oApproximateDAL.GetDoctorFee(mhcode)
   End Function

   ''' <summary>
   ''' Despite ByIpNo in the name, the single argument forwarded is insslno.
   ''' </summary>
   Public Function GetCpaymentDetailsByIpNo(ByVal insslno As String) As DataTable
      Dim oApproximateDAL As New ApproximateDAL()
      Return oApproximateDAL.GetCpaymentDetailsByIpNo(insslno)
   End Function

   ''' <summary>
   ''' Returns a table rather than a single value; GetPatientRommRentDetail and the related getters
   ''' below take rmslno as their first argument.
   ''' </summary>
   Public Function GetRmSlNo(ByVal ipno As String, ByVal mhcode As String) As DataTable
      Dim oApproximateDAL As New ApproximateDAL()
      Return oApproximateDAL.GetRmSlNo(ipno, mhcode)
   End Function
   ''' <summary>
   ''' ApproxStartdate defaults to #12:00:00 AM#, which in Visual Basic is Date.MinValue; the same
   ''' default appears on the fromdate-based getters below, and this method gives that value no
   ''' special meaning before forwarding it.
   ''' </summary>
   Public Function GetPatientRommRentDetail(ByVal rmslno As String, ByVal occcupby As String, ByVal ipno As String, ByVal mhcode As String, ByVal fromdate As Date, Optional ByVal ApproxStartdate As Date = #12:00:00 AM#) As DataTable
      Dim oApproximateDAL As New ApproximateDAL()
      Return oApproximateDAL.GetPatientRommRentDetail(rmslno, occcupby, ipno, mhcode, fromdate, ApproxStartdate)
   End Function
   Public Function GetServiceDetails(ByVal ipno As String, ByVal mhcode As String, ByVal fromdate As Date, Optional ByVal ApproxStartDate As Date = #12:00:00 AM#) As DataTable
      Dim oApproximateDAL As New ApproximateDAL()
      Return oApproximateDAL.GetServiceDetails(ipno, mhcode, fromdate, ApproxStartDate)
   End Function
   Public Function GetAdvanceDetails(ByVal ipno As String, ByVal mhcode As String, ByVal fromdate As Date) As DataTable
      Dim oApproximateDAL As New ApproximateDAL()
      Return oApproximateDAL.GetAdvanceDetails(ipno, mhcode, fromdate)
   End Function
   Public Function GetGeneralBillDetails(ByVal ipno As String, ByVal mhcode As String, ByVal fromdate As Date, Optional ByVal ApproxStartDate As Date = #12:00:00 AM#) As DataTable
      Dim oApproximateDAL As New ApproximateDAL()
      Return oApproximateDAL.GetGeneralBillDetails(ipno, mhcode, fromdate, ApproxStartDate)
   End Function
   ''' <summary>
   ''' sWithPack defaults to "N" and is forwarded as a String unchecked, so any other value goes to
   ''' the data layer as given.
   ''' </summary>
   Public Function GetPharmacyDetails(ByVal ipno As String, ByVal mhcode As String, ByVal fromdate As Date, Optional ByVal ApproxStartDate As Date = #12:00:00 AM#, Optional ByVal sWithPack As String = "N") As DataTable
      Dim oApproximateDAL As New ApproximateDAL()
      Return oApproximateDAL.GetPharmacyDetails(ipno, mhcode, fromdate, ApproxStartDate, sWithPack)
   End Function
   Public Function GetMainSurgeryDetails(ByVal ipno As String, ByVal mhcode As String, ByVal fromdate As Date, Optional ByVal ApproxStartDate As Date = #12:00:00 AM#) As DataTable
      Dim oApproximateDAL As New ApproximateDAL()
      Return oApproximateDAL.GetMainSurgeryDetails(ipno, mhcode, fromdate, ApproxStartDate)
   End Function
   ''' <summary>
   ''' Here fromdate is optional too, defaulting like ApproxStartDate to Date.MinValue, so a caller
   ''' may pass only ipno, mhcode and srslno.
   ''' </summary>
   Public Function GetSurgeryProcedureDetails(ByVal ipno As String, ByVal mhcode As String, ByVal srslno As String, Optional ByVal fromdate As Date = #12:00:00 AM#, Optional ByVal ApproxStartDate As Date = #12:00:00 AM#) As DataTable
      Dim oApproximateDAL As New ApproximateDAL()
      Return oApproximateDAL.GetSurgeryProcedureDetails(ipno, mhcode, srslno, fromdate, ApproxStartDate)
   End Function
   Public Function GetOtherSurgery(ByVal ipno As String, ByVal mhcode As String, ByVal srslno As String, Optional ByVal fromdate As Date = #12:00:00 AM#, Optional ByVal ApproxStartDate As Date = #12:00:00 AM#) As DataTable
      Dim oApproximateDAL As New ApproximateDAL()
      Return oApproximateDAL.GetOtherSurgery(ipno, mhcode, srslno, fromdate, ApproxStartDate)
   End Function
   Public Function GetIPVisitDetails(ByVal ipno As String, ByVal mhcode As String, ByVal fromdate As Date, Optional ByVal ApproxStartDate As Date = #12:00:00 AM#) As DataTable
      Dim oApproximateDAL As New ApproximateDAL()
      Return oApproximateDAL.GetIPVisitDetails(ipno, mhcode, fromdate, ApproxStartDate)
   End Function
   ''' <summary>
   ''' decimalCount defaults to 2; dStartDate and dEndDate default to Nothing, which for DateTime is
   ''' also Date.MinValue. The amount comes back as a String, and nothing here rounds or parses it.
   ''' </summary>
   Public Function GetPatientRommRentAmount(ByVal rmslno As String, ByVal occcupby As String, ByVal ipno As String, ByVal mhcode As String, Optional ByVal decimalCount As Integer = 2, Optional ByVal dStartDate As DateTime = Nothing, Optional ByVal dEndDate As DateTime = Nothing) As String
      Dim oApproximateDAL As New ApproximateDAL()
      Return oApproximateDAL.GetPatientRommRentAmount(rmslno, occcupby, ipno, mhcode, decimalCount, dStartDate, dEndDate)
   End Function
   ''' <summary>
   ''' Same optional date pair as GetPatientRommRentAmount but no decimalCount; the day count is
   ''' returned as a String.
   ''' </summary>
   Public Function GetPatientRommRentDays(ByVal rmslno As String, ByVal occcupby As String, ByVal ipno As String, ByVal mhcode As String, Optional ByVal dStartDate As DateTime = Nothing, Optional ByVal dEndDate As DateTime = Nothing) As String
      Dim oApproximateDAL As New ApproximateDAL()
      Return oApproximateDAL.GetPatientRommRentDays(rmslno, occcupby, ipno, mhcode, dStartDate, dEndDate)
   End Function
   Public Function GetRMDiscount(ByVal rmslno As String, ByVal ipno As String) As DataTable
      Dim oApproximateDAL As New ApproximateDAL()
      Return oApproximateDAL.GetRMDiscount(rmslno, ipno)
   End Function

   ''' <summary>
   ''' The four trailing parameters are optional: rmslno and sOccupby default to empty strings and
   ''' both dates to Date.MinValue.
   ''' </summary>
   Public Function GetCategoryForRoomRentForSummary(ByVal ipno As String, ByVal mhcode As String, Optional ByVal rmslno As String = "", Optional ByVal sOccupby As String = "", Optional ByVal fromdate As Date = #12:00:00 AM#, Optional ByVal stDate As Date = #12:00:00 AM#) As DataTable
      Dim oApproximateDAL As New ApproximateDAL()
      Return oApproximateDAL.GetCategoryForRoomRentForSummary(ipno, mhcode, rmslno, sOccupby, fromdate, stDate)
   End Function

   Public Function GetCategoryForRoomRent(ByVal ipno As String, ByVal mhcode As String, Optional ByVal rmslno As String = "") As DataTable
      Dim oApproximateDAL As New ApproximateDAL()
      Return oApproximateDAL.GetCategoryForRoomRent(ipno, mhcode, rmslno)
   End Function
   ''' <summary>
   ''' Returns an Integer straight from the data layer; no conversion or fallback is applied here.
   ''' </summary>
   Public Function GetRcCodeFromRmRentDetails(ByVal ipno As String, ByVal mhcode As String) As Integer
      Dim oApproximateDAL As New ApproximateDAL()
      Return oApproximateDAL.GetRcCodeFromRmRentDetails(ipno, mhcode)
   End Function
   Public Function GetRoomTypeCalc(ByVal bdCode As String) As String
      Dim oApproximateDAL As New ApproximateDAL()
      Return oApproximateDAL.GetRoomTypeCalc(bdCode)
   End Function
   Public Function GetCategoryForRoomRentAmount(ByVal ipno As String, ByVal mhcode As String, Optional ByVal rmslno As String = "", Optional ByVal occpby As String = "") As DataTable
      Dim oApproximateDAL As New ApproximateDAL()
      Return oApproximateDAL.GetCategoryForRoomRentAmount(ipno, mhcode, rmslno, occpby)
   End Function
   ''' <summary>
   ''' GetRommRentBaseHour and GetRoomRentBaseHr further down are separate methods forwarding to
   ''' separate data-layer methods, both parameterless and returning String.
   ''' </summary>
   Public Function GetRommRentBaseHour() As String
      Dim oApproximateDAL As New ApproximateDAL()
      Return oApproximateDAL.GetRommRentBaseHour()
   End Function
   Public Function GetRMAmount(ByVal rmslno As String, ByVal ipno As String) As DataTable
      Dim oApproximateDAL As New ApproximateDAL()
      Return oApproximateDAL.GetRMAmount(rmslno, ipno)
   End Function
   Public Function GetSurgeryDetailsForDetailed(ByVal ipno As String, ByVal mhcode As String, ByVal fromdate As Date) As DataTable
      Dim oApproximateDAL As New ApproximateDAL()
      Return oApproximateDAL.GetSurgeryDetailsForDetailed(ipno, mhcode, fromdate)
   End Function
   ''' <summary>
   ''' Overloads GetOtherSurgeryDetails above: that one takes (String, Date), this one (String,
   ''' String), so the type of the second argument picks the overload. Here the first argument is
   ''' rmslno, not ipno.
   ''' </summary>
   Public Function GetOtherSurgeryDetails(ByVal rmslno As String, ByVal mhcode As String) As DataTable
      Dim oApproximateDAL As New ApproximateDAL()
      Return oApproximateDAL.GetOtherSurgeryDetails(rmslno, mhcode)
   End Function

   ''' <summary>
   ''' Argument order here is mhcode, ipno, ptno, unlike most methods in this class, which put ipno
   ''' first.
   ''' </summary>
   Public Function GetProcedureRoomrent(ByVal mhcode As String, ByVal ipno As String, ByVal ptno As String) As String
      Dim oApproximateDAL As New ApproximateDAL()
      Return oApproximateDAL.GetProcedureRoomrent(mhcode, ipno, ptno)
   End Function
   Public Function GetRoomRentBaseHr() As String
      Dim oApproximateDAL As New ApproximateDAL()
      Return oApproximateDAL.GetRoomRentBaseHr()
   End Function
   Public Function GetNurstation(ByVal nscode As String) As String
      Dim oApproximateDAL As New ApproximateDAL()
      Return oApproximateDAL.GetNurstation(nscode)
   End Function

   ''' <summary>
   ''' stFrom defaults to Date.MinValue, and bPack and ShowNillSurgery default to False; all eight
   ''' arguments are forwarded in declaration order.
   ''' </summary>
   Public Function ItemWiseDetailPrint(ByVal fDate As Date, ByVal ipNo As String, ByVal topUp As String, ByVal sSplit As String, ByVal sMode As String, Optional ByVal stFrom As Date = #12:00:00 AM#, Optional ByVal bPack As Boolean = False, Optional ByVal ShowNillSurgery As Boolean = False) As DataTable
      Dim oApproximateDAL As New ApproximateDAL()
      Return oApproximateDAL.ItemWiseDetailPrint(fDate, ipNo, topUp, sSplit, sMode, stFrom, bPack, ShowNillSurgery)
   End Function
   ''' <summary>
   ''' Same first five arguments as GetPatientRommRentDetail but without the ApproxStartdate
   ''' parameter.
   ''' </summary>
   Public Function GetPatientRommRentDetailBilEdit(ByVal rmslno As String, ByVal occcupby As String, ByVal ipno As String, ByVal mhcode As String, ByVal fromdate As Date) As DataTable
      Dim oApproximateDAL As New ApproximateDAL()
      Return oApproximateDAL.GetPatientRommRentDetailBilEdit(rmslno, occcupby, ipno, mhcode, fromdate)
   End Function
   Public Function GetPatientRentDetail(ByVal rmslno As String, ByVal ipno As String) As DataTable
      Dim oApproximateDAL As New ApproximateDAL()
      Return oApproximateDAL.GetPatientRentDetail(rmslno, ipno)
   End Function

   ''' <summary>
   ''' sAmount is forwarded as a String with no formatting or validation here, and the String result
   ''' of the data-layer call is returned unchanged.
   ''' </summary>
   Public Function SendSMSApproximate(ByVal ipNo As String, ByVal sAmount As String) As String
      Dim oApproximateDAL As New ApproximateDAL()
      Return oApproximateDAL.SendSMSApproximate(ipNo, sAmount)

   End Function

End Class
