' Business-layer façade over PharmacyDAL: most public methods pass their arguments to a
' PharmacyDAL method of the same or a similar name and return its DataTable, String, Boolean or
' Integer result unchanged. Most methods build a fresh PharmacyDAL on each call, while some reuse
' the single instance held in the _pharmacyDAL field; FindInPatientNo goes to IPAdmissionDAL
' instead. SaveBilling is the only method with real logic of its own. Unless sFrom is "HOLD", it
' re-adds the non-removed bill lines and checks the sums against the bill header. It also checks
' the collected payment against the patient payable. Only then does it hand everything to the data
' layer, so a failed check stops the save before anything is written.
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer

Public Class PharmacyBLL
    ''' <summary>
    ''' A single PharmacyDAL is created with each PharmacyBLL and reused by every method that calls
    ''' _pharmacyDAL directly, such as the copay, batch discount, customer, issue and
    ''' department-return methods. The other methods ignore it and build their own, so both paths
    ''' use the same DAL class but not the same object.
    ''' </summary>
    Private _pharmacyDAL As New PharmacyDAL()

    Public Function GetPharmacy() As DataTable
        ' Takes no arguments, so any filtering of the returned table happens inside
        ' PharmacyDAL.GetPharmacy, not here.
        Dim objDAL As New PharmacyDAL()
        Return objDAL.GetPharmacy()
    End Function
    Public Function GetPharmacyByOuCode(ByVal OuCode As String) As DataTable
        ' OuCode is passed through with no check, so an empty or Nothing code reaches the data
        ' layer as it is.
        Dim objDAL As New PharmacyDAL()
        Return objDAL.GetPharmacyByOuCode(OuCode)
    End Function

    Public Function GetHospital(ByVal Hocode As String) As DataTable
        ' Hocode goes straight to the DAL, and the DataTable comes back untouched.
        Dim objDAL As New PharmacyDAL()
        Return objDAL.GetHospital(Hocode)
    End Function

    Public Function GetOutlets(ByVal MHoCode As String) As DataTable
        ' Adds the fixed second argument "O" before calling the DAL, so every call through this
        ' method asks for that value and callers cannot choose another.
        Dim objDAL As New PharmacyDAL()
        Return objDAL.GetOutlets(MHoCode, "O")
    End Function

    Public Function GetCounter(ByVal MHoCode As String) As DataTable
        ' MHoCode is passed through unchanged to GetCounter.
        Dim objDAL As New PharmacyDAL()
        Return objDAL.GetCounter(MHoCode)
    End Function

    Public Function GetOPD(ByVal oucode As String) As DataTable
        ' The returned table comes straight from the DAL's GetOPD for the given oucode.
        Dim objDAL As New PharmacyDAL()
        Return objDAL.GetOPD(oucode)
    End Function

    Public Function GetPendingRequest(ByVal _filter As String, ByVal chk As String) As DataTable
        ' Both _filter and chk are plain strings passed on as they are; how _filter is applied is
        ' left entirely to the data layer.
        Dim objDAL As New PharmacyDAL()
        Return objDAL.GetPendingRequest(_filter, chk)
    End Function

    Public Function PB_PendRequisitionCancel(ByVal drslno As String, Optional ByVal stauts As String = "", Optional ByVal _Remarks As String = "") As String
        ' stauts and _Remarks default to empty strings, so a call with only drslno sends two empty
        ' strings. The DAL's string reply is returned unchanged.
        Dim objDAL As New PharmacyDAL()
        Return objDAL.PB_PendRequisitionCancel(drslno, stauts, _Remarks)
    End Function
    Public Function PB_InsertRemarks(ByVal slno As String, ByVal usercode As String, Optional ByVal remarks As String = "", Optional ByVal ptno As String = "") As String
        ' remarks and ptno are optional and default to "", so the DAL always receives four
        ' strings.
        Dim objDAL As New PharmacyDAL()
        Return objDAL.PB_InsertRemarks(slno, usercode, remarks, ptno)
    End Function

    Public Function PB_DashBoard(ByVal filter As String) As DataTable
        ' filter is passed through unchanged and the dashboard table is returned as is.
        Dim objDAL As New PharmacyDAL()
        Return objDAL.PB_DashBoard(filter)
    End Function


    Public Function PB_GetCopayment(InsSlNo As String, PtType As String) As DataTable
        ' Uses the shared _pharmacyDAL instance rather than creating a new one; InsSlNo and PtType
        ' are passed in this order.
        Return _pharmacyDAL.PB_GetCopayment(InsSlNo, PtType)
    End Function

    Public Function PB_PendingItem(ByVal drslno As String, ByVal phCode As String, ByVal scCode As String, ByVal ipNo As String, ByVal phWiseReq As String) As DataTable
        ' All five keys are strings passed in declared order. A caller who swaps two of them still
        ' compiles, so the order must be kept by hand.
        Dim objDAL As New PharmacyDAL()
        Return objDAL.PB_PendingItem(drslno, phCode, scCode, ipNo, phWiseReq)

    End Function

    Public Function PB_BatchDetails(ByVal itemcode As String, ByVal oucode As String, ByVal itemdate As String, Optional ByVal mhcode As String = "") As DataTable
        ' itemdate is a String here, while PB_BatchDetailsForPackage takes a Date. mhcode defaults
        ' to "".
        Dim objDAL As New PharmacyDAL()
        Return objDAL.PB_BatchDetails(itemcode, oucode, itemdate, mhcode)
    End Function

    Public Function PBPending_BatchDetails(ByVal itemcode As String, ByVal oucode As String, ByVal itemdate As String, Optional ByVal mhcode As String = "") As DataTable
        ' Has the same parameter list as PB_BatchDetails but calls the DAL's
        ' PBPending_BatchDetails.
        Dim objDAL As New PharmacyDAL()
        Return objDAL.PBPending_BatchDetails(itemcode, oucode, itemdate, mhcode)
    End Function

    Public Function PB_BatchDetailsForPackage(ByVal itemcode As String, ByVal oucode As String, ByVal itemdate As Date, Optional ByVal mhcode As String = "", Optional ByVal qty As Decimal = 0, Optional ByVal callfrom As String = "") As DataTable
        ' itemdate is typed as Date. Optional qty defaults to 0 and callfrom to "", so an omitted
        ' quantity reaches the DAL as zero.
        Dim objDAL As New PharmacyDAL()
        Return objDAL.PB_BatchDetailsForPackage(itemcode, oucode, itemdate, mhcode, qty, callfrom)
    End Function

    Public Function PB_BatchDiscount(ByVal HoCode As String, ByVal ItemCode As String, ByVal ScCode As String) As DataTable
        ' Shares the _pharmacyDAL field instance; HoCode, ItemCode and ScCode are passed in this
        ' order.
        Return _pharmacyDAL.PB_BatchDiscount(HoCode, ItemCode, ScCode)
    End Function
    Public Function PB_BilledDetails(ByVal bmcslno As String, Optional ByVal bNameinAsc As Boolean = False, Optional ByVal bNotshowRetItem As Boolean = False, Optional ByVal sLoweCase As String = "") As DataTable
        ' Both Boolean switches default to False and sLoweCase to "". All four values are
        ' forwarded unchanged to the DAL.
        Dim objDAL As New PharmacyDAL()
        Return objDAL.PB_BilledDetails(bmcslno, bNameinAsc, bNotshowRetItem, sLoweCase)
    End Function

    Public Function PB_Print(ByVal bmcslno As String, ByVal oucode As String) As DataTable
        ' bmcslno and oucode are forwarded; the print table comes straight from the DAL.
        Dim objDAL As New PharmacyDAL()
        Return objDAL.PB_Print(bmcslno, oucode)
    End Function

    Public Function PB_CommonMedicine(ByVal prodesc As String, ByVal usercode As String) As DataTable
        ' prodesc and usercode are passed through to PB_CommonMedicine.
        Dim objDAL As New PharmacyDAL()
        Return objDAL.PB_CommonMedicine(prodesc, usercode)
    End Function

    Public Function PB_CommonMedicineDetails(ByVal cocode As String, ByVal oucode As String, ByVal scCode As String, ByVal ipNo As String) As DataTable
        Dim objDAL As New PharmacyDAL()
        ' Forwards to the DAL method PB_CommonMedicineDetail, which has no trailing s, with the
        ' four keys in declared order.
        Return objDAL.PB_CommonMedicineDetail(cocode, oucode, scCode, ipNo)
    End Function

    Public Function PB_BillCancel(ByVal bmc_slno As String, ByVal usercode As String, Optional ByVal remarks As String = "", Optional ByVal ptno As String = "", Optional ByVal insslno As String = "") As String
        ' remarks, ptno and insslno are optional and default to "". The string returned by the DAL
        ' is passed back unchanged.
        Dim objDAL As New PharmacyDAL()
        Return objDAL.PB_BillCancel(bmc_slno, usercode, remarks, ptno, insslno)
    End Function

    Public Function PB_Barcode(ByVal oucode As String, ByVal searchval As String, Exdate As String) As DataTable
        ' Exdate is taken as a String and forwarded without any date parsing here.
        Dim objDAL As New PharmacyDAL()
        Return objDAL.PB_Barcode(oucode, searchval, Exdate)
    End Function

    Public Function GetUserWiseOutlets(MHoCode As String, UserCode As String) As DataTable
        ' MHoCode and UserCode are passed in this order to the DAL.
        Dim objDAL As New PharmacyDAL()
        Return objDAL.GetUserWiseOutlets(MHoCode, UserCode)
    End Function
    Public Function GetDatatableForCustomer(Optional ByVal sFilterConditions As String = "") As DataTable
        ' Reuses the shared _pharmacyDAL. An omitted filter is sent as "".
        Return _pharmacyDAL.GetDatatableForCustomer(sFilterConditions)
    End Function

    Public Function GetMedicineList(ByVal MhCode As String, ByVal OuCode As String, ByVal isZeroStock As String, Optional ByVal schemecode As String = "", Optional ByVal categoryCode As String = "", Optional ByVal OrgItCode As String = "", Optional ByVal ip As String = "", Optional ByVal Searchval As String = "", Optional ByVal cmCode As String = "", Optional ByVal sGenericDisplay As String = "") As DataTable
        ' Takes ten string parameters, seven of them optional with "" as default. They are
        ' forwarded in the same order, so positional callers must match it exactly.
        Dim objDAL As New PharmacyDAL()
        Return objDAL.GetMedicineList(MhCode, OuCode, isZeroStock, schemecode, categoryCode, OrgItCode, ip, Searchval, cmCode, sGenericDisplay)
    End Function

    Public Function GetMedicineByBatch(ByVal oucode As String, ByVal code As String, Optional ByVal Searchval As String = "", Optional ByVal batchno As String = "", Optional ByVal doctype As String = "", Optional ByVal docno As String = "", Optional ByVal itcslno As String = "", Optional ByVal saletype As String = "", Optional ByVal barCode As String = "") As DataTable
        ' Takes nine strings with barCode last, all forwarded in declared order. Every parameter
        ' after code defaults to "".
        Dim objDAL As New PharmacyDAL()
        Return objDAL.GetMedicineByBatch(oucode, code, Searchval, batchno, doctype, docno, itcslno, saletype, barCode)
    End Function

    Public Function GetItemWiseMedicineByBatch(ByVal oucode As String, ByVal code As String, Optional ByVal saletype As String = "", Optional ByVal Searchval As String = "", Optional ByVal batchno As String = "", Optional ByVal doctype As String = "", Optional ByVal docno As String = "", Optional ByVal itcslno As String = "") As DataTable
        Dim objDAL As New PharmacyDAL()
        ' saletype is third here, ahead of Searchval, whereas GetMedicineByBatch takes it eighth.
        ' Positional callers must follow each method's own order.
        Return objDAL.GetItemWiseMedicineByBatch(oucode, code, saletype, Searchval, batchno, doctype, docno, itcslno)
    End Function

    Public Function GetBillDate(ByVal oucode As String, ByVal mhcode As String) As String
        Dim objDAL As New PharmacyDAL()
        ' Returns the bill date as the String the DAL produces; no conversion to Date is done
        ' here.
        Return objDAL.GetBillDate(oucode, mhcode)
    End Function

    Public Function GeneratePharmacyBillNo(ByVal v_rpccacr As String, ByVal v_patient As String, ByVal oucode As String, ByVal v_billno As String) As String
        Dim objDAL As New PharmacyDAL()
        ' The four strings are forwarded in order, and the number returned is whatever the DAL
        ' generates.
        Return objDAL.GeneratePharmacyBillNo(v_rpccacr, v_patient, oucode, v_billno)
    End Function

    Public Function SaveBilling(ByVal _billingdto As PharmacyDTO, ByVal _ListBilling As List(Of PharmacyDTO), ByVal _ListAdvance As List(Of BillingDto), Optional sFrom As String = "", Optional ByVal opcreditcoll As String = "", Optional ByVal partpay As String = "", Optional ByVal prSlno As String = "", Optional sReason As String = "") As String
        ' The method checks that the header totals in _billingdto equal the sums over the
        ' non-removed lines in _ListBilling, and that the collected payment matches
        ' finalptpayable. It then passes all arguments, including _ListAdvance and the optional
        ' strings, to PharmacyDAL.SaveBilling and returns its string. Any mismatch throws a plain
        ' Exception whose message names the failing total, before the DAL is reached. The checks
        ' run in a fixed order and the first failure is the one reported.
        Try
            ' When sFrom is "HOLD", every total and payment check is skipped and the lists go
            ' straight to the DAL. Any other value, including the default "", runs the full
            ' validation.
            If sFrom <> "HOLD" Then
                ' This tolerance applies to every total check: a gap of up to 0.0001 passes. For
                ' example, a header net of 135.00005 against a line sum of 135 passes, but 135.001
                ' throws.
                Dim deltaAmt As Decimal = 0.0001D
                Dim drline As PharmacyDTO
                ' Each running total starts at zero. An empty line list, or one where every line
                ' is removed, therefore makes any non-zero header figure fail its check.
                Dim totdiscamt As Decimal = 0
                Dim totgrossAmt As Decimal = 0
                Dim totnetamt As Decimal = 0
                Dim tottaxamt As Decimal = 0
                Dim totcopayamt As Decimal = 0
                Dim SgstTaxAmt As Decimal = 0
                Dim CgstTaxAmt As Decimal = 0
                Dim totcesscashamt As Decimal = 0
                Dim totcesscrdamt As Decimal = 0
                Dim total_cess_ch As Decimal = 0
                Dim total_cess_cr As Decimal = 0
                Dim total_taxsplit1_ch As Decimal = 0
                Dim total_taxsplit2_ch As Decimal = 0
                Dim total_taxsplit1_cr As Decimal = 0
                Dim total_taxsplit2_cr As Decimal = 0

                For Each drline In _ListBilling
                    ' Lines flagged IsRemoved are left out of every sum, but they stay in
                    ' _ListBilling, which is later passed whole to the DAL.
                    If Not drline.IsRemoved Then
                        ' A line's gross is its net amount plus its discount. For example, lines
                        ' of 90 net with 10 off and 45 net with 5 off give gross 150, discount 15
                        ' and net 135, and the header must carry those three figures.
                        totgrossAmt += drline.amount + drline.DiscAmount
                        totdiscamt += drline.DiscAmount
                        totnetamt += drline.amount
                        ' The sum of each line's salestax is later compared both with the header's
                        ' cash plus credit tax and with the sum of the per-line cash and credit
                        ' tax.
                        tottaxamt = tottaxamt + drline.salestax
                        ' Line co-payments are summed and must equal _billingdto.coPayment within
                        ' the tolerance.
                        totcopayamt = totcopayamt + drline.coPayment
                        ' Per-line cash-side and credit-side tax are summed separately so that
                        ' each can be matched against salesTaxCash and salesTaxCredit on the
                        ' header.
                        total_cess_ch = total_cess_ch + drline.bdn_tottaxch
                        total_cess_cr = total_cess_cr + drline.bdn_tottaxcr
                        totcesscashamt = total_cess_ch + drline.cessch
                        totcesscrdamt = total_cess_cr + drline.cesscr
                        ' Val reads the leading numeric part of each line's SGSTAmt and CGSTAmt
                        ' text, so a blank or non-numeric value adds zero instead of throwing.
                        SgstTaxAmt = SgstTaxAmt + Val(drline.SGSTAmt)
                        CgstTaxAmt = CgstTaxAmt + Val(drline.CGSTAmt)
                        ' The four tax split totals, split 1 and split 2 for both cash and credit,
                        ' are kept apart and each is checked against its own header field.
                        total_taxsplit1_ch += drline.Bmn_Taxsplit1Ch
                        total_taxsplit2_ch += drline.Bmn_Taxsplit2Ch
                        total_taxsplit1_cr += drline.Bmn_Taxsplit1Cr
                        total_taxsplit2_cr += drline.Bmn_Taxsplit2Cr
                    End If
                Next

                ' Net amount is checked first, so a bill wrong in several totals reports "Mismatch
                ' in net amount" before any other message.
                If (Math.Abs(_billingdto.NetAmount - totnetamt) > deltaAmt) Then
                    Throw New Exception("Mismatch in net amount")
                End If
                If (Math.Abs(_billingdto.DiscAmount - totdiscamt) > deltaAmt) Then
                    Throw New Exception("Mismatch in discount")
                End If
                If (Math.Abs(_billingdto.GrossAmount - totgrossAmt) > deltaAmt) Then
                    Throw New Exception("Mismatch in gross amount")
                End If
                ' Co-payment is checked after net, discount and gross amounts.
                If (Math.Abs(_billingdto.coPayment - totcopayamt)) > deltaAmt Then
                    Throw New Exception("Mismatch in copay amount")
                End If
                ' The header's cash and credit tax together must equal the sum of line salestax.
                ' For example, 6 cash plus 4 credit passes against a line sum of 10.
                If (Math.Abs((_billingdto.salesTaxCash + _billingdto.salesTaxCredit) - tottaxamt)) > deltaAmt Then
                    Throw New Exception("Mismatch in tax amount")
                End If

                ' Each side is then checked alone: salesTaxCash against the bdn_tottaxch sum and
                ' salesTaxCredit against the bdn_tottaxcr sum.
                If (Math.Abs(_billingdto.salesTaxCash - total_cess_ch) > deltaAmt) Then
                    Throw New Exception("Mismatch in tax(CH) amount")
                End If
                If (Math.Abs(_billingdto.salesTaxCredit - total_cess_cr) > deltaAmt) Then
                    Throw New Exception("Mismatch in tax(CR) amount")
                End If

                ' The header SGST and CGST values are text read with Val. The line sums are
                ' converted to Double, so these two comparisons are done in Double, not Decimal.
                If (Math.Abs(Val(_billingdto.totSGSTAmt) - Convert.ToDouble(SgstTaxAmt)) > deltaAmt) Then
                    Throw New Exception("Mismatch in tax(1) amount")
                End If
                If (Math.Abs(Val(_billingdto.totCGSTAmt) - Convert.ToDouble(CgstTaxAmt)) > deltaAmt) Then
                    Throw New Exception("Mismatch in tax(2) amount")
                End If


                ' Each header split field is matched only against the sum of the same split from
                ' the lines.
                If (Math.Abs(_billingdto.Bmn_Taxsplit1Ch - total_taxsplit1_ch) > deltaAmt) Then
                    Throw New Exception("Mismatch in tax(CH1) amount")
                End If

                If (Math.Abs(_billingdto.Bmn_Taxsplit2Ch - total_taxsplit2_ch) > deltaAmt) Then
                    Throw New Exception("Mismatch in tax(CH2) amount")
                End If

                If (Math.Abs(_billingdto.Bmn_Taxsplit1Cr - total_taxsplit1_cr) > deltaAmt) Then
                    Throw New Exception("Mismatch in tax(CR1) amount")
                End If

                If (Math.Abs(_billingdto.Bmn_Taxsplit2Cr - total_taxsplit2_cr) > deltaAmt) Then
                    Throw New Exception("Mismatch in tax(CR2) amount")
                End If

                ' This cross-check uses line data only. The three checks above each allow 0.0001,
                ' so together they let the line sums drift apart by up to 0.0003; this check
                ' limits that gap to 0.0001 directly.
                If (Math.Abs(tottaxamt - (total_cess_ch + total_cess_cr)) > deltaAmt) Then
                    Throw New Exception("Mismatch in tax amount")
                End If


                ' The check runs only when some cash, cheque or card is entered and partpay is not
                ' "Y". A zero collection or a part payment skips it. And evaluates both sides, so
                ' partpay is always compared.
                If (_billingdto.bmcCah + _billingdto.cheque + _billingdto.card) > 0 And Not (partpay = "Y") Then
                    ' The tolerance here is a whole unit, and a gap of exactly 1 fails. For
                    ' example, 100.50 collected against a finalptpayable of "100" differs by 0.5
                    ' and passes, while 101 against "100" throws.
                    If Math.Abs((_billingdto.bmcCah + _billingdto.cheque + _billingdto.card) - Val(_billingdto.finalptpayable)) >= 1 Then
                        Throw New Exception("Mismatch in collected amount and patient payable amount")
                    End If
                End If
            End If

            ' The DAL is reached only after every check has passed or when sFrom is "HOLD". The
            ' optional strings are forwarded in their declared order.
            Dim objDAL As New PharmacyDAL()
            Dim Value As String = objDAL.SaveBilling(_billingdto, _ListBilling, _ListAdvance, sFrom, opcreditcoll, partpay, prSlno, sReason)
            Return Value
        Catch ex As Exception
            ' A bare Throw rethrows the same exception with its stack trace intact, so validation
            ' and DAL errors reach the caller unchanged.
            Throw
        End Try
    End Function

    Public Function GetCreditAuthority(ByVal OuCode As String, Optional ByVal Searchval As String = "") As DataTable
        Dim objDAL As New PharmacyDAL()
        Return objDAL.GetCreditAuthority(Searchval)
    End Function

    Public Function GetBillNoType(ByVal OuCode As String) As String
        ' OuCode is passed through, and the bill number type comes back as the DAL's string.
        Dim objDAL As New PharmacyDAL()
        Return objDAL.GetBillNoType(OuCode)
    End Function

    Public Function GetDrugLICNo(ByVal oucode As String) As DataTable
        ' oucode is forwarded and the table is returned untouched.
        Dim objDAL As New PharmacyDAL()
        Return objDAL.GetDrugLICNo(oucode)
    End Function
    Public Function GetCessAmount(ByVal oucode As String) As String
        ' The cess amount is returned as a String; any numeric conversion is left to the caller.
        Dim objDAL As New PharmacyDAL()
        Return objDAL.GetCessAmount(oucode)
    End Function
    Public Function GetSchemeStatus(ByVal mhcode As String, ByVal sccode As String, ByVal itcode As String) As DataTable
        ' mhcode, sccode and itcode are forwarded in this order.
        Dim objDAL As New PharmacyDAL()
        Return objDAL.GetSchemeStatus(mhcode, sccode, itcode)
    End Function

    Public Function GetCategoryWiseCopaymentDetails(ByVal insslno As String) As DataTable
        ' insslno is forwarded and the DAL's table is returned as is.
        Dim objDAL As New PharmacyDAL()
        Return objDAL.GetCategoryWiseCopaymentDetails(insslno)
    End Function

    Public Function GetCopayWithScheme(ByVal sccode As String, ByVal billtype As String, ByVal rccode As String, ByVal pdcode As String, ByVal mhcode As String) As String
        ' Takes the same five strings in the same order as GetSchemeRate and GetSchemeDiscount,
        ' but calls a different DAL method and returns a String.
        Dim objDAL As New PharmacyDAL()
        Return objDAL.GetCopayWithScheme(sccode, billtype, rccode, pdcode, mhcode)
    End Function

    Public Function GetPhaparamDetails(ByVal oucode As String, ByVal mhcode As String) As DataTable
        ' oucode and mhcode are passed in this order.
        Dim objDAL As New PharmacyDAL()
        Return objDAL.GetPhaparamDetails(oucode, mhcode)
    End Function

    Public Function GetPharmacyErxDetails(ByVal drslno As String, ByVal oucode As String) As DataTable
        ' drslno comes before oucode in both this signature and the DAL call.
        Dim objDAL As New PharmacyDAL()
        Return objDAL.GetPharmacyErxDetails(drslno, oucode)
    End Function

    Public Function GetRefundAmount(ByVal bmcslno As String) As String
        ' Returns the refund amount as the DAL's string, with no parsing here.
        Dim objDAL As New PharmacyDAL()
        Return objDAL.GetRefundAmount(bmcslno)
    End Function

    Public Function GetLastBMCSLNO(ByVal billno As String, ByVal mhcode As String, ByVal oucode As String, ByVal Pt_No As String) As String
        ' The four keys are forwarded in declared order; Pt_No is last.
        Dim objDAL As New PharmacyDAL()
        Return objDAL.GetLastBMCSLNO(billno, mhcode, oucode, Pt_No)
    End Function
    Public Function UpdateBillForPrint(ByVal bmcslno As String, ByVal printcount As Integer) As Boolean
        ' printcount is an Integer passed through. The Boolean result comes straight from the DAL.
        Dim objDAL As New PharmacyDAL()
        Return objDAL.UpdateBillForPrint(bmcslno, printcount)
    End Function

    Public Function GetPrintCount(ByVal bmcslno As String) As Integer
        ' Returns the DAL's Integer unchanged.
        Dim objDAL As New PharmacyDAL()
        Return objDAL.GetPrintCount(bmcslno)
    End Function

    Public Function GetSchemeRate(ByVal sccode As String, ByVal billtype As String, ByVal rccode As String, ByVal pdcode As String, ByVal mhcode As String) As String
        ' Has the same parameter list as GetCopayWithScheme and forwards it to GetSchemeRate.
        Dim objDAL As New PharmacyDAL()
        Return objDAL.GetSchemeRate(sccode, billtype, rccode, pdcode, mhcode)
    End Function
    Public Function GetSchemeDiscount(ByVal sccode As String, ByVal billtype As String, ByVal rccode As String, ByVal pdcode As String, ByVal mhcode As String) As String
        ' Has the same parameter list again, forwarded to GetSchemeDiscount.
        Dim objDAL As New PharmacyDAL()
        Return objDAL.GetSchemeDiscount(sccode, billtype, rccode, pdcode, mhcode)
    End Function

    Public Function GetRateByRoomCategory(ByVal rccode As String, ByVal pdcode As String, Optional ByVal mhcode As String = "") As DataTable
        ' mhcode is optional and sent as "" when omitted.
        Dim objDAL As New PharmacyDAL()
        Return objDAL.GetRateByRoomCategory(rccode, pdcode, mhcode)
    End Function

    Public Function GetCoPayDetailsFromPatInsurance(ByVal insslno As String, Optional ByVal mhcode As String = "", Optional ByVal sccode As String = "") As DataTable
        ' mhcode and sccode default to "", so a call with only insslno sends two empty strings.
        Dim objDAL As New PharmacyDAL()
        Return objDAL.GetCoPayDetailsFromPatInsurance(insslno, mhcode, sccode)
    End Function

    Public Function BL_Patientinfo(ByVal ptno As String, Optional ByVal ipno As String = "", Optional ByVal erx As Boolean = False, Optional sVscslno As String = "") As DataTable
        ' erx defaults to False and sVscslno to "". All four values are forwarded unchanged.
        Dim objDAL As New PharmacyDAL()
        Return objDAL.BL_Patientinfo(ptno, ipno, erx, sVscslno)
    End Function
    Public Function BL_PatientinfoByEmiratesID(Optional ByVal emiratesID As String = "") As DataTable
        ' emiratesID is optional, so the method can be called with no argument and then sends "".
        Dim objDAL As New PharmacyDAL()
        Return objDAL.BL_PatientinfoByEmiratesID(emiratesID)
    End Function
    Public Function GetBedNo(ByVal bdcode As String) As String
        ' The bed number comes back as the DAL's String for the given bdcode.
        Dim objDAL As New PharmacyDAL()
        Return objDAL.GetBedNo(bdcode)
    End Function
    Public Function GetCashCollectedStatusForRefund(ByVal bmcslno As String, ByVal mhcode As String, ByVal oucode As String) As DataTable
        ' Shares its (bmcslno, mhcode, oucode) parameter list with the two "ForDelete" status
        ' methods, but calls a different DAL query.
        Dim objDAL As New PharmacyDAL()
        Return objDAL.GetCashCollectedStatusForRefund(bmcslno, mhcode, oucode)
    End Function

    Public Function LoadInsuranceDetails(ByVal PatientNo As String, Optional ByVal VscSlNo As String = "", Optional ByVal policy As String = "") As DataTable
        ' VscSlNo and policy default to "" when omitted.
        Dim objDAL As New PharmacyDAL()
        Return objDAL.LoadInsuranceDetails(PatientNo, VscSlNo, policy)
    End Function

    Public Function PatientNumberConvert(ByVal PatientNo As String) As String
        ' PatientNo is passed through, and the converted value is whatever string the DAL returns.
        Dim objDAL As New PharmacyDAL()
        Return objDAL.PatientNumberConvert(PatientNo)
    End Function
    Public Function GetPackageMedicineDetails(Optional cocode As String = "") As DataTable
        ' cocode is optional and is sent as "" when omitted.
        Dim objDAL As New PharmacyDAL()
        Return objDAL.GetPackageMedicineDetails(cocode)
    End Function
    Public Function GetPackageMedicine(Optional ByVal sFilterConditions As String = "") As DataTable
        ' An omitted filter reaches the DAL as "".
        Dim objDAL As New PharmacyDAL()
        Return objDAL.GetPackageMedicine(sFilterConditions)
    End Function

    Public Function GetCashCollectedStatusForDelete(ByVal bmcslno As String, ByVal mhcode As String, ByVal oucode As String) As DataTable
        ' Same parameters as GetCashCollectedStatusForRefund, routed to
        ' GetCashCollectedStatusForDelete.
        Dim objDAL As New PharmacyDAL()
        Return objDAL.GetCashCollectedStatusForDelete(bmcslno, mhcode, oucode)
    End Function

    Public Function GetCashCollectedStatusForRefundForDelete(ByVal bmcslno As String, ByVal mhcode As String, ByVal oucode As String) As DataTable
        ' Same parameters again, routed to GetCashCollectedStatusForRefundForDelete.
        Dim objDAL As New PharmacyDAL()
        Return objDAL.GetCashCollectedStatusForRefundForDelete(bmcslno, mhcode, oucode)
    End Function

    Public Function GetPaymentMode(ByVal bmcslno As String, ByVal mhcode As String) As String
        ' Returns the payment mode as the DAL's String for the given bill and mhcode.
        Dim objDAL As New PharmacyDAL()
        Return objDAL.GetPaymentMode(bmcslno, mhcode)
    End Function
    Public Function GetInsuredCustomer(ByVal cucode As String) As String
        ' cucode is forwarded, and the result is the DAL's string.
        Dim objDAL As New PharmacyDAL()
        Return objDAL.GetInsuredCustomer(cucode)
    End Function
    Public Function GetBarCodeByMedicine(ByVal itcode As String, ByVal doctype As String, ByVal docno As String, ByVal itcslno As String) As String
        ' The four document keys are passed in order, and the bar code string is returned
        ' unchanged.
        Dim objDAL As New PharmacyDAL()
        Return objDAL.GetBarCodeByMedicine(itcode, doctype, docno, itcslno)
    End Function

    Public Function GetPatientInsurance(ByVal ptno As String, ByVal mhcode As String, ByVal ipno As String) As DataTable
        ' ptno, mhcode and ipno are forwarded in this order.
        Dim objDAL As New PharmacyDAL()
        Return objDAL.GetPatientInsurance(ptno, mhcode, ipno)
    End Function

    Public Function LoadDirectICD(ByVal PatientNo As String, ByVal DoCode As String, ByVal ModuleName As String, ByVal ModuleNo As String, ByVal BillNo As String) As DataTable
        ' The five strings are passed positionally; ModuleName and ModuleNo sit between DoCode and
        ' BillNo.
        Dim objDAL As New PharmacyDAL()
        Return objDAL.LoadDirectICD(PatientNo, DoCode, ModuleName, ModuleNo, BillNo)
    End Function

    Public Function LoadDiagnosis(ByVal drslno As String) As DataTable
        ' drslno is the only key, and the table comes straight from the DAL.
        Dim objDAL As New PharmacyDAL()
        Return objDAL.LoadDiagnosis(drslno)
    End Function

    Public Function LoadERXMedicineDetails(ByVal drslno As String) As DataTable
        ' Uses the same drslno key as LoadDiagnosis and LoadERXPatientDetails.
        Dim objDAL As New PharmacyDAL()
        Return objDAL.LoadERXMedicineDetails(drslno)
    End Function
    Public Function LoadERXPatientDetails(ByVal drslno As String) As DataTable
        ' drslno is forwarded to LoadERXPatientDetails.
        Dim objDAL As New PharmacyDAL()
        Return objDAL.LoadERXPatientDetails(drslno)
    End Function
    Public Function GetItems(ByVal DoCode As String, ByVal PtNo As String, ByVal sMode As String, ByVal OPIP As String, Optional ByVal EntryMode As String = "", Optional ByVal filter As String = "", Optional ByVal codefilter As String = "") As DataTable
        ' The last three strings are optional and default to "".
        Dim objDAL As New PharmacyDAL()
        Return objDAL.GetItems(DoCode, PtNo, sMode, OPIP, EntryMode, filter, codefilter)
    End Function

    Public Function GetMedicineListAlias(Optional ByVal Searchval As String = "") As DataTable
        Dim objDAL As New PharmacyDAL()
        ' Calls the DAL method GetMedicineListAias, whose name differs from this method's.
        Return objDAL.GetMedicineListAias(Searchval)
    End Function

    Public Function GetNationalityCodeByNationality(ByVal nationality As String) As String
        ' The nationality text is passed through, and the code comes back as a String.
        Dim objDAL As New PharmacyDAL()
        Return objDAL.GetNationalityCodeByNationality(nationality)
    End Function

    Public Function GetItemByCategory(Optional ByVal mhcode As String = "", Optional ByVal ouCode As String = "", Optional ByVal category As String = "", Optional ByVal SearchVal As String = "") As DataTable
        ' All four parameters are optional, so a call with no arguments sends four empty strings.
        Dim objDal As New PharmacyDAL()
        Return objDal.GetItemByCategory(mhcode, ouCode, category, SearchVal)
    End Function

    Public Function GetMedicineDetailsByCategory(ByVal itCode As String, ByVal ouCode As String) As DataTable
        ' itCode and ouCode are forwarded in order.
        Dim objDal As New PharmacyDAL()
        Return objDal.GetMedicineDetailsByCategory(itCode, ouCode)
    End Function

    Public Function GenerateBarCode() As String
        Dim objDal As New PharmacyDAL()
        ' Takes no arguments; the bar code string is whatever the DAL generates on each call.
        Return objDal.GenerateBarCode()
    End Function

    Public Function SaveBarCodeDetails(ByVal _ListBilling As List(Of PharmacyDTO)) As Boolean
        Dim objDAL As New PharmacyDAL()
        ' Takes the same List(Of PharmacyDTO) type that SaveBilling uses for bill lines. The DAL's
        ' Boolean is returned.
        Return objDAL.SaveBarCodeDetails(_ListBilling)
    End Function


    Public Function GetGSTDetails(Optional ByVal itCode As String = "") As DataTable
        ' itCode is optional and defaults to "".
        Dim objDAL As New PharmacyDAL()
        Return objDAL.GetGSTDetails(itCode)
    End Function

    Public Function PB_BilledDetailsByEmiratesID(ByVal emiratesID As String, ByVal mhCode As String) As DataTable
        ' emiratesID and mhCode are forwarded in this order.
        Dim objDAL As New PharmacyDAL()
        Return objDAL.PB_BilledDetailsByEmiratesID(emiratesID, mhCode)
    End Function

    ''' <summary>
    ''' getting default discount percentage by itcode
    ''' </summary>
    ''' <param name="itCode"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetDefaultDiscPercByMedicine(ByVal itCode As String) As String
        ' The percentage comes back as the DAL's String, not a number.
        Dim objDAL As New PharmacyDAL()
        Return objDAL.GetDefaultDiscPercByMedicine(itCode)
    End Function
    Public Function GetAllergeticMedicineDetails(ByVal ptno As String) As DataTable
        ' ptno is the only key passed.
        Dim objDAL As New PharmacyDAL()
        Return objDAL.GetAllergeticMedicineDetails(ptno)
    End Function
    ''' <summary>
    ''' getting the previous hospital bill details by ptno
    ''' </summary>
    ''' <param name="ptNo"></param>
    ''' <param name="mhCode"></param>
    ''' <param name="ouCode"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetPreviousBillDetls(ByVal ptNo As String, ByVal mhCode As String, ByVal ouCode As String) As DataTable
        ' The three keys are forwarded in the order declared.
        Dim objDAL As New PharmacyDAL()
        Return objDAL.GetPreviousBillDetls(ptNo, mhCode, ouCode)
    End Function
    ''' <summary>
    ''' Has no access modifier, and a VB class Function without one is Public. bmcslno defaults to
    ''' "".
    ''' </summary>
    Function GetDischargeBilldetlsForAccountPost(ByVal oucode As String, ByVal mhcode As String, ByVal dmcslno As String, Optional ByVal bmcslno As String = "") As DataTable
        Dim objDAL As New PharmacyDAL()
        Return objDAL.GetDischargeBilldetlsForAccountPost(oucode, mhcode, dmcslno, bmcslno)
    End Function
    Public Function GetPharmacyDayclose(ByVal rfcslno As String, ByVal cncode As String, ByVal oucode As String) As Integer
        ' rfcslno, cncode and oucode are forwarded, and the DAL's Integer is returned.
        Dim objDAL As New PharmacyDAL()
        Return objDAL.GetPharmacyDayclose(rfcslno, cncode, oucode)
    End Function
    Public Function GetUserWiseDayclose(ByVal bmcslno As String, ByVal uscode As String, ByVal cnCode As String, ByVal ouCode As String, ByVal billdate As Date, Optional ByVal sFrom As String = "") As Integer
        ' billdate is typed as Date and sFrom defaults to "". The DAL's Integer is returned
        ' unchanged.
        Dim objDAL As New PharmacyDAL()
        Return objDAL.GetUserWiseDayclose(bmcslno, uscode, cnCode, ouCode, billdate, sFrom)
    End Function
    Public Function GetPaymentModeForPatient(ByVal ptNo As String, ByVal insSlno As String, ByVal ipOp As String, ByVal ptCode As String, ByVal cModule As String, Optional ByVal doCode As String = "") As DataTable
        ' doCode is the only optional parameter and is sent as "" when omitted.
        Dim objDAL As New PharmacyDAL()
        Return objDAL.GetPaymentModeForPatient(ptNo, insSlno, ipOp, ptCode, cModule, doCode)
    End Function
    ''' <summary>
    ''' for checking medicine existing in stock
    ''' </summary>
    ''' <param name="oucode"></param>
    ''' <param name="itemcode"></param>
    ''' <param name="docno"></param>
    ''' <param name="itcslno"></param>
    ''' <param name="doctype"></param>
    ''' <param name="batchno"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetStockMedicineByBatch(ByVal oucode As String, ByVal itemcode As String, ByVal docno As String, ByVal itcslno As String, ByVal doctype As String, ByVal batchno As String) As DataTable
        ' Note the argument order: docno and itcslno come before doctype, then batchno.
        Dim objDAL As New PharmacyDAL()
        Return objDAL.GetStockMedicineByBatch(oucode, itemcode, docno, itcslno, doctype, batchno)
    End Function
    ''' <summary>
    ''' for checking the medicine expired for not
    ''' </summary>
    ''' <param name="oucode"></param>
    ''' <param name="itemcode"></param>
    ''' <param name="docno"></param>
    ''' <param name="itcslno"></param>
    ''' <param name="doctype"></param>
    ''' <param name="batchno"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CheckExpiredMedicineByBatch(ByVal oucode As String, ByVal itemcode As String, ByVal docno As String, ByVal itcslno As String, ByVal doctype As String, ByVal batchno As String) As String
        ' Uses the same six parameters and order as GetStockMedicineByBatch, but returns a String.
        Dim objDAL As New PharmacyDAL()
        Return objDAL.CheckExpiredMedicineByBatch(oucode, itemcode, docno, itcslno, doctype, batchno)
    End Function
    Public Function GetItemDetailsByBarCode(ByVal oucode As String, ByVal mhcode As String, ByVal barcode As String) As DataTable
        ' oucode, mhcode and barcode are forwarded in order.
        Dim objDAL As New PharmacyDAL()
        Return objDAL.GetItemDetailsByBarCode(oucode, mhcode, barcode)
    End Function
    Public Function GetPatientCode(ByVal counter As String) As DataTable
        ' counter is the only argument.
        Dim objDAL As New PharmacyDAL()
        Return objDAL.GetPatientCode(counter)
    End Function
    Public Function FindInPatientNo(ByVal PatientCode As String, ByVal mhcode As String) As String
        ' Delegates to IPAdmissionDAL rather than PharmacyDAL, passing PatientCode and mhcode.
        Dim objDAL As New IPAdmissionDAL()
        Return objDAL.FindInPatientNo(PatientCode, mhcode)
    End Function

    Public Function GetLinkedPatient(ByVal mainptno As String) As DataTable
        ' Creates the DAL inline and discards it right after the single call.
        Return New PharmacyDAL().GetLinkedPatient(mainptno)
    End Function

    Public Function GetInsuranceList(ByVal ptno As String, ByVal mhcode As String, Optional ByVal inNo As String = "", Optional ByVal insslno As String = "", Optional ByVal erx As String = "", Optional ByVal ipOp As String = "") As DataTable
        ' The four trailing strings are optional and default to "".
        Dim objDAL As New PharmacyDAL()
        Return objDAL.GetInsuranceList(ptno, mhcode, inNo, insslno, erx, ipOp)
    End Function

    Public Function UpdateDispenseStatus(ByVal erxrefno As String) As Boolean
        ' erxrefno is forwarded and the DAL's Boolean is returned.
        Dim objDAL As New PharmacyDAL()
        Return objDAL.UpdateDispenseStatus(erxrefno)
    End Function
    Public Function GetMedicineMarkList(ByVal oucode As String) As DataTable
        ' oucode is the only argument.
        Dim objDAL As New PharmacyDAL()
        Return objDAL.GetMedicineMarkList(oucode)
    End Function
    Public Function SaveMedicineReturnMArking(ByVal retDate As String, ByVal mrc_slno As String, ByVal it_code As String, ByVal itc_batchno As String) As Boolean
        Dim objDal As New PharmacyDAL()
        ' CDate turns retDate into a Date using the current culture's formats before the DAL call.
        ' Text it cannot read throws InvalidCastException here.
        Return objDal.SaveMedicineReturnMArking(CDate(retDate), mrc_slno, it_code, itc_batchno)
    End Function

    Public Function GetPendingPharmacyMedicinesDetails(ByVal phcode As String, ByVal filter As String) As DataTable
        ' phcode and filter are passed through unchanged.
        Dim objDAL As New PharmacyDAL()
        Return objDAL.GetPendingPharmacyMedicinesDetails(phcode, filter)
    End Function

    Public Function GetOutlet() As DataTable
        ' Takes no arguments.
        Dim objDAL As New PharmacyDAL()
        Return objDAL.GetOutlet()
    End Function

    Public Function UpdatePendingMedicineDetails(ByVal mhcode As String, ByVal machine As String, ByVal user As String, ByVal List As List(Of PendingMedicineDto)) As Boolean
        ' The whole PendingMedicineDto list is handed to the DAL in one call with mhcode, machine
        ' and user.
        Dim objDAL As New PharmacyDAL()
        Return objDAL.UpdatePendingMedicineDetails(mhcode, machine, user, List)
    End Function

    Public Function UpdateERXMedicineDetails(ByVal ListDiagnosis As List(Of ERXDTO), ByVal ListMedicineDetails As List(Of ERXDTO)) As Boolean
        ' Both ERXDTO lists are passed together in one DAL call.
        Dim objDal As New PharmacyDAL()
        Return objDal.UpdateERXMedicineDetails(ListDiagnosis, ListMedicineDetails)
    End Function

