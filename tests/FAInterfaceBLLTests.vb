' Runs FAInterfaceBLL against the test database. It covers customer, user and category mapping to
' ledger accounts, the Tally export reads for IP and OP cash, credit, deposit and refund postings,
' the posting-date procedures, account head creation and voucher numbering. The export facts seed
' payments split across cash, card and cheque, bills with several detail lines, and banks that
' share a name. They then assert each account's debit and credit, so every payment and every total
' is posted once. One fact holds a second connection with an uncommitted insert while a save runs,
' to check that the next account code comes after the other user's.
Imports System.Collections.Generic
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' FAInterfaceBLL: mapping the hospital's credit customers to finance ledger accounts before the
''' Tally posting. SaveCustomerMapping updates the customer's CUSTOMERMARK row for the hospital or
''' adds it; GetCustomerMapping lists the mapped customers with their account, or (pending only)
''' the hospital's customers still without one. CreateVoucher posts a journal in the accounts'
''' financial year of its date and refuses one dated outside them; each voucher takes the next
''' serial of its kind (ACC_VHR_SLNO) and the next number of its book and type (ACC_SETUP).
''' GetProcedureFAPosting and GetProcedureTallyIntegration move a module's posted date.
''' SaveParameterSettings adds the hospital's accounting settings (FAPARAM) or updates them;
''' GetParameterSettings reads them back.
''' </summary>
Public Class FAInterfaceBLLTests

    ''' <summary>
    ''' C1 already has a mark row for hospital 01 pointing at 4199. Saving C1 to 4101 updates that
    ''' row, leaving one row, and a row is added for C2. Saving C2 again with an empty code sets its
    ''' account null, which returns it to the pending list. C3 belongs to hospital 02 and never
    ''' appears for 01.
    ''' </summary>
    <Fact>
    Public Sub CustomersAreMappedToAccountsAndLeaveThePendingList()
        TestDb.StartPage()
        TestDb.Empty("customer", "customer_multi", "customermark", "acc_accounts")
        TestDb.Exec("INSERT INTO customer (cu_code, cuc_name) VALUES ('C1', 'AXA GULF'), ('C2', 'DAMAN'), ('C3', 'NEXTCARE')")
        TestDb.Exec("INSERT INTO customer_multi (cu_code, mh_code) VALUES ('C1', '01'), ('C2', '01'), ('C3', '02')")
        TestDb.Exec("INSERT INTO acc_accounts (nacc_code, cacc_desc) VALUES (4101, 'AXA RECEIVABLE'), (4102, 'DAMAN RECEIVABLE'), (4199, 'SUNDRY DEBTORS')")
        TestDb.Exec("INSERT INTO customermark (cu_code, mh_code, nacc_code) VALUES ('C1', '01', 4199)")

        Dim saved = New FAInterfaceBLL().SaveCustomerMapping(New List(Of FAAccountMapDto) From {
            New FAAccountMapDto With {.MainCode = "C1", .HospitalCode = "01", .AccountCode1 = "4101"},
            New FAAccountMapDto With {.MainCode = "C2", .HospitalCode = "01", .AccountCode1 = "4102"}})
        Dim mapped As DataTable = New FAInterfaceBLL().GetCustomerMapping("01", False)
        ' This count is taken before C2 is cleared, when no null account exists yet.
        Dim pendingBefore As Long = TestDb.Rows("SELECT count(*) FROM customermark WHERE nacc_code IS NULL").Rows(0)(0)
        Call New FAInterfaceBLL().SaveCustomerMapping(New List(Of FAAccountMapDto) From {New FAAccountMapDto With {.MainCode = "C2", .HospitalCode = "01", .AccountCode1 = ""}})
        Dim pending As DataTable = New FAInterfaceBLL().GetCustomerMapping("01", True)

        Assert.True(saved)
        ' Mapped customers come back in name order with their account description and code.
        Assert.Equal({"AXA GULF", "DAMAN"}, mapped.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("CUC_NAME"))).ToArray())
        Assert.Equal("AXA RECEIVABLE", mapped.Rows(0)("CACC_DESC"))
        Assert.Equal(4102D, mapped.Rows(1)("NACC_CODE"))
        Assert.Equal(1L, TestDb.Rows("SELECT count(*) FROM customermark WHERE cu_code = 'C1'").Rows(0)(0))
        Assert.Equal(0L, pendingBefore)
        Assert.Equal({"C2"}, pending.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("CU_CODE"))).ToArray())
    End Sub

    ''' <summary>
    ''' A bill of 1000 is paid with 300 and 300 in cash and 400 by card. Revenue must be credited
    ''' 1000 once, not once per receipt, and the debits sum to the same 1000.
    ''' </summary>
    <Fact>
    Public Sub IPCashBillPaidByTwoCashReceiptsAndACardIsCreditedOnceBillToBill()
        TestDb.StartPage()
        TestDb.Empty("disbillmast", "ipreceipt", "patient", "tallygensettings", "acc_accounts", "misincexpmast", "misincexpgroup", "misincexpdtl", "procategory", "progroup", "prodescription",
                     "patservice", "patvisit", "ipparam", "disrmrentdetl", "disroomdetl", "patsurgery", "patsurother", "patsurdetl", "canbillmast", "billdetl", "billmast", "swipemachines", "bankmast", "refundbillmast")
        TestDb.Exec("INSERT INTO acc_accounts (nacc_code, cacc_desc) VALUES (3001, 'INPATIENT REVENUE')")
        TestDb.Exec("INSERT INTO misincexpmast (dm_grcode, nacc_code) VALUES ('M1', 3001)")
        TestDb.Exec("INSERT INTO misincexpgroup (dg_grcode, dg_type, dm_grcode) VALUES ('G1', 'I', 'M1')")
        TestDb.Exec("INSERT INTO misincexpdtl (dg_grcode, dg_type, pc_code) VALUES ('G1', 'I', 'PC1')")
        TestDb.Exec("INSERT INTO procategory (pc_code, pcc_desc) VALUES ('PC1', 'ROOM SERVICES')")
        TestDb.Exec("INSERT INTO progroup (pg_code, pc_code) VALUES ('PG1', 'PC1')")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pg_code) VALUES ('PD1', 'PG1')")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname) VALUES ('P1', 'JOHN MATHEW')")
        ' dmn_advance is 0, so no advance enters the debits.
        TestDb.Exec("INSERT INTO disbillmast (dmc_slno, dmc_dispbillno, pt_no, dmc_cacr, dmd_date, mh_code, dmn_advance) VALUES ('D1', 'IP/61', 'P1', 'C', '2024-03-05 18:00', '01', 0)")
        TestDb.Exec("INSERT INTO patservice (dmc_slno, pd_code, svn_qty, svn_rate) VALUES ('D1', 'PD1', 1, 1000)")
        TestDb.Exec("INSERT INTO ipreceipt (irc_slno, dmc_slno, pt_no, ird_date, ipc_mhcode, irn_amount, irn_card) VALUES " &
                    "('R1', 'D1', 'P1', '2024-03-05 10:00', '01', 300, NULL), ('R2', 'D1', 'P1', '2024-03-05 17:00', '01', 300, NULL), ('R3', 'D1', 'P1', '2024-03-05 18:00', '01', NULL, 400)")

        Dim rows As DataTable = New FAInterfaceBLL().GetIPCashBillToBill(New Date(2024, 3, 5), New Date(2024, 3, 5), "", "01")

        Assert.Equal(1000D, rows.Rows.Cast(Of DataRow).Where(Function(r) "INPATIENT REVENUE".Equals(r("ACCOUNTNAME"))).Sum(Function(r) CDec(r("CREDIT"))))
        Assert.Equal(1000D, rows.Rows.Cast(Of DataRow).Sum(Function(r) CDec(r("DEBIT"))))
    End Sub

    ''' <summary>
    ''' Caution deposit A1 posts cash 300 and card 700 (under the swipe machine's map code) as
    ''' debits, against advance credits of 300 and 700. Its cheque refund of 200 debits the advance
    ''' and credits the bank once, to account 3005 only, though two banks share the refund's name.
    ''' Advance A2 gives cash 500 against advance 500, and its 100 refund is posted the same way.
    ''' </summary>
    <Fact>
    Public Sub DepositsAreCreditedPerModeAndChequeRefundsOnce()
        TestDb.StartPage()
        TestDb.Empty("opadvance", "refundopadvance", "patient", "swipemachines", "bankmast", "acc_accounts", "tallygensettings")
        TestDb.Exec("INSERT INTO acc_accounts (nacc_code, cacc_desc, mh_code) VALUES (3005, 'NBD CURRENT', '01'), (3006, 'NBD SAVINGS', '01')")
        TestDb.Exec("INSERT INTO swipemachines (sw_code, bkc_code, swc_mapcode, mh_code) VALUES ('SW1', 'CBK', 'VISA', '01')")
        ' Two banks share the description NBD, the name a cheque refund is given.
        TestDb.Exec("INSERT INTO bankmast (bkc_code, bkc_desc, bkn_nacccode) VALUES ('CBK', 'CARD BANK', NULL), ('NB1', 'NBD', 3005), ('NB2', 'NBD', 3006)")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname) VALUES ('P1', 'JOHN MATHEW')")
        ' A caution deposit paid 300 in cash and 700 by card, and an advance of 500 in cash; each is refunded part by cheque.
        TestDb.Exec("INSERT INTO opadvance (ar_slno, opc_dispbillno, pt_no, ard_date, opc_cadeposit, arn_cash, arn_card, arn_cheque, arn_amount, sw_code, mh_code) VALUES " &
                    "('A1', 'CD/1', 'P1', '2024-03-05 10:00', 'Y', 300, 700, 0, 1000, 'SW1', '01'), ('A2', 'AD/1', 'P1', '2024-03-05 11:00', 'N', 500, 0, 0, 500, NULL, '01')")
        TestDb.Exec("INSERT INTO refundopadvance (rfc_slno, ar_slno, rfc_opdispbillno, rfd_date, rfc_cacr, rfn_amt, rfc_bank, rfc_chequno, mh_code) VALUES " &
                    "('F1', 'A1', 'RF/1', '2024-03-05 15:00', 'Q', 200, 'NBD', '000123', '01'), ('F2', 'A2', 'RF/2', '2024-03-05 16:00', 'Q', 100, 'NBD', '000124', '01')")
        ' lines renders each row as account, debit and credit, then sorts them, so row order does
        ' not matter.
        Dim lines = Function(rows As DataTable) rows.Rows.Cast(Of DataRow).Select(Function(r) r("ACCOUNTNAME") & " " & CDec(r("DEBIT")).ToString("0") & "/" & CDec(r("CREDIT")).ToString("0")).OrderBy(Function(s) s).ToArray()

        Dim caution = lines(New FAInterfaceBLL().GetCautionDepositConsolidated(New Date(2024, 3, 5), New Date(2024, 3, 5), "", "01"))
        Dim advance = lines(New FAInterfaceBLL().GetAdvanceReceipts(New Date(2024, 3, 5), New Date(2024, 3, 5), "", "01"))

        Assert.Equal({"ADV 0/300", "ADV 0/700", "ADV 200/0", "CASH 300/0", "NBD CURRENT 0/200", "VISA 700/0"}, caution)
        Assert.Equal({"ADV 0/500", "ADV 100/0", "CASH 500/0", "NBD CURRENT 0/100"}, advance)
    End Sub

    ''' <summary>
    ''' D1 has revenue 1000, an advance of 150 and cash receipts of 100 and 200. D2 is paid wholly
    ''' by two cards, D3 by 300 cash and 200 card, and D4 only by a cancelled cheque. The day lines
    ''' expected are cash 100 + 200 + 300 = 600, revenue 1000 + 500 = 1500 for D1 and D3, the 150
    ''' advance, and one card line per card receipt. D2's 400 revenue is posted under its own id,
    ''' and D4 gives no line.
    ''' </summary>
    <Fact>
    Public Sub IPCashDayPostsTheAdvanceToItsLedgerAndEachBillsIncomeOnce()
        TestDb.StartPage()
        TestDb.Empty("disbillmast", "ipreceipt", "tallygensettings", "acc_accounts", "misincexpmast", "misincexpgroup", "misincexpdtl", "procategory", "progroup", "prodescription",
                     "patservice", "patvisit", "ipparam", "disrmrentdetl", "disroomdetl", "patsurgery", "patsurother", "patsurdetl", "canbillmast", "billdetl", "billmast", "swipemachines", "bankmast")
        TestDb.Exec("INSERT INTO acc_accounts (nacc_code, cacc_desc) VALUES (3001, 'INPATIENT REVENUE'), (3002, 'IP ADVANCE'), (3003, 'CASH IN HAND')")
        TestDb.Exec("INSERT INTO tallygensettings (tsc_paramid, tsn_accountcode) VALUES ('TALLY_ADVANCE', 3002), ('TALLY_CASH', 3003)")
        TestDb.Exec("INSERT INTO misincexpmast (dm_grcode, nacc_code) VALUES ('M1', 3001)")
        TestDb.Exec("INSERT INTO misincexpgroup (dg_grcode, dg_type, dm_grcode) VALUES ('G1', 'I', 'M1')")
        TestDb.Exec("INSERT INTO misincexpdtl (dg_grcode, dg_type, pc_code) VALUES ('G1', 'I', 'PC1')")
        TestDb.Exec("INSERT INTO procategory (pc_code, pcc_desc) VALUES ('PC1', 'ROOM SERVICES')")
        TestDb.Exec("INSERT INTO progroup (pg_code, pc_code) VALUES ('PG1', 'PC1')")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pg_code) VALUES ('PD1', 'PG1')")
        TestDb.Exec("INSERT INTO disbillmast (dmc_slno, dmc_dispbillno, pt_no, dmc_cacr, dmd_date, mh_code, dmn_advance) VALUES " &
                    "('D1', 'IP/61', 'P1', 'C', '2024-03-05 18:00', '01', 150), ('D2', 'IP/62', 'P2', 'C', '2024-03-05 19:00', '01', 0), " &
                    "('D3', 'IP/63', 'P3', 'C', '2024-03-05 20:00', '01', 0), ('D4', 'IP/64', 'P4', 'C', '2024-03-05 21:00', '01', 0)")
        TestDb.Exec("INSERT INTO patservice (dmc_slno, pd_code, svn_qty, svn_rate) VALUES ('D1', 'PD1', 1, 1000), ('D2', 'PD1', 1, 400), ('D3', 'PD1', 1, 500), ('D4', 'PD1', 1, 500)")
        ' D3 is paid 300 in cash and 200 by card; D4's only receipt, a cheque, is cancelled.
        TestDb.Exec("INSERT INTO ipreceipt (irc_slno, dmc_slno, pt_no, ird_date, ipc_mhcode, irn_amount, irn_card, irn_cheque, irc_cancel) VALUES " &
                    "('R1', 'D1', 'P1', '2024-03-05 10:00', '01', 100, NULL, NULL, NULL), ('R2', 'D1', 'P1', '2024-03-05 17:00', '01', 200, NULL, NULL, NULL), " &
                    "('R3', 'D2', 'P2', '2024-03-05 11:00', '01', NULL, 150, NULL, NULL), ('R4', 'D2', 'P2', '2024-03-05 18:30', '01', NULL, 250, NULL, NULL), " &
                    "('R5', 'D3', 'P3', '2024-03-05 12:00', '01', 300, NULL, NULL, NULL), ('R6', 'D3', 'P3', '2024-03-05 12:00', '01', NULL, 200, NULL, NULL), " &
                    "('R7', 'D4', 'P4', '2024-03-05 13:00', '01', NULL, NULL, 500, 'Y')")

        Dim rows As DataTable = New FAInterfaceBLL().GetIPCashConsolidated(New Date(2024, 3, 5), New Date(2024, 3, 5), "", "01")

        ' UNIQUEID is a bill or receipt id for separately posted lines and a ddMMyyyy day key for
        ' the consolidated ones; only rows typed BILLING are compared.
        Assert.Equal({"CAR R3 150/0", "CAR R4 250/0", "CAR R6 200/0", "CASH IN HAND 05032024 600/0", "INPATIENT REVENUE 05032024 0/1500", "INPATIENT REVENUE D2 0/400", "IP ADVANCE 05032024 150/0"},
                     rows.Rows.Cast(Of DataRow).Where(Function(r) CStr(r("TYP")) = "BILLING").Select(Function(r) r("ACCOUNTNAME") & " " & r("UNIQUEID") & " " & CDec(r("DEBIT")).ToString("0") & "/" & CDec(r("CREDIT")).ToString("0")).OrderBy(Function(s) s).ToArray())
    End Sub

    ''' <summary>
    ''' RF1 refunds 100 (lines of 60 and 40) as 30 cash and 70 card, and RF2 refunds 50 (lines of 25
    ''' and 25) by cheque. Revenue is debited by each refund's total, 100 on the day line and 50
    ''' under RF2, not per line. The cheque credit goes once, to 3005, the account of the bank whose
    ''' code equals the given name.
    ''' </summary>
    <Fact>
    Public Sub IPRefundsAreDebitedAndCreditedOnceEach()
        TestDb.StartPage()
        TestDb.Empty("refundbillmast", "refundbilldetl", "billmast", "swipemachines", "bankmast", "tallygensettings", "acc_accounts", "procategory", "progroup", "prodescription")
        TestDb.Exec("INSERT INTO acc_accounts (nacc_code, cacc_desc) VALUES (3001, 'INPATIENT REVENUE'), (3003, 'CASH IN HAND'), (3004, 'CARD BANK'), (3005, 'NBD BANK'), (3006, 'NBD BRANCH')")
        TestDb.Exec("INSERT INTO tallygensettings (tsc_paramid, tsn_accountcode) VALUES ('TALLY_CASH', 3003)")
        TestDb.Exec("INSERT INTO procategory (pc_code, nacc_code) VALUES ('PC1', 3001)")
        TestDb.Exec("INSERT INTO progroup (pg_code, pc_code) VALUES ('PG1', 'PC1')")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pg_code) VALUES ('PD1', 'PG1')")
        ' The card refund reaches its bank through the bill's swipe machine SW1 and that machine's
        ' bank CBK.
        TestDb.Exec("INSERT INTO billmast (bmc_slno, sw_code) VALUES ('B1', 'SW1')")
        TestDb.Exec("INSERT INTO swipemachines (sw_code, bkc_code) VALUES ('SW1', 'CBK')")
        ' The cheque refund's bank name NBD is the code of one bank and the description of two.
        TestDb.Exec("INSERT INTO bankmast (bkc_code, bkc_desc, bkn_nacccode) VALUES ('CBK', 'CARD BANK', 3004), ('NBD', 'NBD', 3005), ('NB2', 'NBD', 3006)")
        ' RF1 is paid back 30 in cash and 70 by card, RF2 50 by cheque; each has two refunded lines.
        TestDb.Exec("INSERT INTO refundbillmast (rfc_slno, rfc_dispbillno, bmc_slno, rfc_cacr, rfd_date, mh_code, rfn_netamt, rfn_cash, rfn_card, rfn_cheque, rfc_bankname, rfc_chqno) VALUES " &
                    "('RF1', 'RF/1', 'B1', 'C', '2024-03-05 12:00', '01', 100, 30, 70, 0, NULL, NULL), ('RF2', 'RF/2', 'B1', 'C', '2024-03-05 13:00', '01', 50, 0, 0, 50, 'NBD', '000123')")
        TestDb.Exec("INSERT INTO refundbilldetl (rfc_slno, pd_code, rfn_netamt) VALUES ('RF1', 'PD1', 60), ('RF1', 'PD1', 40), ('RF2', 'PD1', 25), ('RF2', 'PD1', 25)")

        Dim rows As DataTable = New FAInterfaceBLL().GetIPCashConsolidated(New Date(2024, 3, 5), New Date(2024, 3, 5), "", "01")

        Assert.Equal({"CARD BANK RF1 0/70", "CASH IN HAND 05032024 0/30", "INPATIENT REVENUE 05032024 100/0", "INPATIENT REVENUE RF2 50/0", "NBD BANK RF2 0/50"},
                     rows.Rows.Cast(Of DataRow).Where(Function(r) CStr(r("TYP")) = "REF").Select(Function(r) r("ACCOUNTNAME") & " " & r("UNIQUEID") & " " & CDec(r("DEBIT")).ToString("0") & "/" & CDec(r("CREDIT")).ToString("0")).OrderBy(Function(s) s).ToArray())
    End Sub

    ''' <summary>
    ''' Only D1 is both a credit bill (cacr R) and dated inside the range; D2 is later and D3 has
    ''' cacr C. Its four lines balance: receivable 800 (dmn_finalcredit) + cash 100 + advance 150 =
    ''' 1050 debit, against revenue 1000 + tax 50 = 1050 credit.
    ''' </summary>
    <Fact>
    Public Sub IPCreditBillsArePostedBillToBill()
        TestDb.StartPage()
        TestDb.Empty("disbillmast", "patient", "customer", "customermark", "acc_accounts", "tallygensettings", "ipreceipt")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname) VALUES ('P1', 'JOHN MATHEW')")
        TestDb.Exec("INSERT INTO customer (cu_code, cuc_name) VALUES ('C1', 'AXA GULF')")
        TestDb.Exec("INSERT INTO acc_accounts (nacc_code, cacc_desc) VALUES (4101, 'AXA RECEIVABLE'), (3001, 'INPATIENT REVENUE')")
        TestDb.Exec("INSERT INTO customermark (cu_code, mh_code, nacc_code) VALUES ('C1', '01', 4101)")
        TestDb.Exec("INSERT INTO tallygensettings (tsc_paramid, tsn_accountcode) VALUES ('TALLY_IPBILLING', 3001)")
        TestDb.Exec("INSERT INTO disbillmast (dmc_slno, dmc_dispbillno, pt_no, cu_code, dmc_cacr, dmd_date, mh_code, dmn_finalcredit, dmn_advance, dmn_netamt, dmn_salestaxch) VALUES " &
                    "('D1', 'IP/51', 'P1', 'C1', 'R', '2024-03-05 18:00', '01', 800, 150, 1000, 50), ('D2', 'IP/52', 'P1', 'C1', 'R', '2024-03-09', '01', 100, 0, 100, 0), " &
                    "('D3', 'IP/53', 'P1', 'C1', 'C', '2024-03-05', '01', 0, 0, 300, 0)")
        ' The receipt of 40 is cancelled, so only 100 is debited to cash.
        TestDb.Exec("INSERT INTO ipreceipt (dmc_slno, irn_amount, irc_cancel) VALUES ('D1', 100, 'N'), ('D1', 40, 'Y')")

        Dim rows As DataTable = New FAInterfaceBLL().GetIPCreditBilltoBill(New Date(2024, 3, 1), New Date(2024, 3, 5), "", "01")

        Dim byAccount = rows.Rows.Cast(Of DataRow).ToDictionary(Function(r) CStr(r("ACCOUNTNAME")))
        Assert.Equal({"D1"}, rows.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("UNIQUEID"))).Distinct().ToArray())
        Assert.Equal(4, rows.Rows.Count)
        Assert.Equal(800D, CDec(byAccount("AXA RECEIVABLE")("DEBIT")))
        Assert.Equal("AXA GULF", byAccount("AXA RECEIVABLE")("CUSTOMERNAME"))
        Assert.Equal(100D, CDec(byAccount("CASH")("DEBIT")))
        Assert.Equal(150D, CDec(byAccount("ADVANCE")("DEBIT")))
        Assert.Equal(1050D, CDec(byAccount("INPATIENT REVENUE")("CREDIT")))
        Assert.Equal("IP/51", byAccount("CASH")("REFNO"))
        Assert.Equal("JOHN MATHEW", byAccount("CASH")("PATIENTNAME"))
        ' BILDATE is expected as the bill's day without its time.
        Assert.Equal(New Date(2024, 3, 5), CDate(byAccount("CASH")("BILDATE")))
    End Sub

    ''' <summary>
    ''' Posting OPP for hospital 01 moves only 01's row forward, and the Tally procedure adds a row
    ''' for module LBP. A second posting dated before the stored date is refused with a message
    ''' naming the date already posted. Dates go in and come out as dd/MM/yyyy text.
    ''' </summary>
    <Fact>
    Public Sub PostingMovesTheModulesPostedDateAndAnEarlierDateIsRefused()
        TestDb.StartPage()
        TestDb.Empty("post", "accinterfacemast")
        TestDb.Exec("INSERT INTO post (poc_flag, mh_code, pod_date) VALUES ('OPP', '01', '2024-04-30'), ('OPP', '02', '2024-04-30')")
        Dim bll As New FAInterfaceBLL()

        ' Both procedures report success as the string True.
        Assert.Equal("True", bll.GetProcedureFAPosting("OPP", "01", "02/05/2024", "ADMN", "N"))
        Assert.Equal("True", bll.GetProcedureTallyIntegration("LBP", "01", "03/05/2024", "ADMN", "GENERAL HOSPITAL"))
        Assert.Contains("Posting already done up to 02/05/2024", bll.GetProcedureFAPosting("OPP", "01", "01/05/2024", "ADMN", "N"))

        Assert.Equal({"LBP 01 2024-05-03", "OPP 01 2024-05-02", "OPP 02 2024-04-30"}, TestDb.Rows("SELECT poc_flag || ' ' || mh_code || ' ' || to_char(pod_date, 'YYYY-MM-DD') FROM post ORDER BY 1").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray())
        Assert.Equal("02/05/2024", bll.GetTallyInterfacedate("01", "OPP"))
        Assert.Equal("03/05/2024", bll.GetTallyInterfacedate("01", "LBP"))
    End Sub

    ''' <summary>
    ''' Each save runs while another connection holds an uncommitted insert of the next code. The
    ''' expected codes 59, 61 and 63 show each save taking the code after the other user's rather
    ''' than the same one.
    ''' </summary>
    <Fact>
    Public Sub HeadsSavedWhileAnotherHeadIsBeingAddedTakeTheNextCodes()
        TestDb.StartPage()
        TestDb.Empty("acc_accounts")
        TestDb.Exec("INSERT INTO acc_accounts (nacc_code, cacc_desc, nacc_active, mh_code) VALUES (57, 'CASH IN HAND', 1, '01')")
        ' Another user adds a head under the next code and commits a moment later.
        Dim whileAnotherAdds = Function(code As Integer, save As Func(Of Boolean)) As Boolean
                                   ' The second connection comes from the ConnString setting, so
                                   ' its transaction is apart from the BLL's.
                                   Using other As New Npgsql.NpgsqlConnection(System.Configuration.ConfigurationManager.AppSettings("ConnString"))
                                       other.Open()
                                       Dim adding = other.BeginTransaction()
                                       Call New Npgsql.NpgsqlCommand("INSERT INTO acc_accounts (nacc_code, cacc_desc, nacc_active, mh_code) VALUES (" & code & ", 'OTHER', 1, '01')", other, adding).ExecuteNonQuery()
                                       ' The commit runs on a background task after 1.5 seconds,
                                       ' so it lands while save() is running.
                                       Dim commitLater = System.Threading.Tasks.Task.Run(Sub()
                                                                                             System.Threading.Thread.Sleep(1500)
                                                                                             adding.Commit()
                                                                                         End Sub)
                                       Dim saved = save()
                                       ' Waiting before leaving the Using block lets the commit
                                       ' finish before the connection is disposed.
                                       commitLater.Wait()
                                       Return saved
                                   End Using
                               End Function

        ' The three saving methods face the same race, with the other user's insert at codes 58,
        ' 60 and 62.
        Assert.True(whileAnotherAdds(58, Function() New FAInterfaceBLL().SaveAccountHeads(New List(Of FAAccountHeadDto) From {New FAAccountHeadDto With {.AccountName = "LAB REVENUE", .mhcode = "01"}})))
        Assert.True(whileAnotherAdds(60, Function() New FAInterfaceBLL().SaveTallyAccountHeads(New FAAccountHeadDto With {.AccountName = "X-RAY REVENUE", .mhcode = "01"})))
        Assert.True(whileAnotherAdds(62, Function() New FAInterfaceBLL().SaveAccountInfo(New FAAccountMapDto With {.AccountCode1 = "", .AccountName = "PHARMACY REVENUE"})))

        Assert.Equal({"57 CASH IN HAND", "58 OTHER", "59 LAB REVENUE", "60 OTHER", "61 X-RAY REVENUE", "62 OTHER", "63 PHARMACY REVENUE"},
                     TestDb.Rows("SELECT nacc_code || ' ' || cacc_desc FROM acc_accounts ORDER BY nacc_code, cacc_desc").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray())
    End Sub

    ''' <summary>
    ''' Two financial years exist. A journal dated in the second is stored with nfin_slno 2 and one
    ''' detail row per ledger, and one dated after both years is refused.
    ''' </summary>
    <Fact>
    Public Sub JournalIsPostedInTheFinancialYearOfItsDate()
        TestDb.StartPage()
        TestDb.Empty("acc_finyear", "acc_books", "acc_accounts", "acc_vhr_slno", "acc_setup", "acc_journal", "acc_journal_dtl")
        TestDb.Exec("INSERT INTO acc_finyear (nfin_slno, dfin_from, dfin_to) VALUES (1, '2023-04-01', '2024-03-31'), (2, '2024-04-01', '2025-03-31')")
        TestDb.Exec("INSERT INTO acc_books (nbook_code, nbr_code, cbook_type) VALUES ('5', '1', 'J')")
        TestDb.Exec("INSERT INTO acc_accounts (nacc_code, nbr_code) VALUES (4101, '1'), (4199, '1')")
        ' The two ledgers of 500 and −500 balance, and BookCode 5 is the journal book seeded
        ' above.
        Dim journal = Function(day As String) New Voucher With {.VoucherType = "Journal", .VoucherDate = day, .BookCode = 5, .BranchCode = 1, .ReferenceNo = "R1",
            .ModuleCode = "BIL", .StCode = "S1", .HoCode = "01", .Ledgers = New List(Of VoucherItem) From {
                New VoucherItem With {.AccountCode = 4101, .Amount = 500}, New VoucherItem With {.AccountCode = 4199, .Amount = -500}}}

        Call New FAInterfaceBLL().CreateVoucher(New List(Of Voucher) From {journal("2024-05-10")})

        Assert.Equal("2", TestDb.Rows("SELECT nfin_slno FROM acc_journal").Rows(0)(0))
        Assert.Equal(2L, TestDb.Rows("SELECT count(*) FROM acc_journal_dtl").Rows(0)(0))
        ' The inner exception carries the reason, and its message names the date, the voucher's
        ' position in the list and its reference.
        Dim refused = Assert.Throws(Of Exception)(Function() New FAInterfaceBLL().CreateVoucher(New List(Of Voucher) From {journal("2026-01-01")}))
        Assert.Equal("Financial year not found for the voucher date 2026-01-01. Voucher [1] Ref [R1]", refused.InnerException.Message)
    End Sub

    ''' <summary>
    ''' With only code 57 present, SaveAccountInfo with a blank code adds the head as 58, listed
    ''' ACTIVE after the existing head. A lower-case search for revenue finds it.
    ''' </summary>
    <Fact>
    Public Sub NewAccountHeadIsListedActiveForTheHospitalAndFoundInAnyCase()
        TestDb.StartPage()
        TestDb.Empty("acc_accounts")
        TestDb.Exec("INSERT INTO acc_accounts (nacc_code, cacc_desc, nacc_active, mh_code) VALUES (57, 'CASH IN HAND', 1, '01')")

        Dim saved = New FAInterfaceBLL().SaveAccountInfo(New FAAccountMapDto With {.AccountCode1 = "", .AccountName = "Pharmacy Revenue"})
        Dim listed As DataTable = New FAInterfaceBLL().GetAccountsDetials()
        Dim found As DataTable = New FAInterfaceBLL().GetAccountsDetials("revenue")

        Assert.True(saved)
        Assert.Equal({"CASH IN HAND", "Pharmacy Revenue"}, listed.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("cacc_desc"))).ToArray())
        ' The name keeps the mixed case it was saved with.
        Assert.Equal({58D, "ACTIVE"}, {listed.Rows(1)("nacc_code"), listed.Rows(1)("status")})
        Assert.Equal({58D}, found.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("nacc_code"))).ToArray())
    End Sub

    ''' <summary>
    ''' Serials come from ACC_VHR_SLNO per kind (journal 700, cash/bank 450), and numbers from
    ''' ACC_SETUP per book and type (book 5 J 40, book 7 R 10). Two journals take 701/41 and 702/42,
    ''' and the receipt voucher takes 451/11 with type R in ACC_CB_BOOK. A later call continues at
    ''' 703/43, so the counters carry over between calls.
    ''' </summary>
    <Fact>
    Public Sub VouchersTakeTheNextSerialsAndNumbers()
        TestDb.StartPage()
        TestDb.Empty("acc_finyear", "acc_books", "acc_accounts", "acc_vhr_slno", "acc_setup", "acc_journal", "acc_journal_dtl", "acc_cb_book", "acc_cb_dtl")
        TestDb.Exec("INSERT INTO acc_finyear (nfin_slno, dfin_from, dfin_to) VALUES (2, '2024-04-01', '2025-03-31')")
        TestDb.Exec("INSERT INTO acc_books (nbook_code, nbr_code, cbook_type, nacc_code) VALUES ('5', '1', 'J', NULL), ('7', '1', 'C', 1001)")
        TestDb.Exec("INSERT INTO acc_accounts (nacc_code, nbr_code) VALUES (4101, '1'), (4199, '1'), (1001, '1')")
        TestDb.Exec("INSERT INTO acc_vhr_slno (nslno_last_jrn, nslno_last_cb) VALUES (700, 450)")
        TestDb.Exec("INSERT INTO acc_setup (nbook_code, nfin_slno, cset_vhr_type, nset_lst_vhrno) VALUES ('5', '2', 'J', 40), ('7', '2', 'R', 10)")
        Dim voucher = Function(type As String, book As Long) New Voucher With {.VoucherType = type, .VoucherDate = "2024-05-10", .BookCode = book, .BranchCode = 1, .ReferenceNo = "R1",
            .ModuleCode = "BIL", .StCode = "S1", .HoCode = "01", .Ledgers = New List(Of VoucherItem) From {
                New VoucherItem With {.AccountCode = 4101, .Amount = 500}, New VoucherItem With {.AccountCode = 4199, .Amount = -500}}}

        Dim posted = New FAInterfaceBLL().CreateVoucher(New List(Of Voucher) From {voucher("Journal", 5), voucher("Journal", 5), voucher("ReceiptVoucher", 7)})
        Dim later = New FAInterfaceBLL().CreateVoucher(New List(Of Voucher) From {voucher("Journal", 5)})

        ' The posted and later vouchers are compared as serial/number pairs in call order.
        Assert.Equal({"701/41", "702/42", "451/11", "703/43"}, posted.Concat(later).Select(Function(v) v.VoucherSerial & "/" & v.VoucherNumber).ToArray())
        Assert.Equal({"701/41", "702/42", "703/43"}, TestDb.Rows("SELECT njrn_slno || '/' || njrn_number FROM acc_journal ORDER BY 1").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray())
        Assert.Equal({"451/11/R"}, TestDb.Rows("SELECT nvhr_slno || '/' || nvhr_number || '/' || cvhr_v_type FROM acc_cb_book").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray())
    End Sub

    ''' <summary>
    ''' A pharmacy bill and a receipt, each 100 on category PC1, credit pharmacy sales 200 in all,
    ''' and two OP bills with 100 of surgery each credit surgery fees 200. The split cash, card and
    ''' cheque payments must not repeat these credits, and the debits total the 400 collected.
    ''' </summary>
    <Fact>
    Public Sub BillsPaidPartlyInCashAreCreditedOnceInTheTallyExport()
        TestDb.StartPage()
        TestDb.Empty("billmast", "billdetl", "receiptmast", "receiptdetl", "opbillmast", "patsurgery", "patsurdetl", "patsurother", "opparam", "prodescription", "progroup", "procategory",
                     "acc_accounts", "tallygensettings", "swipemachines", "bankmast", "refundbillmast", "refundbilldetl", "refundreceiptmast", "refundreceiptdetl")
        TestDb.Exec("INSERT INTO acc_accounts (nacc_code, cacc_desc) VALUES (3001, 'PHARMACY SALES'), (3002, 'SURGERY FEES')")
        TestDb.Exec("INSERT INTO procategory (pc_code, nacc_code) VALUES ('PC1', 3001), ('PC2', 3002)")
        TestDb.Exec("INSERT INTO progroup (pg_code, pc_code) VALUES ('PG1', 'PC1')")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pg_code) VALUES ('PD1', 'PG1')")
        TestDb.Exec("INSERT INTO swipemachines (sw_code, bkc_code, swc_mapcode) VALUES ('SW1', 'BK1', 'VISA')")
        TestDb.Exec("INSERT INTO bankmast (bkc_code, bkc_desc) VALUES ('BK1', 'NATIONAL BANK')")
        ' A pharmacy bill and a receipt paid 60 in cash and 40 by card; OP bills paid 70 in cash and 30 by card or by cheque.
        TestDb.Exec("INSERT INTO billmast (bmc_slno, bmc_dispbillno, bmd_date, bmc_cacr, bmn_cash, bmn_card, sw_code, mh_code) VALUES ('B1', 'PH/1', '2024-03-05 10:00', 'C', 60, 40, 'SW1', '01')")
        TestDb.Exec("INSERT INTO billdetl (bmc_slno, pd_code, bmn_netamt) VALUES ('B1', 'PD1', 100)")
        TestDb.Exec("INSERT INTO receiptmast (rpc_slno, rpc_dispbillno, rpd_date, rpc_cacr, rpn_cash, rpn_card, sw_code, mh_code) VALUES ('R1', 'RC/1', '2024-03-05 11:00', 'C', 60, 40, 'SW1', '01')")
        TestDb.Exec("INSERT INTO receiptdetl (rpc_slno, pd_code, rpn_netamt) VALUES ('R1', 'PD1', 100)")
        ' O1's card share reaches its bank through SW1, and O2's cheque share through
        ' opc_hosbkccode BK1.
        TestDb.Exec("INSERT INTO opbillmast (opc_slno, opc_dispbillno, opd_date, opc_cacr, opn_cash, opn_card, opn_cheque, sw_code, opc_hosbkccode, mh_code) VALUES " &
                    "('O1', 'OP/1', '2024-03-05 12:00', 'C', 70, 30, 0, 'SW1', NULL, '01'), ('O2', 'OP/2', '2024-03-05 13:00', 'C', 70, 0, 30, NULL, 'BK1', '01')")
        TestDb.Exec("INSERT INTO patsurgery (sr_slno) VALUES ('S1'), ('S2')")
        TestDb.Exec("INSERT INTO patsurdetl (opc_slno, sr_slno, pc_code, srn_amount) VALUES ('O1', 'S1', 'PC2', 100), ('O2', 'S2', 'PC2', 100)")

        Dim rows As DataTable = New FAInterfaceBLL().GetOPConsolidateCashBills(New Date(2024, 3, 5), New Date(2024, 3, 5), "", "01")

        Dim credit = Function(account As String) rows.Rows.Cast(Of DataRow).Where(Function(r) account.Equals(r("ACCOUNTNAME"))).Sum(Function(r) CDec(r("CREDIT")))
        Assert.Equal(200D, credit("PHARMACY SALES"))
        Assert.Equal(200D, credit("SURGERY FEES"))
        Assert.Equal(400D, rows.Rows.Cast(Of DataRow).Sum(Function(r) CDec(r("DEBIT"))))
    End Sub

    ''' <summary>
    ''' Five refunds of 100, each with two detail lines, give debits of 500 in all. Credits are
    ''' grouped by kind and mode: bill cash 100 + 40 = 140, receipt cash 100 + 20 = 120, F2's card
    ''' 70 and cheque 30, F4's card 60 and F5's cheque 80, each once.
    ''' </summary>
    <Fact>
    Public Sub RefundsWithSeveralLinesCreditTheirPaymentOnce()
        TestDb.StartPage()
        TestDb.Empty("billmast", "billdetl", "receiptmast", "receiptdetl", "opbillmast", "prodescription", "progroup", "procategory", "acc_accounts", "tallygensettings",
                     "swipemachines", "bankmast", "refundbillmast", "refundbilldetl", "refundreceiptmast", "refundreceiptdetl")
        TestDb.Exec("INSERT INTO acc_accounts (nacc_code, cacc_desc) VALUES (3001, 'PHARMACY SALES')")
        TestDb.Exec("INSERT INTO procategory (pc_code, nacc_code) VALUES ('PC1', 3001)")
        TestDb.Exec("INSERT INTO progroup (pg_code, pc_code) VALUES ('PG1', 'PC1')")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pg_code) VALUES ('PD1', 'PG1')")
        TestDb.Exec("INSERT INTO swipemachines (sw_code, bkc_code, swc_mapcode) VALUES ('SW1', 'BK1', 'VISA')")
        TestDb.Exec("INSERT INTO bankmast (bkc_code, bkc_desc) VALUES ('BK1', 'NATIONAL BANK')")
        TestDb.Exec("INSERT INTO billmast (bmc_slno, bmd_date, bmc_cacr, sw_code, mh_code) VALUES ('B9', '2024-02-01', 'C', 'SW1', '01')")
        TestDb.Exec("INSERT INTO receiptmast (rpc_slno, rpd_date, rpc_cacr, mh_code) VALUES ('R9', '2024-02-01', 'C', '01')")
        ' Each refund has two detail lines: a cash bill refund, a card and cheque bill refund, a cash receipt refund.
        ' F4 is a bill refund of 40 in cash and 60 by card, F5 a receipt refund of 20 in cash and 80 by cheque.
        TestDb.Exec("INSERT INTO refundbillmast (rfc_slno, rfc_dispbillno, bmc_slno, rfd_date, rfc_cacr, rfn_cash, rfn_card, rfn_cheque, rfc_bankname, mh_code) VALUES " &
                    "('F1', 'RF/1', 'B9', '2024-03-05 10:00', 'C', 100, 0, 0, NULL, '01'), ('F2', 'RF/2', 'B9', '2024-03-05 11:00', 'C', 0, 70, 30, 'BK1', '01'), " &
                    "('F4', 'RF/4', 'B9', '2024-03-05 14:00', 'C', 40, 60, 0, NULL, '01')")
        TestDb.Exec("INSERT INTO refundbilldetl (rfc_slno, pd_code, rfn_netamt) VALUES ('F1', 'PD1', 60), ('F1', 'PD1', 40), ('F2', 'PD1', 70), ('F2', 'PD1', 30), ('F4', 'PD1', 50), ('F4', 'PD1', 50)")
        TestDb.Exec("INSERT INTO refundreceiptmast (rfc_slno, rfc_dispbillno, rpc_slno, rfd_date, rfc_cacr, rfn_cash, rfn_card, rfn_cheque, rfc_bankname, mh_code) VALUES " &
                    "('F3', 'RR/1', 'R9', '2024-03-05 12:00', 'C', 100, 0, 0, NULL, '01'), ('F5', 'RR/5', 'R9', '2024-03-05 15:00', 'C', 20, 0, 80, 'BK1', '01')")
        TestDb.Exec("INSERT INTO refundreceiptdetl (rfc_slno, pd_code, rpn_netamt) VALUES ('F3', 'PD1', 60), ('F3', 'PD1', 40), ('F5', 'PD1', 50), ('F5', 'PD1', 50)")

        Dim rows As DataTable = New FAInterfaceBLL().GetOPConsolidateCashBills(New Date(2024, 3, 5), New Date(2024, 3, 5), "", "01")

        Assert.Equal(500D, rows.Rows.Cast(Of DataRow).Sum(Function(r) CDec(r("DEBIT"))))
        ' Rows with zero credit are left out before sorting.
        Assert.Equal({30D, 60D, 70D, 80D, 120D, 140D}, rows.Rows.Cast(Of DataRow).Where(Function(r) CDec(r("CREDIT")) > 0).Select(Function(r) CDec(r("CREDIT"))).OrderBy(Function(c) c).ToArray())
    End Sub

    ''' <summary>
    ''' Only T1 matches Debit, hospital 01 and the day, which gives 100; T2 belongs to hospital 02
    ''' and T3 falls on the next day. Clearing from the first day to the second removes all three
    ''' rows and their details. That includes T3, timed mid-afternoon, and T2 of the other hospital.
    ''' The interface date is then the later of 01's two export dates.
    ''' </summary>
    <Fact>
    Public Sub TallyExportIsTotalledPerHospitalClearedByWholeDaysAndDatedByItsLastExport()
        TestDb.StartPage()
        TestDb.Empty("tallyinterfacemast", "tallyinterfacedetl", "accinterfacemast")
        TestDb.Exec("INSERT INTO tallyinterfacemast (tic_slno, tic_module, mh_code, tid_voucherdate) VALUES ('T1', 'OPP', '01', '2024-03-05 10:00'), ('T2', 'OPP', '02', '2024-03-05 11:00'), ('T3', 'OPP', '01', '2024-03-06 15:30')")
        TestDb.Exec("INSERT INTO tallyinterfacedetl (tic_slno, tic_amounttype, tin_amount) VALUES ('T1', 'Debit', 100), ('T2', 'Debit', 40), ('T3', 'Debit', 7)")
        TestDb.Exec("INSERT INTO accinterfacemast (aic_mhcode, aic_pocflag, aid_date) VALUES ('01', 'OPP', '2024-01-28'), ('01', 'OPP', '2024-03-02')")
        Dim bll As New FAInterfaceBLL()

        Dim total As DataTable = bll.GetTallyInterfaceTotalAmt("Debit", New Date(2024, 3, 5), New Date(2024, 3, 5), "OPP", "01")
        Dim cleared = bll.DeleteTallyIntermediatetables("OPP", "05/03/2024", "06/03/2024")

        Assert.Equal(100D, CDec(total.Rows(0)("TOTALAMOUNT")))
        Assert.True(cleared)
        Assert.Equal(0L, TestDb.Rows("SELECT count(*) FROM tallyinterfacemast").Rows(0)(0))
        Assert.Equal(0L, TestDb.Rows("SELECT count(*) FROM tallyinterfacedetl").Rows(0)(0))
        Assert.Equal("02/03/2024", bll.GetTallyInterfacedate("01", "OPP"))
    End Sub

    ''' <summary>
    ''' PC1 already has an ipmark row and PC2 an opsurgerymark row. The save writes AccountCode1
    ''' into acip and AccountCode3 into opsurgerymark.nacc_code, updating the existing rows and
    ''' adding the missing ones, so each table ends with one row per category.
    ''' </summary>
    <Fact>
    Public Sub IPMappingAddsOnlyTheMarkRowThatIsMissing()
        TestDb.StartPage()
        TestDb.Empty("ipmark", "opsurgerymark")
        TestDb.Exec("INSERT INTO ipmark (pc_code, mh_code, acip) VALUES ('PC1', '01', 3001)")
        TestDb.Exec("INSERT INTO opsurgerymark (pc_code, mh_code, nacc_code) VALUES ('PC2', '01', 3002)")

        Assert.True(New FAInterfaceBLL().SaveIPMapping(New List(Of FAAccountMapDto) From {
            New FAAccountMapDto With {.MainCode = "PC1", .HospitalCode = "01", .AccountCode1 = "4001", .AccountCode2 = "", .AccountCode3 = "5001", .AccountCode4 = ""},
            New FAAccountMapDto With {.MainCode = "PC2", .HospitalCode = "01", .AccountCode1 = "4002", .AccountCode2 = "", .AccountCode3 = "5002", .AccountCode4 = ""}}))

        Assert.Equal({"PC1 4001", "PC2 4002"}, TestDb.Rows("SELECT pc_code || ' ' || acip FROM ipmark ORDER BY 1").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray())
        Assert.Equal({"PC1 5001", "PC2 5002"}, TestDb.Rows("SELECT pc_code || ' ' || nacc_code FROM opsurgerymark ORDER BY 1").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray())
    End Sub

    ''' <summary>
    ''' The pending users for hospital 01 are those without a mark row for 01: U2, never mapped, and
    ''' U3, mapped only for 02. U1 is left out. The category list gives PC1 once, with its
    ''' hospital-01 code 3001.
    ''' </summary>
    <Fact>
    Public Sub PendingListsShowNeverMappedUsersAndEachCategoryOnce()
        TestDb.StartPage()
        TestDb.Empty("users", "useraccmark", "acc_accounts", "procategory", "ipmark", "opsurgerymark")
        TestDb.Exec("INSERT INTO users (us_code, usc_name) VALUES ('U1', 'ANNA'), ('U2', 'BINU'), ('U3', 'CYRIL')")
        TestDb.Exec("INSERT INTO useraccmark (us_code, mh_code, nacc_code) VALUES ('U1', '01', 3001), ('U3', '02', 3001)")
        TestDb.Exec("INSERT INTO acc_accounts (nacc_code, cacc_desc) VALUES (3001, 'CASH IN HAND')")
        TestDb.Exec("INSERT INTO procategory (pc_code, pcc_desc) VALUES ('PC1', 'ROOM SERVICES')")
        TestDb.Exec("INSERT INTO ipmark (pc_code, mh_code, acip) VALUES ('PC1', '01', 3001)")

        Dim users As DataTable = New FAInterfaceBLL().GetUserMapping("01", True)
        Dim categories As DataTable = New FAInterfaceBLL().GetIPMapping("01", True)

        Assert.Equal({"U2", "U3"}, users.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("US_CODE"))).ToArray())
        Assert.Equal(1, categories.Rows.Count)
        Assert.Equal("01", categories.Rows(0)("MH_CODE"))
        Assert.Equal(3001D, categories.Rows(0)("IPCODE"))
    End Sub

    ''' <summary>
    ''' The first save adds the FAPARAM row and the second updates it, leaving one row with slno 1.
    ''' The second DTO leaves postcompli at its default, so it reads back False.
    ''' </summary>
    <Fact>
    Public Sub FirstAccountingSettingsAreSavedAndLaterOnesUpdateThem()
        TestDb.StartPage()
        TestDb.Empty("faparam")

        Dim first = New FAInterfaceBLL().SaveParameterSettings(New FAInterfaceDto With {.roundac = 4150, .roundlimit = 0.5, .postcompli = True})
        Dim changed = New FAInterfaceBLL().SaveParameterSettings(New FAInterfaceDto With {.roundac = 4151, .roundlimit = 0.5})
        Dim read As FAInterfaceDto = New FAInterfaceBLL().GetParameterSettings()

        Assert.True(first)
        Assert.True(changed)
        Assert.Equal(1L, TestDb.Rows("SELECT count(*) FROM faparam").Rows(0)(0))
        Assert.Equal({4151, 1}, {read.roundac, read.slno})
        Assert.False(read.postcompli)
    End Sub

End Class
