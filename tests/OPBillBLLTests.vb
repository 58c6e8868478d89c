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
''' </summary>
Public Class OPBillBLLTests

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
        TestDb.Exec("INSERT INTO receiptmast (rpc_slno, rp_no, bl_code, rpc_cacr, mh_code) VALUES ('0125000007', '19', 'B1', 'C', '01')")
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
        Dim rows = loaded.Rows.Cast(Of DataRow).OrderBy(Function(r) CStr(r("RPC_CNT"))).ToArray()
        Assert.Equal({"ECG", "DRESSING"}, rows.Select(Function(r) CStr(r("PDC_DESC"))).ToArray())
        Assert.Equal({"93000 (ECG)", Nothing}, rows.Select(Function(r) If(IsDBNull(r("PDC_ALIAS")), Nothing, CStr(r("PDC_ALIAS")))).ToArray())
        Assert.Equal({"1", "2"}, rows.Select(Function(r) CStr(r("RPC_CNT"))).ToArray())
        Assert.Equal({400D, 200D}, rows.Select(Function(r) CDec(r("RPN_NETAMT"))).ToArray())
        Assert.Equal({"20", "ANIL KUMAR", "N"}, {rows(0)("RP_NO"), rows(0)("DOC_NAME"), rows(0)("BILLED")})
        Assert.Equal({600D, 650D, 50D}, {rows(0)("NETAMT"), rows(0)("GROAMT"), rows(0)("DISAMT")})
        Assert.Equal("Y", TestDb.Rows("SELECT vsd_billgenerated FROM visitkey WHERE vsc_slno = 'VK1'").Rows(0)(0))
    End Sub

End Class
