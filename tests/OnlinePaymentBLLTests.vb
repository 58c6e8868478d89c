' Checks the online payment record from saving to the gateway's answer. Payment builds the DTO
' each test saves, and its TransactionFrom decides whether the payment is tied to the payment
' request named in TransactionInfo. The key that SavePayment returns in OpcKey is what later calls
' find the payment by: the gateway update, the patient number update, ProcessPayment and a second
' SavePayment. Each test empties ONLINEPAYMENTS and PAYMENTREQUEST first, so the single-row
' queries see only its own payment.
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' OnlinePaymentBLL.SavePayment opens a pending ('N') payment in ONLINEPAYMENTS under a new key;
''' GetPayment reads it back by that key. A payment made from a payment request writes the key to it.
''' </summary>
Public Class OnlinePaymentBLLTests

    ''' <summary>
    ''' Builds a payment of 1500.5 for patient P0001 through gateway 3, with TransactionInfo naming
    ''' request PR001; only the source varies between tests.
    ''' </summary>
    Private Function Payment(ByVal from As String) As OnlinePaymentDto
        Return New OnlinePaymentDto With {
            .TransactionType = "Advance", .TransactionID = "TX1", .TransactionInfo = "PR001", .TransactionFrom = from,
            .PortalUser = "7", .MemberSlno = 2, .PtNo = "P0001", .IpNo = "", .Amount = 1500.5D,
            .MultiHospitalCode = "01", .UserCode = "ADMN", .PgSlno = "3"}
    End Function

    <Fact>
    Public Sub GatewayAnswerForAnUnknownOrderIsNotTakenAsSaved()
        TestDb.StartPage()
        TestDb.Empty("onlinepayments", "paymentrequest")
        Dim saved = New OnlinePaymentBLL().SavePayment(Payment("WEB"))
        Dim answer = Function(orderId As String) New PaymentResponseInfo With {.OrderId = orderId, .ResponseStatus = True, .ResponseMessage = "OK", .PGTransactionId = "PGT1",
            .PGReceiptNo = "R9", .OrderInfo1 = "GW", .OrderInfo2 = "CARD"}

        ' With an order key that matches no payment, both updates return False.
        Assert.False(New OnlinePaymentBLL().UpdateOnlinePayment(New PGInfo With {.GatewayId = "3"}, answer("NO-SUCH-ORDER")))
        Assert.False(New OnlinePaymentBLL().UpdatePatientNo(New OnlinePaymentDto With {.PtNo = "P0002", .OpcKey = "NO-SUCH-ORDER"}))

        ' The same answer for the saved key succeeds, and the row then shows status 'S' and the
        ' new patient P0002.
        Assert.True(New OnlinePaymentBLL().UpdateOnlinePayment(New PGInfo With {.GatewayId = "3"}, answer(saved.OpcKey)))
        Assert.True(New OnlinePaymentBLL().UpdatePatientNo(New OnlinePaymentDto With {.PtNo = "P0002", .OpcKey = saved.OpcKey}))
        Assert.Equal({"S", "P0002"}, TestDb.Rows("SELECT opc_paymentstatus, pt_no FROM onlinepayments").Rows(0).ItemArray.Select(Function(v) CStr(v)).ToArray())
    End Sub

    <Fact>
    Public Sub NewPaymentIsPendingAndReadBackByItsKey()
        TestDb.StartPage()
        TestDb.Empty("onlinepayments", "paymentrequest")

        Dim saved = New OnlinePaymentBLL().SavePayment(Payment("WEB"))
        Dim found As DataTable = New OnlinePaymentBLL().GetPayment(saved.OpcKey)

        ' SavePayment generates a 20-character key.
        Assert.Equal(20, saved.OpcKey.Length)
        Assert.Equal(1, found.Rows.Count)
        Assert.Equal("P0001", found.Rows(0)("PT_NO"))
        Assert.Equal(1500.5D, CDec(found.Rows(0)("OPN_AMOUNT")))
        Assert.Equal("N", found.Rows(0)("OPC_PAYMENTSTATUS"))
        Assert.Equal("Advance", found.Rows(0)("OPC_TRANSTYPE"))
        ' The text PortalUser "7" is stored as the numeric PUN_SLNO 7.
        Assert.Equal(7D, CDec(found.Rows(0)("PUN_SLNO")))
    End Sub

    <Fact>
    Public Sub PaymentFromARequestWritesItsKeyToTheRequest()
        TestDb.StartPage()
        TestDb.Empty("onlinepayments", "paymentrequest")
        TestDb.Exec("INSERT INTO paymentrequest (prc_key, pt_no) VALUES ('PR001', 'P0001'), ('PR002', 'P0001')")

        ' Source "PR" ties the payment to request PR001, taken from TransactionInfo.
        Dim saved = New OnlinePaymentBLL().SavePayment(Payment("PR"))

        Dim requests = TestDb.Rows("SELECT prc_key, opc_key FROM paymentrequest ORDER BY prc_key")
        Assert.Equal(saved.OpcKey, requests.Rows(0)("opc_key"))
        ' PR002, not named by the payment, stays unlinked.
        Assert.Equal(DBNull.Value, requests.Rows(1)("opc_key"))
    End Sub

    <Fact>
    Public Sub PaidAdvanceIsPostedAsAnAdvanceOfThePatient()
        TestDb.StartPage()
        TestDb.Empty("onlinepayments", "paymentrequest", "portalsettings", "users", "paymentgatewaymast", "paymentgatewaydetl", "bankpaymenttypes", "swipemachines",
                     "multihospital", "hospital", "opadvance", "applog")
        ' Seeds the settings the posting reads: the hospital row, the portal's default user, unit
        ' and counter, gateway 3 with its bank payment type, and its bank code.
        TestDb.Exec("INSERT INTO hospital (ho_code, hon_fmonth) VALUES ('01', 4)")
        TestDb.Exec("INSERT INTO portalsettings (mh_code, psc_defportaluscode, psc_defportaloucode, psc_opcntrcode) VALUES ('01', 'WEB', 'OU1', 'CN1')")
        TestDb.Exec("INSERT INTO paymentgatewaymast (pg_slno, mh_code, bp_code, pgc_paytype) VALUES (3, '01', 'BP1', 'C')")
        TestDb.Exec("INSERT INTO paymentgatewaydetl (pg_slno, mh_code, bkc_code) VALUES (3, '01', 'BK1')")
        TestDb.Exec("INSERT INTO bankpaymenttypes (bp_code, bpc_transtype) VALUES ('BP1', 'NEFT')")
        Dim paid = New OnlinePaymentBLL().SavePayment(Payment("WEB"))
        ' GatewayId "3" and HoCode "01" match the seeded gateway and hospital rows.
        Dim gateway As New PGInfo With {.OrderId = paid.OpcKey, .TransactionType = "Advance", .GatewayId = "3", .HoCode = "01", .PayStatus = True}
        Dim answer As New PaymentResponseInfo With {.amount = 1500.5, .OrderId = paid.OpcKey, .ResponseStatus = True, .PGTransactionId = "PGT1", .PGReceiptNo = "R9"}

        ' ProcessPayment posts exactly one advance and sets the payment's status to 'S'.
        Assert.True(New OnlinePaymentBLL().ProcessPayment(gateway, answer))

        Dim advance = TestDb.Rows("SELECT pt_no, arn_amount, arn_card, arc_description, opc_key, us_code, cn_code, ou_code, mh_code, arc_cancel, bkc_code FROM opadvance").Rows.Cast(Of DataRow).Single()
        ' The amount 1500.5 goes into both arn_amount and arn_card; user, counter and unit come
        ' from the portal settings and the bank code from the gateway detail.
        Assert.Equal({"P0001", "1500.5", "1500.5", "Paid through online", paid.OpcKey, "WEB", "CN1", "OU1", "01", "N", "BK1"}, advance.ItemArray.Select(Function(v) CStr(v)).ToArray())
        Assert.Equal("S", TestDb.Rows("SELECT opc_paymentstatus FROM onlinepayments").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub PaidPaymentPaysTheRequestThatLinksIt()
        TestDb.StartPage()
        TestDb.Empty("onlinepayments", "paymentrequest", "patient")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname) VALUES ('P0001', 'JOHN MATHEW')")
        TestDb.Exec("INSERT INTO paymentrequest (prc_key, pt_no, mh_code, prn_reqamount) VALUES ('PR001', 'P0001', '01', 1500.5)")
        Dim saved = New OnlinePaymentBLL().SavePayment(Payment("PR"))

        ' Passing back the DTO from the first save, which now holds its key, records the amount as
        ' paid on the linked request.
        Call New OnlinePaymentBLL().SavePayment(saved)

        ' The paid amount on PR001, read through IPAdmissionBLL, equals the payment's 1500.5.
        Assert.Equal(1500.5D, CDec(New IPAdmissionBLL().LoadPaymentRequest("PR001", "", Nothing, Nothing).Rows(0)("PRN_PAIDAMOUNT")))
    End Sub

End Class
