' Exercises the bed-sore assessment round trip: a save in mode "S", a list by patient and
' admission, then an edit in mode "E" keyed by the serial the save assigned. A seeded row of
' another admission does two jobs: it pushes the next serial to 5, and it shows that the edit
' touches only its own serial.
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' NSBedSoresentryformBLL: a bed-sore assessment of an admitted patient is saved (BEDSORES, next
''' serial, hospital and user of the session), listed for the admission newest first, and edited
''' by its serial.
''' </summary>
Public Class NSBedSoresentryformBLLTests

    <Fact>
    Public Sub AssessmentIsSavedListedAndEdited()
        TestDb.StartPage()
        TestDb.Empty("bedsores")
        ' Serial 4 belongs to another patient and is the table's highest, so the new assessment
        ' must get 4 + 1 = 5. Its diagnosis OTHER is checked as untouched at the end.
        TestDb.Exec("INSERT INTO bedsores (bsn_slno, pt_no, ip_no, bsc_diagnosis, bsd_eddate) VALUES (4, 'P0009', 'IP9', 'OTHER', $1)", New DateTime(2024, 1, 1))
        Dim assessment As New NSBedSoresentryformDto With {.PT_NO = "P0001", .IP_NO = "IP1", .DoCode = "D001", .Diagnosis = "CVA", .BradenScore = 12, .SacrumRT = "Y",
            .Stage2 = "Y", .Length = 3, .Width = 2, .PatientOutcome = "HEALING", .Pressureulcer = 1}

        Assert.True(New NSBedSoresentryformBLL().SaveBedSoresDetails(assessment, "S"))
        Dim listed As DataTable = New NSBedSoresentryformBLL().LoadBedSoresDetails("P0001", "IP1")

        Assert.Equal(1, listed.Rows.Count)
        Assert.Equal(5D, listed.Rows(0)("BSN_SLNO"))
        Assert.Equal("CVA", listed.Rows(0)("BSC_DIAGNOSIS"))
        Assert.Equal(12D, listed.Rows(0)("BSN_BRADENSCALESCORE"))
        Assert.Equal("Y", listed.Rows(0)("BSC_SACRUMRT"))
        ' User and hospital are not on the DTO. They come from the session StartPage opens, here
        ' ADMN and 01.
        Assert.Equal("ADMN", listed.Rows(0)("US_CODE"))
        Assert.Equal("01", listed.Rows(0)("MH_CODE"))

        assessment.slno = "5"
        assessment.PatientOutcome = "HEALED"
        assessment.BradenScore = 18
        Assert.True(New NSBedSoresentryformBLL().SaveBedSoresDetails(assessment, "E"))
        ' The third argument narrows the list to serial 5, the row the edit rewrote.
        Dim edited = New NSBedSoresentryformBLL().LoadBedSoresDetails("P0001", "IP1", "5")
        Assert.Equal("HEALED", edited.Rows(0)("BSC_PATIENTOUTCOME"))
        Assert.Equal(18D, edited.Rows(0)("BSN_BRADENSCALESCORE"))
        Assert.Equal("OTHER", TestDb.Rows("SELECT bsc_diagnosis FROM bedsores WHERE bsn_slno = 4").Rows(0)(0))
    End Sub

End Class
