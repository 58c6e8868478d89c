' Checks that MRDSettingsBLL reads a missing flag as off and that saved settings come back
' unchanged. The save writes to OPPARAM, to the session hospital's OPPARAM_MULTI row and to a
' CLINICALPARAM row, and the tests inspect those tables directly before reading the values back
' through GetMRDSettngs. Saving twice checks that the CLINICALPARAM row is updated rather than
' duplicated.
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' MRDSettingsBLL: MrdSettingsSave updates the OP parameters (OPPARAM, OPPARAM_MULTI of the
''' session hospital) and writes the hospital's CLINICALPARAM row (inserted once, then updated);
''' GetMRDSettngs reads them back (OP flags through VW_OPPARAM).
''' </summary>
Public Class MRDSettingsBLLTests

    <Fact>
    Public Sub SettingsWithNoAutoChartOutFlagAreReadWithItOff()
        TestDb.StartPage()
        TestDb.Empty("opparam", "opparam_multi", "clinicalparam")
        ' opc_autocharout is NULL here, and the read must turn this missing flag into False;
        ' opn_chartlistcount 25 comes back as the integer ChartListCount.
        TestDb.Exec("INSERT INTO opparam (opc_prkey, opc_autocharout, opn_chartlistcount) VALUES ('OP', NULL, 25)")
        TestDb.Exec("INSERT INTO opparam_multi (mh_code) VALUES ('01')")

        Dim read As MRDSettingsDto = New MRDSettingsBLL().GetMRDSettngs()

        Assert.NotNull(read)
        Assert.False(read.AutoChartout)
        Assert.Equal(25, read.ChartListCount)
    End Sub

    <Fact>
    Public Sub SettingsAreSavedAndReadBack()
        TestDb.StartPage()
        TestDb.Empty("opparam", "opparam_multi", "clinicalparam")
        TestDb.Exec("INSERT INTO opparam (opc_prkey, opc_autocharout) VALUES ('OP', 'N')")
        ' Two hospitals are seeded so the test can show that only the session hospital's row,
        ' '01', is written.
        TestDb.Exec("INSERT INTO opparam_multi (mh_code) VALUES ('01'), ('02')")
        Dim settings As New MRDSettingsDto With {.AutoChartout = True, .ChartListCount = 25, .AutoRefreshCheck = True, .AutoRefreshValue = 30,
            .DirectChartIssueOnly = True, .OpVisitCounter = "C1", .LastEMRConsultation = True, .MRDBlock = 3, .MRDView = 7, .AnalysisPath = " /mrd/analysis "}

        ' The settings are saved twice, the second time with MRDView changed from 7 to 9, so
        ' CLINICALPARAM gets one insert and then an update rather than a second row.
        Assert.True(New MRDSettingsBLL().MrdSettingsSave(settings))
        settings.MRDView = 9
        Assert.True(New MRDSettingsBLL().MrdSettingsSave(settings))

        Dim op = TestDb.Rows("SELECT opc_autocharout, opn_chartlistcount, opc_chartoutautorefreshdur, opc_directchartoutmrd, opc_directchartoutappr FROM opparam")
        ' Booleans are stored as 'Y'/'N', ChartListCount as the number 25 and AutoRefreshValue 30
        ' as the text '30'; DirectChartIssueOnly True is stored with opc_directchartoutappr 'N'.
        Assert.Equal("Y", op.Rows(0)("opc_autocharout"))
        Assert.Equal(25D, op.Rows(0)("opn_chartlistcount"))
        Assert.Equal("30", op.Rows(0)("opc_chartoutautorefreshdur"))
        Assert.Equal("N", op.Rows(0)("opc_directchartoutappr"))
        Assert.Equal("C1", TestDb.Rows("SELECT opc_mrdopcncode FROM opparam_multi WHERE mh_code = '01'").Rows(0)(0))
        ' Hospital '02' keeps its NULL counter code.
        Assert.True(IsDBNull(TestDb.Rows("SELECT opc_mrdopcncode FROM opparam_multi WHERE mh_code = '02'").Rows(0)(0)))
        Dim clinical = TestDb.Rows("SELECT mrd_blockdata, mrd_viewdata, diseaseanalysispath FROM clinicalparam WHERE mh_code = '01'")
        Assert.Equal(1, clinical.Rows.Count)
        Assert.Equal(9D, clinical.Rows(0)("mrd_viewdata"))
        ' AnalysisPath ' /mrd/analysis ' is stored with the spaces trimmed from both ends.
        Assert.Equal("/mrd/analysis", clinical.Rows(0)("diseaseanalysispath"))

        Dim read As MRDSettingsDto = New MRDSettingsBLL().GetMRDSettngs()

        Assert.True(read.AutoChartout)
        ' chartApprovalRights reads False because the approval column was saved as 'N'.
        Assert.False(read.chartApprovalRights)
        Assert.Equal(25, read.ChartListCount)
        Assert.Equal(30, read.AutoRefreshValue)
        Assert.True(read.DirectChartIssueOnly)
        Assert.Equal("C1", read.OpVisitCounter)
        Assert.True(read.LastEMRConsultation)
        Assert.Equal(3, read.MRDBlock)
        Assert.Equal(9, read.MRDView)
        Assert.Equal("/mrd/analysis", read.AnalysisPath)
    End Sub

End Class
