' Runs PatientHistoryBLL.Create on a freshly seeded patient, occupation and marital status table,
' once with a valid patient number and once with a blank one. The History helper always types the
' occupation as the text TAILOR, which is not in the seed, so every successful save must add it to
' OCCUPATION.
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' PatientHistoryBLL.Create records a patient's personal history (PERSONALHISTORY), adding a typed-in
''' occupation to OCCUPATION under its next code and copying occupation and marital status to the
''' patient; LoadPersonalHistory reads it back with their descriptions. No patient number, no save.
''' </summary>
Public Class PatientHistoryBLLTests

    Private Sub PutPatient()
        TestDb.Empty("personalhistory", "occupation", "mstatus", "patient")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname) VALUES ('P0001', 'JOHN MATHEW')")
        TestDb.Exec("INSERT INTO occupation (oc_code, occ_desc) VALUES ('T001', 'TEACHER')")
        TestDb.Exec("INSERT INTO mstatus (ms_code, msc_desc) VALUES ('M', 'MARRIED')")
    End Sub

    Private Function History(ByVal ptNo As String) As PersonalHistoryDto
        Return New PersonalHistoryDto With {.PtNo = ptNo, .Occupation = "TAILOR", .MaritalStatusCode = "M", .NumberOfSons = 2, .NumberOfDaughters = 1,
            .HighestEducation = "GRADUATE", .NotesOnPersonalHistory = "NON SMOKER", .UserCode = "ADMN"}
    End Function

    <Fact>
    Public Sub HistoryWithANewOccupationIsReadBack()
        TestDb.StartPage()
        PutPatient()

        ' The only seeded occupation code is T001, so the typed-in TAILOR is added under T002.
        ' That code, not the text, is then copied to the patient.
        Dim created = New PatientHistoryBLL().Create(History("P0001"))
        Dim found As DataTable = New PatientHistoryBLL().LoadPersonalHistory("P0001")

        Assert.True(created)
        Assert.Equal(1, found.Rows.Count)
        Assert.Equal("T002", found.Rows(0)("OCCUPATIONCODE"))
        Assert.Equal("TAILOR", found.Rows(0)("OCCUPATIONNAME"))
        Assert.Equal("MARRIED", found.Rows(0)("MARITALSTATUS"))
        ' The count is compared as a Decimal through CDec.
        Assert.Equal(2D, CDec(found.Rows(0)("NUMBEROFSONS")))
        Assert.Equal("NON SMOKER", found.Rows(0)("NOTESONPERSONALHISTORY"))
        Dim patient = TestDb.Rows("SELECT oc_code, ms_code FROM patient WHERE pt_no = 'P0001'").Rows(0)
        Assert.Equal("T002", patient("oc_code"))
        Assert.Equal("M", patient("ms_code"))
    End Sub

    <Fact>
    Public Sub HistoryWithoutAPatientNumberIsRefused()
        TestDb.StartPage()
        PutPatient()

        ' A single space counts as blank. xUnit's Assert.Throws matches the exact type, so Create
        ' throws a plain Exception here. It does so before any PERSONALHISTORY row is written.
        Dim refused = Assert.Throws(Of Exception)(Function() New PatientHistoryBLL().Create(History(" ")))

        Assert.Equal("Patient Number cannot be blank.", refused.Message)
        Assert.Equal(0L, TestDb.Rows("SELECT count(*) FROM personalhistory").Rows(0)(0))
    End Sub

End Class
