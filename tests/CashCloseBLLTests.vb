' The first test seeds a finished closing with its lines and notes by hand, then lists it,
' verifies it and lists it again. The second lets Save build a closing from seeded bills, receipts
' and refunds, then lists it. Both compare the counted notes with the cash of the lines: below it
' is Short, above it Excess. Verification numbers continue from receipt 000041, already given to
' the earlier closing C0.
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' CashCloseBLL: a user's cash closings (CASHCLOSEMAST) are listed for verification with the
''' counted notes against the bills' cash and whether it was short or in excess (GetReceiptInfo);
''' UpdateVerification verifies one under the hospital's next receipt number of the financial year.
''' Save closes a user's period: the master row under GEN_CASHCLOSESLNO's next serial, one
''' CASHCLOSEDETL row per transaction type from fN_getuserCashCloseBills (the user's own bills of
''' the period that are not cancelled: serial range, count, amounts; refunds negative) and the
''' counted notes.
''' </summary>
Public Class CashCloseBLLTests

    <Fact>
    Public Sub ClosingIsListedAgainstItsBillsAndVerifiedUnderTheNextReceiptNumber()
        TestDb.StartPage()
        TestDb.Empty("cashclosemast", "cashclosedetl", "cashclosedenomdetl", "users")
        TestDb.Exec("INSERT INTO users (us_code, usc_name) VALUES ('CASH1', 'LATHA'), ('ADMN', 'ADMIN')")
        Dim closedAt = Date.Today.AddHours(18)
        ' C1 awaits verification; C0, verified five minutes ago with receipt 000041, sets the
        ' number the next verification follows.
        TestDb.Exec("INSERT INTO cashclosemast (cmc_slno, us_code, cmd_date, cmd_startdate, cmc_mhcode, cmc_verifiedstatus, cmc_receiptno, cmd_verifieddate) VALUES " &
                    "('C1', 'CASH1', $1, $2, '01', NULL, NULL, NULL), ('C0', 'CASH1', $3, $2, '01', 'Y', '000041', $3)", closedAt, Date.Today.AddHours(8), Date.Now.AddMinutes(-5))
        ' Cash of the lines is 6000 + 4000 = 10000; the 500 paid by card is not part of it.
        TestDb.Exec("INSERT INTO cashclosedetl (cmc_slno, cdc_transtype, cdn_cash, cdn_card) VALUES ('C1', 'OP Billing', 6000, 500), ('C1', 'Billing', 4000, 0)")
        ' Counted notes: 19 × 500 = 9500 and 3 × 100 = 300, so 9800 submitted.
        TestDb.Exec("INSERT INTO cashclosedenomdetl (cmc_slno, cdn_slno, cdn_denomination, cdn_nocurrency, cdn_totalamount) VALUES ('C1', 1, 500, 19, 9500), ('C1', 2, 100, 3, 300)")

        Dim before As DataTable = New CashCloseBLL().GetReceiptInfo(Date.Today, Date.Today, "01", "CASH1", "C1")
        ' The verifier is passed in lower case as admn while the users row holds ADMN; the name is
        ' then expected to show as Admin.
        Dim verified = New CashCloseBLL().UpdateVerification("admn", "C1", "Y", "01")
        Dim after As DataTable = New CashCloseBLL().GetReceiptInfo(Date.Today, Date.Today, "01", "CASH1", "C1")

        Assert.Equal(1, before.Rows.Count)
        Assert.Equal(9800D, CDec(before.Rows(0)("SubmittedAmount")))
        Assert.Equal(10000D, CDec(before.Rows(0)("CashAmount")))
        ' Difference 10000 - 9800 = 200, with the notes short of the cash.
        Assert.Equal(200D, CDec(before.Rows(0)("Difference")))
        Assert.Equal("Short", before.Rows(0)("Remarks"))
        Assert.Equal("No", before.Rows(0)("VerifiedStatus"))
        Assert.True(verified)
        Assert.Equal("Yes", after.Rows(0)("VerifiedStatus"))
        Assert.Equal("Admin", after.Rows(0)("VerifiedUser"))
        ' One past C0's 000041, keeping the six-digit width.
        Assert.Equal("000042", TestDb.Rows("SELECT cmc_receiptno FROM cashclosemast WHERE cmc_slno = 'C1'").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub SaveClosesTheUsersBillsOfThePeriodByTypeWithTheCountedNotes()
        TestDb.StartPage()
        TestDb.Empty("cashclosemast", "cashclosedetl", "cashclosedenomdetl", "users", "hospital", "billmast", "receiptmast", "refundbillmast")
        TestDb.Exec("INSERT INTO users (us_code, usc_name) VALUES ('CASH1', 'LATHA')")
        TestDb.Exec("INSERT INTO hospital (ho_code, hoc_centralhospital) VALUES ('01', 'N')")
        ' One second past midnight, inside a period starting today.
        Dim at = Date.Today.AddSeconds(1)
        ' B0101 and B0102 count, since a NULL and an N cancel flag both mean not cancelled. B0103
        ' is cancelled, B0104 belongs to another user, and B0001 falls two days before the period.
        TestDb.Exec("INSERT INTO billmast (bmc_slno, us_code, mh_code, bmd_date, bmn_cash, bmn_card, bmc_cancel) VALUES " &
                    "('B0101', 'CASH1', '01', $1, 1000, 0, NULL), ('B0102', 'CASH1', '01', $1, 400, 250, 'N'), ('B0103', 'CASH1', '01', $1, 700, 0, 'Y'), " &
                    "('B0104', 'OTHER', '01', $1, 900, 0, NULL), ('B0001', 'CASH1', '01', $2, 50, 0, NULL)", at, Date.Today.AddDays(-2))
        TestDb.Exec("INSERT INTO receiptmast (rpc_slno, us_code, mh_code, rpd_date, rpn_cash) VALUES ('R0201', 'CASH1', '01', $1, 300)", at)
        TestDb.Exec("INSERT INTO refundbillmast (rfc_slno, us_code, mh_code, rfd_date, rfn_cash) VALUES ('F0301', 'CASH1', '01', $1, 200)", at)
        ' Core is not imported in this file, so its DTOs are named in full.
        Dim close As New Cylaza.Sysatro.CAS.Core.CashCloseDto With {.UserCode = "CASH1", .MultiHospitalCode = "01", .StartDate = Date.Today,
            .DenomintionList = New List(Of Cylaza.Sysatro.CAS.Core.DenominationDto) From {
                New Cylaza.Sysatro.CAS.Core.DenominationDto With {.DenominationSerial = 1, .DenominatioType = "N"c, .DenominationValue = 500, .NoOfCurrency = 3},
                New Cylaza.Sysatro.CAS.Core.DenominationDto With {.DenominationSerial = 2, .DenominatioType = "N"c, .DenominationValue = 10, .NoOfCurrency = 2}}}

        ' Save returns the new serial, which the reader takes next.
        Dim serial = New CashCloseBLL().Save(close)
        Dim shown As DataTable = New CashCloseBLL().GetReceiptInfo(Date.Today, Date.Today, "01", "CASH1", serial)

        ' The year, hospital 01 and 000001: 202401000001 in 2024.
        Assert.Equal(Date.Now.Year & "01000001", serial)
        Dim detl = TestDb.Rows("SELECT cdc_transtype, cdc_from_sl, cdc_to_sl, cdn_billcount, cdn_cash, cdn_card FROM cashclosedetl WHERE cmc_slno = $1 ORDER BY cdc_transtype", serial).Rows
        Assert.Equal(3, detl.Count)
        ' Billing spans B0101 to B0102: 2 bills, cash 1000 + 400 = 1400, card 250.
        Assert.Equal({"Billing", "B0101", "B0102", 2D, 1400D, 250D}, {detl(0)(0), detl(0)(1), detl(0)(2), CDec(detl(0)(3)), CDec(detl(0)(4)), CDec(detl(0)(5))})
        ' The refund's 200 is stored as a negative amount.
        Assert.Equal({"Billing Refund", "F0301", -200D}, {detl(1)(0), detl(1)(1), CDec(detl(1)(4))})
        Assert.Equal({"OP Billing", "R0201", 300D}, {detl(2)(0), detl(2)(2), CDec(detl(2)(4))})
        ' 3 × 500 + 2 × 10 = 1520 counted.
        Assert.Equal(1520D, CDec(TestDb.Rows("SELECT sum(cdn_totalamount) FROM cashclosedenomdetl WHERE cmc_slno = $1", serial).Rows(0)(0)))
        Assert.Equal(1, shown.Rows.Count)
        ' Cash 1400 + 300 - 200 = 1500; the 1520 counted is 20 over, hence Excess.
        Assert.Equal(1500D, CDec(shown.Rows(0)("CashAmount")))
        Assert.Equal(1520D, CDec(shown.Rows(0)("SubmittedAmount")))
        Assert.Equal("Excess", shown.Rows(0)("Remarks"))
    End Sub

End Class
