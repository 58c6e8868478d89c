' Exercises the lab sample flow of SampleCollectionBLL against seeded tables: generating sample
' numbers for collected tests, accepting samples at the lab, and creating result rows for a bill's
' lab tests. Each test empties and reseeds the tables it touches, so the serial counters start
' from known values and the expected numbers can be written out. The year comes from Date.Now on
' both the seeding and the expected side, so the numbers built from the current year match.
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' SampleCollectionBLL.AcceptSample: the lab accepts collected samples (SAMPLECOLLECTION accepted,
''' the test's TESTRESULT row given its work group and, with a worklist number, the worklist entry
''' WORKLISTGENERATION under the year's next serial); GetSampleCollectionDataForAcceptance lists the
''' bill's samples still waiting at the lab, so accepted ones leave it.
''' GenerateSampleNumber, the collection itself: each collected test (by its sub-test code) gets the
''' year's next sample number (GEN_SMCSLNO_NEW, stored back by PROC_GEN_SMCSLNO_UPDATE), a
''' SAMPLECOLLECTION row, its TESTRESULT row the number and collection time and its BILLDETL row
''' 'collected'; a test of the bill left without a sample at the lab is marked not collected.
''' GenerateMutliSampleNumber does the same for a batch of several sample types, each item once.
''' ExecuteLabProcedure gives a bill's lab tests their result rows with the patient's normal range.
''' </summary>
Public Class SampleCollectionBLLTests

    <Fact>
    Public Sub AcceptedSamplesGetTheirWorkGroupAndLeaveTheWaitingList()
        TestDb.StartPage()
        ' Worklistgeneration starts empty, so the one worklist entry made gets the year's first
        ' serial.
        TestDb.Empty("samplecollection", "testresult", "worklistgeneration", "workgroupmast", "prodescription")
        TestDb.Exec("INSERT INTO samplecollection (smc_slno, bmc_slno, bmc_cnt, pd_code, smc_tscpdcode) VALUES ('S1', 'B100', '001', 'L01', 'L01'), ('S2', 'B100', '002', 'L02', 'L02')")
        TestDb.Exec("INSERT INTO testresult (bmc_slno, bmc_cnt, pd_code, tsc_pdcodesub, laboutlet) VALUES ('B100', '001', 'L01', 'L01', 'LAB'), ('B100', '002', 'L02', 'L02', 'LAB')")
        TestDb.Exec("INSERT INTO workgroupmast (wg_code, wgc_desc, wgn_lastno) VALUES ('HEM', 'HAEMATOLOGY', 40)")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc) VALUES ('L01', 'HAEMOGRAM'), ('L02', 'ESR')")
        Dim waiting As DataTable = New SampleCollectionBLL().GetSampleCollectionDataForAcceptance("B100", "LAB")
        ' S1 comes with worklist number HEM41 and last number 41, S2 with an empty worklist
        ' number, so only S1 should produce a worklist entry while both are accepted and get the
        ' work group.
        Dim samples As New List(Of SampleCollectionDto) From {
            New SampleCollectionDto With {.SampleNo = "S1", .BillSlno = "B100", .BillCnt = "001", .MainPdCode = "L01", .SubPdCode = "L01", .UserCode = "ADMN",
                                          .MultiHospitalCode = "01", .WorkGroupCode = "HEM", .WorkListNo = "HEM41", .LastNo = "41"},
            New SampleCollectionDto With {.SampleNo = "S2", .BillSlno = "B100", .BillCnt = "002", .MainPdCode = "L02", .SubPdCode = "L02", .UserCode = "ADMN",
                                          .MultiHospitalCode = "01", .WorkGroupCode = "HEM", .WorkListNo = ""}}

        Dim accepted = New SampleCollectionBLL().AcceptSample(samples)
        Dim stillWaiting As DataTable = New SampleCollectionBLL().GetSampleCollectionDataForAcceptance("B100", "LAB")

        ' Expected worklist serial: the year with 01000001 appended, the first entry since the
        ' table was emptied.
        Dim serial = Date.Now.Year & "01000001"
        Assert.Equal(2, waiting.Rows.Count)
        Assert.Equal("HAEMOGRAM", waiting.Rows(0)("SUB"))
        Assert.True(accepted)
        Assert.Equal(0, stillWaiting.Rows.Count)
        Dim results = TestDb.Rows("SELECT wg_code, tsc_smpaccepted, tsc_worklistno, tsc_wlcslno FROM testresult ORDER BY bmc_cnt").Rows
        Assert.Equal({"HEM", "Y", "HEM41", serial}, {results(0)(0), results(0)(1), results(0)(2), results(0)(3)})
        Assert.Equal("HEM", results(1)("wg_code"))
        ' S2 had no worklist number, so its result row keeps a null worklist number though it
        ' still gets the work group.
        Assert.True(IsDBNull(results(1)("tsc_worklistno")))
        Assert.Equal("ADMN", TestDb.Rows("SELECT smc_accepteduscode FROM samplecollection WHERE smc_slno = 'S2'").Rows(0)(0))
        Dim worklist = TestDb.Rows("SELECT wlc_slno, wlc_worklistnofrom, wlc_status FROM worklistgeneration").Rows
        Assert.Equal(1, worklist.Count)
        Assert.Equal({serial, "41", "P"}, {worklist(0)(0), worklist(0)(1), worklist(0)(2)})
        ' The work group's last number moves from the seeded 40 to 41.
        Assert.Equal(41D, CDec(TestDb.Rows("SELECT wgn_lastno FROM workgroupmast").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub CollectedTestsGetTheYearsNextSampleNumbersAndWaitAtTheLab()
        TestDb.StartPage()
        TestDb.Empty("samplecollection", "testresult", "billdetl", "billcounter", "hospital", "lastslnobilyearly", "prodescription")
        TestDb.Exec("INSERT INTO hospital (ho_code, hoc_centralhospital) VALUES ('01', 'N')")
        TestDb.Exec("INSERT INTO billcounter (ou_code, sampleno_generation) VALUES ('LAB', 'N')")
        ' The yearly LAB/SMC counter starts at 41, so the two collected tests should get 42 and
        ' 43, written as the year followed by the six-digit number; $1 takes the current year as a
        ' parameter.
        TestDb.Exec("INSERT INTO lastslnobilyearly (la_year, lnc_module, lnc_trans, lan_lastslno) VALUES ($1, 'LAB', 'SMC', 41)", CStr(Date.Now.Year))
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc) VALUES ('L01', 'HAEMOGRAM'), ('L02', 'ESR')")
        TestDb.Exec("INSERT INTO testresult (bmc_slno, bmc_cnt, pd_code, tsc_pdcodesub, laboutlet) VALUES ('B100', '001', 'L01', 'L01', 'LAB'), ('B100', '002', 'L02', 'L02', 'LAB'), ('B100', '003', 'L03', 'L03', 'LAB')")
        ' Test 003 is billed as collected but is not among the items and has no sample, so it is
        ' expected to end as 'N', while 001 and 002 become 'Y'.
        TestDb.Exec("INSERT INTO billdetl (bmc_slno, bmc_cnt, pd_code, bmc_scoll) VALUES ('B100', '001', 'L01', NULL), ('B100', '002', 'L02', NULL), ('B100', '003', 'L03', 'Y')")
        ' BillCnt is built from the item index: 001 for L01, 002 for L02, matching the seeded bill
        ' lines.
        Dim items = {"L01", "L02"}.Select(Function(code, i) New SampleCollectionDto With {
            .BillSlno = "B100", .BillCnt = "00" & (i + 1), .MainPdCode = code, .SubPdCode = code, .Marked = "Y", .UserCode = "ADMN", .MultiHospitalCode = "01",
            .OriginalOuCode = "LAB", .DestinationOutlet = "LAB", .OutsideTest = "N", .AppName = "CAS", .MachineName = "PC1", .UserDomainName = "LAB1"}).ToList()

        Dim generated = New SampleCollectionBLL().GenerateSampleNumber(items)
        Dim waiting As DataTable = New SampleCollectionBLL().GetSampleCollectionDataForAcceptance("B100", "LAB")

        Dim first = Date.Now.Year & "000042", second = Date.Now.Year & "000043"
        Assert.True(generated)
        ' The waiting list is sorted here by sample number, so the check does not depend on the
        ' order the method returns.
        Assert.Equal({"HAEMOGRAM " & first, "ESR " & second}, waiting.Rows.Cast(Of DataRow).OrderBy(Function(r) r("SMC_SLNO")).Select(Function(r) r("SUB") & " " & r("SMC_SLNO")).ToArray())
        ' bmd_coll IS NOT NULL turns the collection time into a yes/no check.
        Dim results = TestDb.Rows("SELECT smc_slno, laboutlet, tsc_smpdelivered, bmd_coll IS NOT NULL FROM testresult ORDER BY bmc_cnt").Rows
        Assert.Equal({first, "LAB", "N", True}, {results(0)(0), results(0)(1), results(0)(2), results(0)(3)})
        ' The uncollected test 003 gets no sample number.
        Assert.True(IsDBNull(results(2)("smc_slno")))
        Assert.Equal({"Y", "Y", "N"}, TestDb.Rows("SELECT bmc_scoll FROM billdetl ORDER BY bmc_cnt").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray())
        ' The counter is stored back as the last number issued, 43.
        Assert.Equal(43D, CDec(TestDb.Rows("SELECT lan_lastslno FROM lastslnobilyearly WHERE lnc_module = 'LAB' AND lnc_trans = 'SMC'").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub TestsOfTwoSampleTypesAreEachCollectedOnce()
        TestDb.StartPage()
        TestDb.Empty("samplecollection", "testresult", "billdetl", "billcounter", "hospital", "lastslnobilyearly")
        TestDb.Exec("INSERT INTO hospital (ho_code, hoc_centralhospital) VALUES ('01', 'N')")
        TestDb.Exec("INSERT INTO billcounter (ou_code, sampleno_generation) VALUES ('LAB', 'N')")
        TestDb.Exec("INSERT INTO lastslnobilyearly (la_year, lnc_module, lnc_trans, lan_lastslno) VALUES ($1, 'LAB', 'SMC', 41)", CStr(Date.Now.Year))
        TestDb.Exec("INSERT INTO testresult (bmc_slno, bmc_cnt, pd_code, tsc_pdcodesub, laboutlet) VALUES ('B100', '001', 'L01', 'L01', 'LAB'), ('B100', '002', 'L02', 'L02', 'LAB'), ('B100', '003', 'L03', 'L03', 'LAB')")
        TestDb.Exec("INSERT INTO billdetl (bmc_slno, bmc_cnt, pd_code, bmc_scoll) VALUES ('B100', '001', 'L01', NULL), ('B100', '002', 'L02', NULL), ('B100', '003', 'L03', 'Y')")
        ' Each string gives a test code and its sample type, so the batch holds one blood and one
        ' urine item on separate bill lines.
        Dim items = {"L01 BLOOD", "L02 URINE"}.Select(Function(item, i) New SampleCollectionDto With {
            .BillSlno = "B100", .BillCnt = "00" & (i + 1), .PdCode = item.Split(" "c)(0), .MainPdCode = item.Split(" "c)(0), .SubPdCode = item.Split(" "c)(0), .SampleType = item.Split(" "c)(1),
            .Marked = "Y", .UserCode = "ADMN", .MultiHospitalCode = "01", .billLabOutLet = "LAB", .OutSideTestDestinationOutlet = "LAB", .DestinationOutlet = "LAB",
            .OutsideTest = "N", .AppName = "CAS", .MachineName = "PC1", .UserDomainName = "LAB1"}).ToList()

        Dim generated = New SampleCollectionBLL().GenerateMutliSampleNumber(items)

        Assert.True(generated)
        ' Exactly one SAMPLECOLLECTION row per item: no item is collected twice across the sample
        ' types.
        Assert.Equal({"L01", "L02"}, TestDb.Rows("SELECT smc_tscpdcode FROM samplecollection ORDER BY smc_tscpdcode").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray())
        ' As in the single-type case, the billed test 003 without a sample ends as not collected.
        Assert.Equal({"Y", "Y", "N"}, TestDb.Rows("SELECT bmc_scoll FROM billdetl ORDER BY bmc_cnt").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray())
    End Sub

    <Fact>
    Public Sub BilledLabTestsGetResultRowsWithThePatientsNormalRange()
        TestDb.StartPage()
        TestDb.Empty("billmast", "billdetl", "testresult", "prodescription", "procategory", "testgroup", "normvalue", "patient")
        ' The patient is a 30-year-old female, which decides the normal range picked below.
        TestDb.Exec("INSERT INTO billmast (bmc_slno, pt_no, ptc_sex, ptn_yearage, mh_code) VALUES ('B1', 'P1', 'F', 30, '01')")
        TestDb.Exec("INSERT INTO billdetl (bmc_slno, bmc_cnt, pd_code) VALUES ('B1', '001', 'CBC'), ('B1', '002', 'XRAY')")
        ' CBC falls under a category of type 'L' and XRAY under 'R'; only the lab test is expected
        ' to get result rows.
        TestDb.Exec("INSERT INTO procategory (pc_code, pcc_type) VALUES ('LAB', 'L'), ('RAD', 'R')")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pc_code, pg_code, pdc_normtype) VALUES ('CBC', 'LAB', 'HEM', 'N'), ('XRAY', 'RAD', 'XR', NULL), ('HB', 'LAB', 'HEM', 'N'), ('WBC', 'LAB', 'HEM', 'N')")
        ' CBC is a group whose members HB and WBC, numbered 1 and 2, become the result rows.
        TestDb.Exec("INSERT INTO testgroup (pd_code, tg_pdcode, tgn_no) VALUES ('CBC', 'HB', 1), ('CBC', 'WBC', 2)")
        ' Only A2's female limits give the expected 12-15; A2's male limits are 13-17 and the
        ' other bands hold different values. WBC has no rows here, so its range stays empty.
        TestDb.Exec("INSERT INTO normvalue (pd_code, ag_code, agc_agetype, agc_limit, nrn_male_from, nrn_male_to, nrn_fema_from, nrn_fema_to) VALUES " &
                    "('HB', 'A1', 'Y', '12', 11, 14, 11, 14), ('HB', 'A2', 'Y', '150', 13, 17, 12, 15), ('HB', 'A0', 'M', '6', 10, 18, 10, 18)")
        Dim bll As New SampleCollectionBLL()

        Assert.True(bll.ExecuteLabProcedure("P1", "B1"))
        ' A second call must not add rows: the query below still expects exactly the two result
        ' rows.
        Assert.True(bll.ExecuteLabProcedure("P1", "B1"))

        ' The casts to float8 print the limits as plain numbers such as 12-15.
        Dim rows = TestDb.Rows("SELECT tsc_pdcodesub || ' ' || tgn_no || ' ' || pg_code || ' ' || tsc_normtype || ' ' || CASE WHEN tsn_from_norm IS NOT NULL THEN tsn_from_norm::float8 || '-' || tsn_to_norm::float8 ELSE '' END " &
                               "FROM testresult ORDER BY tsc_pdcodesub").Rows
        Assert.Equal({"HB 1 HEM N 12-15", "WBC 2 HEM N "}, rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray())
    End Sub

End Class
