Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' ObservationNotesBLL: a doctor's observation notes on an outpatient visit. SaveObservationNotes
''' writes a note (OBSERVATIONNOTES, numbered after the last) or, with mode "E", rewrites it;
''' LoadObservationTime lists the visit's notes newest first, LoadObservationNotes gives one of the
''' user's notes and LoadObservationNotesForPrint the user's notes with the doctor's name.
''' </summary>
Public Class ObservationNotesBLLTests

    Private ReadOnly At As Date = New Date(2025, 11, 3, 14, 5, 9)

    <Fact>
    Public Sub NoteIsSavedListedEditedAndPrinted()
        TestDb.StartPage()
        TestDb.Empty("observationnotes", "doctor", "doctor_multi")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR'), ('D002', 'MEERA NAIR')")
        TestDb.Exec("INSERT INTO doctor_multi (do_code, doc_status, mh_code) VALUES ('D001', 'Y', '01'), ('D002', 'Y', '01')")
        TestDb.Exec("INSERT INTO observationnotes (onn_slno, pt_no, vsc_slno, do_code, onc_obsernotes, ond_time, us_code, onc_mhcode) VALUES (4, 'P0001', 'VK1', 'D001', 'BP 130/90', $1, 'ADMN', '01')", At.AddHours(-3))
        Dim bll As New ObservationNotesBLL()
        Dim note As New ObservationNotesDto With {.Pt_NO = "P0001", .VisitNo = "VK1", .DoCode = "D001", .ONCDoCode = "D002", .ObservationNotes = "PULSE 88, SPO2 97%", .ObserTime = At}

        Assert.True(bll.SaveObservationNotes(note, "S"))

        Dim notes As DataTable = bll.LoadObservationTime("P0001", "VK1")
        Assert.Equal({5D, 4D}, notes.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("ONN_SLNO"))).ToArray())
        Assert.Equal({"PULSE 88, SPO2 97%", "03/11/2025 02:05:09 PM", "D002"}, {notes.Rows(0)("ONC_OBSERNOTES"), notes.Rows(0)("OND_TIME"), notes.Rows(0)("ONC_DOCODE")})
        Assert.Equal(1, bll.LoadObservationTime("P0001", "VK1", "D002").Rows.Count)

        note.ONNSLNO = "5"
        note.ObservationNotes = "PULSE 84, SPO2 98%"
        Assert.True(bll.SaveObservationNotes(note, "E"))
        Assert.Equal("PULSE 84, SPO2 98%", bll.LoadObservationNotes("5").Rows(0)("ONC_OBSERNOTES"))

        Dim print As DataTable = bll.LoadObservationNotesForPrint("P0001", "VK1")
        Assert.Equal({"ANIL KUMAR", "MEERA NAIR"}, print.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("DOC_NAME"))).ToArray())
        Assert.Equal({"D001", "D002"}, bll.GetDoctorList().Rows.Cast(Of DataRow).Select(Function(r) CStr(r("DO_CODE"))).ToArray())
    End Sub

End Class