#Region "Expiry Medicine"

    Public Function GetExpiryMedicine(ByVal days As String, ByVal oucode As String) As DataTable
        ' days is a String, not a number, and is forwarded as is.
        Dim objDAL As New PharmacyDAL()
        Return objDAL.GetExpiryMedicine(days, oucode)
    End Function

#End Region

    Public Function GetOutletDetails(ByVal sstring As String) As DataTable
        ' Uses the shared _pharmacyDAL instance, as do the issue and department-return methods
        ' that follow.
        Return _pharmacyDAL.GetOutletDetails(sstring)
    End Function

    Public Function GetIssueSlno(ByVal IssueNo As String, ByVal IssueDate As DateTime, ByVal OuCode As String) As String
        ' IssueDate is a DateTime and is passed on without conversion.
        Return _pharmacyDAL.GetIssueSlno(IssueNo, IssueDate, OuCode)
    End Function

    Public Function GetIssueNumbers(ByVal IssueFromDate As Date, ByVal IssueToDate As Date, ByVal OuCode As String) As DataTable
        ' The date range bounds are passed as Date values.
        Return _pharmacyDAL.GetIssueNumbers(IssueFromDate, IssueToDate, OuCode)
    End Function

    Public Function GetIssuemaster(ByVal ImcSlNo As String) As DataTable
        ' ImcSlNo is the only key.
        Return _pharmacyDAL.GetIssuemaster(ImcSlNo)
    End Function

    Public Function CheckVisibility(ByVal OuCode As String) As DataTable
        ' OuCode is forwarded through the shared instance.
        Return _pharmacyDAL.CheckVisibility(OuCode)
    End Function

    Public Function GetIssueDetails(ByVal ImcSlNo As String) As DataTable
        ' Uses the same ImcSlNo key as GetIssuemaster.
        Return _pharmacyDAL.GetIssueDetails(ImcSlNo)
    End Function

    Public Function GetDeptRetMastDrNo(ByVal OuCode As String) As String
        ' Returns the DAL's String.
        Return _pharmacyDAL.GetDeptRetMastDrNo(OuCode)
    End Function

    Public Function SaveDepartmentReturn(ByVal DeptReturnDtoList As List(Of DeptReturnDto), ByVal DeptReturnDetlList As List(Of DeptReturnDetl)) As Boolean
        ' Both lists go to the DAL in one call, and its Boolean is returned.
        Return _pharmacyDAL.SaveDepartmentReturn(DeptReturnDtoList, DeptReturnDetlList)
    End Function

    Public Function GetSlno(ByVal ImcSlNo As String) As String
        ' Returns the DAL's String for ImcSlNo.
        Return _pharmacyDAL.GetSlno(ImcSlNo)
    End Function

    Public Function SearchDepartmentReturn(ByVal ou_code As String, Optional ByVal fromdate As DateTime = Nothing, Optional ByVal todate As DateTime = Nothing) As Object
        ' Omitted dates arrive as Nothing, which for DateTime is the type's default value, not a
        ' null. The result is typed Object.
        Return _pharmacyDAL.SearchDepartmentReturn(ou_code, fromdate, todate)
    End Function

    Public Function LoadSearchData(ByVal DrcSlNo As String) As DataTable
        ' DrcSlNo is forwarded through the shared instance.
        Return _pharmacyDAL.LoadSearchData(DrcSlNo)
    End Function

    Public Function DeleteDeptReturn(ByVal drcSlno As String, ByVal DrNoList As List(Of String), ByVal DrnAmount As String) As Boolean
        ' DrNoList and the DrnAmount string are passed through with drcSlno.
        Return _pharmacyDAL.DeleteDeptReturn(drcSlno, DrNoList, DrnAmount)
    End Function

    Public Function GetCancelledBill(ByVal oucode As String, ByVal frmVal As Date, ByVal toVal As Date, ByVal phcounter As String) As DataTable
        Dim objDal As New PharmacyDAL()
        ' The date bounds are Date values, passed with the counter code.
        Return objDal.GetCancelledBill(oucode, frmVal, toVal, phcounter)
    End Function

    Public Function GetBillingRegister(ByVal frmVal As DateTime, ByVal toVal As DateTime, ByVal oucode As String, Optional ByVal sItCode As String = "") As DataTable
        Dim obj As New PharmacyDAL()
        ' Calls the DAL method GetBillRegister; sItCode defaults to "".
        Return obj.GetBillRegister(frmVal, toVal, oucode, sItCode)
    End Function

    Public Function getdailystatementdetailed(ByVal frmVal As DateTime, ByVal toVal As DateTime, ByVal phcounter As String, ByVal phcode As String) As DataTable
        Dim obj As New PharmacyDAL()
        ' Takes DateTime bounds followed by phcounter and phcode.
        Return obj.getdailystatementdetailed(frmVal, toVal, phcounter, phcode)
    End Function

    Public Function GetphparamData(ByVal phcode As String) As DataTable
        ' phcode is the only argument.
        Dim obj As New PharmacyDAL()
        Return obj.GetphparamData(phcode)
    End Function
    Public Function GetphDate(ByVal phcode As String) As DataTable
        ' phcode is forwarded and the table is returned.
        Dim obj As New PharmacyDAL()
        Return obj.GetphDate(phcode)
    End Function
    Public Function GetphInsurance() As DataTable
        ' Takes no arguments.
        Dim obj As New PharmacyDAL()
        Return obj.GetphInsurance()
    End Function
