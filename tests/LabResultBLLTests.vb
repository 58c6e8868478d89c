Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' LabResultBLL.SaveFreeFormResult enters a free-form (report text) lab result: a REPORTDEF row
''' under a GEN_DEFINE_SLNO serial, and the bill's test marked entered by the technician;
''' GetFreeFormResult reads it back with the format, the technician and the test group.
''' </summary>
Public Class LabResultBLLTests

    <Fact>
    Public Sub FreeFormResultIsEnteredAndReadBack()
        TestDb.StartPage()
        TestDb.Empty("reportdef", "defrepo", "labtechnician", "testresult", "prodescription", "progroup")
        TestDb.Exec("INSERT INTO defrepo (df_code, dfc_desc) VALUES ('DF1', 'PERIPHERAL SMEAR')")
        TestDb.Exec("INSERT INTO labtechnician (lt_code, ltc_desc) VALUES ('LT1', 'RAHUL (LAB TECH)')")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc) VALUES ('PS', 'PERIPHERAL SMEAR STUDY')")
        TestDb.Exec("INSERT INTO progroup (pg_code, pgc_desc) VALUES ('HEM', 'HAEMATOLOGY')")
        TestDb.Exec("INSERT INTO testresult (bmc_slno, bmc_cnt, pd_code, tsc_pdcodesub, laboutlet, pg_code) VALUES ('B1', '1', 'PS', 'PS', 'LAB1', 'HEM'), ('B1', '2', 'CBC', 'HB', 'LAB1', 'HEM')")
        Dim result As New FreeFormDTO With {.BMC_SLNO = "B1", .BMC_CNT = "1", .PD_CODE = "PS", .PD_CODEmain = "PS", .DF_CODE = "DF1", .RPC_SLNO = "",
            .RPC_HEAD = "PERIPHERAL SMEAR", .RPC_DETAILS = "RBC: NORMOCYTIC NORMOCHROMIC", .RPC_DONE = "LT1", .US_CODE = "ADMN", .OU_CODE = "LAB1", .MH_CODE = "01"}

        Dim saved = New LabResultBLL().SaveFreeFormResult(result)

        Assert.Equal(Date.Now.Year & "01000001", saved.RPC_SLNO)
        Dim found = New LabResultBLL().GetFreeFormResult(New FreeFormDTO With {.BMC_SLNO = "B1", .PD_CODE = "PS", .BMC_CNT = "1"}).Rows.Cast(Of DataRow).Single()
        Assert.Equal("RBC: NORMOCYTIC NORMOCHROMIC", found("RPC_DETAILS1"))
        Assert.Equal("PERIPHERAL SMEAR", found("DFC_DESC"))
        Assert.Equal("RAHUL (LAB TECH)", found("LTC_DESC"))
        Assert.Equal("HAEMATOLOGY", found("TESTGROUPNAME"))
        Assert.Equal("PERIPHERAL SMEAR STUDY", found("PDC_DESC"))
        Assert.Equal({"Y", Nothing}, TestDb.Rows("SELECT tsc_entered FROM testresult ORDER BY bmc_cnt").Rows.Cast(Of DataRow).Select(Function(r) If(IsDBNull(r(0)), Nothing, CStr(r(0)))).ToArray())
    End Sub

End Class
