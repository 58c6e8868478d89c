' Covers the scheduled form of a physiotherapy request. PhysiotherapyInsert and
' PhysiotherapyUpdate take the request, its diagnosis list, its dated procedure entries and an OP
' or IP flag. The read methods return the request, its schedule by date and session, and one day's
' procedures. Each procedure entry names a date, a session serial from PHYSIOSHIFTMST and a
' procedure code; entries that share a date and session form one session, with one pending result
' row. A new request takes the code one above the highest seeded PHYSIOCODE.
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' PhysiotherapyScheduleBLL.PhysiotherapyInsert saves an accepted physiotherapy request with its
''' diagnoses and its schedule (a procedure row and a pending result row per date and session);
''' LoadDetails, GetprevScheduledates and getprevprocedures read the request and schedule back.
''' </summary>
Public Class PhysiotherapyScheduleBLLTests

    <Fact>
    Public Sub RequestIsSavedWithItsScheduleAndReadBack()
        TestDb.StartPage()
        TestDb.Empty("physiotherapy", "physiotherapy_diagnosis", "physiotherapy_procedure", "physiotherapyresult", "physiotherapyresultdetl", "physioshiftmst", "prodescription", "doctor", "refdoctor")
        ' Code 11 belongs to another patient, so the new request gets 12 and this patient's lists
        ' hold only its own rows.
        TestDb.Exec("INSERT INTO physiotherapy (physiocode, pt_no, do_code, status, phy_mhcode) VALUES (11, 'P0002', 'D001', 'Y', '01')")
        TestDb.Exec("INSERT INTO physioshiftmst (psn_slno, psc_desc, psc_status) VALUES (1, 'MORNING', 'Y'), (2, 'EVENING', 'Y')")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc) VALUES ('PD1', 'IFT'), ('PD2', 'ULTRASOUND THERAPY')")
        ' D005 is the referring doctor named by refdocode, and its name comes back as DOCNAME.
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name, doc_status) VALUES ('D005', 'RAJESH MENON', 'Y')")
        Dim request As New PhysiotherapyScheduleDto With {
            .PtNo = "P0001", .VisitSlno = "V100", .VisitDate = New Date(2024, 6, 3, 9, 30, 0), .DocCode = "D001", .DeptCode = "01",
            .Diagnosis = "LUMBAR SPONDYLOSIS", .Treatment = "IFT + US", .ReqStatus = "Y", .PhysioDoCode = "D009",
            .PhysioStartDate = New Date(2024, 6, 4), .PhysioEndDate = New Date(2024, 6, 5), .reffrom = "IN", .refdocode = "D005", .phyduration = "2"}
        Dim diagnoses As New List(Of PhysiotherapyScheduleDiagnosisDto) From {New PhysiotherapyScheduleDiagnosisDto With {.diagcode = "3", .diagremark = "L4-L5"}}
        ' Two entries on the first day in session 1 form one session with two procedures. The
        ' third entry, on the second day in session 2, forms a second session, which gives two
        ' schedule rows.
        Dim schedule As New List(Of PhysiotherapyprocedureDto) From {
            New PhysiotherapyprocedureDto With {.phydate = New Date(2024, 6, 4), .psn_slno = 1, .pd_code = "PD1", .times = 1, .phycount = 1},
            New PhysiotherapyprocedureDto With {.phydate = New Date(2024, 6, 4), .psn_slno = 1, .pd_code = "PD2", .times = 1, .phycount = 1},
            New PhysiotherapyprocedureDto With {.phydate = New Date(2024, 6, 5), .psn_slno = 2, .pd_code = "PD1", .times = 1, .phycount = 2}}

        ' On success the new code, 12, is written back into request.PhysioTherapyCode.
        Dim saved = New PhysiotherapyScheduleBLL().PhysiotherapyInsert(request, diagnoses, schedule, "OP")
        Dim details As DataTable = New PhysiotherapyScheduleBLL().LoadDetails("P0001", "D001", "V100")
        ' The request code is passed as text.
        Dim dates As DataTable = New PhysiotherapyScheduleBLL().GetprevScheduledates("P0001", "12")
        Dim procedures As DataTable = New PhysiotherapyScheduleBLL().getprevprocedures("12", New Date(2024, 6, 4), "1")

        Assert.True(saved)
        Assert.Equal(12, request.PhysioTherapyCode)
        Assert.Equal(1, details.Rows.Count)
        Assert.Equal("LUMBAR SPONDYLOSIS", details.Rows(0)("diagnosis"))
        Assert.Equal("RAJESH MENON", details.Rows(0)("DOCNAME"))
        ' phyduration, given as the text 2, is stored as a number.
        Assert.Equal(2D, CDec(details.Rows(0)("phn_duration")))
        Assert.Equal(2, dates.Rows.Count)
        Assert.Equal(New Date(2024, 6, 4), dates.Rows(0)("PDATE"))
        Assert.Equal("MORNING", dates.Rows(0)("sessionName"))
        ' A new session's result status starts at N.
        Assert.Equal("N", dates.Rows(0)("PHY_RESULTSTATUS"))
        Assert.Equal("EVENING", dates.Rows(1)("sessionName"))
        ' StartDate is the request's start date as day/month/year text, repeated on every schedule
        ' row, so the second day's row still shows the first day.
        Assert.Equal("04/06/2024", dates.Rows(1)("StartDate"))
        ' The names are sorted before comparing, so the order in which the procedures come back is
        ' not tested.
        Assert.Equal({"IFT", "ULTRASOUND THERAPY"}, procedures.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("pdc_desc"))).OrderBy(Function(s) s).ToArray())
        ' The diagnosis code, given as the text 3, is stored as a number together with its remark.
        Assert.Equal("L4-L5", TestDb.Rows("SELECT pdc_remarks FROM physiotherapy_diagnosis WHERE pdn_physiocode = 12 AND pdn_diagcode = 3").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub UpdatedRequestRewritesItsDiagnosesAndTheSessionsGiven()
        TestDb.StartPage()
        TestDb.Empty("physiotherapy", "physiotherapy_diagnosis", "physiotherapy_procedure", "physiotherapyresult", "physiotherapyresultdetl", "physioshiftmst", "prodescription", "doctor", "refdoctor")
        TestDb.Exec("INSERT INTO physiotherapy (physiocode, pt_no, vsc_slno, do_code, diagnosis, status, phy_mhcode) VALUES (12, 'P0001', 'V100', 'D001', 'BACK PAIN', 'Y', '01')")
        TestDb.Exec("INSERT INTO physiotherapy_diagnosis (pdn_physiocode, pdn_diagcode, pdc_remarks) VALUES (12, 3, 'L4-L5')")
        ' Two scheduled days: the first has a result row marked Y, and the second has none.
        TestDb.Exec("INSERT INTO physiotherapy_procedure (physiocode, pt_no, phy_date, psn_slno, pd_code) VALUES (12, 'P0001', $1, 1, 'PD1'), (12, 'P0001', $2, 1, 'PD1')", New Date(2024, 6, 4), New Date(2024, 6, 5))
        TestDb.Exec("INSERT INTO physiotherapyresult (physiocode, pt_no, phy_date, psn_slno, phy_resultstatus) VALUES (12, 'P0001', $1, 1, 'Y')", New Date(2024, 6, 4))
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc) VALUES ('PD1', 'IFT'), ('PD2', 'ULTRASOUND THERAPY')")
        ' Only the code, patient, visit, doctors and diagnosis are set; dates, referral and
        ' duration are left empty.
        Dim request As New PhysiotherapyScheduleDto With {.PhysioTherapyCode = 12, .PtNo = "P0001", .VisitSlno = "V100", .DocCode = "D001", .Diagnosis = "LUMBAR SPONDYLOSIS", .PhysioDoCode = "D009"}
        Dim diagnoses As New List(Of PhysiotherapyScheduleDiagnosisDto) From {New PhysiotherapyScheduleDiagnosisDto With {.diagcode = "7", .diagremark = "SCIATICA"}}
        Dim schedule As New List(Of PhysiotherapyprocedureDto) From {
            New PhysiotherapyprocedureDto With {.phydate = New Date(2024, 6, 4), .psn_slno = 1, .pd_code = "PD2", .times = 1, .phycount = 1}}

        ' The last argument is passed empty.
        Assert.True(New PhysiotherapyScheduleBLL().PhysiotherapyUpdate(request, diagnoses, schedule, "OP", ""))

        Assert.Equal("LUMBAR SPONDYLOSIS", TestDb.Rows("SELECT diagnosis FROM physiotherapy WHERE physiocode = 12").Rows(0)(0))
        ' The first day's PD1 is replaced by PD2, the procedure sent for that day.
        Assert.Equal({"ULTRASOUND THERAPY"}, New PhysiotherapyScheduleBLL().getprevprocedures("12", New Date(2024, 6, 4), "1").Rows.Cast(Of DataRow).Select(Function(r) CStr(r("pdc_desc"))).ToArray())
        ' The second day, absent from the schedule sent, keeps its single PD1 row.
        Assert.Equal("PD1", TestDb.Rows("SELECT pd_code FROM physiotherapy_procedure WHERE physiocode = 12 AND phy_date = $1", New Date(2024, 6, 5)).Rows.Cast(Of DataRow).Single()(0))
        ' Diagnosis 3 is gone, and 7 alone remains.
        Assert.Equal("7", CStr(TestDb.Rows("SELECT pdn_diagcode FROM physiotherapy_diagnosis WHERE pdn_physiocode = 12").Rows.Cast(Of DataRow).Single()(0)))
        ' The first day's result row stays single and keeps status Y, so the update adds no second
        ' pending row for a session that was already given.
        Assert.Equal("Y", TestDb.Rows("SELECT phy_resultstatus FROM physiotherapyresult WHERE physiocode = 12").Rows.Cast(Of DataRow).Single()(0))
    End Sub

    <Fact>
    Public Sub EachSessionOfADayIsListedWithItsOwnResultStatus()
        TestDb.StartPage()
        TestDb.Empty("physiotherapy", "physiotherapy_procedure", "physiotherapyresult", "physioshiftmst")
        TestDb.Exec("INSERT INTO physiotherapy (physiocode, pt_no, req_status, phy_mhcode) VALUES (12, 'P0001', 'Y', '01')")
        TestDb.Exec("INSERT INTO physioshiftmst (psn_slno, psc_desc, psc_status) VALUES (1, 'MORNING', 'Y'), (2, 'EVENING', 'Y')")
        ' Both sessions fall on the same day with one procedure each, and their result rows carry
        ' different statuses.
        TestDb.Exec("INSERT INTO physiotherapy_procedure (physiocode, pt_no, phy_date, psn_slno, pd_code, ppc_mhcode) VALUES (12, 'P0001', $1, 1, 'PD1', '01'), (12, 'P0001', $1, 2, 'PD1', '01')", New Date(2024, 6, 4))
        TestDb.Exec("INSERT INTO physiotherapyresult (physiocode, pt_no, phy_date, psn_slno, phy_resultstatus) VALUES (12, 'P0001', $1, 1, 'Y'), (12, 'P0001', $1, 2, 'N')", New Date(2024, 6, 4))

        Dim dates As DataTable = New PhysiotherapyScheduleBLL().GetprevScheduledates("P0001", "12")

        ' Each session is its own row with its own status; the values are sorted, so row order is
        ' not checked.
        Assert.Equal({"EVENING:N", "MORNING:Y"}, dates.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("sessionName")) & ":" & CStr(r("PHY_RESULTSTATUS"))).OrderBy(Function(s) s).ToArray())
    End Sub

    <Fact>
    Public Sub ProceduresOfADayWithoutAResultRowAreListed()
        TestDb.StartPage()
        TestDb.Empty("physiotherapy_procedure", "physiotherapyresult", "prodescription")
        ' No result row exists for this day and session, yet the procedure must still be listed.
        TestDb.Exec("INSERT INTO physiotherapy_procedure (physiocode, pt_no, phy_date, psn_slno, pd_code, ppc_mhcode) VALUES (12, 'P0001', $1, 1, 'PD1', '01')", New Date(2024, 6, 4))
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc) VALUES ('PD1', 'IFT')")

        Dim procedures As DataTable = New PhysiotherapyScheduleBLL().getprevprocedures("12", New Date(2024, 6, 4), "1")

        Assert.Equal({"IFT"}, procedures.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("pdc_desc"))).ToArray())
    End Sub

End Class
