' Each test opens a page, empties every table its queries join, and seeds a minimal patient, OP
' bill and refund chain by direct insert. It then reads the BLL's DataTables column by column. The
' save test relies on SaveOPBillRefund writing the new serial back into the first DTO, which the
' loaders then use as their key. The other tests only read: the day-close count, bill-line
' balance, non-insured tax, and the printout of a bill with no doctor.
Imports System.Collections.Generic
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' OPConsolidateRefundBLL.SaveOPBillRefund: the refund of a consolidated OP bill. A new refund is
''' numbered after the hospital's last (ROC_SLNO, RO_NO) and written to OPBILLREFUNDMAST, and the
''' receipt refunds it gathers (REFUNDRECEIPTMAST) are tied to it; LoadRefund reads it back with the
''' bill's patient, LoadRecieptRfslno lists what it gathers and LoadConsoleRefund totals it by category.
''' </summary>
Public Class OPConsolidateRefundBLLTests

    ''' <summary>
    ''' User-wise cash close is switched on and opbillrefundmast is empty. A refund number that
    ''' matches nothing must then yield the string "0".
    ''' </summary>
    <Fact>
    Public Sub UserwiseDayCloseOfARefundWithNoRowCountsNone()
        TestDb.StartPage()
        TestDb.Empty("opbillrefundmast", "multihospital", "cashclosemast", "cashclosedetl")
        TestDb.Exec("INSERT INTO multihospital (mh_code, mhc_userwisecashclose) VALUES ('01', 'Y')")
        Try
            Assert.Equal("0", New OPConsolidateRefundBLL().GetOPdaycloseOPBillRefund("202401000009", "C1"))
        Finally
            ' Removes the 'Y' flag row even when the assertion fails, so later tests that read
            ' multihospital start without user-wise cash close.
            TestDb.Empty("multihospital")
        End Try
    End Sub

    <Fact>
    Public Sub BillRefundCountsEachRefundedLineOnceAndKeepsItsNonInsuredTax()
        TestDb.StartPage()
        TestDb.Empty("opbillrefundmast", "opbillmast", "refundbillmast", "refundbilldetl", "billmast", "billdetl", "billcounter", "refundreceiptmast", "refundreceiptdetl",
                     "patient", "salutation", "doctor", "customer", "schememast", "hospital", "prodescription", "progroup", "procategory")
        TestDb.Exec("INSERT INTO hospital (hoc_name) VALUES ('GENERAL HOSPITAL')")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MR', 'Mr.')")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname, sa_code) VALUES ('P0001', 'JOHN MATHEW', 'MR')")
        TestDb.Exec("INSERT INTO opbillmast (opc_slno, op_no, pt_no, opc_cacr, sc_code) VALUES ('OPC1', '55', 'P0001', 'C', 'S1')")
        TestDb.Exec("INSERT INTO opbillrefundmast (roc_slno, ro_no, roc_cacr, opc_slno) VALUES ('R1', '9', 'C', 'OPC1')")
        TestDb.Exec("INSERT INTO procategory (pc_code, pcc_desc) VALUES ('C1', 'LABORATORY')")
        TestDb.Exec("INSERT INTO progroup (pg_code, pc_code) VALUES ('G1', 'C1')")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc, pg_code) VALUES ('P1', 'CBC', 'G1')")
        TestDb.Exec("INSERT INTO billcounter (ou_code, bcc_desc) VALUES ('LAB', 'LAB COUNTER')")
        TestDb.Exec("INSERT INTO billmast (bmc_slno, bm_no, bmc_cacr, ou_code, pt_no) VALUES ('B1', '3', 'O', 'LAB', 'P0001')")
        TestDb.Exec("INSERT INTO billdetl (bmc_slno, bmc_cnt, pd_code, pdn_rate, pdn_qty, bdn_refund, opc_slno) VALUES ('B1', '1', 'P1', 300, 1, 1, 'OPC1'), ('B1', '2', 'P1', 300, 1, NULL, 'OPC1')")
        TestDb.Exec("INSERT INTO refundbillmast (rfc_slno, bmc_slno, roc_slno, rf_no) VALUES ('RB1', 'B1', 'R1', '7')")
        TestDb.Exec("INSERT INTO refundbilldetl (rfc_slno, bmc_slno, bmc_cnt, pd_code, ou_code, rfn_qty, pdn_rate, rfn_netamt, rfn_tottax, rpc_scheme) VALUES ('RB1', 'B1', '1', 'P1', 'LAB', 1, 300, 300, 12, 'N')")
        Dim bll As New OPConsolidateRefundBLL()

        ' There is one refunded line and one refund detail row, so BALANCE for OPC1 must be
        ' exactly 1, each refunded line counted once.
        Assert.Equal(1D, CDec(bll.GetBillmast("OPC1").Rows.Cast(Of DataRow).Single()("BALANCE")))
        ' The refund serial is passed with its own quotes around it. The result is the single line
        ' of RB1, with net 300.
        Assert.Equal(300D, CDec(bll.GetRefundBillDetail("'RB1'", "B1", "OPC1").Rows.Cast(Of DataRow).Single()("RFN_NETAMT")))
        ' NONINSUREDTAX must carry the 12 of tax from the refund line marked rpc_scheme 'N'.
        Assert.Equal(12D, CDec(bll.LoadRefund("R1").Rows.Cast(Of DataRow).Single()("NONINSUREDTAX")))
    End Sub

    <Fact>
    Public Sub RefundIsNumberedGathersItsReceiptRefundsAndLoadsBack()
        TestDb.StartPage()
        TestDb.Empty("opbillrefundmast", "opbillmast", "refundreceiptmast", "refundreceiptdetl", "receiptdetl", "refundbillmast", "refundbilldetl", "billdetl",
                     "patient", "salutation", "doctor", "customer", "schememast", "hospital", "patinsurance", "insurancemaster", "prodescription", "progroup", "procategory")
        TestDb.Exec("INSERT INTO hospital (hoc_name) VALUES ('GENERAL HOSPITAL')")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MR', 'Mr.')")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname, sa_code, ptc_sex, ptn_yearage) VALUES ('P0001', 'JOHN MATHEW', 'MR', 'M', 34)")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR')")
        TestDb.Exec("INSERT INTO opbillmast (opc_slno, op_no, pt_no, do_code, opc_cacr) VALUES ('OPC1', '55', 'P0001', 'D001', 'C')")
        ' Last refund of the hospital: serial 0125000002 and RO_NO 9. The save must therefore
        ' produce 0125000003 and "10".
        TestDb.Exec("INSERT INTO opbillrefundmast (roc_slno, ro_no, bl_code, roc_cacr, mh_code) VALUES ('0125000002', '9', 'B1', 'C', '01')")
        TestDb.Exec("INSERT INTO procategory (pc_code, pcc_desc) VALUES ('C1', 'CARDIOLOGY')")
        TestDb.Exec("INSERT INTO progroup (pg_code, pc_code) VALUES ('G1', 'C1')")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc, pg_code) VALUES ('P1', 'ECG', 'G1')")
        TestDb.Exec("INSERT INTO receiptdetl (rpc_slno, pd_code, rpc_cnt) VALUES ('RP1', 'P1', '1')")
        ' RR1 and RR2 both refund receipt RP1, but only RR1 is named in the save.
        ' LoadRecieptRfslno must therefore list RR1 alone.
        TestDb.Exec("INSERT INTO refundreceiptmast (rfc_slno, rpc_slno) VALUES ('RR1', 'RP1'), ('RR2', 'RP1')")
        ' RR1's detail is gross 450, discount 50 and net 400 on ECG. LoadConsoleRefund totals it
        ' under CARDIOLOGY through group G1 and category C1.
        TestDb.Exec("INSERT INTO refundreceiptdetl (rfc_slno, rpc_slno, pd_code, rpc_cnt, rpn_groamt, rpn_disamt, rpn_netamt) VALUES ('RR1', 'RP1', 'P1', '1', 450, 50, 400)")
        ' The first DTO, with DetailsType "M", carries the refund head, with amounts as strings.
        ' Each following DTO names one receipt refund to gather, here RR1 with billtype "OP".
        Dim refund As New List(Of OPConsolidateRefundDto) From {
            New OPConsolidateRefundDto With {.DetailsType = "M", .ROC_CACR = "C", .ROD_DATE = New Date(2025, 4, 2, 12, 0, 0), .RON_GROSS = "450", .RON_DISCOUNT = "50", .RON_NETAMT = "400",
                .RON_CASH = "400", .OPC_SLNO = "OPC1", .US_CODE = "ADMN", .ROC_FINYEAR = "2025", .BL_CODE = "B1", .OPC_REMARKS = "TEST NOT DONE"},
            New OPConsolidateRefundDto With {.RFC_SLNO = "RR1", .billtype = "OP"}}

        Assert.True(New OPConsolidateRefundBLL().SaveOPBillRefund(refund, Nothing))

        ' SaveOPBillRefund fills ROC_SLNO on the head DTO, and every read below uses that value.
        Dim serial = refund(0).ROC_SLNO
        Assert.Equal("0125000003", serial)
        Dim loaded As DataTable = New OPConsolidateRefundBLL().LoadRefund(serial)
        Assert.Equal(1, loaded.Rows.Count)
        ' AGE is built from ptn_yearage 34 as "34 Years". No DTO names a doctor, so DOC_NAME can
        ' only come from the D001 on bill OPC1.
        Assert.Equal({"10", "P0001", "JOHN MATHEW", "ANIL KUMAR", "34 Years", "TEST NOT DONE"},
                     {loaded.Rows(0)("RO_NO"), loaded.Rows(0)("PT_NO"), loaded.Rows(0)("PTC_PTNAME"), loaded.Rows(0)("DOC_NAME"), loaded.Rows(0)("AGE"), loaded.Rows(0)("OPC_REMARKS")})
        Assert.Equal(400D, loaded.Rows(0)("RON_NETAMT"))
        Assert.Equal({"RR1"}, New OPConsolidateRefundBLL().LoadRecieptRfslno(serial).Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray())
        Dim byCategory As DataTable = New OPConsolidateRefundBLL().LoadConsoleRefund(serial)
        Assert.Equal(1, byCategory.Rows.Count)
        ' A single category row, holding RR1's gross, discount and net: 450, 50 and 400.
        Assert.Equal({"CARDIOLOGY", CObj(450D), CObj(50D), CObj(400D)}, {byCategory.Rows(0)("PCC_DESC"), byCategory.Rows(0)("OPGRO"), byCategory.Rows(0)("OPDIS"), byCategory.Rows(0)("TOTREFUND")})
    End Sub

    <Fact>
    Public Sub RefundPrintoutKeepsTheBillLinesOfABillWithoutADoctor()
        TestDb.StartPage()
        TestDb.Empty("opbillrefundmast", "opbillmast", "refundbillmast", "refundbilldetl", "billmast", "billcounter", "refundreceiptmast", "refundreceiptdetl",
                     "patient", "salutation", "doctor", "users", "customer", "hospital", "prodescription", "progroup", "procategory")
        TestDb.Exec("INSERT INTO hospital (hoc_name) VALUES ('GENERAL HOSPITAL')")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MR', 'Mr.')")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname, sa_code) VALUES ('P0001', 'JOHN MATHEW', 'MR')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR')")
        TestDb.Exec("INSERT INTO users (us_code, usc_alias) VALUES ('ADMN', 'ADMIN')")
        ' This OP bill has no do_code, yet the assertion below still expects refund line P1 in the
        ' printout.
        TestDb.Exec("INSERT INTO opbillmast (opc_slno, op_no, pt_no, opc_cacr) VALUES ('OPC1', '55', 'P0001', 'C')")
        TestDb.Exec("INSERT INTO opbillrefundmast (roc_slno, ro_no, roc_cacr, opc_slno) VALUES ('R1', '9', 'C', 'OPC1')")
        TestDb.Exec("INSERT INTO procategory (pc_code, pcc_desc) VALUES ('C1', 'LABORATORY')")
        TestDb.Exec("INSERT INTO progroup (pg_code, pc_code) VALUES ('G1', 'C1')")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc, pg_code) VALUES ('P1', 'CBC', 'G1')")
        TestDb.Exec("INSERT INTO billcounter (ou_code, bcc_desc) VALUES ('LAB', 'LAB COUNTER')")
        TestDb.Exec("INSERT INTO billmast (bmc_slno, pt_no) VALUES ('B1', 'P0001')")
        TestDb.Exec("INSERT INTO refundbillmast (rfc_slno, bmc_slno, roc_slno, us_code, rf_no) VALUES ('RB1', 'B1', 'R1', 'ADMN', '7')")
        ' The refund line gives no bmc_slno or bmc_cnt, so it reaches refund R1 only through
        ' refundbillmast RB1.
        TestDb.Exec("INSERT INTO refundbilldetl (rfc_slno, pd_code, ou_code, rfn_qty, pdn_rate, rfn_netamt) VALUES ('RB1', 'P1', 'LAB', 1, 300, 300)")

        Dim printout As DataTable = New OPConsolidateRefundBLL().ConsolidatedRefundDetails("R1")

        Assert.Equal("P1", printout.Rows.Cast(Of DataRow).Single()("PD_CODE"))
    End Sub

End Class
