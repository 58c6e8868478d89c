' Builds one nurse assessment for visit V1, saves it through the plain and the ER save paths, and
' reads it back with the notes, pain and report readers. PutVisit clears the tables and leaves an
' older assessment numbered 40 for another patient, so a first save gets 41 and the readers must
' filter the older one out. The save writes its number back into the DTO, and the second test
' relies on that to turn its next save into an update. The last two tests cover a patient with no
' earlier assessment and a discharge summary for a visit that does not exist.
Imports System.Collections.Generic
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' CareDeskBLL.SaveCareDeskNurseNotes: the care desk nurse's assessment of a visit (vitals, notes,
''' triage in NURSE_ASSESSMENT under the next NA_SLNO, pain lines in NURSE_ASSES_PAIN) is shown by
''' GetNurseNotes and GetPainAssessments, and the pending visit moves on to 'B'. Saving it again
''' under its NA_SLNO updates that assessment and replaces its pain lines.
''' </summary>
Public Class CareDeskBLLTests

    Private Function Assessment() As CareDeskdto
        Dim note As New CareDeskdto With {.PatientNo = "P1", .VisltSlNo = "V1", .DocCode = "D001", .VisitDate = New Date(2024, 6, 5), .UserCode = "ADMN",
                                          .Temperature = 99, .Pulse = 88, .SBP = 130, .DBP = 85, .Weight = 72, .NurseNotes = "C/O CHEST PAIN SINCE MORNING", .TRIAGE = "2"}
        ' NCHCode 1 is SHARP in the character table seeded by PutVisit; the pain reader returns it
        ' by name.
        note.lstNursePain = New List(Of NurseAssesPain) From {New NurseAssesPain With {.NCHCode = 1, .NpLocation = "CHEST", .NpIntensity = "7", .NpDuration = "6 HRS"}}
        note.lstNurseAssessFun = New List(Of NurseAssesFunctionality)
        Return note
    End Function

    Private Sub PutVisit()
        TestDb.Empty("nurse_assessment", "nurse_asses_pain", "nurse_asses_functional", "nurse_asses_character", "users", "visitdetl")
        TestDb.Exec("INSERT INTO users (us_code, usc_name) VALUES ('ADMN', 'ADMIN')")
        TestDb.Exec("INSERT INTO nurse_asses_character (nch_code, nch_desc) VALUES ('1', 'SHARP'), ('2', 'DULL')")
        ' An existing assessment at 40, for P0/V0, fixes the next serial at 41.
        TestDb.Exec("INSERT INTO nurse_assessment (na_slno, pt_no, vsc_slno, nac_mhcode, nurse_notes) VALUES (40, 'P0', 'V0', '01', 'OLD NOTE')")
        ' Status P is the pending state that a save moves to B.
        TestDb.Exec("INSERT INTO visitdetl (vsc_slno, do_code, pt_no, vsc_status) VALUES ('V1', 'D001', 'P1', 'P')")
    End Sub

    <Fact>
    Public Sub NurseAssessmentIsSavedAndShownForTheVisit()
        TestDb.StartPage()
        PutVisit()
        Dim note = Assessment()

        Dim saved = New CareDeskBLL().SaveCareDeskNurseNotes(note)
        Dim notes As DataTable = New CareDeskBLL().GetNurseNotes("P1", "V1")
        Dim pain As DataTable = New CareDeskBLL().GetPainAssessments(note.NASlno)

        Assert.True(saved)
        ' The save stores the serial it used back on the DTO.
        Assert.Equal(41, note.NASlno)
        Assert.Equal(1, notes.Rows.Count)
        Assert.Equal("C/O CHEST PAIN SINCE MORNING", notes.Rows(0)("nurse_notes"))
        Assert.Equal(130D, CDec(notes.Rows(0)("opn_sbp")))
        Assert.Equal("2", notes.Rows(0)("triage"))
        Assert.Equal("ADMIN", notes.Rows(0)("USC_NAME"))
        Assert.Equal(1, pain.Rows.Count)
        Assert.Equal("SHARP", pain.Rows(0)("NP_CHARDESC"))
        Assert.Equal("CHEST", pain.Rows(0)("NP_LOCATION"))
        Assert.Equal("B", TestDb.Rows("SELECT vsc_status FROM visitdetl WHERE vsc_slno = 'V1'").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub SavingAgainUpdatesTheAssessmentAndReplacesItsPainLines()
        TestDb.StartPage()
        PutVisit()
        Dim note = Assessment()
        ' The first save sets note.NASlno to 41; with it set, the next save updates that
        ' assessment.
        Call New CareDeskBLL().SaveCareDeskNurseNotes(note)
        note.SBP = 120
        ' A new pain list with one line: after the save the old CHEST line must be gone.
        note.lstNursePain = New List(Of NurseAssesPain) From {New NurseAssesPain With {.NCHCode = 2, .NpLocation = "LEFT ARM", .NpIntensity = "4"}}

        Assert.True(New CareDeskBLL().SaveCareDeskNurseNotes(note))

        Dim notes As DataTable = New CareDeskBLL().GetNurseNotes("P1", "V1")
        Assert.Equal(1, notes.Rows.Count)
        Assert.Equal(120D, CDec(notes.Rows(0)("opn_sbp")))
        ' 41 is the serial taken by the first save.
        Dim pain As DataTable = New CareDeskBLL().GetPainAssessments(41)
        Assert.Equal(1, pain.Rows.Count)
        Assert.Equal("LEFT ARM", pain.Rows(0)("NP_LOCATION"))
    End Sub

    <Fact>
    Public Sub ERNoteIsSavedWithItsComplaintAndReportLines()
        TestDb.StartPage()
        PutVisit()
        TestDb.Empty("nursingreport")
        Dim note = Assessment()
        note.Complaints = "FALL FROM BIKE"
        note.TRIAGE = "1"
        ' Arrival at 07:30 and the report line at 07:45, both today.
        note.ARRIVALTIME = Date.Today.AddHours(7.5)
        note.OpnKey = 12
        note.lstNurseReports = New List(Of NursingReportsDto) From {
            New NursingReportsDto With {.NRC_DESC = "IV LINE SECURED", .NRD_DATE = Date.Today.AddHours(7.75), .FromER = "Y"c}}

        Dim saved = New CareDeskBLL().SaveERCareDeskNote(note)
        ' The third argument picks the ER assessment view, which carries the complaint and the
        ' arrival time.
        Dim notes As DataTable = New CareDeskBLL().GetNurseNotes("P1", "V1", "ERASSESSMENT")
        Dim reports As DataTable = New CareDeskBLL().GetERNursesNotes(note.NASlno)

        Assert.True(saved)
        Assert.Equal(1, notes.Rows.Count)
        Assert.Equal("FALL FROM BIKE", notes.Rows(0)("nac_complaint"))
        Assert.Equal("1", notes.Rows(0)("triage"))
        Assert.Equal(Date.Today.AddHours(7.5), CDate(notes.Rows(0)("arrivaltime")))
        Assert.Equal(1, reports.Rows.Count)
        Assert.Equal("IV LINE SECURED", reports.Rows(0)("nrc_desc"))
        Assert.Equal("ADMIN", reports.Rows(0)("username"))
        Assert.Equal("Y", reports.Rows(0)("nrc_er"))
        ' opn_key and username come from the note's OpnKey and UserCode, since the report line
        ' sets neither.
        Assert.Equal(12D, CDec(reports.Rows(0)("opn_key")))
        Assert.Equal("B", TestDb.Rows("SELECT vsc_status FROM visitdetl WHERE vsc_slno = 'V1'").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub PreviousERNotesOfAPatientWithoutAnEarlierAssessmentAreEmpty()
        TestDb.StartPage()
        PutVisit()

        ' Serial 0 with Previous asks for earlier ER notes of P1 with D001; only P0 has an
        ' assessment, so the table comes back empty but not Nothing.
        Dim reports As DataTable = New CareDeskBLL().GetERNursesNotes(0, "Previous", "P1", "D001")

        Assert.NotNull(reports)
        Assert.Equal(0, reports.Rows.Count)
    End Sub

    <Fact>
    Public Sub ERDischargeSummaryOfAVisitNotFoundIsNotSaved()
        TestDb.StartPage()
        TestDb.Empty("oppatientconsult", "opdisentry", "visitmast", "visitdetl")
        Dim summary As New ERDischargeSummary With {.Ptno = "P1", .Vistno = "V1", .Docode = "D001", .VisitDate = New Date(2024, 6, 5), .DischargeTime = New Date(2024, 6, 5, 14, 0, 0)}
        Dim consult As New OpConsultDto With {.VisitSlNo = "V1", .PatientNo = "P1", .DoctorCode = "D001", .VisitDate = New Date(2024, 6, 5)}

        Assert.False(New CareDeskBLL().SaveERDischargeSummary(summary, consult))
        ' count(*) comes back as a 64-bit value, hence 0L; no consultation row may be written when
        ' the save fails.
        Assert.Equal(0L, TestDb.Rows("SELECT count(*) FROM oppatientconsult").Rows(0)(0))
    End Sub

End Class
