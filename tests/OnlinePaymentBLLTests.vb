Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' OnlinePaymentBLL.SavePayment opens a pending ('N') payment in ONLINEPAYMENTS under a new key;
''' GetPayment reads it back by that key. A payment made from a payment request writes the key to it.
''' </summary>
Public Class OnlinePaymentBLLTests

    Private Function Payment(ByVal from As String) As OnlinePaymentDto
        Return New OnlinePaymentDto With {
            .TransactionType = "Advance", .TransactionID = "TX1", .TransactionInfo = "PR001", .TransactionFrom = from,
            .PortalUser = "7", .MemberSlno = 2, .PtNo = "P0001", .IpNo = "", .Amount = 1500.5D,
            .MultiHospitalCode = "01", .UserCode = "ADMN", .PgSlno = "3"}
    End Function

    <Fact>
    Public Sub NewPaymentIsPendingAndReadBackByItsKey()
        TestDb.StartPage()
        TestDb.Empty("onlinepayments", "paymentrequest")

        Dim saved = New OnlinePaymentBLL().SavePayment(Payment("WEB"))
        Dim found As DataTable = New OnlinePaymentBLL().GetPayment(saved.OpcKey)

        Assert.Equal(20, saved.OpcKey.Length)
        Assert.Equal(1, found.Rows.Count)
        Assert.Equal("P0001", found.Rows(0)("PT_NO"))
        Assert.Equal(1500.5D, CDec(found.Rows(0)("OPN_AMOUNT")))
        Assert.Equal("N", found.Rows(0)("OPC_PAYMENTSTATUS"))
        Assert.Equal("Advance", found.Rows(0)("OPC_TRANSTYPE"))
        Assert.Equal(7D, CDec(found.Rows(0)("PUN_SLNO")))
    End Sub

    <Fact>
    Public Sub PaymentFromARequestWritesItsKeyToTheRequest()
        TestDb.StartPage()
        TestDb.Empty("onlinepayments", "paymentrequest")
        TestDb.Exec("INSERT INTO paymentrequest (prc_key, pt_no) VALUES ('PR001', 'P0001'), ('PR002', 'P0001')")

        Dim saved = New OnlinePaymentBLL().SavePayment(Payment("PR"))

        Dim requests = TestDb.Rows("SELECT prc_key, opc_key FROM paymentrequest ORDER BY prc_key")
        Assert.Equal(saved.OpcKey, requests.Rows(0)("opc_key"))
        Assert.Equal(DBNull.Value, requests.Rows(1)("opc_key"))
    End Sub

End Class
