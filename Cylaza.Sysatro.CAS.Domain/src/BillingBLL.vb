' Serves as the business layer for patient billing, bill refunds, lab and procedure lookups, and
' billing parameters. Nearly every public method forwards its arguments to a data-layer object and
' returns its result directly. SaveBilling is the exception: it sums the line items that are not
' removed and compares each sum with the bill header before it allows the save. Most methods share
' the single BillingDAL held in _billing, many build a new BillingDAL per call, two use
' IPProceRequestDAL and one uses MedicineReturnDAL. No method here calls another, so callers need
' no particular call order.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer
''' <summary>
''' Business layer for billing. SaveBilling is the only method with logic of its own. Every other
''' method hands its arguments to a data-layer object and returns that result as it comes back,
''' apart from the few fixed arguments noted below.
''' </summary>
Public Class BillingBLL
    ''' <summary>
    ''' One BillingDAL is created per BillingBLL and used by every method that calls _billing.
    ''' Methods that declare their own BillingDAL get a new instance on each call.
    ''' </summary>
    Dim _billing As New BillingDAL()
    ''' <summary>
    ''' Used only by GetAllDataByPatientNo and GetMasterDataByPatientNoandId.
    ''' </summary>
    Dim _ProcreqDal As New IPProceRequestDAL
    ''' <summary>
    ''' Takes no filter. GetDatatableForCustomer is the method on this class that passes a filter
    ''' string to the data layer.
    ''' </summary>
    Public Function GetCustomer() As DataTable
        Return _billing.GetCustomer()
    End Function
    ''' <summary>
    ''' All five arguments are Strings, so a swapped argument still compiles. The bill number is
    ''' produced entirely by the data layer, and this method applies no numbering rule of its own.
    ''' </summary>
    Public Function GenerateBillNo(ByVal v_oucode As String, ByVal v_rpccacr As String, ByVal v_patient As String, ByVal v_out As String, ByVal v_billno As String) As String
        Return _billing.GenerateBillNo(v_oucode, v_rpccacr, v_patient, v_out, v_billno)
    End Function
    ''' <summary>
    ''' Reads through _ProcreqDal, not _billing, so the rows come from IPProceRequestDAL. The
    ''' patient number is the only key passed.
    ''' </summary>
    Public Function GetAllDataByPatientNo(ByVal _PatNo As String) As DataTable
        Return _ProcreqDal.GetAllDataByPatientNo(_PatNo)
    End Function
    Public Function GetMasterDataByPatientNoandId(ByVal _PtNo As String, ByVal _IpNo As String) As DataTable
        ' The third data-layer argument is always an empty string, so callers cannot set it
        ' through this method.
        Return _ProcreqDal.GetMasterDataByPatientNoandId(_PtNo, _IpNo, "")
    End Function

