' Tests IPPettyCashBLL.SavePettyCash in save mode and edit mode on the test database. PutTables
' seeds two existing entries under different hospital codes along with a doctor, and NewPayment
' builds a payment for hospital 01. The save writes PC_NO and PCC_SLNO back into the DTO. The edit
' test reuses that same DTO, so its second call depends on the first.
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' IPPettyCashBLL.SavePettyCash: an IP petty cash payment is saved (mode "S") under the hospital's
''' next PC_NO (GEN_IP_PCNO_NEW) and a new PCC_SLNO (GEN_IP_PCCSLNO) and read back by
''' PettyCashDetails; an edit (mode "E") changes it and logs the change to APPLOG.
''' </summary>
Public Class IPPettyCashBLLTests

    Private Function NewPayment(ByVal amount As Double) As OPPettyCashDto
        Return New OPPettyCashDto With {.PCC_TYPE = "P", .DoCode = "D001", .PCN_AMOUNT = amount, .PCC_DESC = "TAXI FARE", .PCC_CANCEL = "N",
            .PCD_DATE = Date.Today, .US_CODE = "ADMN", .CN_CODE = "CN1", .PCC_MHCODE = "01"}
    End Function

    Private Sub PutTables()
        TestDb.Empty("ippettycash", "doctor", "applog")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR')")
        ' The existing PC_NO is 7 for hospital 01 and 30 for hospital 02. The next number for 01
        ' is expected to be 8, which shows the count is kept per hospital code.
        TestDb.Exec("INSERT INTO ippettycash (pcc_slno, pc_no, itc_mhcode, pcn_amount) VALUES ('X1', '7', '01', 10), ('X2', '30', '02', 10)")
    End Sub

    <Fact>
    Public Sub PaymentIsSavedUnderTheNextNumbersAndReadBack()
        TestDb.StartPage()
        PutTables()
        Dim payment = NewPayment(450)

        ' A plain save takes no log DTO, so Nothing is passed.
        Assert.True(New IPPettyCashBLL().SavePettyCash(payment, Nothing, "S"))
        Dim found As DataTable = New IPPettyCashBLL().PettyCashDetails(payment.PCC_SLNO)

        Assert.Equal("8", payment.PC_NO)
        Assert.Equal(Date.Today.Year & "01000001", payment.PCC_SLNO)
        Assert.Equal(1, found.Rows.Count)
        ' The type saved as P is read back as 1.
        Assert.Equal("1", found.Rows(0)("PCC_TYPE"))
        Assert.Equal(450D, found.Rows(0)("PCN_AMOUNT"))
        Assert.Equal("TAXI FARE", found.Rows(0)("PCC_DESC"))
        Assert.Equal("ANIL KUMAR", found.Rows(0)("DOC_NAME"))
        ' PCD_DATE comes back as a dd/MM/yyyy string rather than a Date.
        Assert.Equal(Date.Today.ToString("dd/MM/yyyy"), found.Rows(0)("PCD_DATE"))
        Assert.Equal("01", found.Rows(0)("ITC_MHCODE"))
    End Sub

    <Fact>
    Public Sub EditChangesTheEntryAndIsLogged()
        TestDb.StartPage()
        PutTables()
        Dim payment = NewPayment(450)
        Call New IPPettyCashBLL().SavePettyCash(payment, Nothing, "S")
        payment.PCN_AMOUNT = 500
        ' The log holds the before and after amounts as text and is keyed by the entry's PCC_SLNO,
        ' which is how it is found below.
        Dim log As New ApplogDto With {.APC_MODULE = "IPPC", .APC_DOCNO = payment.PCC_SLNO, .APC_TYPE = "PETTY CASH", .APC_BEFORE = "450", .APC_ACTION = "M",
            .APC_AFTER = "500", .US_CODE = "ADMN", .CREATED_US_CODE = "ADMN", .apc_mhcode = "01", .APC_REASON = "WRONG AMOUNT"}

        Assert.True(New IPPettyCashBLL().SavePettyCash(payment, log, "E"))

        Assert.Equal(500D, TestDb.Rows("SELECT pcn_amount FROM ippettycash WHERE pcc_slno = $1", payment.PCC_SLNO).Rows(0)(0))
        Dim logged = TestDb.Rows("SELECT apc_before, apc_after, apc_reason FROM applog WHERE apc_docno = $1", payment.PCC_SLNO)
        Assert.Equal(1, logged.Rows.Count)
        Assert.Equal("WRONG AMOUNT", logged.Rows(0)("apc_reason"))
    End Sub

End Class