#Region "ERX"
    Public Function GetErxDetails(phcode As String, Fdate As Date, Tdate As Date, _filter As String) As DataTable
        ' The Date bounds sit between phcode and _filter.
        Dim objDAL As New PharmacyDAL()
        Return objDAL.GetErxDetails(phcode, Fdate, Tdate, _filter)
    End Function

    Public Function Getdrslno(ByVal ptno As String, ByVal erxrefno As String, ByVal memid As String) As DataTable
        ' This overload takes three strings and returns a DataTable. The one-argument Getdrslno
        ' returns a String, so which one runs depends on how many arguments are given.
        Dim objDAL As New PharmacyDAL()
        Return objDAL.Getdrslno(ptno, erxrefno, memid)
    End Function

    Public Function CheckRateUpdationStatus(Optional drslno As String = "") As String
        ' drslno is optional and defaults to "".
        Dim objDAL As New PharmacyDAL()
        Return objDAL.CheckRateUpdationStatus(drslno)
    End Function

    Public Function CheckErxMedicineReturnStatus(Optional erxrefno As String = "", Optional ptno As String = "") As DataTable
        ' Both keys are optional and are sent as "" when omitted.
        Dim objDal As New PharmacyDAL()
        Return objDal.CheckErxMedicineReturnStatus(erxrefno, ptno)
    End Function

    Public Function GetERXDispenseDetails(Optional erxrefno As String = "") As DataTable
        ' erxrefno defaults to "".
        Dim objDal As New PharmacyDAL()
        Return objDal.GetERXDispenseDetails(erxrefno)
    End Function

    Public Function Chkcurstat(ByVal erxupid As String) As DataTable
        ' erxupid is forwarded.
        Dim obj As New PharmacyDAL()
        Return obj.Chkcurstat(erxupid)
    End Function

    Public Function GetPriorauthmaster(ByVal drslno As String) As DataTable
        ' Uses the same drslno key as Getpriorauthdetails, GetMedReqmaster and GetMedReqDetl.
        Dim obj As New PharmacyDAL()
        Return obj.GetPriorauthmaster(drslno)
    End Function

    Public Function GetCustomername(ByVal cucode As String) As DataTable
        ' cucode is forwarded.
        Dim obj As New PharmacyDAL()
        Return obj.GetCustomername(cucode)
    End Function

    Public Function GetInsr() As DataTable
        ' Takes no arguments.
        Dim obj As New PharmacyDAL()
        Return obj.GetInsr()
    End Function

    Public Function Getpriorauthdetails(ByVal drslno As String) As DataTable
        ' drslno is forwarded.
        Dim obj As New PharmacyDAL()
        Return obj.Getpriorauthdetails(drslno)
    End Function

    Public Function GetMedReqmaster(ByVal drslno As String) As DataTable
        ' drslno is forwarded.
        Dim obj As New PharmacyDAL()
        Return obj.GetMedReqmaster(drslno)
    End Function

    Public Function GetMedReqDetl(ByVal drslno As String) As DataTable
        ' drslno is forwarded.
        Dim obj As New PharmacyDAL()
        Return obj.GetMedReqDetl(drslno)
    End Function

    Public Function GetDiagdetl(ByVal drslno As String) As DataTable
        ' drslno is forwarded.
        Dim obj As New PharmacyDAL()
        Return obj.GetDiagdetl(drslno)
    End Function

    Public Function GetDoctor(Optional ByVal doCode As String = "") As DataTable
        ' doCode is optional and defaults to "".
        Dim obj As New PharmacyDAL()
        Return obj.GetDoctor(doCode)
    End Function

    Public Function GetExtERXCount(ByVal erxrefno As String) As DataTable
        ' erxrefno is forwarded.
        Dim obj As New PharmacyDAL()
        Return obj.GetExtERXCount(erxrefno)
    End Function

    Public Function fetchpatdet(ByVal erxupid As String) As DataTable
        ' Uses the same erxupid key as Chkcurstat and Getitemuploaddetl.
        Dim obj As New PharmacyDAL()
        Return obj.fetchpatdet(erxupid)
    End Function
    Public Function GetRefDoctorfull() As DataTable
        ' Takes no arguments, unlike GetRefDoctor, which filters by registration number.
        Dim obj As New PharmacyDAL()
        Return obj.GetRefDoctorfull()
    End Function


    Public Function GetRefDoctor(ByVal docregno As String) As DataTable
        ' docregno is forwarded.
        Dim obj As New PharmacyDAL()
        Return obj.GetRefDoctor(docregno)
    End Function

    Public Function Getsalutation() As DataTable
        ' Takes no arguments.
        Dim obj As New PharmacyDAL()
        Return obj.Getsalutation()
    End Function

    Public Function GetErxupID(ByVal erxrefno As String, ByVal memid As String) As DataTable
        ' erxrefno and memid are passed in this order.
        Dim obj As New PharmacyDAL()
        Return obj.GetErxupID(erxrefno, memid)
    End Function

    Public Function calculateAge(ByVal curdate As Date, ByVal dob As Date) As DataTable
        Dim objDal As New PharmacyDAL()
        ' The age is worked out inside the DAL from curdate and dob and is returned as a
        ' DataTable, not a number.
        Return objDal.calculateAge(curdate, dob)
    End Function
    Public Function Getitemuploaddetl(ByVal erxupid As String) As DataTable
        Dim objDal As New PharmacyDAL()
        ' erxupid is forwarded.
        Return objDal.Getitemuploaddetl(erxupid)
    End Function

    Public Function Getmeddesc(ByVal drgcode As String) As DataTable
        Dim obj As New PharmacyDAL()
        ' drgcode is forwarded.
        Return obj.Getmeddesc(drgcode)
    End Function

    Public Function SaveInsurance(ByVal objins As InsuranceDto) As Boolean
        Dim obj As New PharmacyDAL()
        ' The whole InsuranceDto is passed and the DAL's Boolean is returned.
        Return obj.SaveInsurance(objins)
    End Function

    Public Function SaveERX(ByVal ptname As String, ByVal sacode As String, _
   ByVal refdoc As String, ByVal drslno As String, ByVal erxupid As String, Optional ByVal inslno As String = "", Optional ByVal ptno As String = "") As Boolean
        ' The seven strings are forwarded in declared order; inslno and ptno default to "".
        Dim obj As New PharmacyDAL()
        Return obj.SaveERX(ptname, sacode, refdoc, drslno, erxupid, inslno, ptno)
    End Function

