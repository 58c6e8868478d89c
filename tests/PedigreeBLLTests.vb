' Saves one pedigree chart through PedigreeBLL.PageAction, then sends the same DTO again with new
' detail text, reading the chart back after each call. The serial that the first call writes onto
' the DTO is what makes the second call a rewrite, so the same object must be reused.
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' PedigreeBLL.PageAction saves a patient's family pedigree chart (PEDIGREE under the next
''' PGN_SLNO) when it has no serial yet and rewrites it when it has; GetPedigreeChart reads the
''' patient's charts back.
''' </summary>
Public Class PedigreeBLLTests

    Private Function NewChart(ByVal detail As String) As PedigreeDto
        Return New PedigreeDto With {.PtNo = "P0001", .VscSlNo = "V0001", .IpNo = "", .DoCode = "D001", .PgcDet = detail, .UserCode = "ADMN", .MultiHospitalCode = "01"}
    End Function

    <Fact>
    Public Sub ChartIsSavedThenRewrittenUnderItsSerial()
        TestDb.StartPage()
        TestDb.Empty("pedigree", "doctor")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR')")
        ' The other patient's chart at serial 8 makes the next serial 9, and it must not appear in
        ' P0001's read-back.
        TestDb.Exec("INSERT INTO pedigree (pgn_slno, pt_no, do_code, pgc_det) VALUES (8, 'P0009', 'D001', 'OTHER')")

        Dim chart = NewChart("{""father"":""DIABETIC""}")
        Dim saved = New PedigreeBLL().PageAction(chart)
        Dim afterSave As DataTable = New PedigreeBLL().GetPedigreeChart(New PedigreeDto With {.PtNo = "P0001"})
        chart.PgcDet = "{""father"":""DIABETIC"",""mother"":""HYPERTENSIVE""}"
        Dim rewritten = New PedigreeBLL().PageAction(chart)
        Dim afterEdit As DataTable = New PedigreeBLL().GetPedigreeChart(New PedigreeDto With {.PtNo = "P0001"})

        Assert.True(saved)
        Assert.True(rewritten)
        ' PgnSlNo is filled in as text; read back from the table, the serial compares as the
        ' number 9.
        Assert.Equal("9", chart.PgnSlNo)
        Assert.Equal(1, afterSave.Rows.Count)
        ' The detail is JSON text and comes back exactly as it was given.
        Assert.Equal("{""father"":""DIABETIC""}", afterSave.Rows(0)("PGCDETL"))
        Assert.Equal(1, afterEdit.Rows.Count)
        Assert.Equal(9D, CDec(afterEdit.Rows(0)("PGNSLNO")))
        Assert.Equal("{""father"":""DIABETIC"",""mother"":""HYPERTENSIVE""}", afterEdit.Rows(0)("PGCDETL"))
        Assert.Equal("01", afterEdit.Rows(0)("MHCODE"))
    End Sub

End Class
