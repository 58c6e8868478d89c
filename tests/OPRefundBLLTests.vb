' Checks outpatient advance refunds against the database. The day-close test turns on a user-wise
' cash close flag and expects "0" for a refund serial that has no row. The save test seeds one
' refund, so the next serial and number can be predicted, and then reads the refund back through
' two queries. The balance test runs a refund, a bill against the advance, an edit of the advance
' and the bill's cancellation, and reads the advance balance through OPBillBLL.GetAdvance after
' each step.
Imports System.Collections.Generic
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' OPRefundBLL: the cashier refunds an outpatient's advance. SaveRefundEntry numbers the refund
''' after the hospital's last (RFC_SLNO, RF_NO) and writes it to REFUNDOPADVANCE against the advance;
''' RefundDetails reads it back with the advance and the patient (and marks it printed), RefundSearch
''' finds it.
''' </summary>
Public Class OPRefundBLLTests

    <Fact>
    Public Sub UserwiseDayCloseOfARefundWithNoRowCountsNone()
        TestDb.StartPage()
        TestDb.Empty("refundopadvance", "multihospital", "cashclosemast", "cashclosedetl")
        ' Turns on user-wise cash close for hospital '01'; the Finally clears the table again, so
        ' no other test runs with this flag.
        TestDb.Exec("INSERT INTO multihospital (mh_code, mhc_userwisecashclose) VALUES ('01', 'Y')")
        Try
            ' No REFUNDOPADVANCE row has this serial, so the close count comes back as "0".
            Assert.Equal("0", New OPRefundBLL().GetBLPHdayclose("202401000009", "C1"))
        Finally
            TestDb.Empty("multihospital")
        End Try
    End Sub

    <Fact>
    Public Sub RefundIsNumberedSavedAndReadBackWithItsAdvance()
        TestDb.StartPage()
        TestDb.Empty("refundopadvance", "opadvance", "patient", "salutation", "users")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MR', 'Mr.')")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname, sa_code, ptc_sex, ptn_yearage) VALUES ('P0001', 'JOHN MATHEW', 'MR', 'M', 34)")
        TestDb.Exec("INSERT INTO users (us_code, usc_name, usc_alias) VALUES ('ADMN', 'ADMIN', 'AD')")
        TestDb.Exec("INSERT INTO opadvance (ar_slno, ar_no, pt_no, arn_amount, ard_settled, arc_type, mh_code) VALUES ('AR1', '42', 'P0001', 5000, 1000, 'A', '01')")
        ' The refund serial prefix is the year followed by '01', e.g. "202501", and the seeded
        ' refund is number 2 under it.
        Dim prefix = Date.Now.Year & "01"
        TestDb.Exec("INSERT INTO refundopadvance (rfc_slno, rf_no, ar_slno, mh_code, us_code, rfn_amt) VALUES ($1, '8', 'AR1', '01', 'ADMN', 100)", prefix & "000002")
        Dim refund As New OPRefundDto With {
            .AR_SLNO = "AR1", .RFN_AMT = 1500, .RFC_CACR = "C", .CN_CODE = "C1", .US_CODE = "ADMN", .BL_CODE = "B1", .RFC_FINYEAR = "2526",
            .RFD_DATE = New Date(2025, 8, 4, 16, 20, 0), .Rfc_Description = "SURGERY POSTPONED"}

        Assert.True(New OPRefundBLL().SaveRefundEntry(refund, Nothing))

        ' The save fills RFC_SLNO with the serial one past the seeded one, "…000002" to "…000003";
        ' RF_NO likewise goes from 8 to 9.
        Assert.Equal(prefix & "000003", refund.RFC_SLNO)
        Dim saved As DataTable = New OPRefundBLL().RefundDetails(refund.RFC_SLNO)
        Assert.Equal(1, saved.Rows.Count)
        ' PTC_NAME joins the salutation alias 'Mr.' to the name, USC_ALIAS comes from user 'ADMN',
        ' and RFC_CANCEL reads 'N' although the DTO sets none.
        Assert.Equal({"9", "42", "P0001", "Mr. JOHN MATHEW", "N", "AD", "SURGERY POSTPONED"},
                     {saved.Rows(0)("RF_NO"), saved.Rows(0)("AR_NO"), saved.Rows(0)("PT_NO"), saved.Rows(0)("PTC_NAME"), saved.Rows(0)("RFC_CANCEL"), saved.Rows(0)("USC_ALIAS"), saved.Rows(0)("RFC_DESCRIPTION")})
        Assert.Equal({1500D, 5000D}, {saved.Rows(0)("RFN_AMT"), saved.Rows(0)("ARN_AMOUNT")})
        ' The returned row still shows 'N' while the table already holds 'Y', so RefundDetails
        ' reads the row before it marks the refund printed.
        Assert.Equal("N", saved.Rows(0)("RFC_PRINTED"))
        Assert.Equal("Y", TestDb.Rows("SELECT rfc_printed FROM refundopadvance WHERE rfc_slno = $1", refund.RFC_SLNO).Rows(0)(0))
        ' RefundSearch takes a raw SQL condition; the name comes back in title case and sex 'M'
        ' comes back as "Male".
        Dim found As DataTable = New OPRefundBLL().RefundSearch(" REFUNDOPADVANCE.RFC_SLNO = '" & refund.RFC_SLNO & "' ")
        Assert.Equal({"John Mathew", "Male", "ADMIN"}, {found.Rows(0)("PTC_PTNAME"), found.Rows(0)("GENDER"), found.Rows(0)("USC_NAME")})
    End Sub

    <Fact>
    Public Sub RefundAndBillTakeTheirPartsOfTheAdvanceAndTheCancelledBillGivesItsPartBack()
        TestDb.StartPage()
        TestDb.Empty("refundopadvance", "opadvance", "opbilladv", "receiptmast", "receiptdetl")
        TestDb.Exec("INSERT INTO opadvance (ar_slno, ar_no, pt_no, arn_amount, opc_op, mh_code) VALUES ('AR1', '42', 'P0001', 5000, 'Y', '01')")
        ' Queries the balance again on each call, so each assertion sees the state after the step
        ' before it.
        Dim balance = Function() CDec(New OPBillBLL().GetAdvance("P0001", "01", "OP").Rows(0)("BALANCE"))
        Dim bill As New OPBillingsDTO With {.BL_CODE = "B1", .PT_NO = "P0001", .RPC_CACR = "C", .RPC_FINYEAR = "2025", .RPN_NETAMT = "1000", .RPD_DATE = Date.Now, .US_CODE = "ADMN"}

        Assert.True(New OPRefundBLL().SaveRefundEntry(New OPRefundDto With {.AR_SLNO = "AR1", .RFN_AMT = 1500, .RFC_CACR = "C", .US_CODE = "ADMN"}, Nothing))
        ' The bill takes 1000 of advance AR1 through the advance list.
        Call New OPBillBLL().SaveOPBill(bill, New List(Of OPBillingsDetailsDto), Nothing, "N", _ListAdvance:=New List(Of BillingDto) From {New BillingDto With {.Ar_Slno = "AR1", .Oac_Amount = "1000"}})
        ' Editing the advance in mode "E" returns its serial, and the balance check that follows
        ' shows the edit keeps the refund's and the bill's parts.
        Assert.Equal("AR1", New OPAdvanceBLL().SaveAdvanceEntry(New OPAdvanceDto With {.SLNO = "AR1", .AdvNO = "42", .AdvDate = Date.Now, .PT_NO = "P0001", .TotAdvAmount = 5000, .OPC_OP = "Y"}, Nothing, "E"))

        ' 5000 minus the 1500 refund minus the 1000 bill leaves 2500.
        Assert.Equal(2500D, balance())
        ' Saving the same bill with "C" cancels it, and its 1000 goes back: 2500 + 1000 = 3500.
        Call New OPBillBLL().SaveOPBill(bill, Nothing, Nothing, "N", "C")
        Assert.Equal(3500D, balance())
    End Sub

End Class
