' The tests here save and cancel a billing-counter petty cash entry with BillPettyCashBLL, then
' check it through the BLL's own readers and raw TestDb queries. PutTables leaves one existing
' entry and the user row that the search joins; Entry builds the OU1 payment both tests start
' from. The save test checks the numbers SaveBillPettyCash writes back onto the DTO and the
' formatting BillPettyCashDetails and SearchBillPettyCash apply. The cancel test points the DTO at
' the seeded serial so there is a row to mark.
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' BillPettyCashBLL.SaveBillPettyCash ("S") writes a billing counter's petty cash entry into
''' BILLPETTYCASH under the outlet's next number and the year's next serial; BillPettyCashDetails
''' and SearchBillPettyCash read it back. Cancelling ("D") marks it and logs to APPLOG.
''' </summary>
Public Class BillPettyCashBLLTests

    ''' <summary>
    ''' A 250.50 payment ('P') at counter C1 of outlet OU1. Pc_No and Pcc_Slno are left empty for
    ''' the save to fill in.
    ''' </summary>
    Private Function Entry() As BillPettyCashDto
        Return New BillPettyCashDto With {
            .Ou_Code = "OU1", .Cn_Code = "C1", .Pcd_Date = New Date(2024, 6, 1, 15, 20, 0), .Pcc_Type = "P", .Pcc_Desc = "COURIER CHARGES",
            .Pcn_Amount = 250.5D, .Us_Code = "ADMN", .Pcc_Mhcode = "01"}
    End Function

    Private Sub PutTables()
        TestDb.Empty("billpettycash", "users", "applog")
        TestDb.Exec("INSERT INTO users (us_code, usc_name) VALUES ('ADMN', 'ADMIN')")
        ' The existing entry has number 7 and serial current year + '01000004'. The serial is
        ' built from Date.Now.Year so the next serial stays in the same year whatever year the
        ' test runs in, even though pcd_date is in 2024.
        TestDb.Exec("INSERT INTO billpettycash (pc_no, pcc_slno, ou_code, pcd_date, pcc_type, pcn_amount, us_code) VALUES ('7', $1, 'OU1', '2024-05-30', 'R', 100, 'ADMN')", Date.Now.Year & "01000004")
    End Sub

    <Fact>
    Public Sub PaymentIsSavedUnderTheNextNumbersAndReadBack()
        TestDb.StartPage()
        PutTables()
        Dim payment = Entry()

        ' Saving with "S" and an empty ApplogDto writes the entry and no log row (the applog count
        ' is checked at the end). The save also fills Pc_No and Pcc_Slno on the DTO that was
        ' passed in.
        Dim saved = New BillPettyCashBLL().SaveBillPettyCash(payment, New ApplogDto, "S")
        ' The details are read by the serial the save just wrote back onto the DTO.
        Dim details As DataTable = New BillPettyCashBLL().BillPettyCashDetails(payment.Pcc_Slno)
        ' SearchBillPettyCash takes a raw SQL condition on the Billpettycash table.
        Dim found As DataTable = New BillPettyCashBLL().SearchBillPettyCash("Billpettycash.Pcc_Desc = 'COURIER CHARGES'")

        Assert.True(saved)
        ' Number 7 becomes 8, and serial 000004 becomes 000005 under the same year and '01'
        ' prefix.
        Assert.Equal("8", payment.Pc_No)
        Assert.Equal(Date.Now.Year & "01000005", payment.Pcc_Slno)
        Assert.Equal(250.5D, CDec(details.Rows(0)("Pcn_Amount")))
        ' The date comes back as text in day/month/year form: 1 June 2024 reads '01/06/2024'. The
        ' time of 15:20 is dropped.
        Assert.Equal("01/06/2024", details.Rows(0)("Pcd_Date"))
        ' A new entry is stored with Pcc_Cancel 'N'.
        Assert.Equal("N", details.Rows(0)("Pcc_Cancel"))
        Assert.Equal("C1", details.Rows(0)("Cn_Code"))
        ' The search turns type 'P' into 'Payment' and shows the user name 'ADMIN' in title case
        ' as 'Admin'.
        Assert.Equal("Payment", found.Rows(0)("Pcc_Type"))
        Assert.Equal("Admin", found.Rows(0)("Usc_Name"))
        Assert.Equal(0L, TestDb.Rows("SELECT count(*) FROM applog").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub CancelledEntryIsMarkedAndLogged()
        TestDb.StartPage()
        PutTables()
        Dim cancel = Entry()
        ' The cancel targets the row PutTables seeded, not a new one.
        cancel.Pcc_Slno = Date.Now.Year & "01000004"
        cancel.Pcc_Cancel = "C"
        Dim log As New ApplogDto With {.APC_MODULE = "BL", .APC_DOCNO = cancel.Pcc_Slno, .APD_DOCDATE = New Date(2024, 5, 30), .APC_TYPE = "Petty Cash Cancel",
                                       .US_CODE = "ADMN", .apc_mhcode = "01", .APC_REASON = "WRONG ENTRY"}

        Assert.True(New BillPettyCashBLL().SaveBillPettyCash(cancel, log, "D"))

        ' After the cancel, the search gives the cancel flag as the text 'True' rather than the
        ' 'C' that was passed in.
        Assert.Equal("True", New BillPettyCashBLL().SearchBillPettyCash("Billpettycash.Ou_Code = 'OU1'").Rows(0)("Pcc_Cancel"))
        Dim logged = TestDb.Rows("SELECT apc_docno, apc_type, apc_reason FROM applog").Rows
        Assert.Equal(1, logged.Count)
        Assert.Equal(cancel.Pcc_Slno, logged(0)("apc_docno"))
        Assert.Equal("WRONG ENTRY", logged(0)("apc_reason"))
    End Sub

End Class
