' Exercises IpDischargeBillBLL against a test database. Each fact first calls TestDb.StartPage,
' clears the tables it touches with TestDb.Empty and seeds rows with TestDb.Exec. It then calls
' the business methods and checks their results, either from the returned DataTables or by reading
' tables directly through TestDb.Rows. Bill and PutAdmission are built to fit each other:
' PutAdmission seeds admission IP1 and Bill builds the matching DTO, so every fact that calls
' save_disbill calls PutAdmission first. Facts that rename a table put its name back in a Finally
' block, even when an assertion fails.
Imports System.Collections.Generic
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' IpDischargeBillBLL.GET_IPNO finds the patient's admission still to be billed; save_disbill
''' prepares an inpatient's discharge bill (DISBILLMAST and one DISBILLDETL line per category,
''' numbered by GEN_DISCHARGE_SLNO / GEN_DIS_BILLNO), links the admission's bills to it and marks
''' the admission billed; GetSearchData reads the bill back by category. A second bill for an
''' admission already billed is refused.
''' SaveCoveredAllProcedures puts the undischarged charges on the scheme, ApplyFullDiscount discounts
''' one kind of them, and an insurance change reaches the charges and the room rent.
''' GetPatientRommRentDays and GetPatientRommRentAmount: a held bed's days to today and its rent.
''' </summary>
Public Class IpDischargeBillBLLTests

    ''' <summary>
    ''' Builds a discharge bill for IP1 whose header agrees with its two lines: gross 7000 is room
    ''' 5000 plus service 2000, and net 6500 is 7000 less the 500 discount carried on the RM line.
    ''' All amounts are strings, which is how the DTO carries them.
    ''' </summary>
    Private Function Bill() As DischargebillDto
        Dim dto As New DischargebillDto With {.IP_NO = "IP1", .PT_NO = "P1", .DO_CODE = "DR1", .DMC_CACR = "C", .DMN_NETAMT = "6500", .DMN_GROSS = "7000", .DMN_DISCOUNT = "500"}
        dto.disbilldetlist.Add(New DischargebilldetlDto With {.PC_CODE = "RM", .DSN_ROOM = "5000", .DSN_VISIT = "0", .DSN_SERVICE = "0", .DSN_SURGERY = "0", .DSN_NURSING = "0", .DSN_OTHER = "0", .DSN_DISCOUNT = "500"})
        dto.disbilldetlist.Add(New DischargebilldetlDto With {.PC_CODE = "LB", .DSN_ROOM = "0", .DSN_VISIT = "0", .DSN_SERVICE = "2000", .DSN_SURGERY = "0", .DSN_NURSING = "0", .DSN_OTHER = "0", .DSN_DISCOUNT = "0"})
        Return dto
    End Function

    ''' <summary>
    ''' Seeds one admission IP1 for patient P1 with two bills, B1 live and B2 cancelled ('Y'), so
    ''' facts can check that only the live bill is linked to the discharge bill. The pcn_order
    ''' values put ROOM RENT before LABORATORY, the order GetSearchData is expected to return.
    ''' </summary>
    Private Sub PutAdmission()
        TestDb.StartPage()
        TestDb.Empty("hospital", "ipadmiss", "disbillmast", "disbilldetl", "disroomdetl", "disrmrentdetl", "opbilladv", "patsurgery", "pbillmast", "billmast", "patvisit", "patservice",
                     "patinsurance", "procategory", "disbillheadmast", "disbillheaddetl", "customer", "doctor", "opparam", "opparam_multi", "disbillpayeealloc", "packagemaster")
        TestDb.Exec("INSERT INTO hospital (ho_code, hon_fmonth) VALUES ('01', 4)")
        TestDb.Exec("INSERT INTO ipadmiss (ip_no, pt_no, do_code) VALUES ('IP1', 'P1', 'DR1')")
        TestDb.Exec("INSERT INTO billmast (bmc_slno, ip_no, bmc_cacr, bmc_cancel) VALUES ('B1', 'IP1', 'I', 'N'), ('B2', 'IP1', 'I', 'Y')")
        TestDb.Exec("INSERT INTO procategory (pc_code, pcc_desc, pcn_order) VALUES ('RM', 'ROOM RENT', 1), ('LB', 'LABORATORY', 2)")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('DR1', 'MEERA NAIR')")
    End Sub

    <Fact>
    Public Sub DischargeBillIsWrittenAndReadBackByCategory()
        PutAdmission()
        ' IP0 already carries a discharge bill number (D0), so the lookup below must pass over it
        ' and answer IP1.
        TestDb.Exec("INSERT INTO ipadmiss (ip_no, pt_no, ipd_date, dmc_slno) VALUES ('IP0', 'P1', '2023-01-05', 'D0')")
        Assert.Equal("IP1", New IpDischargeBillBLL().GET_IPNO("P1"))

        Dim slno As String = New IpDischargeBillBLL().save_disbill(Bill(), New List(Of RoomRentdetlDto), New List(Of RoomRentdetlDto))

        ' On freshly emptied tables the first serial expected is the current year followed by
        ' "01000001".
        Assert.Equal(Date.Now.Year & "01000001", slno)
        Dim lines = New IpDischargeBillBLL().GetSearchData(slno).Rows.Cast(Of DataRow).ToArray()
        Assert.Equal({"ROOM RENT", "LABORATORY"}, lines.Select(Function(r) CStr(r("Pcc_Desc"))).ToArray())
        Assert.Equal({5000D, 2000D}, lines.Select(Function(r) CDec(r("Gross"))).ToArray())
        Assert.Equal(500D, CDec(lines(0)("Dsn_Discount")))
        ' The first bill number expected is C000001; the DTO's DMC_CACR is "C".
        Assert.Equal("C000001", lines(0)("Dm_No"))
        Assert.Equal(6500D, CDec(lines(0)("Dmn_Netamt")))
        Assert.Equal("MEERA NAIR", lines(0)("Doc_Name"))
        ' After saving, the admission's status must read DBC.
        Assert.Equal("DBC", TestDb.Rows("SELECT ipc_curstatus FROM ipadmiss WHERE ip_no = 'IP1'").Rows(0)(0))
        ' Only the live bill B1 is stamped with the new serial. The cancelled B2 keeps a null
        ' dmc_slno, which is mapped to Nothing so the array compare works.
        Assert.Equal({slno, Nothing}, TestDb.Rows("SELECT dmc_slno FROM billmast ORDER BY bmc_slno").Rows.Cast(Of DataRow).Select(Function(r) If(IsDBNull(r(0)), Nothing, CStr(r(0)))).ToArray())
        ' With IP1 now billed and IP0 billed before, no admission is left to bill and the lookup
        ' answers "".
        Assert.Equal("", New IpDischargeBillBLL().GET_IPNO("P1"))
    End Sub

    <Fact>
    Public Sub PrintedLineWithAChargeLeftEmptyKeepsTheGrossAndNetOfItsOtherCharges()
        PutAdmission()
        ' SearchResult is given a salutation for the admission and an ipparam row with
        ' ipc_taxwithslab 'N'.
        TestDb.Empty("salutation", "ipparam")
        TestDb.Exec("UPDATE ipadmiss SET sa_code = 'MR'")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_desc) VALUES ('MR', 'Mr')")
        TestDb.Exec("INSERT INTO ipparam (mh_code, ipc_taxwithslab) VALUES ('01', 'N')")
        Dim dto = Bill()
        ' Leaves the RM line's visit charge null. The printed RM line must still show gross 5000
        ' and net 5000 - 500 = 4500, not a null.
        dto.disbilldetlist(0).DSN_VISIT = Nothing
        Dim slno As String = New IpDischargeBillBLL().save_disbill(dto, New List(Of RoomRentdetlDto), New List(Of RoomRentdetlDto))

        Dim room = New IpDischargeBillBLL().SearchResult(slno).Rows.Cast(Of DataRow).Single(Function(r) CStr(r("Pc_Code")) = "RM")

        Assert.Equal({5000D, 4500D}, {CDec(room("Gross")), CDec(room("Net"))})
    End Sub

    <Fact>
    Public Sub AdmissionAlreadyBilledIsRefused()
        PutAdmission()
        Call New IpDischargeBillBLL().save_disbill(Bill(), New List(Of RoomRentdetlDto), New List(Of RoomRentdetlDto))

        ' The refusal surfaces as an Exception whose InnerException carries the message, so the
        ' assertion reads InnerException.Message.
        Dim refused = Assert.Throws(Of Exception)(Function() New IpDischargeBillBLL().save_disbill(Bill(), New List(Of RoomRentdetlDto), New List(Of RoomRentdetlDto)))

        Assert.Equal("Discharge bill already prepared for this admission.", refused.InnerException.Message)
        ' The failed second attempt must leave no extra master row behind; the count stays at 1.
        Assert.Equal(1L, TestDb.Rows("SELECT count(*) FROM disbillmast").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub ChargesLeftEmptyCountAsZeroInTheBillAndServiceTotals()
        PutAdmission()
        TestDb.Empty("prodescription", "progroup")
        Dim dto = Bill()
        ' A null visit charge must count as 0, leaving the saved gross at 5000 for RM and 2000 for
        ' LB.
        dto.disbilldetlist(0).DSN_VISIT = Nothing
        Dim slno As String = New IpDischargeBillBLL().save_disbill(dto, New List(Of RoomRentdetlDto), New List(Of RoomRentdetlDto))
        TestDb.Exec("INSERT INTO progroup (pg_code, pc_code) VALUES ('PG1', 'LB')")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pg_code) VALUES ('XR', 'PG1')")
        ' The service row belongs to IP2, not IP1. It is a scheme ('Y') service of 1 × 800 with a
        ' co-payment of 80, so the expected split is COPAY 80 and non-insured 0.
        TestDb.Exec("INSERT INTO patservice (ip_no, pd_code, svn_qty, svn_rate, rpc_scheme, ip_copayment) VALUES ('IP2', 'XR', 1, 800, 'Y', 80)")

        Dim lines = New IpDischargeBillBLL().GetSearchData(slno).Rows.Cast(Of DataRow).ToArray()
        Dim service = New IpDischargeBillBLL().GET_SERVICEDATA("IP2").Rows.Cast(Of DataRow).Single()

        Assert.Equal({5000D, 2000D}, lines.Select(Function(r) CDec(r("Gross"))).ToArray())
        Assert.Equal({80D, 0D}, {CDec(service("COPAY")), CDec(service("NONINSURD"))})
    End Sub

    <Fact>
    Public Sub BillLinesAreTakenIntoThePackageAndItsApprovedAmountKept()
        TestDb.StartPage()
        TestDb.Empty("billmast", "billdetl", "refundbilldetl", "prodescription", "progroup", "procategory", "patient_packagedetl", "packagemaster")
        TestDb.Exec("INSERT INTO billmast (bmc_slno, ip_no, bmc_cacr) VALUES ('B1', 'IP1', 'I')")
        TestDb.Exec("INSERT INTO billdetl (bmc_slno, bmc_cnt, bm_no, bmd_date, pd_code, pdn_qty, pdn_rate) VALUES ('B1', '1', 'I0001', $1, 'CBC', 1, 300), ('B1', '2', 'I0001', $1, 'LFT', 1, 600)", Date.Today)
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc, pg_code) VALUES ('CBC', 'COMPLETE BLOOD COUNT', 'PG1'), ('LFT', 'LIVER FUNCTION TEST', 'PG1')")
        TestDb.Exec("INSERT INTO progroup (pg_code, pc_code, pgc_desc) VALUES ('PG1', 'PC1', 'BIOCHEMISTRY')")
        TestDb.Exec("INSERT INTO procategory (pc_code, pcc_desc) VALUES ('PC1', 'LABORATORY')")
        TestDb.Exec("INSERT INTO packagemaster (pk_code, pkc_desc) VALUES ('PK1', 'NORMAL DELIVERY')")
        TestDb.Exec("INSERT INTO patient_packagedetl (ip_no, pt_no, pk_code, pkn_amount) VALUES ('IP1', 'P1', 'PK1', 5000)")
        ' Only the CBC line of bill B1 is put into package PK1; LFT is left out to show that
        ' untouched lines keep an empty package code.
        Dim lines As New List(Of PatientPackageBillDto) From {New PatientPackageBillDto With {.Transtype = "BIL", .Billslno = "B1", .Billcnt = "1", .Itemcode = "CBC", .Pkcode = "PK1"}}

        ' The approved amount is 4500 and the package amount is 5200; the call answers the string
        ' "True", not a Boolean.
        Assert.Equal("True", New IpDischargeBillBLL().SavePatientPackageBillDetails(lines, "AS APPROVED", "PK1", 4500, "IP1", 5200))

        Dim billed = New IpDischargeBillBLL().GetPackageBillingDetails("IP1", "BIL").Rows.Cast(Of DataRow)
        Assert.Equal({"CBC:PK1", "LFT:"}, billed.OrderBy(Function(r) CStr(r("Itemcode"))).Select(Function(r) r("Itemcode") & ":" & r("Pk_Code")).ToArray())
        Dim package = New IpDischargeBillBLL().GetPatientPackageDetails("IP1", "DB").Rows.Cast(Of DataRow).Single()
        Assert.Equal({4500D, 5200D}, {CDec(package("Appamount")), CDec(package("Amount"))})
        ' No user code is passed to the save, yet the edit user read back is expected to be ADMN.
        Assert.Equal({"AS APPROVED", "ADMN"}, TestDb.Rows("SELECT pkc_remarks, edit_us_code FROM patient_packagedetl").Rows(0).ItemArray.Select(Function(v) CStr(v)).ToArray())
    End Sub

    <Fact>
    Public Sub ReleasingTheAdmissionsBillingLockPutsItBackToPending()
        TestDb.StartPage()
        TestDb.Empty("ipadmiss")
        ' The admission starts at PDD. Blocking moves it to DBP, and releasing must restore PDD
        ' and leave no web session id.
        TestDb.Exec("INSERT INTO ipadmiss (ip_no, pt_no, ipc_curstatus) VALUES ('IP1', 'P1', 'PDD')")
        Dim lock As New DischargebillDto With {.IP_NO = "IP1", .Trc_Eduscode = "ADMN"}
        Dim bll As New IpDischargeBillBLL()

        Assert.True(bll.InsertBlockDischargeBill(lock))
        Assert.Equal("DBP", TestDb.Rows("SELECT ipc_curstatus FROM ipadmiss").Rows(0)(0))
        Assert.True(bll.ReleaseLock(lock, ""))

        Assert.Equal({"PDD", ""}, TestDb.Rows("SELECT ipc_curstatus, coalesce(ipc_websessionid, '') FROM ipadmiss").Rows(0).ItemArray.Select(Function(v) CStr(v)).ToArray())
    End Sub

    <Fact>
    Public Sub PharmacyPrintTotalsCountOnlyTheListedBills()
        TestDb.StartPage()
        TestDb.Empty("pbillmast", "pbilldetl", "meddesc")
        ' Of the three pharmacy bills only PB1 should count: PB2 is cancelled ('Y') and PB3 has
        ' bmc_cacr 'C' rather than 'I'.
        TestDb.Exec("INSERT INTO pbillmast (bmc_slno, ip_no, do_code, bmc_cacr, bmc_cancel) VALUES ('PB1', 'IP1', 'DR1', 'I', 'N'), ('PB2', 'IP1', 'DR1', 'I', 'Y'), ('PB3', 'IP1', 'DR1', 'C', 'N')")
        TestDb.Exec("INSERT INTO pbilldetl (bmc_slno, it_code, bmd_date, bdn_qty, itn_mrp, bdn_amount, rpc_scheme) VALUES ('PB1', 'PCM', $1, 10, 2, 20, 'N'), ('PB2', 'PCM', $1, 5, 2, 10, 'N'), ('PB3', 'ORS', $1, 3, 10, 30, 'N')", Date.Today)
        TestDb.Exec("INSERT INTO meddesc (it_code, itc_desc) VALUES ('PCM', 'PARACETAMOL 500'), ('ORS', 'ORS SACHET')")

        Dim line = New IpDischargeBillBLL().GetPharmacyDetailedPrint("IP1").Rows.Cast(Of DataRow).Single()

        Assert.Equal("PARACETAMOL 500", line("ITC_DESC"))
        ' PB1's 10 × 2 = 20 is off-scheme ('N'), so all 20 is both non-insured and paid by the
        ' patient.
        Assert.Equal({20D, 20D}, {CDec(line("noninsured")), CDec(line("patpay"))})
    End Sub

    <Fact>
    Public Sub SurgeryPrintTakesEachDiscountOffThePatientShareOnceInDateOrder()
        TestDb.StartPage()
        TestDb.Empty("patsurgery", "patsurother", "patsurdetl", "surmast", "ipparam", "procategory", "prodescription")
        TestDb.Exec("INSERT INTO ipparam (mh_code, ipc_oper, ipc_ther) VALUES ('01', 'OP', 'TH')")
        TestDb.Exec("INSERT INTO procategory (pc_code, pcc_desc) VALUES ('OP', 'OPERATION'), ('TH', 'THEATRE')")
        TestDb.Exec("INSERT INTO surmast (sr_code, src_desc) VALUES ('SR1', 'APPENDECTOMY')")
        ' Operation 1000 less 100 gives 900 and theatre 500 less 50 gives 450. Both are
        ' off-scheme, so net, patient pay and non-insured agree.
        TestDb.Exec("INSERT INTO patsurgery (sr_slno, sr_code, ip_no, dmc_slno, srd_date, srn_operation, srn_operdis, srn_operscheme, srn_theater, srn_theardis, srn_therscheme) VALUES ('S1', 'SR1', 'IP1', 'D1', '2024-02-05', 1000, 100, 'N', 500, 50, 'N')")
        ' The kit is dated 2024-01-20, before the surgery's 2024-02-05, which is why it must come
        ' first. Its net is 100 - 10 = 90.
        TestDb.Exec("INSERT INTO patsurother (sr_slno, pd_code, srd_date, srn_qty, srn_rate, pdn_amount, srn_discount, rpc_scheme) VALUES ('S1', 'KIT', '2024-01-20', 1, 100, 90, 10, 'N')")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc) VALUES ('KIT', 'SUTURE KIT')")

        Dim lines = New IpDischargeBillBLL().SurgeryForDetailPrint("D1", "IP1", "").Rows.Cast(Of DataRow).ToArray()

        ' Descriptions come back in title case ("Suture Kit" from 'SUTURE KIT'), and each discount
        ' is taken off only once.
        Assert.Equal({"Suture Kit:90:90:90", "Operation:900:900:900", "Theatre:450:450:450"}, lines.Select(Function(r) r("Pdc_Desc") & ":" & CDec(r("Netamount")) & ":" & CDec(r("Ptpay")) & ":" & CDec(r("Noninsurd"))).ToArray())
    End Sub

    <Fact>
    Public Sub ReleaseRequestStatusIsTheLiveRequestsMark()
        TestDb.StartPage()
        TestDb.Empty("ippatientreleasereq")
        ' The first request is cancelled ('C') and marked Y; the live one is marked N, and only
        ' the live one's mark is to be reported.
        TestDb.Exec("INSERT INTO ippatientreleasereq (dmc_slno, ip_no, irc_mark, irc_cancel) VALUES ('D1', 'IP1', 'Y', 'C'), ('D1', 'IP1', 'N', NULL)")

        Assert.Equal("N", New IpDischargeBillBLL().GetPatientReleaseRequestStatus("D1"))
    End Sub

    <Fact>
    Public Sub RefundCheckThatCannotReadTheRefundsFailsInsteadOfReportingNone()
        TestDb.StartPage()
        TestDb.Empty("iprefundmast")
        TestDb.Exec("INSERT INTO iprefundmast (dmc_slno, ric_cancel) VALUES ('D1', NULL)")
        ' One refund with a null cancel flag is counted as 1.
        Assert.Equal(1, New IpDischargeBillBLL().CheckIPRefundStatus("D1"))

        ' The database fails the refund query.
        TestDb.Exec("ALTER TABLE iprefundmast RENAME TO iprefundmast_away")
        Try
            Assert.ThrowsAny(Of Exception)(Function() New IpDischargeBillBLL().CheckIPRefundStatus("D1"))
        Finally
            TestDb.Exec("ALTER TABLE iprefundmast_away RENAME TO iprefundmast")
        End Try
    End Sub

    <Fact>
    Public Sub CloseAndLaterAdmissionChecksThatCannotReadTheirTablesFailInsteadOfReportingNone()
        TestDb.StartPage()
        ' All three tables are renamed before any call, so each of the three checks hits a missing
        ' table.
        Dim tables = {"cashclosemast", "ipdayclose", "ipadmiss"}
        Dim bll As New IpDischargeBillBLL()

        ' The database fails each check's query.
        For Each table In tables : TestDb.Exec("ALTER TABLE " & table & " RENAME TO " & table & "_away") : Next
        Try
            Assert.ThrowsAny(Of Exception)(Function() bll.GetCashCloseDetils("ADMN", "D1", Date.Today))
            Assert.ThrowsAny(Of Exception)(Function() bll.GetIPDayclose("D1", "CN1"))
            Assert.ThrowsAny(Of Exception)(Function() bll.CheckDuplicateBill("P1", "IP1"))
        Finally
            For Each table In tables : TestDb.Exec("ALTER TABLE " & table & "_away RENAME TO " & table) : Next
        End Try
    End Sub

    <Fact>
    Public Sub BillTurnedToCreditOfACustomerWithAnApostropheIsSavedAndLogged()
        PutAdmission()
        TestDb.Empty("applog")
        ' The customer name holds an apostrophe, doubled here to fit the SQL literal. It must
        ' survive both the update and the log text.
        TestDb.Exec("INSERT INTO customer (cu_code, cuc_name) VALUES ('CU1', 'ST. MARY''S TRUST')")
        Dim slno As String = New IpDischargeBillBLL().save_disbill(Bill(), New List(Of RoomRentdetlDto), New List(Of RoomRentdetlDto))
        Dim dto = Bill()
        dto.DMC_SLNO = slno
        dto.DMC_CACR = "R"
        dto.CU_CODE = "CU1"
        dto.DMN_FINALCREDIT = "6500"
        dto.DMC_DESC = "PAID BY TRUST"

        ' Turning the bill to credit keeps its serial, which the update returns.
        Assert.Equal(slno, New IpDischargeBillBLL().UpdateDischargeBill(dto, New List(Of RoomRentdetlDto), New List(Of RoomRentdetlDto), "CREDIT", ""))

        Assert.Equal({"R", "CU1", "PAID BY TRUST"}, TestDb.Rows("SELECT dmc_cacr, cu_code, dmc_desc FROM disbillmast").Rows(0).ItemArray.Select(Function(v) CStr(v)).ToArray())
        ' The modification log entry is expected to join the "CREDIT" argument, the customer name
        ' and the final credit 6500 with spaces.
        Assert.Equal("CREDIT ST. MARY'S TRUST 6500", TestDb.Rows("SELECT apc_after FROM applog WHERE apc_action = 'M'").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub DetailPrintTakesTheCopaymentOffTheInsuredShareAndKeepsTheVisitTaxRate()
        TestDb.StartPage()
        TestDb.Empty("ipparam", "ipadmiss", "patservice", "patvisit", "prodescription", "progroup", "procategory", "doctor", "speciality", "visitype", "schemedetl", "disbillheadmast", "disbillheaddetl", "tax")
        ' ipc_vscode 'VS' is the category code of the CONSULTATION row seeded below.
        TestDb.Exec("INSERT INTO ipparam (mh_code, ipc_vscode) VALUES ('01', 'VS')")
        TestDb.Exec("INSERT INTO ipadmiss (ip_no, pt_no, sc_code) VALUES ('IP1', 'P1', 'S1')")
        TestDb.Exec("INSERT INTO procategory (pc_code, pcc_desc, pcn_order) VALUES ('LB', 'LABORATORY', 1), ('VS', 'CONSULTATION', 2)")
        TestDb.Exec("INSERT INTO progroup (pg_code, pc_code) VALUES ('PG1', 'LB')")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc, pg_code) VALUES ('MRI', 'MRI BRAIN', 'PG1')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name, sp_code) VALUES ('DR1', 'MEERA NAIR', 'GM')")
        TestDb.Exec("INSERT INTO speciality (sp_code, spc_desc) VALUES ('GM', 'GENERAL MEDICINE')")
        TestDb.Exec("INSERT INTO visitype (vs_code, vsc_desc) VALUES ('V1', 'REVIEW')")
        ' MRI on scheme: rate 1000, discount 100 and co-payment 150, so the expected SchemeYptpay
        ' is 1000 - 100 - 150 = 750.
        TestDb.Exec("INSERT INTO patservice (ip_no, dmc_slno, pd_code, do_code, svd_date, svn_qty, svn_rate, svn_disamt, ip_copayment, rpc_scheme) VALUES ('IP1', 'D1', 'MRI', 'DR1', $1, 1, 1000, 100, 150, 'Y')", Date.Today)
        ' Two visits of the same type and doctor on the same day, 300 and 200, both taxed at 5%.
        ' They must print as one "Review" line of gross 500 that keeps the 5% rate.
        TestDb.Exec("INSERT INTO patvisit (ip_no, dmc_slno, vs_code, do_code, vsd_date, vsn_rate, vsn_taxper, vsc_taxcode, rpc_scheme) VALUES ('IP1', 'D1', 'V1', 'DR1', $1, 300, 5, 'T5', 'N'), ('IP1', 'D1', 'V1', 'DR1', $1, 200, 5, 'T5', 'N')", Date.Today)

        Dim lines = New IpDischargeBillBLL().DischargeBillForDetailPrint("D1", "IP1", "", "N").Rows.Cast(Of DataRow).ToArray()

        Assert.Equal(750D, CDec(lines.Single(Function(r) CStr(r("Pdc_Descorg")) = "Mri Brain")("SchemeYptpay")))
        Dim visit = lines.Single(Function(r) CStr(r("Pdc_Descorg")) = "Review")
        Assert.Equal({500D, 5D}, {CDec(visit("Gross")), CDec(visit("Taxper"))})
    End Sub

    <Fact>
    Public Sub CoveringAllProceduresPutsTheUndischargedChargesOnTheScheme()
        TestDb.StartPage()
        TestDb.Empty("billmast", "billdetl", "patservice", "rmrentdetl")
        ' B1 is undischarged and live, B2 already has discharge bill D1, and B3 is cancelled
        ' ('C'). Only B1's line may move onto the scheme.
        TestDb.Exec("INSERT INTO billmast (bmc_slno, ip_no, dmc_slno, bmc_cancel) VALUES ('B1', 'IP1', NULL, NULL), ('B2', 'IP1', 'D1', NULL), ('B3', 'IP1', NULL, 'C')")
        TestDb.Exec("INSERT INTO billdetl (bmc_slno, pd_code, rpc_scheme) VALUES ('B1', 'CBC', 'N'), ('B2', 'LFT', 'N'), ('B3', 'ECG', 'N')")
        ' The IP2 service row must stay 'N', because only IP1's charges are covered.
        TestDb.Exec("INSERT INTO patservice (ip_no, pd_code, rpc_scheme) VALUES ('IP1', 'NEB', 'N'), ('IP2', 'NEB', 'N')")
        TestDb.Exec("INSERT INTO rmrentdetl (ip_no, pc_code, rpc_scheme) VALUES ('IP1', 'RM', 'N')")

        Assert.True(New IpDischargeBillBLL().SaveCoveredAllProcedures("IP1"))

        Assert.Equal({"CBC:Y", "ECG:N", "LFT:N"}, TestDb.Rows("SELECT pd_code || ':' || rpc_scheme FROM billdetl ORDER BY 1").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray())
        Assert.Equal({"IP1:Y", "IP2:N"}, TestDb.Rows("SELECT ip_no || ':' || rpc_scheme FROM patservice ORDER BY 1").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray())
        Assert.Equal("Y", TestDb.Rows("SELECT rpc_scheme FROM rmrentdetl").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub RefundedBillLineNetsAgainstItsBillLine()
        TestDb.StartPage()
        TestDb.Empty("billmast", "billdetl", "refundbilldetl", "prodescription", "progroup", "procategory")
        TestDb.Exec("INSERT INTO billmast (bmc_slno, ip_no, bmc_cacr) VALUES ('B1', 'IP1', 'I')")
        ' The bill line holds 5 × 100 with a discount of 50, and the refund below takes back 2
        ' units and 20 of the discount.
        TestDb.Exec("INSERT INTO billdetl (bmc_slno, bmc_cnt, bm_no, bmd_date, pd_code, pdn_qty, pdn_rate, bmn_disamt) VALUES ('B1', '1', 'I0001', $1, 'CBC', 5, 100, 50)", Date.Today)
        TestDb.Exec("INSERT INTO refundbilldetl (bmc_slno, bmc_cnt, pd_code, rfn_qty, pdn_rate, rfn_disamt) VALUES ('B1', '1', 'CBC', 2, 100, 20)")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc, pg_code) VALUES ('CBC', 'COMPLETE BLOOD COUNT', 'PG1')")
        TestDb.Exec("INSERT INTO progroup (pg_code, pc_code, pgc_desc) VALUES ('PG1', 'PC1', 'HAEMATOLOGY')")
        TestDb.Exec("INSERT INTO procategory (pc_code, pcc_desc) VALUES ('PC1', 'LABORATORY')")

        Dim line = New IpDischargeBillBLL().GetPackageBillingDetails("IP1", "BIL").Rows.Cast(Of DataRow).Single()

        ' The netted line is qty 5 - 2 = 3, discount 50 - 20 = 30 and net 3 × 100 - 30 = 270.
        Assert.Equal({3D, 30D, 270D}, {CDec(line("Qty")), CDec(line("Discount")), CDec(line("Net"))})
    End Sub

    <Fact>
    Public Sub PackageSurgeryTaxIsCountedOnceForOperationAndTheatre()
        TestDb.StartPage()
        TestDb.Empty("patservice", "patvisit", "billmast", "pbillmast", "mretdetl", "patsurgery", "patsurother", "patsurdetl", "surmast", "ipparam", "procategory")
        TestDb.Exec("INSERT INTO ipparam (mh_code, ipc_oper, ipc_ther) VALUES ('01', 'OP', 'OT')")
        TestDb.Exec("INSERT INTO procategory (pc_code, pcc_desc) VALUES ('OP', 'SURGEON FEE'), ('OT', 'THEATRE')")
        TestDb.Exec("INSERT INTO surmast (sr_code, src_desc) VALUES ('S1', 'APPENDICECTOMY')")
        ' The package surgery carries operation 1000 and theatre 500 with taxes of 50 and 25. The
        ' expected totals are gross 1500 and tax 75, each tax counted once.
        TestDb.Exec("INSERT INTO patsurgery (sr_slno, sr_code, ip_no, pk_code, srd_date, srn_operation, srn_theater, srn_opertottaxch, srn_theattottaxch) VALUES ('SR1', 'S1', 'IP1', 'PK1', $1, 1000, 500, 50, 25)", Date.Today)
        Try
            Dim package = New IpDischargeBillBLL().GetPackageBillingAmountDetails("IP1").Rows.Cast(Of DataRow).Single()

            Assert.Equal({1500D, 75D}, {CDec(package("Gross")), CDec(package("Tax"))})
        Finally
            ' Removes the ipparam row seeded above even when an assertion fails.
            TestDb.Exec("DELETE FROM ipparam")
        End Try
    End Sub

    <Fact>
    Public Sub PackageLyingInsideTheNewDatesIsAnOverlap()
        TestDb.StartPage()
        TestDb.Empty("patient_packagedetl")
        ' The stored package runs from 10 to 20 March 2026.
        TestDb.Exec("INSERT INTO patient_packagedetl (ip_no, pt_no, pk_code, st_date, end_date) VALUES ('IP1', 'P1', 'PK1', '2026-03-10', '2026-03-20')")

        ' The 1–31 March range contains the stored package and gets "False"; 21–31 March starts
        ' after it ends and gets "True". "False" is the overlap answer.
        Assert.Equal("False", New IpDischargeBillBLL().GetOverlappedPackages("IP1", New Date(2026, 3, 1), New Date(2026, 3, 31)))
        Assert.Equal("True", New IpDischargeBillBLL().GetOverlappedPackages("IP1", New Date(2026, 3, 21), New Date(2026, 3, 31)))
    End Sub

    <Fact>
    Public Sub FullDiscountIsTakenOffTheChargesOfTheKindAndLogged()
        TestDb.StartPage()
        TestDb.Empty("billmast", "billdetl", "patservice", "applog")
        TestDb.Exec("INSERT INTO billmast (bmc_slno, ip_no, bmn_groamt, bmn_netamt) VALUES ('B1', 'IP1', 500, 500)")
        TestDb.Exec("INSERT INTO billdetl (bmc_slno, pd_code, pdn_rate, pdn_qty, bmn_netamt) VALUES ('B1', 'CBC', 300, 1, 300), ('B1', 'LFT', 100, 2, 200)")
        ' NEB is a live service of 200 × 2 = 400. O2 is cancelled ('Y') and must keep null
        ' discount fields.
        TestDb.Exec("INSERT INTO patservice (ip_no, pd_code, svn_rate, svn_qty, svc_cancel) VALUES ('IP1', 'NEB', 200, 2, NULL), ('IP1', 'O2', 50, 1, 'Y')")
        Dim bll As New IpDischargeBillBLL()

        ' The service kind (SVR) takes the whole amount off, giving NEB 100% and 400.
        Assert.True(bll.ApplyFullDiscount("SVR", "IP1", "P1", "01", ""))
        ' The bill kind (BIL) with 50 halves each line: CBC 300 becomes 150/150 and LFT 100 × 2 =
        ' 200 becomes 100/100.
        Assert.True(bll.ApplyFullDiscount("BIL", "IP1", "P1", "01", "", 50))

        Assert.Equal({"NEB:100:400", "O2::"}, TestDb.Rows("SELECT pd_code || ':' || coalesce(svn_disper::float8::text, '') || ':' || coalesce(svn_disamt::float8::text, '') FROM patservice ORDER BY 1").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray())
        Assert.Equal({"CBC:150:150", "LFT:100:100"}, TestDb.Rows("SELECT pd_code || ':' || bmn_disamt::float8 || ':' || bmn_netamt::float8 FROM billdetl ORDER BY 1").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray())
        ' The bill header's discount 250 is the sum of the line discounts, and its net is 500 -
        ' 250 = 250.
        Assert.Equal({250D, 250D}, TestDb.Rows("SELECT bmn_disamt, bmn_netamt FROM billmast").Rows(0).ItemArray.Select(Function(v) CDec(v)).ToArray())
        Assert.Equal({"Apply full discount to Lab and General Billing", "Apply full discount to Service"}, TestDb.Rows("SELECT apc_after FROM applog ORDER BY 1").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray())
    End Sub

    <Fact>
    Public Sub InsuranceChangedOnTheAdmissionReachesItsChargesAndRoomRent()
        TestDb.StartPage()
        TestDb.Empty("ipadmiss", "billmast", "patservice", "patinsurance", "rmall", "rmrentdetl", "roomdetl", "schemermdetl", "applog")
        TestDb.Exec("INSERT INTO ipadmiss (ip_no, pt_no, sc_code, ins_slno, rc_code) VALUES ('IP1', 'P1', 'S1', 'INS1', 'RC1')")
        TestDb.Exec("INSERT INTO billmast (bmc_slno, ip_no, dmc_slno) VALUES ('B1', 'IP1', NULL), ('B2', 'IP1', 'D1')")
        TestDb.Exec("INSERT INTO patservice (ip_no, pd_code) VALUES ('IP1', 'NEB')")
        ' The new insurance INS2 has its recalculation flag set; the calls must clear it to 'N'.
        TestDb.Exec("INSERT INTO patinsurance (ins_slno, ptc_iprecalcrequired) VALUES ('INS2', 'Y')")
        ' The room rent rows start empty and the bed held in rmall is RT1/RC1, so the rent row
        ' read at the end is one the calls write for the new class RC2.
        TestDb.Exec("INSERT INTO rmall (ip_no, rm_slno, bd_code, rmc_rtcode, rmc_rccode, rmc_occupby, rmc_mhcode) VALUES ('IP1', '1', 'B1', 'RT1', 'RC1', 'P', '01')")
        TestDb.Exec("INSERT INTO roomdetl (rt_code, rc_code, pc_code, rdn_amount) VALUES ('RT1', 'RC1', 'RM', 1500), ('RT2', 'RC2', 'RM', 900)")
        Dim bll As New IpDischargeBillBLL()

        ' The reload runs first and the insurance apply second, with the new scheme S2 and
        ' insurance INS2.
        Assert.True(bll.ReloadProcedureInsurance("IP1", "P1", "01", "S2", "INS2"))
        Assert.True(bll.GetProcedureInsurance("IP1", "P1", "01", "S2", "INS2", "RC2", "ROM", "RT2"))

        ' Only the undischarged bill B1 takes S2/INS2; B2, already on discharge bill D1, keeps its
        ' nulls.
        Assert.Equal({"B1:S2:INS2", "B2::"}, TestDb.Rows("SELECT bmc_slno || ':' || coalesce(sc_code, '') || ':' || coalesce(ins_slno, '') FROM billmast ORDER BY 1").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray())
        Assert.Equal("INS2", TestDb.Rows("SELECT ins_slno FROM patservice").Rows(0)(0))
        Assert.Equal("N", TestDb.Rows("SELECT ptc_iprecalcrequired FROM patinsurance").Rows(0)(0))
        Assert.Equal({"S2", "INS2", "RC2"}, TestDb.Rows("SELECT sc_code, ins_slno, rc_code FROM ipadmiss").Rows(0).ItemArray.Select(Function(v) CStr(v)).ToArray())
        ' The written rent comes from the roomdetl entry for RT2/RC2, which is 900, not the 1500
        ' of RT1/RC1.
        Assert.Equal({"RT2", "RC2", "900"}, TestDb.Rows("SELECT rt_code, rc_code, rdn_amount::float8::text FROM rmrentdetl").Rows(0).ItemArray.Select(Function(v) CStr(v)).ToArray())
    End Sub

    <Fact>
    Public Sub RoomRentOfAHeldBedIsItsDaysToTodayTimesItsDayRent()
        TestDb.StartPage()
        TestDb.Empty("rmall", "rmrentdetl")
        ' The bed was occupied three days ago at 10:00, so the days up to today count as 3.
        TestDb.Exec("INSERT INTO rmall (rm_slno, ip_no, rmc_occupby, rmc_mhcode, rmd_occupdate) VALUES ('R1', 'IP1', 'P', '01', $1)", Today.AddDays(-3).AddHours(10))
        ' The bed has two day charges, 1500 and 300, so a day costs 1800.
        TestDb.Exec("INSERT INTO rmrentdetl (rm_slno, ip_no, rmc_occupby, rmc_mhcode, pc_code, rdn_amount) VALUES ('R1', 'IP1', 'P', '01', 'RM', 1500), ('R1', 'IP1', 'P', '01', 'NC', 300)")
        Dim bll As New IpDischargeBillBLL()

        Assert.Equal("3", bll.GetPatientRommRentDays("R1", "P", "IP1", "01"))
        ' 3 days × 1800 = 5400, returned as text padded on the left to twelve characters.
        Assert.Equal("     5400.00", bll.GetPatientRommRentAmount("R1", "P", "IP1", "01"))
    End Sub

    <Fact>
    Public Sub AdvanceTakenByTheDischargeBillIsNotOfferedUntilTheBillIsCancelled()
        PutAdmission()
        TestDb.Empty("ipadvance")
        TestDb.Exec("INSERT INTO ipadvance (ar_slno, ar_no, ip_no, arn_amount, ard_date) VALUES ('AR1', 'A7', 'IP1', 5000, $1)", Date.Today)
        Dim dto = Bill()
        ' The bill takes the whole 5000 of advance AR1 (receipt A7).
        dto.disbillAdvance.Add(New DisbillAdvanceDto With {.AR_SLNO = "AR1", .OAC_AMOUNT = "5000", .OAC_CANCEL = "N", .OAC_MHCODE = "01"})
        ' A lambda, so each call queries again and shows whether receipt A7 is offered at that
        ' moment.
        Dim offered = Function() New ReceiptEntryBLL().GetdataAdv("A7", "", Date.Today).Rows.Count

        Dim slno As String = New IpDischargeBillBLL().save_disbill(dto, New List(Of RoomRentdetlDto), New List(Of RoomRentdetlDto))

        ' Once the discharge bill has taken the advance, receipt A7 is no longer offered.
        Assert.Equal(0, offered())
        Assert.Equal("AR1", New IpDischargeBillBLL().GET_ipadvanceDATA("IP1", slno).Rows(0)("AR_SLNO"))
        ' Cancelling the bill must free the advance, so A7 is offered again.
        Assert.NotNull(New IpDischargeBillBLL().Bl_BillCancel(slno, "ADMN", "WRONG BILL", "", "P1", "IP1", netamount:="6500"))
        Assert.Equal(1, offered())
    End Sub

End Class
