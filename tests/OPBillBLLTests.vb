' Xunit facts for OPBillBLL. Each starts with TestDb.StartPage, empties the tables the calls touch
' and seeds the rows it needs. Save facts seed the hospital's last number so that the next serial
' and bill number can be predicted. They then read the saved bill back through the class's own
' getters and check linked rows in other tables directly. The consolidated-bill facts pass one
' list whose first entry is the master (Dtotype "M") and whose later entries are category lines,
' receipts or bills to take in. The same method cancels the bill in mode "C". The other facts
' check credit limits, dues, lookups and refunds against hand-computed amounts.
Imports System.Collections.Generic
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' OPBillBLL.SaveOPBill: the outpatient procedure bill (receipt). A new bill is numbered after the
''' hospital's last (RPC_SLNO, RP_NO), written to RECEIPTMAST with its lines in RECEIPTDETL, and with
''' setFlag "Y" its visit is marked billed; GetRPLoadOPBill reads the lines back with the bill's totals.
''' ReloadInsurance puts the insurance on the visit and its pending requests.
''' CustomerCreditLimitChecking/PatientCreditLimitChecking answer whether a credit fits the limits.
''' GetConsoleBillDetail reads a consolidated bill's category lines back.
''' </summary>
Public Class OPBillBLLTests

    ''' <summary>
    ''' A fixed day and hour, so dated rows and windows do not depend on the clock.
    ''' </summary>
    Private ReadOnly Day As Date = New Date(2025, 2, 3, 11, 0, 0)

    <Fact>
    Public Sub ReceiptBillIsNumberedWrittenAndLoadedBack()
        TestDb.StartPage()
        TestDb.Empty("receiptmast", "receiptdetl", "opparam", "opparam_multi", "prodescription", "doctor", "discountcategory", "discountauthority", "tax", "visitkey",
                     "doctor_multi", "prodescription_multi", "opbilladv", "applog")
        TestDb.Exec("INSERT INTO opparam (opc_payroll) VALUES ('N')")
        TestDb.Exec("INSERT INTO opparam_multi (mh_code) VALUES ('01')")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc, pdc_alias, cpt_code) VALUES ('P1', 'ECG', 'ECG', '93000'), ('P2', 'DRESSING', NULL, NULL)")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR')")
        TestDb.Exec("INSERT INTO visitkey (vsc_slno, pt_no, vsd_billgenerated, vsc_mhcode) VALUES ('VK1', 'P0001', 'N', '01')")
        ' The hospital's last receipt is 0125000007 with bill number 19. The new bill must
        ' therefore take 0125000008 and 20.
        TestDb.Exec("INSERT INTO receiptmast (rpc_slno, rp_no, bl_code, rpc_cacr, mh_code) VALUES ('0125000007', '19', 'B1', 'C', '01')")
        ' Gross 650 is the 450 and 200 lines. Less the 50 discount on the first line, that gives a
        ' net of 600, all paid in cash.
        Dim bill As New OPBillingsDTO With {
            .BL_CODE = "B1", .RPC_TYPE = "O", .PT_NO = "P0001", .SA_CODE = "MR", .PTC_NAME = "JOHN MATHEW", .RPC_CACR = "C", .DO_CODE = "D001",
            .RPD_DATE = Day, .RPC_FINYEAR = "2025", .RPN_GROAMT = "650", .RPN_DISAMT = "50", .RPN_NETAMT = "600", .RPN_CASH = "600", .RPC_CANCEL = "N",
            .US_CODE = "ADMN", .VSC_SLNO = "VK1"}
        Dim lines As New List(Of OPBillingsDetailsDto) From {
            New OPBillingsDetailsDto With {.PT_NO = "P0001", .PD_CODE = "P1", .DO_CODE = "D001", .RPN_QTY = "1", .RPN_RATE = "450", .RPN_GROAMT = "450", .RPN_DISAMT = "50", .RPN_NETAMT = "400", .RPD_DATE = Day, .RPC_CACR = "C", .RPC_CANCEL = "N", .BL_CODE = "B1"},
            New OPBillingsDetailsDto With {.PT_NO = "P0001", .PD_CODE = "P2", .DO_CODE = "D001", .RPN_QTY = "2", .RPN_RATE = "100", .RPN_GROAMT = "200", .RPN_NETAMT = "200", .RPD_DATE = Day, .RPC_CACR = "C", .RPC_CANCEL = "N", .BL_CODE = "B1"}}

        Dim serial = New OPBillBLL().SaveOPBill(bill, lines, Nothing, "Y")

        Assert.Equal("0125000008", serial)
        Dim loaded As DataTable = New OPBillBLL().GetRPLoadOPBill(serial)
        ' The lines are sorted by RPC_CNT, which the save assigns as 1 and 2 in list order.
        Dim rows = loaded.Rows.Cast(Of DataRow).OrderBy(Function(r) CStr(r("RPC_CNT"))).ToArray()
        Assert.Equal({"ECG", "DRESSING"}, rows.Select(Function(r) CStr(r("PDC_DESC"))).ToArray())
        ' For P1 the alias comes back as the CPT code followed by the alias in brackets. For P2,
        ' which has neither, it comes back null.
        Assert.Equal({"93000 (ECG)", Nothing}, rows.Select(Function(r) If(IsDBNull(r("PDC_ALIAS")), Nothing, CStr(r("PDC_ALIAS")))).ToArray())
        Assert.Equal({"1", "2"}, rows.Select(Function(r) CStr(r("RPC_CNT"))).ToArray())
        Assert.Equal({400D, 200D}, rows.Select(Function(r) CDec(r("RPN_NETAMT"))).ToArray())
        Assert.Equal({"20", "ANIL KUMAR", "N"}, {rows(0)("RP_NO"), rows(0)("DOC_NAME"), rows(0)("BILLED")})
        ' The bill's totals are repeated on every line read back.
        Assert.Equal({600D, 650D, 50D}, {rows(0)("NETAMT"), rows(0)("GROAMT"), rows(0)("DISAMT")})
        Assert.Equal("Y", TestDb.Rows("SELECT vsd_billgenerated FROM visitkey WHERE vsc_slno = 'VK1'").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub VisitKeyIsOpenedForThePatientAndAwaitsItsBill()
        TestDb.StartPage()
        TestDb.Empty("visitkey", "visit_doctors")
        ' The last visit key is another patient's 0125000004, so the new key takes 0125000005. Key
        ' numbers run across patients.
        TestDb.Exec("INSERT INTO visitkey (vsc_slno, vsd_date, pt_no, vsd_billgenerated, vsc_mhcode) VALUES ('0125000004', $1, 'P0009', 'N', '01')", Day)

        Dim key = New OPBillBLL().SaveVisitKey(Day, "P0001", "01")

        Assert.Equal("0125000005", key)
        Dim open = New OPBillBLL().GetPatientVisitDetails("P0001", Day.Date, "01").Rows.Cast(Of DataRow).Single()
        ' The open key is not billed and not bill-generated, and it needs tax. The mixed-case
        ' names still find the columns, because DataRow lookups by name do not depend on case
        ' here.
        Assert.Equal({key, "N", "N", "Y"}, {"Vsc_Slno", "Vsc_Billstatus", "Vsd_Billgenerated", "VSC_TAXREQ"}.Select(Function(c) CStr(open(c))).ToArray())
    End Sub

    <Fact>
    Public Sub ConsolidatedBillIsNumberedTakesInItsReceiptsAndLoadsBack()
        TestDb.StartPage()
        TestDb.Empty("opbillmast", "opbilldetl", "opbilladv", "receiptdetl", "billmast", "pbillmast", "visitkey", "visit_doctors", "procategory", "customer", "doctor",
                     "recpcollectionmast", "recpcollectiondetl", "applog")
        ' The last consolidated bill is 0125000002 with number 7, so the next is 0125000003 with
        ' number 8.
        TestDb.Exec("INSERT INTO opbillmast (opc_slno, op_no, bl_code, opc_cacr, mh_code) VALUES ('0125000002', '7', 'B1', 'C', '01')")
        ' Receipt R1 has two lines and R2 has one. Only R1 is passed to the bill, so R2 must stay
        ' untouched.
        TestDb.Exec("INSERT INTO receiptdetl (rpc_slno, rpc_cnt, pd_code) VALUES ('R1', '1', 'P1'), ('R1', '2', 'P2'), ('R2', '1', 'P1')")
        TestDb.Exec("INSERT INTO visitkey (vsc_slno, pt_no, vsd_billgenerated, vsc_mhcode) VALUES ('VK1', 'P0001', 'N', '01')")
        TestDb.Exec("INSERT INTO visit_doctors (vsc_slnouniq, do_code, vsc_billstatus) VALUES ('VK1', 'D001', 'N')")
        TestDb.Exec("INSERT INTO procategory (pc_code, pcc_desc) VALUES ('PC1', 'PROCEDURES')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR')")
        Dim bill As New OPConsoleDetlsDto With {.Dtotype = "M", .OPC_FINYEAR = "2025", .BL_CODE = "B1", .OPC_CACR = "C", .OPD_DATE = Day, .PT_NO = "P0001", .DO_CODE = "D001",
            .OPN_OPRECIPT = 650, .OPN_GROSS = 650, .OPN_DISCOUNT = 50, .OPN_NETAMT = 600, .OPN_CASH = 600, .OPN_CANCEL = "N", .US_CODE = "ADMN", .VSC_SLNOUNIQ = "VK1"}
        ' The category line carries 650 before the 50 discount, matching the master's gross and
        ' discount.
        Dim category As New OPConsoleDetlsDto With {.PC_CODE = "PC1", .OPD_DATE = Day, .OPC_CACR = "C", .OPDN_OPRECIPT = 650, .OPDN_DISCOUNT = 50}
        Dim receipt As New OPConsoleDetlsDto With {.RPC_SLNO = "R1"}

        Assert.True(New OPBillBLL().SaveOPConsoleBill(New List(Of OPConsoleDetlsDto) From {bill, category, receipt}, Nothing, 0))

        Assert.Equal({"0125000003", "8"}, {bill.OPC_SLNO, bill.OP_NO})
        Dim mast = New OPBillBLL().GetConsoleBillMast(bill.OPC_SLNO).Rows.Cast(Of DataRow).Single()
        Assert.Equal({650D, 650D, 600D, 600D}, {"OPN_OPRECIPT", "OPN_GROSS", "OPN_NETAMT", "OPN_CASH"}.Select(Function(c) CDec(mast(c))).ToArray())
        Assert.Equal("ANIL KUMAR", mast("DOC_NAME"))
        Dim line = TestDb.Rows("SELECT opc_slno, op_no, pc_code, opdn_oprecipt, opdn_discount FROM opbilldetl").Rows.Cast(Of DataRow).Single()
        Assert.Equal({"0125000003", "8", "PC1", "650", "50"}, line.ItemArray.Select(Function(v) CStr(v)).ToArray())
        ' Both lines of R1 now point to the new bill, while R2's line still has no bill.
        Assert.Equal({"R1:1:0125000003", "R1:2:0125000003", "R2:1:"}, TestDb.Rows("SELECT rpc_slno || ':' || rpc_cnt || ':' || coalesce(opc_slno, '') FROM receiptdetl ORDER BY 1").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray())
        Assert.Equal("Y", TestDb.Rows("SELECT vsd_billgenerated FROM visitkey").Rows(0)(0))
        ' Both the visit key and its doctor row are marked 'Y' as billed.
        Assert.Equal("Y", TestDb.Rows("SELECT vsc_billstatus FROM visit_doctors").Rows(0)(0))

        ' The cancel needs only the master and the log entry. Mode "C" clears the receipt links,
        ' deletes the category lines, sets OPN_CANCEL to 'Y' and stores the log reason.
        Assert.True(New OPBillBLL().SaveOPConsoleBill(New List(Of OPConsoleDetlsDto) From {bill}, New ApplogDto With {.APC_MODULE = "OPC", .APC_REASON = "WRONG PATIENT"}, 0, "C"))

        Assert.Equal("Y", New OPBillBLL().GetConsoleBillMast(bill.OPC_SLNO).Rows(0)("OPN_CANCEL"))
        Assert.Equal(0L, TestDb.Rows("SELECT count(*) FROM receiptdetl WHERE opc_slno IS NOT NULL").Rows(0)(0))
        Assert.Equal(0L, TestDb.Rows("SELECT count(*) FROM opbilldetl").Rows(0)(0))
        Assert.Equal("WRONG PATIENT", TestDb.Rows("SELECT apc_reason FROM applog").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub ConsolidatedBillIsDeletedWithoutOpParameters()
        TestDb.StartPage()
        TestDb.Empty("opbillmast", "opbillvisitdocdetl", "opparam", "opparam_multi", "cashclosemast", "cashclosedetl", "opdayclose", "opbillrefundmast", "transblcklog", "post",
                     "recpcollectionmast", "recpcollectiondetl", "applog")
        ' The bill was made an hour ago and no OP parameter rows exist.
        TestDb.Exec("INSERT INTO opbillmast (opc_slno, op_no, op_vistno, opd_date, opc_cacr, us_code, cn_code, mh_code) VALUES ('OB1', '7', 'VK1', $1, 'C', 'ADMN', 'CN1', '01')", Date.Now.AddHours(-1))
        Dim message As String = ""

        ' The delete returns the text "True", not a Boolean.
        Assert.Equal("True", New OPBillBLL().DeleteOPConsoleBill("OB1", New ApplogDto With {.APC_MODULE = "OPC", .APC_REASON = "WRONG PATIENT", .US_CODE = "ADMN", .APD_DOCDATE = Day}, message))
        ' The delete sets opn_cancel to 'C', unlike the 'Y' set by cancel mode "C".
        Assert.Equal("C", TestDb.Rows("SELECT opn_cancel FROM opbillmast WHERE opc_slno = 'OB1'").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub LabBillRefundIsSavedAndFoundByTheRefundSearch()
        TestDb.StartPage()
        TestDb.Empty("refundbillmast", "refundbilldetl", "billmast", "billdetl", "salutation")
        TestDb.Exec("INSERT INTO billmast (bmc_slno, bm_no, pt_no, ptc_name, sa_code, bmc_cacr, mh_code) VALUES ('B1', '000042', 'P0001', 'JOHN MATHEW', 'MR', 'C', '01')")
        TestDb.Exec("INSERT INTO billdetl (bmc_slno, bmc_cnt, pd_code, pdn_rate, pdn_qty) VALUES ('B1', '1', 'P1', 300, 1)")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MR', 'Mr.')")
        ' The refund takes back the bill's single line of 300 in cash. The save fills RFC_SLNO,
        ' which the search below uses.
        Dim refund As New LabRefundDto With {.RFC_CACR = "C", .BMC_SLNO = "B1", .RFN_GROAMT = "300", .RFN_NETAMT = "300", .RFN_CASH = 300, .US_CODE = "ADMN", .OU_CODE = "OU1", .CN_CODE = "C1"}
        Dim line As New LabRefundDto With {.BMC_CNT = "1", .PD_CODE = "P1", .PDN_RATE = "300", .PDN_QTY = "1", .RFN_QTY = "1", .RFN_NETAMT = "300"}

        Assert.True(New OPBillBLL().SaveRefundEntry(refund, New List(Of LabRefundDto) From {line}, Nothing))

        ' The filter is appended to the search's query text. The first refund is numbered 000001,
        ' and cash 'C' is shown as "Cash".
        Dim found = New OPBillBLL().SearchLabRefund(" AND REFUNDBILLMAST.RFC_SLNO = '" & refund.RFC_SLNO & "' ").Rows.Cast(Of DataRow).Single()
        Assert.Equal({"000001", "Cash", "P0001", "300"}, {CStr(found("RF_NO")), CStr(found("RFC_CACR")), CStr(found("pt_no")), CStr(CDec(found("RFN_NETAMT")))})
        ' The refunded quantity 1 is recorded on the lab bill's line.
        Assert.Equal(1D, CDec(TestDb.Rows("SELECT bdn_refund FROM billdetl").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub ReloadedInsuranceIsPutOnTheVisitAndItsPendingRequests()
        TestDb.StartPage()
        TestDb.Empty("visitkey", "visitmast", "visitdetl", "patprocdreqmst", "patinsurance")
        ' Two visits of the same patient exist, but only V1 is reloaded. V2 must stay without
        ' insurance or scheme.
        TestDb.Exec("INSERT INTO visitkey (vsc_slno, pt_no) VALUES ('V1', 'P1'), ('V2', 'P1')")
        TestDb.Exec("INSERT INTO visitmast (vsc_slnouniq, pt_no) VALUES ('V1', 'P1')")
        TestDb.Exec("INSERT INTO visitdetl (vsc_slno, pt_no, do_code) VALUES ('V1', 'P1', 'D001'), ('V1', 'P1', 'D002')")
        ' PR1 has no bill and takes the insurance. PR2 is already billed as B1 and keeps none.
        TestDb.Exec("INSERT INTO patprocdreqmst (pr_slno, visit_slno, pt_no, bmc_slno) VALUES ('PR1', 'V1', 'P1', NULL), ('PR2', 'V1', 'P1', 'B1')")
        TestDb.Exec("INSERT INTO patinsurance (ins_slno, ptc_recalcrequired) VALUES ('INS1', 'Y')")

        Assert.True(New OPBillBLL().ReloadInsurance("P1", "01", "V1", "S1", "D001", "INS1"))

        Assert.Equal({"V1:INS1:S1", "V2::"}, TestDb.Rows("SELECT vsc_slno || ':' || coalesce(ins_slno, '') || ':' || coalesce(sc_code, '') FROM visitkey ORDER BY 1").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray())
        Assert.Equal({"INS1", "S1"}, TestDb.Rows("SELECT ins_slno, sc_code FROM visitmast").Rows(0).ItemArray.Select(Function(v) CStr(v)).ToArray())
        ' Only doctor D001, the one passed in, gets the scheme on the visit detail.
        Assert.Equal({"D001:S1", "D002:"}, TestDb.Rows("SELECT do_code || ':' || coalesce(sc_code, '') FROM visitdetl ORDER BY 1").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray())
        Assert.Equal({"PR1:INS1", "PR2:"}, TestDb.Rows("SELECT pr_slno || ':' || coalesce(ins_slno, '') FROM patprocdreqmst ORDER BY 1").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray())
        ' The reload also clears the recalculation flag of insurance INS1, from 'Y' to 'N'.
        Assert.Equal("N", TestDb.Rows("SELECT ptc_recalcrequired FROM patinsurance").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub DueListsHoldTheCreditBillsStillOwedAndNoRefundAsADue()
        TestDb.StartPage()
        TestDb.Empty("opbillmast", "opbillrefundmast", "customer")
        TestDb.Exec("INSERT INTO customer (cu_code, cuc_name, cuc_insurance) VALUES ('C1', 'STAR CORPORATE', 'H')")
        ' OB1 is a credit bill of 1000, of which 600 has been received. OB2 is a cash bill with no
        ' credit.
        TestDb.Exec("INSERT INTO opbillmast (opc_slno, op_no, opd_date, opc_cacr, opn_netamt, opn_credit, opn_crrecvd, pt_no, mh_code, cu_code, cn_code) VALUES " &
                    "('OB1', '7', $1, 'R', 1000, 1000, 600, 'P0077', '01', 'C1', 'CN1'), ('OB2', '8', $1, 'C', 500, 0, 0, 'P0077', '01', 'C1', 'CN1')", Day)
        ' A credit refund of 100 is made on OB1 and a cash refund of 50 on OB2.
        TestDb.Exec("INSERT INTO opbillrefundmast (roc_slno, opc_slno, ron_credit, ron_cash, mh_code, cn_code) VALUES ('RF1', 'OB1', 100, 0, '01', 'CN1'), ('RF2', 'OB2', 0, 50, '01', 'CN1')")

        Dim due = New OPBillBLL().GetDueAmountDetails("P0077", "01").Rows.Cast(Of DataRow).ToArray()
        ' Only the credit bill is due. The outstanding amount is 1000 less 600 received, less 100
        ' refunded, which is 300.
        Assert.Equal({"OPC 7 1000 600 100 300"}, due.Select(Function(r) String.Join(" ", r("MODULE"), r("OP_NO"), CDec(r("CREDIT")), CDec(r("RECEIVED")), CDec(r("REFUNDED")), CDec(r("OUTSTANDING")))).ToArray())

        Dim toCollect = New OPBillBLL().GetDueCollectionDetails("P0077").Rows.Cast(Of DataRow).ToArray()
        ' The amount to collect is 1000 less 600, which is 400. The 100 refund is not taken off
        ' here.
        Assert.Equal({"7 400"}, toCollect.Select(Function(r) r("BM_NO") & " " & CDec(r("CF_AMOUNT"))).ToArray())
    End Sub

    <Fact>
    Public Sub EditIsRefusedForABillOfAPostedDayAndAllowedWithoutOpParameters()
        TestDb.StartPage()
        TestDb.Empty("receiptmast", "receiptdetl", "refundreceiptmast", "post", "faparam", "opbillmast", "opbillrefundmast", "opparam_multi", "multihospital", "opdayclose",
                     "recpcollectionmast", "recpcollectiondetl", "transblcklog")
        TestDb.Exec("INSERT INTO receiptmast (rpc_slno, rp_no, rpd_date, us_code, cn_code, mh_code, rpc_cacr) VALUES ('R1', '19', $1, 'ADMN', 'CN1', '01', 'C')", Day)
        TestDb.Exec("INSERT INTO receiptdetl (rpc_slno, rpc_cnt, pd_code) VALUES ('R1', '1', 'P1')")
        ' The OP postings for hospital 01 are marked done for the receipt's day.
        TestDb.Exec("INSERT INTO post (poc_flag, mh_code, pod_date) VALUES ('OPP', '01', $1)", Day.Date)
        TestDb.Exec("INSERT INTO faparam (pac_blkposteddata) VALUES ('N')")
        TestDb.Exec("INSERT INTO opbillmast (opc_slno, op_no, opd_date, opc_cacr, us_code, cn_code, mh_code) VALUES ('OB1', '7', $1, 'C', 'ADMN', 'CN1', '01')", Date.Now.AddHours(-1))

        ' Editing (mode "E") a receipt of a posted day is refused with this message.
        Assert.Equal("Cannot edit,Bill Already Posted into FA", New OPBillBLL().CheckForOpBilling("R1", "E", "PC1", "bill"))
        ' The consolidated bill is not blocked, even without OP parameter rows, so the check
        ' returns an empty string.
        Assert.Equal("", New OPBillBLL().CheckConsolidateStatus("OB1", "C"))
    End Sub

    <Fact>
    Public Sub OutPatientListOfTheDayRunsByAppointmentTime()
        TestDb.StartPage()
        TestDb.Empty("visitmast", "visitdetl", "visitkey", "visit_doctors", "patient", "doctor", "salutation", "pat_dis_status", "oppatientconsult", "advbookblck")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MR', 'MR.')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR')")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname, sa_code) VALUES ('P0001', 'JOHN MATHEW', 'MR'), ('P0002', 'RAVI NAIR', 'MR')")
        ' V1 is booked at 13:00 and V2 at 09:00, so the list must put V2 first.
        For Each v In {New Object() {"V1", "P0001", 13}, New Object() {"V2", "P0002", 9}}
            TestDb.Exec("INSERT INTO visitkey (vsc_slno, pt_no) VALUES ($1, $2)", v(0), v(1))
            TestDb.Exec("INSERT INTO visitmast (vsc_slno, vsc_slnouniq, pt_no, vsd_date, mh_code) VALUES ($1, $1, $2, $3, '01')", v(0), v(1), Day.Date.AddHours(8))
            TestDb.Exec("INSERT INTO visitdetl (vsc_slno, pt_no, do_code, mh_code, vsd_date, vsd_apptime) VALUES ($1, $2, 'D001', '01', $3, $4)", v(0), v(1), Day.Date, Day.Date.AddHours(CInt(v(2))))
        Next

        Dim list As DataTable = New OPBillBLL().GetOutPatientList("D001", Day, Day)

        ' The appointment time comes back as 12-hour text with AM or PM.
        Assert.Equal({"09:00:00 AM", "01:00:00 PM"}, list.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("VSD_APPTIME"))).ToArray())
    End Sub

    <Fact>
    Public Sub ConsolidatedPrintGivesTheOperationChargesClaimCodeAndAliasAndLookupsTakeAFilter()
        TestDb.StartPage()
        TestDb.Empty("opbillmast", "patsurgery", "surmast", "procategory", "opparam", "opparam_multi", "visatypes", "nationality")
        ' PCOP is the operation category that the print uses for surgery charges.
        TestDb.Exec("INSERT INTO opparam (opc_oper, opc_ther, opc_medccode) VALUES ('PCOP', 'PCTH', 'PCMD')")
        TestDb.Exec("INSERT INTO opparam_multi (mh_code) VALUES ('01')")
        TestDb.Exec("INSERT INTO procategory (pc_code, pcc_desc, pcc_alias, pcc_eclaimcode) VALUES ('PCOP', 'OPERATION', 'OPR', '44950')")
        TestDb.Exec("INSERT INTO surmast (sr_code, src_desc) VALUES ('SR1', 'APPENDICECTOMY')")
        TestDb.Exec("INSERT INTO opbillmast (opc_slno, op_no, opd_date, opc_cacr, mh_code) VALUES ('OB1', '7', $1, 'C', '01')", Day)
        ' The surgery is linked to OB1 through operation_opslno and carries a charge of 5000.
        TestDb.Exec("INSERT INTO patsurgery (sr_slno, sr_code, srd_date, srn_operation, operation_opslno) VALUES ('S1', 'SR1', $1, 5000, 'OB1')", Day)
        TestDb.Exec("INSERT INTO visatypes (vt_code, vtc_desc, vtc_status) VALUES ('V1', 'TOURIST', 'Y'), ('V2', 'EMPLOYMENT', 'Y')")
        TestDb.Exec("INSERT INTO nationality (nc_code, ncc_country, ncc_active) VALUES ('IN', 'INDIA', 'Y'), ('AE', 'UAE', 'Y')")

        Dim line = New OPBillBLL().GetConsolidatedPrint("OB1").Rows.Cast(Of DataRow).Single()
        ' The operation line shows the category's description in title case, its claim code as the
        ' CPT code and its alias.
        Assert.Equal({"Operation", "44950", "OPR", "5000"}, {CStr(line("PDC_DESC")), CStr(line("CPT_CODE")), CStr(line("PDC_ALIAS")), CStr(CDec(line("RPN_NETAMT")))})

        ' Both lookups append the given condition to their query, so only V2 and AE come back.
        Assert.Equal({"V2"}, New OPBillBLL().GetVisaStat(" And vt_code = 'V2' ").Rows.Cast(Of DataRow).Select(Function(r) CStr(r("VT_CODE"))).ToArray())
        Assert.Equal({"AE"}, New OPBillBLL().GetCOR(" And nc_code = 'AE' ").Rows.Cast(Of DataRow).Select(Function(r) CStr(r("NC_CODE"))).ToArray())
    End Sub

    <Fact>
    Public Sub CreditIsCheckedAgainstTheCustomersAndThePatientsBalance()
        TestDb.StartPage()
        TestDb.Empty("customer_multi", "opcreditlimit")
        ' The customer's limit is 5000 and 4500 has been given, which leaves a balance of 500.
        TestDb.Exec("INSERT INTO customer_multi (cu_code, mh_code, cun_limit, cun_amtgiven) VALUES ('C1', '01', 5000, 4500)")
        TestDb.Exec("INSERT INTO opcreditlimit (pt_no, cu_code, opc_mhcode, from_date, to_date, credit_limit, credit_given, credit_status) VALUES ('P1', 'C1', '01', $1, $2, 1000, 800, 'N')", Day.Date.AddDays(-1), Day.Date.AddDays(1))
        Dim bll As New OPBillBLL

        ' The answer reads as: limit found, amount fits, limit, balance. 400 fits within 500.
        Assert.Equal("Y,Y,5000,500", bll.CustomerCreditLimitChecking("C1", Day, 400))
        ' 600 is more than the balance of 500.
        Assert.Equal("Y,N,5000,500", bll.CustomerCreditLimitChecking("C1", Day, 600))
        ' An unknown customer gives "N,Y,0,0", with no limit found.
        Assert.Equal("N,Y,0,0", bll.CustomerCreditLimitChecking("C2", Day, 600))
        ' The patient's limit is 1000 and 800 has been given, which leaves 200. With 300 and 150
        ' the answer is Y,Y, and 150 is within the balance.
        Assert.Equal("Y,Y,1000,200", bll.PatientCreditLimitChecking("P1", "C1", Day, 300, 150))
        ' Five days later the limit's window has ended, so no limit is found.
        Assert.Equal("N,Y,0,0", bll.PatientCreditLimitChecking("P1", "C1", Day.AddDays(5), 300))
    End Sub

    <Fact>
    Public Sub PharmacyBillsTaxesAreReadNetOfTheirReturns()
        TestDb.StartPage()
        TestDb.Empty("pbillmast", "pbilldetl", "pharmacy", "mretdetl")
        ' The bill's net is 236, with 18 each of SGST and CGST.
        TestDb.Exec("INSERT INTO pbillmast (bmc_slno, bm_no, bmd_date, bmc_cacr, pt_no, vsc_slno, do_code, bmn_netamt, bmn_sgstamt, bmn_cgstamt) VALUES ('PB1', '7', $1, 'O', 'P0001', 'V1', 'D001', 236, 18, 18)", Day)
        TestDb.Exec("INSERT INTO pbilldetl (bmc_slno, bdn_slno) VALUES ('PB1', 1)")
        ' A return of 30, carrying 1 SGST and 2 CGST, is taken off the bill.
        TestDb.Exec("INSERT INTO mretdetl (bmc_slno, mrc_cacr, mrn_amount, mrn_sgstamt, mrn_cgstamt) VALUES ('PB1', 'O', 30, 1, 2)")

        ' The doctor codes are passed as a quoted list.
        Dim bill As DataRow = New OPBillBLL().GetPharmacyBillMast("V1", "P0001", "'D001'", "", "S").Rows.Cast(Of DataRow).Single()

        ' 236 less 30 is 206, 18 less 1 is 17, and 18 less 2 is 16.
        Assert.Equal({206D, 17D, 16D}, {CDec(bill("BMN_NETAMT")), CDec(bill("BMN_SGSTAMT")), CDec(bill("BMN_CGSTAMT"))})
    End Sub

    <Fact>
    Public Sub ConsolidatedBillsCategoryLinesAreReadBack()
        TestDb.StartPage()
        TestDb.Empty("opbillmast", "opbilldetl", "opbilladv", "receiptdetl", "visitkey", "visit_doctors", "procategory", "doctor", "applog")
        TestDb.Exec("INSERT INTO procategory (pc_code, pcc_desc) VALUES ('PC1', 'CONSULTATION'), ('PC2', 'PROCEDURES')")
        Dim bill As New OPConsoleDetlsDto With {.Dtotype = "M", .OPC_FINYEAR = "2025", .BL_CODE = "B1", .OPC_CACR = "C", .OPD_DATE = Day, .PT_NO = "P0001", .DO_CODE = "D001",
            .OPN_OPRECIPT = 1300, .OPN_GROSS = 1300, .OPN_NETAMT = 1300, .OPN_CASH = 1300, .OPN_CANCEL = "N", .US_CODE = "ADMN"}
        ' This builds one category line of the given code and amount, without a discount.
        Dim category = Function(code As String, amount As Decimal) New OPConsoleDetlsDto With {.PC_CODE = code, .OPD_DATE = Day, .OPC_CACR = "C", .OPDN_OPRECIPT = amount}
        Assert.True(New OPBillBLL().SaveOPConsoleBill(New List(Of OPConsoleDetlsDto) From {bill, category("PC1", 350), category("PC2", 950)}, Nothing, 0))

        Dim lines = New OPBillBLL().GetConsoleBillDetail(bill.OPC_SLNO).Rows.Cast(Of DataRow).ToArray()

        ' With no discount, each category's gross and net are equal. The lines come in the order
        ' of their descriptions.
        Assert.Equal({"CONSULTATION 350 350", "PROCEDURES 950 950"}, lines.Select(Function(r) r("PCC_DESC") & " " & CDec(r("gross")) & " " & CDec(r("net"))))
    End Sub

    <Fact>
    Public Sub OpLabRefundIsTakenOffTheBillLineUntilItIsCancelled()
        TestDb.StartPage()
        TestDb.Empty("refundbillmast", "refundbilldetl", "billmast", "billdetl", "prodescription", "progroup")
        ' Lab bill B1 is of type 'O' and has one line with a net of 300.
        TestDb.Exec("INSERT INTO billmast (bmc_slno, bmc_cacr, mh_code) VALUES ('B1', 'O', '01')")
        TestDb.Exec("INSERT INTO billdetl (bmc_slno, bmc_cnt, pd_code, bmn_netamt, mh_code) VALUES ('B1', '1', 'P1', 300, '01')")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc, pg_code) VALUES ('P1', 'CBC', 'G1')")
        TestDb.Exec("INSERT INTO progroup (pg_code, pc_code) VALUES ('G1', 'C1')")
        Dim refund As New LabRefundDto With {.RFC_CACR = "O", .BMC_SLNO = "B1", .RFN_NETAMT = "200", .US_CODE = "ADMN", .OU_CODE = "OU1", .CN_CODE = "C1"}
        Dim line As New LabRefundDto With {.BMC_CNT = "1", .PD_CODE = "P1", .RFN_QTY = "1", .RFN_NETAMT = "200"}
        ' This reads the line's refunded-OP amount through IPAdmissionBLL and the master's amount
        ' from BILLMAST, joined as "line/master".
        Dim refundedOp = Function() CDec(New IPAdmissionBLL().GetLabBillDetlOpTransfer("B1").Rows(0)("BDN_REFUNDOP")) & "/" & CDec(TestDb.Rows("SELECT bmn_refundop FROM billmast").Rows(0)(0))

        Assert.True(New OPBillBLL().SaveRefundEntry(refund, New List(Of LabRefundDto) From {line}, Nothing))
        ' The 200 refund is recorded on both the line and the master.
        Assert.Equal("200/200", refundedOp())
        Assert.True(New OPBillBLL().SaveRefundEntry(refund, New List(Of LabRefundDto) From {line}, Nothing, "D"))
        ' Mode "D" sets both back to 0.
        Assert.Equal("0/0", refundedOp())
    End Sub

    <Fact>
    Public Sub BillsTakenInByAConsolidatedBillAreReadAsItsOwn()
        TestDb.StartPage()
        TestDb.Empty("opbillmast", "opbilldetl", "opbilladv", "receiptdetl", "billmast", "billdetl", "pbillmast", "pbilldetl", "prodescription", "progroup", "meddesc",
                     "doctor", "mretdetl", "refundbillmast", "refundbilldetl", "visitkey", "visit_doctors", "applog")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR')")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc, pg_code) VALUES ('P1', 'CBC', 'G1')")
        TestDb.Exec("INSERT INTO progroup (pg_code, pc_code) VALUES ('G1', 'LAB')")
        TestDb.Exec("INSERT INTO billmast (bmc_slno, do_code) VALUES ('B1', 'D001')")
        TestDb.Exec("INSERT INTO billdetl (bmc_slno, bmc_cnt, pd_code, pdn_rate, pdn_qty, bmn_netamt, bmc_do_code) VALUES ('B1', '1', 'P1', 300, 1, 300, 'D001')")
        TestDb.Exec("INSERT INTO meddesc (it_code, itc_desc) VALUES ('IT01', 'PARACETAMOL 500')")
        TestDb.Exec("INSERT INTO pbillmast (bmc_slno, do_code) VALUES ('PB1', 'D001')")
        TestDb.Exec("INSERT INTO pbilldetl (bmc_slno, bdn_slno, it_code, bdn_qty, bdn_amount) VALUES ('PB1', 1, 'IT01', 10, 90)")
        ' Lab billing of 300 and pharmacy of 90 give a net of 390.
        Dim bill As New OPConsoleDetlsDto With {.Dtotype = "M", .OPC_FINYEAR = "2025", .BL_CODE = "B1", .OPC_CACR = "C", .OPD_DATE = Day, .PT_NO = "P0001", .DO_CODE = "D001",
            .OPN_BILLING = 300, .OPN_PHARMACY = 90, .OPN_NETAMT = 390, .OPN_CASH = 390, .OPN_CANCEL = "N", .US_CODE = "ADMN"}

        ' The entries after the master take in lab bill B1 and pharmacy bill PB1, the latter for
        ' item IT01.
        Assert.True(New OPBillBLL().SaveOPConsoleBill(New List(Of OPConsoleDetlsDto) From {bill, New OPConsoleDetlsDto With {.BMC_SLNO = "B1"},
            New OPConsoleDetlsDto With {.BMC_SLNO = "PB1", .IT_CODE = "IT01"}}, Nothing, 0))

        ' While taken in, the lab line and the pharmacy item both show BILLITEM 'N'.
        Assert.Equal("CBC N", New OPBillBLL().GetLabAndGenDetails("B1").Rows.Cast(Of DataRow).Select(Function(r) r("PDC_DESC") & " " & r("BILLITEM")).Single())
        Assert.Equal("PARACETAMOL 500 N", New OPBillBLL().GetPharmacyDetails("'PB1'").Rows.Cast(Of DataRow).Select(Function(r) r("ITC_DESC") & " " & r("BILLITEM")).Single())

        Assert.True(New OPBillBLL().SaveOPConsoleBill(New List(Of OPConsoleDetlsDto) From {bill}, New ApplogDto With {.APC_MODULE = "OPC", .APC_REASON = "WRONG PATIENT"}, 0, "C"))

        ' After the consolidated bill is cancelled, the pharmacy item shows 'Y'.
        Assert.Equal("PARACETAMOL 500 Y", New OPBillBLL().GetPharmacyDetails("'PB1'").Rows.Cast(Of DataRow).Select(Function(r) r("ITC_DESC") & " " & r("BILLITEM")).Single())
    End Sub

End Class
