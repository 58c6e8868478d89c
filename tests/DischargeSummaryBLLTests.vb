Imports System.Collections.Generic
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' DischargeSummaryBLL.SaveEditDischargeSummary opens the discharge summary of an admission
''' (DISCHARGESUMMARY, next DS_SLNO, with the admission's dates, doctor and bed) and fills the
''' template's columns, text or date; GetDischargeSummary reads it back. The admission moves from
''' 'ADM' to 'DSP'.
''' </summary>
Public Class DischargeSummaryBLLTests

    <Fact>
    Public Sub SummaryOfAnAdmissionIsWrittenAndReadBack()
        TestDb.StartPage()
        TestDb.Empty("dischargesummary", "ipadmiss", "doctor")
        TestDb.Exec("INSERT INTO dischargesummary (ds_slno, ip_no, pt_no) VALUES (7, 'IP000', 'P009')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR')")
        TestDb.Exec("INSERT INTO ipadmiss (ip_no, pt_no, do_code, bd_code, ipd_date, ipc_curstatus) VALUES ('IP001', 'P001', 'D001', 'B12', $1, 'ADM')", New Date(2024, 3, 1, 9, 30, 0))
        Dim review As New Date(2024, 3, 13, 10, 0, 0)

        Assert.True(New DischargeSummaryBLL().SaveEditDischargeSummary(New List(Of DischargeSummaryTransDto) From {
            New DischargeSummaryTransDto With {.ColumnName = "DSC_COURSE", .DischargeText = "UNEVENTFUL RECOVERY"},
            New DischargeSummaryTransDto With {.ColumnName = "DSC_ADVICE", .DischargeText = "REVIEW AFTER ONE WEEK"},
            New DischargeSummaryTransDto With {.ColumnName = "REVIEWDATE", .DischargeText = review.ToString(), .textmode = "D"}}, "IP001"))
        Dim summary As DataTable = New DischargeSummaryBLL().GetDischargeSummary("IP001")

        Assert.Equal(1, summary.Rows.Count)
        Dim row = summary.Rows(0)
        Assert.Equal(8D, row("DS_SLNO"))
        Assert.Equal("UNEVENTFUL RECOVERY", row("DSC_COURSE"))
        Assert.Equal("REVIEW AFTER ONE WEEK", row("DSC_ADVICE"))
        Assert.Equal(review, row("REVIEWDATE"))
        Assert.Equal(New Date(2024, 3, 1, 9, 30, 0), row("IPD_DATE"))
        Assert.Equal("P001", row("PT_NO"))
        Assert.Equal("D001", row("DO_CODE"))
        Assert.Equal("B12", row("BDC_NO"))
        Assert.Equal("ADMN", row("US_CODE"))
        Assert.Equal("01", row("DSC_MHCODE"))
        Assert.Equal("DSP", TestDb.Rows("SELECT ipc_curstatus FROM ipadmiss").Rows(0)(0))
    End Sub

End Class
