' Runs DepartmentIssueBLL against the test database. PutStock seeds pharmacy PH1, department OT1
' and one 40-unit batch of M001, while Issue and Line build the master and line DTOs. Each test
' saves an issue and then checks the issue tables, the batch quantities or the tables read back.
' Marking goes through IndentBLL and cancelling through DeleteDepartmentIssue, and one test runs
' save, mark and cancel in that order.
Imports System.Collections.Generic
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' DepartmentIssueBLL.SaveDepatmentIssue issues stock from a pharmacy to a department: the issue
''' (DEPTISSUEMAST) under the outlet's next issue number and a new serial, its lines (DEPTISSUEDETL)
''' as long as each batch holds the quantity; GetMasterData and GetChildTableData read it back. A
''' line above the batch's stock saves nothing. The issue takes its quantity out of the pharmacy's batch; once a
''' line is marked, it comes into the department's batch (same keys) where the department keeps stock; a
''' cancellation puts both back.
''' </summary>
Public Class DepartmentIssueBLLTests

    ''' <summary>
    ''' Empties the issue, outlet, stock, item and hospital tables before seeding, so every test
    ''' that calls it starts from the single batch.
    ''' </summary>
    Private Sub PutStock()
        TestDb.Empty("deptissuemast", "deptissuedetl", "outlet", "phamedstock", "meddesc", "hospital")
        TestDb.Exec("INSERT INTO hospital (hoc_name, hoc_centralhospital, hon_fmonth) VALUES ('GENERAL HOSPITAL', 'N', 1)")
        ' ouc_stock is N for PH1 and Y for OT1. The first test checks that OT1's Y is carried onto
        ' the saved line.
        TestDb.Exec("INSERT INTO outlet (ou_code, ouc_desc, ouc_stock, ouc_mhcode) VALUES ('PH1', 'MAIN PHARMACY', 'N', '01'), ('OT1', 'OPERATION THEATRE', 'Y', '01')")
        TestDb.Exec("INSERT INTO meddesc (it_code, itc_desc) VALUES ('M001', 'GLOVES 7.5')")
        ' The only batch holds 40 units of M001 in PH1, keyed by document type GRN, number GRN5,
        ' batch G77 and serial S1. Line uses the same keys.
        TestDb.Exec("INSERT INTO phamedstock (it_code, ou_code, itc_doctype, itc_docno, itc_batchno, itc_slno, itn_qty) VALUES ('M001', 'PH1', 'GRN', 'GRN5', 'G77', 'S1', 40)")
    End Sub

    ''' <summary>
    ''' Issue from PH1 to OT1 for amount 120 under the given issue number.
    ''' </summary>
    Private Function Issue(ByVal imNo As String) As DepartmentIssueDto
        Return New DepartmentIssueDto With {.IMC_OUCODE = "OT1", .IM_NO = imNo, .IMN_AMOUNT = 120, .Ou_COde = "PH1", .UserCode = "ADMN", .MultiHospitalCode = "01"}
    End Function

    ''' <summary>
    ''' IDN_QOH is the batch's 40. The qty argument is what each test varies against that stock.
    ''' </summary>
    Private Function Line(ByVal imNo As String, ByVal qty As Integer) As DepartmentIssueDto
        Return New DepartmentIssueDto With {.IM_NO = imNo, .IMC_OUCODE = "OT1", .Ou_COde = "PH1", .IT_CODE = "M001", .ITC_BATCHNO = "G77", .ITC_SLNO = "S1",
            .IDN_QTY = qty, .ITN_PRATE = 4, .IDN_AMOUNT = 120, .ITN_MRP = 5, .ITD_EXPDATE = New Date(2026, 6, 30), .ITD_DOCDT = New Date(2024, 1, 2),
            .ITC_DOCNO = "GRN5", .ITC_DOCTYPE = "GRN", .IDN_QOH = 40}
    End Function

    <Fact>
    Public Sub IssueToADepartmentIsWrittenAndReadBack()
        TestDb.StartPage()
        PutStock()

        ' With the issue table empty, the first number for PH1 is "1".
        Dim imNo = New DepartmentIssueBLL().GenerateIssueNo("PH1")
        Assert.True(New DepartmentIssueBLL().SaveDepatmentIssue(Issue(imNo), New List(Of DepartmentIssueDto) From {Line(imNo, 30)}))

        Assert.Equal("1", imNo)
        Dim issues As DataTable = New DepartmentIssueBLL().GetMasterData("PH1")
        Assert.Equal(1, issues.Rows.Count)
        Assert.Equal("OPERATION THEATRE", issues.Rows(0)("DepName"))
        Assert.Equal(120D, issues.Rows(0)("Amount"))
        Dim reqNo = CStr(issues.Rows(0)("ReqNo"))
        ' The request serial starts with the current calendar year, so the expected value follows
        ' the clock; in 2024 it would be "202401000001".
        Assert.Equal(Date.Now.Year & "01000001", reqNo)
        ' Lines are read by issue number, outlet and the request serial read above.
        Dim lines As DataTable = New DepartmentIssueBLL().GetChildTableData("1", "PH1", reqNo)
        Assert.Equal(1, lines.Rows.Count)
        Assert.Equal("GLOVES 7.5", lines.Rows(0)("MEDDESC"))
        Assert.Equal(30D, lines.Rows(0)("Qty"))
        ' Expiry comes back as text in dd/MM/yyyy form.
        Assert.Equal("30/06/2026", lines.Rows(0)("BExpDate"))
        ' BActQty is the batch left after the issue: 40 − 30 = 10.
        Assert.Equal(10D, lines.Rows(0)("BActQty"))
        ' The saved line carries OT1's ouc_stock value Y.
        Assert.Equal("Y", TestDb.Rows("SELECT ouc_stock FROM deptissuedetl").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub LineAboveTheBatchStockSavesNothing()
        TestDb.StartPage()
        PutStock()

        ' 41 is one more than the batch's 40, so the save returns False.
        Assert.False(New DepartmentIssueBLL().SaveDepatmentIssue(Issue("1"), New List(Of DepartmentIssueDto) From {Line("1", 41)}))

        ' The refusal leaves no master row either, not only no line.
        Assert.Equal(0L, TestDb.Rows("SELECT count(*) FROM deptissuemast").Rows(0)(0))
        Assert.Equal(0L, TestDb.Rows("SELECT count(*) FROM deptissuedetl").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub MarkedIssueMovesTheBatchIntoAStockKeepingWardUntilCancelled()
        TestDb.StartPage()
        PutStock()
        ' These tables are emptied so the marking starts without their rows, and the batch gets
        ' tax T0 and a later expiry.
        TestDb.Empty("phameddetl", "phaparam", "tax", "deptmedissuedetl")
        TestDb.Exec("UPDATE phamedstock SET tx_code = 'T0', itd_expdate = $1", New Date(2030, 6, 30))
        TestDb.Exec("INSERT INTO phaparam (ou_code) VALUES ('PH1'), ('OT1')")
        TestDb.Exec("INSERT INTO tax (tx_code) VALUES ('T0')")
        Dim bll As New DepartmentIssueBLL
        ' Sums ITN_QTY over the M001 batch rows of PH1 and then OT1, giving a two-element array in
        ' that order.
        Dim stock = Function() {"PH1", "OT1"}.Select(Function(ou) bll.GeBatchDetailsForMedicine("M001", ou).Rows.Cast(Of DataRow).Sum(Function(r) CDec(r("ITN_QTY")))).ToArray()
        ' Builds a 30-unit line with the batch's tax and expiry for the given issue number.
        Dim lines = Function(imNo As String)
                        Dim l = Line(imNo, 30)
                        l.TX_CODE = "T0" : l.ITD_EXPDATE = New Date(2030, 6, 30)
                        Return New List(Of DepartmentIssueDto) From {l}
                    End Function

        Assert.True(bll.SaveDepatmentIssue(Issue("1"), lines("1")))
        Dim reqNo = CStr(bll.GetMasterData("PH1").Rows(0)("ReqNo"))
        ' The marking names the request serial and the batch keys of the saved line.
        Assert.True(New IndentBLL().SaveDeptIssueMarkingData(New List(Of DeptIssueMarkingDto) From {
            New DeptIssueMarkingDto With {.IMC_Slno = reqNo, .IT_Code = "M001", .ITC_Doc_Type = "GRN", .ITC_Doc_No = "GRN5", .ITC_SlNo = "S1"}}))
        ' After marking, PH1 holds 40 − 30 = 10 and OT1's batch holds 30.
        Assert.Equal({10D, 30D}, stock())
        ' A second issue of 30 fails because PH1's batch now holds only 10.
        Assert.False(bll.SaveDepatmentIssue(Issue("2"), lines("2")))

        ' Cancels issue 1 by number, outlet and request serial.
        Assert.True(bll.DeleteDepartmentIssue(New DepartmentIssueDto With {.IM_NO = "1", .Ou_COde = "PH1", .Imc_Slno = reqNo, .UserCode = "ADMN"}))
        ' The cancellation gives PH1 its 40 back and leaves OT1 with 0.
        Assert.Equal({40D, 0D}, stock())
    End Sub

    <Fact>
    Public Sub TwoLinesOfOneBatchTogetherAboveItsStockSaveNothing()
        TestDb.StartPage()
        PutStock()

        ' Each line asks for 30, which fits within 40 on its own. Together they ask for 60 from
        ' one batch, so the save fails.
        Assert.False(New DepartmentIssueBLL().SaveDepatmentIssue(Issue("1"), New List(Of DepartmentIssueDto) From {Line("1", 30), Line("1", 30)}))

        Assert.Equal(0L, TestDb.Rows("SELECT count(*) FROM deptissuedetl").Rows(0)(0))
        ' The batch still holds 40, so nothing was taken out.
        Assert.Equal(40D, TestDb.Rows("SELECT itn_qty FROM phamedstock WHERE ou_code = 'PH1'").Rows(0)(0))
    End Sub

End Class
