' xUnit tests that save a discharge transfer note through DischargeTransNotesBll and then read the
' stored rows back with direct SQL. Each test first calls TestDb.StartPage, then empties the note
' tables, because every test shares the same database. The Note helper builds the DTO that every
' save receives. The first test saves a new note and checks its serial, its detail rows and
' LoadVitals. The other two save in edit mode, once after a new save and once with nothing saved.
Imports System.Collections.Generic
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' DischargeTransNotesBll.SaveEditDischargeTransNotes writes the discharge transfer note of an
''' admission (DISTRANSNOTE, next serial) with its filled checklist items (DISTRANSNOTEDET; empty
''' ones are left out); saving it again for the same checkout replaces the items. LoadVitals shows
''' the admission's latest vitals on the note.
''' </summary>
Public Class DischargeTransNotesBllTests

    ''' <summary>
    ''' A fixed checkout time keeps the assertions exact. It is also the reference for the seeded
    ''' vitals times, which fall six hours and one hour before it.
    ''' </summary>
    Private ReadOnly Checkout As New Date(2024, 3, 6, 15, 30, 0)

    ''' <summary>
    ''' Numbers the items 1, 2, 3 … by position and marks each one verified. An empty string keeps
    ''' its slot, so with ("A", "", "B") the third item still gets PCN_SLNO 3.
    ''' </summary>
    Private Function Note(ByVal ParamArray items() As String) As DischargeTranNotesDto
        Dim lst As New List(Of DischargeTranNoteDet)
        For i = 0 To items.Length - 1
            lst.Add(New DischargeTranNoteDet With {.PCN_SLNO = CStr(i + 1), .Verify = "Y", .Values = items(i), .US_CODE = "ADMN"})
        Next
        ' Every note uses admission IP001 and doctor D001, so a second save in the same test
        ' targets the same note.
        Return New DischargeTranNotesDto With {.IP_NO = "IP001", .DO_CODE = "D001", .US_CODE = "ADMN", .VITALENT = "Y", .ACTUALCHECKOUT = Checkout, .dischargeTranDetList = lst}
    End Function

    <Fact>
    Public Sub NoteIsWrittenWithItsFilledItemsAndTheLatestVitalsShow()
        TestDb.StartPage()
        TestDb.Empty("distransnote", "distransnotedet", "patvitalsigns", "users")
        ' A note of another admission already holds serial 4. The new note is expected to get 5,
        ' so the serial continues across admissions and does not restart at 1 for IP001.
        TestDb.Exec("INSERT INTO distransnote (dnn_slno, ip_no, do_code) VALUES (4, 'IP000', 'D009')")
        TestDb.Exec("INSERT INTO users (us_code, usc_name) VALUES ('N01', 'STAFF NURSE')")
        ' The older reading is 38 °C with pulse 96, and the newer is 37 °C with pulse 78. Only the
        ' newer one may come back from LoadVitals.
        TestDb.Exec("INSERT INTO patvitalsigns (ip_no, us_code, vtd_date, vtn_temprature, vtn_pulse, vtn_sbp, vtn_dbp) VALUES " &
                    "('IP001', 'N01', $1, 38, 96, 130, 85), ('IP001', 'N01', $2, 37, 78, 120, 80)", Checkout.AddHours(-6), Checkout.AddHours(-1))

        ' The "N"c argument makes a new note. The later calls that leave it out are edits of an
        ' existing note.
        Assert.True(New DischargeTransNotesBll().SaveEditDischargeTransNotes(Note("BELONGINGS HANDED OVER", "", "PRESCRIPTION EXPLAINED"), "N"c))

        Dim saved = TestDb.Rows("SELECT dnn_slno, do_code, dnd_actualcheckout, dnc_uscode FROM distransnote WHERE ip_no = 'IP001'").Rows(0)
        Assert.Equal(5D, saved("dnn_slno"))
        Assert.Equal(Checkout, saved("dnd_actualcheckout"))
        Dim items = TestDb.Rows("SELECT pcn_slno, dnc_values FROM distransnotedet WHERE dnn_slno = 5 ORDER BY pcn_slno")
        ' Three items were passed, but the empty middle one is dropped, which leaves two rows.
        Assert.Equal(2, items.Rows.Count)
        ' The second stored row keeps serial 3, so the numbering is not closed up after an empty
        ' item is skipped.
        Assert.Equal(3D, items.Rows(1)("pcn_slno"))
        Assert.Equal("PRESCRIPTION EXPLAINED", items.Rows(1)("dnc_values"))
        Dim vitals As DataTable = New DischargeTransNotesBll().LoadVitals("IP001")
        Assert.Equal(1, vitals.Rows.Count)
        Assert.Equal(78D, vitals.Rows(0)("Pulse"))
        ' The newer reading of 37 °C is shown in Fahrenheit: 37 × 9 / 5 + 32 = 98.6.
        Assert.Equal(98.6D, CDec(vitals.Rows(0)("FarenHeat")))
        ' The user name comes from USERS through the vitals row's us_code, N01.
        Assert.Equal("STAFF NURSE", vitals.Rows(0)("UserName"))
    End Sub

    <Fact>
    Public Sub SavingTheNoteAgainReplacesItsItems()
        TestDb.StartPage()
        TestDb.Empty("distransnote", "distransnotedet")
        Assert.True(New DischargeTransNotesBll().SaveEditDischargeTransNotes(Note("BELONGINGS HANDED OVER", "PRESCRIPTION EXPLAINED"), "N"c))

        ' This is the edit save with one item, which must replace the two items of the first save.
        Assert.True(New DischargeTransNotesBll().SaveEditDischargeTransNotes(Note("BELONGINGS AND REPORTS HANDED OVER")))

        ' The note header is not duplicated by the edit. count(*) comes back as a Long, hence 1L.
        Assert.Equal(1L, TestDb.Rows("SELECT count(*) FROM distransnote").Rows(0)(0))
        Dim items = TestDb.Rows("SELECT dnn_slno, dnc_values FROM distransnotedet")
        Assert.Equal(1, items.Rows.Count)
        ' The detail row still belongs to serial 1, which is the serial the first save got in an
        ' empty table.
        Assert.Equal(1D, items.Rows(0)("dnn_slno"))
        Assert.Equal("BELONGINGS AND REPORTS HANDED OVER", items.Rows(0)("dnc_values"))
    End Sub

    <Fact>
    Public Sub EditingANoteThatWasNeverSavedFails()
        TestDb.StartPage()
        TestDb.Empty("distransnote", "distransnotedet")

        ' An edit with no saved note for the admission must return False.
        Assert.False(New DischargeTransNotesBll().SaveEditDischargeTransNotes(Note("BELONGINGS HANDED OVER")))

        ' The failed edit must also leave no detail rows behind.
        Assert.Equal(0L, TestDb.Rows("SELECT count(*) FROM distransnotedet").Rows(0)(0))
    End Sub

End Class
