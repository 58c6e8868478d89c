Imports System.Collections.Generic
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' GRNSearchBLL: marking goods-received notes as paid. GRNPaymentList lists the notes of the dates
''' not yet fully paid (net of tax, cess, other charges and cash discount); SaveGrnPayment marks
''' the ticked ones with status, remarks, user and today's date; GRNPaidList then lists them by the
''' date they were marked.
''' </summary>
Public Class GRNSearchBLLTests

    <Fact>
    Public Sub NotesAreMarkedPaidAndMoveToThePaidList()
        TestDb.StartPage()
        TestDb.Empty("purmast", "supplier", "store", "users")
        TestDb.Exec("INSERT INTO supplier (su_code, suc_name) VALUES ('S1', 'MEDIPLUS DISTRIBUTORS')")
        TestDb.Exec("INSERT INTO store (st_code, stc_desc) VALUES ('01', 'MAIN PHARMACY')")
        TestDb.Exec("INSERT INTO users (us_code, usc_name) VALUES ('ADMN', 'ADMIN')")
        TestDb.Exec("INSERT INTO purmast (puc_slno, pu_no, pud_date, su_code, st_code, pun_amount, pun_tax, pun_cashdiscount, puc_paidstatus) VALUES " &
                    "('G1', '101', '2024-03-02', 'S1', '01', 1000, 50, 30, NULL), ('G2', '102', '2024-03-03', 'S1', '01', 400, 0, 0, 'P'), " &
                    "('G3', '103', '2024-03-04', 'S1', '01', 200, 0, 0, 'F'), ('G4', '104', '2024-04-01', 'S1', '01', 900, 0, 0, NULL)")
        Dim march As New Date(2024, 3, 1), marchEnd As New Date(2024, 3, 31)

        Dim toPay As DataTable = New GRNSearchBLL().GRNPaymentList(march, marchEnd, "")
        Dim saved = New GRNSearchBLL().SaveGrnPayment(New GRNPaymentDto With {.itemlist = New List(Of GRNPaymentDetailsDto) From {
            New GRNPaymentDetailsDto With {.PucSlno = "G1", .PaidStatus = "F", .Remarks = "cheque 55012", .Paidmarkuser = "ADMN"}}})
        Dim stillToPay As DataTable = New GRNSearchBLL().GRNPaymentList(march, marchEnd, "")
        Dim paidToday As DataTable = New GRNSearchBLL().GRNPaidList(Date.Today, Date.Today, "")

        Assert.Equal({"102", "101"}, toPay.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("PU_NO"))).ToArray())
        Assert.Equal(1020D, toPay.Rows(1)("PUN_AMOUNT"))
        Assert.Equal("Mediplus Distributors", toPay.Rows(1)("SUC_NAME"))
        Assert.Equal("Main Pharmacy", toPay.Rows(1)("STNAME"))
        Assert.True(saved)
        Assert.Equal({"102"}, stillToPay.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("PU_NO"))).ToArray())
        Assert.Equal(1, paidToday.Rows.Count)
        Assert.Equal("Fully Paid", paidToday.Rows(0)("PAIDSTATUS"))
        Assert.Equal("Cheque 55012", paidToday.Rows(0)("PUC_PAIDREMARKS"))
        Assert.Equal("ADMIN", paidToday.Rows(0)("USC_NAME"))
    End Sub

End Class
