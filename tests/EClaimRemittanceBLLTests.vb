' Runs the remittance loader against a test database and checks the rows it writes. Each test
' empties the tables it reads and seeds the bill, insurance and denial-code rows the loader joins
' to. It then passes an advice string through Load. Load wraps the XML and a fixed DTO, so only
' the advice text and the file name change between calls. The loader returns Nothing on success
' and a message string when it refuses, and the tests compare that result directly.
Imports System.Data
Imports System.Xml
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' EClaimRemittanceBLL.LoadXMLfile: an insurer's remittance advice (XML) is loaded under the next
''' REM_NO: ECLAIMREMITANCE and REMITTANCELOG for the file, ECLAIMDENIALMAST per claimed bill
''' (the bill found from the claim ID MODULE-x-hospital+year-billno), ECLAIMFULLYPAID per paid
''' activity and ECLAIMDENIAL per denied one; Getloadremitance lists them back. The same file is
''' not loaded twice.
''' </summary>
Public Class EClaimRemittanceBLLTests

    ''' <summary>
    ''' One claim with two activities. Activity 80048 is paid in full (Net 300, PaymentAmount 300).
    ''' Activity 82947 pays 0 of its 200 Net and carries denial code MNEC-004, so one fully-paid row
    ''' and one denial row are expected. Dates are day-first.
    ''' </summary>
    Private Const Advice As String =
        "<Remittance.Advice><Claim><ID>BIL-X-0101-5</ID><IDPayer>MEM123</IDPayer><PaymentReference>PAY77</PaymentReference><DateSettlement>15/03/2024 10:00</DateSettlement>" &
        "<Activity><ID>1</ID><Start>05/03/2024 09:00</Start><Code>80048</Code><Net>300</Net><PaymentAmount>300</PaymentAmount></Activity>" &
        "<Activity><ID>2</ID><Start>05/03/2024 09:00</Start><Code>82947</Code><Net>200</Net><PaymentAmount>0</PaymentAmount><DenialCode>MNEC-004</DenialCode></Activity>" &
        "</Claim></Remittance.Advice>"

    ''' <summary>
    ''' Returns whatever LoadXMLfile returns. With the defaults, two calls submit the identical
    ''' file, which is how the duplicate refusal is reached.
    ''' </summary>
    Private Function Load(Optional ByVal adviceXml As String = Advice, Optional ByVal fileName As String = "ra_0315.xml") As String
        Dim xml As New XmlDocument
        xml.LoadXml(adviceXml)
        Return New EClaimRemittanceBLL().LoadXMLfile(New EclaimRemitanceLoadxmlDto With {
            .XMLDoc = xml, .txtfilename = fileName, .txtsenderID = "TPA01", .SenderID = "TPA01", .FileID = "F77", .RecordCount = 1,
            .Ttansdate = "15/03/2024 10:00", .Trdate = New Date(2024, 3, 15), .UserID = "ADMN"}, "")
    End Function

    ''' <summary>
    ''' Seeds the same bill, insurance and denial code as the first test but no earlier
    ''' eclaimremitance row, so the first load here gets REM_NO 1. The bmc_slno 0101000005 is the
    ''' claim ID's 0101 followed by bill 5 padded to six digits.
    ''' </summary>
    Private Sub PutBill()
        TestDb.StartPage()
        TestDb.Empty("eclaimremitance", "eclaimdenialmast", "eclaimfullypaid", "eclaimdenial", "remittancelog", "eclaimdenialcode", "billmast", "patinsurance", "prodescription")
        TestDb.Exec("INSERT INTO eclaimdenialcode (denial_code, denial_descr) VALUES ('MNEC-004', 'SERVICE NOT CLINICALLY INDICATED')")
        TestDb.Exec("INSERT INTO billmast (bmc_slno, bm_no, pt_no, ptc_name, ins_slno) VALUES ('0101000005', '5', 'P001', 'JOHN MATHEW', 'S1')")
        TestDb.Exec("INSERT INTO patinsurance (ins_slno, in_code, tp_code, po_code) VALUES ('S1', 'I1', 'T1', 'P9')")
    End Sub

    <Fact>
    Public Sub RemittanceFileIsLoadedOnceAndListed()
        TestDb.StartPage()
        TestDb.Empty("eclaimremitance", "eclaimdenialmast", "eclaimfullypaid", "eclaimdenial", "remittancelog", "eclaimdenialcode", "billmast", "patinsurance", "prodescription")
        ' An existing remittance numbered 3 makes this file REM_NO 4, which every later query
        ' filters on.
        TestDb.Exec("INSERT INTO eclaimremitance (rem_no, filename) VALUES (3, 'old.xml')")
        TestDb.Exec("INSERT INTO eclaimdenialcode (denial_code, denial_descr) VALUES ('MNEC-004', 'SERVICE NOT CLINICALLY INDICATED')")
        TestDb.Exec("INSERT INTO billmast (bmc_slno, bm_no, pt_no, ptc_name, ins_slno) VALUES ('0101000005', '5', 'P001', 'JOHN MATHEW', 'S1')")
        TestDb.Exec("INSERT INTO patinsurance (ins_slno, in_code, tp_code, po_code) VALUES ('S1', 'I1', 'T1', 'P9')")

        Dim loaded = Load()
        Dim again = Load()
        Dim listed As DataTable = New EClaimRemittanceBLL().Getloadremitance(4)

        Assert.Null(loaded)
        ' The refusal text must match exactly, including the two trailing dots.
        Assert.Equal("This File is already Processed..", again)
        Assert.Equal(New Date(2024, 3, 15, 10, 0, 0), TestDb.Rows("SELECT trans_date FROM eclaimremitance WHERE rem_no = 4").Rows(0)(0))
        ' P001 is not in the advice; it comes from the bill matched by the claim ID. The stored
        ' billno '01015' is the claim's 0101 joined to bill number 5.
        Assert.Equal("P001", TestDb.Rows("SELECT pt_no FROM eclaimfullypaid WHERE rem_no = 4 AND billno = '01015'").Rows(0)(0))
        Dim denied = TestDb.Rows("SELECT denialcode, netamount, in_code, ptc_ptname FROM eclaimdenial WHERE rem_no = 4")
        Assert.Equal("MNEC-004", denied.Rows(0)("denialcode"))
        Assert.Equal(200D, denied.Rows(0)("netamount"))
        ' I1 is reached through billmast.ins_slno S1 into patinsurance, two joins away from the
        ' advice.
        Assert.Equal("I1", denied.Rows(0)("in_code"))
        Assert.Equal(1L, TestDb.Rows("SELECT count(*) FROM eclaimdenialmast WHERE rem_no = 4 AND module = 'BIL'").Rows(0)(0))
        Assert.Equal(1L, TestDb.Rows("SELECT count(*) FROM remittancelog WHERE rem_no = 4 AND fileid = 'F77'").Rows(0)(0))
        Assert.Equal(2, listed.Rows.Count)
        Dim paid = listed.Select("CPT_CODE = '80048'")(0)
        Dim rejected = listed.Select("CPT_CODE = '82947'")(0)
        ' The listing shows the bill's own bm_no 5, not the stored '01015'. REJ equals Net minus
        ' PaymentAmount in these rows: 300 - 300 = 0 for the paid line and 200 - 0 = 200 for the
        ' denied one.
        Assert.Equal("5", paid("BILLNO"))
        Assert.Equal(300D, paid("NETAMOUNT"))
        Assert.Equal(0D, paid("REJ"))
        Assert.Equal(200D, rejected("REJ"))
        ' The uppercase description seeded in eclaimdenialcode comes back in title case.
        Assert.Equal("Service Not Clinically Indicated", rejected("DENIALDESC"))
    End Sub

    <Fact>
    Public Sub DummyRemittancesAreListedFromTheDummyTables()
        TestDb.StartPage()
        TestDb.Empty("eclaimremitance", "eclaimdenial", "eclaimfullypaid", "eclaimremitancedummy", "eclaimdenialdummy", "eclaimfullypaiddummy")
        TestDb.Exec("INSERT INTO eclaimremitance (rem_no, filename, submissiondate) VALUES (4, 'ra_0315.xml', '2024-03-15')")
        TestDb.Exec("INSERT INTO eclaimfullypaid (rem_no, netamount) VALUES (4, 300)")
        TestDb.Exec("INSERT INTO eclaimremitancedummy (rem_no, filename, submissiondate) VALUES (9, 'dummy_0316.xml', '2024-03-16')")
        TestDb.Exec("INSERT INTO eclaimfullypaiddummy (rem_no, netamount) VALUES (9, 120)")

        ' Empty filters and Nothing dates still return rows, but only from the dummy tables.
        ' Remittance 4 in the regular tables stays out, and PAIDAMT 120 comes from
        ' eclaimfullypaiddummy.
        Dim listed As DataTable = New EClaimRemittanceBLL().GetRemitanceDummyDetails("", "", Nothing, Nothing, "", "", "")

        Assert.Equal(1, listed.Rows.Count)
        Assert.Equal("dummy_0316.xml", listed.Rows(0)("FILENAME"))
        Assert.Equal(120D, CDec(listed.Rows(0)("PAIDAMT")))
    End Sub

    <Fact>
    Public Sub FileNamedWithAnApostropheIsLoadedAndLoggedAsSuccess()
        PutBill()

        ' The apostrophe must reach both eclaimdenialmast and remittancelog unchanged, and the log
        ' must read Success.
        Dim loaded = Load(fileName:="st mary's ra_0316.xml")

        Assert.Null(loaded)
        Assert.Equal("st mary's ra_0316.xml", TestDb.Rows("SELECT filename FROM eclaimdenialmast WHERE rem_no = 1").Rows(0)(0))
        Dim logged = TestDb.Rows("SELECT filename, rlc_downloadstatus FROM remittancelog WHERE rem_no = 1").Rows(0)
        Assert.Equal({"st mary's ra_0316.xml", "Success"}, {logged("filename"), logged("rlc_downloadstatus")})
    End Sub

    <Fact>
    Public Sub RecoveredPaymentLeavesTheDeniedNetAsClaimedWhateverItsDigits()
        PutBill()
        ' A negative PaymentAmount of -20 on a denied activity with a Net of 90.
        Dim advice = "<Remittance.Advice><Claim><ID>BIL-X-0101-5</ID><IDPayer>MEM123</IDPayer><PaymentReference>PAY78</PaymentReference><DateSettlement>16/03/2024 10:00</DateSettlement>" &
            "<Activity><ID>1</ID><Start>05/03/2024 09:00</Start><Code>82947</Code><Net>90</Net><PaymentAmount>-20</PaymentAmount><DenialCode>MNEC-004</DenialCode></Activity>" &
            "</Claim></Remittance.Advice>"

        Dim loaded = Load(advice, "ra_0316.xml")

        Assert.Null(loaded)
        ' The denial row keeps the claimed Net of 90 as its netamount, regardless of the payment
        ' amount.
        Assert.Equal(90D, TestDb.Rows("SELECT netamount FROM eclaimdenial WHERE rem_no = 1").Rows(0)(0))
    End Sub

End Class
