' Two tests save care entries through the BLL and check what the stored rows and the read-back
' queries return. The first saves a peripheral-line insertion, then a monitoring entry that points
' to it, and checks the history list and the stored links. The second saves two central-line
' entries, one by a doctor and one by a nurse, and checks that each is read back with the right
' name.
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' LinesAndTubesCareBLL: SavePeripheralLines records the insertion of a peripheral line
''' (LinesandTubesCare, LinesandTubesCarePeripheral, each numbered MAX+1) and then its monitoring
''' under the same care record; LoadHistory_PeripheralLines lists them for the admission and
''' doctor with the activity, the sites and who did it. GetCentralVenousLines reads a central line's
''' entries back with the doctor or nurse who did each.
''' </summary>
Public Class LinesAndTubesCareBLLTests

    <Fact>
    Public Sub InsertionAndMonitoringAreRecordedAndListed()
        TestDb.StartPage()
        ' Serials are MAX+1, so empty tables make the first numbers 1.
        TestDb.Empty("linesandtubescare", "linesandtubescareperipheral", "users")
        TestDb.Exec("INSERT INTO users (us_code, usc_name, usc_realname) VALUES ('N1', 'NURSE1', 'ANNA')")
        Dim insertion As New LinesAndTubesCareDto With {.PatNo = "P1", .IpNo = "IP1", .DoCode = "DR1", .UsCode = "N1", .Activity = "I", .DateRqd = "Y",
            .ActivityDate = New Date(2026, 3, 4, 9, 15, 0), .SiteHand = "Y", .SiteForeArm = "Y", .LateralityLeft = "Y", .G20 = "Y", .VIPScore = "0"}

        Dim insertionSlno As String = New LinesAndTubesCareBLL().SavePeripheralLines(insertion, "", "", "PERIPHERAL LINES")
        Dim monitoring As New LinesAndTubesCareDto With {.PatNo = "P1", .IpNo = "IP1", .DoCode = "DR1", .UsCode = "N1", .Activity = "M", .DateRqd = "Y",
            .ActivityDate = New Date(2026, 3, 4, 15, 0, 0), .SiteHand = "Y", .VIPScore = "1", .SlnoInsertion = insertionSlno}
        Dim monitoringSlno As String = New LinesAndTubesCareBLL().SavePeripheralLines(monitoring, "", "1", "PERIPHERAL LINES")

        ' Insertion and monitoring share one peripheral numbering, so they get 1 and 2.
        Assert.Equal({"1", "2"}, {insertionSlno, monitoringSlno})
        Dim history = New LinesAndTubesCareBLL().LoadHistory_PeripheralLines("P1", "IP1", "DR1", New Date(2026, 3, 4), New Date(2026, 3, 4)).Rows.Cast(Of DataRow).ToArray()
        Assert.Equal({"Insertion", "Monitoring"}, history.Select(Function(r) CStr(r("Activity"))).ToArray())
        ' The site is built from the Y flags as names joined by ", "; hand and forearm give "Hand,
        ' Fore Arm".
        Assert.Equal("Hand, Fore Arm", history(0)("Site"))
        ' The time is compared in lower case so that the case of the AM/PM marker does not matter.
        Assert.Equal("04/03/2026 09:15:00 am", CStr(history(0)("Activitydate")).ToLower())
        ' The usc_name column carries the user's real name, ANNA, not the login name NURSE1.
        Assert.Equal("ANNA", history(1)("usc_name"))
        Assert.Equal({1D}, TestDb.Rows("SELECT lcn_slno FROM linesandtubescare").Rows.Cast(Of DataRow).Select(Function(r) CDec(r(0))).ToArray())
        ' The monitoring row stores the insertion's serial, 1, as its link.
        Assert.Equal(1D, CDec(TestDb.Rows("SELECT lpn_slnoinsertion FROM linesandtubescareperipheral WHERE lpn_slno = 2").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub CentralLineEntriesAreReadBackWithTheDoctorOrTheNurse()
        TestDb.StartPage()
        TestDb.Empty("linesandtubescare", "linesandtubescarecentralvenous", "doctor", "nurse")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('DR1', 'ANIL KUMAR')")
        TestDb.Exec("INSERT INTO nurse (nr_slno, nr_name) VALUES ('7', 'MERCY JOSE'), ('8', 'LATHA NAIR')")
        ' Builds entries that differ only in activity, user mode and who did it.
        Dim entry = Function(activity As String, mode As String, who As String) New CentralVenousLineDto With {.PatNo = "P1", .IpNo = "IP1", .DoCode = "DR1", .UsCode = "N1",
            .Activity = activity, .UserMode = mode, .InsertedDoCode = who}
        Call New LinesAndTubesCareBLL().SaveCentralVenousLines(entry("A", "D", "DR1"), "", "", "CENTRAL LINES")
        Call New LinesAndTubesCareBLL().SaveCentralVenousLines(entry("M", "N", "7"), "", "1", "CENTRAL LINES")

        Dim found = New LinesAndTubesCareBLL().GetCentralVenousLines("1", "Y").Rows.Cast(Of DataRow).ToArray()

        ' Each row fills only one of the two name columns. The doctor row ends in a trailing
        ' space, and the nurse row has a double space where the doctor name would be.
        Assert.Equal({"A ANIL KUMAR ", "M  MERCY JOSE"}, found.Select(Function(r) r("LVC_ACTIVITY") & " " & r("doc_name").ToString() & " " & r("NR_NAME").ToString()))
    End Sub

End Class
