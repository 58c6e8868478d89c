Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' CashCloseBLL: a user's cash closings (CASHCLOSEMAST) are listed for verification with the
''' counted notes against the bills' cash and whether it was short or in excess (GetReceiptInfo);
''' UpdateVerification verifies one under the hospital's next receipt number of the financial year.
''' (Save needs the database function fN_getuserCashCloseBills, the user's bills summed by
''' transaction type over every module, which is not written here, so the closing itself is not run.)
''' </summary>
Public Class CashCloseBLLTests

    <Fact>
    Public Sub ClosingIsListedAgainstItsBillsAndVerifiedUnderTheNextReceiptNumber()
        TestDb.StartPage()
        TestDb.Empty("cashclosemast", "cashclosedetl", "cashclosedenomdetl", "users")
        TestDb.Exec("INSERT INTO users (us_code, usc_name) VALUES ('CASH1', 'LATHA'), ('ADMN', 'ADMIN')")
        Dim closedAt = Date.Today.AddHours(18)
        TestDb.Exec("INSERT INTO cashclosemast (cmc_slno, us_code, cmd_date, cmd_startdate, cmc_mhcode, cmc_verifiedstatus, cmc_receiptno, cmd_verifieddate) VALUES " &
                    "('C1', 'CASH1', $1, $2, '01', NULL, NULL, NULL), ('C0', 'CASH1', $3, $2, '01', 'Y', '000041', $3)", closedAt, Date.Today.AddHours(8), Date.Now.AddMinutes(-5))
        TestDb.Exec("INSERT INTO cashclosedetl (cmc_slno, cdc_transtype, cdn_cash, cdn_card) VALUES ('C1', 'OP Billing', 6000, 500), ('C1', 'Billing', 4000, 0)")
        TestDb.Exec("INSERT INTO cashclosedenomdetl (cmc_slno, cdn_slno, cdn_denomination, cdn_nocurrency, cdn_totalamount) VALUES ('C1', 1, 500, 19, 9500), ('C1', 2, 100, 3, 300)")

        Dim before As DataTable = New CashCloseBLL().GetReceiptInfo(Date.Today, Date.Today, "01", "CASH1", "C1")
        Dim verified = New CashCloseBLL().UpdateVerification("admn", "C1", "Y", "01")
        Dim after As DataTable = New CashCloseBLL().GetReceiptInfo(Date.Today, Date.Today, "01", "CASH1", "C1")

        Assert.Equal(1, before.Rows.Count)
        Assert.Equal(9800D, CDec(before.Rows(0)("SubmittedAmount")))
        Assert.Equal(10000D, CDec(before.Rows(0)("CashAmount")))
        Assert.Equal(200D, CDec(before.Rows(0)("Difference")))
        Assert.Equal("Short", before.Rows(0)("Remarks"))
        Assert.Equal("No", before.Rows(0)("VerifiedStatus"))
        Assert.True(verified)
        Assert.Equal("Yes", after.Rows(0)("VerifiedStatus"))
        Assert.Equal("Admin", after.Rows(0)("VerifiedUser"))
        Assert.Equal("000042", TestDb.Rows("SELECT cmc_receiptno FROM cashclosemast WHERE cmc_slno = 'C1'").Rows(0)(0))
    End Sub

End Class
