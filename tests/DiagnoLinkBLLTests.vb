Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' DiagnoLinkBLL.SaveOPRemarks: the claim reviewer's remarks, modifier and approval code go on a
''' service line of an insured out-patient bill (BILLDETL); GetRemarksEntry lists the bill's lines
''' with them and the amount claimed from the insurer.
''' </summary>
Public Class DiagnoLinkBLLTests

    <Fact>
    Public Sub RemarksOnABillLineAreSavedAndListedWithTheClaim()
        TestDb.StartPage()
        TestDb.Empty("billmast", "billdetl", "prodescription", "testresult", "scanresult", "doctor", "refundbilldetl", "refundbillmast")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc, cpt_code, pdc_alias) VALUES ('P01', 'COMPLETE BLOOD COUNT', '85025', 'CBC')")
        TestDb.Exec("INSERT INTO billmast (bmc_slno, bm_no, bmd_date, bmc_cacr, sc_code) VALUES ('B001', '15', $1, 'R', 'SC1')", New Date(2024, 3, 5))
        TestDb.Exec("INSERT INTO billdetl (bmc_slno, bmc_cnt, bm_no, bmd_date, pd_code, bdc_activityid, bmn_netamt, rpc_scheme, rpn_copayment) " &
                    "VALUES ('B001', '1', '15', $1, 'P01', 'A1', 400, 'Y', 40)", New Date(2024, 3, 5))

        Assert.True(New DiagnoLinkBLL().SaveOPRemarks("BIL", "B001", "FASTING SAMPLE", "25", "A1", "B001", "APR-778", "", "P01"))
        Dim lines As DataTable = New DiagnoLinkBLL().GetRemarksEntry("B001", "BIL", "N")

        Assert.Equal(1, lines.Rows.Count)
        Assert.Equal("COMPLETE BLOOD COUNT", lines.Rows(0)("Itemdesc"))
        Assert.Equal("FASTING SAMPLE", lines.Rows(0)("Remarks"))
        Assert.Equal("25", lines.Rows(0)("Modifier"))
        Assert.Equal("APR-778", lines.Rows(0)("ApprovalCode"))
        Assert.Equal(360D, lines.Rows(0)("Claim"))
        Assert.Equal(40D, lines.Rows(0)("ClaimTopup"))
    End Sub

End Class
