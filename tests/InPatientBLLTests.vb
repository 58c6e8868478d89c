' Drives InPatientBLL's ward workflows against the test database: discharge requests, bed-shift
' requests and assessments, bed release and allocation in RMALL, quick bedside results, and
' several read queries. Every test starts with TestDb.StartPage and empties the tables it seeds.
' It then checks the BLL's return value, which is True, "True" or "Success" depending on the
' method, and either the returned DataTables or the written rows read back with raw SQL through
' TestDb.Rows. Serials are built from Date.Today at run time, so the seeded serials and the
' expected next serials follow the current year.
Imports System.Collections.Generic
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' InPatientBLL: the ward requests a patient's discharge (DISREQUESTDETL with the planned date,
''' approving doctor and reason; IPADMISS flagged), which GetDischargeRequestDetails shows; a second
''' request while one is open is refused, and a cancelled request is no longer shown. Bed-shift
''' requests are numbered by GEN_BESHIFTREQ_SLNO; a released patient takes over the bystander's bed
''' under a new RMALL serial (GEN_RMALL_SLNO), which the closed rows point to.
''' SaveQuickResult bills and enters a bedside result, which LoadQuickProcedureList lists.
''' </summary>
Public Class InPatientBLLTests

    <Fact>
    Public Sub DischargeRequestIsRecordedRefusedTwiceAndCancelled()
        TestDb.StartPage()
        TestDb.Empty("disrequestdetl", "ipadmiss")
        TestDb.Exec("INSERT INTO ipadmiss (ip_no, pt_no) VALUES ('IP1', 'P1')")
        Dim planned = Date.Today.AddDays(1)
        Dim inPatients As New InPatientBLL

        ' The planned date goes in as a dd/MM/yyyy string and comes back as a Date, so day and
        ' month must survive the round trip in the right order.
        Assert.True(inPatients.RequestDischarge("IP1", "N01", planned.ToString("dd/MM/yyyy"), "D001", "R"))
        ' This is read before the cancel, so the open request's details can still be checked after
        ' the request is gone.
        Dim open As DataTable = inPatients.GetDischargeRequestDetails("IP1")
        ' A second request while the first is open returns False rather than throwing.
        Assert.False(inPatients.RequestDischarge("IP1", "N01", planned.ToString("dd/MM/yyyy"), "D001", "R"))
        Assert.True(inPatients.CancelDischargeRequset("IP1", "N02"))

        Assert.Equal(1, open.Rows.Count)
        Assert.Equal(planned, open.Rows(0)("DISCHARGE_DATE"))
        Assert.Equal("D001", open.Rows(0)("DRC_APPRDOCODE"))
        Assert.Equal("R", open.Rows(0)("DISCH_REASON"))
        Assert.Equal("N01", open.Rows(0)("REQ_USER"))
        ' After the cancel the row stays in DISREQUESTDETL with the cancelling user, but it is no
        ' longer read as open.
        Assert.Equal(0, inPatients.GetDischargeRequestDetails("IP1").Rows.Count)
        Dim cancelled = TestDb.Rows("SELECT cancel_user, cancel_date FROM disrequestdetl")
        Assert.Equal(1, cancelled.Rows.Count)
        Assert.Equal("N02", cancelled.Rows(0)("cancel_user"))
        ' Cancelling resets the discharge-request flag on IPADMISS to null.
        Assert.True(IsDBNull(TestDb.Rows("SELECT ipc_dicreqstatus FROM ipadmiss").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub ABedShiftAssessmentTakesTheNextKeyOverAllHospitals()
        TestDb.StartPage()
        TestDb.Empty("bedshiftrequest", "ipparam", "patientassessment")
        ' Assessment is enabled for hospital 01, and the existing assessment belongs to hospital
        ' 02. The new assessment still takes code 2, so its numbering runs across all hospitals.
        TestDb.Exec("INSERT INTO ipparam (mh_code, ipc_enable_patassessment) VALUES ('01', 'Y')")
        TestDb.Exec("INSERT INTO patientassessment (pan_code, mh_code, pt_no) VALUES (1, '02', 'P9')")

        Assert.Equal("Success", New InPatientBLL().SaveBedShiftRequest(New BedShiftRequestDto With {.PatientNo = "P1", .IpNumber = "IP1", .CurrentBDCode = "B1",
            .CurrentRCategoryCode = "RC1", .RequiredRCategoryCode = "RC2", .RoomICU = "N", .AllocationType = "P", .UserCode = "ADMN", .MultiHospitalCode = "01"}))
        Assert.Equal({"1 02", "2 01"}, TestDb.Rows("SELECT pan_code || ' ' || mh_code FROM patientassessment ORDER BY pan_code").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray())
        ' The bed-shift request carries the assessment code that was created with it.
        Assert.Equal(2D, TestDb.Rows("SELECT pan_code FROM bedshiftrequest").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub BedShiftRequestsAreNumbered()
        TestDb.StartPage()
        TestDb.Empty("bedshiftrequest")
        Dim inPatients As New InPatientBLL

        ' Two requests are made from the same hospital within the same year.
        For Each ip In {"IP1", "IP2"}
            Assert.Equal("Success", inPatients.SaveBedShiftRequest(New BedShiftRequestDto With {.PatientNo = "P" & ip, .IpNumber = ip, .CurrentBDCode = "B1",
                .CurrentRCategoryCode = "RC1", .RequiredRCategoryCode = "RC1", .RoomICU = "N", .AllocationType = "P", .Remarks = "NEAR WINDOW", .UserCode = "ADMN", .MultiHospitalCode = "01"}))
        Next

        Dim requests = TestDb.Rows("SELECT bsc_slno, ip_no, bsc_assesstatus, bsc_remarks FROM bedshiftrequest ORDER BY bsc_slno")
        ' The serial starts with the four-digit year, and its trailing counter goes 000001 then
        ' 000002 as the two requests are saved.
        Assert.Equal({Date.Today.Year & "01000001", Date.Today.Year & "01000002"}, requests.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("bsc_slno"))).ToArray())
        Assert.Equal("IP2", requests.Rows(1)("ip_no"))
        ' A new request is saved with assessment status C.
        Assert.Equal("C", requests.Rows(1)("bsc_assesstatus"))
        Assert.Equal("NEAR WINDOW", requests.Rows(1)("bsc_remarks"))
    End Sub

    <Fact>
    Public Sub PatientTakesOverTheBystandersBedUnderANewSerial()
        TestDb.StartPage()
        TestDb.Empty("rmall", "roomtype", "roomcategory", "lastslnobilyearly")
        Dim yy = Date.Today.ToString("yy")
        TestDb.Exec("INSERT INTO roomtype (rt_code, rc_code) VALUES ('RT1', 'RC1')")
        TestDb.Exec("INSERT INTO roomcategory (rc_code) VALUES ('RC1')")
        ' Two open RMALL rows exist for IP1: the patient in B1 and the bystander in B2. Their
        ' serials end 000006 and 000007 behind "01" and the two-digit year.
        TestDb.Exec("INSERT INTO rmall (rm_slno, ip_no, bd_code, rmc_occupby, rmc_rtcode, rmc_rccode, rmn_no, rmc_mhcode, rmd_occupdate) VALUES " &
                    "($1, 'IP1', 'B1', 'P', 'RT1', 'RC1', 1, '01', $3), ($2, 'IP1', 'B2', 'B', 'RT1', 'RC1', 1, '01', $3)", "01" & yy & "000006", "01" & yy & "000007", Date.Today.AddDays(-2))
        ' 11:00 today is later than the seeded occupy date two days earlier.
        Dim released = Date.Today.AddHours(11)

        Assert.True(New InPatientBLL().SaveBedRelease(New List(Of BedAllocationDto) From {New BedAllocationDto With {.IpNo = "IP1", .AllocationType = "P", .OccupyDate = released,
            .MultiHospitalCode = "01", .UserCode = "ADMN"}}))

        ' This is the next serial after the seeded 000007.
        Dim serial = "01" & yy & "000008"
        Dim rows = TestDb.Rows("SELECT rm_slno, bd_code, rmc_occupby, rmc_relesetype, rmc_rlno, rmd_occupdate FROM rmall ORDER BY rm_slno")
        ' Rows are sorted by serial. Both old rows are closed with release type R, and the new row
        ' is left open.
        Assert.Equal({"R", "R", Nothing}, rows.Rows.Cast(Of DataRow).Select(Function(r) If(IsDBNull(r("rmc_relesetype")), Nothing, CStr(r("rmc_relesetype")))).ToArray())
        ' Both closed rows point at the new serial through rmc_rlno.
        Assert.Equal({serial, serial}, {rows.Rows(0)("rmc_rlno"), rows.Rows(1)("rmc_rlno")})
        Assert.Equal(serial, rows.Rows(2)("rm_slno"))
        ' The new row keeps the bystander's bed B2, but the patient now occupies it from the
        ' release time.
        Assert.Equal("B2", rows.Rows(2)("bd_code"))
        Assert.Equal("P", rows.Rows(2)("rmc_occupby"))
        Assert.Equal(released, rows.Rows(2)("rmd_occupdate"))
    End Sub

    <Fact>
    Public Sub InpatientNumberIsFoundWhileTheAdmissionIsOpen()
        TestDb.StartPage()
        TestDb.Empty("ipadmiss")
        ' IP1 has a null status and IP2 has status R.
        TestDb.Exec("INSERT INTO ipadmiss (ip_no, pt_no, ipc_mhcode, ipc_status) VALUES ('IP1', 'P0001', '01', NULL), ('IP2', 'P0002', '02', 'R')")
        Dim bll As New InPatientBLL()

        ' N comes back for IP1, whose status is null, and Y for IP2, whose status is R.
        Assert.Equal("N", bll.CheckINPatientExist("IP1"))
        Assert.Equal("Y", bll.CheckINPatientExist("IP2"))
    End Sub

    <Fact>
    Public Sub QuickResultIsBilledEnteredAndListed()
        TestDb.StartPage()
        TestDb.Empty("nurseparam", "prodescription", "patient", "billmast", "billdetl", "testresult", "quickresults", "normvalue")
        TestDb.Exec("INSERT INTO nurseparam (ns_key, ou_code, npc_quckrsltautoverification) VALUES ('1', '01', 'Y')")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc, pdn_rate, pdc_status, pdc_group, pdc_quickresult, pdc_normtype) VALUES ('GRBS', 'RANDOM BLOOD SUGAR', 60, 'Y', 'N', 'Y', 'N')")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname, ptc_sex, ptn_yearage) VALUES ('P1', 'JOHN MATHEW', 'M', 45)")
        ' Seeds auto-verification, a quick-result procedure priced at 60, a 45-year-old male
        ' patient, and a male normal range of 70 to 140 for age limit 150.
        TestDb.Exec("INSERT INTO normvalue (pd_code, agc_agetype, agc_limit, nrn_male_from, nrn_male_to) VALUES ('GRBS', 'Y', '150', 70, 140)")
        Dim yy = Date.Now.ToString("yy")

        ' The result 182 is above the upper limit of 140. The test checks only that the range is
        ' copied into TESTRESULT, not any flag.
        Assert.True(New InPatientBLL().SaveQuickResult("P1", "GRBS", "182", "ADMN", "OU1", "CN1", "AFTER FOOD", "01", "mg/dl", "IP1"))

        Dim listed = New InPatientBLL().LoadQuickProcedureList("01", "P1", "IP1").Rows
        Assert.Equal(1, listed.Count)
        ' The listing title-cases the description and joins the result with its unit, so "182" and
        ' "mg/dl" become "182 Mg/Dl". The serial is "01", the two-digit year and the first
        ' counter.
        Assert.Equal({"01" & yy & "000001", "Random Blood Sugar", "182 Mg/Dl", "AFTER FOOD", "Y", "Y", "N"},
                     {"QRC_SLNO", "PDC_DESC", "QUC_RESULT", "QRC_REMARK", "CHECKED", "ENTERED", "CANCELLED"}.Select(Function(c) CStr(listed(0)(c))).ToArray())
        Assert.Equal({"R", "I", "60"}, TestDb.Rows("SELECT bmc_cacr, bmc_ipop, bmn_netamt::float8::text FROM billmast").Rows(0).ItemArray.Select(Function(v) CStr(v)).ToArray())
        ' The test result holds the entered value and the male range picked for the 45-year-old
        ' patient.
        Assert.Equal({"182", "70", "140"}, TestDb.Rows("SELECT tsn_result::text, tsn_from_norm::text, tsn_to_norm::text FROM testresult").Rows(0).ItemArray.Select(Function(v) CStr(v)).ToArray())
    End Sub

    <Fact>
    Public Sub ReadsGiveATableWhenAnOptionalValueOrARequestIsLeftOut()
        TestDb.StartPage()
        TestDb.Empty("ipinitialassessment", "doctor", "users", "disrequestdetl", "ipadmiss", "patient", "admnreason", "nurstation", "bed", "salutation")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D1', 'ANNA GEORGE')")
        TestDb.Exec("INSERT INTO users (us_code, usc_realname) VALUES ('N01', 'MARY JOSEPH')")
        TestDb.Exec("INSERT INTO ipinitialassessment (ip_no, nac_admdiagnosis, nac_orddocode, nac_uscode) VALUES ('IP1', 'CHEST PAIN', 'D1', 'N01')")
        TestDb.Exec("INSERT INTO admnreason (rs_code) VALUES ('R1')")
        TestDb.Exec("INSERT INTO nurstation (ns_code, nsc_alias) VALUES ('N1', 'WARD 1')")
        TestDb.Exec("INSERT INTO bed (bd_code, ns_code, bdc_no) VALUES ('B1', 'N1', '101'), ('B2', 'N1', '102')")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('S1', 'MR.')")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_pttype) VALUES ('P1', 'VI'), ('P2', 'VV')")
        TestDb.Exec("INSERT INTO ipadmiss (ip_no, pt_no, do_code, bd_code, rs_code, sa_code, ipc_mhcode, ipd_date) VALUES " &
                    "('IP1', 'P1', 'D1', 'B1', 'R1', 'S1', '01', now()), ('IP2', 'P2', 'D1', 'B2', 'R1', 'S1', '01', now())")
        Dim inPatients As New InPatientBLL()

        ' The admission diagnosis is returned title-cased.
        Assert.Equal("Chest Pain", inPatients.GetIPinitialAssessment("IP1").Rows(0)("AdmissionDiagoniseDesc"))
        ' No discharge has been entered, so the read gives an empty table rather than failing.
        Assert.Equal(0, inPatients.GetDischargeDetails("IP1").Rows.Count)
        ' Patient type VI is listed by the VIP read and VV by the VVIP read, for the admitting
        ' doctor and today.
        Assert.Equal({"IP1"}, inPatients.GetEMRVIPInPatientListVulnarable("D1", Date.Today).Rows.Cast(Of DataRow).Select(Function(r) CStr(r("ip_no"))).ToArray())
        Assert.Equal({"IP2"}, inPatients.GetEMRVVIPInPatientListVulnarable("D1", Date.Today).Rows.Cast(Of DataRow).Select(Function(r) CStr(r("ip_no"))).ToArray())
    End Sub

    <Fact>
    Public Sub InsuranceSchemeReadsAnAdmissionWithoutAScheme()
        TestDb.StartPage()
        TestDb.Empty("ipadmiss", "schememast", "patinsurance")
        TestDb.Exec("INSERT INTO schememast (sc_code, scc_desc) VALUES ('SC1', 'STAFF')")
        ' IP1 has no scheme code, while IP2 points to SC1.
        TestDb.Exec("INSERT INTO ipadmiss (ip_no, pt_no, sa_code, sc_code) VALUES ('IP1', 'P1', 'S1', NULL), ('IP2', 'P2', 'S1', 'SC1')")
        Dim inPatients As New InPatientBLL()

        Dim cash = inPatients.InsuranceScheme("IP1").Rows
        Assert.Equal(1, cash.Count)
        ' The admission without a scheme still gives one row with a null description, so a missing
        ' scheme does not drop the row.
        Assert.True(IsDBNull(cash(0)("SchemeDesc")))
        Assert.Equal("STAFF", inPatients.InsuranceScheme("IP2").Rows(0)("SchemeDesc"))
    End Sub

    <Fact>
    Public Sub RelieveRequestsWithoutACancelFlagAreListed()
        TestDb.StartPage()
        TestDb.Empty("ippatientreleasereq", "ipadmiss", "bed", "roommaster", "salutation", "nurstation", "doctor")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D1', 'ANNA GEORGE')")
        TestDb.Exec("INSERT INTO nurstation (ns_code, ou_code) VALUES ('N1', '01')")
        TestDb.Exec("INSERT INTO bed (bd_code, ns_code, bdc_no) VALUES ('B1', 'N1', '101')")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('S1', 'MR.')")
        TestDb.Exec("INSERT INTO ipadmiss (ip_no, pt_no, bd_code, sa_code, do_code, ptc_ptname) VALUES ('IP1', 'P1', 'B1', 'S1', 'D1', 'JOHN MATHEW')")
        ' R1 is unmarked and not cancelled, R2 is unmarked but cancelled with C, and R3 is marked
        ' Y.
        TestDb.Exec("INSERT INTO ippatientreleasereq (ipc_slno, ip_no, pt_no, mh_code, irc_mark, irc_cancel, ird_date) VALUES " &
                    "('R1', 'IP1', 'P1', '01', 'N', NULL, now()), ('R2', 'IP1', 'P1', '01', 'N', 'C', now()), ('R3', 'IP1', 'P1', '01', 'Y', NULL, now())")
        Dim inPatients As New InPatientBLL()

        ' Only R1 is open, because the cancelled request is left out and the marked one appears
        ' only in the close list.
        Assert.Equal({"R1"}, inPatients.GetRelieveRequestList().Rows.Cast(Of DataRow).Select(Function(r) CStr(r("ipc_slno"))).ToArray())
        Assert.Equal({"R3"}, inPatients.GetRelieveRequestCloseList().Rows.Cast(Of DataRow).Select(Function(r) CStr(r("ipc_slno"))).ToArray())
    End Sub

    <Fact>
    Public Sub QuickResultsAreListedNewestFirst()
        TestDb.StartPage()
        TestDb.Empty("quickresults", "testresult", "prodescription", "billmast")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc, pdc_status, pdc_group, pdc_quickresult, pdc_normtype) VALUES ('GRBS', 'RANDOM BLOOD SUGAR', 'Y', 'N', 'Y', 'N')")
        TestDb.Exec("INSERT INTO billmast (bmc_slno) VALUES ('BM1'), ('BM2')")
        TestDb.Exec("INSERT INTO testresult (bmc_slno, pd_code) VALUES ('BM1', 'GRBS'), ('BM2', 'GRBS')")
        ' Q2 is dated later than Q1, and both belong to the same patient and hospital.
        TestDb.Exec("INSERT INTO quickresults (qrc_slno, bmc_slno, pd_code, mh_code, pt_no, qrd_date) VALUES ('Q1', 'BM1', 'GRBS', '01', 'P1', $1), ('Q2', 'BM2', 'GRBS', '01', 'P1', $2)",
                    New Date(2026, 1, 20, 9, 0, 0), New Date(2026, 2, 5, 9, 0, 0))

        ' When called without the admission number, the listing still returns both results, newest
        ' first.
        Assert.Equal({"Q2", "Q1"}, New InPatientBLL().LoadQuickProcedureList("01", "P1").Rows.Cast(Of DataRow).Select(Function(r) CStr(r("QRC_SLNO"))).ToArray())
    End Sub

    <Fact>
    Public Sub APatientMovedByAUserWithAnApostropheLeavesTheOldBedToTheBystander()
        TestDb.StartPage()
        TestDb.Empty("rmall", "ipadmiss", "roomtype", "roomcategory", "lastslnobilyearly", "bed", "packagedetail_room")
        ' The prefix is "01", the two-digit year and five zeros, so appending '1' gives the seeded
        ' serial.
        Dim slno = "01" & Date.Today.ToString("yy") & "00000"
        TestDb.Exec("INSERT INTO bed (bd_code, rt_code) VALUES ('B1', 'RT1')")
        ' Package PK1 covers room type RT1, which is B1's room type, for three days.
        TestDb.Exec("INSERT INTO packagedetail_room (pk_code, rt_code, pk_noofday) VALUES ('PK1', 'RT1', 3)")
        TestDb.Exec("INSERT INTO roomtype (rt_code, rc_code) VALUES ('RT1', 'RC1')")
        TestDb.Exec("INSERT INTO roomcategory (rc_code) VALUES ('RC1')")
        TestDb.Exec("INSERT INTO ipadmiss (ip_no, pt_no, ipc_mhcode) VALUES ('IP1', 'P1', '01')")
        TestDb.Exec("INSERT INTO rmall (rm_slno, ip_no, bd_code, rmc_occupby, rmc_rtcode, rmc_rccode, rmn_no, rmc_mhcode, rmd_occupdate) VALUES ($1 || '1', 'IP1', 'B0', 'P', 'RT1', 'RC1', 1, '01', $2)",
                    slno, Date.Today.AddDays(-2))

        ' The user code and both module names contain apostrophes, which must be stored unchanged.
        Assert.Equal("True", New InPatientBLL().SaveBedAllocation(New BedAllocationDto With {.IpNo = "IP1", .PtNo = "P1", .BedNo = "B1", .AllocationType = "P", .OccupyDate = Date.Today.AddHours(8),
            .RoomCategory = "RC1", .RoomType = "RT1", .MultiHospitalCode = "01", .UserCode = "O'BRIEN", .pkCode = "PK1", .INSMODULE = "Nurse's Station", .UPDMODULE = "Nurse's Station"}))

        ' Sorting by rmn_no and then occupied-by descending puts the patient row before the
        ' bystander row within the same number.
        Dim moves = TestDb.Rows("SELECT bd_code || ' ' || rmc_occupby || ' ' || coalesce(rmc_relesetype, '-') || ' ' || coalesce(us_code, '-') || ' ' || coalesce(rmc_insmodule, rmc_updmodule) || ' ' || coalesce(pk_code, '-') FROM rmall ORDER BY rmn_no, rmc_occupby DESC")
        ' The old B0 row is closed with release type A. The patient takes B1 with the package
        ' code, and B0 stays occupied by a bystander under the same user.
        Assert.Equal({"B0 P A - Nurse's Station -", "B1 P - O'BRIEN Nurse's Station PK1", "B0 B - O'BRIEN Nurse's Station -"}, moves.Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray())
    End Sub

    <Fact>
    Public Sub PatientsMovedInASharedBedTakeTheNextNumberOfTheirOwnAdmission()
        TestDb.StartPage()
        TestDb.Empty("rmall", "ipadmiss", "roomtype", "roomcategory", "lastslnobilyearly")
        Dim yy = Date.Today.ToString("yy")
        TestDb.Exec("INSERT INTO roomtype (rt_code, rc_code) VALUES ('RT1', 'RC1')")
        TestDb.Exec("INSERT INTO roomcategory (rc_code) VALUES ('RC1')")
        TestDb.Exec("INSERT INTO ipadmiss (ip_no, pt_no, ipc_mhcode) VALUES ('IP1', 'P1', '01'), ('IP2', 'P2', '01'), ('IP3', 'P3', '01')")
        ' IP2 already has number 1, released with type T, and number 2, open in B1. IP1 and IP3
        ' each have number 1.
        TestDb.Exec("INSERT INTO rmall (rm_slno, ip_no, bd_code, rmc_occupby, rmc_relesetype, rmc_rtcode, rmc_rccode, rmn_no, rmc_mhcode, rmd_occupdate) VALUES " &
                    "($1 || '1', 'IP1', 'B0', 'P', NULL, 'RT1', 'RC1', 1, '01', $2), ($1 || '2', 'IP2', 'B9', 'P', 'T', 'RT1', 'RC1', 1, '01', $2), " &
                    "($1 || '3', 'IP2', 'B1', 'P', NULL, 'RT1', 'RC1', 2, '01', $2), ($1 || '4', 'IP3', 'B3', 'P', NULL, 'RT1', 'RC1', 1, '01', $2)", "01" & yy & "00000", Date.Today.AddDays(-2))
        Dim inPatients As New InPatientBLL()

        ' IP1 moves into B1 as a bystander and then IP3 as a patient, both passing "Y" as the
        ' second argument. B1 is the bed IP2 occupies.
        Assert.Equal("True", inPatients.SaveBedAllocation(New BedAllocationDto With {.IpNo = "IP1", .PtNo = "P1", .BedNo = "B1", .AllocationType = "B", .OccupyDate = Date.Today.AddHours(8),
            .RoomCategory = "RC1", .RoomType = "RT1", .MultiHospitalCode = "01", .UserCode = "ADMN"}, "Y"))
        Assert.Equal("True", inPatients.SaveBedAllocation(New BedAllocationDto With {.IpNo = "IP3", .PtNo = "P3", .BedNo = "B1", .AllocationType = "P", .OccupyDate = Date.Today.AddHours(9),
            .RoomCategory = "RC1", .RoomType = "RT1", .MultiHospitalCode = "01", .UserCode = "ADMN"}, "Y"))

        ' Each of the two allocations into B1 adds an RMALL row for IP2, the bed's occupant. These
        ' rows are numbered 3 and 4, following on from IP2's own highest number rather than the
        ' mover's.
        Assert.Equal({"1", "2", "3", "4"}, TestDb.Rows("SELECT rmn_no::text FROM rmall WHERE ip_no = 'IP2' ORDER BY rmn_no").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray())
    End Sub

End Class
