' The tests here refund lines of OP receipt R1 with BillRefundBLL.SaveRecieptBillRefund and check
' refundreceiptmast, refundreceiptdetl, refundreqmast, receiptmast/receiptdetl and applog
' directly. PutReceipt seeds the receipt, the open request Q1 and one earlier refund. Line and
' Refund build the line and master DTOs the saves take. Every cancel test first saves with "S" and
' then passes the serial it returned into the cancel DTOs used with "D", so the two calls must run
' in that order.
Imports System.Collections.Generic
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' BillRefundBLL.SaveRecieptBillRefund ("S") refunds lines of an OP receipt: REFUNDRECEIPTMAST under
''' the next refund serial and number, a REFUNDRECEIPTDETL row per line (read back by
''' GetItemDetailssearch), and closes the refund request it was based on. Cancelling every line
''' ("D") cancels the refund, reopens the request and logs to APPLOG.
''' </summary>
Public Class BillRefundBLLTests

    ''' <summary>
    ''' Two-digit current year, so 2024 gives '24'. Refund serials are '01' + Yy + a six-digit
    ''' counter.
    ''' </summary>
    Private ReadOnly Yy As String = (Date.Now.Year Mod 100).ToString("00")

    Private Sub PutReceipt()
        TestDb.Empty("refundreceiptmast", "refundreceiptdetl", "refundreqmast", "receiptmast", "applog", "visitkey")
        TestDb.Exec("INSERT INTO receiptmast (rpc_slno, rp_no, bl_code, pt_no, rpc_cacr, mh_code) VALUES ('R1', '55', 'B1', 'P1', 'C', '01')")
        TestDb.Exec("INSERT INTO refundreqmast (rrc_slno, pt_no, rfc_type, mh_code) VALUES ('Q1', 'P1', 'OPR', '01')")
        ' The earlier refund has serial 000006 and number 41, so the next save should get 000007
        ' and 42.
        TestDb.Exec("INSERT INTO refundreceiptmast (rfc_slno, rf_no, bl_code, rfc_cacr, mh_code) VALUES ($1, '41', 'B1', 'C', '01')", "01" & Yy & "000006")
    End Sub

    ''' <summary>
    ''' One refund line against line RPC_CNT of receipt R1, with the same gross and net amount.
    ''' RFC_CANCEL holds the text "NULL" for a line that is not cancelled; the master built the same
    ''' way is read back as a database NULL.
    ''' </summary>
    Private Function Line(ByVal cnt As String, ByVal pdCode As String, ByVal amount As String) As BillRefundDto
        Return New BillRefundDto With {.RPN_GROAMT = amount, .RPN_NETAMT = amount, .RFD_DATE = New Date(2024, 6, 3, 11, 0, 0), .RPC_CNT = cnt, .RPC_SLNO = "R1",
                                       .PT_NO = "P1", .RPC_CODE = "LB", .PD_CODE = pdCode, .RFC_CANCEL = "NULL", .US_CODE = "ADMN", .MH_CODE = "01"}
    End Function

    ''' <summary>
    ''' Master for a 450 cash refund of receipt R1 at counter CN1, matching the two lines of 300 and
    ''' 150 used below.
    ''' </summary>
    Private Function Refund() As BillRefundDto
        Return New BillRefundDto With {.BL_CODE = "B1", .RFC_CACR = "C", .RPC_SLNO = "R1", .CN_CODE = "CN1", .RFN_GROAMT = "450", .RFN_NETAMT = "450",
                                       .RFN_CASH = "450", .RFC_CANCEL = "NULL", .US_CODE = "ADMN", .RFD_DATE = New Date(2024, 6, 3, 11, 0, 0), .MH_CODE = "01", .PT_NO = "P1"}
    End Function

    <Fact>
    Public Sub RefundIsWrittenUnderTheNextNumbersAndClosesItsRequest()
        TestDb.StartPage()
        PutReceipt()

        ' The last argument is the request serial already wrapped in SQL quotes. That is how Q1
        ' gets closed and linked to this refund.
        Dim slno = New BillRefundBLL().SaveRecieptBillRefund(New List(Of BillRefundDto) From {Line("1", "PD1", "300"), Line("2", "PD2", "150")}, Refund(), "", Nothing, "S", True, "'Q1'")
        Dim lines As DataTable = New BillRefundBLL().GetItemDetailssearch(slno)

        Assert.Equal("01" & Yy & "000007", slno)
        Dim mast = TestDb.Rows("SELECT rf_no, rfn_netamt, rfn_cash, rfd_date, rfc_cancel FROM refundreceiptmast WHERE rfc_slno = $1", slno).Rows(0)
        Assert.Equal("42", mast("rf_no"))
        Assert.Equal(450D, mast("rfn_netamt"))
        Assert.Equal(New Date(2024, 6, 3, 11, 0, 0), mast("rfd_date"))
        Assert.Equal(DBNull.Value, mast("rfc_cancel"))
        Assert.Equal(2, lines.Rows.Count)
        ' The two stored lines add up to 300 + 150 = 450, the master's net.
        Assert.Equal(450D, lines.Rows.Cast(Of DataRow).Sum(Function(r) CDec(r("RPN_NETAMT"))))
        Assert.Equal("R1", lines.Rows(0)("RPC_SLNO"))
        Dim request = TestDb.Rows("SELECT rfc_close, rfc_moduleconvslno FROM refundreqmast WHERE rrc_slno = 'Q1'").Rows(0)
        Assert.Equal("Y", request("rfc_close"))
        ' The closed request keeps the new refund's serial in rfc_moduleconvslno.
        Assert.Equal(slno, request("rfc_moduleconvslno"))
    End Sub

    <Fact>
    Public Sub CancellingEveryLineCancelsTheRefundAndReopensTheRequest()
        TestDb.StartPage()
        PutReceipt()
        Dim slno = New BillRefundBLL().SaveRecieptBillRefund(New List(Of BillRefundDto) From {Line("1", "PD1", "300")}, Refund(), "", Nothing, "S", True, "'Q1'")
        Dim cancelLine = Line("1", "PD1", "300")
        cancelLine.RFC_SLNO = slno
        cancelLine.RFC_CANCEL = "C"
        Dim cancelMast As New BillRefundDto With {.RFC_SLNO = slno, .RFC_CANCEL = "C", .RFC_CANREMARKS = "WRONG LINE", .BMC_CANUSCODE = "ADMN", .PT_NO = "P1"}
        Dim log As New ApplogDto With {.APC_MODULE = "OP", .APC_DOCNO = slno, .APC_TYPE = "Refund Cancel", .US_CODE = "ADMN", .apc_mhcode = "01", .APC_REASON = "WRONG LINE"}

        ' Only the master serial, cancel flag, remarks and cancelling user are given for the
        ' cancel; "D" returns "1" on success.
        Dim result = New BillRefundBLL().SaveRecieptBillRefund(New List(Of BillRefundDto) From {cancelLine}, cancelMast, "", log, "D")

        Assert.Equal("1", result)
        Dim mast = TestDb.Rows("SELECT rfc_cancel, rfc_canremarks, bmc_canuscode FROM refundreceiptmast WHERE rfc_slno = $1", slno).Rows(0)
        Assert.Equal("C", mast("rfc_cancel"))
        Assert.Equal("WRONG LINE", mast("rfc_canremarks"))
        ' The single line is marked 'C' as well as the master.
        Assert.Equal("C", TestDb.Rows("SELECT rfc_cancel FROM refundreceiptdetl WHERE rfc_slno = $1", slno).Rows(0)(0))
        ' With its only refund cancelled, request Q1 is open again ('N').
        Assert.Equal("N", TestDb.Rows("SELECT rfc_close FROM refundreqmast WHERE rrc_slno = 'Q1'").Rows(0)(0))
        Assert.Equal("Refund Cancel", TestDb.Rows("SELECT apc_type FROM applog WHERE apc_docno = $1", slno).Rows(0)(0))
    End Sub

    <Fact>
    Public Sub CancellingOneLineOfTwoKeepsTheRefund()
        TestDb.StartPage()
        PutReceipt()
        Dim slno = New BillRefundBLL().SaveRecieptBillRefund(New List(Of BillRefundDto) From {Line("1", "PD1", "300"), Line("2", "PD2", "150")}, Refund(), "", Nothing, "S", True, "'Q1'")
        Dim cancelLine = Line("1", "PD1", "300")
        cancelLine.RFC_SLNO = slno
        cancelLine.RFC_CANCEL = "C"
        Dim cancelMast As New BillRefundDto With {.RFC_SLNO = slno, .RFC_CANCEL = "C", .RFC_CANREMARKS = "WRONG LINE", .BMC_CANUSCODE = "ADMN", .PT_NO = "P1"}
        Dim log As New ApplogDto With {.APC_MODULE = "OP", .APC_DOCNO = slno, .APC_TYPE = "Refund Cancel", .US_CODE = "ADMN", .apc_mhcode = "01", .APC_REASON = "WRONG LINE"}

        Dim result = New BillRefundBLL().SaveRecieptBillRefund(New List(Of BillRefundDto) From {cancelLine}, cancelMast, "", log, "D")

        Assert.Equal("1", result)
        Assert.Equal(DBNull.Value, TestDb.Rows("SELECT rfc_cancel FROM refundreceiptmast WHERE rfc_slno = $1", slno).Rows(0)(0))
        Assert.Equal("Y", TestDb.Rows("SELECT rfc_close FROM refundreqmast WHERE rrc_slno = 'Q1'").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub RefundIsTakenOffTheReceiptAndItsLinesUntilItIsCancelled()
        TestDb.StartPage()
        PutReceipt()
        TestDb.Empty("receiptdetl", "prodescription", "progroup", "procategory", "doctor_multi")
        ' Receipt R1 totals 1000: its lines are 600 and 400.
        TestDb.Exec("UPDATE receiptmast SET rpn_netamt = 1000")
        TestDb.Exec("INSERT INTO receiptdetl (rpc_slno, rpc_cnt, pd_code, do_code, mh_code, rpn_netamt) VALUES ('R1', '1', 'PD1', 'D1', '01', 600), ('R1', '2', 'PD2', 'D1', '01', 400)")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc, pg_code) VALUES ('PD1', 'ECG', 'G1'), ('PD2', 'ECHO', 'G1')")
        TestDb.Exec("INSERT INTO progroup (pg_code, pc_code) VALUES ('G1', 'C1')")
        TestDb.Exec("INSERT INTO procategory (pc_code) VALUES ('C1')")
        TestDb.Exec("INSERT INTO doctor_multi (do_code, mh_code) VALUES ('D1', '01')")
        Dim opRefund = Refund()
        ' With RFC_CACR 'O' the save also writes the refunded amounts back onto the receipt
        ' (rpn_refundop) and its lines (rpn_oprefund), as refundedOp shows. This save passes no
        ' request serial.
        opRefund.RFC_CACR = "O"
        ' For each receipt line in RPC_CNT order, gives "net left/receipt amount pending".
        Dim left = Function() New BillRefundBLL().GetItemDetails("R1", "").Rows.Cast(Of DataRow).OrderBy(Function(r) CStr(r("RPC_CNT"))).Select(Function(r) r("RPN_NETAMT") & "/" & r("PENDINGAMOUNT")).ToArray()
        Dim refundedOp = Function() TestDb.Rows("SELECT m.rpn_refundop || '/' || string_agg(d.rpn_oprefund::text, '/' ORDER BY d.rpc_cnt) FROM receiptmast m JOIN receiptdetl d USING (rpc_slno) GROUP BY m.rpn_refundop").Rows(0)(0)

        Dim slno = New BillRefundBLL().SaveRecieptBillRefund(New List(Of BillRefundDto) From {Line("1", "PD1", "300"), Line("2", "PD2", "150")}, opRefund, "", Nothing, "S")

        ' After refunding 300 and 150: line nets are 600 - 300 = 300 and 400 - 150 = 250, and the
        ' receipt's pending amount is 1000 - 450 = 550.
        Assert.Equal({"300/550", "250/550"}, left())
        Assert.Equal("450/300/150", refundedOp())
        ' The cancel lines carry only the refund serial, the line count and 'C'. That is enough to
        ' undo both lines.
        Dim cancel = {"1", "2"}.Select(Function(cnt) New BillRefundDto With {.RFC_SLNO = slno, .RPC_CNT = cnt, .RFC_CANCEL = "C"}).ToList()
        Dim log As New ApplogDto With {.APC_MODULE = "OP", .APC_DOCNO = slno, .APC_TYPE = "Refund Cancel", .US_CODE = "ADMN", .apc_mhcode = "01"}
        Assert.Equal("1", New BillRefundBLL().SaveRecieptBillRefund(cancel, New BillRefundDto With {.RFC_SLNO = slno, .RFC_CANCEL = "C", .PT_NO = "P1"}, "", log, "D"))
        ' After the cancel, the line and receipt amounts are back to their original 600, 400 and
        ' 1000.
        Assert.Equal({"600/1000", "400/1000"}, left())
        Assert.Equal("0/0/0", refundedOp())
    End Sub

    <Fact>
    Public Sub LinesWithoutADoctorOfTheHospitalCanStillBeRefunded()
        TestDb.StartPage()
        PutReceipt()
        TestDb.Empty("receiptdetl", "prodescription", "progroup", "procategory", "doctor_multi")
        ' Line PD2 has no doctor.
        TestDb.Exec("INSERT INTO receiptdetl (rpc_slno, rpc_cnt, pd_code, do_code, mh_code, rpn_netamt) VALUES ('R1', '1', 'PD1', 'D1', '01', 600), ('R1', '2', 'PD2', NULL, '01', 400)")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc, pg_code) VALUES ('PD1', 'ECG', 'G1'), ('PD2', 'ECHO', 'G1')")
        TestDb.Exec("INSERT INTO progroup (pg_code, pc_code) VALUES ('G1', 'C1')")
        TestDb.Exec("INSERT INTO procategory (pc_code) VALUES ('C1')")
        ' Doctor D1 is tied only to hospital '02', not to the receipt's '01'.
        TestDb.Exec("INSERT INTO doctor_multi (do_code, mh_code) VALUES ('D1', '02')")

        Dim lines As DataTable = New BillRefundBLL().GetItemDetails("R1", "")

        ' Both lines are still listed: neither PD1, whose doctor belongs to another hospital, nor
        ' PD2, which has no doctor, is dropped.
        Assert.Equal({"ECG", "ECHO"}, lines.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("PDC_DESC"))).OrderBy(Function(x) x).ToArray())
    End Sub

End Class
