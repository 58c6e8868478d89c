' Checks PAssessmentBLL's lookups and saves against seeded tables. The areas covered are insurance
' policies, the approximate amount up to a date, earlier assessments, saving and reading back an
' assessment, the admission request it can raise, surgery amounts, and amounts in words. Each case
' starts a page and empties the tables the call reads. Where a code or serial is asserted, one
' earlier row is seeded so the expected value is one past it: assessment 6 leads to 7, and request
' 000007 leads to 000008.
Imports System.Collections.Generic
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' PAssessmentBLL.Save writes a patient's pre-admission cost assessment (PATIENTASSESSMENT under the
''' next PAN_CODE, its rooms in ASS_ROOMS) and marks a bed shift request waiting on it assessed;
''' GetPatientAssessment reads it back by its code with the doctor's name and room descriptions. With
''' ADMN set, the admission request is written too (VISITREQMAST under the year's next number).
''' </summary>
Public Class PAssessmentBLLTests

    <Fact>
    Public Sub PatientsDirectPolicyIsListedWhenNoTpaIsOnFile()
        TestDb.StartPage()
        ' tpamaster is emptied so that no TPA is on file and the policy has to be listed through
        ' its insurer.
        TestDb.Empty("patinsurance", "insurancemaster", "tpamaster", "policymaster", "customer", "schememast")
        TestDb.Exec("INSERT INTO insurancemaster (in_code, inc_desc, cu_code) VALUES ('IN01', 'STAR HEALTH', 'CU01')")
        TestDb.Exec("INSERT INTO customer (cu_code, cuc_name) VALUES ('CU01', 'STAR HEALTH LTD')")
        TestDb.Exec("INSERT INTO schememast (sc_code, scc_desc) VALUES ('SC01', 'GOLD')")
        TestDb.Exec("INSERT INTO policymaster (in_code, po_code, poc_name, sc_code, mh_code) VALUES ('IN01', 'PO01', 'FAMILY FLOATER', 'SC01', '01')")
        ' ind_pto is set a year ahead, and with that value the row's STAT is expected to read
        ' Active.
        TestDb.Exec("INSERT INTO patinsurance (ins_slno, pt_no, in_code, po_code, ins_policyno, ptc_mhcode, ind_pto) VALUES (1, 'P0001', 'IN01', 'PO01', 'SH-778', '01', $1)",
                    Date.Today.AddYears(1))

        ' The hospital argument 01 matches both ptc_mhcode on the policy row and mh_code on the
        ' policy master.
        Dim policies = New PAssessmentBLL().GetInsurenceDetails("P0001", "01")

        Assert.Equal(1, policies.Rows.Count)
        Assert.Equal("SH-778", policies.Rows(0)("INS_POLICYNO"))
        Assert.Equal("GOLD", policies.Rows(0)("SCC_DESC"))
        Assert.Equal("Active", policies.Rows(0)("STAT"))
    End Sub

    <Fact>
    Public Sub ApproxAmountCountsServicesUpToTheGivenDateWithOrWithoutHospital()
        TestDb.StartPage()
        TestDb.Empty("patservice", "patvisit", "pbillmast", "billmast", "patsurgery", "patsurother", "patsurdetl", "rmrentdetl", "rmall")
        ' The two service rows are worth 2 × 500 = 1000 and 1 × 300 = 300. They are dated ten days
        ' and one day back.
        TestDb.Exec("INSERT INTO patservice (ip_no, svc_mhcode, svd_date, svn_qty, svn_rate) VALUES ('IP01', '01', $1, 2, 500), ('IP01', '01', $2, 1, 300)",
                    Date.Today.AddDays(-10), Date.Today.AddDays(-1))
        ' The room row, with a rent row of 100, starts eight days back at 10:00. That is before
        ' the cut-off used below.
        TestDb.Exec("INSERT INTO rmall (ip_no, rm_slno, rmc_mhcode, rmd_occupdate) VALUES ('IP01', 'R1', '01', $1)", Date.Today.AddDays(-8).AddHours(10))
        TestDb.Exec("INSERT INTO rmrentdetl (ip_no, rm_slno, rdn_amount) VALUES ('IP01', 'R1', 100)")

        ' The cut-off is five days back. The overload without a hospital code must give the same
        ' 1300 as the one with it.
        Assert.Equal(1300L, New PAssessmentBLL().GetApproxAmountUptoDate("IP01", Date.Today.AddDays(-5), "01"))
        Assert.Equal(1300L, New PAssessmentBLL().GetApproxAmountUptoDate("IP01", Date.Today.AddDays(-5)))
    End Sub

    <Fact>
    Public Sub EarlierAssessmentsAreFilteredByRoomCategoryAlone()
        TestDb.StartPage()
        TestDb.Empty("patientassessment", "doctor", "patient", "salutation")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname, sa_code) VALUES ('P0001', 'JOHN MATHEW', 'MR')")
        ' The two assessments differ only in room category and date.
        TestDb.Exec("INSERT INTO patientassessment (pan_code, pt_no, mh_code, pac_cancel, pac_roomcatcode, pad_adddate) VALUES " &
                    "(1, 'P0001', '01', 'N', 'GEN', $1), (2, 'P0001', '01', 'N', 'ICU', $2)", Date.Today.AddDays(-2), Date.Today.AddDays(-1))

        ' The second and third arguments are empty, so the room category ICU is the only filter.
        ' Only assessment 2 should be returned.
        Dim history = New PAssessmentBLL().GetPrevAssHistory("P0001", "", "", "ICU", "01")

        Assert.Equal(1, history.Rows.Count)
        Assert.Equal(2D, CDec(history.Rows(0)("PAN_CODE")))
    End Sub

    <Fact>
    Public Sub SavedAssessmentIsReadBackByItsCode()
        TestDb.StartPage()
        TestDb.Empty("patientassessment", "ass_surgery", "ass_investigations", "ass_rooms", "bedshiftrequest", "visitreqmast", "doctor", "roomcategory",
                     "admnreason", "tpamaster", "insurancemaster", "customer", "occupation", "organisation", "pattype", "patient", "salutation", "roomtype")
        ' An existing assessment with code 6, for another patient, makes 7 the expected code for
        ' the save.
        TestDb.Exec("INSERT INTO patientassessment (pan_code, pt_no) VALUES (6, 'P0009')")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname, sa_code) VALUES ('P0001', 'JOHN MATHEW', 'MR')")
        ' PtName is expected as the salutation and the patient name joined with no space, each in
        ' title case.
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_desc) VALUES ('MR', 'MR.')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR')")
        TestDb.Exec("INSERT INTO roomtype (rt_code, rtc_desc) VALUES ('ICU', 'INTENSIVE CARE')")
        ' Only the fields under test are set. The one room line is 2 days at 3000, giving the
        ' TotalAmount of 6000, which also equals ROOM_AMT.
        Dim assessment As New PAssessmentDto With {
            .Pt_No = "P0001", .DOCODE = "D001", .ASSREASONCODE = "SUR", .EXADMDATE = New Date(2024, 4, 2), .ASMTDATE = New Date(2024, 3, 30),
            .ICUROOMDAYS = 2, .ROOM_AMT = 6000, .TOTAL_AMT = 48500, .ESTAMOUNT = 50000, .TOBEADVCOLLECTED = 20000,
            .DOCTORREMARKS = "KNEE REPLACEMENT", .UserCode = "ADMN",
            .AssRoomDtoList = New List(Of AssessmentRoomsDto) From {
                New AssessmentRoomsDto With {.AssessmentRoomCode = "ICU", .AssessmentRoomDays = 2, .AssessmentRoomRate = 3000, .TotalAmount = 6000}}}

        Dim saved = New PAssessmentBLL().Save(assessment)
        ' The read goes through a Criteria on AssessmentCode equal to the code Save put on the
        ' returned DTO.
        Dim criteria As New Criteria
        criteria.Add("AssessmentCode", "=", saved.AssessmentCode, "")
        Dim found = New PAssessmentBLL().GetPatientAssessment(criteria)

        Assert.Equal(7L, saved.AssessmentCode)
        Assert.Equal(7L, found.AssessmentCode)
        Assert.Equal("P0001", found.Pt_No)
        Assert.Equal("ANIL KUMAR", found.DOCNAME)
        Assert.Equal("Mr.John Mathew", found.PtName)
        Assert.Equal("KNEE REPLACEMENT", found.DOCTORREMARKS)
        Assert.Equal(50000.0, found.ESTAMOUNT)
        Assert.Equal(20000.0, found.TOBEADVCOLLECTED)
        ' Neither MH_CODE nor ASSESSMENTPENDING is set on the DTO, yet the read-back assessment
        ' has hospital 01 and pending Y.
        Assert.Equal("01", found.MH_CODE)
        Assert.Equal("Y", found.ASSESSMENTPENDING)
        Assert.Equal(New Date(2024, 4, 2), found.EXADMDATE)
        Assert.Equal(1, found.AssRoomDtoList.Count)
        ' The room description is looked up in roomtype by the room code ICU.
        Assert.Equal("INTENSIVE CARE", found.AssRoomDtoList(0).AssessmentRoomDet)
        Assert.Equal(6000.0, found.AssRoomDtoList(0).TotalAmount)
        Assert.Equal(2, found.AssRoomDtoList(0).AssessmentRoomDays)
    End Sub

    <Fact>
    Public Sub AdmissionRequestIsNumberedAndKeptWithTheAssessment()
        TestDb.StartPage()
        TestDb.Empty("patientassessment", "ass_surgery", "ass_investigations", "ass_rooms", "bedshiftrequest", "visitreqmast")
        ' The prefix is "01" followed by the year Mod 100, formatted with two digits so a leading
        ' zero is kept. For example, a remainder of 5 gives 0105.
        Dim prefix = "01" & (Date.Today.Year Mod 100).ToString("00")
        ' The seeded request 000007 belongs to another patient. It sets the counter so the new
        ' request is expected as 000008.
        TestDb.Exec("INSERT INTO visitreqmast (vrq_slno, pt_no) VALUES ($1, 'P0009')", prefix & "000007")
        ' REQDOCODE and DOCODE fill different columns: the assertions expect do_code D002 from
        ' REQDOCODE and vrc_reqby D001 from DOCODE.
        Dim assessment As New PAssessmentDto With {
            .Pt_No = "P0001", .DOCODE = "D001", .REQDOCODE = "D002", .ADMN = True, .ADMNREMARKS = "ADMIT FOR SURGERY",
            .EXADMDATE = New Date(2024, 4, 2), .ASMTDATE = New Date(2024, 3, 30), .UserCode = "ADMN"}

        Dim saved = New PAssessmentBLL().Save(assessment)

        Assert.Equal(prefix & "000008", saved.ADMNSLNO)
        Dim request = TestDb.Rows("SELECT pt_no, do_code, vrc_reqby, vrc_remarks, vsc_type, vrd_visitdate, vrc_mhcode FROM visitreqmast WHERE vrq_slno = $1", saved.ADMNSLNO).Rows(0)
        ' vsc_type A and hospital 01 are not on the DTO but are expected on the request row.
        Assert.Equal({"P0001", "D002", "D001", "ADMIT FOR SURGERY", "A", "01"}, {request("pt_no"), request("do_code"), request("vrc_reqby"), request("vrc_remarks"), request("vsc_type"), request("vrc_mhcode")})
        Assert.Equal(New Date(2024, 4, 2), request("vrd_visitdate"))
        ' The assessment row keeps the request number in pac_vrq_slno, which links the two.
        Assert.Equal(saved.ADMNSLNO, TestDb.Rows("SELECT pac_vrq_slno FROM patientassessment WHERE pt_no = 'P0001'").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub SurgeryAmountKeepsFeesAndConsumablesWithoutSchemeOrPriceRows()
        TestDb.StartPage()
        ' The scheme and price-detail tables are emptied, so the amount can come only from the
        ' plain operation, fee and product rows.
        TestDb.Empty("surdetl", "surdetlscheme", "suroperation", "suroperationscheme", "surgeonfee", "ipsurothr", "schemeip", "prodescription", "prodescription_multi", "prdescdetl")
        TestDb.Exec("INSERT INTO suroperation (sr_code, rc_code, src_mhcode, srn_amount) VALUES ('SR1', 'GEN', '01', 10000)")
        TestDb.Exec("INSERT INTO surgeonfee (sr_code, rc_code, src_mhcode, srn_chiefper) VALUES ('SR1', 'GEN', '01', 20)")
        ' The consumable row has srn_operper 0 and srn_qty 2. It is priced from prodescription at
        ' 150, giving 300.
        TestDb.Exec("INSERT INTO ipsurothr (sr_code, rc_code, pd_code, srn_operper, srn_qty) VALUES ('SR1', 'GEN', 'PD1', 0, 2)")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdn_amount) VALUES ('PD1', 150)")
        ' This row links product PD1 to hospital 01, the hospital both calls below ask for.
        TestDb.Exec("INSERT INTO prodescription_multi (pd_code, mh_code) VALUES ('PD1', '01')")

        ' Operation 10000, chief surgeon 20% of it, and two consumables at the product price of 150.
        Assert.Equal(12300D, CDec(New PAssessmentBLL().GetSurgeryAmt("SR1", "GEN", "SC1", "01").Rows(0)("AMT")))
        ' Total: 10000 + 2000 + 300 = 12300. With an empty scheme code the result is the same as
        ' with SC1, since no scheme rows exist.
        Assert.Equal(12300D, CDec(New PAssessmentBLL().GetSurgeryAmt("SR1", "GEN", "", "01").Rows(0)("AMT")))
    End Sub

    <Fact>
    Public Sub AmountInWordsKeepsPaiseOnlyAmountsAndHundredsOfCrores()
        TestDb.StartPage()
        TestDb.Empty("hospital")
        ' Both expected phrases use the currency word Rupees and the coin word Paise stored on
        ' this hospital row.
        TestDb.Exec("INSERT INTO hospital (ho_code, currancy, coinnotation) VALUES ('01', 'Rupees', 'Paise')")

        ' Although 0.75 has no whole part, the words still begin with Zero Rupees and keep the
        ' paise.
        Assert.Equal("Zero Rupees and Seventy Five Paise Only", New PAssessmentBLL().NumberToWords(0.75D))
        ' 1000000005 is 100 crore and 5, a crore being 10,000,000. The expected text has no
        ' currency words and ends in a trailing space.
        Assert.Equal("One Hundred Crore Five ", New PAssessmentBLL().NumberToWords(1000000005D))
    End Sub

End Class
