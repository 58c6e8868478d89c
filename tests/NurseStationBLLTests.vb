' Xunit facts for NurseStationBLL. Each runs after TestDb.StartPage on tables it empties and
' seeds. The Assessment helper builds a pain assessment whose serial of 0 asks for a new entry.
' The same helper is then reused with the returned serial to save a repeat, and both entries are
' read back through the two getters. The outlet fact checks the search by word, type and module
' against the full listing. The relieve-request fact takes a serial first and then passes it to
' the save, so that order is required.
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' NurseStationBLL: the nurse's pain assessment of an inpatient. SaveIpAssessments writes an entry
''' (IPNURSEASSESSMENT, a new serial for a new assessment, the next count for a repeat) with its pain
''' lines (IPNURSEASSESSMENTPAIN); GetNurseAssessments and GetIPPainAssessments read them back. A
''' relieve request takes the year's next number and is written (IPPATIENTRELEASEREQ, DISBILLMAST).
''' </summary>
Public Class NurseStationBLLTests

    ''' <summary>
    ''' A serial of 0 makes a new assessment, and an existing serial makes a repeat. Each entry gets
    ''' two pain lines: the given location with character 2, then BACK with character 1.
    ''' </summary>
    Private Function Assessment(ByVal serial As Integer, ByVal score As String, ByVal location As String) As NsipassessmentDto
        Dim entry As New NsipassessmentDto With {.ipnSlno = serial, .PatientNo = "P0001", .IpNo = "IP1", .DocCode = "D001", .Pain = "Y", .PAIN_SCORE = score}
        entry.LstIpNursePain.Add(New IpNurseAssesPain With {.NpLocation = location, .NpIntensity = "SEVERE", .NpFrequency = "CONSTANT", .NCHCode = 2, .NpDuration = "2 DAYS"})
        entry.LstIpNursePain.Add(New IpNurseAssesPain With {.NpLocation = "BACK", .NpIntensity = "MILD", .NpFrequency = "OCCASIONAL", .NCHCode = 1})
        Return entry
    End Function

    <Fact>
    Public Sub OutletsAreFoundByWordAndTypeAndListedWithTheirIssueSettings()
        TestDb.StartPage()
        TestDb.Empty("outlet", "assign_outlet")
        ' O1 and O2 are of type 'N', and O3, the lab store, is of type 'L'. All three are assigned
        ' to ADMN for module "NS".
        TestDb.Exec("INSERT INTO outlet (ou_code, ouc_desc, ouc_alias, ouc_status, ouc_outlet, ouc_type, ouc_mhcode, ouc_req_outletitem, ouc_directdeptissuemark) VALUES " &
                    "('O1', 'MAIN PHARMACY', 'MP', 'Y', 'Y', 'N', '01', 'Y', 'N'), ('O2', 'WARD STORE', 'WS', 'Y', 'Y', 'N', '01', 'N', 'Y'), ('O3', 'LAB STORE', 'LS', 'Y', 'Y', 'L', '01', 'N', 'N')")
        TestDb.Exec("INSERT INTO assign_outlet (us_code, ou_code, ouc_cmodule) VALUES ('ADMN', 'O1', 'NS'), ('ADMN', 'O2', 'NS'), ('ADMN', 'O3', 'NS')")
        Dim station As New NurseStationBLL()
        Dim codes = Function(t As DataTable) t.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("OU_CODE"))).ToArray()

        ' An empty word lists every type-'N' outlet.
        Assert.Equal({"O1", "O2"}, codes(station.GetOutlets("", "N", "NS")))
        Assert.Equal({"O2"}, codes(station.GetOutlets("WARD", "N", "NS")))
        ' "STORE" also matches the ward store, but type 'L' leaves only O3.
        Assert.Equal({"O3"}, codes(station.GetOutlets("STORE", "L", "NS")))

        Dim all = station.GetAllOutLets().Rows.Cast(Of DataRow).ToArray()
        ' The full listing comes in the alphabetical order of the descriptions. Each row carries
        ' its request-item and direct-issue flags.
        Assert.Equal({"O3:N:N", "O1:Y:N", "O2:N:Y"}, all.Select(Function(r) r("OU_CODE") & ":" & r("OUC_REQ_OUTLETITEM") & ":" & r("OUC_DIRECTDEPTISSUEMARK")).ToArray())
    End Sub

    <Fact>
    Public Sub AssessmentAndItsRepeatAreKeptAndReadBack()
        TestDb.StartPage()
        TestDb.Empty("ipnurseassessment", "ipnurseassessmentpain", "nurse_asses_character", "users", "doctor")
        ' Serial 8 already exists for another patient, so the new assessment takes 9 with count
        ' "1". Serials run across patients.
        TestDb.Exec("INSERT INTO ipnurseassessment (ipn_slno, ipn_cnt, pt_no, ip_no, mh_code) VALUES (8, 1, 'P0099', 'IP9', '01')")
        TestDb.Exec("INSERT INTO nurse_asses_character (nch_code, nch_desc) VALUES ('1', 'DULL'), ('2', 'SHARP')")
        TestDb.Exec("INSERT INTO users (us_code, usc_name) VALUES ('ADMN', 'ADMIN')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR')")
        Dim first = Assessment(0, "7", "ABDOMEN")

        Assert.True(New NurseStationBLL().SaveIpAssessments(first))
        ' The save writes the serial and the count back onto the DTO, and the count is a string.
        Assert.Equal({9, "1"}, {CObj(first.ipnSlno), first.IpnCnt})
        ' Saving again under serial 9 adds count "2" rather than a new serial.
        Dim repeat = Assessment(9, "3", "ABDOMEN LOWER")
        Assert.True(New NurseStationBLL().SaveIpAssessments(repeat))
        Assert.Equal("2", repeat.IpnCnt)

        Dim entries As DataTable = New NurseStationBLL().GetNurseAssessments("P0001", "IP1")
        ' Both entries come back newest count first, with pain scores 3 and 7. The other patient's
        ' entry is not listed.
        Assert.Equal({2D, 1D}, entries.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("IPN_CNT"))).ToArray())
        Assert.Equal({3D, 7D}, entries.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("IPN_PAINSCORE"))).ToArray())
        ' The user and doctor names come back in title case. The hospital code "01" is filled
        ' although the DTO sets none.
        Assert.Equal({"Admin", "Anil Kumar", "01"}, {entries.Rows(0)("USC_NAME"), entries.Rows(0)("DOC_NAME"), entries.Rows(0)("MH_CODE")})
        Dim pain As DataTable = New NurseStationBLL().GetIPPainAssessments("9", "2")
        ' The lines are sorted by IPN_ORDER, so the check does not rely on row order. Their order
        ' follows the order of the DTO's list.
        Dim lines = pain.Rows.Cast(Of DataRow).OrderBy(Function(r) CDec(r("IPN_ORDER"))).ToArray()
        Assert.Equal({"ABDOMEN LOWER", "BACK"}, lines.Select(Function(r) CStr(r("IPC_LOCATION"))).ToArray())
        ' Character codes 2 and 1 are looked up as SHARP and DULL.
        Assert.Equal({"SHARP", "DULL"}, lines.Select(Function(r) CStr(r("NP_CHARDESC"))).ToArray())
        ' The user code ADMN is stored on the line, although the DTO does not carry it.
        Assert.Equal({"SEVERE", "2 DAYS", "ADMN"}, {lines(0)("IPC_INTENSITY"), lines(0)("IPC_DURATION"), lines(0)("US_CODE")})
    End Sub

    <Fact>
    Public Sub RelieveRequestTakesTheNextNumberOfTheYear()
        TestDb.StartPage()
        TestDb.Empty("ippatientreleasereq", "disbillmast")
        ' The prefix is hospital "01" and the two-digit current year.
        Dim prefix = "01" & (Date.Now.Year Mod 100).ToString("00")
        ' The seeded request of another patient ends 000004, so the next serial for P0001 is
        ' 000005. The counter runs per year and hospital, not per patient.
        TestDb.Exec("INSERT INTO ippatientreleasereq (ipc_slno, pt_no, ip_no, mh_code) VALUES ($1, 'P0099', 'IP9', '01')", prefix & "000004")
        TestDb.Exec("INSERT INTO disbillmast (dmc_slno, ip_no, pt_no) VALUES ('DS1', 'IP1', 'P0001')")
        Dim station As New NurseStationBLL()

        ' The getter only computes the serial. The save then writes a request under it.
        Dim serial = station.GetSerialNumberForRelieveRequest("P0001", "01")
        Dim saved = station.RelieveRequestSave("IP1", "P0001", serial, "JOHN MATHEW", "01", "FIT FOR DISCHARGE", "DS1")

        Assert.Equal(prefix & "000005", serial)
        Assert.True(saved)
        Dim request = TestDb.Rows("SELECT pt_no, ip_no, ptc_name, irc_uscode, irc_mark, irc_cancel, irc_markedrem FROM ippatientreleasereq WHERE ipc_slno = $1", serial).Rows(0)
        ' The request is stored marked 'Y', not cancelled, and with the user ADMN.
        Assert.Equal({"P0001", "IP1", "JOHN MATHEW", "ADMN", "Y", "N", "FIT FOR DISCHARGE"}, request.ItemArray.Select(Function(v) CStr(v)).ToArray())
        ' The discharge bill DS1 is linked to the new request through its serial.
        Assert.Equal(serial, TestDb.Rows("SELECT ipc_slno FROM disbillmast WHERE dmc_slno = 'DS1'").Rows(0)(0))
    End Sub

End Class
