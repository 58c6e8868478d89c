' Covers the medicine-return request: saving a request with its lines and reading the admission's
' latest one back, then cancelling lines until the request itself is cancelled. The serial prefix
' is built from the hospital code and the current year, so the expected values follow the date the
' tests run.
Imports System.Collections.Generic
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' NSMedRefundReqBLL.SaveMedRefundReq writes a ward's medicine return request (MRETREQMAST with
''' its lines in MRETREQDETL), numbered after the hospital's last one; LoadMedRefundRequestList
''' reads the admission's latest request back with the item names.
''' </summary>
Public Class NSMedRefundReqBLLTests

    <Fact>
    Public Sub RequestIsNumberedAfterTheLastAndReadBack()
        TestDb.StartPage()
        TestDb.Empty("mretreqmast", "mretreqdetl", "meddesc")
        ' The prefix is hospital 01 followed by the two-digit year, for example 0124 in 2024, and
        ' a six-digit counter follows it.
        Dim prefix = "01" & (Date.Now.Year Mod 100).ToString("00")
        ' The last request has counter 000004 and number 000007. The save must continue both, to
        ' 000005 and 000008.
        TestDb.Exec("INSERT INTO mretreqmast (mrq_slno, mrq_no, ip_no, mh_code) VALUES ($1, '000007', 'IP0001', '01')", prefix & "000004")
        TestDb.Exec("INSERT INTO meddesc (it_code, itc_desc) VALUES ('M001', 'PARACETAMOL 500MG'), ('M002', 'AMOXICILLIN 250MG')")
        Dim request As New NSMedRefundReqMastDto With {
            .PT_NO = "P0001", .IPNO = "IP0001", .DO_CODE = "D001", .US_CODE = "ADMN", .PH_CODE = "PH1", .BD_CODE = "B01",
            .ReqBy = "NURSE ANU", .NETAMT = 37.5, .Remarks = "DISCHARGED",
            .NsMedReqList = New List(Of NSMedRefundReqDto) From {
                New NSMedRefundReqDto With {.IT_CODE = "M002", .BMC_SLNO = "B100", .DOCTYPE = "PI", .ITC_SLNO = "1", .DOCNO = "D10", .BATCHNO = "AX1", .MRP = "25", .ReqQty = 1, .MRNAMT = 25},
                New NSMedRefundReqDto With {.IT_CODE = "M001", .BMC_SLNO = "B100", .DOCTYPE = "PI", .ITC_SLNO = "2", .DOCNO = "D11", .BATCHNO = "PC9", .MRP = "2.5", .ReqQty = 5, .MRNAMT = 12.5}}}

        Assert.True(New NSMedRefundReqBLL().SaveMedRefundReq(request, "01"))

        Dim lines As DataTable = New NSMedRefundReqBLL().LoadMedRefundRequestList("IP0001")
        ' Lines come back as M002 then M001, the order they were sent in, with names taken from
        ' meddesc.
        Assert.Equal({"AMOXICILLIN 250MG", "PARACETAMOL 500MG"}, lines.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("ITC_DESC"))).ToArray())
        Assert.Equal(prefix & "000005", lines.Rows(0)("MRQ_SLNO"))
        ' The quantities 1 and 5 are read back as decimals.
        Assert.Equal({1D, 5D}, lines.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("MRN_QTY"))).ToArray())
        Assert.Equal(12.5D, lines.Rows(1)("MRN_AMOUNT"))
        Dim master = TestDb.Rows("SELECT mrq_no, pt_no, ph_code, mrn_netamt, mrc_cancel FROM mretreqmast WHERE mrq_slno = $1", prefix & "000005")
        ' mrq_no advances separately from the serial: 000007 becomes 000008.
        Assert.Equal({"000008", "P0001", "PH1"}, {master.Rows(0)(0), master.Rows(0)(1), master.Rows(0)(2)})
        Assert.Equal(37.5D, master.Rows(0)(3))
        ' A new request has no cancel mark.
        Assert.IsType(Of DBNull)(master.Rows(0)(4))
    End Sub

    <Fact>
    Public Sub RequestIsCancelledOnlyWhenItsLastLineIsCancelled()
        TestDb.StartPage()
        TestDb.Empty("mretreqmast", "mretreqdetl")
        TestDb.Exec("INSERT INTO mretreqmast (mrq_slno, mrq_no, ip_no, mh_code) VALUES ('0124000001', '000001', 'IP0001', '01')")
        TestDb.Exec("INSERT INTO mretreqdetl (mrq_slno, it_code, bmc_slno) VALUES ('0124000001', 'M001', 'B100'), ('0124000001', 'M002', 'B100')")

        ' Cancelling a line deletes its detail row. With one line still left, the master stays
        ' uncancelled.
        Assert.True(New NSMedRefundReqBLL().CancelRefundRequest("0124000001", "M001"))
        Assert.IsType(Of DBNull)(TestDb.Rows("SELECT mrc_cancel FROM mretreqmast").Rows(0)(0))
        ' This call passes bmc_slno B100 as the third argument. Once the last line is gone, the
        ' master is marked Y.
        Assert.True(New NSMedRefundReqBLL().CancelRefundRequest("0124000001", "M002", "B100"))

        ' Cancelled lines are removed, not flagged: no detail rows remain.
        Assert.Equal(0L, TestDb.Rows("SELECT count(*) FROM mretreqdetl").Rows(0)(0))
        Assert.Equal("Y", TestDb.Rows("SELECT mrc_cancel FROM mretreqmast").Rows(0)(0))
    End Sub

End Class
