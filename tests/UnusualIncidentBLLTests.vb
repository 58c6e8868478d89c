' Runs one scenario against the test database. Two unusual incident reports are saved a day apart.
' The incident day's list and the first report's details are then read back, and the checks cover
' the returned serials, the dates and the doctor names. Report builds each input with the same
' three doctor codes, D001, D002 and D003, which the seeded doctor rows turn into names.
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' UnusualIncidentBLL.SaveIncident writes an unusual incident report (UNUSUALINCIDENT, next
''' UIN_SLNO, returned); GetIncdentReports lists the reports of the incident day with the head of
''' section's name, and LoadReports reads one back with its doctors' names.
''' </summary>
Public Class UnusualIncidentBLLTests

    ''' <summary>
    ''' Fixed time so the listed incident date and the report time two hours later can be compared
    ''' exactly with the stored values.
    ''' </summary>
    Private ReadOnly IncidentTime As Date = New Date(2024, 3, 5, 14, 30, 0)

    Private Function Report(ByVal text As String, ByVal day As Date) As UnusualIncidentDto
        Return New UnusualIncidentDto With {.US_Code = "ADMN", .UID_DATEOFINCI = day, .UID_DATEOFREPORT = day.AddHours(2), .UIC_INCIDESC = text,
            .UIC_INCIIMMREMACTTAKEN = "PATIENT REASSESSED", .UIC_HSDOCODE = "D001", .UIC_REGIDOCODE = "D002", .UIC_ATTSEDOCODE = "D003", .UIC_SRCAUSEINCI = "WET FLOOR"}
    End Function

    <Fact>
    Public Sub ReportIsWrittenListedAndLoaded()
        TestDb.StartPage()
        ' The doctor table is emptied along with the reports, so the names can come only from the
        ' three rows inserted next.
        TestDb.Empty("unusualincident", "doctor")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR'), ('D002', 'MEERA NAIR'), ('D003', 'BINU JOSE')")

        Dim first = New UnusualIncidentBLL().SaveIncident(Report("PATIENT FELL IN WARD", IncidentTime))
        ' Dated one day later, so the day listing must leave it out. It still takes serial 2, so
        ' the serial does not restart for a new day.
        Dim other = New UnusualIncidentBLL().SaveIncident(Report("WRONG DIET SERVED", IncidentTime.AddDays(1)))
        ' Nothing is passed as the second filter. The Single below then shows that only the
        ' incident day's report is listed.
        Dim listed As DataTable = New UnusualIncidentBLL().GetIncdentReports(IncidentTime.Date, Nothing)
        Dim loaded As DataTable = New UnusualIncidentBLL().LoadReports(first)

        Assert.Equal("1", first)
        Assert.Equal("2", other)
        Assert.Equal("PATIENT FELL IN WARD", listed.Rows.Cast(Of DataRow).Single()("UIC_INCIDESC"))
        Assert.Equal("ANIL KUMAR", listed.Rows(0)("doc_name"))
        Assert.Equal(IncidentTime, listed.Rows(0)("UID_DATEOFINCI"))
        Assert.Equal(IncidentTime.AddHours(2), listed.Rows(0)("UID_DATEOFREPORT"))
        Assert.Equal("MEERA NAIR", loaded.Rows.Cast(Of DataRow).Single()("Registrar"))
        Assert.Equal("BINU JOSE", loaded.Rows(0)("Physician"))
        Assert.Equal("WET FLOOR", loaded.Rows(0)("UIC_SRCAUSEINCI"))
    End Sub

End Class
