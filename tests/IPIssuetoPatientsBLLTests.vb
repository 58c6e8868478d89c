Imports System.Collections.Generic
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' IPIssuetoPatientsBLL: the outlet's issues to an admitted patient (pharmacy bills, PBILLMAST)
''' are listed newest first without the cancelled ones (GetMasterData), and an issue's lines with
''' item names and the batch's stock (GetChildDatas). SaveIssueToPatient is not run here: it ends
''' in the stock procedure OUT_MED_PROCESSDATE, which this database does not have.
''' </summary>
Public Class IPIssuetoPatientsBLLTests

    <Fact>
    Public Sub IssuesOfTheAdmissionAreListedWithTheirLines()
        TestDb.StartPage()
        TestDb.Empty("pbillmast", "pbilldetl", "meddesc", "phamedstock", "tax", "doctor", "users", "discountauthority", "discountcategory", "surmast")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR')")
        TestDb.Exec("INSERT INTO users (us_code, usc_name) VALUES ('ADMN', 'ADMIN')")
        TestDb.Exec("INSERT INTO pbillmast (bmc_slno, bm_no, bmd_date, hoc_ptname, ip_no, ou_code, do_code, us_code, bmc_cancel) VALUES " &
                    "('1', 'I000001', $1, 'JOHN MATHEW', 'IP1', 'OU1', 'D001', 'ADMN', 'N'), ('2', 'I000002', $2, 'JOHN MATHEW', 'IP1', 'OU1', 'D001', 'ADMN', 'N'), " &
                    "('3', 'I000003', $2, 'JOHN MATHEW', 'IP1', 'OU1', 'D001', 'ADMN', 'Y'), ('4', 'I000004', $2, 'JOHN MATHEW', 'IP1', 'OU2', 'D001', 'ADMN', 'N'), " &
                    "('5', 'I000005', $2, 'MARY JOSE', 'IP2', 'OU1', 'D001', 'ADMN', 'N')",
                    Date.Today.AddHours(9), Date.Today.AddHours(15))
        TestDb.Exec("INSERT INTO meddesc (it_code, itc_desc) VALUES ('IT1', 'DOLO 650'), ('IT2', 'PANTOP 40')")
        TestDb.Exec("INSERT INTO pbilldetl (bmc_slno, bm_no, ou_code, it_code, itc_docno, itc_slno, itc_batchno, bdn_qty, bdn_amount, bdc_cancel) VALUES " &
                    "('2', 'I000002', 'OU1', 'IT1', 'GR1', '1', 'B22', 10, 20, 'N'), ('2', 'I000002', 'OU1', 'IT2', 'GR1', '2', 'P7', 5, 60, 'Y')")
        TestDb.Exec("INSERT INTO phamedstock (it_code, itc_docno, itc_slno, itc_batchno, ou_code, itn_qty) VALUES ('IT1', 'GR1', '1', 'B22', 'OU1', 90)")

        Dim issues As DataTable = New IPIssuetoPatientsBLL().GetMasterData("IP1", "OU1")
        Dim lines As DataTable = New IPIssuetoPatientsBLL().GetChildDatas("2", "I000002", "OU1")

        Assert.Equal({"I000002", "I000001"}, issues.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("IssueNo"))).ToArray())
        Assert.Equal("ANIL KUMAR", issues.Rows(0)("DOC_NAME"))
        Assert.Equal("ADMIN", issues.Rows(0)("UserName"))
        Assert.Equal("N", issues.Rows(0)("BillRefund"))
        Assert.Equal(Date.Today.ToString("dd/MM/yyyy") & " 03:00:00 PM", issues.Rows(0)("RequestDate"))
        Assert.Equal(1, lines.Rows.Count)
        Assert.Equal("DOLO 650", lines.Rows(0)("ITC_DESC"))
        Assert.Equal(10D, lines.Rows(0)("BDN_QTY"))
        Assert.Equal(90D, lines.Rows(0)("ActQty"))
    End Sub

    <Fact>
    Public Sub IssueWithALineOfNoQuantityIsRefused()
        TestDb.StartPage()
        TestDb.Empty("pbillmast", "pbilldetl")
        Dim issue As New IPIssuetoPatientsDto With {.IP_NO = "IP1", .PT_NO = "P1", .OU_CODE = "OU1"}
        Dim lines As New List(Of IPIssuetoPatientsDto) From {New IPIssuetoPatientsDto With {.IT_CODE = "IT1", .BDN_QTY = 2},
                                                            New IPIssuetoPatientsDto With {.IT_CODE = "IT2", .BDN_QTY = 0, .BDN_LOOSE = 0}}

        Dim refused = Assert.Throws(Of Exception)(Function() New IPIssuetoPatientsBLL().SaveIssueToPatient(issue, lines))

        Assert.Equal("Quantity or Loose quantity cannot be zero..", refused.Message)
        Assert.Equal(0L, TestDb.Rows("SELECT count(*) FROM pbillmast").Rows(0)(0))
    End Sub

End Class
