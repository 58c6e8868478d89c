' Exercises BloodBankBLL against the shared test database: each fact opens a page with
' TestDb.StartPage, empties the tables it reads or writes, seeds rows with TestDb.Exec, calls
' BloodBankBLL and reads back stored rows with TestDb.Rows. Because every fact shares one
' database, each must empty its tables before seeding, and in that order, or rows from an earlier
' fact would change the ids and counts checked. PutMasters, Donor and Answers supply the common
' registration setup for the donor and screening facts. Ids the BLL generates are checked by their
' values, so the seeded counters and existing rows decide every expected number.
Imports System.Collections.Generic
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' BloodBankBLL.InsertBloodBankDonors (editCode "0") registers a donor in DONORLIST under the
''' hospital's next donor id, with the questionnaire answers in COMMONCHECKLISTDATA;
''' GetDonorDetailsWithID shows the donor. With yearly donor ids the id is prefix, year and the
''' year's next number. InsertBloodRequisition saves a request with its components in order.
''' A segment number in stock is reported taken; GetCrossMatchedComponents counts a request's
''' crossmatched components into one line. Cross-matched bags go back to stock or out without a time
''' of action; edits of a cross match, of one supplier stock component and of a donation write what
''' they name; a rescreening discards a bag whose stock has no bleed code. InsertScreeningTestInfo
''' saves and edits a donor's screening with its remarks as written and gives the donor the blood group.
''' UpdateBleedingAsInactive maps the infections to the bleeding's screening only when diseases come from the master.
''' </summary>
Public Class BloodBankBLLTests

    ''' <summary>
    ''' Seeds the masters and counters that donor registration reads; the yearly argument becomes
    ''' blc_donoridyearly, so "N" gives plain ids and "Y" gives prefixed yearly ids from the counter
    ''' row below.
    ''' </summary>
    Private Sub PutMasters(ByVal yearly As String)
        ' Emptied first so the lookups in GetDonorDetailsWithID meet only the rows seeded here and
        ' the next donor id depends only on donor 7 and the counter of 40.
        TestDb.Empty("donorlist", "commonchecklistdata", "bloodbankparameter", "lastslnobloodyearly", "salutation", "blooddonortypes", "bloodbankcamps",
                     "users", "nationality", "occupation", "relation", "bloodgroup", "state")
        TestDb.Exec("INSERT INTO bloodbankparameter (blc_donoridyearly, blc_donoridprefix) VALUES ($1, 'M')", yearly)
        ' The year comes from Date.Now, so the counter row matches whatever year the fact runs in,
        ' the same year the BLL uses to build a yearly id.
        TestDb.Exec("INSERT INTO lastslnobloodyearly (lnc_module, lnc_trans, mh_code, la_year, lan_lastslno) VALUES ('BLD', 'BDR', '01', $1, 40)", Date.Now.Year.ToString()) ' the old donor below takes 41
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MR', 'Mr.')")
        TestDb.Exec("INSERT INTO blooddonortypes (bdtc_code, bdtc_name) VALUES ('V', 'VOLUNTARY')")
        TestDb.Exec("INSERT INTO users (us_code, usc_alias) VALUES ('ADMN', 'ADM')")
        TestDb.Exec("INSERT INTO relation (re_code, rec_desc) VALUES ('BR', 'BROTHER')")
        TestDb.Exec("INSERT INTO bloodgroup (bg_code, bgc_alias) VALUES ('B+', 'B Positive')")
        ' Donor 7 is the one existing donor: the plain-id fact expects the new donor to get 8, and
        ' the screening fact later gives donor 7 its blood group.
        TestDb.Exec("INSERT INTO donorlist (dnc_code, dnc_name, mh_code, sa_code, dnc_donortype, dnc_usercode, dnc_status) VALUES ('7', 'OLD DONOR', '01', 'MR', 'V', 'ADMN', 'Y')")
    End Sub

    ''' <summary>
    ''' Coded values here come back decoded by GetDonorDetailsWithID: gender M as Male, Married M as
    ''' Married, RH type P as Positive, type V as Voluntary through blooddonortypes, relation BR as
    ''' BROTHER through relation.
    ''' </summary>
    Private Function Donor() As BloodBankDonorDto
        Return New BloodBankDonorDto With {.RegDate = New Date(2024, 6, 5), .DonorType = "V", .Salution = "MR", .DonorName = "SURESH BABU", .Gender = "M",
            .DOB = New Date(1990, 4, 12), .age = 34, .Address1 = "KOCHI", .Married = "M"c, .RelationStatus = "N"c, .Relation = "BR", .PatientStatus = "N"c,
            .Mobile = "9847000003", .Weight = 68, .BloodGroup = "B+", .NameBloodGroup = "B", .RHtypeBloodGroup = "P", .User = "ADMN"}
    End Function

    ''' <summary>
    ''' Two questionnaire answers with serials 1 and 2; the yes-text of serial 2 is what the first
    ''' fact finds stored in ccc_yesans.
    ''' </summary>
    Private Function Answers() As List(Of BloodBankDonorQuestionnaire)
        Return New List(Of BloodBankDonorQuestionnaire) From {
            New BloodBankDonorQuestionnaire With {.CCN_SLNO = 1, .ModuleCode = "BB", .CCC_ANSWER = "N", .CCC_YESANS = "", .CCC_NOANS = "NO RECENT ILLNESS", .UserCode = "ADMN"},
            New BloodBankDonorQuestionnaire With {.CCN_SLNO = 2, .ModuleCode = "BB", .CCC_ANSWER = "Y", .CCC_YESANS = "TATTOO 2019", .CCC_NOANS = "", .UserCode = "ADMN"}}
    End Function

    <Fact>
    Public Sub DonorIsRegisteredUnderTheNextIdAndShown()
        TestDb.StartPage()
        PutMasters("N")

        ' Edit code "0" means a new donor; the donor and the two answers are saved under hospital
        ' 01.
        Dim saved = New BloodBankBLL().InsertBloodBankDonors(Donor(), "0", Answers(), "01")
        ' With plain ids the new donor is expected as "8", one past the seeded donor 7.
        Dim shown As DataTable = New BloodBankBLL().GetDonorDetailsWithID("8", "01")

        Assert.True(saved)
        Assert.Equal(1, shown.Rows.Count)
        ' The name is saved in capitals but shown in title case.
        Assert.Equal("Suresh Babu", shown.Rows(0)("DONOR"))
        ' Date of birth is shown as day/month/year with two-digit day and month.
        Assert.Equal("12/04/1990", shown.Rows(0)("DOB"))
        Assert.Equal("Male", shown.Rows(0)("GENDER"))
        Assert.Equal("Married", shown.Rows(0)("MARIATIALSTAT"))
        Assert.Equal("Positive", shown.Rows(0)("polarity"))
        Assert.Equal("B Positive", shown.Rows(0)("BG"))
        Assert.Equal("BROTHER", shown.Rows(0)("RELATIONNAME"))
        Assert.Equal("Voluntary", shown.Rows(0)("DONORTYPE"))
        Assert.Equal("TATTOO 2019", TestDb.Rows("SELECT ccc_yesans FROM commonchecklistdata WHERE dnc_code = '8' AND ccn_slno = 2").Rows(0)(0))
        ' Both answers are stored against donor 8 and hospital 01, so the answers take the new
        ' donor's id.
        Assert.Equal(2L, TestDb.Rows("SELECT count(*) FROM commonchecklistdata WHERE dnc_code = '8' AND mh_code = '01'").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub YearlyDonorIdsCarryThePrefixAndTheYearsNextNumber()
        TestDb.StartPage()
        PutMasters("Y")

        Assert.True(New BloodBankBLL().InsertBloodBankDonors(Donor(), "0", Answers(), "01"))

        ' Yearly id is the prefix M, the two-digit year and the next counter value padded to four
        ' digits: counter 40, the old donor having taken 41, leaves 0042 for the new donor.
        Dim id = "M" & Date.Now.ToString("yy") & "0042"
        Assert.Equal("SURESH BABU", TestDb.Rows("SELECT dnc_name FROM donorlist WHERE dnc_code = $1", id).Rows(0)(0))
    End Sub

    <Fact>
    Public Sub CrossMatchReservationAndBulkSaleTakeTheYearsNextSerials()
        TestDb.StartPage()
        TestDb.Empty("bloodcrsmatchreservation", "bloodcomponentstockdetail", "bloodbulksalemast", "bloodbulksaledetl")
        ' Serials here are the current year, then 01, the hospital code both DTOs carry, then six
        ' digits.
        Dim y = Date.Now.Year & "01"
        ' An existing reservation at serial 000002 makes the next reservation 000003; the bulk
        ' sale tables stay empty, so the sale starts at 000001.
        TestDb.Exec("INSERT INTO bloodcrsmatchreservation (brc_slno, pt_no, bsc_bagno) VALUES ($1, 'P0009', 'BAG9')", y & "000002")
        Dim reservation As New BBCrossMatchReservationDto With {.PatientNo = "P0001", .BscBagNo = "BAG1", .BrCode = "BR1", .UserCode = "ADMN", .MHCode = "01"}
        Dim sale As New BloodBankBulkSaleDTO With {.EntDate = Date.Today, .SuCode = "SU1", .MultiHospitalCode = "01", .UserCode = "ADMN",
            .BagItemDetails = New List(Of BloodBankBulkSaleDetailDTO) From {New BloodBankBulkSaleDetailDTO With {.BagNo = "BAG2"}}}

        ' SaveCrossMatchMarking returns the mode it was given and writes the new serial back into
        ' the reservation DTO, which is read below.
        Assert.Equal("S"c, New BloodBankBLL().SaveCrossMatchMarking(reservation, "S"c))
        Assert.True(CBool(New BloodBankBLL().SaveBulkSale(sale, "S")))
        Assert.Equal(y & "000003", reservation.BrcSlNo)
        Assert.Equal(y & "000001", TestDb.Rows("SELECT bsc_slno FROM bloodbulksaledetl WHERE bsc_bagno = 'BAG2'").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub BloodRequisitionIsSavedWithItsComponentsInOrder()
        TestDb.StartPage()
        TestDb.Empty("bloodrequesthdr", "bloodrequestdtl")
        Dim request As New BloodBankBloodRequestDto With {.Patient = "P0001", .BloodGroup = "B+", .IPNO = "IP1", .RequestedDoctor = "D001", .User = "ADMN",
            .PreTransfuse = "N"c, .ReasonPreTransfuse = "N"c, .PregHO = "N"c, .Emergency = "Y"c, .RequestType = "R"c, .GroupTestLab = "N"c, .SampleCollected = "Y"c,
            .RequestedDT = New DateTime(2024, 3, 5, 9, 0, 0), .RequiredDT = New DateTime(2024, 3, 5, 14, 0, 0),
            .RequestedComponents = New List(Of BloodBankBloodRequestDETAILSDto) From {
                New BloodBankBloodRequestDETAILSDto With {.SortOrder = 1, .Component = "PRBC", .Type = "N", .Pints = 2},
                New BloodBankBloodRequestDETAILSDto With {.SortOrder = 2, .Component = "FFP", .Type = "N", .Pints = 1}}}

        ' An empty request code saves a new request; with the header table emptied, the returned
        ' code is "1".
        Assert.Equal("1", New BloodBankBLL().InsertBloodRequisition(request, "", "01"))

        Dim lines = TestDb.Rows("SELECT brd_sortorder, brd_component FROM bloodrequestdtl WHERE brd_brcode = '1' ORDER BY brd_sortorder")
        ' Sort orders come back as Decimal values, and ordering by them gives PRBC before FFP, the
        ' order the components were listed.
        Assert.Equal({1D, 2D}, {lines.Rows(0)(0), lines.Rows(1)(0)})
        Assert.Equal({"PRBC", "FFP"}, {lines.Rows(0)(1), lines.Rows(1)(1)})
    End Sub

    <Fact>
    Public Sub SegmentNumberInStockIsReportedTakenSaveUnderItsOwnBleed()
        TestDb.StartPage()
        TestDb.Empty("bloodcomponentstockheader", "bloodcomponentstockdetail")
        TestDb.Exec("INSERT INTO bloodcomponentstockheader (bcsh_processcode, bcsh_bleedcode) VALUES ('PC1', 'BL1')")
        TestDb.Exec("INSERT INTO bloodcomponentstockdetail (bcsd_headercode, bcsd_segmentno, mh_code) VALUES ('PC1', 'SEG1', '01')")
        Dim bll As New BloodBankBLL()

        ' Spaces around the segment number are trimmed before the lookup, so " SEG1 " finds the
        ' stored SEG1.
        Assert.Equal("Y", bll.ConfirmWhetherSegementNumExists(" SEG1 ", "01"))
        Assert.Equal("N", bll.ConfirmWhetherSegementNumExists("SEG2", "01"))
        ' Passing bleed code BL1 excludes the stock header of that bleed, so a segment already
        ' saved under its own bleed is not reported taken.
        Assert.Equal("N", bll.ConfirmWhetherSegementNumExists("SEG1", "01", "BL1"))
    End Sub

    <Fact>
    Public Sub CrossMatchedComponentsAreCountedIntoOneLine()
        TestDb.StartPage()
        TestDb.Empty("bloodbankcrossmatch", "bloodcomponent", "bloodrbctypes")
        TestDb.Exec("INSERT INTO bloodbankcrossmatch (bbcm_requestcode, bbcm_componentcode, bbcm_componenttype, bbcm_bagno, mh_code) VALUES " &
                    "('1', 'R001', 'LR', 'BAG1', '01'), ('1', 'R001', 'LR', 'BAG2', '01'), ('1', 'F001', NULL, 'BAG3', '01'), ('2', 'F001', NULL, 'BAG4', '01')")
        TestDb.Exec("INSERT INTO bloodcomponent (bc_code, bcc_componentname) VALUES ('R001', 'PRBC'), ('F001', 'FFP')")
        TestDb.Exec("INSERT INTO bloodrbctypes (brt_typecode, brt_typename) VALUES ('LR', 'LEUCOREDUCED')")

        ' Request 1 holds two PRBC bags and one FFP bag; request 2's FFP bag is left out. All
        ' components come in one row as "name - count" joined by commas.
        Dim components As DataTable = New BloodBankBLL().GetCrossMatchedComponents("1", "01")

        Assert.Equal(1, components.Rows.Count)
        ' The order of the joined parts is not fixed, so they are split and sorted before
        ' comparing.
        Assert.Equal({"FFP - 1", "PRBC - 2"}, CStr(components.Rows(0)("ComponentName")).Split(","c).OrderBy(Function(c) c).ToArray())
    End Sub

    <Fact>
    Public Sub NextWholeBloodBagNumberFollowsTheBagsTheBleedingsHold()
        TestDb.StartPage()
        TestDb.Empty("bloodbankbleedingdetails", "bloodscreeningtests")
        TestDb.Exec("INSERT INTO bloodbankbleedingdetails (bbbd_bleededcode, bbbd_bagno, mh_code) VALUES ('1', '00041', '01')")
        Dim bll As New BloodBankBLL()

        ' Next bag number is one past the highest stored, 00041 to 00042, kept at five digits.
        Dim first = bll.GetNextWholeBloodBagNo("01")
        ' Code 0 saves a new bleeding with the bag just issued, so the next call must move past
        ' it.
        Assert.True(bll.InsertBleedingInfo(New BloodBankBleedingInfoDto With {.ScreeningCode = "S2", .DonorID = "7", .BloodBagNo = first, .BleededDate = Now, .User = "ADMN"},
                                           0, New ReagentConsumptionDto(), "01"))

        Assert.Equal({"00042", "00043"}, {first, bll.GetNextWholeBloodBagNo("01")})
    End Sub

    <Fact>
    Public Sub CrossMatchedBagsGoBackToStockOrOutWithoutATimeOfActionInTheirOwnHospital()
        TestDb.StartPage()
        TestDb.Empty("bloodcomponentstockdetail", "bloodbankcrossmatch", "crossmatchedbagret", "bloodrequesthdr", "bloodbankparameter")
        TestDb.Exec("INSERT INTO bloodcomponentstockdetail (bcsd_finalbagno, mh_code, bcsd_issuedstatus) VALUES ('BAG1', '01', 'A'), ('BAG2', '01', 'A'), ('BAG2', '02', 'A')")
        TestDb.Exec("INSERT INTO bloodbankcrossmatch (bbcm_crossmatchcode, bbcm_requestcode, bbcm_bagno, mh_code) VALUES ('1', '1', 'BAG1', '01'), ('2', '1', 'BAG2', '01')")
        Dim status As New BloodBankCrossMatchedBagsStatusDto With {.RequestCode = "1", .EndRequest = "T", .ListForStatusUpdation = New List(Of BloodBankCrossMatchedBagsStatusDetailsDto) From {
            New BloodBankCrossMatchedBagsStatusDetailsDto With {.RequestCode = "1", .BagNo = "BAG1", .ReturnStock = "T"},
            New BloodBankCrossMatchedBagsStatusDetailsDto With {.RequestCode = "1", .BagNo = "BAG2", .Issue = "T"}}}

        ' EndRequest "T" with one bag returned and one issued, both for request 1 in hospital 01.
        Assert.True(New BloodBankBLL().UpdateCrossMatchedBagStatus(status, "01"))

        Dim stock = TestDb.Rows("SELECT bcsd_issuedstatus FROM bloodcomponentstockdetail ORDER BY bcsd_finalbagno, mh_code")
        ' Rows sort by bag then hospital: BAG1 returned to stock becomes N, BAG2 issued in 01
        ' becomes Y, and BAG2 of hospital 02 keeps A.
        Assert.Equal({"N", "Y", "A"}, {stock.Rows(0)(0), stock.Rows(1)(0), stock.Rows(2)(0)})
    End Sub

    <Fact>
    Public Sub EditedCrossMatchEntryTakesItsNewProcessedDate()
        TestDb.StartPage()
        TestDb.Empty("bloodbankcrossmatch")
        TestDb.Exec("INSERT INTO bloodbankcrossmatch (bbcm_crossmatchcode, bbcm_requestcode, bbcm_bagno, bbcm_processeddate, mh_code) VALUES ('5', '1', 'BAG1', '2024-03-01', '01')")
        Dim entry As New BloodBankCrossMatchEntryDto With {.SalineMajor = "COMPATIBLE", .ProcessedDate = New Date(2024, 3, 5), .ProcessedBy = "LT1"}

        ' Code "5" names the existing cross match, so this edits that row rather than adding one.
        Assert.True(New BloodBankBLL().InsertCrossMatchEntry(entry, "5", "01"))

        ' Only the date part is compared, so any time the stored column carries is ignored.
        Assert.Equal(New Date(2024, 3, 5), CDate(TestDb.Rows("SELECT bbcm_processeddate FROM bloodbankcrossmatch").Rows(0)(0)).Date)
    End Sub

    <Fact>
    Public Sub EditingOneComponentOfASupplierStockLeavesTheOthers()
        TestDb.StartPage()
        TestDb.Empty("donorlist", "bloodbankbleedingdetails", "bloodcomponentstockdetail")
        TestDb.Exec("INSERT INTO bloodcomponentstockdetail (bcsd_headercode, bcsd_finalbagno, bcsd_bloodvolume, mh_code) VALUES ('5', 'C1', '250', '01'), ('5', 'C2', '250', '01')")
        Dim stock As New BloodBankComponentSeperationHEADERDto With {.BleedCode = "", .ProcessBy = "", .ComponentList = New List(Of BloodBankComponentSeperationDETAILDto) From {
            New BloodBankComponentSeperationDETAILDto With {.FinalBagNo_org = "C1", .BloodVolume = 200, .ExpiryDate = Date.Today, .BleededDate = Date.Today, .editmode = "1"}}}

        ' Header code "5" with editmode "1" on C1 edits just that component; C2 of the same header
        ' is not in the list.
        Assert.True(CBool(New BloodBankBLL().InsertBloodComponentsSeperated(stock, "5", "BS", MHCODE:="01")))

        Dim volumes = TestDb.Rows("SELECT bcsd_bloodvolume FROM bloodcomponentstockdetail ORDER BY bcsd_finalbagno")
        ' Volumes are stored as text, so 200 and 250 are compared as strings.
        Assert.Equal({"200", "250"}, {volumes.Rows(0)(0), volumes.Rows(1)(0)})
    End Sub

    <Fact>
    Public Sub EditedDonationStaysLinkedToItsScreening()
        TestDb.StartPage()
        TestDb.Empty("bloodbankbleedingdetails", "bloodscreeningtests")
        TestDb.Exec("INSERT INTO bloodbankbleedingdetails (bbbd_bleededcode, bbbd_bagno, mh_code) VALUES ('5', '00041', '01')")
        TestDb.Exec("INSERT INTO bloodscreeningtests (bst_code, bst_bleedingcode, mh_code) VALUES ('S5', '5', '01')")

        ' Code 5 edits bleeding 5; the check below shows screening S5 still points to bleeding 5
        ' afterwards.
        Assert.True(New BloodBankBLL().InsertBleedingInfo(New BloodBankBleedingInfoDto With {.ScreeningCode = "S5", .DonorID = "7", .BloodBagNo = "00041", .BleededDate = Now, .User = "ADMN"},
                                                         5, New ReagentConsumptionDto(), "01"))

        Assert.Equal("5", TestDb.Rows("SELECT bst_bleedingcode FROM bloodscreeningtests").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub BagOfAStockWithoutBleedCodeIsDiscardedOnRescreening()
        TestDb.StartPage()
        TestDb.Empty("bloodcomponentstockheader", "bloodcomponentstockdetail", "bloodbankrescreening")
        TestDb.Exec("INSERT INTO bloodcomponentstockheader (bcsh_processcode, mh_code) VALUES ('PC1', '01')")
        TestDb.Exec("INSERT INTO bloodcomponentstockdetail (bcsd_headercode, bcsd_finalbagno, bcsd_issuedstatus, mh_code) VALUES ('PC1', 'C1', 'N', '01')")

        ' The stock header PC1 has no bleed code; rescreening bag C1 with status U sets the bag's
        ' issued status to U.
        Assert.True(New BloodBankBLL().InsertReScreeningInfo(New BloodBankReScreeningDto With {.BagNo = "C1", .ScreenDate = Date.Today, .User = "ADMN", .ScreenedStatus = "U"}, "", "01"))

        Assert.Equal("U", TestDb.Rows("SELECT bcsd_issuedstatus FROM bloodcomponentstockdetail").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub ScreeningIsSavedAndEditedWithAnApostropheInItsRemarksAndReason()
        TestDb.StartPage()
        PutMasters("N")
        TestDb.Empty("bloodscreeningtests", "bbscreendiseasesmap")
        ' Diseases are off the master for the first two saves, so no disease map rows are written
        ' then.
        TestDb.Exec("UPDATE bloodbankparameter SET bsc_diseasefrommaster = 'N'")
        Dim screening As New BloodBankScreeningTestDto With {.DonorID = "7", .WeightONScreening = "68", .MaxBloodDrown = 450, .HemoglobinLevel = 14,
            .RecommendedStatus = "Y", .LabTech = "LT1", .ScreeningDate = New Date(2024, 6, 5), .Remarks = "Donor's arm bruised", .User = "ADMN",
            .BloodGroup = "B+", .NameBloodGroup = "B", .RHtypeBloodGroup = "P"}
        Dim bll As New BloodBankBLL()

        ' Mode 0 saves a new screening; with the table emptied, it gets code 1, which the edits
        ' below change.
        Assert.True(bll.InsertScreeningTestInfo(screening, 0, "01"))
        screening.Remarks = "Donor's weight rechecked"
        screening.Reason = "Doctor's advice"
        ' Mode 1 edits screening 1; the apostrophes must be stored as written in both remarks and
        ' reason.
        Assert.True(bll.InsertScreeningTestInfo(screening, 1, "01"))
        TestDb.Exec("UPDATE bloodbankparameter SET bsc_diseasefrommaster = 'Y'")
        screening.InfNames = New List(Of BloodInfectionDTO) From {New BloodInfectionDTO With {.BIC_CODE = "HBV"}}
        ' With diseases from the master, the infection list is mapped to screening 1 in
        ' bbscreendiseasesmap.
        Assert.True(bll.InsertScreeningTestInfo(screening, 1, "01"))

        Dim saved = TestDb.Rows("SELECT bst_remarks, bst_reason, bst_donorid, mh_code FROM bloodscreeningtests WHERE bst_code = '1'").Rows(0)
        Assert.Equal({"Donor's weight rechecked", "Doctor's advice", "7", "01"}, saved.ItemArray)
        ' Saving the screening also gives donor 7 the screening's blood group.
        Assert.Equal("B+", TestDb.Rows("SELECT dnc_group FROM donorlist WHERE dnc_code = '7'").Rows(0)(0))
        Assert.Equal("HBV", TestDb.Rows("SELECT bic_code FROM bbscreendiseasesmap WHERE bst_code = '1'").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub BleedingMarkedInactiveMapsItsInfectionsToItsScreeningOnlyWhenDiseasesComeFromTheMaster()
        TestDb.StartPage()
        TestDb.Empty("bloodbankbleedingdetails", "bloodscreeningtests", "bbscreendiseasesmap", "bloodbankparameter")
        TestDb.Exec("INSERT INTO bloodbankbleedingdetails (bbbd_bleededcode, bbbd_bagno, mh_code) VALUES ('5', '00041', '01')")
        TestDb.Exec("INSERT INTO bloodscreeningtests (bst_code, bst_bleedingcode, mh_code) VALUES ('S5', '5', '01')")
        TestDb.Exec("INSERT INTO bloodbankparameter (bsc_diseasefrommaster) VALUES ('N')")
        Dim infections As New BloodBankBloodInfectionsDto With {.HBSAG = "Y", .InfectNames = New List(Of BloodInfectionamesDTO) From {New BloodInfectionamesDTO With {.BIC_CODE = "HBV"}}}
        Dim bll As New BloodBankBLL()

        ' With the parameter at N, this call writes no disease map row; the count of 1 below
        ' depends on that.
        Assert.True(bll.UpdateBleedingAsInactive("5", infections, "01"))
        TestDb.Exec("UPDATE bloodbankparameter SET bsc_diseasefrommaster = 'Y'")
        ' With the parameter at Y, HBV is mapped to S5, the screening whose bleeding code is 5.
        Assert.True(bll.UpdateBleedingAsInactive("5", infections, "01"))

        Dim map = TestDb.Rows("SELECT bst_code, bic_code FROM bbscreendiseasesmap")
        Assert.Equal(1, map.Rows.Count)
        Assert.Equal({"S5", "HBV"}, map.Rows(0).ItemArray)
        ' The HBsAg flag from the infections DTO is written to the screening of bleeding 5.
        Assert.Equal("Y", TestDb.Rows("SELECT bst_hbsag FROM bloodscreeningtests").Rows(0)(0))
    End Sub

End Class
