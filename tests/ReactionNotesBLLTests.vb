' Seeds a prior note (serial 12), a patient, a donor, a user, a doctor and a nurse, then saves one
' transfusion note with a symptom answer and a timed vital through ReactionNotesBLL. It reads the
' note back by bag number and the vitals by the new serial, and checks the symptom row directly.
' The vitals read depends on the serial that the save writes back into the DTO.
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' ReactionNotesBLL.SaveReactionNote writes the transfusion note of a blood bag (TRANSFUSIONNOTE
''' under the next serial, with its timed vitals and symptom answers); GetNotesDetails and
''' GetMultiTransVitals read it back by bag and serial.
''' </summary>
Public Class ReactionNotesBLLTests

    <Fact>
    Public Sub TransfusionNoteIsWrittenWithItsVitalsAndReadBack()
        TestDb.StartPage()
        TestDb.Empty("transfusionnote", "transfusionmultivitals", "transfusionsymptoms", "donorlist", "users", "patient", "meddesc", "dosagemast", "labtechnician", "doctor", "nurse")
        ' The existing note is on a different bag with serial 12, so the new note gets 12 + 1 = 13
        ' and the bag lookup below finds only the new one.
        TestDb.Exec("INSERT INTO transfusionnote (tfn_slno, tfc_finalbagno) VALUES (12, 'BAG-0001')")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname) VALUES ('P0001', 'ANNA JOSEPH')")
        TestDb.Exec("INSERT INTO donorlist (dnc_code, dnc_name) VALUES ('DN10', 'RAVI SHANKAR')")
        TestDb.Exec("INSERT INTO users (us_code, usc_name) VALUES ('ADMN', 'ADMIN')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR')")
        TestDb.Exec("INSERT INTO nurse (nr_slno, nr_name) VALUES ('N5', 'MARY THOMAS')")
        Dim note As New ReactionNotesDto With {
            .PatientNo = "P0001", .DonorNo = "DN10", .BagNo = "BAG-0042", .Notes = "MILD CHILLS AFTER 20 MIN", .UserCode = "ADMN", .MultiHospitalCode = "01",
            .RequestNo = "BR77", .Starttime = New Date(2024, 6, 3, 10, 0, 0), .Endtime = New Date(2024, 6, 3, 12, 30, 0), .Qty = 350,
            .Beforetemprature = 98.4, .Aftertemprature = 99.1, .Beforepulse = 80, .Afterpulse = 92, .BeforeSBP = 120, .BeforeDBP = 80,
            .ClottingMinute = 7, .TransRect = "N", .docode = "D001", .BloodInf = "1", .CompInfused = "350",
            .TransfusionSignsSymptoms = New List(Of TransfuseSymptomsDto) From {New TransfuseSymptomsDto With {.SSCODE = 3, .SSANS = "Y"}},
            .TransfusionMultiVitals = New List(Of TransfusionMultiVitalsDto) From {
                New TransfusionMultiVitalsDto With {.Hour = 10, .Minute = 5, .Temp = 98, .Pulse = "84", .Sbp = 118, .Dbp = 78, .Nr_slno = "N5", .Remarks = "STABLE"}}}

        Dim saved = New ReactionNotesBLL().SaveReactionNote(note)
        Dim found As DataTable = New ReactionNotesBLL().GetNotesDetails("BAG-0042")
        ' Uses serial "13", the value the save is expected to assign, which is checked just below.
        Dim vitals As DataTable = New ReactionNotesBLL().GetMultiTransVitals("13")

        Assert.True(saved)
        Assert.Equal("13", note.Slno)
        Assert.Equal(1, found.Rows.Count)
        Assert.Equal("MILD CHILLS AFTER 20 MIN", found.Rows(0)("TFC_NOTES"))
        Assert.Equal("ANNA JOSEPH", found.Rows(0)("PTC_PTNAME"))
        Assert.Equal("RAVI SHANKAR", found.Rows(0)("DNC_NAME"))
        Assert.Equal("ANIL KUMAR", found.Rows(0)("DOC_NAME"))
        Assert.Equal(New Date(2024, 6, 3, 12, 30, 0), found.Rows(0)("TFD_ENDTIME"))
        Assert.Equal(350D, CDec(found.Rows(0)("TFN_QTY")))
        Assert.Equal(98.4D, CDec(found.Rows(0)("TFN_BEFORETEMPRATURE")))
        ' Only the clotting minutes were set, so the hour column stays NULL instead of being
        ' written as zero.
        Assert.True(IsDBNull(found.Rows(0)("TFN_CLOTTINGHOUR")))
        Assert.Equal(7D, CDec(found.Rows(0)("TFN_CLOTTINGMIN")))
        Assert.Equal(1, vitals.Rows.Count)
        ' Hour 10 and minute 5 are combined into "10:05", and the recorder's name comes from the
        ' nurse row N5.
        Assert.Equal("10:05", vitals.Rows(0)("VIT_TIME"))
        Assert.Equal("MARY THOMAS", vitals.Rows(0)("VIT_RECNAME"))
        ' The symptom code 3 is stored as text '3', keyed by the new serial, together with its
        ' answer.
        Assert.Equal("Y", TestDb.Rows("SELECT ssc_answer FROM transfusionsymptoms WHERE tfn_slno = 13 AND ss_code = '3'").Rows(0)(0))
    End Sub

End Class
