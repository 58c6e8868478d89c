' Each fact rebuilds the rows it needs, calls one or more LabPortalBLL methods, and checks the
' returned table, DTO or exception, or the rows written, read back with TestDb.Rows. PutUser and
' PutLabTestAndScanOfToday are shared setups that start the page themselves, so any fact that
' calls them must not seed anything before the call. The SQL is PostgreSQL: $1 and $2 are
' positional parameters bound to Exec's extra arguments in order, and casts such as ::float8 fix
' the types the assertions compare against. One fact sets the session's LbCode before saving,
' because the acceptance path reads it.
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' LabPortalBLL: SaveLPUserDetails creates a referring hospital's lab-portal user (LABPORTALUSER,
''' number MAX+1); GetLPUsers lists it with its hospital; ValidateUser logs it in by name (any case)
''' and password, refusing a wrong password and an inactive user.
''' GetPendingproceduresDetails lists each sub test of a request's tests. SaveAcceptSample bills the
''' accepted samples, at the referring hospital's scheme rate where the scheme covers the test.
''' </summary>
Public Class LabPortalBLLTests

    ''' <summary>
    ''' Creates user CityLab for hospital RH1 next to an existing inactive user numbered 4. The new
    ''' user gets number 5 from MAX+1, and the inactive user serves the refusal test.
    ''' </summary>
    Private Sub PutUser()
        TestDb.StartPage()
        TestDb.Empty("labportaluser", "multihospital", "refhosp")
        TestDb.Exec("INSERT INTO refhosp (rh_code, rhc_desc) VALUES ('RH1', 'CITY CLINIC')")
        ' This hospital setting becomes the default portal user code that ValidateUser returns
        ' (DefLPUserCode).
        TestDb.Exec("INSERT INTO multihospital (mh_code, mhc_lp_defuscode) VALUES ('01', 'LPUSR')")
        TestDb.Exec("INSERT INTO labportaluser (lpn_slno, lpc_name, lpc_password, lpn_active) VALUES (4, 'OLDLAB', 'old', 0)")
        Assert.True(New LabPortalBLL().SaveLPUserDetails(New LabPortalUserDto With {
            .LPC_Name = "CityLab", .LPC_password = "Secret9", .LPC_DisplayName = "CITY CLINIC LAB", .LPC_UserType = "ADM", .LPN_Active = 1,
            .RH_CODE = "RH1", .MhCode = "01", .US_CODE = "ADMN", .LPC_LABRESULT = "Y", .LPC_LABPRINT = "Y"}))
    End Sub

    <Fact>
    Public Sub TodaysBillsAreCountedWhenNoDateIsGiven()
        TestDb.StartPage()
        TestDb.Empty("billmast", "billdetl", "prodescription", "scanresult", "testresult")
        ' B0 is three days old, so with no date given only B1, billed now, should be counted.
        TestDb.Exec("INSERT INTO billmast (bmc_slno, rh_code, bmd_date) VALUES ('B1', 'RH1', now()), ('B0', 'RH1', now() - interval '3 days')")
        TestDb.Exec("INSERT INTO billdetl (bmc_slno, bmc_cnt, pd_code, bmn_netamt) VALUES ('B1', '1', 'CBC', 250), ('B0', '1', 'CBC', 250)")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc, pdc_alias) VALUES ('CBC', 'COMPLETE BLOOD COUNT', 'CBC')")
        Dim bll As New LabPortalBLL()

        ' The "D" period with Nothing as the date covers today: one CBC bill worth 250 is counted,
        ' and B0 is not.
        Assert.Equal({"COMPLETE BLOOD COUNT 1 250"}, bll.GetTotalAmount("RH1", "D", Nothing).Rows.Cast(Of DataRow).Select(Function(r) r("PDC_DESC") & " " & CDec(r("CNT")) & " " & CDec(r("AMOUNT"))).ToArray())
        Assert.Equal({"COMPLETE BLOOD COUNT 1"}, bll.GetTopTests("RH1", "D", Nothing).Rows.Cast(Of DataRow).Select(Function(r) r("PDC_DESC") & " " & CDec(r("CNT"))).ToArray())
    End Sub

    <Fact>
    Public Sub PatientInfoTakesTheFamilyDoctorOfTheGivenHospital()
        TestDb.StartPage()
        TestDb.Empty("patient", "doctor", "doctor_multi", "salutation", "pattype")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname, ptc_ladocode) VALUES ('P1', 'JOHN MATHEW', 'D1')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D1', 'ANIL KUMAR')")
        ' The patient's family doctor is D1, and the hospital-specific doctor row for 02 gives the
        ' MULTIDOC columns.
        TestDb.Exec("INSERT INTO doctor_multi (do_code, mh_code, doc_status) VALUES ('D1', '02', 'Y')")

        Dim info = New LabPortalBLL().Load_Patientinfo("P1", "02").Rows.Cast(Of DataRow).Single()

        Assert.Equal({"ANIL KUMAR", "D1"}, {CStr(info("MULTIDOCNAME")), CStr(info("MULTIDOCODE"))})
    End Sub

    <Fact>
    Public Sub LabResultsOfTwoMonthsComeInDateOrder()
        TestDb.StartPage()
        TestDb.Empty("billmast", "billdetl", "testresult", "salutation", "prodescription", "scanresult")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('1', 'MR.')")
        ' The bill dates straddle a month end. L2 falls in January and L1 in February, and both
        ' lie inside the requested range.
        TestDb.Exec("INSERT INTO billmast (bmc_slno, bm_no, rh_code, sa_code, ptc_name, bmd_date) VALUES ('B1', 'L1', 'RH1', '1', 'JOHN', $1), ('B2', 'L2', 'RH1', '1', 'JOHN', $2)", New Date(2024, 2, 3, 9, 0, 0), New Date(2024, 1, 25, 9, 0, 0))
        TestDb.Exec("INSERT INTO billdetl (bmc_slno, bmc_cnt, pd_code) VALUES ('B1', '1', 'CBC'), ('B2', '1', 'CBC')")
        TestDb.Exec("INSERT INTO testresult (bmc_slno, bmc_cnt, pd_code, pt_no) VALUES ('B1', '1', 'CBC', 'P1'), ('B2', '1', 'CBC', 'P1')")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc) VALUES ('CBC', 'COMPLETE BLOOD COUNT')")

        Dim results = New LabPortalBLL().getLPLabResults("RH1", New Date(2024, 1, 20), New Date(2024, 2, 10))

        ' The results come back in bill date order, oldest first, not in insert or bill-number
        ' order.
        Assert.Equal({"L2", "L1"}, results.Select(Function(r) r.Billno).ToArray())
    End Sub

    <Fact>
    Public Sub SamplesOfTwoGroupsTakeConsecutiveNumbers()
        TestDb.StartPage()
        TestDb.Empty("lpsamplecollection", "lpteststatus", "billcounter", "hospital", "lastslnobilyearly")
        TestDb.Exec("INSERT INTO hospital (ho_code, hoc_centralhospital) VALUES ('01', 'N')")
        ' The lab outlet's counter and the hospital's central flag are set so that numbering goes
        ' through the yearly serial table below.
        TestDb.Exec("INSERT INTO billcounter (ou_code, sampleno_generation) VALUES ('LAB', 'N')")
        ' The last sample serial of this year is 41, so the two samples must take 42 and 43.
        TestDb.Exec("INSERT INTO lastslnobilyearly (la_year, lnc_module, lnc_trans, lan_lastslno) VALUES ($1, 'LAB', 'SMC', 41)", CStr(Date.Now.Year))
        Dim items = {"CBC HEM", "GLU BIO"}.Select(Function(item, i) New SampleCollectionDto With {
            .BillSlno = "PR1", .BillCnt = CStr(i + 1), .MainPdCode = item.Split(" "c)(0), .SubPdCode = item.Split(" "c)(0), .PdGrpCode = item.Split(" "c)(1),
            .Marked = "Y", .UserCode = "ADMN", .MultiHospitalCode = "01", .DestinationOutlet = "LAB", .DisCode = "Y", .OUCode = "LAB"}).ToList()

        ' The two items belong to different groups (HEM, GLU), and each gets its own sample number
        ' in one call.
        Assert.True(New LabPortalBLL().GenerateMutliSampleNumber(items))

        ' A sample number is the year followed by the serial padded to six digits. In 2026, serial
        ' 42 becomes "2026000042".
        Assert.Equal({"CBC " & Date.Now.Year & "000042", "GLU " & Date.Now.Year & "000043"},
                     TestDb.Rows("SELECT smc_tscpdcode, smc_slno FROM lpsamplecollection ORDER BY smc_tscpdcode").Rows.Cast(Of DataRow).Select(Function(r) r(0) & " " & r(1)).ToArray())
    End Sub

    <Fact>
    Public Sub CreatedUserIsListedAndCanLogIn()
        PutUser()

        ' The argument is the number the new user received: 4 is taken, so MAX+1 gives 5.
        Dim listed = New LabPortalBLL().GetLPUsers("5").Rows.Cast(Of DataRow).Single()
        ' Both the name and the password are given in a different case from the stored "CityLab"
        ' and "Secret9", and the login still succeeds.
        Dim user = New LabPortalBLL().ValidateUser("CITYLAB", "secret9")

        Assert.Equal("CITY CLINIC LAB", listed("LPC_DISPLAYNAME"))
        ' The stored user type ADM is shown as "Admin User".
        Assert.Equal("Admin User", listed("LPC_USERTYPE"))
        Assert.Equal("CITY CLINIC", listed("RefHospitalName"))
        Assert.Equal(5, user.LPN_SLNO)
        Assert.Equal("RH1", user.RH_CODE)
        Assert.Equal("Y", user.LPC_LABRESULT)
        ' LPC_REPORTS was never set on the DTO and comes back as "N".
        Assert.Equal("N", user.LPC_REPORTS)
        Assert.Equal("LPUSR", user.DefLPUserCode)
    End Sub

    <Fact>
    Public Sub WrongPasswordAndInactiveUserAreRefused()
        PutUser()

        ' A wrong password and an inactive user both fail by throwing a plain Exception, and only
        ' the message tells the two apart.
        Assert.Equal("Invalid Password", Assert.Throws(Of Exception)(Function() New LabPortalBLL().ValidateUser("citylab", "secret")).Message)
        ' OLDLAB's password is right, so this refusal can only come from lpn_active = 0.
        Assert.Equal("Invalid User", Assert.Throws(Of Exception)(Function() New LabPortalBLL().ValidateUser("oldlab", "old")).Message)
    End Sub

    <Fact>
    Public Sub PendingRequestListsEachSubTestOfItsTests()
        TestDb.StartPage()
        TestDb.Empty("patprocdreqmst", "patprocdreqdet", "lpteststatus", "lpsamplecollection", "testgroup", "prodescription", "doctor", "refdoctor", "patient", "sampletype", "multihospital")
        TestDb.Exec("INSERT INTO patprocdreqmst (pr_slno, pt_no, do_code, prc_rhcode, prc_mhcode, prd_date) VALUES ('PR1', 'P1', 'D001', 'RH1', '01', '2024-05-02')")
        TestDb.Exec("INSERT INTO patprocdreqdet (pr_slno, prn_itemslno, pd_code, prn_qty) VALUES ('PR1', 1, 'CBC', 1), ('PR1', 2, 'GLU', 1)")
        ' CBC has two sub tests. The tgn_no values are in reverse insert order (WBC 2, HB 1). GLU
        ' has no testgroup rows.
        TestDb.Exec("INSERT INTO testgroup (pd_code, tg_pdcode, tgn_no) VALUES ('CBC', 'WBC', 2), ('CBC', 'HB', 1)")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc) VALUES ('CBC', 'COMPLETE BLOOD COUNT'), ('HB', 'HAEMOGLOBIN'), ('WBC', 'WBC COUNT'), ('GLU', 'GLUCOSE')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR')")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname) VALUES ('P1', 'JOHN MATHEW')")

        ' The request list is passed as a quoted SQL literal. The first call is made only so that
        ' the second one runs with status rows already present.
        Call New LabPortalBLL().GetPendingproceduresDetails("'PR1'", "01", "RH1")
        Dim pending = New LabPortalBLL().GetPendingproceduresDetails("'PR1'", "01", "RH1")

        ' CBC expands to its sub tests HB and WBC, and GLU lists itself as its only sub test. The
        ' rows are sorted here, so their order from the method is not checked.
        Assert.Equal({"1 CBC HB", "1 CBC WBC", "2 GLU GLU"}, pending.Rows.Cast(Of DataRow).Select(Function(r) r("Itemslno") & " " & r("Procedurecode") & " " & r("TSC_PDCODESUB")).OrderBy(Function(x) x).ToArray())
        ' After two calls there are still just three status rows, one per sub test, so calling
        ' again does not duplicate them.
        Assert.Equal(3, TestDb.Rows("SELECT * FROM lpteststatus").Rows.Count)
    End Sub

    <Fact>
    Public Sub AcceptedSamplesAreBilledAtTheSchemesRateWhereItCoversTheTest()
        TestDb.StartPage()
        ' The session lab code has to be set before the acceptance runs, and it must match the
        ' billcounter row's outlet.
        System.Web.HttpContext.Current.Session("LbCode") = "LAB"
        TestDb.Empty("lpsamplecollection", "patprocdreqmst", "patprocdreqdet", "prodescription", "prodescription_multi", "procategory", "progroup", "patient", "salutation",
                     "refdoctor", "refhosp", "schemeop", "billcounter", "billmast", "billdetl", "testresult", "testgroup", "samplecollection")
        TestDb.Exec("INSERT INTO billcounter (ou_code, bcc_defaultlab, lbc_counter) VALUES ('LAB', 'LAB', 'C1')")
        TestDb.Exec("INSERT INTO patprocdreqmst (pr_slno, pt_no, do_code, prc_rfdocode, prc_rhcode, prd_date) VALUES ('PR1', 'P1', 'D001', 'RD1', 'RH1', '2024-05-02')")
        TestDb.Exec("INSERT INTO patprocdreqdet (pr_slno, prn_itemslno, pd_code) VALUES ('PR1', 1, 'CBC'), ('PR1', 2, 'GLU')")
        TestDb.Exec("INSERT INTO lpsamplecollection (pr_slno, prn_itemslno, pd_code, smc_tscpdcode, smc_slno, smc_dispatched, smc_mhcode) VALUES ('PR1', 1, 'CBC', 'CBC', 'S1', 'Y', '01'), ('PR1', 2, 'GLU', 'GLU', 'S2', 'Y', '01')")
        TestDb.Exec("INSERT INTO procategory (pc_code, pcc_type) VALUES ('LAB', 'L')")
        TestDb.Exec("INSERT INTO progroup (pg_code) VALUES ('HEM')")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc, pc_code, pg_code) VALUES ('CBC', 'COMPLETE BLOOD COUNT', 'LAB', 'HEM'), ('GLU', 'GLUCOSE', 'LAB', 'HEM')")
        TestDb.Exec("INSERT INTO prodescription_multi (pd_code, mh_code, pdn_rate) VALUES ('GLU', '01', 150)")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname, sa_code, ptc_sex, ptn_yearage, ptn_monthage, ptn_dayage, pt_code) VALUES ('P1', 'JOHN MATHEW', 'MR', 'M', 40, 0, 0, 'GEN')")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_desc) VALUES ('MR', 'Mr.')")
        TestDb.Exec("INSERT INTO refdoctor (do_code, doc_name) VALUES ('RD1', 'ANIL KUMAR')")
        ' The referring hospital's scheme is S1, which prices CBC for hospital 01 at 400 with a
        ' 10% discount. GLU has no scheme row.
        TestDb.Exec("INSERT INTO refhosp (rh_code, cu_code, rhc_sccode) VALUES ('RH1', 'C1', 'S1')")
        ' GLU's only price is the hospital rate of 150 from prodescription_multi, so it is billed
        ' outside the scheme.
        TestDb.Exec("INSERT INTO schemeop (sc_code, pd_code, scc_mhcode, scn_oprate, scn_discountper) VALUES ('S1', 'CBC', '01', 400, 10)")

        Assert.True(New LabPortalBLL().SaveAcceptSample(New List(Of TestDeliveryMark) From {
            New TestDeliveryMark With {.smc_slno = "PR1", .serialNo = "CBC"}, New TestDeliveryMark With {.smc_slno = "PR1", .serialNo = "GLU"}}))

        ' CBC uses the scheme: 400 with 10% off gives a 40 discount and 360 net. GLU is off
        ' scheme: 150 with no discount.
        Assert.Equal({"CBC Y 400 40 360", "GLU N 150 0 150"}, TestDb.Rows("SELECT pd_code, rpc_scheme, pdn_rate::float8, bmn_disamt::float8, bmn_netamt::float8 FROM billdetl ORDER BY pd_code").Rows.Cast(Of DataRow).Select(Function(r) String.Join(" ", r.ItemArray)).ToArray())
        ' The master sums the lines: 400 + 150 = 550 gross, 40 discount, 510 net, under scheme S1.
        Assert.Equal({"550 40 510 S1"}, TestDb.Rows("SELECT bmn_groamt::float8, bmn_disamt::float8, bmn_netamt::float8, sc_code FROM billmast").Rows.Cast(Of DataRow).Select(Function(r) String.Join(" ", r.ItemArray)).ToArray())
        ' Each test result carries the sample number from its sample-collection row and is marked
        ' accepted.
        Assert.Equal({"CBC S1 Y", "GLU S2 Y"}, TestDb.Rows("SELECT pd_code, smc_slno, tsc_smpaccepted FROM testresult ORDER BY pd_code").Rows.Cast(Of DataRow).Select(Function(r) String.Join(" ", r.ItemArray)).ToArray())
        Assert.Equal(2L, TestDb.Rows("SELECT count(*) FROM samplecollection WHERE smc_accepted = 'Y'").Rows(0)(0))
        ' Accepting also stamps every portal sample row, so no accepted flag is left null.
        Assert.Equal(0L, TestDb.Rows("SELECT count(*) FROM lpsamplecollection WHERE smc_accepted IS NULL").Rows(0)(0))
    End Sub

    Private Sub PutLabTestAndScanOfToday()
        TestDb.StartPage()
        TestDb.Empty("billmast", "billdetl", "testresult", "scanresult", "lpsamplecollection", "prodescription", "progroup", "procategory", "patient", "salutation")
        ' Both bills are dated 15:00 today. This checks that a "today to today" range reaches the
        ' afternoon of its last day.
        TestDb.Exec("INSERT INTO billmast (bmc_slno, bm_no, rh_code, bmd_date) VALUES ('B1', 'L0001', 'RH1', $1), ('B2', 'L0002', 'RH1', $1)", Date.Today.AddHours(15))
        TestDb.Exec("INSERT INTO billdetl (bmc_slno, bmc_cnt, pd_code) VALUES ('B1', '1', 'CBC'), ('B2', '1', 'XR')")
        TestDb.Exec("INSERT INTO testresult (bmc_slno, bmc_cnt, pd_code, tsc_pdcodesub, smc_slno, tsc_entered) VALUES ('B1', '1', 'CBC', 'CBC', 'SM1', 'Y')")
        TestDb.Exec("INSERT INTO lpsamplecollection (smc_slno, smc_tscpdcode, pd_code) VALUES ('SM1', 'CBC', 'CBC')")
        TestDb.Exec("INSERT INTO scanresult (bmc_slno, bmc_cnt, pd_code, scan_entered) VALUES ('B2', '1', 'XR', 'Y')")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc, pg_code) VALUES ('CBC', 'COMPLETE BLOOD COUNT', 'PGL'), ('XR', 'CHEST X-RAY', 'PGR')")
        TestDb.Exec("INSERT INTO progroup (pg_code, pgc_desc, pc_code) VALUES ('PGL', 'HAEMATOLOGY', 'LAB'), ('PGR', 'X-RAY', 'RAD')")
        TestDb.Exec("INSERT INTO procategory (pc_code, pcc_type) VALUES ('LAB', 'L'), ('RAD', 'R')")
    End Sub

    <Fact>
    Public Sub SampleSearchListsOnlyTheTestsOfThatSample()
        PutLabTestAndScanOfToday()

        ' Only CBC's result is linked to sample SM1. The X-ray is billed the same day to the same
        ' hospital but has no sample, so it is left out.
        Dim found = New LabPortalBLL().GetTestcounts("RH1", Date.Today, Date.Today, SampleId:="SM1")

        Assert.Equal({"COMPLETE BLOOD COUNT"}, found.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Procedure Name"))).ToArray())
    End Sub

    <Fact>
    Public Sub ScansBilledLateOnTheLastDayAreCounted()
        PutLabTestAndScanOfToday()

        Dim counts = New LabPortalBLL().GetProcedureWisecounts("RH1", Date.Today, Date.Today)

        ' The lab test and the scan are counted together, one each, and come out ordered by test
        ' name.
        Assert.Equal({"CHEST X-RAY:1", "COMPLETE BLOOD COUNT:1"}, counts.Rows.Cast(Of DataRow).Select(Function(r) r("Test Name") & ":" & CLng(r("Count"))).ToArray())
    End Sub

End Class