#Region "Billing"

    ''' <summary>
    ''' The filter text is neither built nor checked here. When it is left out, an empty string is
    ''' passed on.
    ''' </summary>
    Public Function GetDatatableForCustomer(Optional ByVal sFilterConditions As String = "") As DataTable
        Return _billing.GetDatatableForCustomer(sFilterConditions)
    End Function

    ''' <summary>
    ''' paymentType is ByRef. A value written back by the data layer reaches the caller only if the
    ''' data-layer method also takes it ByRef.
    ''' </summary>
    Public Function GetDatatableForPackage(Optional ByVal sFilterConditions As String = "", Optional ByRef paymentType As String = "") As DataTable
        Return _billing.GetDatatableForPackage(sFilterConditions, paymentType)
    End Function

    ''' <summary>
    ''' MhCode comes before OuCode here. GetProcedureAliasList takes the same three leading
    ''' arguments and adds a fixed fourth one.
    ''' </summary>
    Public Function GetProcedureList(ByVal MhCode As String, ByVal OuCode As String, Optional ByVal Searchval As String = "") As DataTable
        Return _billing.GetProcedureList(MhCode, OuCode, Searchval)
    End Function

    ''' <summary>
    ''' Only the search value is passed on, and it is an empty string when omitted.
    ''' </summary>
    Public Function GetLabList(Optional ByVal Searchval As String = "") As DataTable
        Return _billing.GetLabList(Searchval)
    End Function

    ''' <summary>
    ''' Works the same way as GetLabList: a single optional search string, empty by default.
    ''' </summary>
    Public Function GetDiscAuthorityList(Optional ByVal Searchval As String = "") As DataTable
        Return _billing.GetDiscAuthorityList(Searchval)
    End Function

    Public Function GetDiscCategoryList(ByVal OuCode As String, Optional ByVal Searchval As String = "") As DataTable
        Return _billing.GetDiscCategoryList(Searchval)
    End Function

    ''' <summary>
    ''' Checks the bill header against its line items, then saves. If SaveFrom is "HOLD", the checks
    ''' are skipped and the bill goes to the data layer unchecked. partpay is read here to decide
    ''' whether the paid-amount check runs. The other optional arguments are not read and are only
    ''' passed on. A mismatch throws a plain Exception, and the save is not reached.
    ''' </summary>
    Public Function SaveBilling(ByVal _billingdto As BillingDto, ByVal _ListBilling As List(Of BillingDto), _
                                ByVal _ListAdvance As List(Of BillingDto), Optional ByVal SaveFrom As String = "", _
                                Optional ByVal vscslnoforconsldt As String = "", Optional ByVal reason As String = "", _
                                Optional ByVal opcreditcoll As String = "", Optional ByVal isSettled As String = "", _
                                Optional ByVal partpay As String = "", Optional ByVal prSlno As String = "") As String
        ' The Catch only rethrows with Throw, which keeps the original stack trace. Validation
        ' errors and data-layer errors reach the caller the same way.
        Try

            ' Verifying all the amounts to enforce consistency
            If Not SaveFrom = "HOLD" Then
                ' Running totals over the line items. Each one is compared with the matching
                ' header field below. An amount field that should be covered by this check needs
                ' its own accumulator here and its own branch in the chain.
                Dim copay As Decimal = 0
                Dim deduct As Decimal = 0
                Dim discount As Decimal = 0
                Dim grossAmount As Decimal = 0
                Dim netAmount As Decimal = 0
                Dim taxamount As Decimal = 0
                ' The CH and CR tax sums are used twice: each is checked against its own header
                ' field, and their total is checked against taxamount in the last tax branch.
                Dim chtxamount As Decimal = 0
                Dim crtxamount As Decimal = 0
                ' Split taxes 1 and 2 each have a plain, a CH and a CR form, giving six split
                ' accumulators. Each one is checked against the BMN_ header field with the same
                ' suffix.
                Dim splittax1amt As Decimal = 0
                Dim splittax2amt As Decimal = 0
                Dim chsplittax1amt As Decimal = 0
                Dim chsplittax2amt As Decimal = 0
                Dim crsplittax1amt As Decimal = 0
                Dim crsplittax2amt As Decimal = 0
                Dim totalitemamount As Decimal = 0
                ' Lines with IsRemoved set are skipped, so the header totals must leave them out.
                ' An empty list leaves every sum at zero, which passes only if every header amount
                ' is within the tolerance of zero. A list that is Nothing throws
                ' NullReferenceException here, before anything is saved.
                For Each dto In _ListBilling
                    ' For example, take two lines with NetAmount 400 and 100 where the second has
                    ' IsRemoved set. netAmount ends at 400, so the header NetAmount must be 400
                    ' and not 500.
                    If Not (dto.IsRemoved) Then
                        ' Each line's gross is rebuilt as net plus discount. A line with NetAmount
                        ' 900 and DiscAmount 100 adds 1000.
                        totalitemamount = totalitemamount + (dto.NetAmount + dto.DiscAmount) ' in procedure details the procedure amount table column bdnamount is net amount exclusive of discount 
                        ' Line fields map to header fields as follows: deduct to TotDeduct,
                        ' coPayment to coPayment, and each BDN_ tax field to the BMN_ field with
                        ' the same suffix, such as BDN_TOTTAXCH to BMN_TOTTAXCH.
                        discount = discount + dto.DiscAmount
                        netAmount = netAmount + dto.NetAmount
                        ' For example, lines with BDN_TOTTAX of 5 and 12.5 give taxamount 17.5.
                        ' The header BMN_TOTTAX must then lie within 0.0001 of 17.5.
                        taxamount = taxamount + dto.BDN_TOTTAX
                        deduct = deduct + dto.deduct
                        copay = copay + dto.coPayment
                        chtxamount = chtxamount + dto.BDN_TOTTAXCH
                        crtxamount = crtxamount + dto.BDN_TOTTAXCR
                        splittax1amt = splittax1amt + dto.BDN_TAXSPLIT1
                        splittax2amt = splittax2amt + dto.BDN_TAXSPLIT2
                        chsplittax1amt = chsplittax1amt + dto.BDN_TAXSPLIT1CH
                        chsplittax2amt = chsplittax2amt + dto.BDN_TAXSPLIT2CH
                        crsplittax1amt = crsplittax1amt + dto.BDN_TAXSPLIT1CR
                        crsplittax2amt = crsplittax2amt + dto.BDN_TAXSPLIT2CR
                    End If
                Next

                ' New Decimal(Double) keeps 15 significant digits, so this is exactly 0.0001. Only
                ' differences larger than that fail. A header of 250.00 against a line sum of
                ' 250.0001 passes, but against 250.01 it fails, so amounts rounded to two places
                ' must agree exactly.
                Dim toleranceFactor As New Decimal(0.0001)

                ' The ElseIf chain stops at the first failing check. So only one mismatch is
                ' reported per save, and the order of the branches decides which message the user
                ' sees when several totals are off.
                If Math.Abs(_billingdto.NetAmount - netAmount) > toleranceFactor Then
                    Throw New Exception("Mismatch in net amount")
                ElseIf Math.Abs(_billingdto.DiscAmount - discount) > toleranceFactor Then
                    Throw New Exception("Mismatch in discount")
                ElseIf Math.Abs(_billingdto.GrossAmount - totalitemamount) > toleranceFactor Then  'This mismatch is now similar to that of previous one.  it is by intention
                    Throw New Exception("Mismatch in gross amount")
                ElseIf Math.Abs(_billingdto.coPayment - copay) > toleranceFactor Then
                    Throw New Exception("Mismatch in copay amount")
                ElseIf Math.Abs(_billingdto.TotDeduct - deduct) > toleranceFactor Then
                    Throw New Exception("Mismatch in deduct amount")
                ElseIf Math.Abs(_billingdto.BMN_TOTTAX - taxamount) > toleranceFactor Then
                    Throw New Exception("Mismatch in tax amount")
                ElseIf Math.Abs(_billingdto.BMN_TOTTAXCH - chtxamount) > toleranceFactor Then
                    Throw New Exception("Mismatch in tax(CH) amount")
                ElseIf Math.Abs(_billingdto.BMN_TOTTAXCR - crtxamount) > toleranceFactor Then
                    Throw New Exception("Mismatch in tax(CR) amount")
                ElseIf Math.Abs(_billingdto.BMN_TAXSPLIT1 - splittax1amt) > toleranceFactor Then
                    Throw New Exception("Mismatch in tax(1) amount")
                ElseIf Math.Abs(_billingdto.BMN_TAXSPLIT2 - splittax2amt) > toleranceFactor Then
                    Throw New Exception("Mismatch in tax(2) amount")
                ElseIf Math.Abs(_billingdto.BMN_TAXSPLIT1CH - chsplittax1amt) > toleranceFactor Then
                    Throw New Exception("Mismatch in tax(CH1) amount")
                ElseIf Math.Abs(_billingdto.BMN_TAXSPLIT2CH - chsplittax2amt) > toleranceFactor Then
                    Throw New Exception("Mismatch in tax(CH2) amount")
                ElseIf Math.Abs(_billingdto.BMN_TAXSPLIT1CR - crsplittax1amt) > toleranceFactor Then
                    Throw New Exception("Mismatch in tax(CR1) amount")
                ElseIf Math.Abs(_billingdto.BMN_TAXSPLIT2CR - crsplittax2amt) > toleranceFactor Then
                    Throw New Exception("Mismatch in tax(CR2) amount")
                ElseIf Math.Abs(taxamount - (chtxamount + crtxamount)) > toleranceFactor Then
                    Throw New Exception("Mismatch in tax amount")
                ElseIf _billingdto.TotDeduct > 0 And _billingdto.billType = "I" Then
                    Throw New Exception("Deduct not allowed in IPcredit bill", New Exception("ValidationIPCredit"))
                ElseIf Not partpay = "Y" Then
                    ' The amount paid is counted from cash, card and cheque only. Payable 500 with
                    ' cash 300 and card 200 passes, and with cash 300 alone it fails. The check is
                    ' not applied when bmc_cancel is "P" or for bill types "I" and "O".
                    If Math.Abs(_billingdto.PatientPayable - (_billingdto.bmc_cash + _billingdto.bmc_card + _billingdto.bmc_cheque)) > toleranceFactor And
                       Not _billingdto.bmc_cancel = "P" And
                       Not _billingdto.billType = "I" And Not _billingdto.billType = "O" Then
                        ' For example, with partpay not "Y", payable 500.00 against cash 499.99
                        ' and no card or cheque differs by 0.01 and throws, unless bmc_cancel or
                        ' billType excludes the bill.
                        Throw New Exception("Mismatch in paid amount")
                    End If

                    ' IP-Credit doesnt have immediate cash transaction hence exclused on ly for IP Credit 
                End If
            End If

			' This line is reached only when SaveFrom is "HOLD" or when every check passed. The
			' header DTO, the line list and the advance list are passed on as received. The
			' returned string comes from the data layer.
			Return _billing.SaveBilling(_billingdto, _ListBilling, _ListAdvance, SaveFrom, vscslnoforconsldt, reason, opcreditcoll, isSettled, partpay, prSlno)

		Catch ex As Exception
			Throw
		End Try

	End Function

	''' <summary>
	''' bill_Date is passed as a String with no conversion here, so its format must be one the data
	''' layer accepts.
	''' </summary>
	Public Function Billing_GetDuplicateProcedure(ByVal pt_No As String, ByVal ip_No As String, ByVal bill_Date As String, ByVal pd_Code As String, _
 ByVal mh_Code As String) As DataTable
		' bill_Date is a String here, while CheckPatientOpVisitStatus and
		' GetDuplicateProcedureDetails take a Date. Any conversion for this method happens in the
		' caller.
		Dim _billingDAL As New BillingDAL
		Return _billingDAL.Billing_GetDuplicateProcedure(pt_No, ip_No, bill_Date, pd_Code, mh_Code)
	End Function

	''' <summary>
	''' ptno, mhcode and oucode are all Strings and are passed on in that order. Placing mhcode
	''' before oucode differs from Billing_GetBillDate, and a swap would not be caught at compile
	''' time.
	''' </summary>
	Public Function Billing_GetPatientTypeByPatientNo(ByVal ptno As String, ByVal mhcode As String, ByVal oucode As String) As DataTable
		Return _billing.Billing_GetPatientTypeByPatientNo(ptno, mhcode, oucode)
	End Function

	''' <summary>
	''' Here oucode comes before mhcode, the reverse of Billing_GetPatientTypeByPatientNo.
	''' </summary>
	Public Function Billing_GetBillDate(ByVal oucode As String, ByVal mhcode As String) As DataTable
		Return _billing.Billing_GetBillDate(oucode, mhcode)
	End Function

	''' <summary>
	''' slNo is the only key passed on. The count comes back inside a DataTable, not as a number.
	''' </summary>
	Public Function Billing_GetBProcedureCount(ByVal slNo As String) As DataTable
		Return _billing.Billing_GetBProcedureCount(slNo)
	End Function

	''' <summary>
	''' All optional filters default to empty strings and are forwarded in the same order.
	''' </summary>
	Public Function Billing_GetProcedureByPackage(ByVal mhcode As String, ByVal pkcode As String, Optional ByVal ipno As String = "", Optional ByVal schemeCode As String = "", Optional ByVal isPending As String = "", Optional ByVal itcode As String = "", Optional ByVal reqSlno As String = "") As DataTable
		' Both this method and GetPackageDetlsPending take mhcode and pkcode followed by optional
		' ipno and schemeCode. After that, this method takes itcode and reqSlno, while the other
		' takes rccode and paymentType.
		Return _billing.Billing_GetProcedureByPackage(mhcode, pkcode, ipno, schemeCode, isPending, itcode, reqSlno)
	End Function

	''' <summary>
	''' Calls the data layer's GetReferenceDoctor, whose name has no Billing_ prefix.
	''' </summary>
	Public Function Billing_GetReferenceDoctor(ByVal OuCode As String, Optional ByVal Searchval As String = "") As DataTable
		Return _billing.GetReferenceDoctor(Searchval)
	End Function

	''' <summary>
	''' The admitted status comes back as a String, not a Boolean. Any test on it must match the
	''' exact text the data layer returns.
	''' </summary>
	Public Function CheckPatientAdmittedStatus(ByVal Pt_No As String) As String
		Dim _billingDAL As New BillingDAL
		Return _billingDAL.CheckPatientAdmittedStatus(Pt_No)
	End Function

	''' <summary>
	''' billdate is a Date, so the caller must convert any text date before calling. Its position
	''' differs from GetVisitStatus, which takes ptno first.
	''' </summary>
	Public Function CheckPatientOpVisitStatus(ByVal billdate As Date, ByVal Pt_No As String, ByVal mhcode As String) As String
		Dim _billingDAL As New BillingDAL
		Return _billingDAL.CheckPatientOpVisitStatus(billdate, Pt_No, mhcode)
	End Function

	''' <summary>
	''' The bed number comes back inside a DataTable keyed only by ipno.
	''' </summary>
	Public Function GetAdmittedPatientBedNo(ByVal ipno As String) As DataTable
		Dim _billingDAL As New BillingDAL
		Return _billingDAL.GetAdmittedPatientBedNo(ipno)
	End Function

	''' <summary>
	''' The allowed percentage arrives as a DataTable, not a Decimal. GetPTWiseDiscCheck and
	''' GetDiscCheck take Decimal discount amounts instead.
	''' </summary>
	Public Function GetAllowedDiscountPercentage(ByVal uscode As String, ByVal mhcode As String) As DataTable
		Dim _billingDAL As New BillingDAL
		Return _billingDAL.GetAllowedDiscountPercentage(uscode, mhcode)
	End Function

	''' <summary>
	''' Takes no arguments, so the result cannot depend on any caller-supplied key.
	''' </summary>
	Public Function GetPackageApprovalStatus() As DataTable
		Dim _billingDAL As New BillingDAL
		Return _billingDAL.GetPackageApprovalStatus()
	End Function

	''' <summary>
	''' opdcode comes first and oucode second. Both are Strings.
	''' </summary>
	Public Function GetSameBillTypeStatus(ByVal opdcode As String, ByVal oucode As String) As DataTable
		Dim _billingDAL As New BillingDAL
		Return _billingDAL.GetSameBillTypeStatus(opdcode, oucode)
	End Function

	''' <summary>
	''' Takes oucode as its only key. GetNursparamDetails has the same single-argument shape.
	''' </summary>
	Public Function GetBillSettingsDetails(ByVal oucode As String) As DataTable
		Dim _billingDAL As New BillingDAL
		Return _billingDAL.GetBillSettingsDetails(oucode)
	End Function

	Public Function GetVisitBasedOpCreditDetails() As DataTable
		Dim _billingDAL As New BillingDAL
		Return _billingDAL.GetVisitBasedOpCreditDetails()
	End Function

	''' <summary>
	''' bmcCnt and pdCode are optional and default to empty strings. They keep their declared order
	''' when passed on.
	''' </summary>
	Public Function GetBillRefundDetails(ByVal bmcslno As String, Optional ByVal bmcCnt As String = "", Optional ByVal pdCode As String = "") As DataTable
		Dim _billingDAL As New BillingDAL
		Return _billingDAL.GetBillRefundDetails(bmcslno, bmcCnt, pdCode)
	End Function

	''' <summary>
	''' The lower-case method name matches the data-layer method it calls. pkcode is the only key.
	''' </summary>
	Public Function getpackname(ByVal pkcode As String) As DataTable
		Dim _billingDAL As New BillingDAL
		Return _billingDAL.getpackname(pkcode)
	End Function

	''' <summary>
	''' Neither parameter is marked ByVal, but Visual Basic passes both by value by default, just as
	''' in the methods that do spell it out.
	''' </summary>
	Public Function GetBillRefundRequestDetails(bmcslno As String, mhcode As String) As DataTable
		Dim _billingDAL As New BillingDAL
		Return _billingDAL.GetBillRefundRequestDetails(bmcslno, mhcode)
	End Function

	''' <summary>
	''' Takes the same three arguments as GetProcedureList. The results may differ, because a
	''' different data-layer method receives them.
	''' </summary>
	Public Function GetProcedureAliasList(ByVal MhCode As String, ByVal OuCode As String, Optional ByVal Searchval As String = "") As DataTable
		' The fourth data-layer argument is fixed to an empty string.
		Return _billing.GetProcedureAliasList(MhCode, OuCode, Searchval, "")
	End Function

	''' <summary>
	''' oucode is the only argument, and the result is a DataTable.
	''' </summary>
	Public Function GetNursparamDetails(ByVal oucode As String) As DataTable
		Dim _billingDAL As New BillingDAL
		Return _billingDAL.GetNursparamDetails(oucode)
	End Function

	Public Function CheckValidOpNumber(ByVal Pt_No As String) As String
		' Unlike the methods around it, this uses MedicineReturnDAL rather than BillingDAL.
		Dim _billingDAL As New MedicineReturnDAL
		Return _billingDAL.CheckValidOpNumber(Pt_No)
	End Function

	''' <summary>
	''' ptno comes first and the Date second, the reverse of CheckPatientOpVisitStatus, which takes
	''' billdate first.
	''' </summary>
	Public Function GetVisitStatus(ByVal ptno As String, ByVal billdate As Date, ByVal mhcode As String) As DataTable
		Dim _billingDAL As New BillingDAL
		Return _billingDAL.GetVisitStatus(ptno, billdate, mhcode)
	End Function

	''' <summary>
	''' The four String keys are passed on in this order: billno, mhcode, oucode, Pt_No. The serial
	''' number comes back as a String.
	''' </summary>
	Public Function GetLastBMCSLNO(ByVal billno As String, ByVal mhcode As String, ByVal oucode As String, ByVal Pt_No As String) As String
		Dim _billingDAL As New BillingDAL
		Return _billingDAL.GetLastBMCSLNO(billno, mhcode, oucode, Pt_No)
	End Function

	''' <summary>
	''' billdate is a String here, while GetCoPayDetailsFromPatInsurance takes a Date in third place
	''' and mhcode in second. The two signatures cannot be swapped.
	''' </summary>
	Public Function GetCoPayDetailsofIPFromPatInsurance(ByVal ptno As String, ByVal billdate As String, ByVal mhcode As String, Optional ByVal schemecode As String = "", Optional ByVal ipno As String = "", Optional ByVal ins_consult As String = "") As DataTable
		Return _billing.GetCoPayDetailsofIPFromPatInsurance(ptno, billdate, mhcode, schemecode, ipno, ins_consult)
	End Function

	''' <summary>
	''' insslno is the only key. The same single-key shape is used by GetPatientInsurance.
	''' </summary>
	Public Function GetCategoryWiseCopaymentDetails(ByVal insslno As String) As DataTable
		Return _billing.GetCategoryWiseCopaymentDetails(insslno)
	End Function

	''' <summary>
	''' moduleslno comes first, followed by pdcode and mhcode, all Strings.
	''' </summary>
	Public Function CheckDuplicateforRefundRequest(ByVal moduleslno As String, ByVal pdcode As String, ByVal mhcode As String) As DataTable
		Return _billing.CheckDuplicateforRefundRequest(moduleslno, pdcode, mhcode)
	End Function

	''' <summary>
	''' Takes the same four arguments as GetProcedurerefundAmount but calls a differently named
	''' data-layer method. The two results are not compared here.
	''' </summary>
	Public Function GetProcedurerefundAmountForSave(ByVal bmcslno As String, ByVal billtype As String, ByVal pdcode As String, ByVal mhcode As String) As DataTable
		Return _billing.GetProcedurerefundAmountForSave(bmcslno, billtype, pdcode, mhcode)
	End Function

	''' <summary>
	''' billtype is optional and empty by default. The three related cash-collected methods below
	''' take no billtype.
	''' </summary>
	Public Function GetCashCollectedStatusForDelete(ByVal bmcslno As String, ByVal mhcode As String, ByVal oucode As String, Optional ByVal billtype As String = "") As DataTable
		Return _billing.GetCashCollectedStatusForDelete(bmcslno, mhcode, oucode, billtype)
	End Function

	''' <summary>
	''' Same three keys as GetCashCollectedStatusForDelete, without billtype.
	''' </summary>
	Public Function GetCashCollectedStatusForRefundForDelete(ByVal bmcslno As String, ByVal mhcode As String, ByVal oucode As String) As DataTable
		Return _billing.GetCashCollectedStatusForRefundForDelete(bmcslno, mhcode, oucode)
	End Function

	''' <summary>
	''' bmcslno, mhcode and oucode are passed on in that order through the shared _billing.
	''' </summary>
	Public Function GetCashCollectedStatus(ByVal bmcslno As String, ByVal mhcode As String, ByVal oucode As String) As DataTable
		Return _billing.GetCashCollectedStatus(bmcslno, mhcode, oucode)
	End Function

	''' <summary>
	''' Same keys and order as GetCashCollectedStatus.
	''' </summary>
	Public Function GetCashCollectedStatusForRefund(ByVal bmcslno As String, ByVal mhcode As String, ByVal oucode As String) As DataTable
		Return _billing.GetCashCollectedStatusForRefund(bmcslno, mhcode, oucode)
	End Function

	''' <summary>
	''' The outlet comes back as a single String, while GetOutlets returns a DataTable.
	''' </summary>
	Public Function GetOutlet(ByVal oucode As String) As String
		Dim _billingDAL As New BillingDAL
		Return _billingDAL.GetOutlet(oucode)
	End Function

    ''' <summary>
    ''' mainptno is the only key. The parameter has no ByVal marker and is still passed by value.
    ''' </summary>
    Public Function GetLinkedPatient(mainptno As String) As DataTable
        Dim _Objbilling As New BillingDAL
        Return _Objbilling.GetLinkedPatient(mainptno)
    End Function

    ''' <summary>
    ''' printcount is handed over as given. This layer does not read the stored count through
    ''' GetPrintCount first.
    ''' </summary>
    Public Function UpdateBillForPrint(ByVal bmcslno As String, ByVal printcount As Integer) As Boolean
		Return _billing.UpdateBillForPrint(bmcslno, printcount)
	End Function

	''' <summary>
	''' Returns an Integer, unlike UpdateBillForPrint, which returns a Boolean.
	''' </summary>
	Public Function GetPrintCount(ByVal bmcslno As String) As Integer
		Dim _billingDAL As New BillingDAL
		Return _billingDAL.GetPrintCount(bmcslno)
	End Function
	''' <summary>
	''' BmcSlNo is the only key.
	''' </summary>
	Public Function GetNewBillData(ByVal BmcSlNo As String) As DataTable
		Dim _billingDAL As New BillingDAL
		Return _billingDAL.GetNewBillData(BmcSlNo)
	End Function

	''' <summary>
	''' The available discount is returned as a String, so callers convert it before doing
	''' arithmetic.
	''' </summary>
	Public Function GetAvailablePatientAvailableDiscount(ByVal Pt_No As String) As String
		Dim _billingDAL As New BillingDAL
		Return _billingDAL.GetAvailablePatientAvailableDiscount(Pt_No)
	End Function

	''' <summary>
	''' Both discount amounts are Decimals, so callers convert any text before calling. GetDiscCheck
	''' takes the same three arguments plus a transaction date.
	''' </summary>
	Public Function GetPTWiseDiscCheck(ByVal p_patno As String, ByVal p_prevdisc As Decimal, ByVal p_curdisc As Decimal) As String
		Dim _billingDAL As New BillingDAL
		Return _billingDAL.GetPTWiseDiscCheck(p_patno, p_prevdisc, p_curdisc)
	End Function

	''' <summary>
	''' p_transdt is a Date placed after the two Decimal amounts.
	''' </summary>
	Public Function GetDiscCheck(ByVal p_patno As String, ByVal p_prevdisc As Decimal, ByVal p_curdisc As Decimal, ByVal p_transdt As Date) As String
		Dim _billingDAL As New BillingDAL
		Return _billingDAL.GetDiscCheck(p_patno, p_prevdisc, p_curdisc, p_transdt)
	End Function

	''' <summary>
	''' Keyed by bill serial and hospital code. The total comes back as a String.
	''' </summary>
	Public Function GetTotPrevDiscAmt(ByVal bmcslno As String, ByVal mhcode As String) As String
		Dim _billingDAL As New BillingDAL
		Return _billingDAL.GetTotPrevDiscAmt(bmcslno, mhcode)
	End Function

	''' <summary>
	''' Has the same shape as GetTotPrevDiscAmt but reads through the refund-specific data-layer
	''' method.
	''' </summary>
	Public Function GetTotPrevDiscAmtOfBillRefund(ByVal bmcslno As String, ByVal mhcode As String) As String
		Dim _billingDAL As New BillingDAL
		Return _billingDAL.GetTotPrevDiscAmtOfBillRefund(bmcslno, mhcode)
	End Function

	''' <summary>
	''' rccode, pdcode and mhcode are all required here. GetRateByRoomCategory takes the same first
	''' two and makes mhcode optional.
	''' </summary>
	Public Function GetIPProcRate(rccode As String, pdcode As String, mhcode As String) As DataTable
		Dim _billingDAL As New BillingDAL
		Return _billingDAL.GetIPProcRate(rccode, pdcode, mhcode)
	End Function

	''' <summary>
	''' The five String keys are passed on in order. paymentMode comes fourth and pkcode last.
	''' </summary>
	Public Function GetPackageSchemeDetails(rccode As String, pdcode As String, sccode As String, paymentMode As String, pkcode As String) As DataTable
		Dim _billingDAL As New BillingDAL
		Return _billingDAL.GetPackageSchemeDetails(rccode, pdcode, sccode, paymentMode, pkcode)
	End Function

	''' <summary>
	''' Returns a String status for a whole bill. CheckSampleCollectedStatus adds optional
	''' procedure, patient, outlet and count filters.
	''' </summary>
	Public Function GetSampleCollectedProcedureStatus(ByVal bmcslno As String, ByVal mhcode As String) As String
		Dim _billingDAL As New BillingDAL
		Return _billingDAL.GetSampleCollectedProcedureStatus(bmcslno, mhcode)
	End Function

	''' <summary>
	''' cucode comes before mhcode. Any credit-limit figures arrive as rows, not as a number.
	''' </summary>
	Public Function GetCreditlimtCustomer(ByVal cucode As String, ByVal mhcode As String) As DataTable
		Return _billing.GetCreditlimtCustomer(cucode, mhcode)
	End Function

	''' <summary>
	''' Its argument order starts with bmcslno, while CheckSampleCollectionStatus starts with
	''' pdcode. Callers must not mix the two orders.
	''' </summary>
	Public Function CheckSampleCollectedStatus(ByVal bmcslno As String, ByVal mhcode As String, Optional ByVal pdCode As String = "", Optional ByVal ptNo As String = "", Optional ByVal ouCode As String = "", Optional ByVal bmcCnt As String = "") As String
		Dim _billingDAL As New BillingDAL
		Return _billingDAL.CheckSampleCollectedStatus(bmcslno, mhcode, pdCode, ptNo, ouCode, bmcCnt)
	End Function

	''' <summary>
	''' The rate comes back as a String, so callers must parse it before using it as an amount.
	''' </summary>
	Public Function GetHospitalRateByProcedure(ByVal mhcode As String, ByVal oucode As String, ByVal itcode As String) As String
		Return _billing.GetHospitalRateByProcedure(mhcode, oucode, itcode)
	End Function

	''' <summary>
	''' visitdate is a DateTime, and vscSlno and ipNo default to empty strings.
	''' </summary>
	Public Function GetRPInsslno(ByVal visitdate As DateTime, ByVal ptno As String, ByVal mhcode As String, Optional ByVal vscSlno As String = "", Optional ByVal ipNo As String = "") As DataTable
		Dim _billingDAL As New BillingDAL
		Return _billingDAL.GetRPInsslno(visitdate, ptno, mhcode, vscSlno, ipNo)
	End Function

	''' <summary>
	''' cuCode is the only key. The answer comes back as a String.
	''' </summary>
	Public Function VisitReqForCustomer(cuCode As String) As String
		Dim _billingDAL As New BillingDAL
		Return _billingDAL.VisitReqForCustomer(cuCode)
	End Function

	''' <summary>
	''' Returns an Integer count keyed by patient, Date and hospital code.
	''' </summary>
	Public Function GetPatientVisitCount(ByVal ptNo As String, ByVal dtVisit As Date, ByVal mhCode As String) As Integer
		Dim _billingDAL As New BillingDAL
		Return _billingDAL.GetPatientVisitCount(ptNo, dtVisit, mhCode)
	End Function

	''' <summary>
	''' Takes no arguments and returns a DataTable.
	''' </summary>
	Public Function GetVisitReqFromOpparm() As DataTable
		Dim _billingDAL As New BillingDAL
		Return _billingDAL.GetVisitReqFromOpparm()
	End Function

	''' <summary>
	''' strStatus defaults to "N" here and in GetPatientLastVisitDetails, so leaving it out is not
	''' the same as passing an empty string.
	''' </summary>
	Public Function GetPatientVisitDetails(ByVal ptNo As String, ByVal dtVisit As Date, ByVal mhCode As String, Optional ByVal doCode As String = "", Optional ByVal strStatus As String = "N") As DataTable
		Dim _billingDAL As New BillingDAL
		Return _billingDAL.GetPatientVisitDetails(ptNo, dtVisit, mhCode, doCode, strStatus)
	End Function

	''' <summary>
	''' Has the same signature and defaults as GetPatientVisitDetails but calls a different
	''' data-layer method.
	''' </summary>
	Public Function GetPatientLastVisitDetails(ByVal ptNo As String, ByVal dtVisit As Date, ByVal mhCode As String, Optional ByVal doCode As String = "", Optional ByVal strStatus As String = "N") As DataTable
		Dim _billingDAL As New BillingDAL
		Return _billingDAL.GetPatientLastVisitDetails(ptNo, dtVisit, mhCode, doCode, strStatus)
	End Function
    ''' <summary>
    ''' mhcode is the only key.
    ''' </summary>
    Public Function GetAccountPostDetails(mhcode As String) As DataTable
        Dim _billingDAL As New BillingDAL
        Return _billingDAL.GetAccountPostDetails(mhcode)

    End Function

    ''' <summary>
    ''' oucode, mhcode and opcslno are passed on in that order.
    ''' </summary>
    Public Function GetConBillDetlsForAccountPost(oucode As String, mhcode As String, opcslno As String ) As DataTable
        Dim _billingDAL As New BillingDAL
        Return _billingDAL.GetConBillDetlsForAccountPost(oucode, mhcode, opcslno)

    End Function

    ''' <summary>
    ''' Has the same shape as GetConBillDetlsForAccountPost, with ptno in place of opcslno.
    ''' </summary>
    Public Function GetDischargeBilldetlsForAccountPost(oucode As String, mhcode As String, ptno As String) As DataTable
        Dim _billingDAL As New BillingDAL
        Return _billingDAL.GetDischargeBilldetlsForAccountPost(oucode, mhcode, ptno)

    End Function


    Public Function GetCoperBasedOnCategory(insSlno As String, pdCode As String) As DataTable
        Dim _opbilling As Cylaza.Sysatro.CAS.SqlDataLayer.OPBillDAL = New Cylaza.Sysatro.CAS.SqlDataLayer.OPBillDAL()
        Dim _billingdal As New BillingDAL
        Return _billingdal.GetCoperBasedOnCategory(insSlno, pdCode)
    End Function

	''' <summary>
	''' billDate is a Date. bmcSlno is optional and empty by default.
	''' </summary>
	Public Function GetDuplicateProcedureDetails(ByVal billDate As Date, ByVal ptno As String, ByVal pdCode As String, ByVal mhcode As String, Optional ByVal bmcSlno As String = "") As DataTable
		Dim _billingDAL As New BillingDAL
		Return _billingDAL.GetDuplicateProcedureDetails(billDate, ptno, pdCode, mhcode, bmcSlno)
	End Function

	''' <summary>
	''' Has exactly the same signature as GetPendingPackageDetails but calls a different data-layer
	''' method.
	''' </summary>
	Public Function GetPackageDetlsPending(mhcode As String, pkcode As String, Optional ipno As String = "", Optional schemeCode As String = "", Optional isPendingList As String = "", Optional rccode As String = "", Optional paymentType As String = "") As DataTable
		Return _billing.GetPackageDetlsPending(mhcode, pkcode, ipno, schemeCode, isPendingList, rccode, paymentType)
	End Function

	''' <summary>
	''' Shares GetPackageDetlsPending's argument list and order.
	''' </summary>
	Public Function GetPendingPackageDetails(mhcode As String, pkcode As String, Optional ipno As String = "", Optional schemeCode As String = "", Optional isPendingList As String = "", Optional rccode As String = "", Optional paymentType As String = "") As DataTable
		Return _billing.GetPendingPackageDetails(mhcode, pkcode, ipno, schemeCode, isPendingList, rccode, paymentType)
	End Function

	''' <summary>
	''' Both filters are optional and default to empty strings.
	''' </summary>
	Public Function GetDoctorListForPackage(Optional ByVal DoCode As String = "", Optional ByVal DocName As String = "") As DataTable
		Return _billing.GetDoctorListForPackage(DoCode, DocName)
	End Function

	''' <summary>
	''' Every argument is optional, so a call with none passes three empty strings.
	''' </summary>
	Public Function GetPackageBillingDetails(Optional bmcslno As String = "", Optional ByVal mhcode As String = "", Optional ByVal ouCode As String = "") As DataTable
		Return _billing.GetPackageBillingDetails(bmcslno, mhcode, ouCode)
	End Function

	''' <summary>
	''' ipop comes first and bmdDate, a Date, comes last. The payment type comes back as a String.
	''' </summary>
	Public Function GetPaymentTypeAccordingToVisit(ByVal ipop As String, ByVal ptno As String, ByVal mhCode As String, ByVal bmdDate As Date) As String
		Dim _billingDAL As New BillingDAL
		Return _billingDAL.GetPaymentTypeAccordingToVisit(ipop, ptno, mhCode, bmdDate)
	End Function

	''' <summary>
	''' usCode comes before phCode. The answer is a String.
	''' </summary>
	Public Function GetPaymentChangeType(ByVal usCode As String, ByVal phCode As String) As String
		Dim _billingDAL As New BillingDAL
		Return _billingDAL.GetPaymentChangeType(usCode, phCode)
	End Function

	''' <summary>
	''' opcslno has no ByVal marker but is passed by value like sFrom.
	''' </summary>
	Public Function CheckConsolidateStatus(opcslno As String, ByVal sFrom As String) As String
		Dim _billingDAL As New BillingDAL
		Return _billingDAL.CheckConsolidateStatus(opcslno, sFrom)
	End Function

	''' <summary>
	''' reqQty and reqRate are Decimals placed after the two String keys.
	''' </summary>
	Public Function CheckCancelPrCheck(prslno As String, pdCode As String, reqQty As Decimal, reqRate As Decimal) As String
		Dim _billingDAL As New BillingDAL
		Return _billingDAL.CheckCancelPrCheck(prslno, pdCode, reqQty, reqRate)
	End Function

	''' <summary>
	''' All five keys are required Strings. ip is passed fourth.
	''' </summary>
	Public Function GetProcedureDetails(pdCode As String, mhCode As String, scCode As String, ip As String, rcCode As String) As DataTable
		Dim _billingDAL As New BillingDAL
		Return _billingDAL.GetProcedureDetails(pdCode, mhCode, scCode, ip, rcCode)
	End Function

    ''' <summary>
    ''' Only vscslno is required. The other three default to empty strings.
    ''' </summary>
    Public Function GetRefhospitaldoctor(vscslno As String, Optional ByVal mhCode As String = "", Optional ptno As String = "", Optional doCode As String = "") As DataTable
        Dim _billingDAL As New BillingDAL
        Return _billingDAL.GetRefhospitaldoctor(vscslno, mhCode, ptno, doCode)
    End Function

	''' <summary>
	''' dShiftDate is a Date and comes before the user and hospital codes.
	''' </summary>
	Public Function CheckUserShift(dShiftDate As Date, usCode As String, mhCode As String) As String
        Dim _billingDAL As New BillingDAL
		Return _billingDAL.CheckUserShift(dShiftDate, usCode, mhCode)
	End Function

	''' <summary>
	''' pdCode comes before mhCode.
	''' </summary>
	Public Function ProcedureWiseDiscount(pdCode As String, mhCode As String) As DataTable
		Dim _billingDAL As New BillingDAL
		Return _billingDAL.ProcedureWiseDiscount(pdCode, mhCode)
	End Function

    Public Function GetOutlets(ByVal MHoCode As String) As DataTable
		' The second data-layer argument is fixed to "O".
		Return _billing.GetOutlets(MHoCode, "O")
	End Function
    ''' <summary>
    ''' The hospital code is the only key.
    ''' </summary>
    Public Function GetCounter(ByVal MHoCode As String) As DataTable
		Return _billing.GetCounter(MHoCode)
	End Function
    ''' <summary>
    ''' HoCode is the only key.
    ''' </summary>
    Public Function GetHospital(ByVal HoCode As String) As DataTable
		Return _billing.GetHospital(HoCode)
	End Function
    Public Function RetrieveAsDt(ByVal _filter As String, chk As String) As DataTable
        ' Forwards to GetPatientBillAsDt. The name here differs from the data-layer name.
        Return _billing.GetPatientBillAsDt(_filter, chk)
    End Function
    ''' <summary>
    ''' stauts and _CancelReason default to empty strings when omitted.
    ''' </summary>
    Public Function BL_PendRequisitionCancel(ByVal _prslno As String, Optional stauts As String = "", Optional _CancelReason As String = "") As String
        Return _billing.BL_PendRequisitionCancel(_prslno, stauts, _CancelReason)
    End Function
    ''' <summary>
    ''' The previous and current discount amounts default to 0 when left out. Every argument is
    ''' forwarded in the same order.
    ''' </summary>
    Public Function Bl_BillCancel(ByVal bmc_slno As String, ByVal usercode As String, ByVal remarks As String, ByVal ptno As String, Optional ByVal ptprevDiscAmt As Decimal = 0, Optional ByVal ptcurrentDiscamt As Decimal = 0, Optional ByVal discptno As String = "", Optional ByVal sccode As String = "", Optional ByVal insslno As String = "", Optional ByVal billno As String = "", Optional ByVal opcreditcoll As String = "") As String
        Return _billing.Bl_BillCancel(bmc_slno, usercode, remarks, ptno, ptprevDiscAmt, ptcurrentDiscamt, discptno, sccode, insslno, billno, opcreditcoll)
    End Function
    ''' <summary>
    ''' erx is a Boolean that defaults to False, and ipno and mhcode default to empty strings.
    ''' </summary>
    Public Function BL_Patientinfo(ByVal ptno As String, Optional ByVal ipno As String = "", Optional erx As Boolean = False, Optional ByVal mhcode As String = "") As DataTable
        Return _billing.BL_Patientinfo(ptno, ipno, erx, mhcode)
    End Function
    ''' <summary>
    ''' slno and mhcode are required. pdCode, sAliasbased and pcCode are optional empty strings.
    ''' </summary>
    Public Function BL_Procedure(ByVal slno As String, ByVal mhcode As String, Optional ByVal pdCode As String = "", Optional ByVal sAliasbased As String = "", Optional ByVal pcCode As String = "") As DataTable
        Return _billing.BL_Procedure(slno, mhcode, pdCode, sAliasbased, pcCode)
    End Function
    ''' <summary>
    ''' pdcode comes before prslno.
    ''' </summary>
    Public Function BL_RequestedStatusByProcedure(ByVal pdcode As String, ByVal prslno As String) As DataTable
        Return _billing.BL_RequestedStatusByProcedure(pdcode, prslno)
    End Function
    ''' <summary>
    ''' prodesc is the only argument.
    ''' </summary>
    Public Function BL_CommonProcedure(ByVal prodesc As String) As DataTable
        Return _billing.BL_CommonProcedure(prodesc)
    End Function
    ''' <summary>
    ''' Mprocode has no ByVal marker but is passed by value.
    ''' </summary>
    Public Function BL_CommonProcdetail(Mprocode As String, ByVal mhcode As String, ByVal oucode As String) As DataTable
        Return _billing.BL_CommonProcdetail(Mprocode, mhcode, oucode)

    End Function
    ''' <summary>
    ''' The filter string is passed through without being built or checked here.
    ''' </summary>
    Public Function BL_DashBoard(ByVal _filter As String) As DataTable
        Return _billing.BL_DashBoard(_filter)
    End Function
    ''' <summary>
    ''' oucode is the only key.
    ''' </summary>
    Public Function GetOPD(ByVal oucode As String) As DataTable
        Return _billing.GetOPD(oucode)
    End Function
    ''' <summary>
    ''' sAliasbased is optional and empty by default.
    ''' </summary>
    Public Function BL_BilledDetails(ByVal bmcslno As String, Optional ByVal sAliasbased As String = "") As DataTable
        Return _billing.BL_BilledDetails(bmcslno, sAliasbased)
    End Function
    ''' <summary>
    ''' screen is the only key.
    ''' </summary>
    Public Function GetMandatoryFieldList(ByVal screen As String) As DataTable
        Return _billing.GetMandatoryFieldList(screen)
    End Function
    ''' <summary>
    ''' The four Strings are passed on in order, and the data layer's String result is returned.
    ''' </summary>
    Public Function BL_InsertRemarks(ByVal slno As String, ByVal usercode As String, ByVal remarks As String, ByVal ptno As String) As String
        Return _billing.BL_InsertRemarks(slno, usercode, remarks, ptno)
    End Function

    ''' <summary>
    ''' Takes thirteen arguments: six required and seven optional. All are passed on in declared
    ''' order, so a new argument must be added in the same place in both calls.
    ''' </summary>
    Public Function Billing_GetProcedureByScheme(ByVal mhcode As String, ByVal oucode As String, ByVal schemecode As String, ByVal ipop As String, ByVal schemeonly As String, ByVal outletwiseitem As String, Optional ByVal rccode As String = "", Optional ByVal pccode As String = "", Optional ByVal searchval As String = "", Optional ByVal aliasbased As String = "", Optional categryselection As String = "", Optional cItemStatus As String = "", Optional schemeName As String = "") As DataTable
        Return _billing.Billing_GetProcedureByScheme(mhcode, oucode, schemecode, ipop, schemeonly, outletwiseitem, rccode, pccode, searchval, aliasbased, categryselection, cItemStatus, schemeName)
    End Function

    ''' <summary>
    ''' Takes the same six required arguments as Billing_GetProcedureByScheme but only searchval as
    ''' an option.
    ''' </summary>
    Public Function Billing_GetProcedureBySchemeForAlias(ByVal mhcode As String, ByVal oucode As String, ByVal schemecode As String, ByVal ipop As String, ByVal schemeonly As String, ByVal outletwiseitem As String, Optional ByVal searchval As String = "") As DataTable
        Return _billing.Billing_GetProcedureBySchemeForAlias(mhcode, oucode, schemecode, ipop, schemeonly, outletwiseitem, searchval)
    End Function

    ''' <summary>
    ''' Has the same signature as the alias variant above but reads through the category-specific
    ''' data-layer method.
    ''' </summary>
    Public Function Billing_GetProcedureBySchemeForCategory(ByVal mhcode As String, ByVal oucode As String, ByVal schemecode As String, ByVal ipop As String, ByVal schemeonly As String, ByVal outletwiseitem As String, Optional ByVal searchval As String = "") As DataTable
        Return _billing.Billing_GetProcedureBySchemeForCategory(mhcode, oucode, schemecode, ipop, schemeonly, outletwiseitem, searchval)
    End Function

    ''' <summary>
    ''' billdate is a String here, as in GetCoPayDetailsofIPFromPatInsurance.
    ''' </summary>
    Public Function BL_InsuranceDetails(ByVal ptno As String, ByVal billdate As String, ByVal mhcode As String, Optional ByVal sccode As String = "", Optional ByVal insslno As String = "") As DataTable
        Return _billing.BL_InsuranceDetails(ptno, billdate, mhcode, sccode, insslno)
    End Function
    ''' <summary>
    ''' Takes only a patient number and returns a String. BL_FindDisIpNo and GetAdmitIpNo have the
    ''' same shape but call different data-layer methods.
    ''' </summary>
    Public Function BL_FindIpNo(ByVal ptno As String) As String
        Return _billing.BL_FindIpNo(ptno)
    End Function
    ''' <summary>
    ''' GetSchemeDiscount takes the same five keys in the same order.
    ''' </summary>
    Public Function GetSchemeRate(ByVal sccode As String, ByVal billtype As String, ByVal rccode As String, ByVal pdcode As String, ByVal mhcode As String) As String
        Return _billing.GetSchemeRate(sccode, billtype, rccode, pdcode, mhcode)
    End Function
	''' <summary>
	''' Has the same argument list as GetSchemeRate. The discount comes back as a String.
	''' </summary>
	Public Function GetSchemeDiscount(ByVal sccode As String, ByVal billtype As String, ByVal rccode As String, ByVal pdcode As String, ByVal mhcode As String) As String
		Return _billing.GetSchemeDiscount(sccode, billtype, rccode, pdcode, mhcode)
	End Function
    ''' <summary>
    ''' The bill number comes before the outlet code.
    ''' </summary>
    Public Function GetPrevBmcSlNo(v_billNo As String, v_oucode As String) As String
        Return _billing.GetPrevBmcSlNo(v_billNo, v_oucode)
    End Function
	''' <summary>
	''' The refund amount comes back as a String.
	''' </summary>
	Public Function GetRefundAmount(ByVal bmcslno As String) As String
		Return _billing.GetRefundAmount(bmcslno)
	End Function

	''' <summary>
	''' The percentage comes back as a String keyed by rpcslno.
	''' </summary>
	Public Function GetCopayPercentage(ByVal rpcslno As String) As String
		Return _billing.GetCopayPercentage(rpcslno)
	End Function


	''' <summary>
	''' billdate is a Date here and ipno is optional.
	''' </summary>
	Public Function BL_PatientinfoBilling(ByVal ptno As String, ByVal billdate As Date, Optional ByVal ipno As String = "") As DataTable
		Return _billing.BL_PatientinfoBilling(ptno, billdate, ipno)
	End Function

	''' <summary>
	''' Takes GetSchemeRate's five keys plus an optional ipop, and returns a DataTable.
	''' </summary>
	Public Function GetCopayWithScheme(ByVal sccode As String, ByVal billtype As String, ByVal rccode As String, ByVal pdcode As String, ByVal mhcode As String, Optional ByVal ipop As String = "") As DataTable
		Return _billing.GetCopayWithScheme(sccode, billtype, rccode, pdcode, mhcode, ipop)
	End Function

	''' <summary>
	''' ipno comes before mhcode.
	''' </summary>
	Public Function GetShiftedRoomCategory(ByVal ipno As String, ByVal mhcode As String) As DataTable
		Return _billing.GetShiftedRoomCategory(ipno, mhcode)
	End Function

	''' <summary>
	''' mhcode is optional here, while GetIPProcRate requires it.
	''' </summary>
	Public Function GetRateByRoomCategory(ByVal rccode As String, ByVal pdcode As String, Optional ByVal mhcode As String = "") As DataTable
		Return _billing.GetRateByRoomCategory(rccode, pdcode, mhcode)
	End Function

	''' <summary>
	''' Takes nine arguments, with billdate as a Date in third place. The six trailing options all
	''' default to empty strings.
	''' </summary>
	Public Function GetCoPayDetailsFromPatInsurance(ByVal ptno As String, ByVal mhcode As String, ByVal billdate As Date, Optional ByVal sccode As String = "", _
	  Optional ByVal insslno As String = "", Optional ByVal flag As String = "", Optional ByVal vscslno As String = "", Optional ByVal ipop As String = "", Optional ByVal ins_consult As String = "") As DataTable
		Return _billing.GetCoPayDetailsFromPatInsurance(ptno, mhcode, billdate, sccode, insslno, flag, vscslno, ipop, ins_consult)
	End Function
    ''' <summary>
    ''' bmcslno comes before HoCode.
    ''' </summary>
    Public Function GetSchemeDetailsForDiscPatient(ByVal bmcslno As String, ByVal HoCode As String) As DataTable
        Return _billing.GetSchemeDetailsForDiscPatient(bmcslno, HoCode)
    End Function

    ''' <summary>
    ''' Has the same shape as BL_FindIpNo but calls a different data-layer method.
    ''' </summary>
    Public Function BL_FindDisIpNo(ByVal ptno As String) As String
        Return _billing.BL_FindDisIpNo(ptno)
    End Function
    ''' <summary>
    ''' pt_no comes before mhCode.
    ''' </summary>
    Public Function GetInsuranceDetlForPendingPt(ByVal pt_no As String, ByVal mhCode As String) As DataTable
        Return _billing.GetInsuranceDetlForPendingPt(pt_no, mhCode)
    End Function

    ''' <summary>
    ''' usCode comes before mhCode, and the rights come back as a DataTable.
    ''' </summary>
    Public Function BL_USERDISCRIGHT(ByVal usCode As String, ByVal mhCode As String) As DataTable
        Return _billing.BL_USERDISCRIGHT(usCode, mhCode)
    End Function
    ''' <summary>
    ''' The deduction comes back as a String.
    ''' </summary>
    Public Function GetConsultaionDeductByProcedure(ByVal mhcode As String, ByVal oucode As String, ByVal pdcode As String) As String
        Return _billing.GetConsultaionDeductByProcedure(mhcode, oucode, pdcode)
    End Function
    ''' <summary>
    ''' ptNo and sPatname are optional empty strings, so passing only ouCode is valid.
    ''' </summary>
    Public Function GetHoldBillDetails(ByVal ouCode As String, Optional ByVal ptNo As String = "", Optional ByVal sPatname As String = "") As DataTable
        Return _billing.GetHoldBillDetails(ouCode, ptNo, sPatname)
    End Function
    ''' <summary>
    ''' sAliasbased is optional. BL_BilledDetails takes the same option.
    ''' </summary>
    Public Function LoadHoldBillDetails(bmnSlno As String, Optional sAliasbased As String = "") As DataTable
        Return _billing.LoadHoldBillDetails(bmnSlno, sAliasbased)
    End Function
    ''' <summary>
    ''' vscSlno, ipNo and mhCode are passed on in that order.
    ''' </summary>
    Public Function SchemeDetailsForPatient(ByVal vscSlno As String, ByVal ipNo As String, ByVal mhCode As String) As DataTable
        Return _billing.SchemeDetailsForPatient(vscSlno, ipNo, mhCode)
    End Function
    ''' <summary>
    ''' insSlno is the only key.
    ''' </summary>
    Public Function GetPatientInsurance(ByVal insSlno As String) As DataTable
        Return _billing.GetPatientInsurance(insSlno)
    End Function
    ''' <summary>
    ''' The discharge status comes back as a DataTable, not a String.
    ''' </summary>
    Public Function CheckDischargeStatus(ByVal ipNo As String) As DataTable
        Return _billing.CheckDischargeStatus(ipNo)
    End Function

    Public Function GetPendingMedicines(ByVal VisitNo As String, ByVal Patno As String) As Integer
        ' Forwards to LoadPendingMedicines and returns its Integer result.
        Return _billing.LoadPendingMedicines(VisitNo, Patno)
    End Function

    ''' <summary>
    ''' Takes a single String and returns a String, the same shape as GetOPTaxRqrdParam.
    ''' </summary>
    Public Function GetIPTaxRqrdParam(ipno As String) As String
        Return _billing.GetIPTaxRqrdParam(ipno)
    End Function
    ''' <summary>
    ''' Its parameter is also named ipno and is passed on unchanged.
    ''' </summary>
    Public Function GetOPTaxRqrdParam(ipno As String) As String
        Return _billing.GetOPTaxRqrdParam(ipno)
    End Function
    ''' <summary>
    ''' pcCode is optional. The other four keys are required.
    ''' </summary>
    Public Function GetPendingRequestItemDetails(ptNo As String, oucode As String, prSlNo As String, ptTtype As String, Optional pcCode As String = "") As DataTable
        Return _billing.GetPendingRequestItemDetails(ptNo, oucode, prSlNo, ptTtype, pcCode)
    End Function
    ''' <summary>
    ''' MHoCode comes before UserCode.
    ''' </summary>
    Public Function GetUserWiseOutlets(ByVal MHoCode As String, ByVal UserCode As String) As DataTable
        Return _billing.GetUserWiseOutlets(MHoCode, UserCode)
    End Function
	''' <summary>
	''' The Boolean from the data layer is returned with no exception raised on False.
	''' </summary>
	Public Function DeleteHoldBillDetails(Slno As String, Ptno As String) As Boolean
		Return _billing.DeleteHoldBillDetails(Slno, Ptno)
	End Function
	''' <summary>
	''' The filter is optional and empty by default.
	''' </summary>
	Public Function GetPackageDetailsByPatientID(Optional ByVal sFilterConditions As String = "") As DataTable
		Return _billing.GetPackageDetailsByPatientID(sFilterConditions)
	End Function
	''' <summary>
	''' bmcslno is the only key.
	''' </summary>
	Public Function GetProcedureDetailsByPatientID(bmcslno As String) As DataTable
		Return _billing.GetProcedureDetailsByPatientID(bmcslno)
	End Function
	''' <summary>
	''' The whole list goes to a new BillingDAL in one call. Its items are not checked here.
	''' </summary>
	Public Function SavePackageUpdateEntry(PackageList As List(Of PackageUpdateDto)) As Boolean
		Dim _billingdal As New BillingDAL
		Return _billingdal.SavePackageUpdateEntry(PackageList)
	End Function
	''' <summary>
	''' bmcSlno comes before ptno. A new BillingDAL is built for each call.
	''' </summary>
	Public Function GetLabRequestDetails(bmcSlno As String, ptno As String) As DataTable
		Dim billdalay As New BillingDAL

		Return billdalay.GetLabRequestDetails(bmcSlno, ptno)
	End Function

