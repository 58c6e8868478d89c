' Saves urinary tract infection forms with their antibiotic lines through UTIEntryBLL and reads
' them back through the class's own read methods and straight from the tables. Form builds a
' complete form for P1, IP1 and D001. Given builds three course lines: the middle one is empty and
' the first has a trailing space in its name. A first save writes the new serial into UTSlNo, and
' copying that serial into NewPageMode makes the next save update the same form. The last fact
' edits the procedure mapping only for the hospital passed to TestDb.StartPage.
Imports System.Collections.Generic
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' UTIEntryBLL.SaveUTIFormEntry writes an in-patient's urinary tract infection form (UTIENTRYFORM,
''' next UEN_SLNO) with its antibiotic courses (UTIANTIBIOGRAM, numbered 1, 2, ... leaving out empty
''' lines); LoadPrevUTIEntryView and LoadPrevUTIAntibioEntry read them back; given its UEN_SLNO the
''' form is updated, not added.
''' </summary>
Public Class UTIEntryBLLTests

    Private ReadOnly EventDay As Date = New Date(2024, 3, 5, 14, 30, 0)

    Private Function Form(ByVal diagnosis As String) As UTIEntryDTO
        Return New UTIEntryDTO With {.Ptno = "P1", .Ipno = "IP1", .Docode = "D001", .Mhcode = "01", .Uscode = "ADMN", .Diagnosis = diagnosis,
            .BriefHistory = "CATHETERISED ON ADMISSION", .DeviceInsDate = EventDay.AddDays(-3), .EventDate = EventDay, .CathDays = "3", .PatAnyFever = "Y",
            .LabPositive = "Y", .LabMicro = "E. COLI"}
    End Function

    Private Function Given() As List(Of UTIEntryDTO)
        ' The trailing space in CEFTRIAXONE does not survive the save, the empty line gets no row,
        ' and AMIKACIN follows.
        Return New List(Of UTIEntryDTO) From {
            New UTIEntryDTO With {.AntibioName = "CEFTRIAXONE ", .AntibioDays = "5", .AntibioStart = EventDay},
            New UTIEntryDTO With {.AntibioName = "", .AntibioDays = ""},
            New UTIEntryDTO With {.AntibioName = "AMIKACIN", .AntibioDays = "3"}}
    End Function

    Private Sub Empty()
        TestDb.Empty("utientryform", "utiantibiogram")
    End Sub

    <Fact>
    Public Sub FormIsWrittenWithItsCoursesAndReadBack()
        TestDb.StartPage()
        Empty()
        Dim entry = Form("CAUTI")

        Assert.True(New UTIEntryBLL().SaveUTIFormEntry(entry, Given()))
        Dim found As DataTable = New UTIEntryBLL().LoadPrevUTIEntryView("P1", "IP1", "D001")
        Dim courses As DataTable = New UTIEntryBLL().LoadPrevUTIAntibioEntry("P1", "IP1", "D001", entry.UTSlNo)

        ' The save writes the new serial back into the DTO; with empty tables it is 1.
        Assert.Equal("1", entry.UTSlNo)
        Assert.Equal("CAUTI", found.Rows.Cast(Of DataRow).Single()("UEC_DIAGNOSIS"))
        Assert.Equal(EventDay, found.Rows(0)("UED_EVENTDATE"))
        Assert.Equal(EventDay.AddDays(-3), found.Rows(0)("UED_DEVICEDATE"))
        Assert.Equal("E. COLI", found.Rows(0)("UEC_MICROORGANISM"))
        ' Courses are numbered 1 and 2 in the order of the filled lines, skipping the empty one.
        ' Only the first line has a start date.
        Assert.Equal({"CEFTRIAXONE", "AMIKACIN"}, courses.Rows.Cast(Of DataRow).OrderBy(Function(r) CDec(r("UAN_CNT"))).Select(Function(r) CStr(r("UAC_NAME"))).ToArray())
        Assert.Equal({1D, 2D}, courses.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("UAN_CNT"))).OrderBy(Function(n) n).ToArray())
        Assert.Equal(EventDay, courses.Rows.Cast(Of DataRow).Single(Function(r) CDec(r("UAN_CNT")) = 1D)("UAD_STARTDATE"))
    End Sub

    <Fact>
    Public Sub FormWithItsSerialIsUpdated()
        TestDb.StartPage()
        Empty()
        Dim entry = Form("CAUTI")
        Call New UTIEntryBLL().SaveUTIFormEntry(entry, Given())
        Dim edited = Form("ASYMPTOMATIC BACTERIURIA")
        ' NewPageMode holding the saved serial turns this save into an update of that form.
        edited.NewPageMode = entry.UTSlNo

        Assert.True(New UTIEntryBLL().SaveUTIFormEntry(edited, New List(Of UTIEntryDTO) From {New UTIEntryDTO With {.AntibioName = "NITROFURANTOIN", .AntibioDays = "7"}}))

        Dim found As DataTable = New UTIEntryBLL().LoadPrevUTIEntryView("P1", "IP1", "D001")
        Assert.Equal("ASYMPTOMATIC BACTERIURIA", found.Rows.Cast(Of DataRow).Single()("UEC_DIAGNOSIS"))
        Dim courses = TestDb.Rows("SELECT uac_name FROM utiantibiogram ORDER BY uan_cnt")
        ' The single new line replaces course 1, while course 2, AMIKACIN, from the first save
        ' stays.
        Assert.Equal({"NITROFURANTOIN", "AMIKACIN"}, courses.Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray())
    End Sub

    <Fact>
    Public Sub EditedFormKeepsItsCoursesPastAnEmptyLineAndAddsANewOne()
        TestDb.StartPage()
        Empty()
        Dim entry = Form("CAUTI")
        Call New UTIEntryBLL().SaveUTIFormEntry(entry, Given())
        Dim edited = Form("CAUTI")
        edited.NewPageMode = entry.UTSlNo
        Dim courses = Given()
        courses.Add(New UTIEntryDTO With {.AntibioName = "MEROPENEM", .AntibioDays = "7"})

        Assert.True(New UTIEntryBLL().SaveUTIFormEntry(edited, courses))

        Dim found = TestDb.Rows("SELECT uan_cnt || ' ' || uac_name FROM utiantibiogram ORDER BY uan_cnt")
        ' Resending the same lines plus MEROPENEM keeps numbers 1 and 2 despite the empty line and
        ' adds MEROPENEM as 3, with no duplicates.
        Assert.Equal({"1 CEFTRIAXONE", "2 AMIKACIN", "3 MEROPENEM"}, found.Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray())
    End Sub

    <Fact>
    Public Sub MappingIsEditedAndCancelledOnlyInTheCurrentHospital()
        ' Hospital 01 is the current one, and both hospitals have URC and URE rows.
        TestDb.StartPage("01")
        TestDb.Empty("utiproceduremapping")
        TestDb.Exec("INSERT INTO utiproceduremapping (pd_code, pdc_desc, upn_order, mh_code) VALUES " &
                    "('URC', 'URINE CULTURE', 1, '01'), ('URC', 'URINE CULTURE', 1, '02'), ('URE', 'URINE ROUTINE', 2, '01'), ('URE', 'URINE ROUTINE', 2, '02')")

        Assert.True(New UTIEntryBLL().InsertMappedProcedures(New UTIProcedureMapDTO With {.ProCode = "URC", .ProDesc = "CULTURE AND SENSITIVITY", .OrderNo = "3"}))
        Assert.True(New UTIEntryBLL().InsertMappedProcedures(New UTIProcedureMapDTO With {.ProCode = "URE", .CancelVal = "C"}))

        Dim found = TestDb.Rows("SELECT mh_code || ' ' || pd_code || ' ' || pdc_desc FROM utiproceduremapping ORDER BY mh_code, pd_code")
        ' The URC edit renames only 01's row, and cancelling URE with CancelVal "C" removes only
        ' 01's row. Both rows of hospital 02 stay as they were.
        Assert.Equal({"01 URC CULTURE AND SENSITIVITY", "02 URC URINE CULTURE", "02 URE URINE ROUTINE"}, found.Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray())
    End Sub

End Class
