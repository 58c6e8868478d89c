' Exercises InsuranceBLL against a live database, one xUnit fact per behaviour. Each fact calls
' TestDb.StartPage, empties every table its query touches, and seeds rows with TestDb.Exec, where
' $1, $2 bind the extra arguments in order. It then calls the BLL and checks either the DataTable
' it returns or the stored rows, read back through TestDb.Rows. The only shared state is the
' database, so a fact must not depend on what another fact left behind. Several facts call two BLL
' methods in sequence on one DTO and rely on values the first call writes into that DTO.
Imports System.Collections
Imports System.Collections.Generic
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' InsuranceBLL.AddPolicyToPatients attaches a policy to a patient (PATINSURANCE, serial MAX+1);
''' GetInsurances lists the patient's policies with their insurer, policy, scheme and TPA names,
''' with ValidOnly leaving out the policies that ended before today. A hospital policy and a bill's
''' insurance check are kept under new serials (InsertHospInsurance, InsertCheckedBillInfo).
''' </summary>
Public Class InsuranceBLLTests

    <Fact>
    Public Sub AttachedPolicyIsListedAndExpiredOnesLeftOutWhenValidOnly()
        TestDb.StartPage()
        ' Emptying patinsurance matters for the serial: with only the seeded '7' present, MAX+1
        ' must give "8". Leftover rows from another fact would change that number.
        TestDb.Empty("patinsurance", "insurancemaster", "policymaster", "schememast", "tpamaster")
        TestDb.Exec("INSERT INTO insurancemaster (in_code, inc_desc, inc_payerid) VALUES ('IN1', 'STAR HEALTH', 'PAY1')")
        TestDb.Exec("INSERT INTO policymaster (in_code, po_code, poc_name, sc_code) VALUES ('IN1', 'PO1', 'FAMILY FLOATER', 'SC1')")
        TestDb.Exec("INSERT INTO schememast (sc_code, scc_desc) VALUES ('SC1', 'GOLD')")
        TestDb.Exec("INSERT INTO tpamaster (tp_code, tpa_name) VALUES ('TP1', 'MEDI ASSIST')")
        ' The old policy ran from two years ago until yesterday. It is therefore listed when
        ' ValidOnly is False and dropped when it is True.
        TestDb.Exec("INSERT INTO patinsurance (ins_slno, pt_no, in_code, po_code, tp_code, ins_policyno, ind_pfdate, ind_pto) VALUES " &
                    "('7', 'P1', 'IN1', 'PO1', 'TP1', 'OLD-1', $1, $2)", Date.Today.AddYears(-2), Date.Today.AddDays(-1))
        ' This policy ends today, and the ValidOnly listing still keeps it. A policy whose end
        ' date is today counts as valid; only an end date before today drops it.
        Dim policy As New InsuranceDto With {
            .PatientNo = "P1", .InsuranceCode = "IN1", .PolicyCode = "PO1", .TPACode = "TP1", .PolicyNumber = "SH-2026-001", .InsuranceMemberID = "M-55",
            .SchemeCode = "SC1", .FromDate = Date.Today.AddMonths(-1), .ToDate = Date.Today, .OPCoPaymentPer = 10, .MaxLimit_OP = 50000}

        ' The returned serial is a string holding MAX(ins_slno)+1 over the patient table: 7 + 1
        ' gives "8".
        Dim slno As String = New InsuranceBLL().AddPolicyToPatients(policy)

        Assert.Equal("8", slno)
        Dim all As DataTable = New InsuranceBLL().GetInsurances("P1", False)
        ' Without the validity filter both policies come back, with the expired one first, in
        ' serial order 7 then 8 for this data.
        Assert.Equal({"OLD-1", "SH-2026-001"}, all.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("POLICYNUMBER"))).ToArray())
        ' Single throws on zero or on several rows. This one line therefore proves both that the
        ' expired policy is left out and that the new one is kept.
        Dim valid = New InsuranceBLL().GetInsurances("P1", True).Rows.Cast(Of DataRow).Single()
        Assert.Equal("8", valid("INSURANCESERIALNO"))
        Assert.Equal("STAR HEALTH", valid("INSURANCENAME"))
        Assert.Equal("FAMILY FLOATER", valid("POLICYNAME"))
        ' The column name SCHEMEDISCRIPTION is spelled as the listing returns it; the scheme comes
        ' from the policy's sc_code 'SC1' in schememast.
        Assert.Equal("GOLD", valid("SCHEMEDISCRIPTION"))
        Assert.Equal("MEDI ASSIST", valid("TPANAME"))
        Assert.Equal("M-55", valid("INSURANCEMEMBERID"))
        Assert.Equal(Date.Today, valid("TODATE"))
        ' OPCoPaymentPer comes back as OPCOPAYMENTPER and MaxLimit_OP as IND_MAXLIMIT. CDec lets
        ' the check compare Decimals whatever numeric type the provider returns.
        Assert.Equal(10D, CDec(valid("OPCOPAYMENTPER")))
        Assert.Equal(50000D, CDec(valid("IND_MAXLIMIT")))
    End Sub

    <Fact>
    Public Sub ResubmissionClaimsOfOneCustomerAreListedNewestFirst()
        PutResubmissionClaims()

        ' "01" matches the mh_code on both seeded bills, and the OP flag restricts the search to
        ' OP bills.
        Dim claims As DataTable = New InsuranceBLL().GetCust_PendingClaimsReSubmission("01", OP:=True, searchMode:="BC")

        ' OP2 is dated 5 February and OP1 10 January, so newest first gives OP2 then OP1.
        Assert.Equal({"OP2", "OP1"}, claims.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("SERIAL"))).ToArray())
    End Sub

    <Fact>
    Public Sub ResubmissionClaimsAreFoundByPartOfThePatientName()
        PutResubmissionClaims()

        ' The lower-case "mathew" matches the stored 'JOHN MATHEW', so the name filter is a
        ' case-insensitive part match. Both bills belong to that one patient, giving two rows.
        Dim claims As DataTable = New InsuranceBLL().GetCust_PendingClaimsReSubmission("01", OP:=True, searchMode:="BC", PatientName:="mathew")

        Assert.Equal(2, claims.Rows.Count)
    End Sub

    ''' <summary>Two fully checked OP credit bills of one patient, one in January and one in February.</summary>
    Private Sub PutResubmissionClaims()
        ' Shared seeding for both resubmission facts. Each caller gets a freshly emptied set of
        ' the nine tables the claim query reads.
        TestDb.StartPage()
        TestDb.Empty("opbillmast", "opbillrefundmast", "patient", "visitkey", "hospital", "recpcollectiondetl", "ins_checkedbill", "ins_claimstatus", "customer")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname) VALUES ('P1', 'JOHN MATHEW')")
        TestDb.Exec("INSERT INTO customer (cu_code, cuc_name) VALUES ('CU1', 'STAR HEALTH')")
        TestDb.Exec("INSERT INTO visitkey (vsc_slno, pt_no, vsd_date) VALUES ('V1', 'P1', $1)", New Date(2026, 1, 10))
        ' Both bills are credit 'R', with net equal to credit, on the same visit V1 and customer
        ' CU1. They differ only in date and amount.
        TestDb.Exec("INSERT INTO opbillmast (opc_slno, op_no, opd_date, pt_no, op_vistno, cu_code, opc_cacr, opn_netamt, opn_credit, mh_code) VALUES " &
                    "('OP1', 'OP/1', $1, 'P1', 'V1', 'CU1', 'R', 1000, 1000, '01'), ('OP2', 'OP/2', $2, 'P1', 'V1', 'CU1', 'R', 500, 500, '01')", New Date(2026, 1, 10), New Date(2026, 2, 5))
        ' Each bill has one claim-status row with inn_number 1 and top-up flag 'N'. These join to
        ' the bills through ins_mainslno.
        TestDb.Exec("INSERT INTO ins_claimstatus (ins_slno, ins_mainslno, inn_number, inc_topbill) VALUES ('C1', 'OP1', 1, 'N'), ('C2', 'OP2', 1, 'N')")
        ' Check rows with ins_check 'F' and verify count 1 are what make each bill count as
        ' checked for resubmission. They link to the bills through moduleslno under module 'OPC'.
        TestDb.Exec("INSERT INTO ins_checkedbill (inc_slno, modules, moduleslno, billno, ins_check, inc_topupclaim, inn_verifycount) VALUES " &
                    "('K1', 'OPC', 'OP1', 'OP/1', 'F', 'N', 1), ('K2', 'OPC', 'OP2', 'OP/2', 'F', 'N', 1)")
    End Sub

    <Fact>
    Public Sub PendingClaimsNetEveryRefundListNewestFirstAndJoinTheirCustomer()
        TestDb.StartPage()
        TestDb.Empty("opbillmast", "opbillrefundmast", "patient", "visitkey", "hospital", "patinsurance", "recpcollectiondetl", "ins_checkedbill", "customer")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname) VALUES ('P1', 'JOHN MATHEW')")
        TestDb.Exec("INSERT INTO customer (cu_code, cuc_name) VALUES ('CU1', 'STAR HEALTH'), ('CU2', 'MEDI ASSIST')")
        TestDb.Exec("INSERT INTO visitkey (vsc_slno, pt_no, vsd_date) VALUES ('V1', 'P1', $1)", New Date(2026, 1, 10))
        TestDb.Exec("INSERT INTO opbillmast (opc_slno, op_no, opd_date, pt_no, op_vistno, cu_code, opc_cacr, opn_netamt, opn_credit, mh_code) VALUES " &
                    "('OP1', 'OP/1', $1, 'P1', 'V1', 'CU1', 'R', 1000, 1000, '01'), ('OP2', 'OP/2', $2, 'P1', 'V1', 'CU1', 'R', 500, 500, '01')", New Date(2026, 1, 10), New Date(2026, 2, 5))
        ' OP1 carries two refunds: net 100 with no tax, and net 40 with tax 10. Every refund
        ' counts, tax included, so OP1's net becomes 1000 - 100 - (40 + 10) = 850.
        TestDb.Exec("INSERT INTO opbillrefundmast (roc_slno, opc_slno, roc_cacr, ron_netamt, ron_tottax) VALUES ('RF1', 'OP1', 'R', 100, 0), ('RF2', 'OP1', 'R', 40, 10)")
        Dim insurance As New InsuranceBLL

        ' Both listings run over the same data and must agree on the newest-first order and on the
        ' netted amount.
        For Each claims As DataTable In {insurance.GetPendingClaims("01", OP:=True), insurance.GetCust_PendingClaims("01", OP:=True)}
            Assert.Equal({"OP2", "OP1"}, claims.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("SERIAL"))).ToArray())
            ' Rows(1) is OP1 because OP2, being newer, comes first. OP2 has no refund, so its 500
            ' stays unchanged.
            Assert.Equal(850D, CDec(claims.Rows(1)("NETAMOUNT")))
        Next
        ' Only the customer variant is checked for CUCODE, and it must carry the bill's cu_code.
        Assert.Equal("CU1", insurance.GetCust_PendingClaims("01", OP:=True).Rows(0)("CUCODE"))
    End Sub

    <Fact>
    Public Sub PreApprovalIsRequestedSentAndApprovedWithItsCreditLimit()
        TestDb.StartPage()
        TestDb.Empty("insprereqmst", "ipcreditlimit", "patinsurance", "insurancemaster", "policymaster", "patient", "salutation", "doctor", "bed", "ins_filedetl")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname, sa_code) VALUES ('P1', 'JOHN MATHEW', 'MR')")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MR', 'Mr.')")
        TestDb.Exec("INSERT INTO insurancemaster (in_code, inc_desc) VALUES ('IN1', 'STAR HEALTH')")
        TestDb.Exec("INSERT INTO policymaster (in_code, po_code, poc_name) VALUES ('IN1', 'PO1', 'FAMILY FLOATER')")
        TestDb.Exec("INSERT INTO patinsurance (ins_slno, pt_no, in_code, po_code) VALUES ('5', 'P1', 'IN1', 'PO1')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR')")
        ' ip_no "IP1" and Ins_slno "5" tie the request to the seeded patient policy. That policy
        ' later receives the approved limit.
        Dim request As New InsurancePreRequestMasterDto With {.Type = "IP", .PatientNo = "P1", .InsuranceCode = "IN1", .PolicyCode = "PO1", .Ins_slno = "5", .ip_no = "IP1",
            .PreReqAmount = 40000, .NoOfDays = 3, .Reason = "APPENDICECTOMY", .DoctorCode = "D001", .PreReqUser = "ADMN"}
        Dim insurance As New InsuranceBLL

        ' On an empty insprereqmst, saving writes serial 1 back into the DTO. Every later call
        ' relies on that serial to find the row.
        Assert.True(insurance.SaveInsurencePreRequest(request))
        Assert.Equal(1, request.InsurancePreReqSlNo)
        request.Ins_Send_Remarks = "FORM ATTACHED"
        ' The "Send" action stores Ins_Send_Remarks, which is read back later as sremark.
        Assert.True(insurance.UpdateInsurencePreRequest(request, "Send"))
        request.Ins_ApprFilePath = "/claims/ap1.pdf"
        ' The approval file path is saved in its own call before approval, and is read back as
        ' afilepath.
        Assert.True(insurance.updateSeperateInsuranceFile(request, "Approve"))
        ' ApprovedAmnt is a string, and the lookup later returns it as the same string "35000".
        request.ApprovedDate = Date.Today : request.ApprovedAmnt = "35000" : request.ApprovedUser = "ADMN" : request.ApproveCode = "AP-9"
        request.ApproveRemarks = "APPROVED FOR 3 DAYS" : request.EditUser = "ADMN"
        ' Approval does two jobs. It sets status 'A' with the approval details, and it writes
        ' 35000 both into ipcreditlimit for IP1/CU1 and into patinsurance 5's IP max limit.
        Assert.True(insurance.UpdateIPcreditLimit("IP1", "CU1", "35000", request, "Approve", "5"))

        ' The lookup takes the serial as text "1". It joins the doctor table, which supplies
        ' DoctorName.
        Dim found = insurance.GetInsurancePreRequest("1").Rows.Cast(Of DataRow).Single()
        Assert.Equal("A", found("PreReqStatus"))
        Assert.Equal("IP", found("TYPE"))
        Assert.Equal("APPENDICECTOMY", found("INS_REASON"))
        Assert.Equal("AP-9", found("ApproveCode"))
        Assert.Equal("35000", found("ApprAmnt"))
        Assert.Equal("FORM ATTACHED", found("sremark"))
        Assert.Equal("/claims/ap1.pdf", found("afilepath"))
        Assert.Equal("ANIL KUMAR", found("DoctorName"))
        Assert.Equal(35000D, CDec(TestDb.Rows("SELECT credit_limit FROM ipcreditlimit WHERE ip_no = 'IP1' AND cu_code = 'CU1'").Rows(0)(0)))
        Assert.Equal(35000D, CDec(TestDb.Rows("SELECT ind_ipmaxlimit FROM patinsurance WHERE ins_slno = '5'").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub CreditLimitAndTheRemarkAreSavedWithARejectedCancelledOrQueriedPreApproval()
        TestDb.StartPage()
        TestDb.Empty("insprereqmst", "ipcreditlimit", "patinsurance")
        TestDb.Exec("INSERT INTO patinsurance (ins_slno, pt_no, in_code) VALUES ('5', 'P1', 'IN1')")
        ' The pre-request starts in status 'S' on policy serial 5. All three calls below update
        ' this one row.
        TestDb.Exec("INSERT INTO insprereqmst (inspre_slno, ins_slno, inspre_status) VALUES (1, '5', 'S')")
        ' One DTO carries the reject, cancel and query remarks. Each call below reads only the
        ' remark that belongs to its action keyword.
        Dim request As New InsurancePreRequestMasterDto With {.InsurancePreReqSlNo = 1, .ApproveRemarks = "NOT COVERED", .CancelRemarks = "WITHDRAWN", .Ins_queryAsked = "ROOM TYPE?"}
        Dim insurance As New InsuranceBLL

        ' A "Reject" still saves the 20000 credit limit for IP1, as well as the reject remark.
        Assert.True(insurance.SaveIPCreditLimit("IP1", "CU1", "20000", "IN1", "01", request, "Reject", "5"))
        ' The OP call with "Cancel" writes 3000 into ind_maxlimit; the IP call with "Asked" writes
        ' 20000 into ind_ipmaxlimit on the same policy row.
        Assert.True(insurance.UpdateOPPatInsurance("3000", request, "Cancel", "5"))
        Assert.True(insurance.UpdateIPPatInsurance("20000", request, "Asked", "5"))

        Assert.Equal(20000D, CDec(TestDb.Rows("SELECT credit_limit FROM ipcreditlimit WHERE ip_no = 'IP1'").Rows(0)(0)))
        Dim limits = TestDb.Rows("SELECT ind_ipmaxlimit, ind_maxlimit FROM patinsurance WHERE ins_slno = '5'").Rows(0)
        ' Both limits sit on the single patinsurance row '5', one column each.
        Assert.Equal({20000D, 3000D}, {CDec(limits(0)), CDec(limits(1))})
        ' Each action filled its own column of the one pre-request row. ToString compares the
        ' values as text.
        Assert.Equal({"NOT COVERED", "WITHDRAWN", "ROOM TYPE?"}, TestDb.Rows("SELECT ins_approv_remark, cancel_remark, inc_queryadd FROM insprereqmst").Rows(0).ItemArray.Select(Function(v) v.ToString()).ToArray())
    End Sub

    <Fact>
    Public Sub EditedCheckedBillKeepsItsRowAndItsItemsUnderItsSerial()
        TestDb.StartPage()
        TestDb.Empty("ins_checkedbill", "ins_checkbilldetl")
        ' The existing check row is in state 'P' under a fixed serial. Its one detail row shares
        ' that serial and starts at 'N'.
        TestDb.Exec("INSERT INTO ins_checkedbill (inc_slno, modules, moduleslno, ins_mhcode, ins_check, inc_topupclaim) VALUES ('202601000001', 'BIL', 'B1', '01', 'P', 'N')")
        TestDb.Exec("INSERT INTO ins_checkbilldetl (inc_slno, modules, moduleslno, inscl_itemcode, ins_check) VALUES ('202601000001', 'BIL', 'B1', 'CBC', 'N')")
        Dim check As New InsuranceCheckBillDto With {.ModuleName = "BIL", .ModuleSerial = "B1", .User = "ADMN", .CheckStatus = "Y"c, .TopUpFlag = "N", .BillDate = Date.Today, .EntryDate = Date.Now,
            .CheckedItemsList = New List(Of InsuranceCheckBillDetailDto) From {New InsuranceCheckBillDetailDto With {.ModuleName = "BIL", .ModuleSerial = "B1", .CHeckListItem = "CBC", .CheckedStatus = "Y", .checkedRemarks = ""}}}

        ' Mode "E" edits in place: no new serial is drawn, and the header and its items keep
        ' '202601000001'.
        Assert.True(New InsuranceBLL().InsertCheckedBillInfo(check, "E"))

        ' Exactly one header row remains, and its ins_check is now 'Y', taken from the Char
        ' CheckStatus.
        Assert.Equal({"202601000001", "Y"}, TestDb.Rows("SELECT inc_slno, ins_check FROM ins_checkedbill").Rows.Cast(Of DataRow).Single().ItemArray.Select(Function(v) CStr(v)).ToArray())
        ' The detail row is likewise single. It keeps the serial and takes CheckedStatus 'Y'.
        Assert.Equal({"202601000001", "Y"}, TestDb.Rows("SELECT inc_slno, ins_check FROM ins_checkbilldetl").Rows.Cast(Of DataRow).Single().ItemArray.Select(Function(v) CStr(v)).ToArray())
    End Sub

    <Fact>
    Public Sub CollectionLinesTakeEveryPaymentModeAndEachExtraOnceFromTheBalance()
        TestDb.StartPage()
        TestDb.Empty("recpcollectionmast", "recpcollectiondetl", "ins_claimstatus")
        ' The receipt is cash 600 plus cheque 400 with no balance stored. The first line must
        ' therefore start from the 1000 sum of the payment modes.
        TestDb.Exec("INSERT INTO recpcollectionmast (rcc_slno, rc_no, cu_code, rcn_cash, rcn_chk) VALUES ('RC1', '1', 'CU1', 600, 400)")
        ' Two claim-status rows for OP1 share sub number 12 and differ by hospital. Only the '01'
        ' row is expected to change.
        TestDb.Exec("INSERT INTO ins_claimstatus (ins_mainslno, ins_subno, mh_code, ind_settledamt) VALUES ('OP1', 12, '01', 0), ('OP1', 12, '02', 900)")
        Dim insurance As New InsuranceBLL
        ' The balance is re-read from the table on every call, so each assertion sees the value
        ' after the preceding insert.
        Dim balance = Function() CDec(TestDb.Rows("SELECT rcn_balamt FROM recpcollectionmast WHERE rcc_slno = 'RC1'").Rows(0)(0))
        ' Every line built here carries the same ExtraAmount of 50 on top of its own net.
        Dim line = Function(net As Double) New ReceiptDetailsDto With {.RecieptSlno = "RC1", .ReciepNo = "1", .Modules = "OPC", .BillSLNO = "OP1", .NetAmount = net, .ExtraAmount = 50,
            .RecieptDate = Date.Today, .BillDate = Date.Today, .EnterDate = Date.Now, .PatientNo = "P1", .PatientName = "JOHN MATHEW", .CancelStatus = "N", .UserCode = "ADMN"}

        Assert.True(insurance.InsertRecieptDetails(line(300)))
        ' 1000 - 300 - 50 = 650: the line's net and its extra each come off the balance once.
        Assert.Equal(650D, balance())
        Assert.True(insurance.InsertRecieptDetails(line(200)))
        ' 650 - 200 - 50 = 400. The extra is taken once per line and is never charged twice.
        Assert.Equal(400D, balance())
        ' The '01' row ends at 200, the last line's net, not at the 500 sum of both lines. The
        ' '02' row keeps its 900.
        Assert.Equal({200D, 900D}, TestDb.Rows("SELECT ind_settledamt FROM ins_claimstatus ORDER BY mh_code").Rows.Cast(Of DataRow).Select(Function(r) CDec(r(0))).ToArray())
    End Sub

    <Fact>
    Public Sub ReimbursementStatusTakesTheRefundOffTheBillsCredit()
        TestDb.StartPage()
        TestDb.Empty("ins_reimbursmentmast", "opbillmast", "opbillrefundmast", "customer", "doctor", "patient")
        TestDb.Exec("INSERT INTO customer (cu_code, cuc_name) VALUES ('CU1', 'STAR HEALTH')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR')")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname) VALUES ('P1', 'JOHN MATHEW')")
        TestDb.Exec("INSERT INTO opbillmast (opc_slno, op_no, opd_date, pt_no, cu_code, do_code, opc_cacr, opn_netamt, mh_code) VALUES ('OP1', 'OP/1', now(), 'P1', 'CU1', 'D001', 'R', 1000, '01')")
        ' The refund takes 200 of credit off OP1, whose net is 1000, so the status lists report a
        ' credit of 800.
        TestDb.Exec("INSERT INTO opbillrefundmast (opc_slno, roc_cacr, ron_credit) VALUES ('OP1', 'R', 200)")
        ' R1 is returned (status 'Y' with a return date) and R2 is acknowledged (status 'A' with
        ' an ack date). Each one should land in a different listing.
        TestDb.Exec("INSERT INTO ins_reimbursmentmast (ric_slno, ri_no, pt_no, ric_moduleslno, ric_status, rid_returndate, rid_ackdate) VALUES " &
                    "('R1', '1', 'P1', 'OP1', 'Y', now(), NULL), ('R2', '2', 'P1', 'OP1', 'A', NULL, now())")
        Dim insurance As New InsuranceBLL

        ' Status3 lists returned claims and Status2 acknowledged ones, both over today's range.
        ' Single in the assertions proves each picks only its own claim.
        Dim returned As DataTable = insurance.GetReimbursementStatus3(Date.Today, Date.Today)
        Dim acknowledged As DataTable = insurance.GetReimbursementStatus2(Date.Today, Date.Today)

        Assert.Equal({"1", "800"}, {CStr(returned.Rows.Cast(Of DataRow).Single()("RI_NO")), CDec(returned.Rows(0)("credit")).ToString()})
        Assert.Equal({"2", "800"}, {CStr(acknowledged.Rows.Cast(Of DataRow).Single()("RI_NO")), CDec(acknowledged.Rows(0)("credit")).ToString()})
    End Sub

    <Fact>
    Public Sub ReimbursementBillListTakesTheRefundOffTheBillsCredit()
        TestDb.StartPage()
        TestDb.Empty("ins_reimbursmentmast", "ins_reimbursmentdetl", "ins_checklistmast", "billmast", "refundbillmast", "opbillmast", "opbillrefundmast", "customer", "doctor", "patient")
        TestDb.Exec("INSERT INTO customer (cu_code, cuc_name) VALUES ('CU1', 'STAR HEALTH')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR')")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname) VALUES ('P1', 'JOHN MATHEW')")
        ' The lab bill is net 500 in mode 'C' with a refund of 100, leaving 400. The OP bill below
        ' is 1000 less 200, leaving 800.
        TestDb.Exec("INSERT INTO billmast (bmc_slno, bm_no, bmd_date, pt_no, cu_code, do_code, bmc_cacr, bmn_netamt) VALUES ('B1', 'L1', now(), 'P1', 'CU1', 'D001', 'C', 500)")
        TestDb.Exec("INSERT INTO refundbillmast (bmc_slno, rfd_date, rfc_cacr, rfn_netamt) VALUES ('B1', now(), 'C', 100)")
        TestDb.Exec("INSERT INTO opbillmast (opc_slno, op_no, opd_date, pt_no, cu_code, do_code, opc_cacr, opn_netamt) VALUES ('OP1', 'OP/1', now(), 'P1', 'CU1', 'D001', 'C', 1000)")
        TestDb.Exec("INSERT INTO opbillrefundmast (opc_slno, rod_date, roc_cacr, ron_credit) VALUES ('OP1', now(), 'C', 200)")
        TestDb.Exec("INSERT INTO ins_reimbursmentmast (ric_slno, ri_no, ric_moduleslno, ric_billtype, ric_status) VALUES ('R1', '1', 'B1', 'BIL', 'Y'), ('R2', '2', 'OP1', 'OPC', 'Y')")
        ' R1 has two checklist items and R2 has one. The listing still gives one row per
        ' reimbursement, so only two credits are asserted.
        TestDb.Exec("INSERT INTO ins_reimbursmentdetl (ric_slno, inscl_itemcode) VALUES ('R1', 'C1'), ('R1', 'C2'), ('R2', 'C1')")
        TestDb.Exec("INSERT INTO ins_checklistmast (inscl_itemcode, inscl_itemname) VALUES ('C1', 'CLAIM FORM'), ('C2', 'DISCHARGE SUMMARY')")

        ' bill_type and dis_mode are both passed as "SEL" as they stand, so lab and OP bills come
        ' back together.
        Dim bills As DataTable = New InsuranceBLL().GetBillDetailsIndmode(Date.Today, Date.Today, bill_type:="SEL", dis_mode:="SEL")

        ' Sorting by ric_slno fixes the order, so R1's lab bill gives 400 and R2's OP bill gives
        ' 800.
        Assert.Equal({"400", "800"}, bills.Rows.Cast(Of DataRow).OrderBy(Function(r) CStr(r("ric_slno"))).Select(Function(r) CDec(r("credit")).ToString("0")).ToArray())
    End Sub

    <Fact>
    Public Sub ProcedureRequestIsSentThenAnsweredAndClosed()
        TestDb.StartPage()
        TestDb.Empty("insprocreqmst", "insprocreqdetl", "patprocdreqdet")
        TestDb.Exec("INSERT INTO insprocreqmst (inc_slno, pt_no, inc_close) VALUES ('R1', 'P1', 'N'), ('R2', 'P1', 'N')")
        ' R1 has two procedure items and R2 one. Each detail row names the patient request line
        ' (pr_slno, pd_code, item number) that the approval also updates.
        TestDb.Exec("INSERT INTO insprocreqdetl (inc_slno, pd_code, pr_slno, prn_itemslno, ins_mark) VALUES ('R1', 'PD1', 'PR1', 1, 'N'), ('R1', 'PD2', 'PR1', 2, 'N'), ('R2', 'PD3', 'PR2', 1, 'N')")
        TestDb.Exec("INSERT INTO patprocdreqdet (pr_slno, pd_code, prn_itemslno) VALUES ('PR1', 'PD1', 1), ('PR1', 'PD2', 2), ('PR2', 'PD3', 1)")
        Dim insurance As New InsuranceBLL

        ' Several claim form paths come joined by '~'. Only the first, "/claims/form1.pdf", is
        ' kept in inc_claimformpath.
        Assert.True(insurance.SendProcedureRequest("R1", "PLEASE APPROVE", "ADMN", "/claims/form1.pdf~/claims/x.pdf"))
        Dim sent = TestDb.Rows("SELECT inc_close, inc_sendremark, inc_claimformpath FROM insprocreqmst WHERE inc_slno = 'R1'").Rows(0)
        Assert.Equal("S", sent("inc_close"))
        Assert.Equal("/claims/form1.pdf", sent("inc_claimformpath"))
        ' Every item of R1 receives a send date. count(*) returns a bigint, hence the Long 2L.
        Assert.Equal(2L, TestDb.Rows("SELECT count(*) FROM insprocreqdetl WHERE inc_slno = 'R1' AND ins_senddate IS NOT NULL").Rows(0)(0))

        ' The ArrayLists run in parallel with the codes PD1 and PD2. Index 0 is approved (code
        ' AC-1, expiry in 30 days, given as dd/MM/yyyy text) and index 1 is rejected with remark
        ' "NOT COVERED".
        Assert.True(insurance.ApproveProcedureRequest("R1", New ArrayList From {"PD1", "PD2"}, "ADMN", "", New ArrayList From {"AC-1", ""}, New ArrayList From {Date.Today.ToString("dd/MM/yyyy"), ""},
            New ArrayList From {Date.Today.AddDays(30).ToString("dd/MM/yyyy"), ""}, New ArrayList From {"OK", "NOT COVERED"}, New ArrayList From {"", ""}, New ArrayList From {"Y", "R"},
            "01", "", "", "D001", "P1", ""))
        ' The join reads each answered item together with its patient request line, where the
        ' approval code, expiry and reject flag are written.
        Dim lines = TestDb.Rows("SELECT d.pd_code, d.ins_mark, d.remarks, p.ins_approvalcode, p.prd_appexpdate, p.pac_reject FROM insprocreqdetl d JOIN patprocdreqdet p " &
                                "ON p.pr_slno = d.pr_slno AND p.pd_code = d.pd_code WHERE d.inc_slno = 'R1' ORDER BY d.pd_code")
        Assert.Equal("Y", lines.Rows(0)("ins_mark"))
        Assert.Equal("AC-1", lines.Rows(0)("ins_approvalcode"))
        ' The expiry text "dd/MM/yyyy" is stored back as a date, matching today plus 30.
        Assert.Equal(Date.Today.AddDays(30), lines.Rows(0)("prd_appexpdate"))
        Assert.Equal("R", lines.Rows(1)("ins_mark"))
        Assert.Equal("NOT COVERED", lines.Rows(1)("remarks"))
        ' A mark of 'R' on an item also sets pac_reject 'Y' on the patient request line.
        Assert.Equal("Y", lines.Rows(1)("pac_reject"))
        ' Once both items have an answer, R1 closes with inc_close 'Y', whether the item was
        ' approved or rejected.
        Assert.Equal("Y", TestDb.Rows("SELECT inc_close FROM insprocreqmst WHERE inc_slno = 'R1'").Rows(0)(0))

        ' The DTO overload carries a denial code and no mark. That alone makes the item a
        ' rejection, marked 'R', and closes R2 because it has only one item.
        Assert.True(insurance.ApproveProcedureRequest(New List(Of InsProcApproveDto) From {New InsProcApproveDto With {.IncSlNo = "R2", .PdCode = "PD3", .ItemSlno = 1, .DenialCode = "MN-1"}}))
        Assert.Equal("R", TestDb.Rows("SELECT ins_mark FROM insprocreqdetl WHERE inc_slno = 'R2'").Rows(0)(0))
        Assert.Equal("MN-1", TestDb.Rows("SELECT inc_denialcode FROM insprocreqdetl WHERE inc_slno = 'R2'").Rows(0)(0))
        Assert.Equal("Y", TestDb.Rows("SELECT inc_close FROM insprocreqmst WHERE inc_slno = 'R2'").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub PolicyCardIsAttachedAndReportedAsSaved()
        TestDb.StartPage()
        TestDb.Empty("patinsurance")
        TestDb.Exec("INSERT INTO patinsurance (ins_slno, pt_no) VALUES ('5', 'P1')")

        ' InsuranceCode carries the patinsurance serial '5' here. The card's file name is stored
        ' on that row.
        Assert.True(New InsuranceBLL().AttachPolicyCard(New InsuranceDto With {.InsuranceCode = "5", .FtpCardFilePath = "/cards/", .FtpCardFileName = "p1.jpg"}))
        Assert.Equal("p1.jpg", TestDb.Rows("SELECT ins_cardfilename FROM patinsurance WHERE ins_slno = '5'").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub EveryUploadedClaimDocumentIsRecorded()
        TestDb.StartPage()
        TestDb.Empty("patdocumentdetl", "insprocreqmst", "insuranceparam", "visitdetl")
        TestDb.Exec("INSERT INTO insprocreqmst (inc_slno, pt_no, inc_vscslno) VALUES ('R1', 'P1', 'V1')")

        ' The trailing '~' leaves an empty last piece, and no document is recorded for it, so
        ' exactly two rows come back.
        Assert.True(New InsuranceBLL().SaveQueryLog("R1", "R", "S", "", "D001", "P1", "", "/claims/a.pdf~/claims/b.pdf~"))
        ' Ordering by pdn_slno shows the documents numbered in the order of the path list.
        Assert.Equal({"/claims/a.pdf", "/claims/b.pdf"}, TestDb.Rows("SELECT ptc_filename FROM patdocumentdetl WHERE pt_no = 'P1' ORDER BY pdn_slno").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray())
    End Sub

    <Fact>
    Public Sub InsuredVisitListKeepsVisitsInsuredOnlyThroughATpa()
        TestDb.StartPage()
        TestDb.Empty("visitdetl", "patient", "csession", "salutation", "visitmast", "visitkey", "doctor", "visitreqmast", "consultingroommaster",
                     "oppatientconsult", "pat_dis_status", "vw_penddocview", "patinsurance", "insurancemaster", "tpamaster", "policymaster")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MR', 'MR.')")
        TestDb.Exec("INSERT INTO csession (cs_code, csc_alias) VALUES ('MOR', 'MOR')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR')")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname, sa_code) VALUES ('P1', 'JOHN MATHEW', 'MR'), ('P2', 'RAVI NAIR', 'MR')")
        TestDb.Exec("INSERT INTO insurancemaster (in_code, inc_desc) VALUES ('IN1', 'STAR HEALTH')")
        TestDb.Exec("INSERT INTO tpamaster (tp_code, tpa_name) VALUES ('TP1', 'MEDI ASSIST')")
        TestDb.Exec("INSERT INTO policymaster (in_code, po_code, poc_name) VALUES ('IN1', 'PO1', 'FAMILY FLOATER')")
        ' P1 is insured through insurer and policy with no TPA, and P2 only through a TPA. Both
        ' visits must still be listed.
        TestDb.Exec("INSERT INTO patinsurance (ins_slno, pt_no, in_code, po_code, tp_code) VALUES ('1', 'P1', 'IN1', 'PO1', NULL), ('2', 'P2', NULL, NULL, 'TP1')")
        ' Each tuple seeds a visit header and a doctor-visit row. v(0) fills both vsc_slno and
        ' vsc_slnouniq through the repeated $1.
        For Each v In {({"V1", "P1", "1"}), ({"V2", "P2", "2"})}
            TestDb.Exec("INSERT INTO visitmast (vsc_slno, vsc_slnouniq, pt_no, vsd_date, ins_slno) VALUES ($1, $1, $2, $3, $4)", v(0), v(1), Date.Today, v(2))
            TestDb.Exec("INSERT INTO visitdetl (vsc_slno, pt_no, do_code, mh_code, cs_code, vsd_date) VALUES ($1, $2, 'D001', '01', 'MOR', $3)", v(0), v(1), Date.Today)
        Next

        Dim list As DataTable = New InsuranceBLL().GetOutPatientList("D001", Date.Today, Date.Today)

        ' Sorting on the client makes the check independent of the order in which the list returns
        ' visits.
        Assert.Equal({"V1", "V2"}, list.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("VSC_SLNO"))).OrderBy(Function(x) x).ToArray())
        ' For the TPA-only visit the list still carries the TPA name, with no insurer or policy
        ' present.
        Assert.Equal("MEDI ASSIST", list.Select("VSC_SLNO = 'V2'").Single()("TPA_NAME"))
    End Sub

    <Fact>
    Public Sub EClaimSummariesRunForTheActiveInsurersOnly()
        TestDb.StartPage()
        TestDb.Empty("insurancemaster", "tpamaster", "patinsurance", "ipadmiss", "disbillmast", "billmast", "eclaimdenial", "eclaimfullypaid")
        ' Only IN1 is active ('Y'). IN2's admission, bill and e-claim rows must not reach either
        ' summary.
        TestDb.Exec("INSERT INTO insurancemaster (in_code, inc_desc, inc_status) VALUES ('IN1', 'STAR HEALTH', 'Y'), ('IN2', 'OLD MUTUAL', 'N')")
        TestDb.Exec("INSERT INTO patinsurance (ins_slno, pt_no, in_code) VALUES ('1', 'P1', 'IN1'), ('2', 'P2', 'IN2')")
        TestDb.Exec("INSERT INTO ipadmiss (ip_no, ins_slno) VALUES ('IP1', '1'), ('IP2', '2')")
        TestDb.Exec("INSERT INTO disbillmast (dmc_slno, ip_no, dmc_cacr, dmn_credit, dmd_date) VALUES ('DB1', 'IP1', 'R', 5000, $1), ('DB2', 'IP2', 'R', 3000, $1)", Date.Today)
        TestDb.Exec("INSERT INTO billmast (bmc_slno, bm_no, dmc_slno, ins_slno, bic_claim) VALUES ('2401B1', 'L1', 'DB1', '1', 'S'), ('2401B2', 'L2', 'DB2', '2', 'S')")
        ' The e-claim bill numbers '2401L1' and '2401L2' pair with the billmast rows L1 and L2.
        ' Each insurer thus has one denial and one fully-paid row.
        TestDb.Exec("INSERT INTO eclaimdenial (rem_no, billno, module, netamount, copay) VALUES (1, '2401L1', 'BIL', 900, 100), (1, '2401L2', 'BIL', 400, 0)")
        TestDb.Exec("INSERT INTO eclaimfullypaid (rem_no, billno, module) VALUES (1, '2401L1', 'BIL'), (1, '2401L2', 'BIL')")
        Dim insurance As New InsuranceBLL

        Dim status As DataTable = insurance.GetEClaimSummaryStatus(Date.Today, Date.Today)
        Assert.NotNull(status)
        ' The insurer name is reported title-cased as "Star Health", and IN2 does not appear.
        Assert.Equal({"Star Health"}, status.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("INSURANCE"))).Distinct().ToArray())
        Assert.Equal({"2401L1"}, status.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("TOTALBILLS"))).ToArray())
        Dim rejection As DataTable = insurance.GetRejectionSummaryEClaim(Date.Today, Date.Today)
        Assert.NotNull(rejection)
        Dim claimed = rejection.Rows.Cast(Of DataRow).Single()
        ' CLAIMED is DB1's credit of 5000. IN2's 3000 is left out because that insurer is
        ' inactive.
        Assert.Equal({"Star Health", "5000"}, {CStr(claimed("SUBGROUP")), CStr(CDec(claimed("CLAIMED")))})
    End Sub

    <Fact>
    Public Sub DraftRefundIsDatedAndTakenOffThisHospitalsCreditLimitOnly()
        TestDb.StartPage()
        TestDb.Empty("recpcollectionmast", "opcreditlimit")
        TestDb.Exec("INSERT INTO recpcollectionmast (rcc_slno, rc_no, cu_code, rcn_dd) VALUES ('RC1', '1', 'CU1', 5000)")
        ' The same patient and customer have a credit limit at two hospitals. The refund must
        ' touch only '01'.
        TestDb.Exec("INSERT INTO opcreditlimit (pt_no, cu_code, credit_limit, credit_status, opc_mhcode) VALUES ('P1', 'CU1', 5000, 'N', '01'), ('P1', 'CU1', 8000, 'N', '02')")
        ' receiptDate carries a 10:00 time part, which must survive into rfd_date.
        Dim refund As New CollectionDTO With {.RecieptSlno = "RC1", .receiptDate = Date.Today.AddHours(10), .CustomerCode = "CU1", .PatientNo = "P1", .DD = 1000,
            .ChequeOrDdDate = Date.Today, .ChequeOrDdNo = "DD-9", .HospitalBank = "HB1", .UserCode = "ADMN", .RefundRemarks = "EXCESS PAID"}

        ' The refund reports success as the string "True", not as a Boolean.
        Assert.Equal("True", New InsuranceBLL().RefundReceiptMaster(refund))
        Assert.Equal(CObj(Date.Today.AddHours(10)), TestDb.Rows("SELECT rfd_date FROM recpcollectionmast WHERE rcc_slno = 'RC1'").Rows(0)(0))
        ' 5000 - 1000 = 4000 at hospital '01', while '02' stays at 8000.
        Assert.Equal({4000D, 8000D}, TestDb.Rows("SELECT credit_limit FROM opcreditlimit ORDER BY opc_mhcode").Rows.Cast(Of DataRow).Select(Function(r) CDec(r(0))).ToArray())
    End Sub

    <Fact>
    Public Sub SurgeryRequestAndBookingTakeTheInsurersAnswer()
        TestDb.StartPage()
        TestDb.Empty("patsurreqmast", "theatbook")
        TestDb.Exec("INSERT INTO patsurreqmast (sr_slno, pt_no) VALUES ('SR1', 'P1')")
        TestDb.Exec("INSERT INTO theatbook (tb_slno, pt_no) VALUES ('TB1', 'P1')")
        Dim insurance As New InsuranceBLL

        ' "Send" stores the remark and the user and stamps a send time. Only the date part of that
        ' time is checked.
        Assert.True(insurance.UpdateSurgeryRequestTable("Send", "SR1", Date.Today, "", "SENT WITH ESTIMATE", "ADMN"))
        ' Approve is called without a user, the optional parameters taking their defaults. It sets
        ' status 'A' with date, code and remark, and leaves the send fields from the previous call
        ' in place.
        Assert.True(insurance.UpdateSurgeryRequestTable("Approve", "SR1", Date.Today, "AP-31", "APPROVED 60000"))
        ' The trailing "S" makes this call update the theater booking TB1 instead of a surgery
        ' request. The reject stores the remark and claim form path but leaves ins_appdate null.
        Assert.True(insurance.UpdateSurgeryRequestTable("Reject", "TB1", Date.Today, "", "NOT COVERED", "ADMN", "/claims/tb1.pdf", "", "IP", "S"))
        ' A serial that matches no row makes the update return False.
        Assert.False(insurance.UpdateSurgeryRequestTable("Approve", "SR9", Date.Today))

        Dim request = TestDb.Rows("SELECT ins_status, ins_appdate, ins_appcode, ins_appremark, ins_sendremark, ins_senduscod, ins_senddate FROM patsurreqmast WHERE sr_slno = 'SR1'").Rows(0)
        Assert.Equal("A", request("ins_status"))
        Assert.Equal(Date.Today, request("ins_appdate"))
        Assert.Equal("AP-31", request("ins_appcode"))
        Assert.Equal("APPROVED 60000", request("ins_appremark"))
        Assert.Equal("SENT WITH ESTIMATE", request("ins_sendremark"))
        Assert.Equal("ADMN", request("ins_senduscod"))
        Assert.Equal(Date.Today, CDate(request("ins_senddate")).Date)
        Dim booking = TestDb.Rows("SELECT ins_status, ins_appdate, ins_appremark, tbc_claimformpath FROM theatbook WHERE tb_slno = 'TB1'").Rows(0)
        Assert.Equal("R", booking("ins_status"))
        Assert.True(IsDBNull(booking("ins_appdate")))
        Assert.Equal("NOT COVERED", booking("ins_appremark"))
        Assert.Equal("/claims/tb1.pdf", booking("tbc_claimformpath"))
    End Sub

    <Fact>
    Public Sub ReceiptCancellationLowersOnlyThisHospitalsCreditLimit()
        TestDb.StartPage()
        TestDb.Empty("recpcollectionmast", "applog", "opcreditlimit")
        TestDb.Exec("INSERT INTO recpcollectionmast (rcc_slno, rc_no, cu_code, cn_code, us_code, rcd_date) VALUES ('RC1', '1', 'CU1', 'C1', 'ADMN', $1)", Date.Today)
        TestDb.Exec("INSERT INTO opcreditlimit (pt_no, cu_code, credit_limit, credit_status, opc_mhcode) VALUES ('P1', 'CU1', 5000, 'N', '01'), ('P1', 'CU1', 8000, 'N', '02')")

        ' Cancelling 1000 lowers the '01' limit from 5000 to 4000 and leaves '02' at 8000.
        Assert.True(New InsuranceBLL().ReceiptCollectionCancel("1", "CU1", "C1", "RC1", "P1", 1000))
        Assert.Equal({4000D, 8000D}, TestDb.Rows("SELECT credit_limit FROM opcreditlimit ORDER BY opc_mhcode").Rows.Cast(Of DataRow).Select(Function(r) CDec(r(0))).ToArray())
    End Sub

    <Fact>
    Public Sub SurgeryListKeepsPatientsInsuredOnlyThroughATpa()
        TestDb.StartPage()
        TestDb.Empty("theatbook", "patsurreqmast", "surmast", "ipadmiss", "bed", "nurstation", "patient", "salutation", "doctor", "ins_query", "patdocumentdetl",
                     "insuranceparam", "patinsurance", "insurancemaster", "tpamaster", "policymaster")
        TestDb.Exec("INSERT INTO surmast (sr_code, src_desc) VALUES ('S1', 'APPENDICECTOMY')")
        TestDb.Exec("INSERT INTO nurstation (ns_code, nsc_desc) VALUES ('NS1', 'WARD 1')")
        TestDb.Exec("INSERT INTO bed (bd_code, ns_code) VALUES ('B1', 'NS1'), ('B2', 'NS1')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR')")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname) VALUES ('P1', 'JOHN MATHEW'), ('P2', 'RAVI NAIR')")
        TestDb.Exec("INSERT INTO insurancemaster (in_code, inc_desc) VALUES ('IN1', 'STAR HEALTH')")
        TestDb.Exec("INSERT INTO tpamaster (tp_code, tpa_name) VALUES ('TP1', 'MEDI ASSIST')")
        TestDb.Exec("INSERT INTO policymaster (in_code, po_code, poc_name) VALUES ('IN1', 'PO1', 'FAMILY FLOATER')")
        ' P1 is covered by insurer and policy only, and P2 by a TPA only. Both are under hospital
        ' '01'.
        TestDb.Exec("INSERT INTO patinsurance (ins_slno, pt_no, in_code, po_code, tp_code, ptc_mhcode) VALUES ('1', 'P1', 'IN1', 'PO1', NULL, '01'), ('2', 'P2', NULL, NULL, 'TP1', '01')")
        TestDb.Exec("INSERT INTO ipadmiss (ip_no, bd_code, ins_slno) VALUES ('IP1', 'B1', '1'), ('IP2', 'B2', '2')")
        TestDb.Exec("INSERT INTO theatbook (tb_slno, sr_code, ip_no, pt_no, do_code, tbc_mhcode, tbd_date) VALUES ('TB1', 'S1', 'IP1', 'P1', 'D001', '01', $1), ('TB2', 'S1', 'IP2', 'P2', 'D001', '01', $1)", Date.Today)
        ' A pending surgery request for P2 comes alongside the two theater bookings, so the list
        ' merges both sources.
        TestDb.Exec("INSERT INTO patsurreqmast (sr_slno, sr_code, ip_no, pt_no, rq_docode, mh_code, rq_surdate) VALUES ('SR2', 'S1', 'IP2', 'P2', 'D001', '01', $1)", Date.Today)

        Dim list As DataTable = New InsuranceBLL().GetSurgeryRequests("")

        ' The surgery request SR2 shows up in the TB_SLNO column next to the bookings TB1 and TB2.
        Assert.Equal({"SR2", "TB1", "TB2"}, list.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("TB_SLNO"))).OrderBy(Function(x) x).ToArray())
        Assert.Equal("MEDI ASSIST", list.Select("TB_SLNO = 'TB2'").Single()("TPA_NAME"))
    End Sub

    <Fact>
    Public Sub BillsGoIntoClaimBatches()
        TestDb.StartPage()
        TestDb.Empty("ins_claimstatus", "disbillmast")
        TestDb.Exec("INSERT INTO disbillmast (dmc_slno, ip_no, pt_no) VALUES ('DB1', 'IP1', 'P1')")
        ' The claim goes into batch 12 as request 1. Hospital and user are not set on the DTO.
        Dim claim As New InsuranceClaimBatchDetDto With {.SlNo = "DB1", .Reqcount = 1, .Modules = "IP", .InsStatus = "S", .InsuranceNo = "5", .BatchNo = "12",
            .SubmittedAmount = 18000, .InsType = "M"}
        Dim insurance As New InsuranceBLL

        ' CreateBatch writes ins_subno 12 and inn_number 1 from BatchNo and Reqcount.
        Assert.True(insurance.CreateBatch(claim))
        claim.BatchNo = "14"
        ' The same DTO, moved to batch 14, is resubmitted with count "2". The count becomes
        ' inn_number 2 on a second row.
        Assert.True(insurance.CreateBatchReSubmission(claim, "2"))

        Dim rows = TestDb.Rows("SELECT ins_subno, inn_number, ins_module, ins_status, ind_submittedamt, mh_code, us_code FROM ins_claimstatus WHERE ins_mainslno = 'DB1' ORDER BY ins_subno")
        Assert.Equal(2, rows.Rows.Count)
        Assert.Equal({12D, 1D}, {CDec(rows.Rows(0)("ins_subno")), CDec(rows.Rows(0)("inn_number"))})
        Assert.Equal({14D, 2D}, {CDec(rows.Rows(1)("ins_subno")), CDec(rows.Rows(1)("inn_number"))})
        Assert.Equal(18000D, CDec(rows.Rows(0)("ind_submittedamt")))
        ' mh_code '01' and us_code 'ADMN' are stored though the DTO sets neither, so the BLL
        ' supplies them itself.
        Assert.Equal("01", rows.Rows(0)("mh_code"))
        Assert.Equal("ADMN", rows.Rows(0)("us_code"))
        ' The lookup returns a DataSet; its first table maps the discharge bill DB1 to admission
        ' IP1.
        Dim bill As DataTable = insurance.GetIpnoFromDisbillmastSlno("DB1").Tables(0)
        Assert.Equal("IP1", bill.Rows(0)("IP_NO"))
    End Sub

    <Fact>
    Public Sub DeniedClaimReportsRunAndKeepToTheirDates()
        TestDb.StartPage()
        TestDb.Empty("patinsurance", "opbillmast", "insurancemaster", "tpamaster", "eclaimdenial", "eclaimdenialcode", "eclaimremitance", "eclaimfullypaid")
        TestDb.Exec("INSERT INTO insurancemaster (in_code, inc_desc, inc_status) VALUES ('IN1', 'NATIONAL', 'Y')")
        TestDb.Exec("INSERT INTO patinsurance (ins_slno, pt_no, in_code) VALUES ('1', 'P1', 'IN1')")
        ' OPB10001 (op_no 7) is dated today and OPB10002 (op_no 8) two months ago. Both are credit
        ' bills under policy 1.
        TestDb.Exec("INSERT INTO opbillmast (opc_slno, op_no, pt_no, ins_slno, opd_date, opn_credit) VALUES ('OPB10001', '7', 'P1', '1', $1, 300), ('OPB10002', '8', 'P1', '1', $2, 400)",
            Date.Today, Date.Today.AddMonths(-2))
        TestDb.Exec("INSERT INTO eclaimremitance (rem_no, rec_count, submissiondate) VALUES (1, '2', $1)", Date.Today)
        TestDb.Exec("INSERT INTO eclaimdenialcode (denial_code, denial_descr) VALUES ('MNEC-004', 'SERVICE NOT CLINICALLY INDICATED')")
        ' Both denials sit in today's remittance with code MNEC-004. The bill numbers 'OPB17' and
        ' 'OPB18' pair with op_no 7 and 8.
        TestDb.Exec("INSERT INTO eclaimdenial (billno, module, savestatus, rem_no, denialcode, netamount, copay) VALUES ('OPB17', 'OPC', 'H', 1, 'MNEC-004', 300, 0), ('OPB18', 'OPC', 'H', 1, 'MNEC-004', 400, 0)")
        Dim insurance As New InsuranceBLL

        Dim denied As DataTable = insurance.GetReSubmissionEclaim(Date.Today, Date.Today)
        ' Only the bill dated today falls in the range, so a single row comes back with invoice
        ' number '7'.
        Assert.Equal(1, denied.Rows.Count)
        Assert.Equal("7", denied.Rows(0)("invno"))
        Dim summary As DataTable = insurance.GetEClaimBIllSummary(Date.Today, Date.Today)
        Assert.NotNull(summary)
        Assert.Equal(2, summary.Rows.Count)
    End Sub

    <Fact>
    Public Sub CategoriesWithoutACopayRowOfThePolicyAreListedWithStatusN()
        TestDb.StartPage()
        TestDb.Empty("procategory", "ins_categwisecopay")
        TestDb.Exec("INSERT INTO procategory (pc_code, pcc_desc, pcc_type, pcc_status) VALUES ('PC1', 'LABORATORY', 'L', 'Y'), ('PC2', 'RADIOLOGY', 'R', 'Y')")
        ' PC1's copay row belongs to serial 5 and PC2's to serial 6. Asking for serial "5"
        ' therefore finds a row for PC1 alone.
        TestDb.Exec("INSERT INTO ins_categwisecopay (ins_slno, pc_code, ins_opcopayper, ins_ipcopayper) VALUES ('5', 'PC1', 10, 20), ('6', 'PC2', 30, 40)")

        Dim categories As DataTable = New InsuranceBLL().GetProCategory("PO1", "IN1", "I", "A", "5").Tables(0)
        Assert.Equal({"PC1", "PC2"}, categories.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Pc_Code"))).ToArray())
        ' PC1 gets status 'Y' with its OP copay of 10. PC2 is still listed, with status 'N' and 0.
        Assert.Equal({"Y", "N"}, categories.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Status"))).ToArray())
        Assert.Equal(10D, CDec(categories.Rows(0)("Op")))
        Assert.Equal(0D, CDec(categories.Rows(1)("Op")))
    End Sub

    <Fact>
    Public Sub FullyPaidActivityLeavesOnlyItsOwnBillOutOfTheSpecialityRejection()
        TestDb.StartPage()
        TestDb.Empty("billmast", "doctor", "speciality", "eclaimremitance", "eclaimdenial", "eclaimfullypaid")
        TestDb.Exec("INSERT INTO speciality (sp_code, spc_desc) VALUES ('S1', 'CARDIOLOGY')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name, sp_code) VALUES ('D1', 'DR ALI', 'S1')")
        TestDb.Exec("INSERT INTO billmast (bmc_slno, bm_no, bmd_date, do_code, mh_code) VALUES ('BL010001', '1', $1, 'D1', '01'), ('BL010002', '2', $1, 'D1', '01')", Date.Today)
        TestDb.Exec("INSERT INTO eclaimremitance (rem_no, submissiondate) VALUES (1, $1), (2, $1)", Date.Today)
        ' The same activity A1 is denied on two bills: BL011 for 100 and BL012 for 50.
        TestDb.Exec("INSERT INTO eclaimdenial (billno, activityid, inssubno, module, netamount, rem_no) VALUES ('BL011', 'A1', 1, 'BIL', 100, 1), ('BL012', 'A1', 1, 'BIL', 50, 1)")
        ' A1 is fully paid only on BL011, in a later remittance.
        TestDb.Exec("INSERT INTO eclaimfullypaid (billno, activityid, inssubno, module, netamount, rem_no) VALUES ('BL011', 'A1', 2, 'BIL', 100, 2)")

        Dim rejected As DataTable = New InsuranceBLL().GetSpecialityRejection(Date.Today, Date.Today)
        Assert.Equal(1, rejected.Rows.Count)
        ' The fully-paid match runs per bill as well as per activity. BL011 leaves the list, while
        ' BL012's 50 stays rejected.
        Assert.Equal(50D, CDec(rejected.Rows(0)("RejectedAmt")))
    End Sub

    <Fact>
    Public Sub ReimbursementClaimIsReceivedThenChecked()
        TestDb.StartPage()
        TestDb.Empty("ins_reimbursmentmast", "ins_reimbursmentdetl")
        Dim insurance As New InsuranceBLL
        ' On an empty table the next reimbursement number is "1".
        Assert.Equal("1", insurance.GetReimbursmentNo())
        Dim claim As New ReimbursmentDto With {.rei_ptno = "P1", .rei_ipno = "IP1", .rei_billtype = "IP", .rei_moduleslno = "DB1", .rei_remarks = "ORIGINAL BILLS"}
        ' itemcode and rei_recvd run in parallel, one received flag per checklist item.
        Dim checklist As New ReimbursmentdetlDto With {.itemcode = New ArrayList From {"BILL", "DS"}, .rei_recvd = New ArrayList From {"Y", "Y"}}

        ' An empty mode receives the claim and writes the new serial "1" back into
        ' claim.Reimbursmentslno. The later "C" call needs that serial.
        Assert.True(insurance.InsertReimbursmentDetl(claim, checklist, ""))
        Assert.Equal("1", claim.Reimbursmentslno)
        ' The summed Req column counts the received claims, here 1.
        Assert.Equal(1D, CDec(insurance.GetReimbursmentRequests(Date.Today, Date.Today).Compute("SUM(Req)", "")))
        checklist.rei_chked = New ArrayList From {"Y", "N"}
        ' Mode "C" checks the same claim: it leaves the received count and enters the checked
        ' count.
        Assert.True(insurance.InsertReimbursmentDetl(claim, checklist, "C"))

        Dim counts As DataTable = insurance.GetReimbursmentRequests(Date.Today, Date.Today)
        Assert.Equal(0D, CDec(counts.Compute("SUM(Req)", "")))
        Assert.Equal(1D, CDec(counts.Compute("SUM(chk)", "")))
        Dim master = TestDb.Rows("SELECT ri_no, ric_status, ric_recvduscode, ric_remarks FROM ins_reimbursmentmast").Rows(0)
        Assert.Equal("1", master("ri_no"))
        ' The receiving user 'ADMN' is stored though the DTO does not set it.
        Assert.Equal("ADMN", master("ric_recvduscode"))
        Dim items = TestDb.Rows("SELECT inscl_itemcode, ric_recvd, ric_checked FROM ins_reimbursmentdetl ORDER BY inscl_itemcode")
        ' The check pass updates the two item rows and adds none. 'DS', second by code, keeps its
        ' 'N' check flag.
        Assert.Equal(2, items.Rows.Count)
        Assert.Equal("N", items.Rows(1)("ric_checked"))
    End Sub

    <Fact>
    Public Sub ReceivedAndCheckedReimbursementStatusTakeTheRefundOffTheBillsCredit()
        TestDb.StartPage()
        TestDb.Empty("ins_reimbursmentmast", "opbillmast", "opbillrefundmast", "customer", "doctor", "patient")
        TestDb.Exec("INSERT INTO customer (cu_code, cuc_name) VALUES ('CU1', 'STAR HEALTH')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR')")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname) VALUES ('P1', 'JOHN MATHEW')")
        TestDb.Exec("INSERT INTO opbillmast (opc_slno, op_no, opd_date, pt_no, cu_code, do_code, opc_cacr, opn_netamt, mh_code) VALUES ('OP1', 'OP/1', now(), 'P1', 'CU1', 'D001', 'R', 1000, '01')")
        ' Credit is 1000 net less 200 refunded credit, so both listings report 800.
        TestDb.Exec("INSERT INTO opbillrefundmast (opc_slno, roc_cacr, ron_credit) VALUES ('OP1', 'R', 200)")
        ' R1 has been received only (status 'R'), and R2 has been received and checked (status
        ' 'C', with a check date).
        TestDb.Exec("INSERT INTO ins_reimbursmentmast (ric_slno, ri_no, pt_no, ric_moduleslno, ric_status, rid_recvddate, rid_checkdate) VALUES " &
                    "('R1', '1', 'P1', 'OP1', 'R', now(), NULL), ('R2', '2', 'P1', 'OP1', 'C', now(), now())")
        Dim insurance As New InsuranceBLL

        Dim received As DataTable = insurance.GetReimbursementStatus(Date.Today, Date.Today)
        Dim checkedClaims As DataTable = insurance.GetReimbursementStatus1(Date.Today, Date.Today)

        Assert.Equal({"1", "800"}, {CStr(received.Rows.Cast(Of DataRow).Single()("RI_NO")), CDec(received.Rows(0)("credit")).ToString()})
        Assert.Equal({"2", "800"}, {CStr(checkedClaims.Rows.Cast(Of DataRow).Single()("RI_NO")), CDec(checkedClaims.Rows(0)("credit")).ToString()})
    End Sub

    <Fact>
    Public Sub CollectionReceiptIsSavedWithItsBillLines()
        TestDb.StartPage()
        TestDb.Empty("recpcollectionmast", "recpcollectiondetl", "users", "customer", "opcounter", "patient", "salutation", "bankmast", "ins_claimstatus")
        TestDb.Exec("INSERT INTO users (us_code, usc_name, usc_alias) VALUES ('ADMN', 'ADMIN', 'ADM')")
        TestDb.Exec("INSERT INTO customer (cu_code, cuc_name) VALUES ('CU1', 'STAR HEALTH')")
        ' No receipt serial or number is set; saving fills in both.
        Dim receipt As New CollectionDTO With {.CustomerCode = "CU1", .Cheque = 12000, .ChequeOrDdNo = "CQ-77", .Bank = "SBI", .ChequeOrDdDate = Date.Today, .CounterCode = "C1", .FinYear = "2526"}
        Dim lines As New InsuranceDto With {.ReceiptItemsList = New List(Of ReceiptDetailsDto) From {
            New ReceiptDetailsDto With {.Modules = "IP", .Order = 1, .RecieptDate = Date.Today, .BillSLNO = "DB1", .NetAmount = 12000, .PatientNo = "P1", .PatientName = "JOHN MATHEW",
                .BillNo = "B-1", .BillDate = Date.Today, .EnterDate = Date.Now, .Remarks = "", .ClaimNo = "CL-1", .UserCode = "ADMN"}}}
        Dim insurance As New InsuranceBLL

        ' The new serial comes back as "1", and receipt.RecieptNo is also set to "1" on the DTO.
        Dim slno As String = insurance.InsertAllReciept(receipt, lines)

        Assert.Equal("1", slno)
        Assert.Equal("1", receipt.RecieptNo)
        ' The print for hospital "01" joins the customer, which gives cuc_name with the cheque
        ' amount and number.
        Dim printed = insurance.PrintCashReceipt(slno, "01").Rows.Cast(Of DataRow).Single()
        Assert.Equal(12000D, CDec(printed("RCN_CHK")))
        Assert.Equal("CQ-77", printed("RCC_CHQDDNO"))
        Assert.Equal("STAR HEALTH", printed("cuc_name"))
        ' The bill line is saved under the new serial with the receipt number, bill serial and
        ' amount.
        Dim line = TestDb.Rows("SELECT rc_no, moduleslno, rcn_amount, mh_code FROM recpcollectiondetl WHERE rcc_slno = '1'").Rows(0)
        Assert.Equal("1", line("rc_no"))
        Assert.Equal("DB1", line("moduleslno"))
        Assert.Equal(12000D, CDec(line("rcn_amount")))
    End Sub

    <Fact>
    Public Sub HospitalPolicyIsSavedUnderANewSerialAndListed()
        TestDb.StartPage()
        TestDb.Empty("hospinsurancemast", "hospinsurancedetl", "multihospital", "applog")
        TestDb.Exec("INSERT INTO multihospital (mh_code, mhc_desc) VALUES ('01', 'CITY HOSPITAL')")
        Dim policy As New InsuranceHospitalDto With {.INSSLNO = "INS1", .HIC_POLICYNO = "GRP-77", .HIC_BENEFICIARY = "MEERA NAIR", .HIN_PREMIUM = "1200",
                                                    .HIN_MAXLIMIT = "50000", .US_CODE = "ADMN", .HIC_CANCEL = "N", .MH_CODE = "01"}
        policy.HospInsDetails.Add(New InsuranceHospitalDetailDto With {.HDN_SLNO = "1", .PT_NO = "P1", .HDC_MEMBERNAME = "MEERA NAIR", .HDC_DEPENDENT = "N",
                                                                       .HDC_GENDER = "F", .HDD_DOB = New Date(1990, 1, 1), .HDC_CANCEL = "N", .MH_CODE = "01"})

        ' InsertHospInsurance returns the DTO with HIC_SLNO filled in.
        Dim saved = New InsuranceBLL().InsertHospInsurance(policy)
        Dim listed As DataTable = New InsuranceBLL().GetHospInsuranceList(Date.Today, Date.Today, "GRP-77", "")

        ' On empty tables the first serial is the current year followed by "01000001".
        Assert.Equal(Date.Now.Year & "01000001", saved.HIC_SLNO)
        ' The list filters by today's dates and policy number "GRP-77", and shows HIC_CANCEL "N"
        ' as "Active".
        Assert.Equal({saved.HIC_SLNO, "Active"}, {listed.Rows(0)("HIC_SLNO"), listed.Rows(0)("STATUS")})
    End Sub

    <Fact>
    Public Sub CheckedBillIsKeptUnderTheNextCheckSerial()
        TestDb.StartPage()
        TestDb.Empty("ins_checkedbill", "ins_checkbilldetl", "hospital")
        TestDb.Exec("INSERT INTO hospital (ho_code) VALUES ('01')")
        ' The highest existing check serial this year ends in 000003. It sits under another bill,
        ' B0.
        TestDb.Exec("INSERT INTO ins_checkedbill (inc_slno, modules, moduleslno) VALUES ($1, 'BIL', 'B0')", Date.Now.Year & "01000003")
        Dim check As New InsuranceCheckBillDto With {.ModuleName = "BIL", .ModuleSerial = "B1", .User = "ADMN", .CheckStatus = "Y"c, .BillNo = "000041",
            .BillDate = Date.Today, .BillAmount = 500, .CreditAmount = 400, .EntryDate = Date.Now, .TopUpFlag = "N",
            .CheckedItemsList = New List(Of InsuranceCheckBillDetailDto) From {New InsuranceCheckBillDetailDto With {.ModuleName = "BIL", .ModuleSerial = "B1", .CHeckListItem = "CBC", .CheckedStatus = "Y", .checkedRemarks = ""}}}

        Assert.True(New InsuranceBLL().InsertCheckedBillInfo(check, ""))

        ' The new check takes the next serial, ending in 000004, whatever bill the previous one
        ' belonged to.
        Dim slno = Date.Now.Year & "01000004"
        ' creditamt::text turns the stored CreditAmount into the string "400" for comparison.
        Assert.Equal({slno, "Y", "400"}, TestDb.Rows("SELECT inc_slno, ins_check, creditamt::text FROM ins_checkedbill WHERE moduleslno = 'B1'").Rows(0).ItemArray.Select(Function(v) CStr(v)).ToArray())
        ' The checked item is stored under that same new serial.
        Assert.Equal("CBC", TestDb.Rows("SELECT inscl_itemcode FROM ins_checkbilldetl WHERE inc_slno = $1", slno).Rows(0)(0))
    End Sub

    <Fact>
    Public Sub CollectedCreditLeavesThePendingListUntilTheLineIsCancelled()
        TestDb.StartPage()
        TestDb.Empty("opbillmast", "opbillrefundmast", "receiptmast", "billmast", "pbillmast", "disbillmast", "disbillpayeealloc", "patient", "hospital",
                     "recpcollectionmast", "recpcollectiondetl", "ins_claimstatus")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname) VALUES ('P1', 'JOHN MATHEW')")
        TestDb.Exec("INSERT INTO opbillmast (opc_slno, op_no, opd_date, pt_no, cu_code, opc_cacr, opn_credit, mh_code) VALUES ('OP0001', 'OP/1', now(), 'P1', 'CU1', 'R', 1000, '01')")
        TestDb.Exec("INSERT INTO receiptmast (rpc_slno, rp_no, rpd_date, pt_no, cu_code, rpc_cacr, rpn_netamt, rpn_credit, rpn_ptpayable, rpn_cash, mh_code) " &
                    "VALUES ('RP0001', 'RP/1', now(), 'P1', 'CU1', 'R', 500, 300, 200, 200, '01')")
        TestDb.Exec("INSERT INTO recpcollectionmast (rcc_slno, rc_no, cu_code, rcn_chk, rcn_balamt) VALUES ('RC1', '1', 'CU1', 1000, 1000)")
        Dim insurance As New InsuranceBLL
        ' The pending list is re-queried on each call, and the DUEAMOUNT of the named bill is
        ' read.
        Dim pending = Function(slno As String) CDec(insurance.GetPendingBills("01", OP:=True, CustomerCode:="CU1").Select("OPC_SLNO = '" & slno & "'").Single()("DUEAMOUNT"))
        Dim line As New ReceiptBillDetailsDto With {.RecieptSlno = "RC1", .Modules = "OPC", .ReciepNo = "1", .RecieptDate = Date.Today, .BillSLNO = "OP0001", .NetAmount = 400,
            .paidamt = "400", .PatientNo = "P1", .PatientName = "JOHN MATHEW", .CancelStatus = "N", .BillNo = "OP/1", .BillDate = Date.Today, .EnterDate = Date.Now,
            .Remarks = "", .ClaimNo = "", .UserCode = "CU1"}

        ' Before any collection, the OP bill is due its full credit of 1000 and the receipt bill
        ' its credit of 300.
        Assert.Equal({1000D, 300D}, {pending("OP0001"), pending("RP0001")})
        ' The insert returns a Double, whose value is not checked here.
        Assert.IsType(Of Double)(insurance.InsertRecieptBillDetails(line))
        ' Collecting 400 lowers the OP bill's due amount from 1000 to 600.
        Assert.Equal(600D, pending("OP0001"))
        ' Cancelling that line puts the due amount back to the full 1000.
        Assert.True(insurance.UpdateBillCancelDetails("RC1", "OP0001", "1", "400", "0", "0", "OPC", "WRONG BILL"))
        Assert.Equal(1000D, pending("OP0001"))
    End Sub

    <Fact>
    Public Sub LowerCaseSearchWordsFindPatientsAndInsurers()
        TestDb.StartPage()
        TestDb.Empty("patient", "insurancemaster")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname) VALUES ('P1', 'JOHN MATHEW')")
        TestDb.Exec("INSERT INTO insurancemaster (in_code, inc_desc, inc_status) VALUES ('IN1', 'STAR HEALTH', 'Y')")
        Dim insurance As New InsuranceBLL

        ' Both searches take lower-case words and match the upper-case stored names.
        Assert.Equal("P1", insurance.GetPatient("john").Rows.Cast(Of DataRow).Single()("PT_NO"))
        Assert.Equal("IN1", insurance.GetInsuranceName("star").Rows.Cast(Of DataRow).Single()("IN_CODE"))
    End Sub

    <Fact>
    Public Sub CollectionLinesAreFoundByTheirBillNumbers()
        TestDb.StartPage()
        TestDb.Empty("recpcollectionmast", "recpcollectiondetl", "recpcollectionprocdetls", "patient", "salutation", "transblcklog")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname) VALUES ('P1', 'JOHN MATHEW')")
        TestDb.Exec("INSERT INTO recpcollectionmast (rcc_slno, rc_no, cu_code, rcn_chk) VALUES ('RC1', '1', 'CU1', 1000)")
        TestDb.Exec("INSERT INTO recpcollectiondetl (rcc_slno, rcn_sl, modules, moduleslno, billno, pt_no, rcn_amount, rcd_entereddate, mh_code) " &
                    "VALUES ('RC1', 1, 'IPC', 'DB1', 'B-1', 'P1', 400, now(), '01')")
        Dim insurance As New InsuranceBLL

        ' An empty first argument with bill serial "DB1" finds the one collection line of 400.
        Assert.Equal(400D, CDec(insurance.PrintCashCollection("", "DB1").Rows.Cast(Of DataRow).Single()("RCN_AMOUNT")))
        ' The line is found through receipt RC1 and bill number B-1, with "99999.99" passed as the
        ' first argument.
        Assert.Equal("DB1", insurance.GetBillDetailsforCancel("99999.99", "RC1", "B-1").Rows.Cast(Of DataRow).Single()("MODULESLNO"))
    End Sub

    <Fact>
    Public Sub BillLineAddedToACollectionGetsItsNumber()
        TestDb.StartPage()
        TestDb.Empty("opbillmast", "opbillrefundmast", "patinsurance", "insurancemaster", "recpcollectionmast", "recpcollectiondetl", "ins_claimstatus")
        TestDb.Exec("INSERT INTO opbillmast (opc_slno, op_no, opd_date, pt_no, cu_code, opc_cacr, opn_credit, mh_code) VALUES ('OP0001', 'OP/1', now(), 'P1', 'CU1', 'R', 1000, '01')")
        TestDb.Exec("INSERT INTO recpcollectionmast (rcc_slno, rc_no, cu_code, rcn_chk, rcn_balamt) VALUES ('RC1', '1', 'CU1', 1000, 1000)")
        ' Line number 1 does not exist yet for RC1, so mode "A" adds it. The amount comes from the
        ' string paidamt "400".
        Dim line As New ReceiptBillDetailsDto With {.RecieptSlno = "RC1", .Modules = "OPC", .ReciepNo = "1", .Rcn_Sl = "1", .BillSLNO = "OP0001", .paidamt = "400",
            .PatientNo = "P1", .PatientName = "JOHN MATHEW", .BillDate = Date.Today, .Editdate = Date.Now, .Remarks = "", .ClaimNo = "", .rejcatCode = "", .rejreason = "", .UserCode = "CU1"}

        Dim result = New InsuranceBLL().UpdateBillFinalDetails(line, "A")

        ' The result reports 1 changed line.
        Assert.Equal(1, CInt(result))
        Dim saved = TestDb.Rows("SELECT moduleslno, rcn_amount, billdate FROM recpcollectiondetl WHERE rcc_slno = 'RC1' AND rcn_sl = 1").Rows(0)
        Assert.Equal(400D, CDec(saved("rcn_amount")))
        ' billdate is stored as the DTO's BillDate, today.
        Assert.Equal(Date.Today, saved("billdate"))
    End Sub

    <Fact>
    Public Sub HospitalPolicyIsCancelledOnceItsBeneficiariesAreRemovedOrCancelled()
        TestDb.StartPage()
        TestDb.Empty("hospinsurancemast", "hospinsurancedetl", "multihospital", "applog")
        Dim beneficiary = Function(slno As String, ptNo As String) New InsuranceHospitalDetailDto With {.HDN_SLNO = slno, .PT_NO = ptNo, .HDC_MEMBERNAME = "MEMBER " & slno,
            .HDC_DEPENDENT = "N", .HDC_GENDER = "F", .HDD_DOB = New Date(1990, 1, 1), .HDC_CANCEL = "N", .MH_CODE = "01"}
        Dim policy As New InsuranceHospitalDto With {.INSSLNO = "INS1", .HIC_POLICYNO = "GRP-78", .HIC_BENEFICIARY = "MEERA NAIR", .HIN_PREMIUM = "1200",
                                                    .HIN_MAXLIMIT = "50000", .US_CODE = "ADMN", .HIC_CANCEL = "N", .MH_CODE = "01"}
        policy.HospInsDetails.Add(beneficiary("1", "P1"))
        policy.HospInsDetails.Add(beneficiary("2", "P2"))
        ' The first save assigns the serial, and the returned DTO replaces the local one so that
        ' the second save edits that policy.
        policy = New InsuranceBLL().InsertHospInsurance(policy)

        ' INS_DELETE "1" removes P1's beneficiary, and HDC_CANCEL "Y" cancels P2's, so no active
        ' beneficiary remains.
        policy.HospInsDetails(0).INS_DELETE = "1"
        policy.HospInsDetails(1).HDC_CANCEL = "Y"
        Assert.NotNull(New InsuranceBLL().InsertHospInsurance(policy))

        ' With no active beneficiary left, the policy header itself is cancelled.
        Assert.Equal("Y", TestDb.Rows("SELECT hic_cancel FROM hospinsurancemast WHERE hic_slno = $1", policy.HIC_SLNO).Rows(0)(0))
        ' The removal is logged in applog against P1, with the word "removed" in the after-text.
        Assert.Equal("P1", TestDb.Rows("SELECT pt_no FROM applog WHERE apc_after LIKE '%removed%'").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub TheaterChargeOfADischargeBillIsMarkedUnderTheTheaterCategory()
        TestDb.StartPage()
        TestDb.Empty("disbillmast", "ipadmiss", "ipparam", "procategory", "patsurgery")
        TestDb.Exec("INSERT INTO disbillmast (dmc_slno, ip_no, pt_no, cu_code, dmc_cacr) VALUES ('DB-TH1', 'IP-TH1', 'P1', 'CU1', 'R')")
        TestDb.Exec("INSERT INTO ipadmiss (ip_no, pt_no, ipc_mhcode) VALUES ('IP-TH1', 'P1', '01')")
        ' For hospital '01', ipparam names OPR as the operation category and THR as the theater
        ' category.
        TestDb.Exec("INSERT INTO ipparam (mh_code, ipc_oper, ipc_ther) VALUES ('01', 'OPR', 'THR')")
        TestDb.Exec("INSERT INTO procategory (pc_code, pcc_desc, pcc_type) VALUES ('OPR', 'OPERATION', 'O'), ('THR', 'THEATER', 'O')")
        ' The surgery carries only a theater charge of 2500 against discharge bill DB-TH1.
        TestDb.Exec("INSERT INTO patsurgery (sr_slno, dmc_slno, ip_no, srd_date, srn_theater) VALUES ('SR-TH1', 'DB-TH1', 'IP-TH1', now(), 2500)")

        Dim marked As DataTable = New InsuranceBLL().GetProcedureMarking("IPC", "DB-TH1", "CU1")

        Dim theater = marked.Rows.Cast(Of DataRow).Single()
        ' The charge is marked under THR, the theater category from ipparam, with item text
        ' "Theater" and credit 2500.
        Assert.Equal({"THR", "Theater"}, {CStr(theater("PC_CODE")), CStr(theater("ITEM"))})
        Assert.Equal(2500D, CDec(theater("CREDIT")))
    End Sub

    <Fact>
    Public Sub BillWithNothingSettledTakesNoStatusFromTheBillBeforeIt()
        TestDb.StartPage()
        TestDb.Empty("recpcollectionmast", "recpcollectiondetl", "recpcollectionprocdetls", "opbillmast", "ins_claimstatus")
        TestDb.Exec("INSERT INTO opbillmast (opc_slno, op_no, pt_no, cu_code, opc_cacr, opn_credit, mh_code) VALUES " &
                    "('OP1', 'OP/1', 'P1', 'CU1', 'R', 1000, '01'), ('OP2', 'OP/2', 'P2', 'CU1', 'R', 500, '01'), ('OP3', 'OP/3', 'P3', 'CU1', 'R', 300, '01')")
        TestDb.Exec("INSERT INTO recpcollectionmast (rcc_slno, rc_no, cu_code, rcn_chk, rcn_balamt) VALUES ('RC1', '1', 'CU1', 1000, 0), ('RC2', '2', 'CU1', 300, 0)")
        ' RC1 settles OP1 in full and RC2 settles OP3 for 300. RC2's second line pays nothing on
        ' OP2 and leaves 500 pending.
        TestDb.Exec("INSERT INTO recpcollectiondetl (rcc_slno, rcn_sl, modules, moduleslno, rcn_amount, rcn_pendamt) VALUES " &
                    "('RC1', 1, 'OPC', 'OP1', 1000, 0), ('RC2', 1, 'OPC', 'OP3', 300, 0), ('RC2', 2, 'OPC', 'OP2', 0, 500)")
        ' The lists run in parallel, one entry per receipt: no refund, marking 'N', user ADMN, no
        ' remarks.
        Dim settlement As New FinalSettlementDto With {.rccslno = New ArrayList From {"RC1", "RC2"}, .RefundAmt = New ArrayList From {"0", "0"},
            .marking = New ArrayList From {"N", "N"}, .Sessionid = New ArrayList From {"ADMN", "ADMN"}, .Remarks = New ArrayList From {"", ""}}

        ' Success is reported as the string "Success".
        Assert.Equal("Success", New InsuranceBLL().SaveFinalStatement(settlement))

        Dim claims = TestDb.Rows("SELECT ins_mainslno || ':' || coalesce(ins_status, '') FROM ins_claimstatus ORDER BY ins_mainslno")
        ' OP1 and OP3 take status 'F'. OP2 still gets a claim row, but its status stays empty and
        ' does not inherit OP3's 'F' from the line before it.
        Assert.Equal({"OP1:F", "OP2:", "OP3:F"}, claims.Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray())
        ' Only the settled bills are marked claimed 'C' in opbillmast. OP2 keeps no claim mark.
        Assert.Equal({"C", "", "C"}, TestDb.Rows("SELECT coalesce(opc_claim, '') FROM opbillmast ORDER BY opc_slno").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray())
    End Sub

End Class
