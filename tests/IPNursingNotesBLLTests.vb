' Covers IPNursingNotesBLL in two parts. The first test saves notes through SaveNursingNote and
' reads them with GetNursingNotes, both with and without a day filter. The second seeds note,
' template, admission, bed, nursing station, doctor and speciality rows directly, then checks the
' page's lookup methods. Those lookups chain across tables: admission to bed to nursing station
' for the outlet, and doctor to speciality for the department.
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' IPNursingNotesBLL: a nurse's progress note is saved for the admission (PATNURSNOTES, next
''' NT_SLNO, written by the session user) and the admission's notes are read back newest first with
''' the writer's name; with a day given, only that day's notes.
''' </summary>
Public Class IPNursingNotesBLLTests

    <Fact>
    Public Sub NotesAreSavedAndReadBackNewestFirst()
        TestDb.StartPage()
        TestDb.Empty("patnursnotes", "users")
        TestDb.Exec("INSERT INTO users (us_code, usc_name) VALUES ('ADMN', 'ADMIN')")
        Dim notes As New IPNursingNotesBLL
        ' This note is dated yesterday at 20:00, so a filter on today must exclude it even though
        ' it is only twelve hours before the 08:00 note.
        Dim yesterday = Date.Today.AddDays(-1).AddHours(20)

        Assert.True(notes.SaveNursingNote(New IPNursingNotesDto With {.IPNO = "IP1", .PatNumber = "P1", .EntryDate = yesterday, .NursingNote = "RESTLESS AT NIGHT", .OuCode = "OU1"}))
        Assert.True(notes.SaveNursingNote(New IPNursingNotesDto With {.IPNO = "IP1", .PatNumber = "P1", .EntryDate = Date.Today.AddHours(8), .NursingNote = "SLEPT WELL",
                                                                      .PlanOfAction = "CONTINUE IV FLUIDS", .PrecAlert = "Y"c, .OuCode = "OU1"}))
        ' This note belongs to another admission and has no outlet. It must not appear in IP1's
        ' list, but it still takes a serial number.
        Assert.True(notes.SaveNursingNote(New IPNursingNotesDto With {.IPNO = "IP2", .PatNumber = "P2", .EntryDate = Date.Today.AddHours(9), .NursingNote = "OTHER PATIENT"}))
        Dim all As DataTable = notes.GetNursingNotes("IP1")
        Dim today As DataTable = notes.GetNursingNotes("IP1", Date.Today)

        Assert.Equal({"SLEPT WELL", "RESTLESS AT NIGHT"}, all.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Nursing_Note"))).ToArray())
        Assert.Equal("CONTINUE IV FLUIDS", all.Rows(0)("Planof_Action"))
        Assert.Equal("Y", all.Rows(0)("PrecAlert"))
        Assert.Equal("N", all.Rows(1)("PrecAlert"))
        Assert.Equal("ADMIN", all.Rows(0)("UseName"))
        Assert.Equal(1, today.Rows.Count)
        ' The day filter keeps only the 08:00 note, and its stored time is returned unchanged.
        Assert.Equal(Date.Today.AddHours(8), today.Rows(0)("NursingNote_Date"))
        ' Serial numbers run 1, 2, 3 across both admissions, so NT_SLNO forms one sequence for the
        ' whole table.
        Assert.Equal({1D, 2D, 3D}, TestDb.Rows("SELECT nt_slno FROM patnursnotes ORDER BY nt_slno").Rows.Cast(Of DataRow).Select(Function(r) CDec(r(0))).ToArray())
    End Sub

    <Fact>
    Public Sub NotePageReadsPrecautionTemplatesOutletAndDepartment()
        TestDb.StartPage()
        TestDb.Empty("patnursnotes", "dischargesummarytemplate", "ipadmiss", "bed", "nurstation", "doctor", "speciality")
        ' P1 has two notes, slno 1 flagged Y and slno 2 flagged N; P2 has one note flagged Y.
        TestDb.Exec("INSERT INTO patnursnotes (nt_slno, ip_no, pt_no, ntc_precalert) VALUES (1, 'IP1', 'P1', 'Y'), (2, 'IP1', 'P1', 'N'), (3, 'IP2', 'P2', 'Y')")
        TestDb.Exec("INSERT INTO dischargesummarytemplate (dtn_no, dtn_slno, dp_code, dtc_name, dtc_description, dtc_status) VALUES " &
                    "(1, 4, 'MED', 'SHIFT NOTE', 'PATIENT STABLE', 'Y'), (2, 4, 'MED', 'ADMISSION NOTE', 'RECEIVED IN WARD', 'Y'), (3, 4, 'MED', 'OLD NOTE', 'X', 'N'), " &
                    "(4, 5, 'MED', 'FALL RISK', 'SIDE RAILS UP', 'Y'), (5, 4, 'SUR', 'POST OP', 'X', 'Y')")
        TestDb.Exec("INSERT INTO ipadmiss (ip_no, bd_code) VALUES ('IP1', 'B1')")
        TestDb.Exec("INSERT INTO bed (bd_code, ns_code) VALUES ('B1', 'N1')")
        TestDb.Exec("INSERT INTO nurstation (ns_code, ou_code) VALUES ('N1', 'OU7')")
        TestDb.Exec("INSERT INTO doctor (do_code, sp_code) VALUES ('D001', 'SP1')")
        TestDb.Exec("INSERT INTO speciality (sp_code, dp_code) VALUES ('SP1', 'MED')")
        Dim notes As New IPNursingNotesBLL

        ' An empty first argument with slot 4 gives only the active MED templates of slot 4,
        ' sorted by name. This leaves out the inactive OLD NOTE, FALL RISK in slot 5, and the SUR
        ' template.
        Dim active As DataTable = notes.LoadTemplate("", "MED", 4)
        ' With A as the first argument and no slot, all four MED rows come back, including the
        ' inactive one and the slot 5 one; the SUR row stays out.
        Dim all As DataTable = notes.LoadTemplate("A", "MED")

        ' P1 gives N, which matches its later note (slno 2) even though an earlier note was Y. P9
        ' has no notes and also gives N.
        Assert.Equal("N", notes.GetPrecautionValue("P1"))
        Assert.Equal("Y", notes.GetPrecautionValue("P2"))
        Assert.Equal("N", notes.GetPrecautionValue("P9"))
        Assert.Equal({"ADMISSION NOTE", "SHIFT NOTE"}, active.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("DTC_NAME"))).ToArray())
        Assert.Equal("RECEIVED IN WARD", active.Rows(0)("DTC_DESCRIPTION"))
        Assert.Equal(4, all.Rows.Count)
        Assert.Equal("OU7", notes.GetOutLetCode("IP1"))
        ' An admission with no ipadmiss row gives an empty string.
        Assert.Equal("", notes.GetOutLetCode("IP9"))
        Assert.Equal("MED", notes.GetDepartmentByDoCode("D001"))
    End Sub

End Class
