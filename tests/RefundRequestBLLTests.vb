' Request builds a refund request header for bill B100, paid in cash. Line builds one procedure
' line with a quantity and a rate. PutBill empties the tables and seeds the bill, its patient, the
' user, and an earlier closed request. Each test saves through SaveRefundRequest, which returns
' the new request number, then checks the result through the approval listing, the totals reads or
' TestDb.
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' RefundRequestBLL.SaveRefundRequest raises a refund request for billed procedures (REFUNDREQMAST
''' under the year's next number of the hospital, one REFUNDREQDETL line per procedure);
''' GetProcedureForRefundRequestApproval lists it for approval with the bill and the amount asked.
''' A bill line that already has an open request is refused. A new request is open (RFC_CLOSE
''' 'N', the column's default, as the reads that sum or count open requests expect).
''' </summary>
Public Class RefundRequestBLLTests

    ''' <summary>
    ''' The four-digit current year, which prefixes the request numbers the tests expect.
    ''' </summary>
    Private ReadOnly Year As String = Date.Now.Year.ToString()

    Private Function Request() As RefundRequestDto
        Return New RefundRequestDto With {.OuCode = "LAB", .RfdDate = New Date(2024, 6, 3, 11, 0, 0), .RfcType = "BIL", .RfModuleNo = "B100", .PTNo = "P0001",
                                          .USCode = "ADMN", .RfcCancel = "N", .mhCode = "01", .Remark = "TEST NOT DONE", .cacr = "C", .approved = "N"}
    End Function

    Private Function Line(ByVal pdCode As String, ByVal qty As Decimal, ByVal rate As Decimal) As RefundRequestDtlDto
        Return New RefundRequestDtlDto With {.RfModuleslNo = "B100", .RfModulecnt = "1", .pdcode = pdCode, .RfcCancel = "N", .mhcode = "01", .qty = qty, .rate = rate}
    End Function

    Private Sub PutBill()
        TestDb.StartPage()
        TestDb.Empty("refundreqmast", "refundreqdetl", "users", "patient", "billmast", "opadvance", "receiptmast")
        ' The earlier request 01000003 of this year is closed ('Y') and belongs to another bill,
        ' B090. It raises the next number to 01000004 without counting as open for B100.
        TestDb.Exec("INSERT INTO refundreqmast (rrc_slno, mh_code, rfc_type, rfc_moduleslno, us_code, rfc_close) VALUES ($1, '01', 'BIL', 'B090', 'ADMN', 'Y')", Year & "01000003")
        TestDb.Exec("INSERT INTO users (us_code, usc_name) VALUES ('ADMN', 'ADMIN')")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname) VALUES ('P0001', 'ANNA JOSEPH')")
        TestDb.Exec("INSERT INTO billmast (bmc_slno, bm_no, bmd_date, bmn_netamt) VALUES ('B100', 'OP/100', '2024-06-03 09:30', 900)")
    End Sub

    <Fact>
    Public Sub RefundRequestIsWrittenAndListedForApproval()
        PutBill()

        Dim number = New RefundRequestBLL().SaveRefundRequest(Request(), New List(Of RefundRequestDtlDto) From {Line("L045", 1, 250), Line("L101", 2, 100)})
        Dim pending As DataTable = New RefundRequestBLL().GetProcedureForRefundRequestApproval("", "01", "BIL", "N")

        Assert.Equal(Year & "01000004", number)
        Assert.Equal(1, pending.Rows.Count)
        Assert.Equal(number, pending.Rows(0)("RRC_SLNO"))
        Assert.Equal("OP/100", pending.Rows(0)("BILLNO"))
        ' The bill date is returned as text in dd/MM/yyyy hh:mm:ss tt form.
        Assert.Equal("03/06/2024 09:30:00 AM", pending.Rows(0)("BILLDATE"))
        ' The amount asked is the sum of quantity × rate over the lines: 1 × 250 + 2 × 100 = 450,
        ' against the bill's net of 900.
        Assert.Equal(450D, CDec(pending.Rows(0)("refamt")))
        Assert.Equal(900D, CDec(pending.Rows(0)("AMOUNT")))
        ' cacr 'C' is shown as Cash.
        Assert.Equal("Cash", pending.Rows(0)("REFPAYMODE"))
        Assert.Equal("ANNA JOSEPH", pending.Rows(0)("PTC_PTNAME"))
        ' The line count '1' is stored left-padded to three digits.
        Assert.Equal("001", TestDb.Rows("SELECT rfc_modulecnt FROM refundreqdetl WHERE pd_code = 'L045'").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub BillLineWithAnOpenRequestIsRefused()
        PutBill()
        Call New RefundRequestBLL().SaveRefundRequest(Request(), New List(Of RefundRequestDtlDto) From {Line("L045", 1, 250)})

        ' The second request repeats line L045 while the first request is still open, so the save
        ' throws, and the reason code is the message of the inner exception.
        Dim refused = Assert.Throws(Of Exception)(Function() New RefundRequestBLL().SaveRefundRequest(Request(), New List(Of RefundRequestDtlDto) From {Line("L045", 1, 250)}))

        Assert.Equal("REFRQSENT", refused.InnerException.Message)
        Assert.Equal(1L, TestDb.Rows("SELECT count(*) FROM refundreqdetl").Rows(0)(0))
        ' The refused save leaves neither a header nor a line behind: one line comes from the
        ' first save, and the two headers include the seeded closed one.
        Assert.Equal(2L, TestDb.Rows("SELECT count(*) FROM refundreqmast").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub NewRequestCountsAsOpenAndAClosedOneNoLonger()
        PutBill()
        ' Adds a line for L101 with quantity 5 under the closed request 01000003; this line must
        ' not count toward what is asked.
        TestDb.Exec("INSERT INTO refundreqdetl (rrc_slno, rfc_moduleslno, rfc_modulecnt, pd_code, rfc_cancel, mh_code, rfn_reqqty, rfn_rate) VALUES ($1, 'B100', '001', 'L101', 'N', '01', 5, 100)", Year & "01000003")

        Dim number = New RefundRequestBLL().SaveRefundRequest(Request(), New List(Of RefundRequestDtlDto) From {Line("L045", 1, 250), Line("L101", 2, 100)})
        Dim asked As DataTable = New RefundRequestBLL().GetTotalQuantityRequested("B100", "L101", "01")

        ' Only the new open line counts: quantity 2 and 2 × 100 = 200, not 5 + 2.
        Assert.Equal(2D, CDec(asked.Rows(0)("RFN_REQQTY")))
        Assert.Equal(200D, CDec(asked.Rows(0)("RFN_RATE")))
        ' Only the new request is open for B100, so the count is 1.
        Assert.Equal("1", New RefundRequestBLL().RefundRequestCount("B100", "01"))
        Assert.Equal("N", TestDb.Rows("SELECT rfc_close FROM refundreqmast WHERE rrc_slno = $1", number).Rows(0)(0))
    End Sub

End Class
