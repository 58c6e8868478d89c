' Drives IPAdmissionBLL against the test database. Each fact calls TestDb.StartPage, empties every
' table the call reads or writes, seeds rows by SQL, then checks what the BLL returns or leaves in
' the tables. Several facts leave out a joined row on purpose (no reason, no bed, a second
' hospital) to show the admission is still read exactly once. Generated numbers start from an
' empty table, so the first ends in 000001 and the next one in the same year ends in 000002. Facts
' that add hospital 02 delete it in Finally, so later facts see one hospital.
Imports System.Collections.Generic
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' IPAdmissionBLL.SaveAdmission admits a patient: the IPADMISS row under a new number from
''' GEN_IPADMISSION_NO, the open room allotment (RMALL) and the bed marked occupied;
''' GetAdmittedPatientDetails reads the admission back with its doctor, bed, room and reason.
''' A doctor transfer (TRANSFERDOC) and a bed block (ROOMBLOCKING) take the next serials of the
''' hospital's year; a scheme's rate and discount are its in-patient (room category) or out-patient ones.
''' CheckCashLimit checks the cash an admission has paid against the hospital's cash limits.
''' </summary>
Public Class IPAdmissionBLLTests

    ''' <summary>
    ''' Ten in the morning today, so any filter on today's date includes it; it serves as admission,
    ''' advance and death time.
    ''' </summary>
    Private ReadOnly Admitted As Date = Date.Today.AddHours(10)

    <Fact>
    Public Sub InpatientListIsReadWithoutDischargeHours()
        TestDb.StartPage()
        TestDb.Empty("ipadmiss", "rmall", "patient", "salutation", "doctor", "nurstation", "bed", "admnreason")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname) VALUES ('P1', 'JOHN MATHEW')")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MR', 'Mr.')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR')")
        TestDb.Exec("INSERT INTO nurstation (ns_code, nsc_desc) VALUES ('NS1', 'WARD A')")
        TestDb.Exec("INSERT INTO bed (bd_code, bdc_no, ns_code) VALUES ('B1', '101', 'NS1')")
        TestDb.Exec("INSERT INTO admnreason (rs_code, rsc_desc) VALUES ('R1', 'FEVER')")
        TestDb.Exec("INSERT INTO ipadmiss (ip_no, pt_no, ptc_ptname, sa_code, do_code, rs_code, bd_code, ipc_mhcode, ipd_date) VALUES ('IP1', 'P1', 'JOHN MATHEW', 'MR', 'D001', 'R1', 'B1', '01', $1)", Admitted)
        ' The allotment links IP1 to bed B1, whose nurse station supplies the WARD A the list must
        ' show.
        TestDb.Exec("INSERT INTO rmall (ip_no, bd_code, rmc_occupby) VALUES ('IP1', 'B1', 'P')")

        ' The admission lies within the day passed, so it is the single row returned, with its
        ' ward read through the bed.
        Dim list As DataTable = New IPAdmissionBLL().GetIPList(Date.Today)

        Assert.Equal("IP1", list.Rows.Cast(Of DataRow).Single()("IP_NO"))
        Assert.Equal("WARD A", list.Rows(0)("NSC_DESC"))
    End Sub

    <Fact>
    Public Sub AdmissionWithoutReasonIsReadBackAndPrintedOncePerHospital()
        TestDb.StartPage()
        ' Hospital is emptied and then given two rows, so GetPatientInfo must pick the one for the
        ' hospital code passed rather than return one row per hospital.
        TestDb.Empty("ipadmiss", "patient", "doctor", "bed", "roomcategory", "admnreason", "patient_paymenttype", "hospital", "salutation", "roommaster")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname, sa_code) VALUES ('P1', 'JOHN MATHEW', 'MR')")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MR', 'Mr.')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR')")
        TestDb.Exec("INSERT INTO bed (bd_code, bdc_no) VALUES ('B1', '101')")
        TestDb.Exec("INSERT INTO roomcategory (rc_code, rcc_desc) VALUES ('RC1', 'DELUXE')")
        TestDb.Exec("INSERT INTO hospital (ho_code, hoc_web_imagepath) VALUES ('01', '/img01'), ('02', '/img02')")
        Try
            ' rs_code is left null, so the reason has to be joined optionally: RSC_DESC comes back
            ' DBNull instead of the admission being dropped.
            TestDb.Exec("INSERT INTO ipadmiss (ip_no, pt_no, do_code, bd_code, rc_code, ipc_mhcode, ipd_date) VALUES ('IP1', 'P1', 'D001', 'B1', 'RC1', '01', $1)", Admitted)
            Dim admission As New IPAdmissionBLL

            Dim found As DataTable = admission.GetAdmittedPatientDetails("IP1")
            Assert.Equal(1, found.Rows.Count)
            Assert.True(IsDBNull(found.Rows(0)("RSC_DESC")))
            Dim info As DataTable = admission.GetPatientInfo("P1", "01")
            Assert.Equal("/img01", info.Rows.Cast(Of DataRow).Single()("PATH"))
        Finally
            ' Only hospital 02 is removed, leaving 01 in place for the other facts.
            TestDb.Exec("DELETE FROM hospital WHERE ho_code = '02'")
        End Try
    End Sub

    <Fact>
    Public Sub FreeBedsAndTheWorkingDateOfTheHospitalAreRead()
        TestDb.StartPage()
        TestDb.Empty("bed", "nurstation", "roomtype", "roommaster", "ipparam")
        TestDb.Exec("INSERT INTO nurstation (ns_code, nsc_desc) VALUES ('NS1', 'WARD A')")
        TestDb.Exec("INSERT INTO roomtype (rt_code, rtc_desc) VALUES ('RT1', 'SINGLE ROOM')")
        ' Three active beds: B1 is 'A', B2 has no occupancy and B3 is 'O'. The expected count of 2
        ' matches the two beds not marked 'O', so a null occupancy counts as free.
        TestDb.Exec("INSERT INTO bed (bd_code, bdc_no, ns_code, rt_code, bdc_status, bdc_occup, bdc_mhcode) VALUES " &
                    "('B1', '101', 'NS1', 'RT1', 'Y', 'A', '01'), ('B2', '102', 'NS1', 'RT1', 'Y', NULL, '01'), ('B3', '103', 'NS1', 'RT1', 'Y', 'O', '01')")
        TestDb.Exec("INSERT INTO ipparam (mh_code, ipd_wdate) VALUES ('01', $1)", Date.Today.AddDays(-1))
        Dim admission As New IPAdmissionBLL

        Assert.Equal(2, admission.checkbedoccupancy("01"))
        ' getdat returns the hospital's working date from IPPARAM, here yesterday, not today's
        ' clock date.
        Assert.Equal(Date.Today.AddDays(-1), CDate(admission.getdat("01")))
    End Sub

    <Fact>
    Public Sub DeathIsFoundByPatientAndSerialTogether()
        TestDb.StartPage()
        TestDb.Empty("deathregmast", "salutation", "doctor", "relation", "bed", "nurstation")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MR', 'Mr.')")
        TestDb.Exec("INSERT INTO nurstation (ns_code, nsc_desc) VALUES ('NS1', 'WARD A')")
        TestDb.Exec("INSERT INTO bed (bd_code, bdc_no, ns_code) VALUES ('B1', '101', 'NS1')")
        ' Both deaths belong to P1, so the lookup has to filter on the serial as well to return
        ' only serial 2.
        TestDb.Exec("INSERT INTO deathregmast (dr_slno, pt_no, sa_code, bd_code) VALUES ('1', 'P1', 'MR', 'B1'), ('2', 'P1', 'MR', 'B1')")

        Dim found As DataTable = New IPAdmissionBLL().GetDeathDetails("P1", "2")

        Assert.Equal("2", found.Rows.Cast(Of DataRow).Single()("DR_SLNO"))
    End Sub

    <Fact>
    Public Sub AdmissionIsSavedAndReadBack()
        TestDb.StartPage()
        ' Every lookup table GetAdmittedPatientDetails joins is emptied, so each description read
        ' back can only come from the rows seeded below.
        TestDb.Empty("ipadmiss", "rmall", "patient", "salutation", "region", "religion", "mstatus", "occupation", "doctor", "relation", "state", "bed",
                     "roomcategory", "admnreason", "schememast", "packagemaster", "admissiontype", "nurstation", "roomtype", "idproofs", "customer",
                     "refhosp", "refdoctor", "patient_paymenttype")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname, ptc_sex) VALUES ('P1', 'JOHN MATHEW', 'M')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR')")
        TestDb.Exec("INSERT INTO nurstation (ns_code, nsc_desc) VALUES ('NS1', 'WARD A')")
        TestDb.Exec("INSERT INTO roomtype (rt_code, rtc_desc) VALUES ('RT1', 'SINGLE ROOM')")
        ' The bed starts as 'A'. After the save it must read 'O', which is how the admission marks
        ' it occupied.
        TestDb.Exec("INSERT INTO bed (bd_code, bdc_no, ns_code, rt_code, bdc_occup) VALUES ('B1', '101', 'NS1', 'RT1', 'A')")
        TestDb.Exec("INSERT INTO roomcategory (rc_code, rcc_desc) VALUES ('RC1', 'DELUXE')")
        TestDb.Exec("INSERT INTO admnreason (rs_code, rsc_desc) VALUES ('R1', 'FEVER')")
        ' The DTO carries the bed, room category, room type, doctor, reason, user and hospital
        ' codes that the details query resolves to names.
        Dim admission As New IpAdmissionDTO With {.admissionDate = Admitted, .PatientNo = "P1", .PatientName = "JOHN MATHEW", .Ptc_Sex = "M",
            .Ptn_YearAge = 45, .bdCode = "B1", .rcCode = "RC1", .rt_code = "RT1", .doCode = "D001", .rsCode = "R1", .usCode = "ADMN", .mhCode = "01",
            .ptCode = "GEN", .ipcdiagnosis = "VIRAL FEVER"}

        ' Nothing is passed as the second argument, and the return value is the new admission
        ' number that the read-back uses.
        Dim ipNo = New IPAdmissionBLL().SaveAdmission(admission, Nothing)
        Dim found As DataTable = New IPAdmissionBLL().GetAdmittedPatientDetails(ipNo)

        ' The first number from an empty IPADMISS is hospital 01, the two-digit year and counter
        ' 000001.
        Assert.Equal("01" & Date.Today.ToString("yy") & "000001", ipNo)
        Assert.Equal(1, found.Rows.Count)
        Assert.Equal("JOHN MATHEW", found.Rows(0)("PTC_PTNAME"))
        Assert.Equal(Admitted, found.Rows(0)("IPD_DATE"))
        Assert.Equal("ANIL KUMAR", found.Rows(0)("DOC_NAME"))
        Assert.Equal("101", found.Rows(0)("BDC_NO"))
        Assert.Equal("WARD A", found.Rows(0)("NSC_DESC"))
        Assert.Equal("SINGLE ROOM", found.Rows(0)("RTC_DESC"))
        Assert.Equal("DELUXE", found.Rows(0)("RCC_DESC"))
        Assert.Equal("FEVER", found.Rows(0)("RSC_DESC"))
        Assert.Equal("VIRAL FEVER", found.Rows(0)("IPC_DIAGNOSIS"))
        ' The allotment's occupied date is the admission time taken from the DTO, not the moment
        ' of saving.
        Dim allotment = TestDb.Rows("SELECT bd_code, rmd_occupdate, rmc_occuptype FROM rmall WHERE ip_no = $1", ipNo)
        Assert.Equal(1, allotment.Rows.Count)
        Assert.Equal("B1", allotment.Rows(0)("bd_code"))
        Assert.Equal(Admitted, allotment.Rows(0)("rmd_occupdate"))
        Assert.Equal("O", TestDb.Rows("SELECT bdc_occup FROM bed WHERE bd_code = 'B1'").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub RoomIsBookedAndChanged()
        TestDb.StartPage()
        TestDb.Empty("bedbooking", "roomtype", "doctor", "admnreason")
        TestDb.Exec("INSERT INTO roomtype (rt_code, rtc_desc) VALUES ('RT1', 'SINGLE ROOM')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR'), ('D002', 'RENU GEORGE')")
        TestDb.Exec("INSERT INTO admnreason (rs_code, rsc_desc) VALUES ('R1', 'SURGERY')")
        Dim admission As New IPAdmissionBLL
        Dim bookedFor As Date = Date.Today.AddDays(3)

        ' The first call with 'N' books 09:00 three days ahead. The second with 'E' and serial '1'
        ' edits that booking, switching the doctor and moving it to midnight.
        Assert.True(admission.SaveRoomBooking("P1", "JOHN MATHEW", "RT1", "D001", "R1", bookedFor.AddHours(9), "01", Admitted, "N"))
        Assert.True(admission.SaveRoomBooking("P1", "JOHN MATHEW", "RT1", "D002", "R1", bookedFor, "01", Admitted, "E", "1"))

        Dim booking As DataTable = admission.GetRoomBookingData("1")
        ' One row shows the edit replaced the booking instead of adding a second one.
        Assert.Equal(1, booking.Rows.Count)
        Assert.Equal("P1", booking.Rows(0)("PT_NO"))
        Assert.Equal("RENU GEORGE", booking.Rows(0)("DOC_NAME"))
        Assert.Equal("SINGLE ROOM", booking.Rows(0)("RTC_DESC"))
        Assert.Equal("SURGERY", booking.Rows(0)("RSC_DESC"))
        ' BKD_BOOKING comes back as dd/MM/yyyy text, not as a date, so it is compared with a
        ' formatted string.
        Assert.Equal(bookedFor.ToString("dd/MM/yyyy"), booking.Rows(0)("BKD_BOOKING"))
        ' After the edit, checkRoomBooking finds one booking for the patient on that day.
        Assert.Equal(1, admission.checkRoomBooking("P1", bookedFor))
    End Sub

    <Fact>
    Public Sub ReadmissionApprovalIsRequestedAsPending()
        TestDb.StartPage()
        TestDb.Empty("reipapproval", "ipadmiss", "doctor", "salutation", "bed")
        TestDb.Exec("INSERT INTO ipadmiss (ip_no, pt_no, ptc_ptname, sa_code, bd_code) VALUES ('IP1', 'P1', 'JOHN MATHEW', 'MR', 'B1')")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MR', 'Mr.')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR')")
        TestDb.Exec("INSERT INTO bed (bd_code, bdc_no) VALUES ('B1', '101')")
        ' The DTO carries no request user, request date or status; the BLL supplies those, as the
        ' checks below show.
        Dim request As New ReIPApprovalDTO With {.RIC_PTNO = "P1", .RIC_PREIPNO = "IP1", .RID_PREADMNDATE = Admitted.AddDays(-10),
            .RID_PREDISDATE = Admitted.AddDays(-2), .RIC_PREDISDOCODE = "D001", .RIC_PREDISFROM = "W", .RIC_REQREASON = "RELAPSE"}

        Assert.True(New IPAdmissionBLL().SaveReApprovalRequest(request))

        ' An empty second argument and 'P' select the patient's pending requests.
        Dim pending As DataTable = New IPAdmissionBLL().GetReapprovalDetails("P1", "", "P")
        Assert.Equal(1, pending.Rows.Count)
        ' RI_SLNO is compared as text because the first request from an empty table is numbered 1.
        Assert.Equal("1", pending.Rows(0)("RI_SLNO").ToString())
        Assert.Equal("RELAPSE", pending.Rows(0)("RIC_REQREASON"))
        ' ADMN appears as the requesting user although the DTO sets none, so the save takes the
        ' user itself.
        Assert.Equal("ADMN", pending.Rows(0)("RIC_REQUSCODE"))
        ' ptname is the salutation alias followed by the patient name recased to title case.
        Assert.Equal("Mr. John Mathew", pending.Rows(0)("ptname"))
        Assert.Equal(Date.Today, CDate(pending.Rows(0)("RID_REQDATE")).Date)
    End Sub

    <Fact>
    Public Sub AdvanceIsTakenAndCancelled()
        TestDb.StartPage()
        TestDb.Empty("ipadvance", "applog", "ipadmiss", "salutation", "patient", "bed", "roommaster")
        TestDb.Exec("INSERT INTO ipadmiss (ip_no, pt_no, ptc_ptname, sa_code, bd_code, ipd_date) VALUES ('IP1', 'P1', 'JOHN MATHEW', 'MR', 'B1', $1)", Admitted)
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MR', 'Mr.')")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname, ptc_sex, ptn_yearage) VALUES ('P1', 'JOHN MATHEW', 'M', 45)")
        TestDb.Exec("INSERT INTO bed (bd_code, bdc_no) VALUES ('B1', '101')")
        Dim advance As New IPAdvanceDTO With {.IPNO = "IP1", .PT_NO = "P1", .TotAdvAmount = 5000, .CashAmount = 5000, .AdvType = "C", .AdvDescription = "ADVANCE FOR SURGERY",
            .CN_CODE = "CN1", .FinYear = "2025"}
        Dim admission As New IPAdmissionBLL

        ' Success is reported as the string "True", and the generated SLNO and AdvNO are written
        ' back into the DTO passed in, which is why the next lines read them from it.
        Assert.Equal("True", admission.SaveAdvanceEntry(advance, Nothing))
        Dim saved As DataTable = admission.AdvanceDetails(advance.SLNO)
        ' SLNO is the finance year, then 01, then a six-digit counter, and AdvNO is that counter
        ' alone.
        Assert.Equal("202501000001", advance.SLNO)
        Assert.Equal("000001", advance.AdvNO)
        Assert.Equal(1, saved.Rows.Count)
        Assert.Equal(5000D, CDec(saved.Rows(0)("ARN_AMOUNT")))
        Assert.Equal("ADVANCE FOR SURGERY", saved.Rows(0)("ARC_DESCRIPTION"))
        Assert.Equal("ADMN", saved.Rows(0)("US_CODE"))
        ' A new advance has ARC_CANCEL null; only a cancellation sets it.
        Assert.True(IsDBNull(saved.Rows(0)("ARC_CANCEL")))

        ' A cancellation needs only the serial and the 'C' flag. Mode 'D' together with the
        ' ApplogDto marks the advance cancelled and writes a log row holding the reason.
        Dim cancel As New IPAdvanceDTO With {.SLNO = advance.SLNO, .Cancel = "C"}
        Dim log As New ApplogDto With {.APC_MODULE = "IPADV", .APC_DOCNO = advance.SLNO, .APC_TYPE = "CANCEL", .PT_NO = "P1", .US_CODE = "ADMN", .APC_REASON = "WRONG PATIENT"}
        Assert.Equal("True", admission.SaveAdvanceEntry(cancel, log, "D"))
        Assert.Equal("C", admission.AdvanceDetails(advance.SLNO).Rows(0)("ARC_CANCEL"))
        Assert.Equal("WRONG PATIENT", TestDb.Rows("SELECT apc_reason FROM applog WHERE apc_docno = $1", advance.SLNO).Rows(0)(0))
    End Sub

    <Fact>
    Public Sub DiscountVoucherIsNumberedAndTotalledOnTheBill()
        TestDb.StartPage()
        TestDb.Empty("ipreceipt")
        Dim voucher As New DiscountVoucherDto With {.DMC_SLNO = "DB1", .DMC_TYPE = "F", .PT_NO = "P1", .IRN_DISCOUNT = "750", .DA_CODE = "DA1", .IRC_DESC = "STAFF DISCOUNT",
            .IRN_TOTAL = "750", .CN_CODE = "CN1", .IRC_FINYEAR = "2025"}
        ' Both strings start empty and are filled by savediscount, so they must be passed by
        ' reference.
        Dim serialNo As String = ""
        Dim voucherNo As String = ""

        Assert.True(New IPAdmissionBLL().savediscount(voucher, serialNo, voucherNo))

        ' The serial is today's year, 01 and counter 000001, and the voucher number repeats the
        ' counter.
        Assert.Equal(Date.Today.Year & "01000001", serialNo)
        Assert.Equal("000001", voucherNo)
        ' getdiscount looks the totals up by the bill serial DB1 given in the DTO, not by the new
        ' receipt serial.
        Dim totals As DataTable = New IPAdmissionBLL().getdiscount("DB1")
        Assert.Equal(750D, CDec(totals.Rows(0)("IRN_DISCOUNT")))
        ' The row goes into IPRECEIPT with screen DISCOUNT. The user and hospital come from the
        ' BLL, since the DTO carries neither.
        Dim row = TestDb.Rows("SELECT irc_screen, us_code, ipc_mhcode, pt_no FROM ipreceipt WHERE irc_slno = $1", serialNo).Rows(0)
        Assert.Equal("DISCOUNT", row("irc_screen"))
        Assert.Equal("ADMN", row("us_code"))
        Assert.Equal("01", row("ipc_mhcode"))
    End Sub

    <Fact>
    Public Sub OpBillsAndAdvancesMoveToTheAdmission()
        TestDb.StartPage()
        TestDb.Empty("billmast", "pbillmast", "receiptmast", "opadvance", "ipadvance", "ipadmiss", "visitdetl")
        TestDb.Exec("INSERT INTO ipadmiss (ip_no, pt_no) VALUES ('IP1', 'P1')")
        TestDb.Exec("INSERT INTO billmast (bmc_slno, pt_no, bmc_cacr) VALUES ('LB1', 'P1', 'O'), ('LB2', 'P1', 'O')")
        TestDb.Exec("INSERT INTO pbillmast (bmc_slno, pt_no, bmc_cacr) VALUES ('PB1', 'P1', 'O')")
        TestDb.Exec("INSERT INTO receiptmast (rpc_slno, pt_no) VALUES ('RP1', 'P1')")
        ' This OP advance is what GetAdvanceDataOpTransfer finds before the move; afterwards it
        ' returns no rows.
        TestDb.Exec("INSERT INTO opadvance (ar_slno, pt_no, mh_code, arn_amount) VALUES ('OA1', 'P1', '01', 2000)")
        TestDb.Exec("INSERT INTO visitdetl (vsc_slno, pt_no, vsc_status) VALUES ('V1', 'P1', 'O')")
        Dim admission As New IPAdmissionBLL
        Assert.Equal(1, admission.GetAdvanceDataOpTransfer("P1").Rows.Count)

        ' Only LB1, PB1, RP1 and one advance are passed, so LB2 must keep a null admission. 'Y'
        ' fills ipadmiss.ipc_taxreq, and V1 names the visit to close.
        Assert.True(admission.SaveOpBillTransfer(New List(Of billMastDto) From {New billMastDto With {.BMC_SLNO = "LB1"}},
                                                 New List(Of OPBillTransferDto) From {New OPBillTransferDto With {.BMC_SLNO = "PB1"}},
                                                 New List(Of IPAdvanceDTO) From {New IPAdvanceDTO With {.PT_NO = "P1", .TotAdvAmount = 2000, .CashAmount = 2000, .AdvType = "C", .CN_CODE = "CN1"}},
                                                 New List(Of ReceiptDTO) From {New ReceiptDTO With {.Rpc_SlNo = "RP1"}}, "IP1", "Y", "V1"))

        Dim bills = TestDb.Rows("SELECT bmc_slno, ip_no, bmc_transfer FROM billmast ORDER BY bmc_slno")
        Assert.Equal("IP1", bills.Rows(0)("ip_no"))
        Assert.Equal("Y", bills.Rows(0)("bmc_transfer"))
        ' LB2 was not passed, so it stays with no admission, showing the transfer touches only the
        ' bills named.
        Assert.True(IsDBNull(bills.Rows(1)("ip_no")))
        Assert.Equal("IP1", TestDb.Rows("SELECT ip_no FROM pbillmast WHERE bmc_slno = 'PB1'").Rows(0)(0))
        Assert.Equal("Y", TestDb.Rows("SELECT rpc_transfer FROM receiptmast WHERE rpc_slno = 'RP1'").Rows(0)(0))
        Assert.Equal(0, admission.GetAdvanceDataOpTransfer("P1").Rows.Count)
        ' The OP advance is re-created in IPADVANCE under IP1 with the same amount and transfer
        ' flag 'Y'.
        Dim moved = TestDb.Rows("SELECT ip_no, arn_amount, arc_transfer FROM ipadvance")
        Assert.Equal(1, moved.Rows.Count)
        Assert.Equal(2000D, CDec(moved.Rows(0)("arn_amount")))
        Assert.Equal("Y", moved.Rows(0)("arc_transfer"))
        Assert.Equal("Y", TestDb.Rows("SELECT ipc_taxreq FROM ipadmiss WHERE ip_no = 'IP1'").Rows(0)(0))
        ' The visit passed last moves from status 'O' to 'I'.
        Assert.Equal("I", TestDb.Rows("SELECT vsc_status FROM visitdetl WHERE vsc_slno = 'V1'").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub DeathIsRegisteredWithItsIcdCodesAndEdited()
        TestDb.StartPage()
        TestDb.Empty("deathregmast", "deathicds", "salutation", "doctor", "relation", "bed", "nurstation")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MR', 'Mr.')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR'), ('D002', 'RENU GEORGE')")
        TestDb.Exec("INSERT INTO nurstation (ns_code, nsc_desc) VALUES ('NS1', 'WARD A')")
        TestDb.Exec("INSERT INTO bed (bd_code, bdc_no, ns_code) VALUES ('B1', '101', 'NS1')")
        Dim death As New DeathEntryDto With {.DR_NO = "DR1", .DRD_DATE = Date.Today, .PT_NO = "P1", .SA_CODE = "MR", .PTC_PTNAME = "JOHN MATHEW", .DRC_SEX = "M",
            .PTN_YEARAGE = "70", .DRD_ADMN = Admitted.AddDays(-5), .DRD_DEATH = Admitted, .BD_CODE = "B1", .DRC_ADDOCODE = "D001", .DRC_DECDOCODE = "D001",
            .DRC_TYPE = "N", .IPOP = "I", .IP_No = "IP1", .DRC_REGNO = "REG7"}
        ' Two ICD codes, the first marked primary, are saved with the first death entry.
        Dim icds As New List(Of DeathIcdDto) From {New DeathIcdDto With {.IC_CODE = "I21", .PRIMARY = 1}, New DeathIcdDto With {.IC_CODE = "E11", .PRIMARY = 0}}
        Dim admission As New IPAdmissionBLL

        ' Mode 'N' saves a new death and returns its serial: today's year, 01, counter 000001.
        Dim drSlno As String = admission.SaveDeathEntry(icds, death, "N")
        Assert.Equal(Date.Today.Year & "01000001", drSlno)
        death.DRC_DECDOCODE = "D002"
        ' Mode 'E' saves under the same serial with only I21 and a new declaring doctor. Only I21
        ' remains afterwards, so an edit replaces the code list rather than adding to it.
        Assert.Equal(drSlno, admission.SaveDeathEntry(icds.Take(1).ToList(), death, "E"))

        Dim found As DataTable = admission.GetDeathDetails("", drSlno)
        Assert.Equal(1, found.Rows.Count)
        Assert.Equal("JOHN MATHEW", found.Rows(0)("PTC_PTNAME"))
        Assert.Equal("ANIL KUMAR", found.Rows(0)("DR_ADMITTED"))
        ' DR_ADMITTED and DR_DECALRED hold the admitting and declaring doctors' names, and only
        ' the declaring one changed in the edit.
        Assert.Equal("RENU GEORGE", found.Rows(0)("DR_DECALRED"))
        Assert.Equal("WARD A", found.Rows(0)("NSC_DESC"))
        Assert.Equal(Admitted, found.Rows(0)("DRD_DEATH"))
        Dim codes = TestDb.Rows("SELECT ic_code, dic_mhcode FROM deathicds WHERE dr_slno = $1", drSlno)
        Assert.Equal(1, codes.Rows.Count)
        Assert.Equal("I21", codes.Rows(0)("ic_code"))
        ' dic_mhcode is 01 though the ICD DTOs carry no hospital, so the save supplies it.
        Assert.Equal("01", codes.Rows(0)("dic_mhcode"))
    End Sub

    <Fact>
    Public Sub BirthIsRegisteredWithBabiesStillBirthAndDoctors()
        TestDb.StartPage()
        TestDb.Empty("birthregmast", "brithregdetl", "stillbrithregdetl", "brithregdoc", "patient", "salutation", "doctor", "admnreason", "ipadmiss",
                     "icdscodes", "icdscategory")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname, sa_code) VALUES ('P1', 'MARY JOSEPH', 'MRS'), ('P2', 'BABY OF MARY', 'BO')")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MRS', 'Mrs.'), ('BO', 'B/o')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'RENU GEORGE')")
        TestDb.Exec("INSERT INTO icdscodes (ic_code, icc_desc, it_code) VALUES ('P95', 'STILLBIRTH', 'T1')")
        TestDb.Exec("INSERT INTO icdscategory (it_code, itc_desc) VALUES ('T1', 'PERINATAL')")
        Dim mother As New BirthRegDto With {.PtDate = Date.Today, .PtNo = "P1", .PatIpno = "IP1", .PatName = "MARY JOSEPH", .BrnAge = "29", .BdCode = "B1",
            .BrcHusband = "JOSEPH", .BrnTotal = "2", .BrnLive = "1", .brcRegNo = "BR7", .UsCode = "ADMN"}
        ' A live baby gets its own patient and admission numbers, which loadChildDetails reads
        ' back.
        Dim live As New List(Of BirthRegDto) From {New BirthRegDto With {.childPtNo = "P2", .brcSex = "F", .brdDate = Admitted, .childIpno = "IP2", .BRN_WEIGHT = "3.1"}}
        ' A still birth carries a cause, a doctor and an ICD code, which must exist in ICDSCODES
        ' with its category.
        Dim still As New List(Of BirthRegDto) From {New BirthRegDto With {.brdDate = Admitted, .brcSex = "M", .brCause = "CORD PROLAPSE", .DoCode = "D001", .IcCode = "P95"}}
        Dim admission As New IPAdmissionBLL

        ' Arguments go mother, still births, live births, then attending doctor codes; the
        ' still-birth list comes before the live one.
        Assert.True(admission.SaveBirthEntry(mother, still, live, New List(Of String) From {"D001"}))

        ' The generated serial is written back into the mother DTO as plain "1", not in the
        ' year-prefixed form of other registers.
        Assert.Equal("1", mother.brSlno)
        Dim master As DataTable = admission.loadBirthPatientOPDetails("1")
        Assert.Equal("MARY JOSEPH", master.Rows(0)("PTC_PTNAME"))
        Assert.Equal("JOSEPH", master.Rows(0)("BRC_HUSBAND"))
        Dim babies As DataTable = admission.loadChildDetails("1")
        Assert.Equal(1, babies.Rows.Count)
        ' Columns such as Patient# and CauseOfDeath are display captions the loaders give their
        ' results.
        Assert.Equal("P2", babies.Rows(0)("Patient#"))
        Assert.Equal("IP2", babies.Rows(0)("CHILD_IPNO"))
        Dim doctors As DataTable = admission.loadBirthDoctor("1")
        Assert.Equal("RENU GEORGE", doctors.Rows(0)("DOC_NAME"))
        Dim stillBirths As DataTable = admission.loadStillBirth("1")
        Assert.Equal(1, stillBirths.Rows.Count)
        Assert.Equal("CORD PROLAPSE", stillBirths.Rows(0)("CauseOfDeath"))
        ' The stored sex 'M' comes back spelled out as Male.
        Assert.Equal("Male", stillBirths.Rows(0)("Sex"))
    End Sub

    <Fact>
    Public Sub DoctorTransfersAreNumberedPerHospitalAndYear()
        TestDb.StartPage()
        TestDb.Empty("transferdoc")
        Dim admission As New IPAdmissionBLL

        Assert.True(admission.SaveTransferDoctorSingle("D001", "D002", "IP1", "01", "ADMN"))
        ' The second transfer of the same admission gets the next serial of the hospital's year,
        ' and its current doctor is the previous new one.
        Assert.True(admission.SaveTransferDoctorSingle("D002", "D003", "IP1", "01", "ADMN"))

        Dim transfers = TestDb.Rows("SELECT tr_slno, tr_crdocode, tr_nwdocode, mh_code FROM transferdoc ORDER BY tr_slno")
        Assert.Equal({Date.Today.Year & "01000001", Date.Today.Year & "01000002"}, transfers.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("tr_slno"))).ToArray())
        Assert.Equal("D003", transfers.Rows(1)("tr_nwdocode"))
        Assert.Equal("D002", transfers.Rows(1)("tr_crdocode"))
    End Sub

    <Fact>
    Public Sub BedIsBlockedUnderANewNumber()
        TestDb.StartPage()
        TestDb.Empty("roomblocking", "bed")
        TestDb.Exec("INSERT INTO bed (bd_code, bdc_occup) VALUES ('B1', 'A')")

        ' The blocked hours are passed as the text "6" and stored as the number 6, and the bed
        ' flips from 'A' to 'B'.
        Assert.True(New IPAdmissionBLL().saveRoomBlocking("P1", "B1", "6", Date.Today.AddHours(9), "SURGERY", "ADMN", "01"))

        Dim block = TestDb.Rows("SELECT rbc_slno, pt_no, rbd_date, rbn_blockedhr, rbc_purpose FROM roomblocking").Rows.Cast(Of DataRow).Single()
        Assert.Equal(Date.Today.Year & "01000001", block("rbc_slno"))
        Assert.Equal(Date.Today.AddHours(9), block("rbd_date"))
        Assert.Equal(6D, block("rbn_blockedhr"))
        Assert.Equal("B", TestDb.Rows("SELECT bdc_occup FROM bed").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub SchemeRateAndDiscountFollowTheBillType()
        TestDb.StartPage()
        TestDb.Empty("schemeip", "schemeop")
        ' Two in-patient rates for the same scheme and procedure differ only in room category, so
        ' RC2 selects 700 and 5 percent.
        TestDb.Exec("INSERT INTO schemeip (sc_code, pd_code, rc_code, scc_mhcode, scn_iprate, scn_discountper) VALUES ('S1', 'XRAY', 'RC1', '01', 500, 10), ('S1', 'XRAY', 'RC2', '01', 700, 5)")
        TestDb.Exec("INSERT INTO schemeop (sc_code, pd_code, scc_mhcode, scn_oprate, scn_discountper) VALUES ('S1', 'XRAY', '01', 300, 20)")
        Dim admission As New IPAdmissionBLL

        Assert.Equal("700", admission.GetSchemeRate("S1", "I", "RC2", "XRAY", "01"))
        Assert.Equal("5", admission.GetSchemeDiscount("S1", "I", "RC2", "XRAY", "01"))
        ' Bill type 'O' reads SCHEMEOP, where room category does not apply and is passed empty.
        Assert.Equal("300", admission.GetSchemeRate("S1", "O", "", "XRAY", "01"))
        Assert.Equal("20", admission.GetSchemeDiscount("S1", "O", "", "XRAY", "01"))
        ' A procedure with no scheme row gives "0" as text rather than nothing.
        Assert.Equal("0", admission.GetSchemeRate("S1", "O", "", "ECG", "01"))
    End Sub

    <Fact>
    Public Sub RegisteredDeathAndDischargeBillAreFound()
        TestDb.StartPage()
        TestDb.Empty("deathregmast", "disbillmast")
        TestDb.Exec("INSERT INTO deathregmast (dr_slno, pt_no) VALUES ('1', 'P0001')")
        ' D2 is cancelled with 'Y', and its admission reports 'N', so only an uncancelled
        ' discharge bill counts.
        TestDb.Exec("INSERT INTO disbillmast (dmc_slno, ip_no, mh_code, dmc_cancel) VALUES ('D1', 'IP1', '01', NULL), ('D2', 'IP2', '01', 'Y')")
        Dim bll As New IPAdmissionBLL()

        Assert.Equal("Y", bll.ChkDeathEntryDuplication("P0001"))
        Assert.Equal("N", bll.ChkDeathEntryDuplication("P0002"))
        Assert.Equal("Y", bll.CheckDischargeStatus("IP1", "01"))
        Assert.Equal("N", bll.CheckDischargeStatus("IP2", "01"))
    End Sub

    <Fact>
    Public Sub CashTakenForAnAdmissionIsCheckedAgainstTheLimits()
        TestDb.StartPage()
        TestDb.Empty("ipparam", "ipadvance")
        TestDb.Exec("INSERT INTO ipparam (mh_code, ipn_cashalertlimit, ipn_cashblocklimit) VALUES ('01', 20000, 50000)")
        ' The 15000 advance is cancelled, so only 30000 counts as cash already taken.
        TestDb.Exec("INSERT INTO ipadvance (ip_no, arn_cash, arc_cancel) VALUES ('IP1', 30000, 'N'), ('IP1', 15000, 'Y')")
        Dim bll As New IPAdmissionBLL

        ' Mode 'D' checks the block limit: 30000 taken plus 25000 is 55000, over 50000, so the
        ' message offers 50000 − 30000 = 20000.
        Assert.Equal("Cash limit will exceed,Please collect Rs. 20000 only as cash", bll.CheckCashLimit(25000, "D", "IP1", "01", 0))
        ' The same amount with 10000 as the last argument passes, and "0" is returned in place of
        ' a message.
        Assert.Equal("0", bll.CheckCashLimit(25000, "D", "IP1", "01", 10000))
        ' Mode 'A' checks the alert limit instead and reports the total of 55000 against 20000.
        Assert.Equal("Cash collected for this admission will be Rs. 55000, above the cash alert limit of Rs. 20000", bll.CheckCashLimit(25000, "A", "IP1", "01", 0))
    End Sub

    <Fact>
    Public Sub PaidDischargeBillIsReadOnceWhateverTheNumberOfHospitals()
        TestDb.StartPage()
        TestDb.Empty("disbillmast", "ipadmiss", "hospital", "salutation")
        ' Two hospital rows are seeded, and the bill must still come back once, not once per
        ' hospital.
        TestDb.Exec("INSERT INTO hospital (ho_code, hoc_name) VALUES ('01', 'GENERAL HOSPITAL'), ('02', 'CITY CLINIC')")
        Try
            TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MR', 'Mr.')")
            TestDb.Exec("INSERT INTO ipadmiss (ip_no, dmc_slno, sa_code) VALUES ('IP1', 'DM1', 'MR')")
            TestDb.Exec("INSERT INTO disbillmast (dmc_slno, ip_no, dm_no, dmd_date, dmc_cacr, dmn_netamt, dmn_recvd) VALUES ('DM1', 'IP1', 'B7', $1, 'C', 1000, 600)", Admitted)

            ' Bill number, day and the 'C' flag select the bill. DMN_RECVD is the 600 received,
            ' not the 1000 net.
            Dim paid As DataTable = New IPAdmissionBLL().billpaid("B7", Date.Today, "C")

            Assert.Equal(1, paid.Rows.Count)
            Assert.Equal(600D, CDec(paid.Rows(0)("DMN_RECVD")))
        Finally
            TestDb.Exec("DELETE FROM hospital WHERE ho_code = '02'")
        End Try
    End Sub

    <Fact>
    Public Sub AdmissionSummaryKeepsAdmissionsWithACancelledAdvanceOrRefund()
        TestDb.StartPage()
        TestDb.Empty("ipadmiss", "salutation", "doctor", "disbillmast", "rmall", "bed", "nurstation", "ipadvance", "ipreceipt")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MR', 'Mr.')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR')")
        TestDb.Exec("INSERT INTO nurstation (ns_code, nsc_alias) VALUES ('NS1', 'WA')")
        TestDb.Exec("INSERT INTO bed (bd_code, bdc_no, ns_code) VALUES ('B1', '101', 'NS1')")
        TestDb.Exec("INSERT INTO ipadmiss (ip_no, pt_no, sa_code, do_code, ipd_date, dmc_slno) VALUES ('IP1', 'P1', 'MR', 'D001', $1, 'DM1'), ('IP2', 'P1', 'MR', 'D001', $1, NULL)", Admitted)
        TestDb.Exec("INSERT INTO rmall (ip_no, bd_code, rmc_occupby, rmd_occupdate) VALUES ('IP1', 'B1', 'P', $1), ('IP2', 'B1', 'P', $1)", Admitted)
        TestDb.Exec("INSERT INTO disbillmast (dmc_slno, ip_no, dm_no, dmn_netamt) VALUES ('DM1', 'IP1', 'B7', 1000)")
        ' IP2's only advance is cancelled, while IP1's advance A1 is live.
        TestDb.Exec("INSERT INTO ipadvance (ar_slno, ip_no, ar_no, arn_amount, arc_cancel) VALUES ('A1', 'IP1', 'AR1', 500, NULL), ('A2', 'IP2', 'AR2', 300, 'C')")
        ' The only receipt, against A1, is cancelled too.
        TestDb.Exec("INSERT INTO ipreceipt (irc_slno, dmc_slno, dmc_type, ir_no, irn_balance, irc_cancel) VALUES ('R1', 'A1', 'A', 'IR1', 200, 'C')")

        Dim summary As DataTable = New IPAdmissionBLL().AdmissionSummary(Date.Today, "P1", Date.Today)

        ' Both admissions stay listed; cancelled items only leave their columns blank.
        Assert.Equal({"IP1", "IP2"}, summary.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("IP_NO"))).OrderBy(Function(x) x).ToArray())
        Dim billed As DataRow = summary.Rows.Cast(Of DataRow).Single(Function(r) CStr(r("IP_NO")) = "IP1")
        Assert.Equal("AR1", billed("ARNO"))
        ' IRNO is null because A1's one receipt is cancelled, while ARNO still shows the live
        ' advance.
        Assert.True(IsDBNull(billed("IRNO")))
        ' IP2's advance is cancelled, so ARNO is null for it.
        Assert.True(IsDBNull(summary.Rows.Cast(Of DataRow).Single(Function(r) CStr(r("IP_NO")) = "IP2")("ARNO")))
    End Sub

    <Fact>
    Public Sub AdvanceBalanceCountsReceiptsThatAreNotCancelled()
        TestDb.StartPage()
        TestDb.Empty("ipreceipt")
        ' R1 and R3 are live and R2 is cancelled, all against advance A1.
        TestDb.Exec("INSERT INTO ipreceipt (irc_slno, dmc_slno, irn_balance, irc_cancel) VALUES ('R1', 'A1', 300, NULL), ('R2', 'A1', 200, 'C'), ('R3', 'A1', 100, NULL)")

        ' 300 + 100 = 400 once the cancelled 200 is left out, and the result is text.
        Assert.Equal("400", New IPAdmissionBLL().CheckAdvanceRefund("A1"))
    End Sub

    <Fact>
    Public Sub ReceiptIsPostedUpToTheLatestPostingDate()
        TestDb.StartPage()
        TestDb.Empty("ipreceipt", "post")
        ' Two posting dates for the hospital; the later one, today, is the cut-off.
        TestDb.Exec("INSERT INTO post (mh_code, poc_flag, pod_date) VALUES ('01', 'IPP', $1), ('01', 'IPP', $2)", Date.Today.AddDays(-10), Date.Today)
        TestDb.Exec("INSERT INTO ipreceipt (irc_slno, ird_date, ipc_mhcode) VALUES ('R1', $1, '01'), ('R2', $2, '01')", Date.Today.AddDays(-2), Date.Today.AddDays(1))
        Dim bll As New IPAdmissionBLL

        ' R1, dated two days ago, is on or before the cut-off and gives "1"; R2, dated tomorrow,
        ' gives "0".
        Assert.Equal("1", bll.CheckPostingOfIP("R1"))
        Assert.Equal("0", bll.CheckPostingOfIP("R2"))
    End Sub

    <Fact>
    Public Sub OpTransferWithNoVisitNumbersFindsNoBills()
        TestDb.StartPage()
        TestDb.Empty("pbillmast", "receiptmast")
        Dim bll As New IPAdmissionBLL

        ' An empty visit list, and one holding only a space and a comma, both give no rows instead
        ' of an error.
        Assert.Equal(0, bll.GetPharmacyDataOpTransfer("P1", "IP1", "").Rows.Count)
        Assert.Equal(0, bll.GetConsultationDataOpTransfer("P1", "IP1", " , ").Rows.Count)
    End Sub

    <Fact>
    Public Sub AdvanceAndDeathOfAnAdmissionWithoutABedAreRead()
        TestDb.StartPage()
        TestDb.Empty("ipadvance", "ipadmiss", "patient", "salutation", "users", "hospital", "doctor", "bed", "nurstation", "deathregmast", "relation")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MR', 'Mr.')")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname, sa_code) VALUES ('P1', 'JOHN MATHEW', 'MR')")
        TestDb.Exec("INSERT INTO users (us_code, usc_alias) VALUES ('ADMN', 'ADMIN')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR')")
        TestDb.Exec("INSERT INTO hospital (ho_code, currancy) VALUES ('01', 'RUPEES')")
        ' The admission has no bed code, so PrintAdvance must still return the advance, with
        ' BDC_NO null.
        TestDb.Exec("INSERT INTO ipadmiss (ip_no, pt_no, ptc_ptname, sa_code, do_code, ipc_mhcode, ipd_date) VALUES ('IP1', 'P1', 'JOHN MATHEW', 'MR', 'D001', '01', $1)", Admitted)
        TestDb.Exec("INSERT INTO ipadvance (ar_slno, ip_no, ar_no, arn_amount, arn_cash, us_code, ard_date) VALUES ('A1', 'IP1', 'AR1', 500, 500, 'ADMN', $1)", Admitted)
        TestDb.Exec("INSERT INTO deathregmast (dr_slno, pt_no, sa_code, ip_no, ipop) VALUES ('1', 'P1', 'MR', 'IP1', 'I')")
        Dim admission As New IPAdmissionBLL

        Dim printed As DataTable = admission.PrintAdvance("A1")
        Assert.Equal("AR1", printed.Rows.Cast(Of DataRow).Single()("AR_NO"))
        Assert.True(IsDBNull(printed.Rows(0)("BDC_NO")))
        ' This death row also has no bed, yet GetDeathDetails finds it by patient and serial.
        Assert.Equal("1", admission.GetDeathDetails("P1", "1").Rows.Cast(Of DataRow).Single()("DR_SLNO"))
    End Sub

End Class
