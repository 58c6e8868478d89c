' Each fact starts from Reported, which empties the report and item tables, adds one medicine, and
' saves a single report, asserting that the save succeeded. The tests then read the report back
' through the two load methods, or cancel it first. The serial that Save writes into the DTO is
' the key the cancel call uses, so Reported has to return the same object it saved.
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' IvParticulateBLL: SaveIVParticulate records particles noticed in an IV fluid (IVPARTICULATE,
''' serial MAX+1 from 101, status N, the session's hospital); Loadprevious and Loadpreviousdetails
''' read the admission's reports back. A cancelled report leaves them.
''' </summary>
Public Class IvParticulateBLLTests

    ''' <summary>
    ''' Shared setup: the saved report names medicine M1, so the details read can join in its
    ''' description.
    ''' </summary>
    Private Function Reported() As IvParticulateDto
        TestDb.StartPage()
        TestDb.Empty("ivparticulate", "meddesc")
        TestDb.Exec("INSERT INTO meddesc (it_code, itc_desc) VALUES ('M1', 'POTASSIUM CHLORIDE')")
        Dim report As New IvParticulateDto With {.PT_NO = "P1", .IP_NO = "IP1", .DO_CODE = "DR1", .BD_CODE = "B12", .US_CODE = "N1",
            .IPC_SOLUTION = "NS 500ML", .IPC_BATCHNO = "BT-778", .IPC_COMPANY = "BAXTER", .IPC_MEDICINEADDED = "Y", .IT_CODE = "M1",
            .IPD_STARTTIME = New Date(2026, 3, 4, 14, 30, 0), .IPD_PARTICLENOTICED = New Date(2026, 3, 4, 15, 10, 0), .IPC_NOTICEDPERSON = "NURSE ANNA", .IPC_ACTIONDISCONTINUE = "Y"}
        ' Save fills the DTO's serial, and the cancel test depends on that. The save must happen
        ' before the DTO is returned.
        Assert.True(New IvParticulateBLL().SaveIVParticulate(report))
        Return report
    End Function

    <Fact>
    Public Sub ReportIsWrittenAndReadBack()
        Dim report = Reported()

        ' The report table was emptied, so this is the first serial, and numbering starts at 101,
        ' not 1.
        Assert.Equal("101", report.IPn_SLNO)
        Dim listed = New IvParticulateBLL().Loadprevious("P1", "IP1").Rows.Cast(Of DataRow).Single()
        Assert.Equal("NS 500ML", listed("ipc_solution"))
        Dim details = New IvParticulateBLL().Loadpreviousdetails("P1", "IP1", "101").Rows.Cast(Of DataRow).Single()
        Assert.Equal("POTASSIUM CHLORIDE", details("medicine"))
        Assert.Equal(New Date(2026, 3, 4, 15, 10, 0), details("IPD_PARTICLENOTICED"))
        Assert.Equal("BT-778", details("IPC_BATCHNO"))
        Assert.Equal("Y", details("IPC_ACTIONDISCONTINUE"))
        ' The report is saved with status N, even though the DTO never sets a status.
        Assert.Equal("N", details("IPC_STATUS"))
    End Sub

    <Fact>
    Public Sub CancelledReportIsNoLongerListed()
        Dim report = Reported()

        ' The serial passed here is the one Save wrote into the DTO, so the cancel hits the row
        ' just created.
        Assert.True(New IvParticulateBLL().CancelIVParticulate("P1", "IP1", report.IPn_SLNO))

        ' The cancelled row is still in the table (the next assertion reads it), but Loadprevious
        ' no longer returns it.
        Assert.Equal(0, New IvParticulateBLL().Loadprevious("P1", "IP1").Rows.Count)
        ' ADMN is not among the cancel call's arguments, so the cancelling user is taken from
        ' outside them.
        Assert.Equal("ADMN", TestDb.Rows("SELECT ipc_canceluscode FROM ivparticulate").Rows(0)(0))
    End Sub

End Class
