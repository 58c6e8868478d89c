' Tests IncidentReportBLL's entry, date-range listing, location search and cancellation against
' the test database. IncidentEntry writes IRC_SLNO and IRC_INCIDNO back into the DTO it is given.
' That is why cancelIncident and the assertions use the same object after saving. Each test starts
' with TestDb.StartPage and an emptied INCIDENTREPORT.
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' IncidentReportBLL: an incident is reported (INCIDENTREPORT, serial from FN_INCIDENTREPORT_SLNO
''' and incident number from FN_INCIDENTREPORT_NO, status 'E') and found by its date range
''' (GetIncidentReport); a cancelled report drops out of the list.
''' </summary>
Public Class IncidentReportBLLTests

    ''' <summary>
    ''' Each incident is reported an hour after it happens, so an incident at 3:00 comes back with a
    ''' reported date of 4:00.
    ''' </summary>
    Private Function Incident(ByVal hour As Integer, ByVal text As String) As IncidentReportDto
        Return New IncidentReportDto With {.IRD_DATE = Date.Today.AddHours(hour), .HL_CODE = "L1", .HLC_LOCATION = "WARD A", .IRC_PERINVOLVED = "P", .PT_NO = "P1",
            .IRC_INCIDENTCODES = "FALL", .IRC_INCIDENTDESC = text, .IRC_REPORTEMCODE = "E1", .IRC_REPORTEMPNAME = "SISTER ANNIE", .IRC_REPORTUSCODE = "N01",
            .US_CODE = "N01", .IRD_REPORTEDDATE = Date.Today.AddHours(hour + 1)}
    End Function

    <Fact>
    Public Sub ReportedIncidentIsNumberedListedAndDropsOutWhenCancelled()
        TestDb.StartPage()
        TestDb.Empty("incidentreport")
        Dim incidents As New IncidentReportBLL
        ' Two incidents fall on today, at 3:00 and 9:00, saved in that order.
        Dim fall = Incident(3, "PATIENT SLIPPED IN BATHROOM"), wrongDrug = Incident(9, "WRONG DOSE GIVEN")

        Assert.True(incidents.IncidentEntry(fall, "N"))
        Assert.True(incidents.IncidentEntry(wrongDrug, "N"))
        ' This list is taken before the cancel so it can be compared with the one taken after.
        Dim listed As DataTable = incidents.GetIncidentReport("", Date.Today, Date.Today)
        Assert.True(incidents.cancelIncident(wrongDrug.IRC_SLNO, "DUPLICATE"))
        Dim afterCancel As DataTable = incidents.GetIncidentReport("", Date.Today, Date.Today)

        ' The serial uses the four-digit year and the incident number the two-digit year. Both
        ' counters start at 1 in the emptied table, so the second incident gets 000002.
        Assert.Equal(Date.Today.Year & "01000001", fall.IRC_SLNO)
        Assert.Equal("01" & Date.Today.ToString("yy") & "000002", wrongDrug.IRC_INCIDNO)
        ' The later incident is listed first.
        Assert.Equal({"WRONG DOSE GIVEN", "PATIENT SLIPPED IN BATHROOM"}, listed.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("IRC_INCIDENTDESC"))).ToArray())
        Assert.Equal("E", listed.Rows(0)("INDSTATUS"))
        Assert.Equal("WARD A", listed.Rows(1)("HLC_LOCATION"))
        Assert.Equal(Date.Today.AddHours(4), listed.Rows(1)("IRD_REPORTEDDATE"))
        Assert.Equal({fall.IRC_SLNO}, afterCancel.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("IRC_SLNO"))).ToArray())
        Assert.Equal("DUPLICATE", TestDb.Rows("SELECT irc_cancelreason FROM incidentreport WHERE irc_slno = $1", wrongDrug.IRC_SLNO).Rows(0)(0))
    End Sub

    <Fact>
    Public Sub LocationIsFoundInAnyCaseAndACancelReasonKeepsItsApostrophe()
        TestDb.StartPage()
        TestDb.Empty("hk_locations", "incidentreport")
        TestDb.Exec("INSERT INTO hk_locations (hl_code, hlc_location, hlc_status) VALUES ('L1', 'WARD A', 'Y'), ('L2', 'PHARMACY', 'Y')")
        Dim incidents As New IncidentReportBLL
        Dim fall = Incident(3, "PATIENT SLIPPED IN BATHROOM")
        Assert.True(incidents.IncidentEntry(fall, "N"))

        ' Lower-case search text still finds WARD A, and PHARMACY is left out.
        Assert.Equal({"L1"}, incidents.LoadIncidLocations("ward").Rows.Cast(Of DataRow).Select(Function(r) CStr(r("HL_CODE"))).ToArray())
        Assert.True(incidents.cancelIncident(fall.IRC_SLNO, "ENTERED ON PATIENT'S BEHALF"))
        Assert.Equal("ENTERED ON PATIENT'S BEHALF", TestDb.Rows("SELECT irc_cancelreason FROM incidentreport WHERE irc_slno = $1", fall.IRC_SLNO).Rows(0)(0))
    End Sub

End Class
