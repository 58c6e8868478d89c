' Tests canteen billing for a patient. The SaveBill helper empties the bill, booking, food item
' and user tables and seeds one unbilled booking line. It then takes the next bill number from
' GetBillno and saves a two-line bill, one line tied to that booking. Both tests call
' TestDb.StartPage before the helper and build on the saved bill: one reads it back and the other
' cancels it.
Imports System.Collections.Generic
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' DietaryBillingBLL.SaveDietryBill bills the canteen items a patient took (CANBILLMAST,
''' CANBILLDETL) under the outlet's next bill number and a new serial, and marks the diet booking
''' lines billed; LoadBill and LoadBillCancel read the bill back. CancelBill cancels it and frees the
''' booking lines again.
''' </summary>
Public Class DietaryBillingBLLTests

    Private Function SaveBill() As DietaryBillingDto
        TestDb.Empty("canbillmast", "canbilldetl", "dietbookingdetl", "fooditem", "users")
        TestDb.Exec("INSERT INTO users (us_code, usc_name) VALUES ('ADMN', 'ADMIN')")
        TestDb.Exec("INSERT INTO fooditem (fi_code, fic_desc) VALUES ('F1', 'IDLI'), ('F2', 'TEA')")
        ' Only F1 has a booking line, so the F2 bill line carries no DB_SLNO and only DB1 can be
        ' marked billed.
        TestDb.Exec("INSERT INTO dietbookingdetl (db_slno, dbn_order, db_ficode, dbc_billed) VALUES ('DB1', 1, 'F1', 'N')")
        Dim bill = New DietaryBillingDto With {.CMC_CACR = "R", .CMC_TYPE = "G", .PT_NO = "P001", .IP_NO = "IP001", .CMC_NAME = "JOHN MATHEW",
            .CMD_DATE = New Date(2024, 3, 5, 9, 15, 0), .CMN_GROSS = 70, .CMN_NETAMT = 70, .US_CODE = "ADMN", .OU_CODE = "01", .CMC_MHCODE = "01", .CMC_FINYEAR = "2324"}
        ' GetBillno must be called before the save and its value put on the DTO; with canbillmast
        ' emptied it gives 000001.
        bill.CM_NO = New DietaryBillingBLL().GetBillno()
        ' Quantities and rates are passed as text, and the header totals match the lines: 2 at 25
        ' plus 2 at 10 gives the gross and net of 70.
        Assert.True(New DietaryBillingBLL().SaveDietryBill(bill, New List(Of DietaryBillingDetlDto) From {
            New DietaryBillingDetlDto With {.FI_CODE = "F1", .CDN_QTY = "2", .CDN_RATE = "25", .DB_SLNO = "DB1", .DBN_ORDER = "1"},
            New DietaryBillingDetlDto With {.FI_CODE = "F2", .CDN_QTY = "2", .CDN_RATE = "10"}}))
        Return bill
    End Function

    <Fact>
    Public Sub BillIsSavedAndReadBack()
        TestDb.StartPage()
        Dim bill = SaveBill()

        Assert.Equal("000001", bill.CM_NO)
        ' The save writes CMC_SLNO back onto the DTO: '01', then today's two-digit year, then
        ' 000001. It does not depend on the bill's own date.
        Assert.Equal("01" & Date.Today.ToString("yy") & "000001", bill.CMC_SLNO)
        ' LoadBill takes a raw SQL condition, so the column is qualified with its table name.
        Dim listed As DataTable = New DietaryBillingBLL().LoadBill("canbillmast.CMC_SLNO = '" & bill.CMC_SLNO & "'")
        Assert.Equal(1, listed.Rows.Count)
        Assert.Equal("05/03/2024", listed.Rows(0)("CMDDATE"))
        Assert.Equal(70D, listed.Rows(0)("CMN_NETAMT"))
        Assert.Equal("ADMIN", listed.Rows(0)("USC_NAME"))
        Dim lines As DataTable = New DietaryBillingBLL().LoadBillCancel(bill.CMC_SLNO)
        Assert.Equal(2, lines.Rows.Count)
        ' The check relies on line order, with the IDLI line first.
        Assert.Equal("IDLI", lines.Rows(0)("item"))
        Assert.Equal(2D, lines.Rows(0)("Units"))
        Assert.Equal(25D, lines.Rows(0)("Rate"))
        Dim booked = TestDb.Rows("SELECT dbc_billed, cmc_slno FROM dietbookingdetl WHERE db_slno = 'DB1'").Rows(0)
        Assert.Equal("Y", booked("dbc_billed"))
        Assert.Equal(bill.CMC_SLNO, booked("cmc_slno"))
    End Sub

    <Fact>
    Public Sub CancelledBillFreesItsBookingLines()
        TestDb.StartPage()
        Dim bill = SaveBill()

        Assert.True(New DietaryBillingBLL().CancelBill(bill.CMC_SLNO, ""))

        Assert.Equal("C", TestDb.Rows("SELECT cmc_cancel FROM canbillmast").Rows(0)(0))
        Dim booked = TestDb.Rows("SELECT dbc_billed, cmc_slno FROM dietbookingdetl WHERE db_slno = 'DB1'").Rows(0)
        Assert.Equal("N", booked("dbc_billed"))
        ' Cancelling sets the booking line back to 'N' and also clears its link to the bill to
        ' NULL, so the line can be billed again.
        Assert.Equal(DBNull.Value, booked("cmc_slno"))
    End Sub

End Class
