' The tests here run BillingBLL's bill, refund, cancel and lookup methods against seeded tables
' and check both the returned values and the stored rows. PutTables gives the common start: an
' active counter OU1, procedures PD1/PD2, lab L1, an earlier bill, and an open procedure request
' PR1. Bill and Lines build the header and the lines SaveBilling checks against each other. Tests
' that need more tables clear and seed them after PutTables, and tests that save and then cancel
' must run the save first, because the cancel works on the serial or number the save returned.
Imports System.Collections.Generic
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' BillingBLL.SaveBilling: an OP cash bill whose header agrees with its lines is saved under the
''' next bill serial and number (BILLMAST, a BILLDETL row per line, a new visit key, the billed
''' procedure request marked); GetBillItem reads its lines back. A header that does not agree with
''' its lines is refused before anything is written. GetPrevBmcSlNo finds an outlet's bill by its
''' number, GetLabToken gives the day's next lab token, and Bl_BillCancel of a credit bill gives its
''' credit back to the customer's and the patient's limits.
''' BL_BilledDetails numbers a bill's lines and shows their sample pickup time.
''' Cancelling a scheme bill gives its discount back to the patient; a whole-request cancel marks the
''' request cancelled. A package line without a quantity is priced at the one unit it shows, a new
''' procedure is filed under its group's category, the sales invoice shows an OP credit receipt's
''' discount, and a visit's and an admission's schemes are listed together.
''' </summary>
Public Class BillingBLLTests

    ''' <summary>
    ''' Two-digit current year, so 2024 gives '24'. Bill and refund serials are '01' + Yy + six
    ''' digits.
    ''' </summary>
    Private ReadOnly Yy As String = (Date.Now.Year Mod 100).ToString("00")

    Private Sub PutTables()
        TestDb.Empty("billmast", "billdetl", "visitkey", "visit_doctors", "billcounter", "opbilladv", "prodescription", "labmast", "patprocdreqdet", "patprocdreqmst")
        ' blc_billno 'A' is kept as seeded on counter OU1; the shown tests do not read it back.
        TestDb.Exec("INSERT INTO billcounter (ou_code, bcc_status, blc_billno) VALUES ('OU1', 'Y', 'A')")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc) VALUES ('PD1', 'CBC'), ('PD2', 'LIPID PROFILE')")
        TestDb.Exec("INSERT INTO labmast (lb_code, lbc_desc) VALUES ('L1', 'HAEMATOLOGY')")
        ' The earlier bill has serial 000009 and number 000041. The next save therefore gets
        ' 000010 and 000042, and GetPrevBmcSlNo finds this row by its number.
        TestDb.Exec("INSERT INTO billmast (bmc_slno, bm_no, ou_code, mh_code) VALUES ($1, '000041', 'OU1', '01')", "01" & Yy & "000009")
        TestDb.Exec("INSERT INTO patprocdreqmst (pr_slno, pt_no, prc_cancel) VALUES ('PR1', 'P1', 'N')")
        ' PD1 of request PR1 is unmarked ('N') until a bill line names PR1.
        TestDb.Exec("INSERT INTO patprocdreqdet (pr_slno, pd_code, prn_qty, pac_mark) VALUES ('PR1', 'PD1', 1, 'N')")
    End Sub

    ''' <summary>
    ''' The header has gross 1000, discount 100 and patient payable 900. netAmount is a parameter so
    ''' a test can make the header agree with the lines (900) or not (950).
    ''' </summary>
    Private Function Bill(ByVal netAmount As Decimal) As BillingDto
        Return New BillingDto With {.OuCode = "OU1", .Cn_Code = "C1", .billType = "C", .billMode = "O", .PatientNo = "P1", .sa_Code = "MR",
            .PatientName = "JOHN MATHEW", .DoctorCode = "D001", .Do_Code = "D001", .MH_Code = "01", .UserCode = "ADMN", .BillDate = New Date(2024, 6, 5, 10, 30, 0),
            .GrossAmount = 1000, .DiscAmount = 100, .NetAmount = netAmount, .PatientPayable = 900, .bmc_cash = 900}
    End Function

    ''' <summary>
    ''' PD1 is 600 less 100 = 500 and PD2 is 400, so the lines total 900. PD9 (50) is flagged
    ''' IsRemoved: if it counted, a header of 950 would agree, but such a header is refused below.
    ''' Only PD1 carries the request serial PR1.
    ''' </summary>
    Private Function Lines() As List(Of BillingDto)
        Return New List(Of BillingDto) From {
            New BillingDto With {.procedureCode = "PD1", .LabCode = "L1", .actualRate = 600, .quantity = 1, .DiscAmount = 100, .NetAmount = 500, .promastslNo = "PR1"},
            New BillingDto With {.procedureCode = "PD2", .LabCode = "L1", .actualRate = 400, .quantity = 1, .NetAmount = 400},
            New BillingDto With {.procedureCode = "PD9", .actualRate = 50, .quantity = 1, .NetAmount = 50, .IsRemoved = True}}
    End Function

    <Fact>
    Public Sub BillAgreeingWithItsLinesIsSavedAndReadBack()
        TestDb.StartPage()
        PutTables()
        Dim header = Bill(900)

        ' The third argument is an empty list; SaveBilling returns the new bill serial.
        Dim slno = New BillingBLL().SaveBilling(header, Lines(), New List(Of BillingDto))
        Dim items As DataTable = New BillingBLL().GetBillItem(slno, "OU1")

        Assert.Equal("01" & Yy & "000010", slno)
        ' SaveBilling also writes the new bill number onto the header it was given.
        Assert.Equal("000042", header.BillNo)
        Dim mast = TestDb.Rows("SELECT bm_no, bmn_groamt, bmn_disamt, bmn_netamt, bmn_cash, bmc_cacr, bmc_ipop, vsc_slno FROM billmast WHERE bmc_slno = $1", slno).Rows(0)
        Assert.Equal("000042", mast("bm_no"))
        Assert.Equal(900D, mast("bmn_netamt"))
        Assert.Equal(100D, mast("bmn_disamt"))
        Assert.Equal("C", mast("bmc_cacr"))
        Assert.Equal("O", mast("bmc_ipop"))
        ' The emptied visitkey table gives the first visit serial, '0124000001', which is stored
        ' on the bill and points to a visitkey row for patient P1.
        Assert.Equal("0124000001", mast("vsc_slno"))
        Assert.Equal("P1", TestDb.Rows("SELECT pt_no FROM visitkey WHERE vsc_slno = $1", mast("vsc_slno")).Rows(0)(0))
        ' Only PD1 and PD2 are stored; the removed PD9 line is not.
        Assert.Equal({"CBC", "LIPID PROFILE"}, items.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("pdc_desc"))).OrderBy(Function(d) d).ToArray())
        Dim cbc = items.Rows.Cast(Of DataRow).Single(Function(r) CStr(r("pd_code")) = "PD1")
        Assert.Equal(500D, CDec(cbc("bmn_netamt")))
        Assert.Equal("HAEMATOLOGY", cbc("LBC_DESC"))
        ' Billing a line that names PR1 marks its request line and sets the request's prc_cancel
        ' to 'Y'.
        Assert.Equal("Y", TestDb.Rows("SELECT pac_mark FROM patprocdreqdet WHERE pr_slno = 'PR1'").Rows(0)(0))
        Assert.Equal("Y", TestDb.Rows("SELECT prc_cancel FROM patprocdreqmst WHERE pr_slno = 'PR1'").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub HeaderDisagreeingWithItsLinesIsRefused()
        TestDb.StartPage()
        PutTables()

        ' The refusal surfaces as a plain Exception whose message names the net amount mismatch.
        Dim refused = Assert.Throws(Of Exception)(Function() New BillingBLL().SaveBilling(Bill(950), Lines(), New List(Of BillingDto)))

        Assert.Equal("Mismatch in net amount", refused.Message)
        ' Only the seeded bill is in billmast and billdetl is empty, so nothing was written before
        ' the refusal.
        Assert.Equal(1L, TestDb.Rows("SELECT count(*) FROM billmast").Rows(0)(0))
        Assert.Equal(0L, TestDb.Rows("SELECT count(*) FROM billdetl").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub RefundOfABillLineIsSavedUnderTheNextNumbersShownAndCancelled()
        TestDb.StartPage()
        PutTables()
        TestDb.Empty("refundbillmast", "refundbilldetl", "salutation", "doctor", "progroup", "procategory")
        Dim bill = "01" & Yy & "000010"
        ' Bill 000010 is stored directly with two lines: PD1 at 600 less 100 (net 500) and PD2 at
        ' 400.
        TestDb.Exec("INSERT INTO billmast (bmc_slno, bm_no, pt_no, ptc_name, sa_code, do_code, bmc_cacr, ou_code, mh_code, bmn_netamt) VALUES ($1, '000042', 'P1', 'JOHN MATHEW', 'MR', 'D001', 'C', 'OU1', '01', 900)", bill)
        TestDb.Exec("INSERT INTO billdetl (bmc_slno, bmc_cnt, pd_code, lb_code, pdn_rate, pdn_qty, bmn_netamt) VALUES ($1, '1', 'PD1', 'L1', 600, 1, 500), ($1, '2', 'PD2', 'L1', 400, 1, 400)", bill)
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MR', 'Mr.')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR')")
        TestDb.Exec("UPDATE prodescription SET pg_code = 'G1'")
        TestDb.Exec("INSERT INTO progroup (pg_code, pc_code) VALUES ('G1', 'C1')")
        TestDb.Exec("INSERT INTO procategory (pc_code, pcc_type) VALUES ('C1', 'L')")
        ' The earlier lab refund has serial 000003 and number 000005, so the next should get
        ' 000004 and 000006.
        TestDb.Exec("INSERT INTO refundbillmast (rfc_slno, rf_no, rfc_cacr, cn_code, bmc_slno) VALUES ($1, '000005', 'C', 'C1', 'X')", "01" & Yy & "000003")
        ' Refund of one unit of PD1: gross 600, discount 100, net 500, all paid back in cash.
        Dim refund As New LabRefundDto With {.RFC_CACR = "C", .BMC_SLNO = bill, .RFN_GROAMT = "600", .RFN_DISAMT = "100", .RFN_NETAMT = "500", .RFN_CASH = 500,
            .RFC_PATIENT = "N", .US_CODE = "ADMN", .OU_CODE = "OU1", .CN_CODE = "C1", .MH_CODE = "01", .RFC_REMARKS = "SAMPLE NOT TAKEN"}
        Dim line As New LabRefundDto With {.BMC_CNT = "1", .PD_CODE = "PD1", .LB_CODE = "L1", .PDN_RATE = "600", .PDN_QTY = "1", .RFN_QTY = "1", .RFN_DISAMT = "100", .RFN_NETAMT = "500"}

        ' No log is passed on save; the refund serial is returned and the number is written onto
        ' refund.RF_NO.
        Dim slno = New BillingBLL().SaveRefundEntry(refund, New List(Of LabRefundDto) From {line}, Nothing)
        ' SearchLabRefund takes a raw SQL fragment that begins with AND.
        Dim found As DataTable = New BillingBLL().SearchLabRefund(" AND REFUNDBILLMAST.RFC_SLNO = '" & slno & "' ")
        Dim lines As DataTable = New BillingBLL().LoadRefundProcedureDetails(slno, "OU1")

        Assert.Equal("01" & Yy & "000004", slno)
        Assert.Equal("000006", refund.RF_NO)
        Assert.Equal(1, found.Rows.Count)
        Assert.Equal("000006", found.Rows(0)("RF_NO"))
        Assert.Equal(500D, CDec(found.Rows(0)("RFN_NETAMT")))
        Assert.Equal("Mr.", found.Rows(0)("sac_alias"))
        Assert.Equal(1, lines.Rows.Count)
        Assert.Equal("CBC", lines.Rows(0)("PDC_DESC"))
        Assert.Equal(500D, CDec(lines.Rows(0)("refundamt")))
        Assert.Equal("SAMPLE NOT TAKEN", New BillingBLL().LoadPatientDetails(slno).Rows(0)("RFC_REMARKS"))
        Assert.Equal(1D, CDec(TestDb.Rows("SELECT bdn_refund FROM billdetl WHERE bmc_slno = $1 AND bmc_cnt = '1'", bill).Rows(0)(0)))
        Assert.Equal(500D, CDec(TestDb.Rows("SELECT bmn_refund FROM billmast WHERE bmc_slno = $1", bill).Rows(0)(0)))

        ' applog is emptied so that the only logged row is the cancel's.
        TestDb.Empty("applog")
        ' The same DTOs are passed again with "D". The patient number for the log comes from the
        ' ptno argument.
        Dim cancelled = New BillingBLL().SaveRefundEntry(refund, New List(Of LabRefundDto) From {line},
            New ApplogDto With {.APC_MODULE = "LAB", .APC_TYPE = "LAB REFUND", .APC_ACTION = "C", .APC_REASON = "WRONG PATIENT", .US_CODE = "ADMN"}, "D", ptno:="P1")

        Assert.Equal("1", cancelled)
        ' After the cancel, the search reports the flag as 'Y' while the line listing reports 'C'.
        Assert.Equal("Y", New BillingBLL().SearchLabRefund(" AND REFUNDBILLMAST.RFC_SLNO = '" & slno & "' ").Rows(0)("RFC_CANCEL"))
        Assert.Equal("C", New BillingBLL().LoadRefundProcedureDetails(slno, "OU1").Rows(0)("RFC_CANCEL"))
        ' The cancel brings the line's refunded quantity and the bill's refunded amount back to 0.
        Assert.Equal(0D, CDec(TestDb.Rows("SELECT bdn_refund FROM billdetl WHERE bmc_slno = $1 AND bmc_cnt = '1'", bill).Rows(0)(0)))
        Assert.Equal(0D, CDec(TestDb.Rows("SELECT bmn_refund FROM billmast WHERE bmc_slno = $1", bill).Rows(0)(0)))
        Dim logged = TestDb.Rows("SELECT apc_docno, apc_reason, pt_no, apc_mhcode FROM applog").Rows(0)
        ' The ApplogDto set no document number or hospital, yet the log holds the refund number
        ' '000006' and hospital '01' from the refund.
        Assert.Equal({"000006", "WRONG PATIENT", "P1", "01"}, {logged("apc_docno"), logged("apc_reason"), logged("pt_no"), logged("apc_mhcode")})
    End Sub

    <Fact>
    Public Sub NewBillDataShowsThePatientNumberAndTheLinesLeftAfterRefunds()
        TestDb.StartPage()
        TestDb.Empty("billmast", "billdetl", "salutation", "bed", "doctor", "prodescription", "speciality", "department", "users", "billcounter", "blcounter", "pattype")
        TestDb.Exec("INSERT INTO billmast (bmc_slno, bm_no, bmd_date, pt_no, sa_code, ptc_name, ou_code, us_code, cn_code, do_code, bmc_ptcode) " &
                    "VALUES ('B1', '000041', $1, 'P0001', 'MR', 'JOHN MATHEW', 'OU1', 'ADMN', 'C1', 'D001', 'GN')", New Date(2024, 6, 5, 10, 30, 0))
        ' PD1 was billed 3 units with 1 refunded; PD2 was billed 1 unit with that unit refunded.
        ' Both have 10% discount.
        TestDb.Exec("INSERT INTO billdetl (bmc_slno, pd_code, pdn_qty, pdn_rate, bdn_refund, bmn_disper) VALUES ('B1', 'PD1', 3, 100, 1, 10), ('B1', 'PD2', 1, 50, 1, 10)")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MR', 'MR.')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name, sp_code) VALUES ('D001', 'ANIL KUMAR', 'S1')")
        TestDb.Exec("INSERT INTO speciality (sp_code, dp_code) VALUES ('S1', 'DP1')")
        TestDb.Exec("INSERT INTO department (dp_code, dpc_desc) VALUES ('DP1', 'MEDICINE')")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc) VALUES ('PD1', 'CBC'), ('PD2', 'ESR')")
        TestDb.Exec("INSERT INTO users (us_code, usc_name) VALUES ('ADMN', 'ADMIN')")
        TestDb.Exec("INSERT INTO billcounter (ou_code, bcc_desc) VALUES ('OU1', 'LAB COUNTER')")
        TestDb.Exec("INSERT INTO blcounter (cn_code, cnc_desc) VALUES ('C1', 'MAIN')")
        TestDb.Exec("INSERT INTO pattype (pt_code, ptc_desc) VALUES ('GN', 'GENERAL')")

        Dim lines As DataTable = New BillingBLL().GetNewBillData("B1")

        ' PD2 has nothing left after its refund, so only PD1 is returned.
        Assert.Equal(1, lines.Rows.Count)
        Assert.Equal("P0001", lines.Rows(0)("PT_NO"))
        ' The salutation 'MR.' and the name 'JOHN MATHEW' come back joined and in title case.
        Assert.Equal("Mr. John Mathew", lines.Rows(0)("PTC_NAME"))
        Assert.Equal("Cbc", lines.Rows(0)("PDC_DESC"))
        ' 3 billed less 1 refunded leaves 2.
        Assert.Equal(2D, lines.Rows(0)("PDN_QTY"))
        ' The discount is worked on what is left: 2 units at 100 with 10% gives 20.
        Assert.Equal(20D, CDec(lines.Rows(0)("BMN_DISAMT")))
    End Sub

    <Fact>
    Public Sub CashIsTakenOnlyInAnOpenShiftWhereShiftsAreKept()
        TestDb.StartPage()
        TestDb.Empty("multihospital", "usercashshift")
        ' Hospital '01' keeps user cash shifts and '02' does not.
        TestDb.Exec("INSERT INTO multihospital (mh_code, mhc_usercashshift) VALUES ('01', 'Y'), ('02', 'N')")
        ' ADMN has an open shift ('O') from 08:00 today; CASH's shift is closed ('C').
        TestDb.Exec("INSERT INTO usercashshift (ucc_slno, us_code, mh_code, ucc_status, ucd_stdate) VALUES ('1', 'ADMN', '01', 'O', $1), ('2', 'CASH', '01', 'C', $1)", Date.Today.AddHours(8))
        Dim bll As New BillingBLL()

        ' "0" is the answer when the user may take cash.
        Assert.Equal("0", bll.CheckUserShift(Date.Today, "ADMN", "01"))
        Assert.Equal("Shift not opened for the user", bll.CheckUserShift(Date.Today, "CASH", "01"))
        ' In hospital '02' no shift is needed, so CASH may take cash there.
        Assert.Equal("0", bll.CheckUserShift(Date.Today, "CASH", "02"))
    End Sub

    <Fact>
    Public Sub PreviousBillIsFoundByItsNumberAndTheDaysNextLabTokenGiven()
        TestDb.StartPage()
        PutTables()
        ' B1 is in outlet OU2, B3 is cancelled, B4 belongs to hospital '02', and B5 is dated
        ' yesterday. Only B2 (token 7) and B1 (token 3) are today's uncancelled bills in hospital
        ' '01'.
        TestDb.Exec("INSERT INTO billmast (bmc_slno, bm_no, ou_code, mh_code, bmd_date, bmn_token, bmc_cancel) VALUES " &
                    "('B1', '000007', 'OU2', '01', $1, 3, 'N'), ('B2', '000008', 'OU1', '01', $1, 7, NULL), ('B3', '000009', 'OU1', '01', $1, 9, 'C'), " &
                    "('B4', '000010', 'OU1', '02', $1, 12, NULL), ('B5', '000011', 'OU1', '01', $2, 15, NULL)", Date.Today.AddHours(9), Date.Today.AddDays(-1))

        ' Number 000041 is the bill PutTables seeded in OU1.
        Assert.Equal("01" & Yy & "000009", New BillingBLL().GetPrevBmcSlNo("000041", "OU1"))
        ' Number 000007 exists only in OU2, so looking for it in OU1 gives an empty string.
        Assert.Equal("", New BillingBLL().GetPrevBmcSlNo("000007", "OU1"))
        ' The highest uncancelled token today in hospital '01' is B2's 7, so the next is 8. B3's
        ' 9, B4's 12 and B5's 15 are left out.
        Assert.Equal("8", New BillingBLL().GetLabToken(Date.Now, "01"))
    End Sub

    <Fact>
    Public Sub CancelledCreditBillGivesItsCreditBackToTheCustomerAndThePatient()
        TestDb.StartPage()
        PutTables()
        TestDb.Empty("customer_multi", "opcreditlimit", "applog")
        ' Credit bill B9 for customer C1 and patient P1 has 800 of credit.
        TestDb.Exec("INSERT INTO billmast (bmc_slno, bm_no, pt_no, cu_code, bmc_cacr, bmn_actcredit, bmn_credit, bmd_date, ou_code, mh_code) VALUES ('B9', '000050', 'P1', 'C1', 'R', 800, 800, $1, 'OU1', '01')", Date.Now)
        ' Customer C1 has 1800 given against a 5000 limit in hospital '01'.
        TestDb.Exec("INSERT INTO customer_multi (cu_code, mh_code, cun_limit, cun_amtgiven) VALUES ('C1', '01', 5000, 1800)")
        ' The patient's credit window runs from yesterday to tomorrow, so today's cancel falls
        ' inside it; 800 has been given.
        TestDb.Exec("INSERT INTO opcreditlimit (pt_no, cu_code, opc_mhcode, from_date, to_date, credit_limit, credit_given, credit_status) VALUES ('P1', 'C1', '01', $1, $2, 1000, 800, 'N')", Date.Today.AddDays(-1), Date.Today.AddDays(1))

        ' Cancelling gives the 800 back: 1800 - 800 = 1000 for the customer and 800 - 800 = 0 for
        ' the patient.
        Call New BillingBLL().Bl_BillCancel("B9", "ADMN", "WRONG ENTRY", "P1", billno:="000050")

        Assert.Equal(1000D, CDec(TestDb.Rows("SELECT cun_amtgiven FROM customer_multi").Rows(0)(0)))
        Assert.Equal(0D, CDec(TestDb.Rows("SELECT credit_given FROM opcreditlimit").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub CancelledSchemeBillGivesItsDiscountBackToThePatient()
        TestDb.StartPage()
        PutTables()
        TestDb.Empty("patient", "applog")
        ' Bill B9 is under scheme S1 with a discount of 100.
        TestDb.Exec("INSERT INTO billmast (bmc_slno, bm_no, pt_no, sc_code, bmc_cacr, bmn_disamt, bmd_date, ou_code, mh_code) VALUES ('B9', '000050', 'P1', 'S1', 'C', 100, $1, 'OU1', '01')", Date.Now)
        TestDb.Exec("INSERT INTO patient (pt_no, disc_bal) VALUES ('P1', 400)")

        ' The 100 passed here is given back to the patient's discount balance: 400 + 100 = 500.
        Call New BillingBLL().Bl_BillCancel("B9", "ADMN", "WRONG ENTRY", "P1", 100, 0, sccode:="S1", insslno:=" ", billno:="000050")

        Assert.Equal(500D, CDec(TestDb.Rows("SELECT disc_bal FROM patient").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub WholeRequestCancelMarksTheRequestCancelledThoughALineWasPartlyCancelled()
        TestDb.StartPage()
        TestDb.Empty("patprocdreqmst", "patprocdreqdet", "applog")
        TestDb.Exec("INSERT INTO patprocdreqmst (pr_slno, pt_no) VALUES ('PR1', 'P1')")
        ' PD1 already has 1 of 3 cancelled; PD2 has none of 2.
        TestDb.Exec("INSERT INTO patprocdreqdet (pr_slno, pd_code, prn_qty, prn_cancelqty) VALUES ('PR1', 'PD1', 3, 1), ('PR1', 'PD2', 2, NULL)")

        ' An empty ProcedureCode cancels the whole request PR1 rather than one procedure.
        Call New BillingBLL().CancelPendingProceduresFromBilling(New List(Of InvestigationDto) From {New InvestigationDto With {.ProcedureCode = "", .PRSlno = "PR1"}}, "P1", "PATIENT LEFT")

        ' Each line's cancelled quantity becomes its full quantity: PD1's 1 rises to 3, and PD2's
        ' NULL becomes 2.
        Assert.Equal({3D, 2D}, TestDb.Rows("SELECT prn_cancelqty FROM patprocdreqdet ORDER BY pd_code").Rows.Cast(Of DataRow).Select(Function(r) CDec(r(0))).ToArray())
        Assert.Equal("C", TestDb.Rows("SELECT prc_cancel FROM patprocdreqmst").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub BilledLinesAreNumberedWithTheirSamplePickup()
        TestDb.StartPage()
        TestDb.Empty("billmast", "billdetl", "salutation", "doctor", "prodescription", "prodescription_multi", "progroup", "outlet", "users")
        TestDb.Exec("INSERT INTO billmast (bmc_slno, sa_code, do_code, ou_code, us_code) VALUES ('B1', 'MR', 'D001', 'OU1', 'ADMN')")
        TestDb.Exec("INSERT INTO billdetl (bmc_slno, bmc_cnt, pd_code, mh_code, bdc_pickupdate) VALUES ('B1', 2, 'PD2', '01', NULL), ('B1', 1, 'PD1', '01', $1)", New Date(2024, 6, 5, 14, 30, 0))
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MR', 'Mr.')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL')")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc, pg_code) VALUES ('PD1', 'CBC', 'G1'), ('PD2', 'LIPID PROFILE', 'G1')")
        TestDb.Exec("INSERT INTO prodescription_multi (pd_code, mh_code) VALUES ('PD1', '01'), ('PD2', '01')")
        TestDb.Exec("INSERT INTO progroup (pg_code) VALUES ('G1')")
        TestDb.Exec("INSERT INTO outlet (ou_code) VALUES ('OU1')")
        TestDb.Exec("INSERT INTO users (us_code) VALUES ('ADMN')")

        Dim lines As DataTable = New BillingBLL().BL_BilledDetails("B1")

        Assert.Equal({"CBC", "LIPID PROFILE"}, lines.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Procedure"))).ToArray())
        Assert.Equal({1D, 2D}, lines.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("Itemslno"))).OrderBy(Function(n) n).ToArray())
        ' The pickup time comes back as text in day/month/year 12-hour form, so 5 June 2024 14:30
        ' reads '05/06/2024 02:30:00 PM'.
        Assert.Equal("05/06/2024 02:30:00 PM", lines.Rows(0)("Bdc_Pickupdate"))
    End Sub

    <Fact>
    Public Sub PackageLineWithoutAQuantityIsPricedAsTheOneUnitItShows()
        TestDb.StartPage()
        TestDb.Empty("prodescription", "prodescription_multi", "progroup", "procategory", "packagemaster", "packagedetail_op", "billcounter")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc, pg_code, pdc_status, pdc_reqinbillscrn) VALUES ('PD1', 'CBC', 'G1', 'Y', 'Y'), ('PD2', 'ESR', 'G1', 'Y', 'Y')")
        TestDb.Exec("INSERT INTO prodescription_multi (pd_code, mh_code) VALUES ('PD1', '01'), ('PD2', '01')")
        TestDb.Exec("INSERT INTO progroup (pg_code, pc_code) VALUES ('G1', 'C1')")
        TestDb.Exec("INSERT INTO procategory (pc_code, pcc_desc) VALUES ('C1', 'LAB')")
        TestDb.Exec("INSERT INTO packagemaster (pk_code, pkc_desc) VALUES ('PK1', 'HEALTH CHECK')")
        ' In PK1, PD1 is 250 and not billed at first; PD2 is 80 and billed at first ('Y').
        TestDb.Exec("INSERT INTO packagedetail_op (pk_code, pd_code, pkn_rate, pkc_billatfirst) VALUES ('PK1', 'PD1', 250, 'N'), ('PK1', 'PD2', 80, 'Y')")

        ' The first row of the pending list is PD1. With no quantity on the package line it is
        ' priced at 1 unit × 250 = 250.
        Dim pending = New BillingBLL().GetPackageDetlsPending("01", "PK1", isPendingList:="Y").Rows(0)
        ' Without isPendingList, the first row is PD2, the line billed at first, at 80.
        Dim atFirst = New BillingBLL().GetPackageDetlsPending("01", "PK1").Rows(0)

        Assert.Equal({1D, 250D, 250D}, {CDec(pending("Units")), CDec(pending("Rate")), CDec(pending("NetAmt"))})
        Assert.Equal(80D, CDec(atFirst("NetAmt")))
    End Sub

    <Fact>
    Public Sub NewProcedureOfAKnownModalityIsFiledUnderItsGroupsCategory()
        TestDb.StartPage()
        TestDb.Empty("prodescription", "prodescription_multi", "progroup", "procategory")
        ' Group G1 is described 'CT' and filed under category C2; no procedure exists yet.
        TestDb.Exec("INSERT INTO progroup (pg_code, pgc_desc, pc_code) VALUES ('G1', 'CT', 'C2')")

        ' Asking for 'CT Brain' with modality 'ct' creates the procedure and returns its new code.
        Dim pdCode = New BillingBLL().GetValidProcedure("CT Brain", "01", "ct", "OU1", "ADMN")

        Dim saved = TestDb.Rows("SELECT pdc_desc, pg_code, pc_code FROM prodescription WHERE pd_code = $1", pdCode).Rows(0)
        ' The description is stored in upper case, under the group whose description matches the
        ' modality regardless of case, and with that group's category.
        Assert.Equal({"CT BRAIN", "G1", "C2"}, {saved("pdc_desc"), saved("pg_code"), saved("pc_code")})
    End Sub

    <Fact>
    Public Sub SalesInvoiceOfAnOPCreditReceiptShowsTheDiscountItsGrossAddsBack()
        TestDb.StartPage()
        TestDb.Empty("receiptmast", "receiptdetl", "opbillmast", "prodescription", "progroup", "procategory", "faparam", "doctor", "speciality", "patient", "department", "apimastermap")
        TestDb.Exec("INSERT INTO receiptmast (rpc_slno, rp_no, rpc_cacr, pt_no, do_code, mh_code, rpd_date) VALUES ('R1', '000070', 'O', 'P1', 'D001', '01', $1)", Date.Today)
        ' Receipt line: net 450 after a discount of 50.
        TestDb.Exec("INSERT INTO receiptdetl (rpc_slno, opc_slno, pd_code, rpn_netamt, rpn_disamt) VALUES ('R1', 'OB1', 'PD1', 450, 50)")
        TestDb.Exec("INSERT INTO opbillmast (opc_slno, opc_cacr, mh_code, opd_date) VALUES ('OB1', 'C', '01', $1)", Date.Today)
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc, pg_code) VALUES ('PD1', 'CONSULTATION', 'G1')")
        TestDb.Exec("INSERT INTO progroup (pg_code, pc_code) VALUES ('G1', 'C1')")
        TestDb.Exec("INSERT INTO procategory (pc_code) VALUES ('C1')")
        TestDb.Exec("INSERT INTO faparam (mh_code, pac_opipcrposting) VALUES ('01', 'N')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name, sp_code) VALUES ('D001', 'ANIL KUMAR', 'S1')")
        TestDb.Exec("INSERT INTO speciality (sp_code, dp_code) VALUES ('S1', 'DP1')")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname) VALUES ('P1', 'JOHN MATHEW')")
        TestDb.Exec("INSERT INTO department (dp_code) VALUES ('DP1')")
        ' Code V1 maps to department DP1, the department of the receipt's doctor, which is how the
        ' V1 argument below selects it.
        TestDb.Exec("INSERT INTO apimastermap (apc_mapcode, apc_mediwaremastercode) VALUES ('V1', 'DP1')")

        ' Exactly one row of type 'OP' is expected, or Single throws.
        Dim line = New BillingBLL().GetSalesInvoce(Date.Today, Date.Today, "01", "V1").Rows.Cast(Of DataRow).Single(Function(r) CStr(r("Type")) = "OP")

        ' The gross adds the discount back: 450 + 50 = 500, with 50 shown as the discount.
        Assert.Equal({500D, 50D}, {CDec(line("Grossamt")), CDec(line("Discount"))})
    End Sub

    <Fact>
    Public Sub SchemesOfAVisitAndOfAnAdmissionAreListedTogether()
        TestDb.StartPage()
        TestDb.Empty("schememast", "visitkey", "ipadmiss")
        ' S3 is tied to neither the visit nor the admission.
        TestDb.Exec("INSERT INTO schememast (sc_code, scc_desc) VALUES ('S1', 'STAFF'), ('S2', 'CORPORATE'), ('S3', 'SENIOR')")
        TestDb.Exec("INSERT INTO visitkey (vsc_slno, sc_code, vsc_mhcode) VALUES ('V1', 'S1', '01')")
        TestDb.Exec("INSERT INTO ipadmiss (ip_no, sc_code, ipc_mhcode) VALUES ('IP1', 'S2', '01')")

        Dim schemes As DataTable = New BillingBLL().SchemeDetailsForPatient("V1", "IP1", "01")

        ' S1 comes from visit V1 and S2 from admission IP1; S3 is left out.
        Assert.Equal({"S1", "S2"}, schemes.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Sc_Code"))).OrderBy(Function(c) c).ToArray())
    End Sub

End Class
