' Tests the discharge summary business layer. Each test runs TestDb.StartPage and seeds only the
' tables it reads. Tests cover writing an admission's summary from column-and-text pairs, and
' saving template fields and a department's report layout. Others cover refusing a signature with
' an empty password and saving a doctor list before any summary exists. Two tests share the ward
' seeded by Ward, which itself calls StartPage, to search and list summaries with transfers and
' cross visits. The last lists a patient's files and the discharge images.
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
        ' The admission in 'ADM' supplies the date, patient, doctor and bed that the new summary
        ' row carries.
        TestDb.Exec("INSERT INTO ipadmiss (ip_no, pt_no, do_code, bd_code, ipd_date, ipc_curstatus) VALUES ('IP001', 'P001', 'D001', 'B12', $1, 'ADM')", New Date(2024, 3, 1, 9, 30, 0))
        Dim review As New Date(2024, 3, 13, 10, 0, 0)

        ' Each entry names a dischargesummary column and its text. The REVIEWDATE entry has
        ' textmode 'D', so its text, made by review.ToString(), is read back below as a Date equal
        ' to review.
        Assert.True(New DischargeSummaryBLL().SaveEditDischargeSummary(New List(Of DischargeSummaryTransDto) From {
            New DischargeSummaryTransDto With {.ColumnName = "DSC_COURSE", .DischargeText = "UNEVENTFUL RECOVERY"},
            New DischargeSummaryTransDto With {.ColumnName = "DSC_ADVICE", .DischargeText = "REVIEW AFTER ONE WEEK"},
            New DischargeSummaryTransDto With {.ColumnName = "REVIEWDATE", .DischargeText = review.ToString(), .textmode = "D"}}, "IP001"))
        Dim summary As DataTable = New DischargeSummaryBLL().GetDischargeSummary("IP001")

        Assert.Equal(1, summary.Rows.Count)
        Dim row = summary.Rows(0)
        ' With the table emptied, the first summary gets DS_SLNO 1, read back as a decimal.
        Assert.Equal(1D, row("DS_SLNO"))
        Assert.Equal("UNEVENTFUL RECOVERY", row("DSC_COURSE"))
        Assert.Equal("REVIEW AFTER ONE WEEK", row("DSC_ADVICE"))
        Assert.Equal(review, row("REVIEWDATE"))
        Assert.Equal(New Date(2024, 3, 1, 9, 30, 0), row("IPD_DATE"))
        Assert.Equal("P001", row("PT_NO"))
        Assert.Equal("D001", row("DO_CODE"))
        Assert.Equal("B12", row("BDC_NO"))
        ' US_CODE 'ADMN' and DSC_MHCODE '01' are filled although SaveEditDischargeSummary receives
        ' only the entries and the admission number.
        Assert.Equal("ADMN", row("US_CODE"))
        Assert.Equal("01", row("DSC_MHCODE"))
        Assert.Equal("DSP", TestDb.Rows("SELECT ipc_curstatus FROM ipadmiss").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub TemplateFieldAndDepartmentLayoutAreSavedAndShown()
        TestDb.StartPage()
        TestDb.Empty("dissummtemplate", "dissummreporttemplate")
        ' One active template field, DIAGNOSIS, is seeded as serial 1; the report template has it
        ' for both SUR and MED.
        TestDb.Exec("INSERT INTO dissummtemplate (dtn_slno, dtc_desc, dtc_dbcolumnname, dtc_displaydesc, dtc_status, dtn_sortorder) VALUES (1, 'DIAGNOSIS', 'DSC_DIAGNOSIS', 'Diagnosis', 'Y', 1)")
        TestDb.Exec("INSERT INTO dissummreporttemplate (dtn_slno, dtc_dpcode, dtc_desc, dtc_displaydescrpt, dtn_sortorderrpt) VALUES (1, 'SUR', 'DIAGNOSIS', 'Surgical Diagnosis', 5), (1, 'MED', 'DIAGNOSIS', 'Old', 9)")
        Dim course As New DischargeSummaryDto With {.Description = "COURSE IN HOSPITAL", .ColumnName = "DSC_COURSE", .DisplayDesc = "Course", .Status = "Y", .SortOrder = 2, .Type = "E"}

        ' After the save, course.SlNo is 2, the serial after the seeded 1, written back onto the
        ' DTO.
        Assert.True(New DischargeSummaryBLL().SaveEditDischargeTemp(course, "N"c))
        ' After this call MED has exactly two report rows. DIAGNOSIS now shows 'Final Diagnosis'
        ' with order 2, the entry with Selected 0 is absent, and SUR's row keeps its display text.
        Assert.True(New DischargeSummaryBLL().SaveDischargeRpt(New List(Of DischargeSummaryDto) From {
            New DischargeSummaryDto With {.SlNo = 1, .DpCode = "MED", .Description = "DIAGNOSIS", .DisplayDescRpt = "Final Diagnosis", .SortOrderRpt = 2, .Selected = 1},
            New DischargeSummaryDto With {.SlNo = 2, .DpCode = "MED", .Description = "COURSE IN HOSPITAL", .DisplayDescRpt = "Hospital Course", .SortOrderRpt = 1, .Selected = 1},
            New DischargeSummaryDto With {.SlNo = 3, .DpCode = "MED", .Description = "UNUSED", .Selected = 0}}))
        ' The COURSE row is then edited: its display becomes 'Course' and TemplateReqd 'Y' shows
        ' as DTC_TEMPLATE.
        Assert.True(New DischargeSummaryBLL().SaveEditDischargeTempRpt(New DischargeSummaryDto With {.SlNo = 2, .DpCode = "MED", .Description = "COURSE IN HOSPITAL",
            .DisplayDescRpt = "Course", .SortOrderRpt = 1, .TemplateReqd = "Y"}))
        Dim medicine As DataTable = New DischargeSummaryBLL().GetDischargeTemplate("MED")

        Assert.Equal(2, course.SlNo)
        Assert.Equal(2, medicine.Rows.Count)
        Assert.Equal({"DSC_DIAGNOSIS", "DSC_COURSE"}, {medicine.Rows(0)("DTC_DBCOLUMNNAME"), medicine.Rows(1)("DTC_DBCOLUMNNAME")})
        Assert.Equal({"Final Diagnosis", "Course"}, {medicine.Rows(0)("DTC_DISPLAYDESCRPT"), medicine.Rows(1)("DTC_DISPLAYDESCRPT")})
        ' The rows are not ordered by report sort order: the row with 2 comes before the row with
        ' 1.
        Assert.Equal({2D, 1D}, {CDec(medicine.Rows(0)("DTN_SORTORDERRPT")), CDec(medicine.Rows(1)("DTN_SORTORDERRPT"))})
        Assert.Equal({"N", "Y"}, {medicine.Rows(0)("DTC_TEMPLATE"), medicine.Rows(1)("DTC_TEMPLATE")})
        Assert.Equal("COURSE IN HOSPITAL", medicine.Rows(1)("DataExist"))
        Assert.Equal(2L, TestDb.Rows("SELECT count(*) FROM dissummreporttemplate WHERE dtc_dpcode = 'MED'").Rows(0)(0))
        Assert.Equal("Surgical Diagnosis", New DischargeSummaryBLL().GetDischargeTemplate("SUR").Rows(0)("DTC_DISPLAYDESCRPT"))
    End Sub

    <Fact>
    Public Sub DoctorWithoutASignatureCannotSignWithAnEmptyPassword()
        TestDb.StartPage()
        TestDb.Empty("dischargesummary", "signature")
        ' The doctor has a summary row but the signature table is empty.
        TestDb.Exec("INSERT INTO dischargesummary (ds_slno, ip_no, do_code) VALUES (1, 'IP001', 'D001')")

        Assert.False(New DischargeSummaryBLL().ValidateUpdateDocPassword("D001", "", "1"))

        ' The failed check leaves dsc_signauth NULL, so nothing is written on refusal.
        Assert.Equal(DBNull.Value, TestDb.Rows("SELECT dsc_signauth FROM dischargesummary").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub DoctorListIsSavedBeforeTheAdmissionHasASummary()
        TestDb.StartPage()
        ' dischargesummary is emptied, so the doctor list is saved for an admission with no
        ' summary yet.
        TestDb.Empty("dischargesummary", "doctorsettings")

        Assert.True(New DischargeSummaryBLL().SaveDoctorDetails(New List(Of DischargeSummaryDto) From {
            New DischargeSummaryDto With {.DoctorCode = "D001", .DoctorName = "ANIL KUMAR", .Rank = "1", .DoctorQual = "MD"}}, "P001", "IP001"))

        Dim doctors As DataTable = New DischargeSummaryBLL().GetDoctorSettings("IP001")
        Assert.Equal(1, doctors.Rows.Count)
        Assert.Equal("D001", doctors.Rows(0)("DO_CODE"))
    End Sub

    ''' <summary>IP001 is admitted (no salutation) with a cross visit; IP002 is discharged, with a transfer.</summary>
    Private Sub Ward()
        TestDb.StartPage()
        TestDb.Empty("ipadmiss", "doctor", "speciality", "bed", "nurstation", "salutation", "patient", "dischargesummary", "transferdoc", "patcrossvisit")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name, sp_code) VALUES ('D001', 'ANIL KUMAR', 'S1'), ('D002', 'RAVI', 'S1')")
        TestDb.Exec("INSERT INTO speciality (sp_code, dp_code) VALUES ('S1', 'MED')")
        TestDb.Exec("INSERT INTO bed (bd_code, bdc_no, ns_code) VALUES ('B1', '101', 'N1'), ('B2', '102', 'N1')")
        TestDb.Exec("INSERT INTO nurstation (ns_code, nsc_desc) VALUES ('N1', 'WARD 1')")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MR', 'MR.')")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname) VALUES ('P001', 'JOHN'), ('P002', 'MARY')")
        ' IP001 is admitted with no sa_code. IP002 is discharged with status 'D' and a discharge
        ' date, and has a salutation.
        TestDb.Exec("INSERT INTO ipadmiss (ip_no, pt_no, do_code, bd_code, ipd_date, ipc_mhcode) VALUES ('IP001', 'P001', 'D001', 'B1', $1, '01')", New Date(2024, 3, 1))
        TestDb.Exec("INSERT INTO ipadmiss (ip_no, pt_no, do_code, bd_code, sa_code, ipd_date, ipd_disc, ipc_status, ipc_mhcode) VALUES ('IP002', 'P002', 'D001', 'B2', 'MR', $1, $2, 'D', '01')", New Date(2024, 3, 2), New Date(2024, 3, 9))
        ' The cross visit on IP001 has serial 7, the value both Ward tests look for; IP002 is
        ' transferred to D002 as T2.
        TestDb.Exec("INSERT INTO patcrossvisit (cv_slno, ip_no, do_code, cvc_ipop, cvc_mhcode, cv_date) VALUES (7, 'IP001', 'D002', 'I', '01', $1)", New Date(2024, 3, 3))
        TestDb.Exec("INSERT INTO transferdoc (tr_slno, ip_no, tr_crdocode, mh_code, trd_date) VALUES ('T2', 'IP002', 'D002', '01', $1)", New Date(2024, 3, 4))
    End Sub

    <Fact>
    Public Sub AdmittedOnlySearchLeavesOutTransfersOfDischargedPatientsAndCrossVisitsNeedNoSalutation()
        Ward()

        ' With these arguments only IP001 comes back; discharged IP002 is absent even though it
        ' has a transfer.
        Dim admitted As DataTable = New DischargeSummaryBLL().SearchDischargeSummary("", "", Nothing, Nothing, Nothing, Nothing, "N", "Y", "", 50, 1, 0, "Y")
        ' With 'Y' as the seventh argument the result includes cross-visit row 7 exactly once,
        ' although IP001 has no sa_code to join a salutation.
        Dim withCrossVisits As DataTable = New DischargeSummaryBLL().SearchDischargeSummary("", "", Nothing, Nothing, Nothing, Nothing, "Y")

        Assert.Equal({"IP001"}, admitted.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("ip_no"))).ToArray())
        Assert.Single(withCrossVisits.Select("CV_SLNO = 7"))
    End Sub

    <Fact>
    Public Sub ApprovedSummariesAreListedWithTransfersAndCrossVisits()
        Ward()
        ' Only IP001 gets an approved summary; IP002 has no summary row.
        TestDb.Exec("INSERT INTO dischargesummary (ds_slno, ip_no, do_code, dsc_approval) VALUES (1, 'IP001', 'D001', 'Y')")

        ' With 'N','Y' the listing has two rows, and IP002's row carries transfer T2 although
        ' IP002 has no summary.
        Dim withTransfers As DataTable = New DischargeSummaryBLL().GetDischargeSummarydtl("", "", Nothing, Nothing, "N", "Y", "01")
        ' With 'Y','N' the listing includes cross-visit row 7 once.
        Dim withCrossVisits As DataTable = New DischargeSummaryBLL().GetDischargeSummarydtl("", "", Nothing, Nothing, "Y", "N", "01")

        Assert.Equal(2, withTransfers.Rows.Count)
        Assert.Equal("T2", withTransfers.Select("ip_no = 'IP002'")(0)("tr_slno"))
        Assert.Single(withCrossVisits.Select("CV_SLNO = 7"))
    End Sub

    <Fact>
    Public Sub FilesAreListedForThePatientAndImagesUnderTheirOwnSummary()
        TestDb.StartPage()
        TestDb.Empty("dischargesummary", "dischargepatientfiles", "ipcomplaintexam", "emr_datamast")
        ' Summary 2 belongs to transfer T1, while summary 1 has no transfer.
        TestDb.Exec("INSERT INTO dischargesummary (ds_slno, ip_no, do_code, tr_slno) VALUES (1, 'IP001', 'D001', NULL), (2, 'IP001', 'D002', 'T1')")
        TestDb.Exec("INSERT INTO dischargepatientfiles (dpn_slno, ds_slno, pt_no, ip_no, do_code, dpc_filetype, dpc_ftpfilename, dpd_docdate, dpd_eddate) VALUES " &
                    "(1, 1, 'P001', 'IP001', 'D001', 'Image', 'XRAY.JPG', $1, $1), (2, 2, 'P001', 'IP001', 'D002', 'Image', 'ECG.JPG', $1, $1)", New Date(2024, 3, 5))

        ' Loadfile by patient returns both files, one under each summary.
        Dim files As DataTable = New DischargeSummaryBLL().Loadfile("P001")
        ' GetDischargeImages returns only XRAY.JPG, from summary 1, which has no transfer, and not
        ' ECG.JPG from transferred summary 2; the file name comes back in ICC_DATA.
        Dim images As DataTable = New DischargeSummaryBLL().GetDischargeImages("IP001")

        Assert.Equal(2, files.Rows.Count)
        Assert.Equal({"XRAY.JPG"}, images.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("ICC_DATA"))).ToArray())
    End Sub

End Class
