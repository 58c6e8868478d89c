' Each test starts a page with TestDb.StartPage, empties the tables it touches, seeds rows with
' TestDb.Exec, then calls the business classes and checks both what they return and what later
' reads give back. SaveIpReceipt writes the new serial and receipt number back into the
' ReceiptEntryDto it receives, and the reads that follow depend on those fields. The last test
' chains InsuranceBLL, ReceiptEntryBLL and IPAdmissionBLL on one discharge bill, so that the
' insurer's and the patient's payments can be seen side by side.
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' ReceiptEntryBLL.SaveIpReceipt records a payment against an in-patient's discharge bill
''' (IPRECEIPT, under the year's next receipt serial of the hospital and the counter's next receipt
''' number); SearchResult reads the receipt back and GetIpReceipt lists the day's receipts.
''' </summary>
Public Class ReceiptEntryBLLTests

    <Fact>
    Public Sub ReceiptIsWrittenUnderTheNextNumbersAndReadBack()
        TestDb.StartPage()
        TestDb.Empty("ipreceipt", "disbillmast", "patient", "salutation", "users", "ipcounter", "doctor", "ipadvance")
        Dim year = Date.Today.Year.ToString()
        ' Seeds the last receipt of hospital 01 under serial year + '01' + '000006' and number
        ' 000041, so the save must take 000007 and 000042. Its 2020 date keeps it out of today's
        ' listing, and the single-row check on that listing depends on this.
        TestDb.Exec("INSERT INTO ipreceipt (irc_slno, ir_no, cn_code, ipc_mhcode, irn_amount, ird_date, pt_no, dmc_type) VALUES ($1, '000041', 'C1', '01', 0, '2020-01-01', 'P0009', 'D')", year & "01000006")
        TestDb.Exec("INSERT INTO disbillmast (dmc_slno, dm_no, dmd_date, ip_no, do_code) VALUES ('DB100', 'DIS/100', '2024-06-03 09:00', 'IP100', 'D001')")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname, sa_code, ptc_sex, ptn_yearage) VALUES ('P0001', 'JOHN MATHEW', 'MR', 'M', 52)")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MR', 'MR')")
        TestDb.Exec("INSERT INTO users (us_code, usc_name) VALUES ('ADMN', 'ADMIN')")
        TestDb.Exec("INSERT INTO ipcounter (cn_code, cnc_desc) VALUES ('C1', 'IP CASH COUNTER')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR')")
        ' Cash 1500.50 plus card 2000 gives the total 3500.50. SearchResult later reports
        ' IRN_AMOUNT as 1500.5, while GetIpReceipt's IRN_AMOUNT column shows the total, 3500.5.
        Dim receipt As New ReceiptEntryDto With {
            .DMC_SLNO = "DB100", .DMC_TYPE = "D", .PT_NO = "P0001", .IRC_DESC = "FINAL SETTLEMENT", .IRN_AMOUNT = "1500.50", .IRN_CARD = "2000",
            .IRC_CARDNO = "4111", .IRN_TOTAL = "3500.50", .IRC_CANCEL = "N", .IRC_PATIENT = "P", .CN_CODE = "C1", .US_CODE = "ADMN", .IPC_MHCODE = "01"}

        Dim saved = New ReceiptEntryBLL().SaveIpReceipt(receipt)
        ' Must come after the save, because IRC_SLNO stays empty until SaveIpReceipt fills it in.
        Dim found As DataTable = New ReceiptEntryBLL().SearchResult(receipt.IRC_SLNO)
        Dim listed As DataTable = New ReceiptEntryBLL().GetIpReceipt("01", Date.Today, Date.Today)

        Assert.Equal("True", saved)
        Assert.Equal(year & "01000007", receipt.IRC_SLNO)
        Assert.Equal("000042", receipt.IR_NO)
        Assert.Equal(1, found.Rows.Count)
        Assert.Equal("DIS/100", found.Rows(0)("dm_no"))
        Assert.Equal("IP100", found.Rows(0)("IP_NO"))
        Assert.Equal(1500.5D, CDec(found.Rows(0)("IRN_AMOUNT")))
        Assert.Equal("IP CASH COUNTER", found.Rows(0)("cnname"))
        Assert.Equal("ANIL KUMAR", found.Rows(0)("doc_name"))
        ' The age text is built from ptn_yearage 52 followed by ' Years'.
        Assert.Equal("52 Years", found.Rows(0)("ptc_age"))
        Assert.Equal(1, listed.Rows.Count)
        Assert.Equal(3500.5D, CDec(listed.Rows(0)("IRN_AMOUNT")))
        ' Salutation alias MR becomes 'Mr.', and the upper-case stored name is shown in title case
        ' straight after it, with no space.
        Assert.Equal("Mr.John Mathew", listed.Rows(0)("ptc_ptname"))
    End Sub

    <Fact>
    Public Sub RefundOfAnAdvanceIsAddedToItsRefundedAmount()
        TestDb.StartPage()
        TestDb.Empty("ipreceipt", "ipadvance")
        TestDb.Exec("INSERT INTO ipadvance (ar_slno, ar_no, ip_no, arn_amount, ard_date) VALUES ('AR1', 'A7', 'IP1', 5000, $1)", Date.Today)
        Dim refund As New ReceiptEntryDto With {.DMC_SLNO = "AR1", .DMC_TYPE = "A", .PT_NO = "P0001", .IRN_BALANCE = "1200", .IRN_REFCARD = "300", .CN_CODE = "C1", .US_CODE = "ADMN", .IPC_MHCODE = "01"}

        Assert.Equal("True", New ReceiptEntryBLL().SaveIpReceipt(refund))

        ' The refunded amount is the cash balance plus the card refund: 1200 + 300 = 1500. The
        ' advance is looked up by its number A7, not by its serial AR1.
        Assert.Equal(1500D, CDec(New ReceiptEntryBLL().GetdataAdv("A7", "", Date.Today).Rows(0)("REFUNDAMNT")))
    End Sub

    <Fact>
    Public Sub InsurersCollectionAndPatientsReceiptAreReceivedOnTheDischargeBill()
        TestDb.StartPage()
        TestDb.Empty("ipreceipt", "disbillmast", "disbillpayeealloc", "opbillmast", "pbillmast", "billmast", "receiptmast", "patient", "salutation",
                     "recpcollectionmast", "recpcollectiondetl", "ins_claimstatus")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname, sa_code) VALUES ('P0001', 'JOHN MATHEW', 'MR')")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MR', 'MR')")
        TestDb.Exec("INSERT INTO disbillmast (dmc_slno, dm_no, dmd_date, ip_no, pt_no, cu_code, dmc_cacr, dmn_credit, dmn_finalcredit, dmn_finalptpayable, mh_code) " &
                    "VALUES ('DB100', 'DIS/100', now(), 'IP100', 'P0001', 'CU1', 'R', 5000, 5000, 1000, '01')")
        TestDb.Exec("INSERT INTO recpcollectionmast (rcc_slno, rc_no, cu_code, rcn_neft, rcn_balamt) VALUES ('RC1', '1', 'CU1', 3000, 3000)")
        ' Collection RC1 of 3000, received by NEFT from customer CU1, is allotted in full to bill
        ' DB100 under module IPC.
        Dim collection As New ReceiptBillDetailsDto With {.RecieptSlno = "RC1", .Modules = "IPC", .ReciepNo = "1", .RecieptDate = Date.Today, .BillSLNO = "DB100", .NetAmount = 3000,
            .paidamt = "3000", .PatientNo = "P0001", .IPNo = "IP100", .PatientName = "JOHN MATHEW", .CancelStatus = "N", .BillNo = "DIS/100", .BillDate = Date.Today,
            .EnterDate = Date.Now, .Remarks = "", .ClaimNo = "", .UserCode = "CU1"}
        Dim receipt As New ReceiptEntryDto With {.DMC_SLNO = "DB100", .DMC_TYPE = "R", .PT_NO = "P0001", .IRN_AMOUNT = "600", .CN_CODE = "C1", .US_CODE = "ADMN", .IPC_MHCODE = "01"}

        ' Only the return type is checked, not its value.
        Assert.IsType(Of Double)(New InsuranceBLL().InsertRecieptBillDetails(collection))
        Assert.Equal("True", New ReceiptEntryBLL().SaveIpReceipt(receipt))

        Dim bill = New IPAdmissionBLL().pendingbills(Date.Today, "P0001", Date.Today).Select("typ = 'IP'").Single()
        ' The insurer's 3000 leaves 5000 − 3000 = 2000 due, and the patient's 600 receipt leaves
        ' 1000 − 600 = 400 due, so each payer's money moves only its own columns.
        Assert.Equal({3000D, 2000D, 600D, 400D}, {CDec(bill("DMN_CRRECVD")), CDec(bill("crdue")), CDec(bill("DMN_CHRECVD")), CDec(bill("pattdue"))})
    End Sub

End Class
