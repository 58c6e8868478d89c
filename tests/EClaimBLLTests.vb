Imports System.Collections.Generic
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' EClaimBLL.Btngeneratefn: generating an e-claim submission. It takes the next submission number
''' (GEN_INSSUBMISSTIONNO from INS_PARAM, which it moves on), writes INS_ECLAIMSUB with its insurers
''' (INS_ECLAIMSUBDETL) and, for each ticked bill only, an INS_CLAIMSTATUS row 'S' with the bill's
''' claim flag set; Getdgsubsearch and GetIncode read the submission back.
''' </summary>
Public Class EClaimBLLTests

    <Fact>
    Public Sub SubmissionIsWrittenForTickedBillsAndReadBack()
        TestDb.StartPage()
        TestDb.Empty("ins_param", "ins_eclaimsub", "ins_eclaimsubdetl", "ins_claimstatus", "billmast", "tpamaster", "insurancemaster")
        TestDb.Exec("INSERT INTO ins_param (ins_key, inc_mhcode, ins_subno) VALUES ('SUB', '01', 41)")
        TestDb.Exec("INSERT INTO tpamaster (tp_code, tpa_name) VALUES ('T1', 'NEXTCARE')")
        TestDb.Exec("INSERT INTO insurancemaster (in_code, inc_desc) VALUES ('I1', 'AXA GULF')")
        TestDb.Exec("INSERT INTO billmast (bmc_slno, bm_no) VALUES ('B1', 'LB/1'), ('B2', 'LB/2')")
        Dim claim As New EClaimbtngenerateDto With {
            .UserID = "ADMN", .MHCode = "01", .TPAval = "T1", .Insval = "I1", .Fdate = New Date(2024, 3, 1), .Tdate = New Date(2024, 3, 31), .XMLFilename = "sub42.xml",
            .SubComponents = New List(Of EclaimbtngeneratedgNwInsDto) From {New EclaimbtngeneratedgNwInsDto With {.Incode = "I1", .Pocode = "P9"}},
            .RequestedComponents = New List(Of EclaimbtngeneratedgecalimDto) From {
                New EclaimbtngeneratedgecalimDto With {.chkflg = True, .Strmodule = "BIL", .strmuduleSlno = "B1", .StrInsSlno = "S1", .subamount = 750.5},
                New EclaimbtngeneratedgecalimDto With {.chkflg = False, .Strmodule = "BIL", .strmuduleSlno = "B2", .StrInsSlno = "S2", .subamount = 90}}}

        Dim subNo = New EClaimBLL().Btngeneratefn(claim)
        Dim submission As DataTable = New EClaimBLL().Getdgsubsearch(subNo)
        Dim insurers As DataTable = New EClaimBLL().GetIncode(subNo)

        Assert.Equal("42", subNo)
        Assert.Equal(42D, TestDb.Rows("SELECT ins_subno FROM ins_param WHERE ins_key = 'SUB'").Rows(0)(0))
        Assert.Equal(1, submission.Rows.Count)
        Assert.Equal("NEXTCARE", submission.Rows(0)("TPA_NAME"))
        Assert.Equal("AXA GULF", submission.Rows(0)("INC_DESC"))
        Assert.Equal(New Date(2024, 3, 31), submission.Rows(0)("IND_SUBTO"))
        Assert.Equal("I1", insurers.Rows(0)("IN_CODE"))
        Dim status = TestDb.Rows("SELECT ins_mainslno, ins_status, inn_number, ind_submittedamt, us_code FROM ins_claimstatus WHERE ins_subno = 42")
        Assert.Equal(1, status.Rows.Count)
        Assert.Equal("B1", status.Rows(0)("ins_mainslno"))
        Assert.Equal("S", status.Rows(0)("ins_status"))
        Assert.Equal(750.5D, status.Rows(0)("ind_submittedamt"))
        Assert.Equal("S", TestDb.Rows("SELECT bmc_claim FROM billmast WHERE bmc_slno = 'B1'").Rows(0)(0))
        Assert.Equal(DBNull.Value, TestDb.Rows("SELECT bmc_claim FROM billmast WHERE bmc_slno = 'B2'").Rows(0)(0))
    End Sub

End Class
