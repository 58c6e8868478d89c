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
        TestDb.Exec("INSERT INTO receiptmast (rpc_slno, rp_no, bl_code, rpc_cacr, mh_code) VALUES ($1, '17', 'PB', 'C', '01')", "01" & yy & "000003")
        Dim billDate As New Date(2024, 6, 5, 15, 40, 0)
        Dim bill As New CAProcedureBillingDto With {.BL_CODE = "PB", .RpcType = "P", .PtNo = "P1", .SaCode = "MR", .PtcName = "JOHN MATHEW", .RPCCACR = "C",
            .DO_CODE = "D001", .RPN_GROAMT = 700, .RPN_DISAMT = 50, .RPN_NETAMT = 650, .RPN_PTPAYABLE = 650, .RPN_CASH = 650, .RPD_DATE = billDate,
            .RPC_ENT = "B", .CN_CODE = "CN1", .RPC_PATIENT = "Y", .RPC_CANCEL = "N", .MH_CODE = "01"}
        Dim lines As New List(Of CAProcedureBillDetlsDto) From {
            New CAProcedureBillDetlsDto With {.PD_CODE = "PD1", .DO_CODE = "D001", .RPN_QTY = 1, .RPN_RATE = 500, .RPN_DISAMT = 50, .RPN_NETAMT = 450, .RPN_GROAMT = 500,
                                              .RPD_DATE = billDate, .RPC_CNT = "1", .RPC_CACR = "C", .RPC_CODE = "PR", .BL_CODE = "PB", .RPC_SCHEME = "N", .MH_CODE = "01"},
            New CAProcedureBillDetlsDto With {.PD_CODE = "PD2", .DO_CODE = "D001", .RPN_QTY = 2, .RPN_RATE = 100, .RPN_NETAMT = 200, .RPN_GROAMT = 200,
                                              .RPD_DATE = billDate, .RPC_CNT = "2", .RPC_CACR = "C", .RPC_CODE = "PR", .BL_CODE = "PB", .RPC_SCHEME = "N", .MH_CODE = "01"}}

        Dim slno = New CAProcedureBillingBLL().SaveProcedureBill(bill, lines)
        Dim shown As DataTable = New CAProceduresBLL().GetPatientBillMaster(slno)

        Assert.Equal("01" & yy & "000004", slno)
        Assert.Equal(1, shown.Rows.Count)
        Assert.Equal("18", shown.Rows(0)("RP_NO"))
        Assert.Equal(650D, CDec(shown.Rows(0)("RPN_NETAMT")))
        Assert.Equal(billDate, shown.Rows(0)("RPD_DATE"))
        Assert.Equal("ANIL KUMAR", shown.Rows(0)("DOC_NAME"))
        Assert.Equal("CARE DESK", shown.Rows(0)("CNC_DESC"))
        Assert.Equal("ADMN", shown.Rows(0)("US_CODE"))
        Assert.Equal(650D, CDec(shown.Rows(0)("rpn_noninsred")))
        Dim detail = TestDb.Rows("SELECT pd_code, rpn_qty, rpn_netamt, rp_no, pt_no FROM receiptdetl WHERE rpc_slno = $1 ORDER BY rpc_cnt", slno).Rows
        Assert.Equal({"PD1", "PD2"}, detail.Cast(Of DataRow).Select(Function(r) CStr(r("pd_code"))).ToArray())
        Assert.Equal(2D, detail(1)("rpn_qty"))
        Assert.Equal("18", detail(0)("rp_no"))
        Assert.Equal("P1", detail(1)("pt_no"))
    End Sub

End Class
