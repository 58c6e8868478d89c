' Each test clears the request tables, seeds a doctor and two CT procedures, and saves forms built
' by NewForm through RadiologyRequestFormBLL. The forms are then read back by patient and visit,
' either with the form slno or without it. The first test checks the stored fields and their
' formatting. The second test checks that re-saving a visit keeps a single form and replaces its
' test list, and that rows of other patients are left alone.
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' RadiologyRequestFormBLL.SaveRequest writes a visit's radiology request form (RADIOLOGY_REQUEST
''' under the next SLNO, 1 for the first) with its tests (RADIOLOGY_REQUEST_TEST);
''' GetSavedPatientRadiologyRequest and GetSavedRadiologyTestsForPatient read them back. Saving the
''' visit again replaces the form.
''' </summary>
Public Class RadiologyRequestFormBLLTests

    ''' <summary>
    ''' Each procedure code passed in becomes one test line, with the same investigation description
    ''' and remark. The technician name contains an apostrophe, which tests how quoting and
    ''' read-back formatting handle it.
    ''' </summary>
    Private Function NewForm(ParamArray tests() As String) As RadiologyRequestFormDto
        Return New RadiologyRequestFormDto With {
            .PT_NO = "P0001", .VSC_SLNO = "V100", .DO_CODE = "D001", .US_CODE = "ADMN", .PAYMENT = "CASH", .LOCAL_EXAM = "TENDER RIF",
            .OTHER_DAIG = "?APPENDICITIS", .ALLERGIES = "NIL", .PREGNANT = "N", .CONTRAST = "Y", .SEDATION = "N",
            .APP_DATE = New Date(2024, 6, 3, 14, 7, 9), .TECHNICIAN = "O'BRIEN", .CONSENT = "Y",
            .RadiologyRequestList = tests.Select(Function(t) New RadiologyRequest With {.PD_CODE = t, .INV_DESC = "CT", .REMARKS = "URGENT"}).ToList()}
    End Function

    Private Sub PutTables()
        TestDb.StartPage()
        TestDb.Empty("radiology_request", "radiology_request_test", "doctor", "prodescription")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR')")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc) VALUES ('R10', 'CT ABDOMEN'), ('R11', 'CT PELVIS')")
    End Sub

    <Fact>
    Public Sub RequestFormIsWrittenWithItsTestsAndReadBack()
        PutTables()
        Dim form = NewForm("R10", "R11")

        Dim saved = New RadiologyRequestFormBLL().SaveRequest(form)
        Dim request As DataTable = New RadiologyRequestFormBLL().GetSavedPatientRadiologyRequest("P0001", "V100")
        Dim tests As DataTable = New RadiologyRequestFormBLL().GetSavedRadiologyTestsForPatient("P0001", "V100", "1")

        Assert.True(saved)
        ' The request table is empty, so the first form gets SLNO 1, which is written back into
        ' the DTO.
        Assert.Equal("1", form.SLNO)
        Assert.Equal(1, request.Rows.Count)
        Assert.Equal("ANIL KUMAR", request.Rows(0)("DocName"))
        Assert.Equal("?APPENDICITIS", request.Rows(0)("OtherDiag"))
        ' The app date is read back as text in day/month/year order on a 12-hour clock: 14:07:09
        ' on 3 June becomes "03/06/2024 02:07:09 PM".
        Assert.Equal("03/06/2024 02:07:09 PM", request.Rows(0)("AppDate"))
        ' The apostrophe in "O'BRIEN" comes back as a space.
        Assert.Equal("O BRIEN", request.Rows(0)("TechnisionName"))
        ' The descriptions are sorted before comparing, so the order of the returned rows doesn't
        ' matter. Both lines carry "URGENT", so reading row 0 is safe.
        Assert.Equal({"CT ABDOMEN", "CT PELVIS"}, tests.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("ProDesc"))).OrderBy(Function(s) s).ToArray())
        Assert.Equal("URGENT", tests.Rows(0)("Remarks"))
    End Sub

    <Fact>
    Public Sub SavingTheVisitAgainReplacesItsForm()
        PutTables()
        ' Another patient's form already holds slno 7, so this visit's first form is numbered 8.
        TestDb.Exec("INSERT INTO radiology_request (slno, pt_no, vsc_slno, do_code) VALUES (7, 'P0009', 'V050', 'D001')")
        Call New RadiologyRequestFormBLL().SaveRequest(NewForm("R10", "R11"))

        ' The second save of the same patient and visit, now with only R11, replaces the earlier
        ' form instead of adding one.
        Assert.True(New RadiologyRequestFormBLL().SaveRequest(NewForm("R11")))

        Dim request As DataTable = New RadiologyRequestFormBLL().GetSavedPatientRadiologyRequest("P0001", "V100")
        Dim tests As DataTable = New RadiologyRequestFormBLL().GetSavedRadiologyTestsForPatient("P0001", "V100")
        Assert.Equal(1, request.Rows.Count)
        ' The replaced form still has slno 8, not 9.
        Assert.Equal(8D, CDec(request.Rows(0)("Slno")))
        Assert.Equal({"R11"}, tests.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("PdCode"))).ToArray())
        ' count(*) comes back as a Long. The other patient's form is still there after the
        ' replace.
        Assert.Equal(1L, TestDb.Rows("SELECT count(*) FROM radiology_request WHERE pt_no = 'P0009'").Rows(0)(0))
    End Sub

End Class