#End Region

    Public Function GetPharmacyRoudingDetails(counter As String, mhCode As String, phCode As String) As DataTable
        ' counter, mhCode and phCode are forwarded in this order.
        Dim objDAL As New PharmacyDAL()
        Return objDAL.GetPharmacyRoudingDetails(counter, mhCode, phCode)
    End Function

    '-----------------------erx Bill Checking count---------
    Public Function CheckerxBilledCount(Optional erxrefno As String = "") As String
        ' erxrefno defaults to "". The count comes back as a String.
        Dim objDal As New PharmacyDAL()
        Return objDal.CheckerxBilledCount(erxrefno)
    End Function

    Public Function CheckerxCreditBilledCount(Optional erxrefno As String = "") As String
        ' Same shape as CheckerxBilledCount but calls the credit variant.
        Dim objDal As New PharmacyDAL()
        Return objDal.CheckerxCreditBilledCount(erxrefno)
    End Function

    Public Function Getdrslno(Optional erxupid As String = "") As String

        Dim objDal As New PharmacyDAL()
        ' Called with zero or one argument, this overload is the one chosen and returns a String.
        Return objDal.Getdrslno(erxupid)
    End Function

    Public Function GetERXDowloadedPatientDetails(Optional drslno As String = "") As DataTable
        Dim objDal As New PharmacyDAL()
        ' drslno defaults to "".
        Return objDal.GetERXDowloadedPatientDetails(drslno)
    End Function

    Public Function GetSchemeDetls(insslno As String) As DataTable
        Dim objDal As New PharmacyDAL()
        ' insslno is forwarded.
        Return objDal.GetSchemeDetls(insslno)
    End Function

    Public Function GetPattypeNameAndCode() As DataTable
        Dim objDAL As New PharmacyDAL()
        ' Takes no arguments.
        Return objDAL.GetPattypeNameAndCode()
    End Function

    Public Function GetPhCounterDetails(ByVal cnCode As String) As DataTable
        Dim objDAL As New PharmacyDAL()
        ' cnCode is forwarded.
        Return objDAL.GetPhCounterDetails(cnCode)
    End Function

    Public Function GetParamDetails(ByVal mhCode As String, ByVal ouCode As String) As DataTable
        Dim objDAL As New PharmacyDAL()
        ' mhCode and ouCode are passed in this order.
        Return objDAL.GetParamDetails(mhCode, ouCode)
    End Function

    Public Function GetRgbDetails(ByVal sString As String) As DataTable
        Dim objDAL As New PharmacyDAL()
        ' sString is forwarded unchanged.
        Return objDAL.GetRgbDetails(sString)
    End Function

    Public Function SavePharmacyParameter(ByVal _pharmacyParamDto As PharmacyParamDto, ByVal _multihospitalDto As MultiHospitalDto, ByVal _hospitalDto As HospitalDto, ByVal _pharamDto As PharmDto, ByVal _outletDto As OutletDto, ByVal _phCounterDto As PhCounterDto) As Boolean
        Dim objDAL As New PharmacyDAL()
        ' The six DTOs go to the DAL in one call, and one Boolean reports the combined result.
        Return objDAL.SavePharmacyParameter(_pharmacyParamDto, _multihospitalDto, _hospitalDto, _pharamDto, _outletDto, _phCounterDto)
    End Function

    Public Function GetCommonProcedures() As DataTable
        Dim objDAL As New PharmacyDAL()
        ' Takes no arguments.
        Return objDAL.GetCommonProcedures()
    End Function

    Public Function GetCommonmedicineDetls(ByVal cocode As String) As DataTable
        Dim objDAL As New PharmacyDAL()
        ' cocode is forwarded.
        Return objDAL.GetCommonmedicineDetls(cocode)
    End Function

    ''' <summary>
    ''' for getting stock availability in store
    ''' </summary>
    ''' <param name="itCode"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetStockInStore(ByVal itCode As String) As String
        Dim objDAL As New PharmacyDAL()
        ' Stock is returned as the DAL's String.
        Return objDAL.GetStockInStore(itCode)
    End Function

    Public Function GetTax(Optional ByVal SearchVal As String = "") As DataTable
        Dim objDAL As New PharmacyDAL()
        ' SearchVal defaults to "".
        Return objDAL.GetTax(SearchVal)
    End Function

    Public Function GetHoldBillDetails(ByVal ouCode As String, Optional ByVal ptNo As String = "", Optional ByVal sPatname As String = "") As DataTable
        Dim objDAL As New PharmacyDAL()
        ' ptNo and sPatname default to "".
        Return objDAL.GetHoldBillDetails(ouCode, ptNo, sPatname)
    End Function

    Public Function LoadHoldBillDetails(ByVal bmnSlno As String) As DataTable
        Dim objDAL As New PharmacyDAL()
        ' bmnSlno is forwarded.
        Return objDAL.LoadHoldBillDetails(bmnSlno)
    End Function

    ''' <summary>
    ''' getting medicine details for particular prescription category
    ''' </summary>
    ''' <param name="drSlno"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetMedicinePrescriptionDetails(ByVal drSlno As String) As DataTable
        Dim objDAL As New PharmacyDAL()
        ' drSlno is forwarded.
        Return objDAL.GetMedicinePrescriptionDetails(drSlno)
    End Function

    ''' <summary>
    ''' for getting OTHER prescriptions
    ''' </summary>
    ''' <param name="vscSlno"></param>
    ''' <param name="ptNo"></param>
    ''' <param name="doCode"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetOtherAdvices(ByVal vscSlno As String, ByVal ptNo As String, ByVal doCode As String) As DataTable
        Dim objDAL As New PharmacyDAL()
        ' The three keys are forwarded in order.
        Return objDAL.GetOtherAdvices(vscSlno, ptNo, doCode)
    End Function

    Public Function GetGenericCombDetails(ByVal searchVal As String) As DataTable
        Dim objDAL As New PharmacyDAL()
        ' searchVal is forwarded.
        Return objDAL.GetGenericCombDetails(searchVal)
    End Function

    Public Function GetGenericWiseMedicineDetails(ByVal ouCode As String, ByVal cmCode As String, ByVal mcCode As String, ByVal stockNil As String) As DataTable
        Dim objDAL As New PharmacyDAL()
        ' The stockNil string is passed last, after the two codes.
        Return objDAL.GetGenericWiseMedicineDetails(ouCode, cmCode, mcCode, stockNil)
    End Function

    Public Function GetGenericWiseMedicineBatchDetails(ByVal itCode As String, ByVal ouCode As String) As DataTable
        Dim objDAL As New PharmacyDAL()
        ' itCode and ouCode are forwarded in order.
        Return objDAL.GetGenericWiseMedicineBatchDetails(itCode, ouCode)
    End Function

    Public Function GetMedicineDetails(ByVal itCode As String) As DataTable
        Dim objDAL As New PharmacyDAL()
        ' itCode is forwarded.
        Return objDAL.GetMedicineDetails(itCode)
    End Function

    Public Function BillDetailsForClone(ByVal bmcSlno As String) As DataTable
        Dim objDAL As New PharmacyDAL()
        ' bmcSlno is forwarded.
        Return objDAL.BillDetailsForClone(bmcSlno)
    End Function

    Public Function GetBillRefundRequestDetails(ByVal bmcSlno As String, ByVal mhCode As String) As DataTable
        Dim objDAL As New PharmacyDAL()
        ' bmcSlno and mhCode are passed in this order.
        Return objDAL.GetBillRefundRequestDetails(bmcSlno, mhCode)
    End Function

    Public Function CheckCancelRequest(ByVal prSlno As String, ByVal itCode As String, ByVal reqQty As Integer) As String
        Dim objDAL As New PharmacyDAL()
        ' reqQty is an Integer and the reply is a String.
        Return objDAL.CheckCancelRequest(prSlno, itCode, reqQty)
    End Function

    Public Function CreditCollectionChecking(ByVal bmcSlno As String) As String
        Dim objDAL As New PharmacyDAL()
        ' bmcSlno is forwarded.
        Return objDAL.CreditCollectionChecking(bmcSlno)
    End Function

    Public Function RequestSelectionChecking(ByVal drSlno As String) As DataTable
        Dim objDAL As New PharmacyDAL()
        ' drSlno is forwarded.
        Return objDAL.RequestSelectionChecking(drSlno)
    End Function

    ''' <summary>
    ''' get taxapply, age, gender 
    ''' </summary>
    ''' <param name="ipno"></param>
    ''' <param name="vscSlno"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetTaxRequiredParameter(ByVal ipno As String, Optional ByVal vscSlno As String = "") As DataTable
        Dim objDAL As New PharmacyDAL()
        ' vscSlno defaults to "".
        Return objDAL.GetTaxRequiredParameter(ipno, vscSlno)
    End Function

    ''' <summary>
    ''' getting outlet code for multihospital from other hospital outlet code
    ''' </summary>
    ''' <param name="mhcode"></param>
    ''' <param name="oucode"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetouCode(ByVal mhcode As String, ByVal oucode As String) As String
        Dim objDAL As New PharmacyDAL
        ' mhcode and oucode are passed in this order.
        Return objDAL.GetouCode(mhcode, oucode)
    End Function

    Public Function RemoveProcedure(ByVal _ListremovePro As List(Of ERXDTO)) As Boolean
        Dim objDAL As New PharmacyDAL()
        ' The list of ERXDTO items is passed whole.
        Return objDAL.RemoveProcedure(_ListremovePro)
    End Function

    Public Function GetTopupDetailPrint(ByVal bmcSlno As String, Optional ByVal flag As String = "") As DataTable
        Dim objDAL As New PharmacyDAL()
        ' flag defaults to "".
        Return objDAL.GetTopupDetailPrint(bmcSlno, flag)
    End Function

    Public Function GetHospitalParamSettingsPh() As DataTable
        Dim objDAL As New PharmacyDAL()
        ' Takes no arguments.
        Return objDAL.GetHospitalParamSettingsPh()
    End Function

    Public Function GetGenericWiseDuplicateItem(ByVal ptNo As String, ByVal bmdDate As Date, ByVal itCode As String) As DataTable
        Dim objDAL As New PharmacyDAL()
        ' bmdDate is a Date value.
        Return objDAL.GetGenericWiseDuplicateItem(ptNo, bmdDate, itCode)
    End Function

    ''' <summary>
    ''' getting CPOE medicine details from pharamcy medical request
    ''' </summary>
    ''' <param name="ptName"></param>
    ''' <param name="ptNo"></param>
    ''' <param name="docName"></param>
    ''' <param name="fromDate"></param>
    ''' <param name="toDate"></param>
    ''' <param name="type"></param>
    ''' <param name="sNSReq"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetCPOEMedicineDetails(ByVal ptName As String, ByVal ptNo As String, ByVal docName As String, ByVal fromDate As Date, ByVal toDate As Date, Optional ByVal type As String = "", Optional ByVal sNSReq As String = "") As DataTable
        Dim objDAL As New PharmacyDAL
        ' type and sNSReq default to "".
        Return objDAL.GetCPOEMedicineDetails(ptName, ptNo, docName, fromDate, toDate, type, sNSReq)
    End Function

    Public Function GetOutletStorewiseStock(ByVal sItCode As String) As DataTable
        Dim objDAL As New PharmacyDAL
        ' sItCode is forwarded.
        Return objDAL.GetOutletStorewiseStock(sItCode)
    End Function