#End Region
#Region "Patient Bill Refund"

	''' <summary>
	''' The filter is optional and passed through as text.
	''' </summary>
	Public Function GetDoctors(Optional ByVal sFilterConditions As String = "") As DataTable
		Return _billing.GetDoctors(sFilterConditions)
	End Function

	''' <summary>
	''' HoCode is the only key.
	''' </summary>
	Public Function GetProcedures(ByVal HoCode As String) As DataTable
		Return _billing.GetProcedures(HoCode)
	End Function
	''' <summary>
	''' frmVal is ByRef. A change to it reaches the caller only if the data layer also takes it
	''' ByRef.
	''' </summary>
	Public Function GetPatientBill(ByRef frmVal As String, ByVal toVal As String, ByVal mhcode As String) As DataTable
		Return _billing.GetPatientBill(frmVal, toVal, mhcode)
	End Function
	''' <summary>
	''' bmddate is a Date in second place. The other four keys are Strings.
	''' </summary>
	Public Function GetBillDetail(ByVal bmno As String, ByVal bmddate As Date, ByVal oucode As String, ByVal cncode As String, ByVal bmccacr As String) As DataTable
		Return _billing.GetBillDetail(bmno, bmddate, oucode, cncode, bmccacr)
	End Function

	''' <summary>
	''' bccode is the only key, and the date comes back as a String.
	''' </summary>
	Public Function GetRefundDate(ByVal bccode As String) As String
		Return _billing.GetRefundDate(bccode)
	End Function

	''' <summary>
	''' The three Strings are passed on in order, and a String number is returned.
	''' </summary>
	Public Function GetLabRefundNo(ByVal bmcacr As String, ByVal cncode As String, ByVal blcbillno As String) As String
		Return _billing.GetLabRefundNo(bmcacr, cncode, blcbillno)
	End Function
	''' <summary>
	''' ptno comes before mhcode.
	''' </summary>
	Public Function GetRefundDueAmount(ByVal ptno As String, ByVal mhcode As String) As String
		Return _billing.GetRefundDueAmount(ptno, mhcode)
	End Function
	''' <summary>
	''' finyear comes before mhcode.
	''' </summary>
	Public Function GetLabRefundSlNo(ByVal finyear As String, ByVal mhcode As String) As String
		Return _billing.GetLabRefundSlNo(finyear, mhcode)
	End Function
	''' <summary>
	''' bmcslno comes before oucode.
	''' </summary>
	Public Function GetBillItem(ByVal bmcslno As String, ByVal oucode As String) As DataTable
		Return _billing.GetBillItem(bmcslno, oucode)
	End Function

	''' <summary>
	''' Takes GetBillItem's keys plus a Date and an optional opcslno.
	''' </summary>
	Public Function GetBillItemForLabBilling(ByVal bmcslno As String, ByVal oucode As String, ByVal billdate As Date, Optional opcslno As String = "") As DataTable
		Return _billing.GetBillItemForLabBilling(bmcslno, oucode, billdate, opcslno)
	End Function
	''' <summary>
	''' oucode is the only key.
	''' </summary>
	Public Function GetBCCode(ByVal oucode As String) As DataTable
		Return _billing.GetBCCode(oucode)
	End Function
	''' <summary>
	''' Unlike SaveBilling, a refund is passed on with no totals check in this layer. Any
	''' consistency between LabRefundDto and its detail lines is left to the caller or the data
	''' layer.
	''' </summary>
	Public Function SaveRefundEntry(ByVal LabRefundDto As LabRefundDto, ByVal LabRefundDetl As List(Of LabRefundDto), ByVal _ApplogDTO As ApplogDto, Optional ByVal mode As String = "", Optional ByVal insslno As String = "", Optional ByVal opcreditcoll As String = "", Optional ByVal ptno As String = "", Optional ByVal _IsBasedOnRequest As Boolean = False, Optional ByVal _RequestSlnos As String = "") As String
		Return _billing.SaveRefundEntry(LabRefundDto, LabRefundDetl, _ApplogDTO, mode, insslno, opcreditcoll, ptno, _IsBasedOnRequest, _RequestSlnos)
	End Function
	''' <summary>
	''' Filter is passed through as text.
	''' </summary>
	Public Function SearchLabRefund(ByVal Filter As String) As DataTable
		Return _billing.SearchLabRefund(Filter)
	End Function
	''' <summary>
	''' rfslno is the only key.
	''' </summary>
	Public Function LoadPatientDetails(ByVal rfslno As String) As DataTable
		Return _billing.LoadPatientDetails(rfslno)
	End Function

	''' <summary>
	''' rfslno comes before oucode.
	''' </summary>
	Public Function LoadRefundProcedureDetails(ByVal rfslno As String, ByVal oucode As String) As DataTable
		Return _billing.LoadRefundProcedureDetails(rfslno, oucode)
	End Function
	''' <summary>
	''' vsddate is a DateTime in second place.
	''' </summary>
	Public Function FindConsoleBillGeneration(ByVal ptno As String, ByVal vsddate As DateTime, ByVal vscmhcode As String) As String
		Return _billing.FindConsoleBillGeneration(ptno, vsddate, vscmhcode)
	End Function
	''' <summary>
	''' Returns an Integer. dBilldate is a Date and sFrom is passed last.
	''' </summary>
	Public Function GetOPDayclose(ByVal rfcslno As String, ByVal cncode As String, ByVal oucode As String, ByVal usCode As String, ByVal dBilldate As Date, ByVal sFrom As String) As Integer
		Return _billing.GetOPDayclose(rfcslno, cncode, oucode, usCode, dBilldate, sFrom)
	End Function

	''' <summary>
	''' bmcslno comes before rfcslno.
	''' </summary>
	Public Function PrintRefundBalncItem(ByVal bmcslno As String, ByVal rfcslno As String) As DataTable
		Return _billing.PrintRefundBalncItem(bmcslno, rfcslno)
	End Function
	''' <summary>
	''' pdcode comes first here, unlike CheckSampleCollectedStatus.
	''' </summary>
	Public Function CheckSampleCollectionStatus(ByVal pdcode As String, ByVal bmcslno As String, ByVal mhcode As String, bmccnt As String) As String
		Return _billing.CheckSampleCollectionStatus(pdcode, bmcslno, mhcode, bmccnt)
	End Function
	''' <summary>
	''' The argument order is bmcslno, pdcode, bmccnt. CheckScanEnteredStatus uses the same order.
	''' </summary>
	Public Function CheckTestEnteredStatus(ByVal bmcslno As String, ByVal pdcode As String, ByVal bmccnt As String) As String
		Return _billing.CheckTestEnteredStatus(bmcslno, pdcode, bmccnt)
	End Function
	''' <summary>
	''' Has the same shape as CheckTestEnteredStatus.
	''' </summary>
	Public Function CheckScanEnteredStatus(ByVal bmcslno As String, ByVal pdcode As String, ByVal bmcCnt As String) As String
		Return _billing.CheckScanEnteredStatus(bmcslno, pdcode, bmcCnt)
	End Function
	''' <summary>
	''' oucode is the only key.
	''' </summary>
	Public Function RefundRequestStatus(ByVal oucode As String) As String
		Return _billing.RefundRequestStatus(oucode)
	End Function
	''' <summary>
	''' ReqType defaults to "BIL" when left out.
	''' </summary>
	Public Function RefundRequestCount(ByVal bmcslno As String, ByVal mhcode As String, Optional ByVal ReqType As String = "BIL") As String
		Return _billing.RefundRequestCount(bmcslno, mhcode, ReqType)
	End Function
	''' <summary>
	''' bmcslno is the only key.
	''' </summary>
	Public Function GetMachineDetails(ByVal bmcslno As String) As DataTable
		Return _billing.GetMachineDetails(bmcslno)
	End Function
	''' <summary>
	''' uscode is the only key, and a String comes back.
	''' </summary>
	Public Function GetScreenAccessedUserDetails(ByVal uscode As String) As String
		Return _billing.GetScreenAccessedUserDetails(uscode)
	End Function
	''' <summary>
	''' bmcslno is the only key, and the count comes back as a String.
	''' </summary>
	Public Function GetScreenBolckCount(ByVal bmcslno As String) As String
		Return _billing.GetScreenBolckCount(bmcslno)
	End Function
	''' <summary>
	''' Has the same shape as BL_FindIpNo.
	''' </summary>
	Public Function GetAdmitIpNo(ByVal ptno As String) As String
		Return _billing.GetAdmitIpNo(ptno)
	End Function
	''' <summary>
	''' bmddate is a DateTime in first place.
	''' </summary>
	Public Function GetVisitSlNo(ByVal bmddate As DateTime, ByVal ptno As String, ByVal mhcode As String) As String
		Return _billing.GetVisitSlNo(bmddate, ptno, mhcode)
	End Function
	''' <summary>
	''' Takes the same keys as GetVisitSlNo plus vscslno.
	''' </summary>
	Public Function GetBillGenerated(ByVal bmddate As DateTime, ByVal ptno As String, ByVal vscslno As String, ByVal mhcode As String) As String
		Return _billing.GetBillGenerated(bmddate, ptno, vscslno, mhcode)
	End Function
	''' <summary>
	''' Takes no arguments and returns a String.
	''' </summary>
	Public Function GetVisitBasedCreditStatus() As String
		Return _billing.GetVisitBasedCreditStatus()
	End Function
	''' <summary>
	''' Takes the same four keys as GetProcedurerefundAmountForSave.
	''' </summary>
	Public Function GetProcedurerefundAmount(ByVal bmcslno As String, ByVal billtype As String, ByVal pdcode As String, ByVal mhcode As String) As DataTable
		Return _billing.GetProcedurerefundAmount(bmcslno, billtype, pdcode, mhcode)

	End Function
	''' <summary>
	''' bmcslno is the only key.
	''' </summary>
	Public Function GetRefundStatus(ByVal bmcslno As String) As DataTable
		Return _billing.GetRefundStatus(bmcslno)
	End Function
	''' <summary>
	''' mhcode is the only key.
	''' </summary>
	Public Function GetAssameBillType(ByVal mhcode As String) As DataTable
		Return _billing.GetAssameBillType(mhcode)
	End Function
	''' <summary>
	''' bmcslno is the only key.
	''' </summary>
	Public Function GetPkCode(ByVal bmcslno As String) As DataTable
		Return _billing.GetPkCode(bmcslno)
	End Function
	''' <summary>
	''' Pt_No comes before mhcode.
	''' </summary>
	Public Function CheckPharmacyDuePatient(ByVal Pt_No As String, ByVal mhcode As String) As String
		Return _billing.CheckPharmacyDuePatient(Pt_No, mhcode)
	End Function

	''' <summary>
	''' pdcode is the only key.
	''' </summary>
	Public Function GetProcedureDeposit(ByVal pdcode As String) As DataTable
		Return _billing.GetProcedureDeposit(pdcode)
	End Function

	''' <summary>
	''' The deposit comes back as a String.
	''' </summary>
	Public Function GetPatientDeposit(ByVal ptno As String) As String
		Return _billing.GetPatientDeposit(ptno)
	End Function
	''' <summary>
	''' lddepodit is a Decimal and is passed on after the patient number.
	''' </summary>
	Public Function UpdatePatientDeposit(ptno As String, lddepodit As Decimal) As String
		Return _billing.UpdatePatientDeposit(ptno, lddepodit)
	End Function
	''' <summary>
	''' cucode is the only key.
	''' </summary>
	Public Function GetCustomerDepositor(ByVal cucode As String) As DataTable
		Return _billing.GetCustomerDepositor(cucode)
	End Function

	''' <summary>
	''' The cancel status comes back as a String.
	''' </summary>
	Public Function GetBillCancelStatus(bmcslno As String) As String
		Return _billing.GetBillCancelStatus(bmcslno)
	End Function
	''' <summary>
	''' Takes four required keys, in the same order as CheckLabResultEntry.
	''' </summary>
	Public Function GetRefundedQuantityRequested(ByVal bmcslno As String, ByVal pdCode As String, ByVal bmccnt As String, ByVal MhCode As String) As DataTable
		Return _billing.GetRefundedQuantityRequested(bmcslno, pdCode, bmccnt, MhCode)
	End Function
	''' <summary>
	''' Has the same keys as GetRefundedQuantityRequested, plus an optional BillType.
	''' </summary>
	Public Function GetTotalQuantityRequested(ByVal bmcslno As String, ByVal pdCode As String, ByVal bmccnt As String, ByVal MhCode As String, Optional ByVal BillType As String = "") As DataTable
		Return _billing.GetTotalQuantityRequested(bmcslno, pdCode, bmccnt, MhCode, BillType)
	End Function

	''' <summary>
	''' Has no bmccnt. RRCSlno is optional.
	''' </summary>
	Public Function GetTotalQuantityRequestedForRefund(ByVal bmcslno As String, ByVal pdCode As String, ByVal MhCode As String, Optional ByVal RRCSlno As String = "") As DataTable
		Return _billing.GetTotalQuantityRequestedForRefund(bmcslno, pdCode, MhCode, RRCSlno)
	End Function

	''' <summary>
	''' mhCode comes before pdCode.
	''' </summary>
	Public Function GetProcedureWiseRateEditStatus(ByVal mhCode As String, ByVal pdCode As String) As String
		Return _billing.GetProcedureWiseRateEditStatus(mhCode, pdCode)
	End Function

	''' <summary>
	''' bmcslno comes before MhCode.
	''' </summary>
	Public Function GetRefundDetailsofBill(ByVal bmcslno As String, ByVal MhCode As String) As DataTable
		Return _billing.GetRefundDetailsofBill(bmcslno, MhCode)
	End Function
	''' <summary>
	''' The Boolean is returned as the data layer gives it.
	''' </summary>
	Public Function AmountRemainigInBill(ByVal _BmcSlno As String, ByVal _MhCode As String) As Boolean
		Return _billing.AmountRemainigInBill(_BmcSlno, _MhCode)
	End Function
	''' <summary>
	''' The three keys are passed on in order: module, screen, then key serial.
	''' </summary>
	Public Function GetLockDetails(ByVal TRC_MODULE As String, ByVal TRC_SCREEN As String, ByVal TRC_PKSLNO As String) As DataTable
		Return _billing.GetLockDetails(TRC_MODULE, TRC_SCREEN, TRC_PKSLNO)
	End Function
	''' <summary>
	''' OutletCode comes before filter.
	''' </summary>
	Public Function GetPendingBillRefund(ByVal OutletCode As String, ByVal filter As String) As DataTable
		Return _billing.GetPendingBillRefund(OutletCode, filter)
	End Function
	''' <summary>
	''' The list is passed through as received. This layer does not check its items.
	''' </summary>
	Public Function UpdateBillRefund(ByVal mhcode As String, ByVal machine As String, ByVal user As String, ByVal List As List(Of BillingDto)) As Boolean
		Dim _billingdal As New BillingDAL
		Return _billingdal.UpdateBillRefund(mhcode, machine, user, List)

	End Function
	''' <summary>
	''' The list of InvestigationDto items is passed on whole.
	''' </summary>
	Public Function CancelPendingProceduresFromBilling(ProcedureLst As List(Of InvestigationDto), ptNo As String, sRemarks As String) As String
		Return _billing.CancelPendingProceduresFromBilling(ProcedureLst, ptNo, sRemarks)
	End Function

#End Region

#Region "Account Post"
    ''' <summary>
    ''' insSlno comes before mhcode.
    ''' </summary>
    Public Function GetCustomerForInsurance(ByVal insSlno As String, ByVal mhcode As String) As DataTable
        Return _billing.GetCustomerForInsurance(insSlno, mhcode)
    End Function


    ''' <summary>
    ''' bmcslno comes before MhCode.
    ''' </summary>
    Public Function GetRequestSlnos(ByVal bmcslno As String, ByVal MhCode As String) As DataTable
        Return _billing.GetRequestSlnos(bmcslno, MhCode)
    End Function
#End Region

    ''' <summary>
    ''' dob is a Date.
    ''' </summary>
    Public Function GetAgeDetails(dob As Date) As DataTable
        Return _billing.GetAgeDetails(dob)
    End Function
    ''' <summary>
    ''' The single DTO is passed on, and a String comes back.
    ''' </summary>
    Public Function SavePatBillingInfoChange(_billingInfo As PatientBillingInfoChange) As String
        Return _billing.SavePatBillingInfoChange(_billingInfo)
    End Function
    ''' <summary>
    ''' mhCode comes before sString.
    ''' </summary>
    Public Function GetOutletNameAndCode(mhCode As String, sString As String) As DataTable
        Return _billing.GetOutletNameAndCode(mhCode, sString)
    End Function
    ''' <summary>
    ''' sString is the only argument.
    ''' </summary>
    Public Function GetItemCategoryNameAndCode(sString As String) As DataTable
        Return _billing.GetItemCategoryNameAndCode(sString)
    End Function
    ''' <summary>
    ''' Takes no arguments.
    ''' </summary>
    Public Function GetPattypeNameAndCode() As DataTable
        Return _billing.GetPattypeNameAndCode()
    End Function
    ''' <summary>
    ''' Mh_Code is optional and empty by default.
    ''' </summary>
    Public Function GetBillCounterNameAndCode(Optional ByVal Mh_Code As String = "") As DataTable
        Return _billing.GetBillCounterNameAndCode(Mh_Code)
    End Function
    ''' <summary>
    ''' Takes no arguments.
    ''' </summary>
    Public Function GetOpCounterNameAndCode() As DataTable
        Return _billing.GetOpCounterNameAndCode()
    End Function
    ''' <summary>
    ''' Takes no arguments.
    ''' </summary>
    Public Function GetIpCounterNameAndCode() As DataTable
        Return _billing.GetIpCounterNameAndCode()
    End Function
    ''' <summary>
    ''' bcCode is the only key.
    ''' </summary>
    Public Function GetParamDetails(bcCode As String) As DataTable
        Return _billing.GetParamDetails(bcCode)
    End Function
    ''' <summary>
    ''' cnCode is the only key.
    ''' </summary>
    Public Function GetCounterDetails(cnCode As String) As DataTable
        Return _billing.GetCounterDetails(cnCode)
    End Function
    ''' <summary>
    ''' The four DTOs go to the data layer together in one call.
    ''' </summary>
    Public Function SaveBillingParameter(_billingParamDto As BillingParamDto, _multihospitalDto As MultiHospitalDto, _hospitalDto As HospitalDto, _blcounterDto As BlCounterDto) As Boolean
        Return _billing.SaveBillingParameter(_billingParamDto, _multihospitalDto, _hospitalDto, _blcounterDto)
    End Function


    ''' <summary>
    ''' The filter is optional and empty by default.
    ''' </summary>
    Public Function LoadInvestigationOrders(Optional ByVal sFilterConditions As String = "") As DataTable

        Return _billing.LoadInvestigationOrders(sFilterConditions)
    End Function
    ''' <summary>
    ''' An omitted OrderDate is Nothing, which for a Date means its default value of midnight, 1
    ''' January of year 1, not a null. The data layer receives that date.
    ''' </summary>
    Public Function LoadInvestigationOrdersbyPntNoDate(Optional ByVal PntNo As String = "", Optional ByVal OrderDate As Date = Nothing, Optional ByVal cnsltDR As String = "") As DataTable

        Return _billing.LoadInvestigationOrdersbyPntNoDate(PntNo, OrderDate, cnsltDR)
    End Function

    ''' <summary>
    ''' bccode is the only key.
    ''' </summary>
    Public Function GetblckResultEntryParam(bccode As String) As DataTable
        Return _billing.GetblckResultEntryParam(bccode)
    End Function

	''' <summary>
	''' Has the same four keys as CheckScanResultEntry.
	''' </summary>
	Public Function CheckLabResultEntry(ByVal bmcslno As String, ByVal pdCode As String, ByVal bmccnt As String, ByVal MhCode As String) As DataTable
		Return _billing.CheckLabResultEntry(bmcslno, pdCode, bmccnt, MhCode)
	End Function
	''' <summary>
	''' Uses the same argument order as CheckLabResultEntry.
	''' </summary>
	Public Function CheckScanResultEntry(ByVal bmcslno As String, ByVal pdCode As String, ByVal bmccnt As String, ByVal MhCode As String) As DataTable
		Return _billing.CheckScanResultEntry(bmcslno, pdCode, bmccnt, MhCode)
	End Function

	''' <summary>
	''' mhcode is the only key, and a String comes back.
	''' </summary>
	Public Function GetIPCreditPostingParam(ByVal mhcode As String) As String
		Return _billing.GetIPCreditPostingParam(mhcode)
	End Function
	''' <summary>
	''' dDate is a Date in second place.
	''' </summary>
	Public Function GetLabBillDetails(BillNo As String, dDate As Date, Patientid As String, PatientName As String, MhCode As String) As DataTable
		Dim _BillingDAL As New BillingDAL
		Return _BillingDAL.GetLabBillDetails(BillNo, dDate, Patientid, PatientName, MhCode)
	End Function
	''' <summary>
	''' Patientid comes before BillNo and MobileNo.
	''' </summary>
	Public Function GetPatientDetailsFromBillno(Patientid As String, BillNo As String, MobileNo As String) As DataTable
		Dim _BillingDAL As New BillingDAL
		Return _BillingDAL.GetPatientDetailsFromBillno(Patientid, BillNo, MobileNo)
	End Function
	''' <summary>
	''' Returns the data layer's Boolean.
	''' </summary>
	Public Function CheckValidProcedure(ByVal PdCode As String) As Boolean
		Dim _billingDAL As New BillingDAL
		Return _billingDAL.CheckValidProcedure(PdCode)
	End Function
    ''' <summary>
    ''' bmcSlno is the only key.
    ''' </summary>
    Public Function GetPaymentModewiseAmount(ByVal bmcSlno As String) As DataTable
        Dim _billingDAL As New BillingDAL
        Return _billingDAL.GetPaymentModewiseAmount(bmcSlno)
    End Function
    ''' <summary>
    ''' cucode is the only key.
    ''' </summary>
    Public Function GetInsuredCustomer(ByVal cucode As String) As DataTable
        Dim _billingDAL As New BillingDAL
        Return _billingDAL.GetInsuredCustomer(cucode)
    End Function
    ''' <summary>
    ''' sGetRoomRent defaults to "N" when left out.
    ''' </summary>
    Public Function GetSalesInvoce(ByVal dFromdate As Date, ByVal dTodate As Date, ByVal sMhCode As String, ByVal sVendor As String, Optional ByVal sGetRoomRent As String = "N") As DataTable
        Dim _billingDAL As New BillingDAL
        Return _billingDAL.GetSalesInvoce(dFromdate, dTodate, sMhCode, sVendor, sGetRoomRent)
    End Function
    ''' <summary>
    ''' Has the same dates and keys as GetSalesInvoce, without sGetRoomRent.
    ''' </summary>
    Public Function GetSalesInvoceRefund(ByVal dFromdate As Date, ByVal dTodate As Date, ByVal sMhCode As String, ByVal sVendor As String) As DataTable
        Dim _billingDAL As New BillingDAL
        Return _billingDAL.GetSalesInvoceRefund(dFromdate, dTodate, sMhCode, sVendor)
    End Function
    ''' <summary>
    ''' The five Strings are passed on in order, and a String comes back.
    ''' </summary>
    Public Function GetValidProcedure(ByVal ProcName As String, ByVal sHospitalcode As String, ByVal sModality As String, ByVal sOuCode As String, ByVal sUserCode As String) As String
        Dim _billingDAL As New BillingDAL
        Return _billingDAL.GetValidProcedure(ProcName, sHospitalcode, sModality, sOuCode, sUserCode)
    End Function
    ''' <summary>
    ''' HospitalCode is the only key.
    ''' </summary>
    Public Function GetDefaultDoctor(ByVal HospitalCode As String) As DataTable
        Dim _billingDAL As New BillingDAL
        Return _billingDAL.GetDefaultDoctor(HospitalCode)
    End Function
    ''' <summary>
    ''' dDate is a DateTime, and the token comes back as a String.
    ''' </summary>
    Public Function GetLabToken(ByVal dDate As DateTime, ByVal HospitalCode As String) As String
        Dim _billingDAL As New BillingDAL
        Return _billingDAL.GetLabToken(dDate, HospitalCode)
    End Function
    ''' <summary>
    ''' pdcode comes before HospitalCode, and a Boolean comes back.
    ''' </summary>
    Public Function checkLabItem(ByVal pdcode As String, ByVal HospitalCode As String) As Boolean
        Dim _billingDAL As New BillingDAL
        Return _billingDAL.checkLabItem(pdcode, HospitalCode)
    End Function
End Class
