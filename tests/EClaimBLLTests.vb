' Tests EClaimBLL across claim submission, logging, remittance payments and write-offs, record
' locks, and invoice lines read net of refunds. Each fact seeds only the tables it needs, and some
' first set the session flag CentralHospital. Amounts and counts are checked both in the returned
' tables and in the rows written, and many expected values are worked out from the seeded numbers.
' PutRemittance seeds one shared remittance, and the PayDay field gives its pay time, so the
' payment and write-off facts start from the same data.
Imports System.Collections.Generic
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' EClaimBLL.Btngeneratefn: generating an e-claim submission. It takes the next submission number
''' (GEN_INSSUBMISSTIONNO from INS_PARAM, which it moves on), writes INS_ECLAIMSUB with its insurers
''' (INS_ECLAIMSUBDETL) and, for each ticked bill only, an INS_CLAIMSTATUS row 'S' with the bill's
''' claim flag set; Getdgsubsearch and GetIncode read the submission back.
''' </summary>
Public Class EClaimBLLTests

    ''' <summary>
    ''' The submission counter in INS_PARAM stands at 41, so this submission is 42. Only bill B1 is
    ''' ticked, so only B1 gets a claim status row and a claim flag.
    ''' </summary>
    <Fact>
    Public Sub SubmissionIsWrittenForTickedBillsAndReadBack()
        TestDb.StartPage()
        TestDb.Empty("ins_param", "ins_eclaimsub", "ins_eclaimsubdetl", "ins_claimstatus", "billmast", "tpamaster", "insurancemaster")
        ' The counter row is keyed 'SUB' for hospital 01, the same hospital the DTO carries.
        TestDb.Exec("INSERT INTO ins_param (ins_key, inc_mhcode, ins_subno) VALUES ('SUB', '01', 41)")
        TestDb.Exec("INSERT INTO tpamaster (tp_code, tpa_name) VALUES ('T1', 'NEXTCARE')")
        TestDb.Exec("INSERT INTO insurancemaster (in_code, inc_desc) VALUES ('I1', 'AXA GULF')")
        TestDb.Exec("INSERT INTO billmast (bmc_slno, bm_no) VALUES ('B1', 'LB/1'), ('B2', 'LB/2')")
        Dim claim As New EClaimbtngenerateDto With {
            .UserID = "ADMN", .MHCode = "01", .TPAval = "T1", .Insval = "I1", .Fdate = New Date(2024, 3, 1), .Tdate = New Date(2024, 3, 31), .XMLFilename = "sub42.xml",
            .SubComponents = New List(Of EclaimbtngeneratedgNwInsDto) From {New EclaimbtngeneratedgNwInsDto With {.Incode = "I1", .Pocode = "P9"}},
            .RequestedComponents = New List(Of EclaimbtngeneratedgecalimDto) From {
                New EclaimbtngeneratedgecalimDto With {.chkflg = True, .Strmodule = "BIL", .strmuduleSlno = "B1", .StrInsSlno = "S1", .subamount = 750.5},
                New EclaimbtngeneratedgecalimDto With {.chkflg = False, .Strmodule = "BIL", .strmuduleSlno = "B2", .StrInsSlno = "S2", .subamount = 90}}}

        ' The new submission number comes back as text.
        Dim subNo = New EClaimBLL().Btngeneratefn(claim)
        Dim submission As DataTable = New EClaimBLL().Getdgsubsearch(subNo)
        Dim insurers As DataTable = New EClaimBLL().GetIncode(subNo)

        Assert.Equal("42", subNo)
        ' After the call, the counter holds the number just used, 42, not the next one.
        Assert.Equal(42D, TestDb.Rows("SELECT ins_subno FROM ins_param WHERE ins_key = 'SUB'").Rows(0)(0))
        Assert.Equal(1, submission.Rows.Count)
        Assert.Equal("NEXTCARE", submission.Rows(0)("TPA_NAME"))
        Assert.Equal("AXA GULF", submission.Rows(0)("INC_DESC"))
        Assert.Equal(New Date(2024, 3, 31), submission.Rows(0)("IND_SUBTO"))
        ' The insurer comes from SubComponents, not from Insval.
        Assert.Equal("I1", insurers.Rows(0)("IN_CODE"))
        Dim status = TestDb.Rows("SELECT ins_mainslno, ins_status, inn_number, ind_submittedamt, us_code FROM ins_claimstatus WHERE ins_subno = 42")
        Assert.Equal(1, status.Rows.Count)
        Assert.Equal("B1", status.Rows(0)("ins_mainslno"))
        Assert.Equal("S", status.Rows(0)("ins_status"))
        ' The submitted amount is the ticked line's subamount of 750.5. B2's 90 is not written.
        Assert.Equal(750.5D, status.Rows(0)("ind_submittedamt"))
        Assert.Equal("S", TestDb.Rows("SELECT bmc_claim FROM billmast WHERE bmc_slno = 'B1'").Rows(0)(0))
        ' The unticked bill's claim flag stays null.
        Assert.Equal(DBNull.Value, TestDb.Rows("SELECT bmc_claim FROM billmast WHERE bmc_slno = 'B2'").Rows(0)(0))
    End Sub

    ''' <summary>
    ''' The charge has qty 1 at rate 1000, a stored amount of 900 and a discount of 100. Net is the
    ''' stored 900, not 1000 and not 900 − 100 = 800.
    ''' </summary>
    <Fact>
    Public Sub OtherSurgeryChargeIsClaimedAtItsStoredNetAmount()
        TestDb.StartPage()
        TestDb.Empty("disbillmast", "ipadmiss", "patsurgery", "patsurother", "prodescription", "doctor")
        TestDb.Exec("INSERT INTO disbillmast (dmc_slno, ip_no, dmc_cacr) VALUES ('0124000050', 'IP1', 'R')")
        TestDb.Exec("INSERT INTO ipadmiss (ip_no, pt_no) VALUES ('IP1', 'P1')")
        TestDb.Exec("INSERT INTO patsurgery (sr_slno, dmc_slno, src_chdocode) VALUES ('S1', '0124000050', 'D001')")
        TestDb.Exec("INSERT INTO patsurother (sr_slno, pd_code, srd_date, srn_qty, srn_rate, pdn_amount, srn_discount, rpc_scheme) VALUES ('S1', 'KIT', '2024-01-20', 1, 1000, 900, 100, 'N')")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc, cpt_code, pro_surgery) VALUES ('KIT', 'SUTURE KIT', '99070', 'S')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name, doc_regno) VALUES ('D001', 'ANIL KUMAR', 'MOH123')")

        ' Single makes the fact fail unless exactly one claim line comes back.
        Dim line = New EClaimBLL().Getipdetails("0124000050", "N", "01").Rows.Cast(Of DataRow).Single()

        Assert.Equal({900D, 0D}, {CDec(line("Net")), CDec(line("Ptpay"))})
    End Sub

    ''' <summary>
    ''' Log 6 already exists, so the first save makes 7. The second save, with subrefno 7, rewrites
    ''' log 7 with insurer I2 instead of making 8.
    ''' </summary>
    <Fact>
    Public Sub CeedLogIsWrittenThenRewrittenUnderItsNumber()
        TestDb.StartPage()
        TestDb.Empty("ceedeclaimlogmast", "ceedeclaimlogsubdetl", "tpamaster", "insurancemaster")
        TestDb.Exec("INSERT INTO tpamaster (tp_code, tpa_name) VALUES ('T1', 'NEXTCARE')")
        TestDb.Exec("INSERT INTO insurancemaster (in_code, inc_desc) VALUES ('I1', 'AXA GULF'), ('I2', 'DAMAN')")
        TestDb.Exec("INSERT INTO ceedeclaimlogmast (cen_subno, ced_subfrom, ced_subto) VALUES (6, '2024-01-01', '2024-01-31')")
        Dim log As New EClaimbtngenerateDto With {.UserID = "ADMN", .MHCode = "01", .TPAval = "T1", .Insval = "I1", .Fdate = New Date(2024, 3, 1), .Tdate = New Date(2024, 3, 31),
            .XMLFilename = "ceed7.xml", .CeedMsg = "ACCEPTED",
            .SubComponents = New List(Of EclaimbtngeneratedgNwInsDto) From {New EclaimbtngeneratedgNwInsDto With {.Incode = "I1", .Pocode = "P9"}}}

        Dim logNo = New EClaimBLL().SaveCeedlog(log)
        ' Setting subrefno to the returned number is what makes the next SaveCeedlog rewrite this
        ' log.
        log.subrefno = CInt(logNo)
        log.Insval = "I2"
        log.SubComponents = New List(Of EclaimbtngeneratedgNwInsDto) From {New EclaimbtngeneratedgNwInsDto With {.Incode = "I2", .Pocode = "P3"}}
        Dim again = New EClaimBLL().SaveCeedlog(log)
        Dim shown As DataTable = New EClaimBLL().GetdgCeedSearch(logNo)
        Dim insurers As DataTable = New EClaimBLL().GetIncodeCeed(logNo)

        Assert.Equal("7", logNo)
        Assert.Equal("7", again)
        Assert.Equal(1, shown.Rows.Count)
        Assert.Equal("NEXTCARE", shown.Rows(0)("TPA_NAME"))
        ' The shown insurer name follows the new Insval, I2.
        Assert.Equal("DAMAN", shown.Rows(0)("INC_DESC"))
        Assert.Equal(New Date(2024, 3, 31), CDate(shown.Rows(0)("CED_SUBTO")))
        ' I1 from the first save is gone, so the rewrite replaces the insurer rows.
        Assert.Equal({"I2"}, insurers.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("IN_CODE"))).ToArray())
        Assert.Equal("ACCEPTED", TestDb.Rows("SELECT cec_msg FROM ceedeclaimlogmast WHERE cen_subno = 7").Rows(0)(0))
    End Sub

    ''' <summary>
    ''' PayDay carries a 10:15 time, so the facts can check how the pay time is formatted and that a
    ''' date-only range still covers it.
    ''' </summary>
    Private ReadOnly PayDay As New Date(2024, 3, 20, 10, 15, 0)

    ''' <summary>
    ''' Seeds three bills under two customers and remittance 5 paid on PayDay. Bill 43 also has an
    ''' older remittance 4, dated ten days earlier. The lines differ in copay, write-off and
    ''' collection flag (N, null or Y), which is what the payment and write-off sums depend on.
    ''' </summary>
    Private Sub PutRemittance()
        TestDb.Empty("billmast", "customer", "eclaimdenialmast", "eclaimdenial", "recpcollectiondetl", "patient", "salutation")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname) VALUES ('P1', 'JOHN MATHEW'), ('P2', 'RAVI VARMA'), ('P3', 'ANU THOMAS')")
        TestDb.Exec("INSERT INTO customer (cu_code, cuc_name) VALUES ('C1', 'AXA GULF'), ('C2', 'DAMAN')")
        TestDb.Exec("INSERT INTO billmast (bmc_slno, bm_no, cu_code, ou_code, cn_code, bmd_date, mh_code) VALUES " &
                    "('0124000010', '000042', 'C1', 'OU1', 'CN1', '2024-02-02 09:00', '01'), ('0124000011', '000043', 'C1', 'OU1', 'CN1', '2024-02-03', '01'), " &
                    "('0124000012', '000044', 'C2', 'OU1', 'CN1', '2024-02-04', '01')")
        ' $1 and $2 are filled in order by the extra arguments: PayDay and PayDay minus ten days.
        TestDb.Exec("INSERT INTO eclaimdenialmast (billno, rem_no, module, paydate) VALUES ('0124000042', 5, 'BIL', $1), ('0124000043', 5, 'BIL', $1), ('0124000044', 5, 'BIL', $1), ('0124000043', 4, 'BIL', $2)",
                    PayDay, PayDay.AddDays(-10))
        TestDb.Exec("INSERT INTO eclaimdenial (billno, rem_no, module, serialno, pt_no, ptc_ptname, referenceno, copay, eclaimwriteoff, prpc_collection, prpc_writeoff) VALUES " &
                    "('0124000042', 5, 'BIL', '1', 'P1', 'JOHN MATHEW', 'REF9', 100, 30, 'N', 'N'), ('0124000042', 5, 'BIL', '2', 'P1', 'JOHN MATHEW', 'REF9', 0, 20, 'N', 'N'), " &
                    "('0124000043', 5, 'BIL', '3', 'P2', 'RAVI VARMA', 'REF9', 60, 0, NULL, 'N'), ('0124000043', 5, 'BIL', '4', 'P2', 'RAVI VARMA', 'REF9', 25, 0, 'Y', 'N'), " &
                    "('0124000044', 5, 'BIL', '5', 'P3', 'ANU THOMAS', 'REF9', 40, 0, 'N', 'N'), ('0124000043', 4, 'BIL', '6', 'P2', 'RAVI VARMA', 'REF8', 70, 0, 'N', 'N')")
    End Sub

    ''' <summary>
    ''' Sums remittance payments per customer over PayDay's date alone.
    ''' </summary>
    <Fact>
    Public Sub RemittancePaymentsAreSummedPerCustomerForThePeriod()
        TestDb.StartPage()
        PutRemittance()

        ' The customer code is empty here, so every customer is summed.
        Dim paid As DataTable = New EClaimBLL().GetPaymentAmt("BIL", "", False, False, "N", "01", PayDay.Date, PayDay.Date, False)
        Dim axaOnly As DataTable = New EClaimBLL().GetPaymentAmt("BIL", "C1", False, True, "N", "01", PayDay.Date, PayDay.Date, False)

        ' Customer names come back in title case.
        Assert.Equal({"Axa Gulf", "Daman"}, paid.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("custname"))).ToArray())
        ' The first customer gets 100 + 0 on bill 42 plus 60 on bill 43, whose null collection
        ' flag still counts: 160. The 25 line flagged Y and the older remittance 4 are left out,
        ' and bill 44 gives the other customer 40.
        Assert.Equal({160D, 40D}, paid.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("Payamt"))).ToArray())
        Assert.Equal("BIL", paid.Rows(0)("module"))
        ' The pay time comes back as a dd/MM/yyyy hh:mm:ss tt string.
        Assert.Equal("20/03/2024 10:15:00 AM", paid.Rows(0)("PayDate"))
        Assert.Equal(1, axaOnly.Rows.Count)
        ' 185 matches 100 + 0 + 60 + 25, the 160 above plus the 25 line already flagged Y. This
        ' call passes customer C1 and True as its fourth argument.
        Assert.Equal(185D, CDec(axaOnly.Rows(0)("Payamt")))
    End Sub

    ''' <summary>
    ''' Switches the thread culture to ar-AE for the calls, then restores it. The lock is taken with
    ''' the module "OPC " (with a trailing space) and counted and released with "OPC".
    ''' </summary>
    <Fact>
    Public Sub ClaimLockIsTakenAndReleasedUnderTheServersCulture()
        TestDb.StartPage()
        TestDb.Empty("transblcklog")
        ' The current culture is kept so the Finally block can put it back.
        Dim serverCulture = System.Threading.Thread.CurrentThread.CurrentCulture
        System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("ar-AE")
        Try
            Dim taken = New EClaimBLL().InsertTransblklog("OPC ", "OPC71", "ADMN", New Date(2024, 3, 20, 14, 7, 9))
            Dim held As DataTable = New EClaimBLL().GetLockCount("OPC71", "OPC")
            Dim released = New EClaimBLL().deletetransblcklog("OPC ", "OPC71")

            Assert.True(taken)
            ' The count is read while the lock is held, under module "OPC", and it finds the lock
            ' written as "OPC ".
            Assert.Equal(1D, CDec(held.Rows(0)("LockCount")))
            Assert.True(released)
            Assert.Equal(0L, TestDb.Rows("SELECT count(*) FROM transblcklog").Rows(0)(0))
        Finally
            ' The culture is restored even when an assertion fails, so later facts on this thread
            ' do not run under ar-AE.
            System.Threading.Thread.CurrentThread.CurrentCulture = serverCulture
        End Try
    End Sub

    ''' <summary>
    ''' GetPolicyDetails takes only the insurance serial. The insurer and plan names are joined in
    ''' from their masters and come back in title case.
    ''' </summary>
    <Fact>
    Public Sub PolicyDetailsAreReadWithoutAPayerChoice()
        TestDb.StartPage()
        TestDb.Empty("patinsurance", "insurancemaster", "policymaster")
        TestDb.Exec("INSERT INTO insurancemaster (in_code, inc_desc) VALUES ('I1', 'AXA GULF')")
        TestDb.Exec("INSERT INTO policymaster (po_code, poc_name, in_code) VALUES ('P9', 'GOLD PLAN', 'I1')")
        TestDb.Exec("INSERT INTO patinsurance (ins_slno, ins_policyno, inc_memberid, in_code, po_code) VALUES ('S1', 'POL-77', 'M-5', 'I1', 'P9')")

        Dim policy As DataTable = New EClaimBLL().GetPolicyDetails("S1")

        Assert.Equal(1, policy.Rows.Count)
        Assert.Equal({"POL-77", "Axa Gulf", "Gold Plan"}, {policy.Rows(0)("Ins_Policyno"), policy.Rows(0)("INC_DESC"), policy.Rows(0)("POC_NAME")})
    End Sub

    ''' <summary>
    ''' Bill 42 has one service, PD1, with activity A1. Remittance 5 lists a copay of 300 for that
    ''' activity. Posting it must add a 300 collection line, lower the receipt balance, split the
    ''' amount by service, and record the claim as settled.
    ''' </summary>
    <Fact>
    Public Sub ClaimPaymentIsPostedToTheCollectionWithItsServices()
        TestDb.StartPage()
        TestDb.Empty("billmast", "billdetl", "eclaimdenialmast", "eclaimdenial", "eclaimfullypaid", "recpcollectionmast", "recpcollectiondetl", "recpcollectionprocdetls")
        TestDb.Exec("INSERT INTO billmast (bmc_slno, bm_no, cu_code, ou_code, cn_code, bmd_date, bmn_credit, mh_code) VALUES ('0124000010', '000042', 'C1', 'OU1', 'CN1', '2024-02-02 09:00', 1000, '01')")
        TestDb.Exec("INSERT INTO billdetl (bmc_slno, bm_no, pd_code, bmn_netamt, bmd_date, bdc_activityid) VALUES ('0124000010', '000042', 'PD1', 1000, '2024-02-02 09:00', 'A1')")
        TestDb.Exec("INSERT INTO eclaimdenialmast (billno, rem_no, module, paydate) VALUES ('0124000042', 5, 'BIL', $1)", PayDay)
        TestDb.Exec("INSERT INTO eclaimdenial (billno, rem_no, module, activityid, pt_no, ptc_ptname, referenceno, copay, prpc_collection) VALUES ('0124000042', 5, 'BIL', 'A1', 'P1', 'JOHN MATHEW', 'REF9', 300, 'N')")
        TestDb.Exec("INSERT INTO recpcollectionmast (rcc_slno, rc_no, rcd_date, rcn_balamt, mh_code) VALUES ('RC1', 'R5', '2024-03-21', 5000, '01')")
        ' The detail DTO names receipt RC1, remittance 5 and reference REF9, which select the
        ' seeded remittance.
        Dim post As New RecpcollectionDto With {.RequestedComponents = New List(Of RecpcollectionDetlDto) From {
            New RecpcollectionDetlDto With {.rccslno = "RC1", .rcno = "R5", .Batchno = "R5", .Modules = "BIL", .cuscode = "C1", .PayDate1 = PayDay, .remno = "5", .strferenceno = "REF9", .MHcode = "01"}}}

        ' The second argument is True. The result "1" is the outcome returned as text.
        Dim result = New EClaimBLL().SavePayment(post, True)

        Assert.Equal("1", result)
        Dim posted = TestDb.Rows("SELECT rcn_amount, e_paysettlementdate FROM recpcollectiondetl WHERE rcc_slno = 'RC1'").Rows
        Assert.Equal(1, posted.Count)
        Assert.Equal({300D, PayDay}, {posted(0)("rcn_amount"), posted(0)("e_paysettlementdate")})
        ' 5000 − 300 = 4700 left on the receipt.
        Assert.Equal(4700D, TestDb.Rows("SELECT rcn_balamt FROM recpcollectionmast WHERE rcc_slno = 'RC1'").Rows(0)(0))
        Dim service = TestDb.Rows("SELECT pd_code, rpn_amount FROM recpcollectionprocdetls WHERE rcc_slno = 'RC1'").Rows
        Assert.Equal(1, service.Count)
        ' The 300 is put against PD1, the service whose activity id A1 matches the remittance
        ' line.
        Assert.Equal({"PD1", 300D}, {service(0)("pd_code"), service(0)("rpn_amount")})
        Dim claim = TestDb.Rows("SELECT actual_amount, settled_amount FROM eclaimdenialmast").Rows(0)
        ' Both the actual and the settled amounts on the remittance master become 300.
        Assert.Equal({300D, 300D}, {claim(0), claim(1)})
    End Sub

    ''' <summary>
    ''' With CentralHospital set to Y, empty filters and today's dates as the range, only hospital
    ''' 01 submissions come back, newest number first. Number 43 of hospital 02 is left out, though
    ''' the call names no hospital.
    ''' </summary>
    <Fact>
    Public Sub CentralHospitalReadsItsOwnSubmissionsWithoutADateRange()
        TestDb.StartPage()
        ' This is set after StartPage, which leaves a current HttpContext with a session.
        System.Web.HttpContext.Current.Session("CentralHospital") = "Y"
        TestDb.Empty("ins_eclaimsub", "ceedeclaimlogsubdetl")
        TestDb.Exec("INSERT INTO ins_eclaimsub (inn_subno, ind_subfrom, ind_subto, mh_code) VALUES ('41', '2024-02-01', '2024-02-29', '01'), ('42', '2024-03-01', '2024-03-31', '01'), ('43', '2024-03-01', '2024-03-31', '02')")
        TestDb.Exec("INSERT INTO ceedeclaimlogsubdetl (cen_subno, in_code, po_code, mh_code) VALUES (7, 'I1', 'P9', '01'), (7, 'I2', 'P3', '02')")

        Dim submissions As DataTable = New EClaimBLL().Getsubsearch("", "", Date.Today, Date.Today)
        Dim insurers As DataTable = New EClaimBLL().GetIncodeCeed("7")

        Assert.Equal({"42", "41"}, submissions.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("INN_SUBNO"))).ToArray())
        ' Log 7 has insurers for hospitals 01 and 02, and only the 01 insurer comes back.
        Assert.Equal({"I1"}, insurers.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("IN_CODE"))).ToArray())
    End Sub

    ''' <summary>
    ''' With CentralHospital set to Y, passing "01" keeps OPC71 and drops OPC72. Both are March
    ''' credit bills of the same patient, so only their hospital differs.
    ''' </summary>
    <Fact>
    Public Sub CreditBillsOfThePeriodAreReadForTheGivenHospitalOnly()
        TestDb.StartPage()
        System.Web.HttpContext.Current.Session("CentralHospital") = "Y"
        TestDb.Empty("opbillmast", "vw_billsdetails", "patinsurance", "policymaster", "insurancemaster", "patient", "visitdetl", "encountertype")
        TestDb.Exec("INSERT INTO opbillmast (opc_slno, opc_cacr, ins_slno, opn_netamt, opn_credit, opd_date, pt_no, mh_code) VALUES " &
                    "('OPC71', 'R', 'S1', 300, 300, '2024-03-05', 'P1', '01'), ('OPC72', 'R', 'S1', 200, 200, '2024-03-06', 'P1', '02')")
        TestDb.Exec("INSERT INTO vw_billsdetails (moduleno, module, vsc_slno, billno, pt_no, do_code) VALUES ('OPC71', 'OPC', 'V1', 'OP/71', 'P1', 'D001'), ('OPC72', 'OPC', 'V2', 'OP/72', 'P1', 'D001')")
        TestDb.Exec("INSERT INTO insurancemaster (in_code, inc_desc) VALUES ('I1', 'AXA GULF')")
        TestDb.Exec("INSERT INTO policymaster (po_code, poc_name, in_code) VALUES ('P9', 'GOLD PLAN', 'I1')")
        TestDb.Exec("INSERT INTO patinsurance (ins_slno, in_code, po_code) VALUES ('S1', 'I1', 'P9')")

        Dim bills As DataTable = New EClaimBLL().GetOpCommDet(New Date(2024, 3, 1), New Date(2024, 3, 31), False, "01")

        Assert.Equal({"OPC71"}, bills.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Slno"))).ToArray())
    End Sub

    ''' <summary>
    ''' The credit bill line is 2 × 150 = 300, and 100 of it was refunded. The claim line keeps
    ''' quantity 2 and carries a net of 300 − 100 = 200.
    ''' </summary>
    <Fact>
    Public Sub RefundedLineOfAnOutpatientCreditBillKeepsItsQuantity()
        TestDb.StartPage()
        TestDb.Empty("opbillmast", "opbillrefundmast", "billmast", "billdetl", "refundbillmast", "refundbilldetl", "prodescription", "doctor")
        TestDb.Exec("INSERT INTO opbillmast (opc_slno, opc_cacr) VALUES ('OPC71', 'R')")
        TestDb.Exec("INSERT INTO billmast (bmc_slno, bmc_cacr, do_code) VALUES ('0124000010', 'O', 'D001')")
        TestDb.Exec("INSERT INTO billdetl (opc_slno, bmc_slno, bmc_cnt, pd_code, pdn_qty, pdn_rate, bmd_date) VALUES ('OPC71', '0124000010', '1', 'PD2', 2, 150, '2024-02-02')")
        TestDb.Exec("INSERT INTO opbillrefundmast (roc_slno, opc_slno, roc_cacr) VALUES ('RO1', 'OPC71', 'R')")
        TestDb.Exec("INSERT INTO refundbillmast (rfc_slno, roc_slno, rfc_cacr) VALUES ('RF1', 'RO1', 'R')")
        TestDb.Exec("INSERT INTO refundbilldetl (rfc_slno, bmc_slno, bmc_cnt, pd_code, rfn_netamt) VALUES ('RF1', '0124000010', '1', 'PD2', 100)")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc, cpt_code) VALUES ('PD2', 'LIPID PROFILE', '80061')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name, doc_regno) VALUES ('D001', 'ANIL KUMAR', 'MOH123')")

        Dim lines As DataTable = New EClaimBLL().GetOPdetails("OPC71", "N", "01")

        Assert.Equal(1, lines.Rows.Count)
        Assert.Equal({2D, 200D}, {CDec(lines.Rows(0)("Qty")), CDec(lines.Rows(0)("Net"))})
    End Sub

    ''' <summary>
    ''' Bill 42's lines on remittance 5 carry write-offs of 30 and 20, which list as one row of 50.
    ''' Posting it writes one W collection line and flags both lines as written off, so the bill
    ''' leaves the list.
    ''' </summary>
    <Fact>
    Public Sub WriteOffIsPostedPerBillAndLeavesTheList()
        TestDb.StartPage()
        PutRemittance()
        TestDb.Exec("INSERT INTO recpcollectiondetl (rcc_slno, rcn_sl, rcc_type) VALUES ('RC1', 3, 'E')")
        ' The range runs from PayDay's date to the next day, which covers the 10:15 pay time.
        Dim before As DataTable = New EClaimBLL().Getwriteoffdetails("BIL", "N", "01", PayDay.Date, PayDay.Date.AddDays(1))
        Dim post As New RecpcollectionDto With {.RequestedComponents = New List(Of RecpcollectionDetlDto) From {
            New RecpcollectionDetlDto With {.rccslno = "RC1", .rcno = "R5", .Modules = "BIL", .cuscode = "C1", .PayDate1 = PayDay, .MHcode = "01"}}}

        Dim result = New EClaimBLL().SaveWriteoff(post)
        Dim after As DataTable = New EClaimBLL().Getwriteoffdetails("BIL", "N", "01", PayDay.Date, PayDay.Date.AddDays(1))

        Assert.Equal("1", result)
        Assert.Equal(1, before.Rows.Count)
        Assert.Equal(50D, CDec(before.Rows(0)("Writeoffamt")))
        Assert.Equal(0, after.Rows.Count)
        Dim posted = TestDb.Rows("SELECT rcn_sl, moduleslno, billno, rdn_discount, rcc_type, ptc_ptname, rem_no, e_payrefernceno, ou_code FROM recpcollectiondetl WHERE rcc_type = 'W'").Rows
        Assert.Equal(1, posted.Count)
        ' The posted line uses the bill's own serial and number, the line's reference, and the
        ' bill's OU1. The patient name is in title case.
        Assert.Equal({"0124000010", "000042", "W", "John Mathew", "REF9", "OU1"}, {posted(0)("moduleslno"), posted(0)("billno"), posted(0)("rcc_type"), posted(0)("ptc_ptname"), posted(0)("e_payrefernceno"), posted(0)("ou_code")})
        ' 4 is the next line after the seeded 3, 50 is 30 + 20, and 5 is the remittance number.
        Assert.Equal({4D, 50D, 5D}, {CDec(posted(0)("rcn_sl")), CDec(posted(0)("rdn_discount")), CDec(posted(0)("rem_no"))})
        ' Only bill 42's two lines were written off; the bill 43 and 44 lines are untouched.
        Assert.Equal(2L, TestDb.Rows("SELECT count(*) FROM eclaimdenial WHERE prpc_writeoff = 'Y'").Rows(0)(0))
    End Sub

    ''' <summary>
    ''' Both entries name service SV1 and activity A1. Only the SVR entry carries a CPT code, and
    ''' that code ends up on the service.
    ''' </summary>
    <Fact>
    Public Sub DiagnosisCodesAreSavedWithTheServiceCptCode()
        TestDb.StartPage()
        TestDb.Empty("patservice")
        TestDb.Exec("INSERT INTO patservice (sv_slno, svc_activityid, pd_code) VALUES ('SV1', 'A1', 'PD1')")
        Dim resubmission As New EclaimResubmissionDto
        resubmission.DiganocisList.Add(New Diganocis With {.ModType = "DIA", .billSlno = "SV1", .IPActivity = "A1"})
        resubmission.DiganocisList.Add(New Diganocis With {.ModType = "SVR", .cptCode = "85025", .billSlno = "SV1", .IPActivity = "A1"})

        ' The other three arguments are empty or just the admission number, and the call still
        ' succeeds.
        Dim saved = New EClaimBLL().SaveDrgcode(resubmission, "", "IP1", "")

        Assert.True(saved)
        Assert.Equal("85025", TestDb.Rows("SELECT svc_cptcode FROM patservice WHERE sv_slno = 'SV1'").Rows(0)(0))
    End Sub

    ''' <summary>
    ''' The submission date is 1 March. The 40 refund dated 20 February comes before it and is not
    ''' counted, and the 100 refund dated 5 March comes after it, so the result is 100.
    ''' </summary>
    <Fact>
    Public Sub RefundsAfterTheSubmissionDateAreSummed()
        TestDb.StartPage()
        TestDb.Empty("billmast", "billdetl", "refundbillmast", "refundbilldetl", "prodescription")
        TestDb.Exec("INSERT INTO billmast (bmc_slno, bm_no, bmc_cacr) VALUES ('0124000010', '000042', 'R')")
        TestDb.Exec("INSERT INTO billdetl (bmc_slno, bmc_cnt, pd_code, bmn_netamt) VALUES ('0124000010', '1', 'PD1', 500), ('0124000010', '2', 'PD2', 300)")
        TestDb.Exec("INSERT INTO refundbillmast (rfc_slno, bmc_slno, rfc_cacr) VALUES ('RF1', '0124000010', 'R')")
        TestDb.Exec("INSERT INTO refundbilldetl (rfc_slno, bmc_slno, bmc_cnt, pd_code, rfn_netamt, rfd_date) VALUES " &
                    "('RF1', '0124000010', '1', 'PD1', 40, '2024-02-20'), ('RF1', '0124000010', '2', 'PD2', 100, '2024-03-05')")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc) VALUES ('PD1', 'CBC'), ('PD2', 'LIPID PROFILE')")

        Dim refunded = New EClaimBLL().GetRefundData("000042", "0124000010", False, "BIL", "5", New Date(2024, 3, 1, 14, 30, 0))

        Assert.Equal(100.0, refunded)
    End Sub

    ''' <summary>
    ''' PD2 was billed at 300 with 100 refunded, so its line must show 200. The overload with a CPT
    ''' code and service code narrows the result to that one line.
    ''' </summary>
    <Fact>
    Public Sub InvoiceLinesOfABillAreReadNetOfRefunds()
        TestDb.StartPage()
        TestDb.Empty("billmast", "billdetl", "refundbillmast", "refundbilldetl", "prodescription", "doctor")
        TestDb.Exec("INSERT INTO billmast (bmc_slno, bm_no, bmc_cacr, do_code) VALUES ('0124000010', '000042', 'R', 'D001')")
        TestDb.Exec("INSERT INTO billdetl (bmc_slno, bmc_cnt, pd_code, pdn_qty, bmn_netamt, bmd_date) VALUES ('0124000010', '1', 'PD1', 1, 500, '2024-02-02'), ('0124000010', '2', 'PD2', 2, 300, '2024-02-02')")
        TestDb.Exec("INSERT INTO refundbillmast (rfc_slno, bmc_slno, rfc_cacr) VALUES ('RF1', '0124000010', 'R')")
        TestDb.Exec("INSERT INTO refundbilldetl (rfc_slno, bmc_slno, bmc_cnt, pd_code, rfn_netamt) VALUES ('RF1', '0124000010', '2', 'PD2', 100)")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc, cpt_code) VALUES ('PD1', 'CBC', '85025'), ('PD2', 'LIPID PROFILE', '80061')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name, doc_regno) VALUES ('D001', 'ANIL KUMAR', 'MOH123')")

        Dim invoice As DataTable = New EClaimBLL().GetInvoiceDetails("BIL", "0124000010").Tables(0)
        Dim oneCode As DataTable = New EClaimBLL().GetInvoiceDetails("BIL", "0124000010", "80061", "PD2").Tables(0)

        ' The line order is not fixed, so the codes are sorted before they are compared. Itemdesc
        ' holds the CPT code, not the service name.
        Assert.Equal({"80061", "85025"}, invoice.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Itemdesc"))).OrderBy(Function(c) c).ToArray())
        Dim lipid = invoice.Rows.Cast(Of DataRow).Single(Function(r) CStr(r("Itemdesc")) = "80061")
        Assert.Equal(200D, CDec(lipid("Net")))
        Assert.Equal("Lipid Profile", lipid("Servdesc"))
        ' The doctor's registration number is reached through the bill's do_code.
        Assert.Equal("MOH123", lipid("Doc_Moh"))
        Assert.Equal(1, oneCode.Rows.Count)
        Assert.Equal("PD2", oneCode.Rows(0)("Itemcode"))
    End Sub

    ''' <summary>
    ''' The receipt line is dated a day later than its receipt. Its refund of 100 gross out of 300
    ''' is still netted on that line, giving 200 at quantity 1.
    ''' </summary>
    <Fact>
    Public Sub RefundOfAReceiptLineDatedApartFromItsReceiptIsNettedOnTheLine()
        TestDb.StartPage()
        TestDb.Empty("receiptmast", "receiptdetl", "refundreceiptmast", "refundreceiptdetl", "prodescription", "doctor")
        TestDb.Exec("INSERT INTO receiptmast (rpc_slno, rpc_cacr, rpd_date) VALUES ('0124000020', 'R', '2024-02-01 09:00')")
        TestDb.Exec("INSERT INTO receiptdetl (rpc_slno, rpc_cnt, pd_code, do_code, rpn_netamt, rpd_date) VALUES ('0124000020', '1', 'PD2', 'D001', 300, '2024-02-02 11:00')")
        TestDb.Exec("INSERT INTO refundreceiptmast (rfc_slno, rfc_cacr) VALUES ('RR1', 'R')")
        TestDb.Exec("INSERT INTO refundreceiptdetl (rfc_slno, rpc_slno, rpc_cnt, pd_code, rpn_groamt) VALUES ('RR1', '0124000020', '1', 'PD2', 100)")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc, cpt_code) VALUES ('PD2', 'LIPID PROFILE', '80061')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name, doc_regno) VALUES ('D001', 'ANIL KUMAR', 'MOH123')")

        Dim lines As DataTable = New EClaimBLL().GetOPRInvoiceDetails("0124000020", "N", "01")

        Assert.Equal(1, lines.Rows.Count)
        Assert.Equal({1D, 200D}, {CDec(lines.Rows(0)("Qty")), CDec(lines.Rows(0)("Net"))})
    End Sub

    ''' <summary>
    ''' The inpatient bill line (1 × 300) is dated a day after its bill, yet its 100 refund is still
    ''' netted on it. The inpatient claim therefore shows one line worth 200.
    ''' </summary>
    <Fact>
    Public Sub RefundOfABillLineDatedApartFromItsBillIsNettedInTheInpatientClaim()
        TestDb.StartPage()
        TestDb.Empty("disbillmast", "ipadmiss", "billmast", "billdetl", "refundbillmast", "refundbilldetl", "prodescription", "doctor")
        TestDb.Exec("INSERT INTO disbillmast (dmc_slno, ip_no, dmc_cacr) VALUES ('0124000050', 'IP1', 'R')")
        TestDb.Exec("INSERT INTO ipadmiss (ip_no, pt_no) VALUES ('IP1', 'P1')")
        TestDb.Exec("INSERT INTO billmast (bmc_slno, dmc_slno, bmc_cacr, do_code, bmd_date) VALUES ('0124000030', '0124000050', 'I', 'D001', '2024-02-01 09:00')")
        TestDb.Exec("INSERT INTO billdetl (bmc_slno, bmc_cnt, pd_code, pdn_qty, pdn_rate, bmd_date) VALUES ('0124000030', '1', 'PD2', 1, 300, '2024-02-02 11:00')")
        TestDb.Exec("INSERT INTO refundbillmast (rfc_slno, bmc_slno, rfc_cacr) VALUES ('R1', '0124000030', 'I')")
        TestDb.Exec("INSERT INTO refundbilldetl (rfc_slno, bmc_slno, bmc_cnt, pd_code, rfn_netamt) VALUES ('R1', '0124000030', '1', 'PD2', 100)")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc, cpt_code) VALUES ('PD2', 'LIPID PROFILE', '80061')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name, doc_regno) VALUES ('D001', 'ANIL KUMAR', 'MOH123')")

        Dim lines As DataTable = New EClaimBLL().Getipdetails("0124000050", "N", "01")

        Assert.Equal(1, lines.Rows.Count)
        Assert.Equal({1D, 200D}, {CDec(lines.Rows(0)("Qty")), CDec(lines.Rows(0)("Net"))})
    End Sub
End Class
