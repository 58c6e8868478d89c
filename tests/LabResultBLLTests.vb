' Each fact empties the tables it touches, seeds rows with TestDb.Exec, then calls LabResultBLL
' and checks the returned table, DTO or status, or the rows written, re-read with TestDb.Rows.
' Save methods report through a status letter: "T" for success, while other letters ("C", "F",
' "V") mark a refusal. Several facts set the session's LbCode first, and some wrap their setup in
' Try/Finally to delete the salutation or hospital rows they added. The Entry helper fills the
' fields that the result-entry DTOs share through late binding, so each DTO passed to it must
' expose those property names.
Imports System.Collections.Generic
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' LabResultBLL.SaveFreeFormResult enters a free-form (report text) lab result: a REPORTDEF row
''' under a GEN_DEFINE_SLNO serial, and the bill's test marked entered by the technician;
''' GetFreeFormResult reads it back with the format, the technician and the test group.
''' GetTestForPrint gives a bill's entered results for the print, a result below 1 with the test's
''' decimals (3 when it has none).
''' The other result kinds each take their hospital's yearly serial (hospital || yy || 6 digits),
''' which the Rh and urine microscopy screens read ahead (GEN_BGSLNO, GEN_URCSLNO ...).
''' UpdateLabResultFromInterface puts an analyser's result into the bill's unchecked TESTRESULT row.
''' GetAgeCategory finds a patient's age group of a test, whose range GetNormalRange reads.
''' GetNormalValueResult reads results saved by SaveResultEntry back for the result entry screen.
''' </summary>
Public Class LabResultBLLTests

    <Fact>
    Public Sub FreeFormResultIsEnteredAndReadBack()
        TestDb.StartPage()
        TestDb.Empty("reportdef", "defrepo", "labtechnician", "testresult", "prodescription", "progroup")
        TestDb.Exec("INSERT INTO defrepo (df_code, dfc_desc) VALUES ('DF1', 'PERIPHERAL SMEAR')")
        TestDb.Exec("INSERT INTO labtechnician (lt_code, ltc_desc) VALUES ('LT1', 'RAHUL (LAB TECH)')")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc) VALUES ('PS', 'PERIPHERAL SMEAR STUDY')")
        TestDb.Exec("INSERT INTO progroup (pg_code, pgc_desc) VALUES ('HEM', 'HAEMATOLOGY')")
        ' The second row is on the same bill but a different count. It must keep a null entered
        ' flag, which shows the save marks only bill B1, count 1.
        TestDb.Exec("INSERT INTO testresult (bmc_slno, bmc_cnt, pd_code, tsc_pdcodesub, laboutlet, pg_code) VALUES ('B1', '1', 'PS', 'PS', 'LAB1', 'HEM'), ('B1', '2', 'CBC', 'HB', 'LAB1', 'HEM')")
        ' An empty RPC_SLNO asks for a new serial, which the save then returns in the DTO.
        Dim result As New FreeFormDTO With {.BMC_SLNO = "B1", .BMC_CNT = "1", .PD_CODE = "PS", .PD_CODEmain = "PS", .DF_CODE = "DF1", .RPC_SLNO = "",
            .RPC_HEAD = "PERIPHERAL SMEAR", .RPC_DETAILS = "RBC: NORMOCYTIC NORMOCHROMIC", .RPC_DONE = "LT1", .US_CODE = "ADMN", .OU_CODE = "LAB1", .MH_CODE = "01"}

        Dim saved = New LabResultBLL().SaveFreeFormResult(result)

        ' With no earlier report, the serial is the year, hospital 01 and a six-digit 000001. In
        ' 2026 that is "202601000001".
        Assert.Equal(Date.Now.Year & "01000001", saved.RPC_SLNO)
        Dim found = New LabResultBLL().GetFreeFormResult(New FreeFormDTO With {.BMC_SLNO = "B1", .PD_CODE = "PS", .BMC_CNT = "1"}).Rows.Cast(Of DataRow).Single()
        ' The report text is read back under RPC_DETAILS1, not RPC_DETAILS.
        Assert.Equal("RBC: NORMOCYTIC NORMOCHROMIC", found("RPC_DETAILS1"))
        Assert.Equal("PERIPHERAL SMEAR", found("DFC_DESC"))
        Assert.Equal("RAHUL (LAB TECH)", found("LTC_DESC"))
        Assert.Equal("HAEMATOLOGY", found("TESTGROUPNAME"))
        Assert.Equal("PERIPHERAL SMEAR STUDY", found("PDC_DESC"))
        ' The rows are ordered by count, so "Y" is the free-form test and the null belongs to the
        ' untouched CBC row.
        Assert.Equal({"Y", Nothing}, TestDb.Rows("SELECT tsc_entered FROM testresult ORDER BY bmc_cnt").Rows.Cast(Of DataRow).Select(Function(r) If(IsDBNull(r(0)), Nothing, CStr(r(0)))).ToArray())
    End Sub

    <Fact>
    Public Sub DoctorsWardsAndGraceTimeOfTheHospitalAreLookedUp()
        TestDb.StartPage()
        TestDb.Empty("doctor", "doctor_multi", "nurstation", "multihospital")
        ' Each of the three doctors contains "ANI". D2 is inactive in the doctor master and D3
        ' practises only at hospital 02, so only D1 may match for hospital 01.
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name, doc_alias, doc_status) VALUES ('D1', 'ANIL MENON', 'AM', 'Y'), ('D2', 'ANITHA RAJ', 'AR', 'N'), ('D3', 'BABU ANISH', 'BA', 'Y')")
        TestDb.Exec("INSERT INTO doctor_multi (do_code, mh_code, doc_status) VALUES ('D1', '01', 'Y'), ('D2', '01', 'Y'), ('D3', '02', 'Y')")
        TestDb.Exec("INSERT INTO nurstation (ns_code, nsc_desc, nsc_alias, nsc_status, nsc_mhcode) VALUES ('N1', 'WARD ONE', 'W1', 'Y', '01'), ('N2', 'ICU', 'ICU', 'Y', '01'), ('N3', 'WARD TWO', 'W2', 'Y', '02')")
        TestDb.Exec("INSERT INTO multihospital (mh_code, mhc_samplelistgracemints) VALUES ('01', 90), ('02', NULL)")
        Dim bll As New LabResultBLL()

        ' The search text is lower case and the names upper case, so the match ignores case.
        Assert.Equal({"D1"}, bll.GetDoctorList("ani", "01").Rows.Cast(Of DataRow).Select(Function(r) CStr(r("DO_CODE"))).ToArray())
        ' "ward" matches WARD ONE at hospital 01 only. WARD TWO belongs to 02, and ICU does not
        ' match.
        Assert.Equal({"N1"}, bll.GetNursingStationList("ward", "01").Rows.Cast(Of DataRow).Select(Function(r) CStr(r("NS_CODE"))).ToArray())
        ' Hospital 01 has a grace time of 90. Hospital 02's is null and comes back as "120", so a
        ' missing value gives 120, returned as text.
        Assert.Equal({"90", "120"}, {bll.GetHospitalDuration("01"), bll.GetHospitalDuration("02")})
    End Sub

    <Fact>
    Public Sub DueLabRequestsOfAdmittedPatientsArePendingUntilTheSampleIsCollected()
        TestDb.StartPage()
        TestDb.Empty("patprocdreqmst", "patprocdreqdet", "prodescription", "patient", "ipadmiss", "bed", "nurstation", "doctor")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc, clinicalproccode) VALUES ('CBC', 'COMPLETE BLOOD COUNT', 'LAB'), ('XR', 'X-RAY CHEST', 'RADIOLOGY')")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname) VALUES ('P1', 'ANIL KUMAR'), ('P2', 'BINU JOSE')")
        ' IP2 is discharged (DIS), so its request R3 must not be pending even though it is due.
        TestDb.Exec("INSERT INTO ipadmiss (ip_no, pt_no, bd_code, ipc_curstatus) VALUES ('IP1', 'P1', 'B1', 'ADM'), ('IP2', 'P2', 'B2', 'DIS')")
        TestDb.Exec("INSERT INTO bed (bd_code, bdc_no, ns_code) VALUES ('B1', '101A', 'N1')")
        TestDb.Exec("INSERT INTO nurstation (ns_code, nsc_desc) VALUES ('N1', 'WARD ONE')")
        ' R1 was due an hour ago and R2 is due tomorrow, so only R1 counts as due now.
        TestDb.Exec("INSERT INTO patprocdreqmst (pr_slno, pt_no, ip_no, prd_date, prc_mhcode) VALUES ('R1', 'P1', 'IP1', $1, '01'), ('R2', 'P1', 'IP1', $2, '01'), ('R3', 'P2', 'IP2', $1, '01')",
                    Date.Now.AddHours(-1), Date.Now.AddDays(1))
        ' R1 holds a lab test and an X-ray. The X-ray's clinical code is not LAB, so only CBC from
        ' R1 is pending.
        TestDb.Exec("INSERT INTO patprocdreqdet (pr_slno, pd_code) VALUES ('R1', 'CBC'), ('R1', 'XR'), ('R2', 'CBC'), ('R3', 'CBC')")
        Dim bll As New LabResultBLL()

        Dim pending = bll.GetIPSampleCollectionPendingList("01").Rows.Cast(Of DataRow).Single()
        ' The ward name comes back in title case, and the bed number is read through the
        ' admission's bed and its nursing station.
        Assert.Equal({"R1", "CBC", "ANIL KUMAR", "101A", "Ward One"}, {"PR_SLNO", "PD_CODE", "PTC_PTNAME", "Bed", "Ward"}.Select(Function(c) CStr(pending(c))).ToArray())

        Assert.True(CBool(bll.SaveIPSampleCollection(New List(Of LabResultDto) From {New LabResultDto With {.RequestNo = "R1", .ProcedureCode = "CBC", .SampleCollected = "Y", .UserCode = "ADMN"}})))

        ' Once the sample is marked collected, the one pending line drops out.
        Assert.Equal(0, bll.GetIPSampleCollectionPendingList("01").Rows.Count)
    End Sub

    <Fact>
    Public Sub LabResultsFromADateWithoutAnEndDateAreListed()
        TestDb.StartPage()
        TestDb.Empty("testresult", "billdetl", "billmast", "prodescription", "progroup", "testgroup")
        TestDb.Exec("INSERT INTO billmast (bmc_slno, bm_no, pt_no, mh_code, bmd_date) VALUES ('B1', '000042', 'P0001', '01', now())")
        TestDb.Exec("INSERT INTO billdetl (bmc_slno, bmc_cnt, pd_code, bmd_date) VALUES ('B1', '1', 'HB', now())")
        TestDb.Exec("INSERT INTO progroup (pg_code, pgc_desc) VALUES ('HEM', 'HAEMATOLOGY')")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc, pg_code, pdc_reptype) VALUES ('HB', 'HAEMOGLOBIN', 'HEM', 'N')")
        TestDb.Exec("INSERT INTO testresult (bmc_slno, bmc_cnt, pd_code, tsc_pdcodesub, pt_no, tsc_checked, tsn_result) VALUES ('B1', '1', 'HB', 'HB', 'P0001', 'Y', 13.5)")
        Dim bll As New LabResultBLL()

        ' An empty bill serial and "LR" both return the same result, with only a start date given.
        For Each serial In {"", "LR"}
            Dim found = bll.GetLabResults("P0001", Date.Today.AddDays(-7), BillSerial:=serial)
            Assert.Equal({"HB"}, found.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("TSC_PDCODESUB"))).ToArray())
        Next
    End Sub

    <Fact>
    Public Sub SamplesForDeliveryAreNumberedInTheirDateOrder()
        TestDb.StartPage()
        System.Web.HttpContext.Current.Session("LbCode") = "LAB1"
        TestDb.Empty("billmast", "testresult", "prodescription", "outlet", "salutation", "multihospital")
        ' The parameters bind in order: B1 is three days old, B2 two and B3 one. The bills are
        ' inserted out of that order.
        TestDb.Exec("INSERT INTO billmast (bmc_slno, bm_no, sa_code, ptc_name, bmd_date) VALUES ('B2', 'L0002', 'MR', 'BINU JOSE', $2), ('B3', 'L0003', 'MR', 'JOHN MATHEW', $3), ('B1', 'L0001', 'MR', 'ANIL KUMAR', $1)",
                    Date.Now.AddDays(-3), Date.Now.AddDays(-2), Date.Now.AddDays(-1))
        ' All the results belong to outlet LAB2 while the session's lab code is LAB1, and they are
        ' still listed.
        TestDb.Exec("INSERT INTO testresult (bmc_slno, bmc_cnt, pd_code, tsc_pdcodesub, pt_no, smc_slno, laboutlet, tsc_mhcode) VALUES " &
                    "('B2', '1', 'HB', 'HB', 'P2', 'S2', 'LAB2', '01'), ('B3', '1', 'HB', 'HB', 'P3', 'S3', 'LAB2', '01'), ('B1', '1', 'HB', 'HB', 'P1', 'S1', 'LAB2', '01')")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc) VALUES ('HB', 'HAEMOGLOBIN')")
        TestDb.Exec("INSERT INTO outlet (ou_code, ouc_desc) VALUES ('LAB2', 'BRANCH LAB')")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MR', 'Mr')")

        Dim found = New LabResultBLL().GetLabDeliveryDetails(Date.Today.AddDays(-7), Date.Today, "", "01")

        ' The first column is a row number given newest first: L0003 (one day old) gets 1 and
        ' L0001 gets 3.
        Assert.Equal({"1 L0003", "2 L0002", "3 L0001"}, found.Rows.Cast(Of DataRow).Select(Function(r) CLng(r(0)) & " " & CStr(r("BM_NO"))).ToArray())
    End Sub

    <Fact>
    Public Sub CollectedSamplesAreListedForTheWorkListAndNumberedOnce()
        TestDb.StartPage()
        TestDb.Empty("testresult", "workgroupdetl", "workgroupmast", "billmast", "prodescription", "worklistgeneration")
        TestDb.Exec("INSERT INTO billmast (bmc_slno, bm_no, bmd_date, ptc_name, mh_code, bmc_ipop) VALUES ('B1', 'L0001', $1, 'ANIL KUMAR', '01', 'O')", Date.Now)
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc) VALUES ('HB', 'HAEMOGLOBIN'), ('PCV', 'PACKED CELL VOLUME')")
        ' PCV already has work number H5, so only HB, which has none, waits to be put on a work
        ' list.
        TestDb.Exec("INSERT INTO testresult (bmc_slno, bmc_cnt, pd_code, tsc_pdcodesub, pg_code, pt_no, smc_slno, laboutlet, tsc_mhcode, tsc_worklistno) VALUES " &
                    "('B1', '1', 'CBC', 'HB', 'HEM', 'P1', 'S1', 'LAB1', '01', NULL), ('B1', '1', 'CBC', 'PCV', 'HEM', 'P1', 'S1', 'LAB1', '01', 'H5')")
        TestDb.Exec("INSERT INTO workgroupdetl (pd_code, wg_code) VALUES ('HB', 'WG1'), ('PCV', 'WG1')")
        ' The work group's last number is 7 and its prefix is H, so the next work number must be
        ' H8.
        TestDb.Exec("INSERT INTO workgroupmast (wg_code, wgc_desc, wgc_startchar, ou_code, mh_code, wgc_status, wgn_lastno) VALUES ('WG1', 'HAEMATOLOGY', 'H', 'LAB1', '01', 'Y', 7)")
        Dim bll As New LabResultBLL()

        Dim sample = bll.GetInfoForWorkListPreparation("01", "LAB1", Date.Today, Date.Today).Rows.Cast(Of DataRow).Single()
        Assert.Equal({"B1", "1", "CBC", "HB", "WG1", "HAEMOGLOBIN"}, {"bmc_slno", "bmc_cnt", "pd_code", "tsc_pdcodesub", "wg_code", "pdc_desc"}.Select(Function(c) CStr(sample(c))).ToArray())
        Dim group = bll.GetNextWorkNumWithPrefixStr("01", "LAB1").Rows.Cast(Of DataRow).Single()
        Assert.Equal({"WG1", "H", "8"}, {"WG_CODE", "PrefixStr", "NextWorkNum"}.Select(Function(c) CStr(group(c))).ToArray())
        ' No work list exists yet, so the serial is prefix, year and 000001.
        Dim serial = bll.GetLastWorkListSerial("01", "2026", "WL")
        Assert.Equal("WL2026000001", serial)

        ' After HB gets H8, it leaves the preparation list, the group's counter moves on to 9 and
        ' the next list serial becomes 000002.
        Assert.True(bll.UpdateWorkNumbers(New LabResultWorkListDto With {.SerialNo = serial, .MHcode = "01", .UserCode = "ADMN", .WorkNumList = New List(Of LabResultWorkListInfo) From {
            New LabResultWorkListInfo With {.WorkNum = "H8", .WorkGroupCode = "WG1", .SubProcedure = "HB", .BillSerail = "B1", .BillDetailSerial = "1", .ProcedureGroup = "CBC"}}}, 8, 8, "LAB1", "01"))

        Assert.Equal(0, bll.GetInfoForWorkListPreparation("01", "LAB1", Date.Today, Date.Today).Rows.Count)
        Assert.Equal("9", CStr(bll.GetNextWorkNumWithPrefixStr("01", "LAB1", "WG1").Rows(0)("NextWorkNum")))
        Assert.Equal("WL2026000002", bll.GetLastWorkListSerial("01", "2026", "WL"))
    End Sub

    <Fact>
    Public Sub ResultOfATestWithoutALabOutletIsSentForRerun()
        TestDb.StartPage()
        TestDb.Empty("testresult", "testresult_log")
        ' The laboutlet column is null, and the cancel must still reach the row.
        TestDb.Exec("INSERT INTO testresult (bmc_slno, bmc_cnt, pd_code, tsc_pdcodesub, smc_slno, laboutlet, tsc_result, tsc_entered, tsc_checked) VALUES ('B1', '1', 'CBC', 'HB', 'S1', NULL, '12.5', 'Y', 'Y')")

        ' Checked 'W' sends the result back for rerun. The test codes go in as quoted SQL lists,
        ' with the items repeated as list entries.
        Assert.True(New LabResultBLL().CancelResultChecking(New LabResultVerifyDTO With {.UserCode = "ADMN", .Checked = "W"c, .BmcSlno = "B1", .SmcSlno = "S1", .pdcodes = "'CBC'", .PdCodeSubs = "'HB'", .LtCode = "LT1", .PtNo = "P1",
            .CancelReason = "HAEMOLYSED", .itemlist = New List(Of LabResultVerifyDTOList) From {New LabResultVerifyDTOList With {.PdCode = "CBC", .PdCodeSub = "HB", .bmc_cnt = "1"}}}))

        ' After the rerun request the checked flag reads 'N', no longer 'Y'.
        Assert.Equal("N", TestDb.Rows("SELECT tsc_checked FROM testresult").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub CytologyResultIsEnteredReadBackAndKeptOnceChecked()
        TestDb.StartPage()
        TestDb.Empty("cytology", "testresult", "prodescription", "labtechnician", "billmast")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc, pdc_reptype) VALUES ('PAP', 'PAP SMEAR', 'C')")
        TestDb.Exec("INSERT INTO labtechnician (lt_code, ltc_desc) VALUES ('LT1', 'RAHUL (LAB TECH)')")
        TestDb.Exec("INSERT INTO billmast (bmc_slno, bm_no, ptc_name) VALUES ('B1', 'L0001', 'SITA DEVI')")
        TestDb.Exec("INSERT INTO testresult (bmc_slno, bmc_cnt, pd_code, tsc_pdcodesub, laboutlet) VALUES ('B1', '1', 'PAP', 'PAP', 'LAB1')")
        Dim result As New CytologyDto With {.BillNo = "B1", .BmcCnt = "1", .PdCode = "PAP", .OuCode = "LAB1", .EntryDone = "LT1", .ClinicalDiagnosis = "ROUTINE SCREENING",
                                            .SpecimenReceived = "CERVICAL SMEAR", .Satisfactory = "Y"c, .DiagnosisNegative = "Y"c, .InterpretationORrecommendation = "REPEAT IN 3 YEARS"}

        ' Mode "I" inserts a new cytology result.
        Dim saved = New LabResultBLL().SaveCytologyResult(result, "I")

        Assert.Equal("T", saved.ReturnStatus)
        ' Here the hospital comes first, then the year and six digits, unlike the free-form
        ' serial, which starts with the year. In 2026 this gives "012026000001".
        Assert.Equal("01" & Date.Now.Year & "000001", saved.CytologySerial)
        Dim found = New LabResultBLL().GetExistingCytologyResult("B1", "1", "PAP").Rows.Cast(Of DataRow).Single()
        Assert.Equal({saved.CytologySerial, "ROUTINE SCREENING", "CERVICAL SMEAR", "Y", "Y", "RAHUL (LAB TECH)"},
                     {"CYC_SLNO", "CYC_CLINICAL", "CYC_SPECIMEN", "CYC_SPC_ADEQUACY_SAT", "CYC_CAT_DIAGNOSIS", "LTC_DESC"}.Select(Function(c) CStr(found(c))).ToArray())
        ' The temporary-print read shows the test as entered by technician LT1, with the report
        ' type 'C' taken from the test master.
        Dim print = New LabResultBLL().GetSelectedResultForTempPrint("B1").Rows.Cast(Of DataRow).Single()
        Assert.Equal({"L0001", "SITA DEVI", "PAP", "Y", "LT1", "C"}, {"BM_NO", "PTC_NAME", "TSC_PDCODESUB", "TSC_ENTERED", "LT_CODE", "PDC_REPTYPE"}.Select(Function(c) CStr(print(c))).ToArray())

        TestDb.Exec("UPDATE testresult SET tsc_checked = 'Y'")
        result.InterpretationORrecommendation = "CHANGED"
        ' Once the result is checked, an update is refused. The status is "C", the remark is the
        ' test name in title case, and the stored recommendation stays as it was.
        Dim refused = New LabResultBLL().SaveCytologyResult(result, "U")

        Assert.Equal({"C", "Pap Smear"}, {refused.ReturnStatus, refused.ReturnRemark})
        Assert.Equal("REPEAT IN 3 YEARS", TestDb.Rows("SELECT cyc_recommend FROM cytology").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub ResultsOfAVisitSummaryAreListedInEveryDisplayMode()
        TestDb.StartPage()
        TestDb.Empty("testresult", "billdetl", "billmast", "prodescription", "progroup", "testgroup", "drlabresult", "opvstsuminvgstlab", "pharmacysettings")
        TestDb.Exec("INSERT INTO billmast (bmc_slno, bm_no, pt_no, do_code, mh_code, bmd_date) VALUES ('B1', '000042', 'P0001', 'D001', '01', now())")
        TestDb.Exec("INSERT INTO billdetl (bmc_slno, bmc_cnt, pd_code, bmd_date) VALUES ('B1', '1', 'HB', now())")
        TestDb.Exec("INSERT INTO progroup (pg_code, pgc_desc) VALUES ('HEM', 'HAEMATOLOGY')")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc, pg_code, pdc_reptype) VALUES ('HB', 'HAEMOGLOBIN', 'HEM', 'N')")
        TestDb.Exec("INSERT INTO testresult (bmc_slno, bmc_cnt, pd_code, tsc_pdcodesub, pt_no, tsc_checked, tsn_result) VALUES ('B1', '1', 'HB', 'HB', 'P0001', 'Y', 13.5)")
        TestDb.Exec("INSERT INTO opvstsuminvgstlab (osn_slno, bmc_slno) VALUES (7, 'B1')")
        ' The doctor's display order lists GLU too. No GLU result exists, so each mode still
        ' returns only HB.
        TestDb.Exec("INSERT INTO drlabresult (do_code, mh_code, pd_code, dln_order) VALUES ('D001', '01', 'HB', 1), ('D001', '01', 'GLU', 2)")
        Dim bll As New LabResultBLL()

        ' All three display modes return the same single HB row for visit summary 7, which links
        ' to bill B1.
        For Each display In {"N", "Y", "S"}
            Dim found = bll.GetLabResults("P0001", DoCode:="D001", LabResultDisplay:=display, OSNSlno:=7)
            Assert.NotNull(found)
            Assert.Equal({"HB 13.5"}, found.Rows.Cast(Of DataRow).Select(Function(r) r("TSC_PDCODESUB") & " " & CDec(r("TSN_RESULT"))).ToArray())
        Next
    End Sub

    <Fact>
    Public Sub ApprovedDoctorsOfATypeAreListedWhenTheHospitalIsNotCentral()
        TestDb.StartPage()
        TestDb.Empty("hospital", "doctor", "speciality", "department", "salutation")
        TestDb.Exec("INSERT INTO hospital (ho_code) VALUES ('01')")
        TestDb.Exec("INSERT INTO department (dp_code, dpc_dptype) VALUES ('PAT', 'L')")
        TestDb.Exec("INSERT INTO speciality (sp_code, dp_code, spc_type) VALUES ('SP1', 'PAT', 'P')")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('DR', 'Dr.')")
        ' D2 has no salutation, yet both names come back prefixed "Dr." and in title case.
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name, sp_code, sa_code, doc_status) VALUES ('D1', 'ANIL MENON', 'SP1', 'DR', 'Y'), ('D2', 'BABU RAJ', 'SP1', NULL, 'Y')")

        ' Type "L" matches through speciality SP1 and its department PAT, whose type is L.
        Dim found = New LabResultBLL().GetApprovedDoctorByType("L", "01")

        Assert.NotNull(found)
        Assert.Equal({"D1 Dr. Anil Menon", "D2 Dr. Babu Raj"}, found.Rows.Cast(Of DataRow).Select(Function(r) r("DO_CODE") & " " & r("DOC_NAME")).ToArray())
    End Sub

    <Fact>
    Public Sub ProvisionalResultOfAnOutsideTestIsSaved()
        TestDb.StartPage()
        TestDb.Empty("testresult", "billmast", "prodescription", "applog", "testresultinterpretation")
        TestDb.Exec("INSERT INTO billmast (bmc_slno, bm_no, pt_no, mh_code, bmd_date) VALUES ('B1', '000042', 'P0001', '01', now())")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc, pdc_reptype) VALUES ('VITD', 'VITAMIN D', 'N')")
        ' The test is done outside ('O' flag). Saving a provisional result replaces that flag with
        ' 'P' and stores the numeric result.
        TestDb.Exec("INSERT INTO testresult (bmc_slno, bmc_cnt, pd_code, tsc_pdcodesub, tsc_checked, tsc_testoutside) VALUES ('B1', '1', 'VITD', 'VITD', 'O', 'Y')")
        Dim result As New NormalValueResultEntryDTO With {.BMC_SLNO = "B1", .BMC_CNT = "1", .PD_CODE = "VITD", .TSC_PDCODESUB = "VITD", .TSN_RESULT = 24, .TSC_UNITS = "ng/mL",
            .TSN_FROM_NORM = "30", .TSN_TO_NORM = "100", .TSC_ENTERED = "Y"c, .tsc_checked = "P", .tsc_provresult_uscode = "ADMN", .UserCode = "ADMN", .MultiHospitalCode = "01"}

        Assert.Equal("T", New LabResultBLL().SaveResultEntry(New List(Of NormalValueResultEntryDTO) From {result}))
        Assert.Equal({"P", "24"}, TestDb.Rows("SELECT tsc_checked, tsn_result::int::text FROM testresult").Rows(0).ItemArray.Select(Function(v) CStr(v)).ToArray())
    End Sub

    <Fact>
    Public Sub TextResultWithAnApostropheIsSaved()
        TestDb.StartPage()
        TestDb.Empty("testresult", "billmast", "prodescription", "applog", "testresultinterpretation")
        TestDb.Exec("INSERT INTO billmast (bmc_slno, bm_no, pt_no, mh_code, bmd_date) VALUES ('B1', '000042', 'P0001', '01', now())")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc, pdc_reptype) VALUES ('CS', 'CULTURE SCREEN', 'N')")
        TestDb.Exec("INSERT INTO testresult (bmc_slno, bmc_cnt, pd_code, tsc_pdcodesub) VALUES ('B1', '1', 'CS', 'CS')")
        ' The norm type is 'C', so the value goes into the text result column. The apostrophe must
        ' survive the save.
        Dim result As New NormalValueResultEntryDTO With {.BMC_SLNO = "B1", .BMC_CNT = "1", .PD_CODE = "CS", .TSC_PDCODESUB = "CS", .TSC_NORMTYPE = "C",
            .TSC_RESULT = "Gram +ve cocci, Staph. aureus' pattern", .TSC_NORMAL = "No growth", .TSC_ENTERED = "Y"c, .UserCode = "ADMN", .MultiHospitalCode = "01"}

        Assert.Equal("T", New LabResultBLL().SaveResultEntry(New List(Of NormalValueResultEntryDTO) From {result}))
        Assert.Equal("Gram +ve cocci, Staph. aureus' pattern", TestDb.Rows("SELECT tsc_result FROM testresult").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub WorkGroupsOfOneOutletAreListed()
        TestDb.StartPage()
        TestDb.Empty("workgroupmast")
        TestDb.Exec("INSERT INTO workgroupmast (wg_code, wgc_desc, ou_code, mh_code, wgc_status) VALUES ('WG1', 'HAEMATOLOGY', 'LAB1', '01', 'Y'), ('WG2', 'BIOCHEMISTRY', 'LAB10', '01', 'Y')")

        ' LAB1 must not match LAB10, so the outlet compare is exact, not a prefix or substring
        ' match.
        Assert.Equal({"WG1"}, New LabResultBLL().GetWorkGroups("01", "LAB1").Rows.Cast(Of DataRow).Select(Function(r) CStr(r("WG_CODE"))).ToArray())
    End Sub

    <Fact>
    Public Sub UncheckedResultIsListedWithCheckedFlagN()
        TestDb.StartPage()
        TestDb.Empty("testresult", "billmast", "prodescription", "multihospital", "ipadmiss")
        TestDb.Exec("INSERT INTO multihospital (mh_code, mhc_alias) VALUES ('01', 'CH')")
        TestDb.Exec("INSERT INTO billmast (bmc_slno, bm_no, pt_no, ptc_name, mh_code, bmd_date) VALUES ('B1', '000042', 'P0001', 'JOHN MATHEW', '01', now())")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc) VALUES ('HB', 'HAEMOGLOBIN')")
        TestDb.Exec("INSERT INTO testresult (bmc_slno, bmc_cnt, pd_code, tsc_pdcodesub, pt_no, tsc_worklistno, tsc_entered, tsc_checked) VALUES ('B1', '1', 'HB', 'HB', 'P0001', 'WL1', 'Y', NULL)")

        ' The result is entered but has never been checked. It is reported with 'N' and the
        ' pending-verification status, not with a null.
        Dim found = New LabResultBLL().GetLabResultStatusList("01", "", Date.Today, Date.Today, ListBase:="B").Rows.Cast(Of DataRow).Single()

        Assert.Equal({"N", "Verification_Pending"}, {CStr(found("TSC_CHECKED")), CStr(found("StatusResult"))})
    End Sub

    <Fact>
    Public Sub CultureResultIsListedOnceWhenTheBillHasTheTestTwice()
        TestDb.StartPage()
        TestDb.Empty("testresult", "micromast", "microinvgst", "specimen", "prodescription", "microdetl", "billdetl")
        ' The bill carries the culture twice, but only count 1 has a microbiology master. The read
        ' for count 1 must give a single row.
        TestDb.Exec("INSERT INTO billdetl (bmc_slno, bmc_cnt, pd_code) VALUES ('B1', '1', 'UC'), ('B1', '2', 'UC')")
        TestDb.Exec("INSERT INTO testresult (bmc_slno, bmc_cnt, pd_code, tsc_pdcodesub) VALUES ('B1', '1', 'UC', 'UC'), ('B1', '2', 'UC', 'UC')")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc, pdc_reptype) VALUES ('UC', 'URINE CULTURE', 'M')")
        TestDb.Exec("INSERT INTO microinvgst (mi_code, mic_desc) VALUES ('MI1', 'CULTURE AND SENSITIVITY')")
        TestDb.Exec("INSERT INTO specimen (sm_code, smc_desc) VALUES ('SM1', 'URINE')")
        TestDb.Exec("INSERT INTO micromast (mrc_slno, bmc_slno, bmc_cnt, pd_code, mi_code, sm_code) VALUES ('M1', 'B1', '1', 'UC', 'MI1', 'SM1')")

        Dim found = New LabResultBLL().GetMicrobiology("B1", "1")

        Assert.Equal({"M1 URINE"}, found.Rows.Cast(Of DataRow).Select(Function(r) r("MRC_SLNO") & " " & r("SMC_DESC")).ToArray())
    End Sub

    <Fact>
    Public Sub GroupInterpretationIsReadBackWithEachSubTest()
        TestDb.StartPage()
        TestDb.Empty("multihospital", "testresult", "billmast", "salutation", "doctor", "prodescription", "prodescription_multi", "progroup", "samplecollection",
                     "testresultinterpretation", "procinterpretation")
        TestDb.Exec("INSERT INTO multihospital (mh_code, mhc_desc) VALUES ('01', 'CITY HOSPITAL')")
        TestDb.Exec("INSERT INTO billmast (bmc_slno, bm_no, pt_no, ptc_name, sa_code, do_code, mh_code, bmd_date) VALUES ('B1', '000042', 'P0001', 'JOHN MATHEW', 'MR', 'D001', '01', now())")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MR', 'Mr.')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR')")
        TestDb.Exec("INSERT INTO progroup (pg_code, pgc_desc) VALUES ('HEM', 'HAEMATOLOGY')")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc, pg_code, pdc_reptype) VALUES ('HB', 'HAEMOGLOBIN', 'HEM', 'N'), ('WBC', 'WBC COUNT', 'HEM', 'N')")
        TestDb.Exec("INSERT INTO testresult (bmc_slno, bmc_cnt, pd_code, tsc_pdcodesub, tsc_mhcode, pg_code, tgn_no) VALUES ('B1', '1', 'CBC', 'HB', '01', 'HEM', 1), ('B1', '1', 'CBC', 'WBC', '01', 'HEM', 2)")
        ' The CBC row flagged tsc_group 'Y' is the group's interpretation. HB's own "LOW HB" is a
        ' separate sub-test note.
        TestDb.Exec("INSERT INTO testresultinterpretation (bmc_slno, bmc_cnt, pd_code, tsc_pdcodesub, tsc_group, tsc_interepretation) VALUES " &
                    "('B1', '1', 'CBC', 'CBC', 'Y', 'MILD ANAEMIA'), ('B1', '1', 'CBC', 'HB', 'N', 'LOW HB')")

        Dim found = New LabResultBLL().GetNormalValueResult("B1").Rows.Cast(Of DataRow).ToArray()

        ' Every sub test of CBC carries the group text, including WBC, which has no interpretation
        ' of its own.
        Assert.Equal({"HB MILD ANAEMIA", "WBC MILD ANAEMIA"}, found.Select(Function(r) r("TSC_PDCODESUB") & " " & r("GroupInterpretation")).OrderBy(Function(x) x).ToArray())
    End Sub

    <Fact>
    Public Sub MachineResultsChosenForAGroupTestReplaceTheUncheckedResults()
        TestDb.StartPage()
        TestDb.Empty("testresult", "testresult_log")
        TestDb.Exec("INSERT INTO testresult (bmc_slno, bmc_cnt, pd_code, tsc_pdcodesub, pt_no, tsn_result, tsc_result, tsc_checked) VALUES " &
                    "('B1', '1', 'CBC', 'HB', 'P1', 11.2, NULL, 'N'), ('B1', '1', 'CBC', 'BG', 'P1', NULL, 'A', 'N'), ('B1', '1', 'CBC', 'WBC', 'P1', 7000, NULL, 'Y')")
        ' Each chosen reading names the bill, the group test, the sub test, the value and a norm
        ' type: 'N' stores a number, 'C' stores text.
        Dim chosen As New List(Of Dictionary(Of String, String)) From {
            New Dictionary(Of String, String) From {{"BmcSlno", "B1"}, {"PdCode", "CBC"}, {"TestPdCode", "HB"}, {"Result", "12.5"}, {"NormType", "N"}},
            New Dictionary(Of String, String) From {{"BmcSlno", "B1"}, {"PdCode", "CBC"}, {"TestPdCode", "BG"}, {"Result", "B"}, {"NormType", "C"}},
            New Dictionary(Of String, String) From {{"BmcSlno", "B1"}, {"PdCode", "CBC"}, {"TestPdCode", "WBC"}, {"Result", "9000"}, {"NormType", "N"}}}

        Assert.Equal("T", New LabResultBLL().UpdateMechineGroupResultChanges(chosen))

        Dim rows = TestDb.Rows("SELECT tsc_pdcodesub, tsn_result, tsc_result FROM testresult ORDER BY tsc_pdcodesub").Rows.Cast(Of DataRow).ToArray()
        ' HB changes from 11.2 to 12.5. BG's text changes from A to B with no number. WBC was
        ' already checked, so it keeps 7000.
        Assert.Equal({"BG::B", "HB:12.5:", "WBC:7000:"}, rows.Select(Function(r) r(0) & ":" & r(1) & ":" & r(2)).ToArray())
        ' Only the rows that were replaced are logged, with their old values. The checked WBC
        ' leaves no log entry.
        Assert.Equal({"BG:A", "HB:11.2"}, TestDb.Rows("SELECT tsc_pdcodesub || ':' || coalesce(tsc_result, tsn_result::text) FROM testresult_log ORDER BY 1").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray())
    End Sub

    <Fact>
    Public Sub UrineMicroscopyOfAGroupTestIsSavedAgainstItsSubTest()
        TestDb.StartPage()
        TestDb.Empty("urinemicro", "testresult", "prodescription")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc) VALUES ('UMIC', 'URINE MICROSCOPY')")
        TestDb.Exec("INSERT INTO testresult (bmc_slno, bmc_cnt, pd_code, tsc_pdcodesub) VALUES ('B1', '1', 'URINE', 'UMIC')")
        ' The bill book number is the bill serial and the bill number is its count. The group
        ' URINE and sub test UMIC pick the testresult row.
        Dim result As New UrineMicroscopyResultEntryDto With {.UMR_PusCells = "2-4", .UMR_EnteredBy = "LT1", .UMR_SerialNo = "U1", .UMR_OutLet = "LAB1", .UMR_EntryDate = Date.Now,
            .UMR_BillBookNo = "B1", .UMR_BillNo = "1", .UMR_User = "ADMN", .UMR_GroupOfTest = "URINE", .UMR_Test = "UMIC"}

        ' Mode "I" inserts. The sub-test row of the group test is then marked entered.
        Assert.Equal("T", New LabResultBLL().SaveUrineMicroscopyResult(result, "I").ReturnStatus)

        Assert.Equal("Y", TestDb.Rows("SELECT tsc_entered FROM testresult").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub EnteredResultWithoutACheckedFlagIsListedOnlyAsPendingVerification()
        TestDb.StartPage()
        TestDb.Empty("testresult", "billmast", "prodescription", "multihospital", "worklistgeneration", "workgroupmast")
        TestDb.Exec("INSERT INTO multihospital (mh_code) VALUES ('01')")
        TestDb.Exec("INSERT INTO billmast (bmc_slno, bm_no, mh_code) VALUES ('B1', 'L0001', '01')")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc) VALUES ('HB', 'HAEMOGLOBIN')")
        TestDb.Exec("INSERT INTO workgroupmast (wg_code, wgc_desc) VALUES ('WG1', 'HAEMATOLOGY')")
        TestDb.Exec("INSERT INTO worklistgeneration (wlc_slno, wlc_mhcode, wld_date) VALUES ('WL1', '01', $1)", Date.Now)
        TestDb.Exec("INSERT INTO testresult (bmc_slno, bmc_cnt, pd_code, tsc_pdcodesub, wg_code, tsc_worklistno, tsc_wlcslno, laboutlet, tsc_mhcode, tsc_entered, tsc_checked) VALUES " &
                    "('B1', '1', 'CBC', 'HB', 'WG1', 'H1', 'WL1', 'LAB1', '01', 'Y', NULL)")
        Dim bll As New LabResultBLL()

        ' An entered result with a null checked flag is not counted as verified.
        Assert.Equal(0, bll.GetRightDivDetailTable("01", "LAB1", Date.Today, "resultverified").Rows.Count)
        ' The same result is listed as unverified, with the status text "Verification Pending".
        Assert.Equal("Verification Pending", bll.GetRightDivDetailTable("01", "LAB1", Date.Today, "resultunverified").Rows.Cast(Of DataRow).Single()("Status"))
    End Sub

    <Fact>
    Public Sub SampleCollectedOverADayAgoCountsItsWholeElapsedTime()
        TestDb.StartPage()
        TestDb.Empty("samplecollection", "prodescription")
        ' A duration of 2 with type 'H' means hours, and it is reported in minutes: 2 × 60 = 120.
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc, pdn_durtype, pdn_duration) VALUES ('HB', 'HAEMOGLOBIN', 'H', 2)")
        ' The sample was taken 25 hours ago, so its elapsed time must go past one day: at least 25
        ' × 60 = 1500 minutes.
        TestDb.Exec("INSERT INTO samplecollection (smc_slno, bmc_slno, bmc_cnt, smc_tscpdcode, smc_mhcode, smc_date) VALUES ('S1', 'B1', '1', 'HB', '01', $1)", Date.Now.AddHours(-25))

        Dim sample = New LabResultBLL().GetSmcSlnoFromSampleCollection("B1", "HB", "1", "01").Rows.Cast(Of DataRow).Single()

        Assert.Equal(120D, CDec(sample("Pdn_Duration")))
        Assert.True(CDec(sample("Actelapsetime")) >= 25 * 60, CStr(sample("Actelapsetime")))
        ' Leaving out the hospital argument still finds the same sample.
        Assert.Equal("S1", New LabResultBLL().GetSmcSlnoFromSampleCollection("B1", "HB", "1").Rows.Cast(Of DataRow).Single()("SMC_SLNO"))
    End Sub

    <Fact>
    Public Sub MicroscopyAndCultureReportsAreReadOnceWhateverTheSalutations()
        TestDb.StartPage()
        TestDb.Empty("billmast", "micromast", "testresult", "specimen", "microinvgst", "organism", "labtechnician", "prodescription", "salutation")
        Try
            ' Two salutations exist, and a join that ignored the patient's salutation code would
            ' return each report twice. The Finally block removes both.
            TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MR', 'Mr.'), ('MS', 'Ms.')")
            TestDb.Exec("INSERT INTO billmast (bmc_slno, bm_no) VALUES ('B1', 'L0001')")
            TestDb.Exec("INSERT INTO specimen (sm_code, smc_desc) VALUES ('UR', 'URINE')")
            TestDb.Exec("INSERT INTO microinvgst (mi_code, mic_desc) VALUES ('MI1', 'CULTURE')")
            TestDb.Exec("INSERT INTO organism (or_code, orc_desc) VALUES ('O1', 'E. COLI')")
            TestDb.Exec("INSERT INTO labtechnician (lt_code, ltc_desc) VALUES ('LT1', 'RAHUL (LAB TECH)')")
            TestDb.Exec("INSERT INTO micromast (mrc_slno, bmc_slno, bmc_cnt, pd_code, sm_code, mi_code, or_code1, mrc_done) VALUES " &
                        "('M1', 'B1', '1', 'MIC', 'UR', NULL, NULL, 'LT1'), ('M2', 'B1', '2', 'CUL', 'UR', 'MI1', 'O1', 'LT1')")
            TestDb.Exec("INSERT INTO testresult (bmc_slno, bmc_cnt, pd_code, tsc_pdcodesub) VALUES ('B1', '1', 'MIC', 'MIC'), ('B1', '2', 'CUL', 'CUL')")
            Dim bll As New LabResultBLL()

            ' M1 is microscopy with no investigation or organism. M2 is the culture. Each read
            ' returns only its own report, once.
            Assert.Equal({"M1"}, bll.GetMicroscopyMaster("B1", "1", "MIC").Rows.Cast(Of DataRow).Select(Function(r) CStr(r("MRC_SLNO"))).ToArray())
            Assert.Equal({"M2"}, bll.GetCultureAndSencitivityGenInfoLoad("B1", "2", "CUL").Rows.Cast(Of DataRow).Select(Function(r) CStr(r("MRC_SLNO"))).ToArray())
        Finally
            TestDb.Exec("DELETE FROM salutation WHERE sa_code IN ('MR', 'MS')")
        End Try
    End Sub

    <Fact>
    Public Sub OrganismGroupWiseAntibioticEntryOfTheHospitalHoldsForALabWithACounter()
        TestDb.StartPage()
        TestDb.Empty("multihospital", "hospital", "billcounter")
        Try
            TestDb.Exec("INSERT INTO multihospital (mh_code) VALUES ('01')")
            TestDb.Exec("INSERT INTO hospital (ho_code, hoc_organgrpwiseantibioentry) VALUES ('01', 'Y')")
            ' A billcounter row for outlet LAB1 is what sets BillCounterPresent.
            TestDb.Exec("INSERT INTO billcounter (bc_code, ou_code) VALUES ('LB', 'LAB1')")

            Dim settings = New LabResultBLL().GetLabParameter("01", "LAB1")

            Assert.True(settings.BillCounterPresent)
            Assert.Equal("Y"c, settings.OrgGrpWiseAntiEntry)
        Finally
            ' Only the hospital row is removed afterwards. The multihospital and billcounter rows
            ' stay until the next test empties them.
            TestDb.Exec("DELETE FROM hospital WHERE ho_code = '01'")
        End Try
    End Sub

    <Fact>
    Public Sub ResultOfATestWithoutALabOutletIsVerified()
        TestDb.StartPage()
        TestDb.Empty("users", "testresult")
        TestDb.Exec("INSERT INTO users (us_code, do_code) VALUES ('ADMN', 'D1')")
        ' Like the rerun test above, this row has no lab outlet, and verifying must still reach
        ' it.
        TestDb.Exec("INSERT INTO testresult (bmc_slno, bmc_cnt, pd_code, tsc_pdcodesub, laboutlet, tsc_entered) VALUES ('B1', '1', 'CBC', 'HB', NULL, 'Y')")

        ' Checked 'Y' verifies the single result named by bill, count, group and sub test.
        Assert.True(New LabResultBLL().UpdateResultChecking(New LabResultVerifyDTO With {.UserCode = "ADMN", .Checked = "Y"c, .BmcSlno = "B1", .BmcCnt = "1", .PdCode = "CBC", .PdCodeSub = "HB", .LtCode = "LT1"}))

        Assert.Equal("Y", TestDb.Rows("SELECT tsc_checked FROM testresult").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub PatientHeaderOfAPrintIsFoundWithoutATestList()
        TestDb.StartPage()
        ' The bill's CBC has one sub test, HB, and no test list is passed. Both print headers find
        ' the patient from the bill and count alone.
        TestDb.Empty("testresult", "billmast", "billdetl", "salutation", "samplecollection", "patient")
        Try
            TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MR', 'Mr.')")
            TestDb.Exec("INSERT INTO billmast (bmc_slno, bm_no, pt_no, ptc_name, sa_code) VALUES ('B1', 'L0001', 'P1', 'JOHN MATHEW', 'MR')")
            TestDb.Exec("INSERT INTO billdetl (bmc_slno, bmc_cnt, pd_code) VALUES ('B1', '1', 'CBC')")
            TestDb.Exec("INSERT INTO testresult (bmc_slno, bmc_cnt, pd_code, tsc_pdcodesub) VALUES ('B1', '1', 'CBC', 'HB')")

            Dim header As DataTable = New LabResultBLL().GetPatientInfoInPrint("B1", "1")
            Dim headerNew As DataTable = New LabResultBLL().GetPatientInfoInPrintNew("B1", "1")

            Assert.Equal({"JOHN MATHEW"}, header.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("PTC_NAME"))).ToArray())
            Assert.Equal({"JOHN MATHEW"}, headerNew.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("PTC_NAME"))).ToArray())
        Finally
            ' The salutation row is deleted afterwards so that later tests do not see it.
            TestDb.Exec("DELETE FROM salutation WHERE sa_code = 'MR'")
        End Try
    End Sub

    <Fact>
    Public Sub ScanResultOfAnUncheckedTestIsSavedWithTheAgeInDaysAndReleasedProvisionally()
        TestDb.StartPage()
        TestDb.Empty("scanresult", "testresult", "prodescription", "testresultinterpretation")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc) VALUES ('USG', 'ULTRASOUND ABDOMEN')")
        TestDb.Exec("INSERT INTO testresult (bmc_slno, bmc_cnt, pd_code, tsc_pdcodesub, tsc_checked) VALUES ('B1', '1', 'USG', 'USG', NULL)")
        ' The patient is 0 years, 2 months and 10 days old. Only the day part is checked in the
        ' saved scan.
        Dim scan As New FormatedFormResultDTO With {.PT_NO = "P1", .SRC_RADDOCODE = "D1", .PTC_PTNAME = "BABY ANU", .SA_CODE = "MS", .PTC_SEX = "F"c, .PTN_YEARAGE = 0, .PTN_MONTHAGE = 2,
            .PTN_DAYAGE = 10, .FORMID = 1, .bmc_slno = "B1", .pd_code = "USG", .tsc_pdcodesub = "USG", .bmc_cnt = "1", .ou_code = "LAB1", .SCANDATA = "NORMAL STUDY",
            .IMPRESSION = "NORMAL", .LT_CODE = "LT1", .TSC_CHECKED = "P", .TSC_RESULTHIDE = "N", .TSC_ProvUserCode = "ADMN", .UserCode = "ADMN", .MultiHospitalCode = "01"}

        ' The test's checked flag is null, and TSC_CHECKED "P" on the DTO releases it
        ' provisionally.
        Assert.Equal("T", New LabResultBLL().SaveFormatedFormResultEntry(scan).ReturnStatus)

        ' The day age is stored as given (10), not converted into a total.
        Assert.Equal(10D, CDec(TestDb.Rows("SELECT ptn_dayage FROM scanresult").Rows(0)(0)))
        Assert.Equal("P", TestDb.Rows("SELECT tsc_checked FROM testresult").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub DeliveredResultsAreFilteredByTheirTestGroup()
        TestDb.StartPage()
        TestDb.Empty("testresult", "billmast", "prodescription", "progroup", "multihospital", "billcounter")
        TestDb.Exec("INSERT INTO billmast (bmc_slno, bm_no, pt_no, ptc_name, bmd_date) VALUES ('B1', 'L0001', 'P1', 'JOHN MATHEW', now())")
        TestDb.Exec("INSERT INTO progroup (pg_code, pgc_desc) VALUES ('BIO', 'BIOCHEMISTRY'), ('HEM', 'HAEMATOLOGY')")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc) VALUES ('UREA', 'BLOOD UREA'), ('HB', 'HAEMOGLOBIN')")
        ' Both results are entered, checked, printed and delivered. Only their groups differ: BIO
        ' and HEM.
        TestDb.Exec("INSERT INTO testresult (bmc_slno, bmc_cnt, pd_code, tsc_pdcodesub, pg_code, laboutlet, tsc_entered, tsc_checked, tsc_printed, tsc_delivered) VALUES " &
                    "('B1', '1', 'RFT', 'UREA', 'BIO', 'LAB1', 'Y', 'Y', 'Y', 'Y'), ('B1', '2', 'CBC', 'HB', 'HEM', 'LAB1', 'Y', 'Y', 'Y', 'Y')")

        ' "bioch" matches BIOCHEMISTRY in any case and as part of the name. The Nothing dates
        ' leave the date range open.
        Dim found As DataTable = New LabResultBLL().GetReadyToDeliverResults("", "LAB1", "01", Nothing, Nothing, MainProcedure:="bioch")

        Assert.Equal({"UREA"}, found.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("TSC_PDCODESUB"))).ToArray())
    End Sub

    <Fact>
    Public Sub SavedSensitivityResultMarkedRemoveIsDeletedWhenTheCultureIsEdited()
        TestDb.StartPage()
        TestDb.Empty("micromast", "microdetl", "testresult", "prodescription")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc) VALUES ('CUL', 'URINE CULTURE')")
        TestDb.Exec("INSERT INTO testresult (bmc_slno, bmc_cnt, pd_code, tsc_pdcodesub) VALUES ('B1', '1', 'CUL', 'CUL')")
        TestDb.Exec("INSERT INTO micromast (mrc_slno, bmc_slno, bmc_cnt, pd_code) VALUES ('M1', 'B1', '1', 'CUL')")
        ' The stored sensitivities are AMP resistant and GEN sensitive.
        TestDb.Exec("INSERT INTO microdetl (mrc_slno, an_code, mrc_sen1, mrc_antitaken) VALUES ('M1', 'AMP', 'R', 'N'), ('M1', 'GEN', 'S', 'N')")
        Dim culture As New CultureSensitivityResult With {.MRCSlno = "M1", .BillNo = "B1", .BmcCnt = "1", .PdCode = "CUL", .EntryDone = "LT1", .ProvisionalResult = "N", .HideResult = "N",
            .ReceiptDate = Date.Today, .CllectedDate = Date.Today, .UserCode = "ADMN", .MultiHospitalCode = "01"}
        ' AMP is already saved and marked Remove, so the edit deletes its row.
        culture.AntibioticResultList.Add(New AntibioticResult With {.AntibioCode = "AMP", .SENSI1 = "R", .Saved = True, .Remove = True})
        ' GEN is saved and not removed, so its reading is updated from S to I.
        culture.AntibioticResultList.Add(New AntibioticResult With {.AntibioCode = "GEN", .SENSI1 = "I", .Saved = True})

        Assert.Equal("T", New LabResultBLL().SaveCultruSesitvityResult(culture).ReturnStatus)

        Assert.Equal({"GEN:I"}, TestDb.Rows("SELECT an_code || ':' || mrc_sen1 FROM microdetl ORDER BY an_code").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray())
    End Sub

    <Fact>
    Public Sub ResultsOwnDoubleVerificationFlagOverridesItsTestsDefault()
        TestDb.StartPage()
        TestDb.Empty("testresult", "billmast", "billdetl", "prodescription", "progroup", "doctor", "labtechnician", "multihospital", "billcounter")
        TestDb.Exec("INSERT INTO billmast (bmc_slno, bm_no, pt_no, ptc_name, do_code, mh_code, bmd_date) VALUES ('B1', 'L0001', 'P1', 'JOHN MATHEW', 'D1', '01', now())")
        TestDb.Exec("INSERT INTO billdetl (bmc_slno, bmc_cnt, pd_code, bmn_netamt) VALUES ('B1', '1', 'GLU', 100)")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D1', 'ANIL KUMAR')")
        TestDb.Exec("INSERT INTO progroup (pg_code, pgc_desc) VALUES ('BIO', 'BIOCHEMISTRY')")
        ' The test master says no double verification, but the result row's own flag says yes.
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc, pdc_doubleverification) VALUES ('GLU', 'GLUCOSE', 'N')")
        TestDb.Exec("INSERT INTO testresult (bmc_slno, bmc_cnt, pd_code, tsc_pdcodesub, pg_code, pt_no, laboutlet, tsc_entered, tsc_doubleverification) VALUES ('B1', '1', 'GLU', 'GLU', 'BIO', 'P1', 'LAB1', 'Y', 'Y')")

        Dim found = New LabResultBLL().GetResultVerificationCheck("", "LAB1", "B1").Rows.Cast(Of DataRow).Single()

        ' The result's flag wins, so the column reads 'Y'.
        Assert.Equal("Y", found("PDC_DOUBLEVERIFICATION"))
    End Sub

    <Fact>
    Public Sub SpecimensAndAntibioticsAreFoundByTextInAnyCase()
        TestDb.StartPage()
        TestDb.Empty("specimen", "antibiotics")
        TestDb.Exec("INSERT INTO specimen (sm_code, smc_desc, smc_status) VALUES ('UR', 'Urine', 'Y'), ('BL', 'Blood', 'Y')")
        TestDb.Exec("INSERT INTO antibiotics (an_code, anc_desc, anc_status) VALUES ('AMP', 'AMPICILLIN', 'Y'), ('GEN', 'GENTAMICIN', 'Y')")
        Dim bll As New LabResultBLL()

        ' "URI" finds Urine, so the text match ignores case. Blood does not match.
        Assert.Equal({"UR"}, bll.GetSpecimens("URI").Rows.Cast(Of DataRow).Select(Function(r) CStr(r("SM_CODE"))).ToArray())
        ' Lower-case "ampi" finds AMPICILLIN, and GENTAMICIN is not returned.
        Assert.Equal({"AMP"}, bll.GetAntibiotics("ampi").Rows.Cast(Of DataRow).Select(Function(r) CStr(r("AN_CODE"))).ToArray())
    End Sub

    <Fact>
    Public Sub ProcedureUnitsAndGttValuesAreFoundByLowerCaseText()
        TestDb.StartPage()
        TestDb.Empty("prodescunit", "immunologynormvalue", "prodescription")
        TestDb.Exec("INSERT INTO prodescunit (pd_code, pdc_unit) VALUES ('GLU', 'mg/dL'), ('GLU', 'mmol/L')")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc, pdc_normtype) VALUES ('GTT', 'GLUCOSE TOLERANCE TEST', 'N')")
        TestDb.Exec("INSERT INTO immunologynormvalue (pd_code, nvl_desc, nvl_type, nrn_val_from, nrn_val_to) VALUES ('GTT', 'Fasting', 'F', 70, 110), ('GTT', '1 Hour', 'H', 110, 180)")
        Dim bll As New LabResultBLL()

        ' "mg" matches mg/dL but not mmol/L, so the unit text has to contain the search text.
        Assert.Equal({"mg/dL"}, bll.GetProcedureUnits("GLU", "mg").Rows.Cast(Of DataRow).Select(Function(r) CStr(r("PDC_UNIT"))).ToArray())
        ' "fast" finds the Fasting row of the GTT's value table. The 1 Hour row does not match.
        Assert.Equal({"Fasting"}, bll.GetGttDataForProcedure("GTT", "fast").Rows.Cast(Of DataRow).Select(Function(r) CStr(r("NVL_DESC"))).ToArray())
    End Sub

    <Fact>
    Public Sub TodaysDashboardsCountTheTestsAwaitingResultEntry()
        TestDb.StartPage()
        TestDb.Empty("patprocdreqmst", "patprocdreqdet", "billmast", "billdetl", "testresult", "prodescription", "workgroupdetl", "multihospital")
        TestDb.Exec("INSERT INTO multihospital (mh_code, laboutlet) VALUES ('01', 'LAB1')")
        TestDb.Exec("INSERT INTO billmast (bmc_slno, bm_no, bmd_date) VALUES ('B1', 'L0001', now())")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc) VALUES ('HB', 'HAEMOGLOBIN')")
        ' The result is not entered and is marked urgent 'H', so it counts in both dashboards.
        TestDb.Exec("INSERT INTO testresult (bmc_slno, bmc_cnt, pd_code, tsc_pdcodesub, laboutlet, tsc_urgent) VALUES ('B1', '1', 'CBC', 'HB', 'LAB1', 'H')")
        Dim bll As New LabResultBLL()

        ' Each dashboard returns one row per group code. "RE" is the result-entry group, and
        ' REQCOUNT is its count.
        Dim resultEntry = Function(counts As DataTable) CInt(counts.Rows.Cast(Of DataRow).Single(Function(r) CStr(r("GRP")) = "RE")("REQCOUNT"))
        Assert.Equal(1, resultEntry(bll.GetTodayPendingDataForDashBoard("01")))
        Assert.Equal(1, resultEntry(bll.GetHighPriorityPendingDataForDashBoard("01")))
    End Sub

    <Fact>
    Public Sub DeliveredResultsAreFoundByTheirMainProcedureGroup()
        TestDb.StartPage()
        TestDb.Empty("testresult", "testresultdelivery", "billmast", "prodescription", "progroup", "patinsurance", "refhosp")
        TestDb.Exec("INSERT INTO billmast (bmc_slno, bm_no, pt_no, ptc_name, bmd_date, mh_code) VALUES ('B1', 'L0001', 'P1', 'ANIL KUMAR', now(), '01')")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc) VALUES ('HB', 'HAEMOGLOBIN')")
        TestDb.Exec("INSERT INTO progroup (pg_code, pgc_desc) VALUES ('HEM', 'HAEMATOLOGY')")
        TestDb.Exec("INSERT INTO testresult (bmc_slno, bmc_cnt, pd_code, tsc_pdcodesub, pg_code, laboutlet, tsc_entered, tsc_checked, tsc_printed, tsc_delivered) VALUES ('B1', '1', 'CBC', 'HB', 'HEM', 'LAB1', 'Y', 'Y', 'Y', 'Y')")
        ' The delivery time is now, which falls inside the today-to-today range.
        TestDb.Exec("INSERT INTO testresultdelivery (bmc_slno, bmc_cnt, pd_code, tsc_pdcodesub, tsd_deliverytime) VALUES ('B1', '1', 'CBC', 'HB', now())")

        ' "haem" matches the group HAEMATOLOGY in any case and as part of the name.
        Dim found = New LabResultBLL().GetDeliverdResults("", "LAB1", "01", Date.Today, Date.Today, MainProcedure:="haem")

        Assert.Equal({"HB"}, found.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("TSC_PDCODESUB"))).ToArray())
    End Sub

    <Fact>
    Public Sub CancelledApprovalKeepsTheResultBillDateAndMainTestInItsRecords()
        TestDb.StartPage()
        System.Web.HttpContext.Current.Session("LbCode") = "LAB1"
        TestDb.Empty("testresult", "prodescription", "applog", "labreteststatus", "testresult_log")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc, pdc_reptype) VALUES ('K', 'POTASSIUM', 'N')")
        TestDb.Exec("INSERT INTO testresult (bmc_slno, bmc_cnt, pd_code, tsc_pdcodesub, pt_no, tsn_result, tsc_normtype, tsc_entered, tsc_checked) VALUES ('B1', '1', 'ELEC', 'K', 'P1', 4.5, 'N', 'Y', 'Y')")
        Dim cancel As New ApprovedResultCancelationDTO With {.BmcSlno = "B1", .BmcCnt = "1", .BmNo = "L0001", .BillDate = Date.Today, .Pt_No = "P1", .Pd_Code = "ELEC", .Pd_CodeSub = "K",
            .TsnResult = "4.5", .CancelReason = "WRONG SAMPLE", .UserCode = "ADMN", .MultiHospitalCode = "01"}

        ' The session lab code was set earlier because the cancel path reads it.
        Assert.True(New LabResultBLL().SaveApprovedResultCancelation(New List(Of ApprovedResultCancelationDTO) From {cancel}))

        ' The audit row's document date is the bill date from the DTO, not the time of the cancel.
        Assert.Equal(Date.Today, CDate(TestDb.Rows("SELECT apd_docdate FROM applog").Rows(0)(0)))
        ' The approved value 4.5 is kept as the previous result in the retest status.
        Assert.Equal(4.5D, CDec(TestDb.Rows("SELECT tsn_preresult FROM labreteststatus").Rows(0)(0)))
        ' The log keeps both the main test ELEC and the sub test K.
        Assert.Equal("ELEC:K", CStr(TestDb.Rows("SELECT pd_code || ':' || tsc_pdcodesub FROM testresult_log").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub TestStatusShowsANumericResultWithItsDecimals()
        TestDb.StartPage()
        TestDb.Empty("testresult", "billmast", "prodescription", "progroup", "samplecollection", "billdetl", "outlet")
        TestDb.Exec("INSERT INTO billmast (bmc_slno, bm_no, pt_no) VALUES ('B1', 'L0001', 'P1')")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc) VALUES ('K', 'POTASSIUM')")
        ' The numeric result 4.5 carries norm type 'N', so the status shows it as a number.
        TestDb.Exec("INSERT INTO testresult (bmc_slno, bmc_cnt, pd_code, tsc_pdcodesub, laboutlet, tsc_frmhcode, tsc_frlaboutlet, tsn_result, tsc_normtype, tsc_entered) VALUES ('B1', '1', 'ELEC', 'K', 'LAB1', '01', 'LAB1', 4.5, 'N', 'Y')")

        Dim status = New LabResultBLL().GetTestStatusResultDetails("01", "B1", "LAB1").Rows.Cast(Of DataRow).Single()

        ' The text is trimmed before comparing, so padding in the returned value does not matter.
        Assert.Equal("4.5", CStr(status("result")).Trim())
    End Sub

    <Fact>
    Public Sub UploadForAWholeBillMarksItsOutsideTestsAndTheirBillLines()
        TestDb.StartPage()
        TestDb.Empty("testresult", "billdetl")
        ' TFT is done outside and has two sub tests, T3 and T4.
        TestDb.Exec("INSERT INTO testresult (bmc_slno, bmc_cnt, pd_code, tsc_pdcodesub, tsc_testoutside) VALUES ('B1', '1', 'TFT', 'T3', 'Y'), ('B1', '1', 'TFT', 'T4', 'Y')")
        TestDb.Exec("INSERT INTO billdetl (bmc_slno, bmc_cnt, pd_code) VALUES ('B1', '1', 'TFT')")

        ' The last argument asks for the whole bill line, so although T3 is named, T4 is marked
        ' too.
        Assert.True(New LabResultBLL().UpdateFileUploadInOutSideTest("B1", "1", "P1", "TFT", "T3", True))

        ' The bill line is flagged as having a document attached.
        Assert.Equal("Y", CStr(TestDb.Rows("SELECT bdc_docattached FROM billdetl").Rows(0)(0)))
        ' Both sub tests get the outside-test flag 'O'.
        Assert.Equal({"O", "O"}, TestDb.Rows("SELECT tsc_checked FROM testresult").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray())
    End Sub

    <Fact>
    Public Sub InterpretationAndFooterNoteChangesAreLoggedAndADeletedInterpretationIsNoLongerReported()
        TestDb.StartPage()
        TestDb.Empty("procinterpretation", "prodescription_multi", "applog")
        TestDb.Exec("INSERT INTO prodescription_multi (pd_code, mh_code) VALUES ('HB', '01')")
        Dim bll As New LabResultBLL()

        ' The first save of type "I" creates the interpretation. A second save of the same type
        ' updates it.
        Assert.True(bll.SaveInterpretation("LOW IN ANAEMIA", "HB", "01", "ADMN", False, "I"))
        Assert.True(bll.SaveInterpretation("LOW IN IRON DEFICIENCY", "HB", "01", "ADMN", False, "I"))
        ' True with an empty text deletes the interpretation. Its status is then 'N'.
        Assert.True(bll.SaveInterpretation("", "HB", "01", "ADMN", True, "I"))
        Assert.Equal("N"c, bll.LoadInterpretationStatus("HB", "01"))
        ' Type "F" is the footer note, which is created and then deleted in the same way.
        Assert.True(bll.SaveInterpretation("SEE REVERSE", "HB", "01", "ADMN", False, "F"))
        Assert.True(bll.SaveInterpretation("", "HB", "01", "ADMN", True, "F"))

        ' The audit rows are sorted by their text, so they come out as created, deleted, modified,
        ' whatever order they were written in.
        Dim audit = TestDb.Rows("SELECT apc_action || ':' || trim(apc_type) || ':' || apc_after FROM applog ORDER BY 1").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray()
        Assert.Equal({"C:Procedure Footer Note:Procedure  Footer Note Created", "C:Procedure Interpretation:Procedure Interpretation Created", "D:Procedure Footer Note:Procedure Footer Note Deleted",
                      "D:Procedure Interpretation:Procedure Interpretation Deleted", "M:Procedure Interpretation:Procedure Interpretation Updated"}, audit)
    End Sub

    <Fact>
    Public Sub SingleTestBlockLeavesAFirstVerifiedTestUnderDoubleVerification()
        TestDb.StartPage()
        TestDb.Empty("testresult", "resultprintblock")
        ' The result is checked 'F' and not yet printed.
        TestDb.Exec("INSERT INTO testresult (bmc_slno, bmc_cnt, pd_code, tsc_pdcodesub, tsc_entered, tsc_checked, tsc_printed) VALUES ('B1', '1', 'CBC', 'HB', 'Y', 'F', 'N')")

        ' The block is for this test only (False), with double verification on.
        Assert.True(CBool(New LabResultBLL().SaveUpdateBlockPrint("CBC", "B1", "1", "HB", "P1", False, "ADMN", "PENDING PAYMENT", DbVeri:=True)))

        ' The printed flag stays 'N' after the block.
        Assert.Equal("N", CStr(TestDb.Rows("SELECT tsc_printed FROM testresult").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub PatientIsCalledToALabRoomOnTheCallingScreen()
        TestDb.StartPage()
        TestDb.Empty("tvpatcallrooms", "tvdisproommapping", "tvpatcalling", "patient", "salutation", "billmast")
        TestDb.Exec("INSERT INTO tvpatcallrooms (trn_slno, trc_displayname, trc_status) VALUES (5, 'SAMPLE ROOM 1', 'Y'), (6, 'OPD ROOM 2', 'Y')")
        ' Room 6 has no lab outlet mapped, so only room 5 is a lab room for hospital 01.
        TestDb.Exec("INSERT INTO tvdisproommapping (trn_slno, tdc_laboutlet, mh_code) VALUES (5, 'LAB1', '01'), (6, NULL, '01')")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MS', 'Ms.')")
        TestDb.Exec("INSERT INTO patient (pt_no, sa_code, ptc_ptname, ptc_sex, ptn_yearage) VALUES ('P1', 'MS', 'SITA DEVI', 'F', 34)")
        TestDb.Exec("INSERT INTO billmast (bmc_slno, bm_no) VALUES ('B1', 'L0001')")
        ' The existing call 1 is active ('Y') for another patient in the same room.
        TestDb.Exec("INSERT INTO tvpatcalling (pcn_slno, pcc_type, trn_slno, pt_no, pcc_status) VALUES (1, 'LB', 5, 'P0', 'Y')")
        Dim bll As New LabResultBLL()

        Dim room = bll.GetRoomsforlabResult("01").Rows.Cast(Of DataRow).Single()
        Assert.Equal("SAMPLE ROOM 1", room("TRC_DISPLAYNAME"))

        ' The room number read above is passed as text.
        Assert.True(bll.TV_SavePatient("P1", "B1", CStr(room("TRN_SLNO"))))

        Dim calls = TestDb.Rows("SELECT pcn_slno, pt_no, pcc_status, pcc_type, pcc_patientname, pcc_pgenderage, pcc_billno FROM tvpatcalling ORDER BY pcn_slno").Rows.Cast(Of DataRow).ToArray()
        ' The old call is switched off ('N'), and the new call takes the next serial, 2, as the
        ' only active one.
        Assert.Equal({"1:P0:N", "2:P1:Y"}, calls.Select(Function(r) r(0) & ":" & r(1) & ":" & r(2)).ToArray())
        ' The new call carries type LB, the salutation alias before the name, the sex spelled out
        ' with age and "Y", and the bill number from billmast.
        Assert.Equal({"LB", "Ms. SITA DEVI", "Female 34 Y", "L0001"}, {CStr(calls(1)(3)), CStr(calls(1)(4)), CStr(calls(1)(5)), CStr(calls(1)(6))})
    End Sub

    <Fact>
    Public Sub ElapsedTimeOfASampleCountsItsDaysAndHoursInMinutes()
        TestDb.StartPage()
        TestDb.Empty("testresult", "prodescription", "samplecollection")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc, pdn_durtype, pdn_duration) VALUES ('HB', 'HAEMOGLOBIN', 'H', 2)")
        TestDb.Exec("INSERT INTO testresult (bmc_slno, bmc_cnt, pd_code, tsc_pdcodesub, smc_slno) VALUES ('B1', '1', 'CBC', 'HB', 'S1')")
        ' The sample is dated 27 hours before the database's local time. That is 27 × 60 = 1620
        ' minutes, so the check allows one minute either side.
        TestDb.Exec("INSERT INTO samplecollection (smc_slno, bmc_slno, bmc_cnt, pd_code, smc_tscpdcode, smc_date) VALUES ('S1', 'B1', '1', 'CBC', 'HB', localtimestamp - interval '27 hours')")

        Dim header = New LabResultBLL().GetHeaderResultScreenSampleNo("B1", "1", "HB").Rows.Cast(Of DataRow).Single()

        ' Two hours is reported as 120 minutes.
        Assert.Equal(120D, CDec(header("Pdn_Duration")))
        Assert.InRange(CDec(header("Actelapsetime")), 1619D, 1621D)
    End Sub

    <Fact>
    Public Sub PatientRowsAreNotRepeatedForOtherDischargeSummariesOrHospitals()
        TestDb.StartPage()
        TestDb.Empty("discharge_diagnosis", "dischargesummary", "icdscodes", "doctor", "patient", "hospital")
        TestDb.Exec("INSERT INTO icdscodes (ic_code, icc_desc) VALUES ('A09', 'GASTROENTERITIS'), ('J18', 'PNEUMONIA')")
        ' The patient has two discharge summaries, each with one diagnosis.
        TestDb.Exec("INSERT INTO dischargesummary (ds_slno, pt_no, ip_no, ipd_disc) VALUES (1, 'P1', 'IP1', '2026-01-05'), (2, 'P1', 'IP2', '2026-03-10')")
        TestDb.Exec("INSERT INTO discharge_diagnosis (ds_slno, pt_no, ipno, icd_code, odn_report) VALUES (1, 'P1', 'IP1', 'A09', 1), (2, 'P1', 'IP2', 'J18', 1)")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname, ptc_mhcode) VALUES ('P1', 'ANIL KUMAR', '01')")
        ' Two hospital rows exist, and a join on them must not double the rows. The Finally block
        ' removes '02'.
        TestDb.Exec("INSERT INTO hospital (ho_code) VALUES ('01'), ('02')")
        Try
            Dim bll As New LabResultBLL()

            Dim diagnoses = bll.GetDischargeSummaryDiagnosis("P1").Rows.Cast(Of DataRow).ToArray()
            ' The diagnoses come back newest discharge first, each once.
            Assert.Equal({"J18 2026-03-10", "A09 2026-01-05"}, diagnoses.Select(Function(r) r("icd_code") & " " & CDate(r("DiagDate")).ToString("yyyy-MM-dd")).ToArray())
            Dim patient = bll.GetPatientByIdforLb("P1").Rows.Cast(Of DataRow).Single()
            ' The patient's own hospital code is returned as PT_MH_CODE.
            Assert.Equal("01", patient("PT_MH_CODE"))
        Finally
            TestDb.Exec("DELETE FROM hospital WHERE ho_code = '02'")
        End Try
    End Sub

    <Fact>
    Public Sub MicrobiologyResultWithoutReceiptDateOrActiveCultureIsReadBack()
        TestDb.StartPage()
        TestDb.Empty("micromast", "labtechnician", "growth", "specimen", "microinvgst", "microdetl")
        TestDb.Exec("INSERT INTO labtechnician (lt_code, ltc_desc) VALUES ('LT1', 'RAHUL (LAB TECH)')")
        ' The growth row has status 'N'.
        TestDb.Exec("INSERT INTO growth (gr_code, grc_desc, grc_status, grc_type) VALUES ('G1', 'NO GROWTH', 'N', 'C')")
        ' The master has a culture code but no receipt date.
        TestDb.Exec("INSERT INTO micromast (mrc_slno, bmc_slno, bmc_cnt, pd_code, mrc_done, mrc_culture) VALUES ('M1', 'B1', '1', 'CS', 'LT1', 'G1')")

        Dim result = New LabResultBLL().GetExistingMicrobiologyResultType7("B1", "1", "CS")

        ' The culture code comes back, but its name and the receipt time are empty strings, not
        ' nulls or errors.
        Assert.Equal({"M1", "G1", "", ""}, {result.SerialNo, result.Culture, result.CultureName, result.ReceiptDateTime})
    End Sub

    <Fact>
    Public Sub MachineResultForACheckedTestIsRefusedWithoutAnEditLog()
        TestDb.StartPage()
        TestDb.Empty("testresult", "testresult_log")
        ' The result is already checked ('Y').
        TestDb.Exec("INSERT INTO testresult (bmc_slno, bmc_cnt, pd_code, tsc_pdcodesub, pt_no, smc_slno, tsn_result, tsc_checked) VALUES ('B1', '1', 'CBC', 'HB', 'P1', 'S1', 11.2, 'Y')")

        ' The machine value is refused with 'F'.
        Assert.Equal("F"c, New LabResultBLL().UpdateMechineResultChanges("B1", "CBC", "HB", "12.5", "N", "S1"))

        Assert.Equal(11.2D, CDec(TestDb.Rows("SELECT tsn_result FROM testresult").Rows(0)(0)))
        ' The stored result stays 11.2, and no log row is written for the refused change.
        Assert.Equal(0, TestDb.Rows("SELECT * FROM testresult_log").Rows.Count)
    End Sub

    <Fact>
    Public Sub ResultsBelowOneArePrintedWithTheTestsDecimals()
        TestDb.StartPage()
        TestDb.Empty("multihospital", "testresult", "billmast", "billdetl", "prodescription", "progroup")
        TestDb.Exec("INSERT INTO multihospital (mh_code) VALUES ('01')")
        TestDb.Exec("INSERT INTO billmast (bmc_slno, bm_no, ptc_name) VALUES ('B1', 'OP/1', 'JOHN MATHEW')")
        TestDb.Exec("INSERT INTO progroup (pg_code, pgc_desc, pgn_order) VALUES ('BIO', 'BIOCHEMISTRY', 1)")
        ' CRT rounds to 2 decimals, CRP has 0, meaning no decimals set, and GLU has 1.
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc, pg_code, pdn_resultround, pdn_order) VALUES ('CRT', 'CREATININE', 'BIO', 2, 1), ('CRP', 'C REACTIVE PROTEIN', 'BIO', 0, 2), ('GLU', 'GLUCOSE', 'BIO', 1, 3)")
        TestDb.Exec("INSERT INTO testresult (bmc_slno, bmc_cnt, pd_code, tsc_pdcodesub, tsc_main_pdcodesub, pg_code, tsn_result, tsc_printed, tsc_entered) VALUES " &
                    "('B1', '1', 'CRT', 'CRT', 'CRT', 'BIO', 0.4567, 'N', 'Y'), ('B1', '2', 'CRP', 'CRP', 'CRP', 'BIO', 0.4567, 'N', 'Y'), ('B1', '3', 'GLU', 'GLU', 'GLU', 'BIO', 98.5, 'N', 'Y')")
        TestDb.Exec("INSERT INTO billdetl (bmc_slno, bmc_cnt, pd_code, bmn_netamt) VALUES ('B1', '1', 'CRT', 100), ('B1', '2', 'CRP', 300), ('B1', '3', 'GLU', 50)")

        Dim print As DataTable = New LabResultBLL().GetTestForPrint("B1")

        ' CRT 0.4567 at 2 decimals gives 0.46. CRP has none, so 3 are used and it gives 0.457.
        ' GLU's 98.5 is not below 1 and prints as stored.
        Assert.Equal({"0.46", "0.457", "98.5"}, print.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("TSN_RESULT"))).ToArray())
    End Sub

    ' The fields every result entry carries: bill B1/1, the test (group and sub-test alike), the
    ' lab outlet, technician, user and hospital 01.
    Private Shared Function Entry(Of T)(ByVal result As T, ByVal test As String) As T
        ' Assigning through Object uses late binding, so each property is resolved by name at run
        ' time. A DTO that lacks one of them fails only when the test runs.
        Dim r As Object = result
        r.BillNo = "B1" : r.BmcCnt = "1" : r.PdCode = test : r.PdSubCode = test : r.OuCode = "LAB1" : r.EntryDone = "LT1"
        r.UserCode = "ADMN" : r.MultiHospitalCode = "01" : r.ProvisionalResult = "N" : r.HideResult = "N"
        Return result
    End Function

    <Fact>
    Public Sub EachResultKindIsNumberedPerHospitalAndYear()
        TestDb.StartPage()
        TestDb.Empty("testresult", "prodescription", "patientgroup", "urinemicro", "stoolr", "dcresult", "gttreport", "histopathology", "applog", "micromast", "semenanalysis")
        Dim tests = {"STL", "DC", "GTT", "HP", "MIC", "SEM"}
        For Each test In tests
            ' Each of the six result kinds gets its own unchecked result row on bill B1, count 1,
            ' at outlet LAB1 of hospital 01.
            TestDb.Exec("INSERT INTO testresult (bmc_slno, bmc_cnt, pd_code, tsc_pdcodesub, laboutlet, tsc_mhcode) VALUES ('B1', '1', $1, $1, 'LAB1', '01')", test)
            TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc) VALUES ($1, $1)", test)
        Next
        ' The expected serial is hospital 01, the two-digit year and six digits. In 2026, n = 5
        ' gives "0126000005".
        Dim serial = Function(n As Integer) "01" & Date.Today.ToString("yy") & n.ToString("000000")
        ' The Rh table already holds serial 4, so the read-ahead must give 5.
        TestDb.Exec("INSERT INTO patientgroup (ptc_slno) VALUES ($1)", serial(4))
        ' Urine microscopy already holds serial 9, so the next serial is 10.
        TestDb.Exec("INSERT INTO urinemicro (urc_slno) VALUES ($1)", serial(9))
        Dim lab As New LabResultBLL
        Dim year = CStr(Date.Today.Year)

        Assert.Equal(serial(5), lab.GetLastRHTypeResultSerial("01", year))
        Assert.Equal(serial(10), lab.GetLastUrineMicroscopyResultSerial("01", year))
        Dim stool = Entry(New StoolResultEntryDto With {.Mode = "Save", .PUSReading = "2-4", .OccultBloodReading = "NEGATIVE"}, "STL")
        Assert.Equal("T", lab.SaveStoolResultEntry(stool).ReturnStatus)
        Dim count = Entry(New DCResultEntryDto With {.Mode = "Save", .Neutro = "60", .Lymph = "30", .Eosin = "4", .Mono = "5", .Baso = "1", .Blast = "0",
            .PMeylo = "0", .Meylo = "0", .MMeylo = "0", .Stab = "0", .Others = ""}, "DC")
        Assert.Equal("T", lab.SaveDcResultEntry(count).ReturnStatus)
        ' Two readings one hour apart each take a serial: the earlier gets 1 and the later 2.
        Dim readings = {0, 60}.Select(Function(m) New GTTResultEntryDto With {.BillSlno = "B1", .BmcCnt = "1", .GTPdCode = "GTT", .OutletCode = "LAB1", .GTTime = Date.Today.AddMinutes(480 + m),
            .GTFast = "95", .GTDone = "LT1", .Checked = "N", .ResultHide = "N", .UserCode = "ADMN", .MultiHospitalCode = "01"}).ToList()
        lab.SaveGTTResultEntry(readings)
        Dim histo = Entry(New HistopathologyDTO With {.LAB_NO = "H1", .HPC_DIAGNOSIS = "BENIGN", .LT_CODE = "LT1", .TSC_ENTERED = "Y"c}, "HP")
        Assert.Equal("T", lab.SaveHistopathologyResult(histo).ReturnStatus)
        Dim micro = Entry(New MicroscopyResult With {.Mode = "Save", .SpecimenCode = "URINE", .Site = "", .LabNo = "M1", .FinalReport = "NO GROWTH"}, "MIC")
        Assert.Equal("T", lab.SaveMicroscopyResultEntry(micro).ReturnStatus)
        Dim semen = Entry(New SemenAnalysisDto With {.Colour = "GREYISH WHITE", .CollectedDateTime = Date.Today, .ExaminedDateTime = Date.Today}, "SEM")
        Assert.Equal("T", lab.SaveSemenAnalysisResult(semen, "I").ReturnStatus)

        ' Each of the other kinds starts from an empty table, so each takes serial 1 within its
        ' own numbering.
        Assert.Equal(serial(1), TestDb.Rows("SELECT src_slno FROM stoolr").Rows(0)(0))
        Assert.Equal(serial(1), TestDb.Rows("SELECT dcc_slno FROM dcresult").Rows(0)(0))
        Assert.Equal({serial(1), serial(2)}, TestDb.Rows("SELECT gtc_slno FROM gttreport ORDER BY gtt_time").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray())
        Assert.Equal(serial(1), TestDb.Rows("SELECT hpc_slno FROM histopathology").Rows(0)(0))
        Dim mast = TestDb.Rows("SELECT mrc_slno, mr_no FROM micromast").Rows(0)
        Assert.Equal(serial(1), mast("mrc_slno"))
        ' The microbiology master also gets a running number, 1.
        Assert.Equal("1", mast("mr_no"))
        Assert.Equal(serial(1), TestDb.Rows("SELECT smn_slno FROM semenanalysis").Rows(0)(0))
        ' The smallest entered flag over all rows is "Y", so no row is left with a flag that sorts
        ' lower.
        Assert.Equal("Y", TestDb.Rows("SELECT min(tsc_entered) FROM testresult").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub CultureReportNamesEachOrganismAndItsGrowth()
        TestDb.StartPage()
        TestDb.Empty("micromast", "organism", "growth")
        TestDb.Exec("INSERT INTO organism (or_code, orc_desc) VALUES ('O1', 'E. COLI'), ('O2', 'KLEBSIELLA')")
        TestDb.Exec("INSERT INTO growth (gr_code, grc_desc) VALUES ('G1', 'HEAVY GROWTH')")
        ' The master names two organisms. Only the first has a growth code.
        TestDb.Exec("INSERT INTO micromast (mrc_slno, or_code1, gr_code1, or_code2) VALUES ('M1', 'O1', 'G1', 'O2')")

        Dim slots As DataTable = New LabResultBLL().GetOrganismDataForPrint("M1")

        ' Four organism slots come back even though only two are filled.
        Assert.Equal(4, slots.Rows.Count)
        Assert.Equal("E. COLI", slots.Rows(0)("ORC_DESC"))
        Assert.Equal("HEAVY GROWTH", slots.Rows(0)("GROWTH"))
        Assert.Equal("KLEBSIELLA", slots.Rows(1)("ORC_DESC"))
        ' The second organism has no growth code, so its growth is null.
        Assert.True(IsDBNull(slots.Rows(1)("GROWTH")))
    End Sub

    <Fact>
    Public Sub AnalyserResultGoesIntoItsUncheckedTest()
        TestDb.StartPage()
        TestDb.Empty("testresult", "interface_smplist")
        ' HB is unchecked (null) and WBC is checked, and they share sample S1.
        TestDb.Exec("INSERT INTO testresult (bmc_slno, bmc_cnt, pd_code, tsc_pdcodesub, smc_slno, tsc_checked) VALUES ('B1', '1', 'CBC', 'HB', 'S1', NULL), ('B1', '1', 'CBC', 'WBC', 'S1', 'Y')")
        TestDb.Exec("INSERT INTO interface_smplist (smc_slno, tsc_pdcodesub, ptc_processed) VALUES ('S1', 'HB', 'N')")
        ' The character result is empty, so the numeric 13.5 is used for both the text and the
        ' number.
        Dim reading As New LabResultUpdation With {.EquipmentID = "ANA1", .PortNo = "1", .SampleNo = "S1", .SubTestCode = "HB", .CharacterResult = "",
            .NumericResult = 13.5, .SerialNo = "1", .BillNo = "B1", .MainTestCode = "CBC"}

        Assert.True(New LabResultBLL().UpdateLabResultFromInterface(reading))
        reading.SubTestCode = "WBC"
        ' The same reading sent for the checked WBC leaves its row untouched.
        Call New LabResultBLL().UpdateLabResultFromInterface(reading)

        Dim rows = TestDb.Rows("SELECT tsc_pdcodesub, tsc_result, tsn_result, eq_code, tsc_machineresult FROM testresult ORDER BY tsc_pdcodesub").Rows
        ' The HB row gets the value in both columns, the equipment code and the machine flag 'Y'.
        Assert.Equal({"HB", "13.5", "13.5", "ANA1", "Y"}, rows(0).ItemArray.Select(Function(v) CStr(v)).ToArray())
        Assert.True(IsDBNull(rows(1)("tsc_result")))
        ' The sample's interface entry is marked processed.
        Assert.Equal("Y", TestDb.Rows("SELECT ptc_processed FROM interface_smplist").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub PatientsAgeFindsTheNormalRangeOfItsAgeGroup()
        TestDb.StartPage()
        TestDb.Empty("normvalue")
        ' The age limits are: newborn up to 28 days, infant up to 12 months, child up to 12 years,
        ' adult up to 150 years.
        TestDb.Exec("INSERT INTO normvalue (pd_code, ag_code, agc_agetype, agc_limit, nrn_male_from, nrn_male_to) VALUES " &
                    "('HB', 'NB', 'D', '28', 14, 24), ('HB', 'INF', 'M', '12', 10, 14), ('HB', 'CH', 'Y', '12', 11, 16), ('HB', 'AD', 'Y', '150', 13, 17)")
        Dim bll As New LabResultBLL

        ' 10 days is newborn. 5 months 3 days is infant. 34 years is past the child limit, so
        ' adult.
        Assert.Equal({"NB", "INF", "AD"}, {bll.GetAgeCategory("HB", "M"c, 0, 0, 10), bll.GetAgeCategory("HB", "F"c, 0, 5, 3), bll.GetAgeCategory("HB", "M"c, 34, 2, 0)})
        ' The adult group's male range starts at 13.
        Assert.Equal(13D, CDec(bll.GetNormalRange(bll.GetAgeCategory("HB", "M"c, 34, 2, 0), "HB").Rows(0)("nrn_male_from")))
    End Sub

    <Fact>
    Public Sub SavedResultsAreReadBackWithUnitsRangesAndTheHighFlag()
        TestDb.StartPage()
        TestDb.Empty("multihospital", "testresult", "billmast", "salutation", "doctor", "prodescription", "prodescription_multi", "progroup", "samplecollection",
                     "testresultinterpretation", "procinterpretation", "applog")
        TestDb.Exec("INSERT INTO multihospital (mh_code, mhc_desc) VALUES ('01', 'CITY HOSPITAL')")
        TestDb.Exec("INSERT INTO billmast (bmc_slno, bm_no, pt_no, ptc_name, sa_code, do_code, mh_code, bmd_date) VALUES ('B1', '000042', 'P0001', 'JOHN MATHEW', 'MR', 'D001', '01', now())")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MR', 'Mr.')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR')")
        TestDb.Exec("INSERT INTO progroup (pg_code, pgc_desc) VALUES ('BIO', 'BIOCHEMISTRY')")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc, pg_code, pdc_reptype) VALUES ('UREA', 'BLOOD UREA', 'BIO', 'N'), ('CRT', 'SERUM CREATININE', 'BIO', 'N')")
        TestDb.Exec("INSERT INTO prodescription_multi (pd_code, mh_code) VALUES ('UREA', '01'), ('CRT', '01')")
        TestDb.Exec("INSERT INTO testresult (bmc_slno, bmc_cnt, pd_code, tsc_pdcodesub, tsc_mhcode, pg_code, tgn_no) VALUES ('B1', '1', 'RFT', 'UREA', '01', 'BIO', 1), ('B1', '1', 'RFT', 'CRT', '01', 'BIO', 2)")
        Dim result = Function(test As String, value As Double, from As String, [to] As String, high As Char) New NormalValueResultEntryDTO With {
            .BMC_SLNO = "B1", .BMC_CNT = "1", .PD_CODE = "RFT", .TSC_PDCODESUB = test, .TSN_RESULT = value, .TSC_UNITS = "mg/dL", .TSN_FROM_NORM = from, .TSN_TO_NORM = [to],
            .TSC_ABNORMAL = high, .TSC_ENTERED = "Y"c, .UserCode = "ADMN", .MultiHospitalCode = "01"}
        ' UREA 28 lies within 15–40, so it is flagged N. CRT 1.8 is above 1.2, so it is flagged Y.
        Call New LabResultBLL().SaveResultEntry(New List(Of NormalValueResultEntryDTO) From {result("UREA", 28, "15", "40", "N"c), result("CRT", 1.8, "0.6", "1.2", "Y"c)})

        Dim found = New LabResultBLL().GetNormalValueResult("B1").Rows.Cast(Of DataRow).ToArray()

        ' Each result is read back with its unit, its range and the flag as it was saved.
        Assert.Equal({"UREA 28 mg/dL 15-40 N", "CRT 1.8 mg/dL 0.6-1.2 Y"}, found.Select(Function(r) r("TSC_PDCODESUB") & " " & CDec(r("TSN_RESULT")) & " " & r("TSC_UNITS") & " " &
            CDec(r("TSN_FROM_NORM")) & "-" & CDec(r("TSN_TO_NORM")) & " " & r("TSC_ABNORMAL")))
    End Sub

    <Fact>
    Public Sub PatientInfoIsShownForAPatientWithoutAThirdAddressLine()
        TestDb.StartPage()
        TestDb.Empty("patient", "hospital", "ipadmiss")
        TestDb.Exec("INSERT INTO hospital (ho_code) VALUES ('01')")
        ' The patient has no third address line.
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname, ptc_loadd1, ptc_loadd2) VALUES ('P0001', 'ANNA JOSEPH', 'ROSE VILLA', 'MG ROAD')")

        Dim info As String = New LabResultBLL().generateOPPatientInfo("P0001")

        ' The second address line still appears, in bold.
        Assert.Contains("<strong>MG ROAD</strong>", info)
    End Sub

    <Fact>
    Public Sub CultureResultWithApostrophesIsSavedEditedAndThenKeptOnceChecked()
        TestDb.StartPage()
        TestDb.Empty("micromast", "microdetl", "microagentdetl", "testresult")
        TestDb.Exec("INSERT INTO testresult (bmc_slno, bmc_cnt, pd_code, tsc_pdcodesub) VALUES ('B1', '1', 'CS', 'GRAM''S')")
        ' Apostrophes appear in the test name, the lab number, the remarks and the comments, and
        ' each must be stored exactly as given.
        Dim culture As New MicrobiologyResultMaster With {.BillBookNo = "B1", .BillNo = "1", .TestGroup = "CS", .TestName = "GRAM'S", .Specimen = "SM1", .Investigation = "MI1",
            .LabNo = "MB/24'07", .Organism1 = "O1", .GCML1Code = "G1", .GCML1Remarks = "Scanty (patient's 2nd sample)", .Remarks = "Dr. O'Brien informed", .LabTechnician = "LT1",
            .OutLet = "LAB1", .UserCode = "ADMN", .MultiHospitalCode = "01", .WhetherCancelled = "N", .WhetherPrinted = "N", .ProvisionalResult = "N", .HideResult = "N",
            .MicrobiologyParamterType = "7", .ReceiptDateTime = "15/03/2025 10:30:00", .SampleVolume = 2.5, .Culture = "C1", .Comments = "Repeat if 'no growth'",
            .AntibioticList = New List(Of MicrobiologyResultDetail) From {New MicrobiologyResultDetail With {.Antibiotic = "AMP", .Result1 = "R", .Zone1 = "12", .Antitaken = "N", .hideinprint = "N"}},
            .MicroAgentList = New List(Of MicroAgentDetails) From {New MicroAgentDetails With {.Organism = "O1", .ESBL = "P"}}}
        Dim lab As New LabResultBLL

        ' The save returns a status letter followed by the serial. Substring(1) drops the letter
        ' so that the update targets the same master.
        Dim saved = lab.SaveMicrobiologyResultType7(culture, "I", "N")
        culture.SerialNo = saved.Substring(1)
        culture.GCML1Remarks = "Heavy (patient's 3rd sample)"
        ' The update returns "T" and the same serial.
        Assert.Equal("T" & culture.SerialNo, lab.SaveMicrobiologyResultType7(culture, "U", "N"))

        Dim mast = TestDb.Rows("SELECT mrc_labno, gr_code1_remarks, mrc_remarks, mrc_comments, pd_code, mrn_samplevol::text, to_char(mrd_receipt, 'DD/MM/YYYY HH24:MI') FROM micromast").Rows.Cast(Of DataRow).Single()
        ' The receipt time text is read as day, month, year, and the sample volume 2.5 is kept.
        Assert.Equal({"MB/24'07", "Heavy (patient's 3rd sample)", "Dr. O'Brien informed", "Repeat if 'no growth'", "GRAM'S", "2.5", "15/03/2025 10:30"}, mast.ItemArray.Select(Function(v) CStr(v)).ToArray())
        ' There is one antibiotic row, keyed by the master's serial.
        Assert.Equal(culture.SerialNo & ":AMP:R:12", TestDb.Rows("SELECT mrc_slno || ':' || an_code || ':' || mrc_sen1 || ':' || mrn_zone1 FROM microdetl").Rows.Cast(Of DataRow).Single()(0))
        ' The agent detail row is keyed by the same serial.
        Assert.Equal(culture.SerialNo & ":O1:P", TestDb.Rows("SELECT mrc_slno || ':' || or_code || ':' || mrc_esblcode FROM microagentdetl").Rows.Cast(Of DataRow).Single()(0))
        Assert.Equal("Y", TestDb.Rows("SELECT tsc_entered FROM testresult").Rows(0)(0))
        TestDb.Exec("UPDATE testresult SET tsc_checked = 'Y'")
        ' Once the result is checked, a further update returns "V" and no serial.
        Assert.Equal("V", lab.SaveMicrobiologyResultType7(culture, "U", "N"))
    End Sub

End Class
