' Checks that saving one subjective global assessment returns True and stamps a serial back on the
' DTO. A filtered read then returns that row with its seven scores. A direct query confirms where
' the doctor, hospital and assessment date were stored.
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' SubGlobalAssessScoreBLL.Save writes a patient's subjective global assessment
''' (SUBGLOBALASSESSSCORE) under an FN_SUBGLOBASSES_SLNO serial of the year and hospital;
''' GetSubglobalAssessment reads its scores back.
''' </summary>
Public Class SubGlobalAssessScoreBLLTests

    <Fact>
    Public Sub AssessmentIsWrittenAndReadBack()
        TestDb.StartPage()
        TestDb.Empty("subglobalassessscore")
        Dim assessment As New SubGlobalAssessScoreDto With {
            .PT_No = "P0001", .Do_Code = "D001", .IP_NO = "IP0001", .US_Code = "ADMN", .mh_code = "01", .sac_date = New Date(2024, 3, 5),
            .SAN_WEIGHTCHANGE = 2, .SAN_CHANGEFOOD = 1, .SAN_GISYMPTOM = 3, .SAN_FUNCSTATUS = 1, .SAN_DISEASESTATE = 2, .SAN_LOSSOFSUBFAT = 1, .SAN_PRESENCEOEDEMA = 0}

        Dim saved = New SubGlobalAssessScoreBLL().Save(assessment)
        Dim found As DataTable = New SubGlobalAssessScoreBLL().GetSubglobalAssessment("pt_no = 'P0001' and ip_no = 'IP0001'")

        ' The serial starts with the current run year, not the 2024 assessment date, followed by
        ' 01000001 for the first row after emptying the table; a run in 2025 expects 202501000001.
        Dim slno = Date.Now.Year.ToString() & "01000001"
        Assert.True(saved)
        Assert.Equal(slno, assessment.sac_slno)
        Assert.Equal(1, found.Rows.Count)
        Assert.Equal(slno, found.Rows(0)("sac_slno"))
        Assert.Equal({2D, 1D, 3D, 1D, 2D, 1D, 0D}, {found.Rows(0)("san_weightchange"), found.Rows(0)("san_changefood"), found.Rows(0)("san_gisymptom"),
            found.Rows(0)("san_funcstatus"), found.Rows(0)("san_diseasestate"), found.Rows(0)("san_lossofsubfat"), found.Rows(0)("san_presenceoedema")})
        ' Reads the table directly, so the check does not depend on which columns
        ' GetSubglobalAssessment selects.
        Dim row = TestDb.Rows("SELECT do_code, us_code, sac_mhcode, sad_datetime FROM subglobalassessscore").Rows(0)
        Assert.Equal("D001", row("do_code"))
        Assert.Equal("01", row("sac_mhcode"))
        Assert.Equal(New Date(2024, 3, 5), row("sad_datetime"))
    End Sub

End Class