#Region "Token Number Service"

    '''' <summary>
    '''' Get Pharmacy Room Mapped List 09/10/2016
    '''' </summary>
    '''' <returns></returns>
    '''' <remarks></remarks>
    Public Function GetPharmacyRoomMapped(ByVal ouCode As String, ByVal cnCode As String) As String
        Dim objDAL As New PharmacyDAL
        ' ouCode and cnCode are forwarded, and the result is a String.
        Return objDAL.GetPharmacyRoomMapped(ouCode, cnCode)
    End Function

    Public Function GetOutletWiseCurrentToken(ByVal ouCode As String, Optional ByVal iToken As String = "", Optional ByVal sFromCall As String = "") As DataTable
        Dim objDAL As New PharmacyDAL()
        ' The token is passed as a String; iToken and sFromCall default to "".
        Return objDAL.GetOutletWiseCurrentToken(ouCode, iToken, sFromCall)
    End Function

    Public Function GetCurrentMaxToken(ByVal ouCode As String) As String
        Dim objDal As New PharmacyDAL()
        ' Returns the DAL's String for ouCode.
        Return objDal.GetCurrentMaxToken(ouCode)
    End Function

    Public Function UpdateCallTokenDetails(ByVal ouCode As String, ByVal cnCode As String, ByVal iToken As String, Optional ByVal sMode As String = "", Optional ByVal trnSlno As String = "") As String
        Dim objDAL As New PharmacyDAL()
        ' sMode and trnSlno default to "", and the DAL's String is returned.
        Return objDAL.UpdateCallTokenDetails(ouCode, cnCode, iToken, sMode, trnSlno)
    End Function

    Public Function GetTokenDetails(ByVal ouCode As String, ByVal cnCode As String, ByVal iToken As String, Optional ByVal sMode As String = "") As String
        Dim objDal As New PharmacyDAL()
        Return objDal.GetTokenDetails(ouCode, iToken, sMode)
    End Function

    Public Function GetTokenListDetails(ByVal ouCode As String) As DataTable
        Dim objDal As New PharmacyDAL()
        ' ouCode is forwarded.
        Return objDal.GetTokenListDetails(ouCode)
    End Function

#End Region

    Public Function GetAdditionalInfoForItem(ByVal itCode As String, ByVal ouCode As String) As DataTable
        Dim objDAL As New PharmacyDAL()
        ' itCode and ouCode are passed in this order.
        Return objDAL.GetAdditionalInfoForItem(itCode, ouCode)
    End Function

    Public Function DeleteHoldBillDetails(ByVal Slno As String, ByVal Ptno As String) As Boolean
        Dim objDal As New PharmacyDAL()
        ' Slno and Ptno are forwarded, and the DAL's Boolean is returned.
        Return objDal.DeleteHoldBillDetails(Slno, Ptno)
    End Function

    Public Function GetTaxByCode(ByVal txCode As String) As DataTable
        Dim objDAL As New PharmacyDAL()
        ' txCode is forwarded.
        Return objDAL.GetTaxByCode(txCode)
    End Function

    ''' <summary>
    '''' bill wise medical request details
    ''' </summary>
    ''' <param name="bmcSlno"></param>
    ''' <param name="ptno"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetMedRequestDetails(ByVal bmcSlno As String, ByVal ptno As String) As DataTable
        Dim objDAL As New PharmacyDAL()
        ' bmcSlno and ptno are passed in this order.
        Return objDAL.GetMedRequestDetails(bmcSlno, ptno)
    End Function

    Public Function GetPaymentModewiseAmount(ByVal bmcSlno As String) As DataTable
        Dim objDal As New PharmacyDAL()
        ' bmcSlno is forwarded.
        Return objDal.GetPaymentModewiseAmount(bmcSlno)
    End Function

    Public Function GetBilledPrescDetails(ByVal bmcSlno As String, Optional ByVal Lowercase As String = "") As DataTable
        Dim objDAL As New PharmacyDAL()
        ' Lowercase defaults to "".
        Return objDAL.GetBilledPrescDetails(bmcSlno, Lowercase)
    End Function
    Public Function GetMedicinePrescriptionSticker(ByVal sBmcSlno As String, ByVal sBillType As String) As DataTable
        Dim objDAL As New PharmacyDAL()
        ' sBmcSlno and sBillType are passed in order.
        Return objDAL.GetMedicinePrescriptionSticker(sBmcSlno, sBillType)
    End Function

    Public Function CheckPharmacyPrescAvailable(ByVal sBmcSlno As String) As Integer
        Dim objDAL As New PharmacyDAL()
        ' Returns the DAL's Integer.
        Return objDAL.CheckPharmacyPrescAvailable(sBmcSlno)
    End Function

    Public Function GetDiscardReason(ByVal sFrom As String) As DataTable
        Dim objDAL As New PharmacyDAL()
        ' sFrom is forwarded.
        Return objDAL.GetDiscardReason(sFrom)
    End Function


    Public Function GetPharmProcWithotVisit(ByVal ptno As String, ByVal IssueFromDate As Date, ByVal IssueToDate As Date) As DataTable
        Dim objDAL As New PharmacyDAL()
        ' The Date bounds follow ptno.
        Return objDAL.GetPharmProcWithotVisit(ptno, IssueFromDate, IssueToDate)
    End Function

    Public Function GetMandatoryFieldList(screen As String) As DataTable
        ' Uses the shared _pharmacyDAL; screen is forwarded.
        Return _pharmacyDAL.GetMandatoryFieldList(screen)
    End Function

End Class
