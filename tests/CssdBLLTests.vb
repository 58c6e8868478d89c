' Drives CssdBLL through its sterilisation, radiology booking, recall, damage request, machine
' block and kit return paths against the test database. Each test starts a page, empties the
' tables it touches and seeds master and transaction rows with TestDb.Exec. It then checks both
' the values the BLL returns and the rows it leaves behind. Booking and block times are set
' relative to today, and the kit return tests put the CSSD outlet code into the session before
' saving.
Imports System.Collections.Generic
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' CssdBLL.SaveCSSDprocessStart starts a sterilisation run on a booked machine: the run
''' (CSSDSTERILIZATIONMAST) under the next document number, its kits (CSSDSTERILIZATIONDETL), the
''' booking marked as loaded and the kits' batches as sent ('S'); the run's header and kits and
''' the process-start grid read it back. An outlet's damage request is saved under the number
''' GetDamageRequestSlNo offers and listed by GetDamageRequest. A new radiology booking into a
''' booked slot is refused.
''' </summary>
Public Class CssdBLLTests

    <Fact>
    Public Sub SterilisationRunIsStartedAndReadBack()
        TestDb.StartPage()
        ' Empties every table the run reads or writes, so the run number starts at 1 and the
        ' status counts below see only these rows.
        TestDb.Empty("cssdsterilizationmast", "cssdsterilizationdetl", "equipments", "empmaster", "cssdbooking", "productionmast", "meddesc")
        TestDb.Exec("INSERT INTO equipments (eq_code, eq_name, eq_status) VALUES ('EQ01', 'AUTOCLAVE ONE', 'Y')")
        TestDb.Exec("INSERT INTO empmaster (em_code, emc_name) VALUES ('E01', 'RAVI KUMAR')")
        ' Booking 5 is the one the run loads; its csc_itemadded starts as 'N' so the change to 'Y'
        ' can be seen.
        TestDb.Exec("INSERT INTO cssdbooking (csn_slno, eq_code, csc_itemadded) VALUES (5, 'EQ01', 'N')")
        TestDb.Exec("INSERT INTO meddesc (it_code, itc_desc) VALUES ('K01', 'DRESSING KIT'), ('K02', 'SUTURE KIT')")
        ' Both batches start unsent ('N'); the pmn_qty of 20 is what the kit list later reports as
        ' BQTY for B1.
        TestDb.Exec("INSERT INTO productionmast (it_code, pmc_batchno, pmc_cssdstatus, pmn_qty) VALUES ('K01', 'B1', 'N', 20), ('K02', 'B7', 'N', 5)")
        Dim start As New Date(2024, 3, 5, 9, 5, 0)

        ' NextDocNo is read before saving, and the same number goes into the header and into each
        ' kit line.
        Dim serial = CInt(New CssdBLL().NextDocNo(6))
        Dim run = New CSSDstartEndProcessDto With {.MachineCode = "EQ01", .StartTime = start, .EndTime = start.AddMinutes(90), .ProcessedBy = "E01",
            .User = "ADMN", .serialHdr = serial, .AppointMentNo = 5, .Strtemp = 134, .Strtime = 18, .prevaccum = 0.8, .pressure = "2.1",
            .sterilizationbatch = "", .ItemList = New List(Of CSSDstartEndProcessDtoDetails) From {
                New CSSDstartEndProcessDtoDetails With {.serialDtl = serial, .Item = "K01", .Batch = "B1", .Quantity = 10},
                New CSSDstartEndProcessDtoDetails With {.serialDtl = serial, .Item = "K02", .Batch = "B7", .Quantity = 4}}}
        Assert.True(New CssdBLL().SaveCSSDprocessStart(run))

        Assert.Equal(1, serial)
        Dim header As DataTable = New CssdBLL().GetHeaderSearchResult(serial, "CSSDprocessStartHDR")
        Assert.Equal("AUTOCLAVE ONE", header.Rows(0)("Machine"))
        ' The time slot is the start time as hour and minutes with AM or PM, so a 9:05 start gives
        ' "9:05AM".
        Assert.Equal("9:05AM", header.Rows(0)("TimeSlot"))
        ' Duration is the number of minutes between StartTime and EndTime: 90 for a run that ends
        ' 90 minutes after it starts.
        Assert.Equal(90D, header.Rows(0)("Duration"))
        Assert.Equal("RAVI KUMAR", header.Rows(0)("ProcessedBy"))
        Assert.Equal(134D, header.Rows(0)("STN_STERILTEMP"))
        Assert.Equal("2.1", header.Rows(0)("STC_STERILPRESSURE"))
        Dim kits As DataTable = New CssdBLL().GetHeaderSearchResult(serial, "CSSDprocessStartDTL")
        Assert.Equal(2, kits.Rows.Count)
        Assert.Equal("DRESSING KIT", kits.Rows(0)("ItemName"))
        Assert.Equal(10D, kits.Rows(0)("Qty"))
        Assert.Equal(20D, kits.Rows(0)("BQTY"))
        Dim grid As DataTable = New CssdBLL().GetSearchGrid(0, "", Nothing, "", 0, "", "ProcessStart")
        Assert.Equal(1, grid.Rows.Count)
        ' TotalItems adds up the run's kit quantities: 10 + 4 = 14.
        Assert.Equal(14D, grid.Rows(0)("TotalItems"))
        Assert.Equal("Y", TestDb.Rows("SELECT csc_itemadded FROM cssdbooking WHERE csn_slno = 5").Rows(0)(0))
        ' Both kit batches move from 'N' to sent.
        Assert.Equal(2L, TestDb.Rows("SELECT count(*) FROM productionmast WHERE pmc_cssdstatus = 'S'").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub NewRadiologyBookingIntoABookedSlotIsRefused()
        TestDb.StartPage()
        TestDb.Empty("radiologybooking", "equipmentblock", "equipments")
        Dim day = Date.Today.AddDays(2)
        TestDb.Exec("INSERT INTO radiologybooking (bk_slno, eq_code, book_date, book_frmtime, book_totime, book_cancel) VALUES (1, 'EQ01', $1, $2, $3, 'N')", day, day.AddHours(10), day.AddHours(10.5))
        ' The existing booking runs from 10:00 to 10:30; the new one, from 10:15 to 10:45, starts
        ' inside it.
        Dim booking As New RadiologyDTO With {.EquipmentCode = "EQ01", .FromTime = day.AddHours(10.25), .ToTime = day.AddHours(10.75)}

        ' The overlap message comes back as the result, and the count below shows that no second
        ' row was written.
        Assert.Equal("Overlapped Appoinment Exists For The Time Slot ", New CssdBLL().SaveRadiologyBooking(booking))
        Assert.Equal(1L, TestDb.Rows("SELECT count(*) FROM radiologybooking").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub NewRadiologyBookingOverAShorterBookingIsRefused()
        TestDb.StartPage()
        TestDb.Empty("radiologybooking", "equipmentblock", "equipments")
        Dim day = Date.Today.AddDays(2)
        TestDb.Exec("INSERT INTO radiologybooking (bk_slno, eq_code, book_date, book_frmtime, book_totime, book_cancel) VALUES (1, 'EQ01', $1, $2, $3, 'N')", day, day.AddHours(10.25), day.AddHours(10.5))
        ' Here the new booking, 10:00 to 11:00, wholly contains the existing 10:15 to 10:30 one,
        ' so the overlap is caught even though neither end of the new slot falls inside the old
        ' one.
        Dim booking As New RadiologyDTO With {.EquipmentCode = "EQ01", .FromTime = day.AddHours(10), .ToTime = day.AddHours(11)}

        Assert.Equal("Overlapped Appoinment Exists For The Time Slot ", New CssdBLL().SaveRadiologyBooking(booking))
        Assert.Equal(1L, TestDb.Rows("SELECT count(*) FROM radiologybooking").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub MachineScheduleAndPatientsRadiologyHistoryAreShownWithTheirDefaults()
        TestDb.StartPage()
        TestDb.Empty("equipments", "equipmentschedule", "radiologybooking", "patient", "doctor")
        Dim day = Date.Today.AddDays(2)
        ' The machine is seeded with its scheduled hours and duration; the assertions below read
        ' only its name and SCHEDULEFROM.
        TestDb.Exec("INSERT INTO equipments (eq_code, eq_name, sch_time_from, sch_time_to, sch_duration, eqc_mhcode) VALUES ('EQ01', 'CT SCANNER', $1, $2, 15, '01')", day.AddHours(8), day.AddHours(14))
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname) VALUES ('P1', 'ANIL KUMAR')")
        ' A booking five days back, with no visit recorded, is the patient's only history row.
        TestDb.Exec("INSERT INTO radiologybooking (bk_slno, eq_code, pt_no, book_date, book_frmtime, book_totime, book_cancel) VALUES (1, 'EQ01', 'P1', $1, $2, $3, 'N')", Date.Today.AddDays(-5), Date.Today.AddDays(-5).AddHours(10), Date.Today.AddDays(-5).AddHours(10.5))

        Dim schedule As DataTable = New CssdBLL().GetScheduleForMachine("EQ01", day, day)
        Dim history As DataTable = New CssdBLL().GetRadioAppointmentHistory("P1", Date.Today, 30)

        Assert.Equal({"CT SCANNER", "MS"}, {schedule.Rows.Cast(Of DataRow).Single()("MACHINENAME"), schedule.Rows(0)("SCHEDULEFROM")})
        ' History names come back in title case, so "CT SCANNER" becomes "Ct Scanner", and an
        ' uncancelled booking with nothing else set shows as "Not Visited".
        Assert.Equal({"Not Visited", "Ct Scanner", "Anil Kumar"}, {history.Rows.Cast(Of DataRow).Single()("Status"), history.Rows(0)("MechName"), history.Rows(0)("PatientName")})
    End Sub

    <Fact>
    Public Sub MarkedRecallsAreListedWithoutAFilter()
        TestDb.StartPage()
        TestDb.Empty("recalledkits", "meddesc", "outlet")
        TestDb.Exec("INSERT INTO meddesc (it_code, itc_desc) VALUES ('K01', 'DRESSING KIT')")
        ' This recall already has an action taken, so it appears both in the marking view and in
        ' the edit list.
        TestDb.Exec("INSERT INTO recalledkits (stn_slno, it_code, itc_batchno, ou_code, rkc_recallreason, rkd_recalldate, rkc_actiontaken, rkc_actuscode) VALUES (1, 'K01', 'B1', 'WD1', 'TEST FAILED', $1, 'DESTROYED', 'ADMN')", Date.Now)

        Dim marked As DataTable = New CssdBLL().GetRecallItemMarkingView()
        Dim forEdit As DataTable = New CssdBLL().GetRecallItemForEdit()

        Assert.Equal("B1", marked.Rows.Cast(Of DataRow).Single()("ITC_BATCHNO"))
        Assert.Equal("DESTROYED", forEdit.Rows.Cast(Of DataRow).Single()("RKC_ACTIONTAKEN"))
    End Sub

    <Fact>
    Public Sub RecallMarkedByMaterialsMovesToTheEditList()
        TestDb.StartPage()
        TestDb.Empty("recalledkits", "meddesc")
        ' Seeded without an action taken; once UpdateMarkRecallItems writes DESTROYED for item
        ' K01, batch B1 of run 1, the row shows up in the edit list.
        TestDb.Exec("INSERT INTO recalledkits (stn_slno, it_code, itc_batchno, ou_code, rkc_recallreason, rkd_recalldate) VALUES (1, 'K01', 'B1', 'WD1', 'TEST FAILED', $1)", Date.Now)
        Dim recall As New CSSDRecallKitsDto With {.ItemList = New List(Of CSSDRecallItems) From {
            New CSSDRecallItems With {.Itemcode = "K01", .Batchno = "B1", .Stnslno = "1", .ActionTaken = "DESTROYED", .Remarks = "", .ActUSCode = "ADMN"}}}

        Assert.True(New CssdBLL().UpdateMarkRecallItems(recall))

        Assert.Equal("DESTROYED", New CssdBLL().GetRecallItemForEdit().Rows.Cast(Of DataRow).Single()("RKC_ACTIONTAKEN"))
    End Sub

    <Fact>
    Public Sub DamageRequestsAreFoundByNumberWithinAPeriod()
        TestDb.StartPage()
        TestDb.Empty("phadareqmast", "outlet", "users")
        ' $1 supplies the date for both rows; D1 is unapproved and D2 is approved.
        TestDb.Exec("INSERT INTO phadareqmast (drc_slno, ou_code, drd_date, drc_description, drc_approved) VALUES ('D1', '01', $1, 'BROKEN VIALS', 'N'), ('D2', '01', $1, 'EXPIRED SWABS', 'Y')", Date.Now)

        ' Each call gets a date condition written as SQL text and a request number, and each finds
        ' only its own row: the unapproved D1 as requested and the approved D2 as approved.
        Dim requested As DataTable = New CssdBLL().GetDamageRequest("= TRUNC(SYSDATE)", "D1")
        Dim approved As DataTable = New CssdBLL().GetApprovedDamage("= TRUNC(SYSDATE)", "D2")

        Assert.Equal("BROKEN VIALS", requested.Rows.Cast(Of DataRow).Single()("DRC_DESCRIPTION"))
        Assert.Equal("EXPIRED SWABS", approved.Rows.Cast(Of DataRow).Single()("DRC_DESCRIPTION"))
    End Sub

    <Fact>
    Public Sub ReturnedKitInStockIsIssuedBackWithItsLineWhenItHasNoBreakQuantity()
        TestDb.StartPage()
        ' The issuing outlet is given through the session key IndentOutletCode, and the issue read
        ' back later under CS1 depends on it.
        System.Web.HttpContext.Current.Session("IndentOutletCode") = "CS1"
        TestDb.Empty("hospital", "outlet", "deptissuemast", "deptissuedetl", "deptconsumptionmast", "deptreusableitemdetl", "meddesc", "phamedstock")
        TestDb.Exec("INSERT INTO hospital (ho_code, hon_fmonth, hoc_centralhospital) VALUES ('01', 4, 'N')")
        TestDb.Exec("INSERT INTO outlet (ou_code, ouc_desc) VALUES ('CS1', 'CSSD')")
        TestDb.Exec("INSERT INTO meddesc (it_code, itc_desc, itn_actmrp) VALUES ('K01', 'DRESSING KIT', 50)")
        ' Batch B1 holds 3 kits, and the reusable line below points at the same document type,
        ' number, line and batch.
        TestDb.Exec("INSERT INTO phamedstock (ou_code, it_code, itc_doctype, itc_docno, itc_slno, itc_batchno, itn_qty, itn_mrp) VALUES ('CS1', 'K01', 'O', 'D1', '1', 'B1', 3, 50)")
        TestDb.Exec("INSERT INTO deptconsumptionmast (dec_slno, dtc_cssdkitreturn) VALUES ('C1', 'N')")
        TestDb.Exec("INSERT INTO deptreusableitemdetl (dec_slno, it_code, dcn_qty, dcn_amount, txn_salper, itc_doctype, itc_docno, itc_slno, itc_batchno) VALUES ('C1', 'K01', 1, 50, 0, 'O', 'D1', '1', 'B1')")
        Dim returned As New CSSDMarkingDetailsDto With {.DEC_SLNO = "C1", .RetOucode = "WD1", .RetUscode = "ADMN", .KitReturn = "Y"c, .DEN_AMOUNT = 50}

        Assert.True(New CssdBLL().SaveReturnMarkedItems(New CSSDReturnKitMarkingDto With {.itemlist = New List(Of CSSDMarkingDetailsDto) From {returned}}))

        Dim line = TestDb.Rows("SELECT it_code, itc_batchno, idn_qty, idn_amount FROM deptissuedetl").Rows.Cast(Of DataRow).Single()
        Assert.Equal({"K01", "B1"}, {line("it_code"), line("itc_batchno")})
        ' The issue line carries over the consumption line's quantity of 1 and amount of 50.
        Assert.Equal({1D, 50D}, {line("idn_qty"), line("idn_amount")})
    End Sub

    <Fact>
    Public Sub BlockOfTheMachineIsSavedUnderTheNextNumberAndShown()
        TestDb.StartPage()
        TestDb.Empty("equipmentblock")
        Dim day = Date.Today.AddDays(2)
        ' The existing blocks are on another machine and are numbered 9 and 10; block 10 has
        ' block_cancel 'Y'.
        TestDb.Exec("INSERT INTO equipmentblock (eq_block_no, eq_code, eq_blockdate, eq_blockfromtime, eq_blocktotime, block_cancel) VALUES (9, 'EQ02', $1, $2, $3, 'N'), (10, 'EQ02', $1, $3, $4, 'Y')", day, day.AddHours(8), day.AddHours(9), day.AddHours(10))
        Dim block As New RadiologyAppomntDTO With {.EQ_Code = "EQ01", .EQ_TypeCode = "AC", .EQBLK_Date = day, .EQBLK_FrmTime = day.AddHours(11), .EQBLK_ToTime = day.AddHours(12),
                                                   .EQBLK_Remarks = "VALIDATION RUN", .EQBLK_User = "ADMN"}

        Dim saved = New CssdBLL().CreateBlockAppnmnt(block)
        Dim shown As DataTable = New CssdBLL().GetAppSlotBlockingForMachine("EQ01", day, day)

        ' CreateBlockAppnmnt returns the same DTO it was given, with EQBLK_No filled in.
        Assert.Same(block, saved)
        ' The new block takes the highest number already in the table plus one, 10 + 1 = 11, even
        ' though those blocks belong to EQ02 and one of them is cancelled.
        Assert.Equal(11, block.EQBLK_No)
        ' Only EQ01's block is listed; the EQ02 blocks are filtered out.
        Assert.Equal(1, shown.Rows.Count)
        Assert.Equal(11D, CDec(shown.Rows(0)("EQ_BLOCK_NO")))
        Assert.Equal(day.AddHours(11), shown.Rows(0)("EQ_BLOCKFROMTIME"))
        ' The end time comes back as hours times 100 plus minutes, so 12:00 gives 1200.
        Assert.Equal(1200D, CDec(shown.Rows(0)("ApBk_AppNTo")))
        Assert.Equal("VALIDATION RUN", shown.Rows(0)("REMARKS"))
        Assert.Equal("ADMN", shown.Rows(0)("US_CODE"))
    End Sub

    <Fact>
    Public Sub OutletsDamageRequestIsSavedUnderTheNumberOfferedAndListed()
        TestDb.StartPage()
        TestDb.Empty("phadareqmast", "phadareqdetl", "outlet", "users")
        TestDb.Exec("INSERT INTO outlet (ou_code, ouc_desc) VALUES ('01', 'MAIN PHARMACY')")
        Dim bll As New CssdBLL
        ' The number is offered before saving, and SaveDamageRequestForOutlet then stores it in
        ' DRC_SLNO; on an empty table it is the current year followed by "01000001".
        Dim offered = bll.GetDamageRequestSlNo()
        Dim request As New CSSDDamageRequestDto With {.OU_CODE = "01", .DRD_DATE = Date.Today, .DRC_DESCRIPTION = "BROKEN VIALS", .DRN_AMOUNT = 240,
                                                     .DRC_CANCEL = "N"c, .US_CODE = "ADMN", .DRC_MHCODE = "01", .DRC_APPROVED = "N"c}

        Assert.True(bll.SaveDamageRequestForOutlet(request))

        Assert.Equal(Date.Now.Year & "01000001", offered)
        Assert.Equal(offered, request.DRC_SLNO)
        Dim listed As DataTable = bll.GetDamageRequest("", request.DRC_SLNO)
        Assert.Equal({"MAIN PHARMACY", "BROKEN VIALS"}, {listed.Rows(0)("OUC_DESC"), listed.Rows(0)("DRC_DESCRIPTION")})
    End Sub

    <Fact>
    Public Sub ReturnedKitsAreIssuedBackUnderTheYearsSerialOnAHospitalThatIsNotCentral()
        TestDb.StartPage()
        System.Web.HttpContext.Current.Session("IndentOutletCode") = "CS1"
        TestDb.Empty("hospital", "outlet", "deptissuemast", "deptissuedetl", "deptconsumptionmast", "deptreusableitemdetl", "meddesc", "phamedstock")
        TestDb.Exec("INSERT INTO hospital (ho_code, hon_fmonth, hoc_centralhospital) VALUES ('01', 4, 'N')")
        TestDb.Exec("INSERT INTO outlet (ou_code, ouc_desc) VALUES ('CS1', 'CSSD')")
        TestDb.Exec("INSERT INTO meddesc (it_code, itc_desc) VALUES ('K01', 'DRESSING KIT')")
        TestDb.Exec("INSERT INTO deptconsumptionmast (dec_slno, dtc_cssdkitreturn) VALUES ('C1', 'N')")
        ' Only the item and quantity are seeded here, with no batch or stock row.
        TestDb.Exec("INSERT INTO deptreusableitemdetl (dec_slno, it_code, dcn_qty) VALUES ('C1', 'K01', 1)")
        Dim returned As New CSSDMarkingDetailsDto With {.DEC_SLNO = "C1", .RetOucode = "WD1", .RetUscode = "ADMN", .KitReturn = "Y"c, .DEN_AMOUNT = 0}

        Assert.True(New CssdBLL().SaveReturnMarkedItems(New CSSDReturnKitMarkingDto With {.itemlist = New List(Of CSSDMarkingDetailsDto) From {returned}}))

        Dim issue = New DepartmentIssueBLL().GetMasterData("CS1").Rows.Cast(Of DataRow).Single()
        ' This issue number is the current year followed by "000001", which is six digits after
        ' the year; DepCode is the outlet the kit was returned from.
        Assert.Equal({Date.Now.Year & "000001", "WD1"}, {issue("ReqNo"), issue("DepCode")})
        ' Marking the consumption as kit-returned changes dtc_cssdkitreturn from 'N' to 'Y'.
        Assert.Equal("Y", TestDb.Rows("SELECT dtc_cssdkitreturn FROM deptconsumptionmast").Rows(0)(0))
    End Sub

End Class
