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
        Dim yesterday = Date.Today.AddDays(-1).AddHours(20)

        Assert.True(notes.SaveNursingNote(New IPNursingNotesDto With {.IPNO = "IP1", .PatNumber = "P1", .EntryDate = yesterday, .NursingNote = "RESTLESS AT NIGHT", .OuCode = "OU1"}))
        Assert.True(notes.SaveNursingNote(New IPNursingNotesDto With {.IPNO = "IP1", .PatNumber = "P1", .EntryDate = Date.Today.AddHours(8), .NursingNote = "SLEPT WELL",
                                                                      .PlanOfAction = "CONTINUE IV FLUIDS", .PrecAlert = "Y"c, .OuCode = "OU1"}))
        Assert.True(notes.SaveNursingNote(New IPNursingNotesDto With {.IPNO = "IP2", .PatNumber = "P2", .EntryDate = Date.Today.AddHours(9), .NursingNote = "OTHER PATIENT"}))
        Dim all As DataTable = notes.GetNursingNotes("IP1")
        Dim today As DataTable = notes.GetNursingNotes("IP1", Date.Today)

        Assert.Equal({"SLEPT WELL", "RESTLESS AT NIGHT"}, all.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Nursing_Note"))).ToArray())
        Assert.Equal("CONTINUE IV FLUIDS", all.Rows(0)("Planof_Action"))
        Assert.Equal("Y", all.Rows(0)("PrecAlert"))
        Assert.Equal("N", all.Rows(1)("PrecAlert"))
        Assert.Equal("ADMIN", all.Rows(0)("UseName"))
        Assert.Equal(1, today.Rows.Count)
        Assert.Equal(Date.Today.AddHours(8), today.Rows(0)("NursingNote_Date"))
        Assert.Equal({1D, 2D, 3D}, TestDb.Rows("SELECT nt_slno FROM patnursnotes ORDER BY nt_slno").Rows.Cast(Of DataRow).Select(Function(r) CDec(r(0))).ToArray())
    End Sub

End Class
