' Drives IPIssuetoPatientsBLL on the test database. The helper Issue builds an inpatient bill head
' for admission IP1 at outlet OU1, and the helper Line builds one line for batch B22 of document
' GR1. Tests save through SaveIssueToPatient, which fills BM_NO and BMC_SLNO on the passed head.
' They then use those values to read the issue back, or they check side effects on outlet, patient
' and credit-limit rows. The edit-and-cancel test seeds an existing bill directly and calls
' UpdateIssueToPatient before DeleteIssueToPatient on the same bill.
Imports System.Collections.Generic
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' IPIssuetoPatientsBLL.SaveIssueToPatient: a pharmacy outlet issues medicines to an admitted
''' patient as an inpatient bill (PBILLMAST numbered by GEN_PHA_BILLNO, one PBILLDETL per line;
''' the outlet's stock processing date goes back through OUT_MED_PROCESSDATE); GetMasterData lists
''' the admission's issues, newest first, without cancelled ones, and GetChildDatas an issue's lines
''' with the batch's stock. An issue with a line of no quantity is refused.
''' The discount of an issue is taken from the patient's discount balance (DISC_CHECK).
''' </summary>
Public Class IPIssuetoPatientsBLLTests

    Private Function Issue() As IPIssuetoPatientsDto
        ' The amounts agree with one line of 10 units at MRP 2: gross 20, net 20, all of it as
        ' credit.
        Return New IPIssuetoPatientsDto With {.IP_NO = "IP1", .PT_NO = "P1", .HOC_PTNAME = "JOHN MATHEW", .OU_CODE = "OU1", .DO_CODE = "D001", .BMC_CACR = "R",
            .BMC_IPOP = "I", .BMN_GRAMT = 20, .BMN_NETAMT = 20, .BMN_CREDIT = 20, .BMC_PATIENT = "Y", .BMC_MODULE = "IPISSUE"}
    End Function

    Private Function Line(ByVal item As String, ByVal qty As Integer, ByVal amount As Decimal) As IPIssuetoPatientsDto
        ' BDN_AMOUNT is supplied by the caller rather than worked out here, so tests pass amounts
        ' that match quantity × MRP (for example 10 × 2 = 20).
        Return New IPIssuetoPatientsDto With {.IT_CODE = item, .ITC_DOCNO = "GR1", .ITC_SLNO = "1", .ITC_BATCHNO = "B22", .ITD_EXPDATE = New Date(2028, 6, 30),
            .ITN_MRP = 2, .BDN_QTY = qty, .BDN_AMOUNT = amount, .ITN_STRIP = 1, .ITN_PACK = 1}
    End Function

    <Fact>
    Public Sub IssueIsBilledToTheAdmissionAndListedWithItsLines()
        TestDb.StartPage()
        TestDb.Empty("pbillmast", "pbilldetl", "phaparam", "nurseparam", "outlet", "meddesc", "phamedstock", "tax", "doctor", "users",
                     "discountauthority", "discountcategory", "surmast", "ipcreditlimit", "ipadmiss")
        ' The outlet's stock processing date starts three days ahead; after the save it is
        ' expected to equal today, the day of the issue.
        TestDb.Exec("INSERT INTO outlet (ou_code, oud_stedit) VALUES ('OU1', $1)", Date.Today.AddDays(3))
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR')")
        TestDb.Exec("INSERT INTO users (us_code, usc_name) VALUES ('ADMN', 'ADMIN')")
        TestDb.Exec("INSERT INTO meddesc (it_code, itc_desc) VALUES ('IT1', 'DOLO 650')")
        ' The batch holds 90 in stock, which GetChildDatas reports as ActQty.
        TestDb.Exec("INSERT INTO phamedstock (it_code, itc_docno, itc_slno, itc_batchno, ou_code, itn_qty) VALUES ('IT1', 'GR1', '1', 'B22', 'OU1', 90)")
        Dim issue = Me.Issue()

        Dim saved = New IPIssuetoPatientsBLL().SaveIssueToPatient(issue, New List(Of IPIssuetoPatientsDto) From {Line("IT1", 10, 20)})
        Dim issues As DataTable = New IPIssuetoPatientsBLL().GetMasterData("IP1", "OU1")
        ' GetChildDatas needs both the serial number and the bill number that the save wrote into
        ' the head.
        Dim lines As DataTable = New IPIssuetoPatientsBLL().GetChildDatas(CStr(issue.BMC_SLNO), issue.BM_NO, "OU1")

        ' SaveIssueToPatient reports success as the string "True", not as a Boolean.
        Assert.Equal("True", saved)
        Assert.Equal("I000001", issue.BM_NO)
        Assert.Equal({"I000001"}, issues.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("IssueNo"))).ToArray())
        Assert.Equal("ANIL KUMAR", issues.Rows(0)("DOC_NAME"))
        Assert.Equal("ADMIN", issues.Rows(0)("UserName"))
        Assert.Equal("N", issues.Rows(0)("BillRefund"))
        Assert.Equal(1, lines.Rows.Count)
        Assert.Equal("DOLO 650", lines.Rows(0)("ITC_DESC"))
        Assert.Equal(10D, lines.Rows(0)("BDN_QTY"))
        Assert.Equal(90D, lines.Rows(0)("ActQty"))
        ' The .Date part is taken so that any time part stored in oud_stedit does not affect the
        ' comparison.
        Assert.Equal(Date.Today, CDate(TestDb.Rows("SELECT oud_stedit FROM outlet").Rows(0)(0)).Date)
    End Sub

    <Fact>
    Public Sub IssueWithALineOfNoQuantityIsRefused()
        TestDb.StartPage()
        TestDb.Empty("pbillmast", "pbilldetl")

        ' The second line has quantity 0, so the whole issue is rejected with an Exception,
        ' including the valid first line.
        Dim refused = Assert.Throws(Of Exception)(Function() New IPIssuetoPatientsBLL().SaveIssueToPatient(Issue(),
            New List(Of IPIssuetoPatientsDto) From {Line("IT1", 2, 4), Line("IT2", 0, 0)}))

        Assert.Equal("Quantity or Loose quantity cannot be zero..", refused.Message)
        ' No bill head remains afterwards, so a refused issue leaves pbillmast untouched.
        Assert.Equal(0L, TestDb.Rows("SELECT count(*) FROM pbillmast").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub DiscountOfTheIssueIsTakenFromThePatientsBalance()
        TestDb.StartPage()
        TestDb.Empty("pbillmast", "pbilldetl", "outlet", "phamedstock", "patient")
        TestDb.Exec("INSERT INTO outlet (ou_code, oud_stedit) VALUES ('OU1', $1)", Date.Today)
        TestDb.Exec("INSERT INTO phamedstock (it_code, itc_docno, itc_slno, itc_batchno, ou_code, itn_qty) VALUES ('IT1', 'GR1', '1', 'B22', 'OU1', 90)")
        ' Patient P1 starts with a discount balance of 100.
        TestDb.Exec("INSERT INTO patient (pt_no, disc_bal) VALUES ('P1', 100)")
        Dim issue = Me.Issue()
        ' The issue carries a discount of 5, so after saving the balance is expected to be 100 − 5
        ' = 95.
        issue.BMN_DISAMT = 5

        ' The third argument, P1, names the patient whose discount balance is charged.
        Dim saved = New IPIssuetoPatientsBLL().SaveIssueToPatient(issue, New List(Of IPIssuetoPatientsDto) From {Line("IT1", 10, 20)}, "P1")

        Assert.Equal("True", saved)
        Assert.Equal(95D, CDec(TestDb.Rows("SELECT disc_bal FROM patient WHERE pt_no = 'P1'").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub ItemTakenOffACreditIssueGivesBackItsCreditAndACancelKeepsTheBiller()
        TestDb.StartPage()
        TestDb.Empty("pbillmast", "pbilldetl", "outlet", "phamedstock", "ipcreditlimit", "hospital", "applog")
        TestDb.Exec("INSERT INTO outlet (ou_code, oud_stedit) VALUES ('OU1', $1)", Date.Today)
        TestDb.Exec("INSERT INTO hospital (hon_decimal) VALUES (2)")
        ' Credit already given to IP1 is 30, the sum of the two existing lines (20 + 10).
        TestDb.Exec("INSERT INTO ipcreditlimit (ip_no, credit_limit, credit_given) VALUES ('IP1', 1000, 30)")
        TestDb.Exec("INSERT INTO pbillmast (bmc_slno, bm_no, ou_code, ip_no, bmc_cacr, bmn_credit, us_code) VALUES ('S1', 'I000001', 'OU1', 'IP1', 'R', 30, 'ADMN')")
        TestDb.Exec("INSERT INTO pbilldetl (bmc_slno, bm_no, ou_code, it_code, bdn_qty, bdn_amount, rpc_scheme, rpn_copayment, bdc_cancel) VALUES " &
                    "('S1', 'I000001', 'OU1', 'IT1', 10, 20, 'Y', 0, 'N'), ('S1', 'I000001', 'OU1', 'IT2', 5, 10, 'Y', 0, 'N')")
        Dim bll As New IPIssuetoPatientsBLL()

        ' Only the IT2 line is sent, marked Deleted. Its amount of 10 is given back to the credit,
        ' leaving 30 − 10 = 20.
        Dim edited = bll.UpdateIssueToPatient(New List(Of IPIssuetoPatientsDto) From {New IPIssuetoPatientsDto With {.BMC_SLNO = "S1", .IT_CODE = "IT2", .BDN_AMOUNT = 10, .BDN_QTY = 5, .ListDbState = ListDbStateEnum.Deleted}},
                                              "S1", "I000001", "OU1", "ADMN")
        Dim givenAfterEdit = CDec(TestDb.Rows("SELECT credit_given FROM ipcreditlimit").Rows(0)(0))
        ' A cancel by a different user, NURSE1, gives back the remaining 20 and takes credit_given
        ' to 0.
        Dim cancelled = bll.DeleteIssueToPatient("S1", "I000001", "OU1", "NURSE1")

        Assert.Equal("True", edited)
        Assert.Equal(20D, givenAfterEdit)
        Assert.Equal("True", cancelled)
        Assert.Equal(0D, CDec(TestDb.Rows("SELECT credit_given FROM ipcreditlimit").Rows(0)(0)))
        ' The cancel sets bmc_cancel to Y and records NURSE1 in bmc_canuscode, while us_code keeps
        ' the original biller ADMN.
        Assert.Equal({"Y", "ADMN", "NURSE1"}, TestDb.Rows("SELECT bmc_cancel, us_code, bmc_canuscode FROM pbillmast").Rows(0).ItemArray)
    End Sub

    <Fact>
    Public Sub MedicineCessIsTheOutletsPharmacySetting()
        TestDb.StartPage()
        TestDb.Empty("phaparam")
        ' Two outlets have different cess values. Asking for OU2 must return 5, not OU1's 2, so
        ' the lookup is made per outlet.
        TestDb.Exec("INSERT INTO phaparam (ou_code, psn_cess) VALUES ('OU1', 2), ('OU2', 5)")

        Assert.Equal(5, New IPIssuetoPatientsBLL().GetMedcineCess("OU2"))
    End Sub

End Class
