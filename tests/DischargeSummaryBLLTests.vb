Imports System.Collections.Generic
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' DischargeSummaryBLL.SaveEditDischargeSummary opens the discharge summary of an admission
''' (DISCHARGESUMMARY, next DS_SLNO, 1 for the first, with the admission's dates, doctor and bed)
''' and fills the template's columns, text or date; GetDischargeSummary reads it back. The
''' admission moves from 'ADM' to 'DSP'.
''' </summary>
Public Class DischargeSummaryBLLTests

    <Fact>
    Public Sub SummaryOfAnAdmissionIsWrittenAndReadBack()
        TestDb.StartPage()
        TestDb.Empty("dischargesummary", "ipadmiss", "doctor")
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
        Assert.Equal(1D, row("DS_SLNO"))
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

    <Fact>
    Public Sub TemplateFieldAndDepartmentLayoutAreSavedAndShown()
        TestDb.StartPage()
        TestDb.Empty("dissummtemplate", "dissummreporttemplate")
        TestDb.Exec("INSERT INTO dissummtemplate (dtn_slno, dtc_desc, dtc_dbcolumnname, dtc_displaydesc, dtc_status, dtn_sortorder) VALUES (1, 'DIAGNOSIS', 'DSC_DIAGNOSIS', 'Diagnosis', 'Y', 1)")
        TestDb.Exec("INSERT INTO dissummreporttemplate (dtn_slno, dtc_dpcode, dtc_desc, dtc_displaydescrpt, dtn_sortorderrpt) VALUES (1, 'SUR', 'DIAGNOSIS', 'Surgical Diagnosis', 5), (1, 'MED', 'DIAGNOSIS', 'Old', 9)")
        Dim course As New DischargeSummaryDto With {.Description = "COURSE IN HOSPITAL", .ColumnName = "DSC_COURSE", .DisplayDesc = "Course", .Status = "Y", .SortOrder = 2, .Type = "E"}

        Assert.True(New DischargeSummaryBLL().SaveEditDischargeTemp(course, "N"c))
        Assert.True(New DischargeSummaryBLL().SaveDischargeRpt(New List(Of DischargeSummaryDto) From {
            New DischargeSummaryDto With {.SlNo = 1, .DpCode = "MED", .Description = "DIAGNOSIS", .DisplayDescRpt = "Final Diagnosis", .SortOrderRpt = 2, .Selected = 1},
            New DischargeSummaryDto With {.SlNo = 2, .DpCode = "MED", .Description = "COURSE IN HOSPITAL", .DisplayDescRpt = "Hospital Course", .SortOrderRpt = 1, .Selected = 1},
            New DischargeSummaryDto With {.SlNo = 3, .DpCode = "MED", .Description = "UNUSED", .Selected = 0}}))
        Assert.True(New DischargeSummaryBLL().SaveEditDischargeTempRpt(New DischargeSummaryDto With {.SlNo = 2, .DpCode = "MED", .Description = "COURSE IN HOSPITAL",
            .DisplayDescRpt = "Course", .SortOrderRpt = 1, .TemplateReqd = "Y"}))
        Dim medicine As DataTable = New DischargeSummaryBLL().GetDischargeTemplate("MED")

        Assert.Equal(2, course.SlNo)
        Assert.Equal(2, medicine.Rows.Count)
        Assert.Equal({"DSC_DIAGNOSIS", "DSC_COURSE"}, {medicine.Rows(0)("DTC_DBCOLUMNNAME"), medicine.Rows(1)("DTC_DBCOLUMNNAME")})
        Assert.Equal({"Final Diagnosis", "Course"}, {medicine.Rows(0)("DTC_DISPLAYDESCRPT"), medicine.Rows(1)("DTC_DISPLAYDESCRPT")})
        Assert.Equal({2D, 1D}, {CDec(medicine.Rows(0)("DTN_SORTORDERRPT")), CDec(medicine.Rows(1)("DTN_SORTORDERRPT"))})
        Assert.Equal({"N", "Y"}, {medicine.Rows(0)("DTC_TEMPLATE"), medicine.Rows(1)("DTC_TEMPLATE")})
        Assert.Equal("COURSE IN HOSPITAL", medicine.Rows(1)("DataExist"))
        Assert.Equal(2L, TestDb.Rows("SELECT count(*) FROM dissummreporttemplate WHERE dtc_dpcode = 'MED'").Rows(0)(0))
        Assert.Equal("Surgical Diagnosis", New DischargeSummaryBLL().GetDischargeTemplate("SUR").Rows(0)("DTC_DISPLAYDESCRPT"))
    End Sub

End Class
