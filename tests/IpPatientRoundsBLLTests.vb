' Sets up one inpatient admission, its consultation under key 55, one earlier progress note, and
' the doctor and user masters through TestDb. It then saves a second note with IpPatientRoundsBLL
' and checks both the DTO and the rows that result. The consultation key is passed to Save as a
' number but to GetRoundsofDoctor as text. The read-back has to give exactly one row, and that row
' must be the new note rather than the one from the day before.
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' IpPatientRoundsBLL.Save adds a progress note to an inpatient consultation (IPPATIENTROUNDS,
''' serial MAX+1 within it) and stamps the consultation edited; GetRoundsofDoctor reads back the
''' consultation's newest note with the rounds doctor's name.
''' </summary>
Public Class IpPatientRoundsBLLTests

    <Fact>
    Public Sub ProgressNoteIsAddedAndTheNewestReadBack()
        TestDb.StartPage()
        TestDb.Empty("ippatientrounds", "ippatientconsult", "ipadmiss", "doctor", "users", "salutation", "patcrossvisit")
        TestDb.Exec("INSERT INTO ipadmiss (ip_no, pt_no, do_code) VALUES ('IP1', 'P1', 'DR1')")
        TestDb.Exec("INSERT INTO ippatientconsult (opn_key, vsc_slno, pt_no, do_code, vsd_date, ipc_mhcode) VALUES (55, 'IP1', 'P1', 'DR1', $1, '01')", Date.Today)
        ' The earlier note is dated a day back and has serial 1, so the new note's serial and its
        ' "newest" position both come from this row.
        TestDb.Exec("INSERT INTO ippatientrounds (opn_key, irn_slno, ip_no, pt_no, do_code, vsd_date, irc_remarks) VALUES (55, 1, 'IP1', 'P1', 'DR1', $1, 'DAY 1 STABLE')", Date.Today.AddDays(-1))
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('DR1', 'MEERA NAIR'), ('DR2', 'ANIL KUMAR')")
        TestDb.Exec("INSERT INTO users (us_code, usc_name, usc_realname) VALUES ('ADMN', 'ADMIN', 'ANNA')")
        Dim note As New IPProgressNotesDto With {.IRC_ROUNDSDO_CODE = "DR2", .IRC_PAIN = "MILD", .IRC_REMARKS = "AFEBRILE, WOUND CLEAN", .IRN_PAINSCORE = 3, .IRC_DIET = "SOFT", .NotesType = "P"}

        ' The seeded note has no user code, and none is passed here, yet the read-back has a user
        ' name, so the user is not taken from Save's arguments.
        Assert.True(New IpPatientRoundsBLL().Save(note, New IPConsultDto With {.VisitSlNo = "IP1", .PatientNo = "P1", .DoctorCode = "DR1"}, 0, 55))

        ' Save writes the serial it chose back into the DTO. The consultation already holds serial
        ' 1, so MAX+1 gives 2.
        Assert.Equal(2L, note.IRN_SLNO)
        Dim found = New IpPatientRoundsBLL().GetRoundsofDoctor("55", "P1").Rows.Cast(Of DataRow).Single()
        Assert.Equal(2D, CDec(found("IRN_SLNO")))
        Assert.Equal("AFEBRILE, WOUND CLEAN", found("IRC_REMARKS"))
        Assert.Equal("MILD", found("IRC_PAIN"))
        Assert.Equal(3D, CDec(found("IRN_PAINSCORE")))
        ' The name comes from the note's rounds doctor DR2, not from DR1 on the consultation or
        ' the admission.
        Assert.Equal("ANIL KUMAR", found("DOC_NAME"))
        ' This is the real-name column of user ADMN. The users row is the only place that value
        ' exists.
        Assert.Equal("ANNA", found("Username"))
        ' The consultation row was inserted without this column, so a non-null value here can only
        ' come from Save.
        Assert.False(IsDBNull(TestDb.Rows("SELECT ipd_progresseditdate FROM ippatientconsult WHERE opn_key = 55").Rows(0)(0)))
    End Sub

End Class
