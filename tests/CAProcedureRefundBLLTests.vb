' Seeds one cash bill for a single ECG procedure and refunds 450 of its 500 through the shared
' SaveRefund helper. It then checks what the refund readers, the cancel call and the bill refund
' screen's pending amount make of that refund. SaveRefund empties and refills every table it
' touches, so each test starts from the same bill R1. The helper returns the refund serial that
' the later calls take. The third test adds rows to tables the helper leaves alone before calling
' it, and alters the bill only after it, since the helper would wipe those changes.
Imports System.Collections.Generic
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' CAProcedureRefundBLL.SaveProcedureBillRefund refunds procedures of a care desk bill under the
''' refund serial and number the page takes from CAProcedureBillingBLL (REFUNDRECEIPTMAST and a
''' REFUNDRECEIPTDETL row per procedure); CA_GetRefundBillMaster/Details show it with the bill it
''' refunds. CA_RefundBillCancel marks the refund and its lines cancelled.
''' </summary>
Public Class CAProcedureRefundBLLTests

    ''' <summary>
    ''' Fixed timestamp shared by the refund and its line, so the master's RFD_DATE can be compared
    ''' for exact equality after the round trip.
    ''' </summary>
    Private ReadOnly Refunded As New Date(2024, 6, 6, 10, 15, 0)

    Private Function SaveRefund() As String
        TestDb.Empty("receiptmast", "refundreceiptmast", "refundreceiptdetl", "patient", "salutation", "doctor", "prodescription", "prodescription_multi")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR')")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MR', 'Mr.')")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname, sa_code) VALUES ('P1', 'JOHN MATHEW', 'MR')")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc) VALUES ('PD1', 'ECG')")
        TestDb.Exec("INSERT INTO prodescription_multi (pd_code, mh_code) VALUES ('PD1', '01')")
        ' The bill being refunded: serial R1 carries bill number 18, which the master reader must
        ' return as rp_no beside the refund's own number.
        TestDb.Exec("INSERT INTO receiptmast (rpc_slno, rp_no, bl_code, rpc_cacr, pt_no, do_code, rpd_date, mh_code) VALUES ('R1', '18', 'PB', 'C', 'P1', 'D001', '2024-06-05 15:40', '01')")
        Dim billing As New CAProcedureBillingBLL()
        ' Serial and number come from the billing side before the save; the first number for PB/C
        ' is expected to be 1. Net 450 is gross 500 less the 50 discount, all paid back as cash.
        Dim refund As New CAProcedureRefundDto With {.BL_CODE = "PB", .RFC_CACR = "C", .RFC_SLNO = billing.GetProcedurRefundSlno(), .RF_NO = billing.GetProcedurRefundno("PB", "C"),
            .RPC_SLNO = "R1", .CN_CODE = "CN1", .RFN_GROAMT = 500, .RFN_NETAMT = 450, .RFN_DISAMT = 50, .RFN_CASH = 450, .RFC_CHQNO = "004512", .RFC_PATIENT = "Y", .RFC_CANCEL = "N",
            .US_CODE = "ADMN", .RFD_DATE = Refunded, .RFC_PATPAYONLY = "N", .MH_CODE = "01"}
        ' RFC_SLNO is copied from the master so the line is filed under the same refund; RPC_SLNO
        ' and PD_CODE tie it back to bill R1 and its ECG procedure.
        Dim lines As New List(Of CAProcedureRefundDetailsDto) From {
            New CAProcedureRefundDetailsDto With {.RPN_GROAMT = 500, .RPN_DISAMT = 50, .RPN_NETAMT = 450, .RFD_DATE = Refunded, .RFC_SLNO = refund.RFC_SLNO, .RPC_CNT = "1",
                                                  .RPC_SLNO = "R1", .PT_NO = "P1", .RPC_CODE = "PR", .DO_CODE = "D001", .PD_CODE = "PD1", .RFC_CANCEL = "N", .US_CODE = "ADMN",
                                                  .RPC_SCHEME = "N", .MH_CODE = "01"}}
        Return New CAProcedureRefundBLL().SaveProcedureBillRefund(refund, lines)
    End Function

    <Fact>
    Public Sub RefundIsSavedUnderItsNumbersAndShownWithTheBill()
        TestDb.StartPage()

        Dim slno = SaveRefund()
        Dim master As DataTable = New CAProcedureRefundBLL().CA_GetRefundBillMaster(slno)
        Dim lines As DataTable = New CAProcedureRefundBLL().CA_GetRefundBillDetails(slno)

        ' Hospital 01, today's two-digit year and 000001; with today in 2024 this reads
        ' 0124000001.
        Assert.Equal("01" & Date.Today.ToString("yy") & "000001", slno)
        Assert.Equal(1, master.Rows.Count)
        Assert.Equal("1", master.Rows(0)("RF_NO"))
        Assert.Equal("18", master.Rows(0)("rp_no"))
        Assert.Equal(450D, CDec(master.Rows(0)("RFN_NETAMT")))
        Assert.Equal(Refunded, master.Rows(0)("RFD_DATE"))
        Assert.Equal("JOHN MATHEW", master.Rows(0)("ptc_name"))
        Assert.Equal(450D, CDec(master.Rows(0)("rpn_noninsred")))
        Assert.Equal("004512", TestDb.Rows("SELECT rfc_chqno FROM refundreceiptmast WHERE rfc_slno = $1", slno).Rows(0)(0))
        Assert.Equal(1, lines.Rows.Count)
        Assert.Equal("ECG", lines.Rows(0)("PDC_DESC"))
        Assert.Equal(50D, CDec(lines.Rows(0)("RPN_DISAMT")))
    End Sub

    <Fact>
    Public Sub CancelledRefundIsMarkedWithItsLines()
        TestDb.StartPage()
        Dim slno = SaveRefund()

        Assert.True(New CAProcedureRefundBLL().CA_RefundBillCancel(slno))

        Assert.Equal("C", TestDb.Rows("SELECT rfc_cancel FROM refundreceiptmast WHERE rfc_slno = $1", slno).Rows(0)(0))
        Assert.Equal("C", TestDb.Rows("SELECT rfc_cancel FROM refundreceiptdetl WHERE rfc_slno = $1", slno).Rows(0)(0))
    End Sub

    <Fact>
    Public Sub RefundIsTakenOffWhatTheBillLeavesToRefundUntilItIsCancelled()
        TestDb.StartPage()
        ' SaveRefund does not empty these tables, so they are cleared and filled here before it
        ' runs.
        TestDb.Empty("receiptdetl", "progroup", "procategory", "doctor_multi")
        TestDb.Exec("INSERT INTO receiptdetl (rpc_slno, rpc_cnt, pd_code, do_code, mh_code, rpn_netamt) VALUES ('R1', '1', 'PD1', 'D001', '01', 500)")
        TestDb.Exec("INSERT INTO progroup (pg_code, pc_code) VALUES ('G1', 'C1')")
        TestDb.Exec("INSERT INTO procategory (pc_code) VALUES ('C1')")
        TestDb.Exec("INSERT INTO doctor_multi (do_code, mh_code) VALUES ('D001', '01')")
        Dim slno = SaveRefund()
        ' Done after SaveRefund, which empties prodescription and receiptmast and re-inserts them
        ' without a group or a net amount.
        TestDb.Exec("UPDATE prodescription SET pg_code = 'G1'")
        TestDb.Exec("UPDATE receiptmast SET rpn_netamt = 1000")
        Dim pending = Function() CDec(New BillRefundBLL().GetItemDetails("R1", "").Rows(0)("PENDINGAMOUNT"))

        ' Pending is the bill's 1000 net less the 450 refunded: 550. Once the refund is cancelled
        ' it no longer counts, and the full 1000 comes back.
        Assert.Equal(550D, pending())
        Assert.True(New CAProcedureRefundBLL().CA_RefundBillCancel(slno))
        Assert.Equal(1000D, pending())
    End Sub

End Class
