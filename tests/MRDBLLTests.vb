' Covers MRDBLL reads and writes against seeded admission, doctor, speciality, discharge-type,
' chart and outlet rows. Dates are built relative to today, so the look-back and same-day checks
' hold on any run. In the first test the listing is read before SaveDischargeAnalysisType writes.
' The written row and the discharge name are then read back through a direct query and through
' GetIPCStatusValue.
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' MRDBLL, discharge analysis in medical records: GetPatientIpAdmissDetails lists the patient's
''' admissions in the hospital within the look-back days (newest first, older ones left out);
''' SaveDischargeAnalysisType records the admission's analysis type and actual release time;
''' GetIPCStatusValue names its discharge type. GetMissingChartList marks a missing OP chart whose
''' patient was in the hospital's ward when it went out (GET_IPCHART).
''' </summary>
Public Class MRDBLLTests

    <Fact>
    Public Sub DischargeAnalysisOfARecentAdmissionIsRecorded()
        TestDb.StartPage()
        TestDb.Empty("ipadmiss", "doctor", "speciality", "dischargetype")
        TestDb.Exec("INSERT INTO speciality (sp_code, spc_desc) VALUES ('S1', 'GENERAL SURGERY')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name, sp_code) VALUES ('DR1', 'MEERA NAIR', 'S1')")
        TestDb.Exec("INSERT INTO dischargetype (ds_code, dsc_desc) VALUES ('N', 'NORMAL DISCHARGE')")
        ' Admissions at hospital 01 are dated five, forty and one hundred fifty days back, and one
        ' more is at hospital 02. The assertion keeps only the five- and forty-day ones, so the
        ' look-back window ends somewhere between forty and one hundred fifty days.
        TestDb.Exec("INSERT INTO ipadmiss (ip_no, pt_no, do_code, ipc_mhcode, ipd_date, ipc_status) VALUES " &
                    "('IP2', 'P1', 'DR1', '01', $1, 'N'), ('IP1', 'P1', 'DR1', '01', $2, 'N'), ('IP0', 'P1', 'DR1', '01', $3, 'N'), ('IP9', 'P1', 'DR1', '02', $1, 'N')",
                    Date.Today.AddDays(-5), Date.Today.AddDays(-40), Date.Today.AddDays(-150))

        ' The listing is read before the save below, so the update cannot affect it.
        Dim admissions As DataTable = New MRDBLL().GetPatientIpAdmissDetails("P1", "01")
        Dim saved = New MRDBLL().SaveDischargeAnalysisType("IP2", "DT3", New Date(2026, 3, 4, 17, 45, 0))

        Assert.Equal({"IP2", "IP1"}, admissions.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("ip_no"))).ToArray())
        ' The speciality description reaches the row through the admission's doctor and that
        ' doctor's speciality code.
        Assert.Equal("GENERAL SURGERY", admissions.Rows(0)("spc_desc"))
        Assert.True(saved)
        ' The stored release time must equal the DateTime passed in, down to the minute.
        Dim row = TestDb.Rows("SELECT dt_code, ipd_actrelease FROM ipadmiss WHERE ip_no = 'IP2'").Rows(0)
        Assert.Equal("DT3", row("dt_code"))
        Assert.Equal(New Date(2026, 3, 4, 17, 45, 0), row("ipd_actrelease"))
        ' The name is resolved from ipc_status 'N' through dischargetype, while the dt_code
        ' written just above is a separate column.
        Assert.Equal("NORMAL DISCHARGE", New MRDBLL().GetIPCStatusValue("IP2"))
    End Sub

    <Fact>
    Public Sub MissingChartOfAnInPatientIsMarkedAsWithTheWard()
        TestDb.StartPage()
        TestDb.Empty("missingchart", "ipadmiss")
        ' Every chart goes out at ten this morning, and the admissions below are placed relative
        ' to that moment.
        Dim out = Date.Today.AddHours(10)
        TestDb.Exec("INSERT INTO missingchart (pt_no, ptc_ptname, typ, typ1, chd_out) VALUES ('P1', 'JOHN', 'Visit', 'D', $1), ('P2', 'MARY', 'Visit', 'D', $1), ('P3', 'RAVI', 'Visit', 'D', $1)", out)
        ' P1 has been in since a day before and is still admitted at 01. P2 was discharged two
        ' days before the chart went out. P3 is admitted at hospital 02, so only P1 was on a ward
        ' at 01 at that moment.
        TestDb.Exec("INSERT INTO ipadmiss (ip_no, pt_no, ipc_mhcode, ipd_date, ipd_disc) VALUES ('IP1', 'P1', '01', $1, NULL), ('IP2', 'P2', '01', $2, $3), ('IP3', 'P3', '02', $1, NULL)",
                    out.AddDays(-1), out.AddDays(-5), out.AddDays(-2))

        ' Rows are sorted by patient number so the assertion does not depend on the order the
        ' method returns them in.
        Dim charts = New MRDBLL().GetMissingChartList(Date.Today, Date.Today).Rows.Cast(Of DataRow).OrderBy(Function(r) CStr(r("pt_no")))

        ' Only P1 gets 'Y'; a closed admission or one at another hospital gives 'N'.
        Assert.Equal({"Y", "N", "N"}, charts.Select(Function(r) CStr(r("IPchart"))).ToArray())
    End Sub

    <Fact>
    Public Sub AdmissionsOfEveryHospitalAndOutletsBySearchAndType()
        TestDb.StartPage()
        TestDb.Empty("ipadmiss", "doctor", "speciality", "outlet", "assign_outlet")
        TestDb.Exec("INSERT INTO speciality (sp_code, spc_desc) VALUES ('S1', 'GENERAL SURGERY')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name, sp_code) VALUES ('DR1', 'MEERA NAIR', 'S1')")
        TestDb.Exec("INSERT INTO ipadmiss (ip_no, pt_no, do_code, ipc_mhcode, ipd_date, ipc_status) VALUES ('IP1', 'P1', 'DR1', '01', $1, 'N'), ('IP9', 'P1', 'DR1', '02', $2, 'N')",
                    Date.Today.AddDays(-5), Date.Today.AddDays(-2))
        ' Two MRD-type outlets and one ward outlet are all assigned to user ADMN under module MRD.
        TestDb.Exec("INSERT INTO outlet (ou_code, ouc_desc, ouc_alias, ouc_status, ouc_outlet, ouc_type, ouc_mhcode) VALUES " &
                    "('M1', 'MRD MAIN', 'MRM', 'Y', 'Y', 'M', '01'), ('M2', 'MRD ANNEX', 'MRA', 'Y', 'Y', 'M', '01'), ('W1', 'WARD ONE', 'WD1', 'Y', 'Y', 'W', '01')")
        TestDb.Exec("INSERT INTO assign_outlet (us_code, ou_code, ouc_cmodule) VALUES ('ADMN', 'M1', 'MRD'), ('ADMN', 'M2', 'MRD'), ('ADMN', 'W1', 'MRD')")

        ' Without a hospital code, admissions at both hospitals are listed newest first, so IP9
        ' from two days back leads.
        Dim admissions As DataTable = New MRDBLL().GetPatientIpAdmissDetails("P1")
        ' The search text is matched against the outlet description and the type 'M' limits the
        ' result, which leaves M2 alone of the two MRD outlets.
        Dim annex As DataTable = New MRDBLL().GetMRDOutlets("ANNEX", "M", "MRD")
        ' An empty search with type 'W' returns only the ward outlet, so the type filter works
        ' without a search term.
        Dim wards As DataTable = New MRDBLL().GetMRDOutlets("", "W", "MRD")

        Assert.Equal({"IP9", "IP1"}, admissions.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("ip_no"))).ToArray())
        Assert.Equal({"M2"}, annex.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("OU_CODE"))).ToArray())
        Assert.Equal({"W1"}, wards.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("OU_CODE"))).ToArray())
    End Sub

End Class
