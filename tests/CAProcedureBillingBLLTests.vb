' Saves procedure bills through CAProcedureBillingBLL and checks what lands in RECEIPTMAST and
' RECEIPTDETL: numbering on a new bill, the lines' patient and the discount balance after an edit,
' and which bills a counter cancel reaches. SaveProcedureBill returns the new serial, which the
' edit and the read-back both use to find the bill.
Imports System.Collections.Generic
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' CAProcedureBillingBLL.SaveProcedureBill: a care desk procedure bill is written as RECEIPTMAST
''' under the series' next receipt number and the year's next serial, with a RECEIPTDETL row per
''' procedure; the bill is read back by its serial (CAProceduresBLL.GetPatientBillMaster, as the
''' bill pages do).
''' </summary>
Public Class CAProcedureBillingBLLTests

    <Fact>
    Public Sub ProcedureBillIsSavedUnderTheNextNumbersAndReadBack()
        TestDb.StartPage()
        TestDb.Empty("receiptmast", "receiptdetl", "patient", "doctor", "opcounter")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR')")
        TestDb.Exec("INSERT INTO opcounter (cn_code, cnc_desc) VALUES ('CN1', 'CARE DESK')")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname, ptc_pttype) VALUES ('P1', 'JOHN MATHEW', 'GN')")
        Dim yy = Date.Today.ToString("yy")
        ' An existing receipt with counter 000003 and number 17 in series PB makes the new bill's
        ' serial end in 000004 and its number 18.
        TestDb.Exec("INSERT INTO receiptmast (rpc_slno, rp_no, bl_code, rpc_cacr, mh_code) VALUES ($1, '17', 'PB', 'C', '01')", "01" & yy & "000003")
        Dim billDate As New Date(2024, 6, 5, 15, 40, 0)
        ' Gross 700 less discount 50 gives net 650, all in cash; the two lines also sum to 650
        ' net.
        Dim bill As New CAProcedureBillingDto With {.BL_CODE = "PB", .RpcType = "P", .PtNo = "P1", .SaCode = "MR", .PtcName = "JOHN MATHEW", .RPCCACR = "C",
            .DO_CODE = "D001", .RPN_GROAMT = 700, .RPN_DISAMT = 50, .RPN_NETAMT = 650, .RPN_PTPAYABLE = 650, .RPN_CASH = 650, .RPD_DATE = billDate,
            .RPC_ENT = "B", .CN_CODE = "CN1", .RPC_PATIENT = "Y", .RPC_CANCEL = "N", .MH_CODE = "01"}
        ' PD1 is 1 × 500 less 50, giving 450; PD2 is 2 × 100 with no discount, giving 200.
        Dim lines As New List(Of CAProcedureBillDetlsDto) From {
            New CAProcedureBillDetlsDto With {.PD_CODE = "PD1", .DO_CODE = "D001", .RPN_QTY = 1, .RPN_RATE = 500, .RPN_DISAMT = 50, .RPN_NETAMT = 450, .RPN_GROAMT = 500,
                                              .RPD_DATE = billDate, .RPC_CNT = "1", .RPC_CACR = "C", .RPC_CODE = "PR", .BL_CODE = "PB", .RPC_SCHEME = "N", .MH_CODE = "01"},
            New CAProcedureBillDetlsDto With {.PD_CODE = "PD2", .DO_CODE = "D001", .RPN_QTY = 2, .RPN_RATE = 100, .RPN_NETAMT = 200, .RPN_GROAMT = 200,
                                              .RPD_DATE = billDate, .RPC_CNT = "2", .RPC_CACR = "C", .RPC_CODE = "PR", .BL_CODE = "PB", .RPC_SCHEME = "N", .MH_CODE = "01"}}

        Dim slno = New CAProcedureBillingBLL().SaveProcedureBill(bill, lines)
        ' The bill is read through CAProceduresBLL, a different class, by the returned serial.
        Dim shown As DataTable = New CAProceduresBLL().GetPatientBillMaster(slno)

        Assert.Equal("01" & yy & "000004", slno)
        Assert.Equal(1, shown.Rows.Count)
        Assert.Equal("18", shown.Rows(0)("RP_NO"))
        Assert.Equal(650D, CDec(shown.Rows(0)("RPN_NETAMT")))
        Assert.Equal(billDate, shown.Rows(0)("RPD_DATE"))
        Assert.Equal("ANIL KUMAR", shown.Rows(0)("DOC_NAME"))
        Assert.Equal("CARE DESK", shown.Rows(0)("CNC_DESC"))
        ' The DTO sets no user code, yet ADMN is expected on the bill.
        Assert.Equal("ADMN", shown.Rows(0)("US_CODE"))
        ' rpn_noninsred is expected to equal the net 650.
        Assert.Equal(650D, CDec(shown.Rows(0)("rpn_noninsred")))
        Dim detail = TestDb.Rows("SELECT pd_code, rpn_qty, rpn_netamt, rp_no, pt_no FROM receiptdetl WHERE rpc_slno = $1 ORDER BY rpc_cnt", slno).Rows
        Assert.Equal({"PD1", "PD2"}, detail.Cast(Of DataRow).Select(Function(r) CStr(r("pd_code"))).ToArray())
        Assert.Equal(2D, detail(1)("rpn_qty"))
        ' The master's receipt number and patient are expected on each detail line, though the
        ' line DTOs set neither.
        Assert.Equal("18", detail(0)("rp_no"))
        Assert.Equal("P1", detail(1)("pt_no"))
    End Sub


    ''' <summary>
    ''' Builds a one-unit line whose net is the amount less its discount, with scheme as the line's
    ''' RPC_SCHEME flag.
    ''' </summary>
    Private Function Line(ByVal pdCode As String, ByVal cnt As String, ByVal amount As Decimal, ByVal discount As Decimal, ByVal scheme As String) As CAProcedureBillDetlsDto
        Return New CAProcedureBillDetlsDto With {.PD_CODE = pdCode, .DO_CODE = "D001", .RPN_QTY = 1, .RPN_RATE = amount, .RPN_DISAMT = discount, .RPN_NETAMT = amount - discount,
            .RPN_GROAMT = amount, .RPD_DATE = New Date(2024, 6, 5, 15, 40, 0), .RPC_CNT = cnt, .RPC_CACR = "C", .RPC_CODE = "PR", .BL_CODE = "PB", .RPC_SCHEME = scheme, .MH_CODE = "01"}
    End Function

    <Fact>
    Public Sub EditedBillKeepsItsPatientOnTheLinesAndBooksOnlyTheChangeOfItsOwnDiscount()
        TestDb.StartPage()
        TestDb.Empty("receiptmast", "receiptdetl", "patient")
        ' The patient starts with a discount balance of 1000.
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname, disc_bal) VALUES ('P1', 'JOHN MATHEW', 1000)")
        ' The bill discount 80 is the sum of the lines' 50 and 30.
        Dim bill As New CAProcedureBillingDto With {.BL_CODE = "PB", .RpcType = "P", .PtNo = "P1", .RPCCACR = "C", .DO_CODE = "D001", .RPN_GROAMT = 700, .RPN_DISAMT = 80,
            .RPN_NETAMT = 620, .RPD_DATE = New Date(2024, 6, 5, 15, 40, 0), .CN_CODE = "CN1", .RPC_PATIENT = "Y", .RPC_CANCEL = "N", .MH_CODE = "01"}
        ' The patient number is also passed as the third argument.
        Dim slno = New CAProcedureBillingBLL().SaveProcedureBill(bill, New List(Of CAProcedureBillDetlsDto) From {Line("PD1", "1", 500, 50, "N"), Line("PD2", "2", 200, 30, "Y")}, "P1")
        Dim rpNo = CStr(TestDb.Rows("SELECT rp_no FROM receiptmast WHERE rpc_slno = $1", slno).Rows(0)(0))
        ' The edit raises PD1's discount to 60 and PD2's to 40, 100 in all.
        bill.RPN_DISAMT = 100

        Call New CAProcedureBillingBLL().UpdateProcedureBill(bill, New List(Of CAProcedureBillDetlsDto) From {Line("PD1", "1", 500, 60, "N"), Line("PD2", "2", 200, 40, "Y")}, rpNo, slno, "P1")

        ' 940 is 1000 less 60, the edited discount of PD1, the only line with scheme 'N'; neither
        ' the bill's 100 nor the scheme line's 40 is taken off the balance.
        Assert.Equal(940D, CDec(TestDb.Rows("SELECT disc_bal FROM patient WHERE pt_no = 'P1'").Rows(0)(0)))
        ' After the edit the lines still carry P1.
        Assert.Equal({"P1", "P1"}, TestDb.Rows("SELECT pt_no FROM receiptdetl WHERE rpc_slno = $1 ORDER BY rpc_cnt", slno).Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray())
    End Sub

    <Fact>
    Public Sub CancellingThePatientsBillsAtTheCounterCancelsTheirLines()
        TestDb.StartPage()
        TestDb.Empty("receiptmast", "receiptdetl", "applog")
        ' S1 and S2 are P1's bills at CN1; S3 is P2's.
        TestDb.Exec("INSERT INTO receiptmast (rpc_slno, rp_no, pt_no, cn_code, mh_code) VALUES ('S1', '5', 'P1', 'CN1', '01'), ('S2', '6', 'P1', 'CN1', '01'), ('S3', '9', 'P2', 'CN1', '01')")
        TestDb.Exec("INSERT INTO receiptdetl (rpc_slno, rp_no, rpc_cnt, pd_code) VALUES ('S1', '5', '1', 'PD1'), ('S2', '6', '1', 'PD1'), ('S3', '9', '1', 'PD2')")
        Dim cancel As New CAProcedureBillingDto With {.PtNo = "P1", .CN_CODE = "CN1", .RPC_SLNO = "S1", .RP_NO = "5", .RPD_DATE = New Date(2024, 6, 5)}
        Dim cancelled = Function() TestDb.Rows("SELECT rp_no FROM receiptdetl WHERE rpc_cancel = 'C' ORDER BY rp_no").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray()

        ' With serial S1 set, only bill 5's line is cancelled.
        Assert.True(New CAProcedureBillingBLL().CancelBills(cancel))
        Assert.Equal({"5"}, cancelled())
        ' A blank serial widens the cancel to every bill of P1 at CN1, adding bill 6, while P2's
        ' bill 9 stays as it was.
        cancel.RPC_SLNO = ""
        Assert.True(New CAProcedureBillingBLL().CancelBills(cancel))
        Assert.Equal({"5", "6"}, cancelled())
    End Sub

End Class
