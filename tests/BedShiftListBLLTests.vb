' Each test here drives BedShiftListBLL against the TestDb database in the same order:
' TestDb.StartPage, TestDb.Empty on the tables it needs, seed rows with TestDb.Exec, call the BLL,
' then check both the returned DataTables and the stored rows read back through TestDb.Rows.
' PutRequests and Approval are shared by the two approval tests, so the serial S1, beds B1/B7 and
' wards N1/N2 must stay in step between them. Most calls use a new BedShiftListBLL instance, so
' state passes from one call to the next only through the database.
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' BedShiftListBLL: assessed bed shift requests wait for IP approval (GetIPApprvlPending);
''' UpdateSave approves one onto a bed, after which it is listed as approved (GetIPApprvd). With
''' the hospital's auto-approval on, the approval also stands as the nurse station's. A discharge
''' bill's payee allocation is saved, every line under one GetDPCSLNO serial, and listed back.
''' GetPackageBedAvail: the package's days left for the bed's room type.
''' </summary>
Public Class BedShiftListBLLTests

    ''' <summary>
    ''' Seeds two requests for hospital '01' on bed B1 in ward N1. S1 is assessed (bsc_assesstatus
    ''' 'C') and S2 is not, and neither has an IP approval yet, so only S1 is expected on the
    ''' pending list. The patient, doctor, bed, ward and room category rows exist so the joined
    ''' names asserted later (PTC_PTNAME, BSC_REQRCCODEDESC) can be found.
    ''' </summary>
    Private Sub PutRequests()
        TestDb.Empty("bedshiftrequest", "ipadmiss", "doctor", "bed", "nurstation", "salutation", "roomcategory")
        TestDb.Exec("INSERT INTO ipadmiss (ip_no, pt_no, ptc_ptname, do_code, sa_code, ipc_mhcode) VALUES ('IP1', 'P1', 'JOHN MATHEW', 'D001', 'MR', '01'), ('IP2', 'P2', 'RAVI VARMA', 'D001', 'MR', '01')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR')")
        TestDb.Exec("INSERT INTO bed (bd_code, bdc_no) VALUES ('B1', '101'), ('B7', '207')")
        TestDb.Exec("INSERT INTO nurstation (ns_code, nsc_desc) VALUES ('N1', 'WARD A'), ('N2', 'WARD B')")
        TestDb.Exec("INSERT INTO roomcategory (rc_code, rcc_desc) VALUES ('R2', 'DELUXE')")
        ' Both requests ask for room category R2, whose description 'DELUXE' is what the pending
        ' list shows as BSC_REQRCCODEDESC.
        TestDb.Exec("INSERT INTO bedshiftrequest (bsc_slno, bsd_date, pt_no, ip_no, bd_code, ns_code, bsc_reqrccode, bsc_assesstatus, bsc_ipaprovstatus, mh_code) VALUES " &
                    "('S1', '2024-05-02 09:00', 'P1', 'IP1', 'B1', 'N1', 'R2', 'C', NULL, '01'), ('S2', '2024-05-02 10:00', 'P2', 'IP2', 'B1', 'N1', 'R2', NULL, NULL, '01')")
    End Sub

    ''' <summary>
    ''' Builds the approval of S1 onto bed B7 in ward N2, neither of which appears on any seeded
    ''' request, so the move shows up in the stored row. The nurse-station fields are filled on
    ''' every call, so whether they get stored depends only on autoApprove, which becomes
    ''' IPC_SHIFTREQAUTOAPPROVE.
    ''' </summary>
    Private Function Approval(ByVal autoApprove As String) As PendingBedShiftRequestDto
        Return New PendingBedShiftRequestDto With {
            .BSC_SLNO = "S1", .BSC_REQBDCODE = "B7", .BSC_REQNSCODE = "N2", .BSC_IPAPROVSTATUS = "C", .BSC_IPAPROVUSCODE = "ADMN",
            .BSD_IPAPROVDATE = New Date(2024, 5, 3), .BSC_IPAPROVREMARKS = "DELUXE ROOM FREE", .IPC_SHIFTREQAUTOAPPROVE = autoApprove,
            .BSC_REQNSAPPROVAL = "Y", .BSC_REQNSAPPUSCODE = "ADMN", .BSD_REQNSAPPDATE = New Date(2024, 5, 3), .BSC_REQNSAPPREMARK = "AUTO"}
    End Function

    <Fact>
    Public Sub ApprovedRequestMovesFromPendingToApproved()
        TestDb.StartPage()
        PutRequests()
        ' The pending list is read before the save, so it still holds S1.
        Dim pending As DataTable = New BedShiftListBLL().GetIPApprvlPending("01")

        Dim saved = New BedShiftListBLL().UpdateSave(Approval("N"))
        Dim approved As DataTable = New BedShiftListBLL().GetIPApprvd("01")

        ' S2 is left out because it was never assessed, though it has no IP approval either.
        Assert.Equal({"S1"}, pending.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("BSC_SLNO"))).ToArray())
        Assert.Equal("JOHN MATHEW", pending.Rows(0)("PTC_PTNAME"))
        Assert.Equal("DELUXE", pending.Rows(0)("BSC_REQRCCODEDESC"))
        Assert.True(saved)
        ' Reading the pending list again after the save shows that the approved S1 has left it.
        Assert.Equal(0, New BedShiftListBLL().GetIPApprvlPending("01").Rows.Count)
        Assert.Equal({"S1"}, approved.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("BSC_SLNO"))).ToArray())
        Assert.Equal("DELUXE ROOM FREE", approved.Rows(0)("BSC_IPAPROVREMARKS"))
        Dim row = TestDb.Rows("SELECT bsc_reqbdcode, bsc_reqnscode, bsd_ipaprovdate, bsc_reqnsapproval FROM bedshiftrequest WHERE bsc_slno = 'S1'").Rows(0)
        Assert.Equal("B7", row("bsc_reqbdcode"))
        Assert.Equal("N2", row("bsc_reqnscode"))
        Assert.Equal(New Date(2024, 5, 3), row("bsd_ipaprovdate"))
        ' Approval still filled BSC_REQNSAPPROVAL with 'Y', but with auto-approval 'N' the column
        ' stays NULL.
        Assert.Equal(DBNull.Value, row("bsc_reqnsapproval"))
    End Sub

    <Fact>
    Public Sub AutoApprovalAlsoWritesTheNurseStationApproval()
        TestDb.StartPage()
        PutRequests()

        ' Same approval with auto-approval 'Y'. The rows below show the nurse-station fields of
        ' the DTO ('Y', 'AUTO', 3 May 2024) stored alongside the IP approval.
        Assert.True(New BedShiftListBLL().UpdateSave(Approval("Y")))

        Dim row = TestDb.Rows("SELECT bsc_ipaprovstatus, bsc_reqnsapproval, bsc_reqnsappremark, bsd_reqnsappdate FROM bedshiftrequest WHERE bsc_slno = 'S1'").Rows(0)
        Assert.Equal("C", row("bsc_ipaprovstatus"))
        Assert.Equal("Y", row("bsc_reqnsapproval"))
        Assert.Equal("AUTO", row("bsc_reqnsappremark"))
        Assert.Equal(New Date(2024, 5, 3), row("bsd_reqnsappdate"))
    End Sub

    <Fact>
    Public Sub DischargeBillIsAllocatedToItsPayeesAndShown()
        TestDb.StartPage()
        ' patient, salutation and customer are cleared and refilled because the search and the
        ' line listing join them for the 'ptname' and 'customer' columns.
        TestDb.Empty("disbillmast", "disbillpayeealloc", "opbilladv", "hospinsurancemast", "patient", "salutation", "customer")
        ' Discharge bill D1 starts with dmc_cacr 'U' and a net of 1000. After the allocation it is
        ' expected to hold 'R', copied from the master DTO (see the dmc_cacr check below).
        TestDb.Exec("INSERT INTO disbillmast (dmc_slno, dm_no, pt_no, ip_no, dmc_cacr, dmc_multicreditdisbill, dmn_netamt, mh_code) VALUES ('D1', '000051', 'P1', 'IP1', 'U', 'Y', 1000, '01')")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname, sa_code) VALUES ('P1', 'JOHN MATHEW', 'MR')")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MR', 'Mr.')")
        TestDb.Exec("INSERT INTO customer (cu_code, cuc_name) VALUES ('C1', 'AXA GULF')")
        ' Insurance record H1 starts with 100 used. The 800 credit line names H1, so its used
        ' amount is expected to be 100 + 800 = 900 after the save.
        TestDb.Exec("INSERT INTO hospinsurancemast (hic_slno, hin_usedamt) VALUES ('H1', 100)")
        ' The master splits the 1000 bill into 800 credit for the insurer and 200 for the patient,
        ' with 150 of advance. The amounts are passed as strings, and DMD_DATE is today at 11:00
        ' so the date search below finds the allocation.
        Dim alloc As New DisbillpayeeallocDtomast With {.DMD_DATE = Date.Today.AddHours(11), .DMC_CACR = "R", .DMN_CREDIT = "800", .DMN_FINALCREDIT = "800",
            .DMN_PTPAYABLE = "200", .DMN_FINALPTPAYABLE = "200", .DMN_ADVANCECH = "150", .DMC_SLNO = "D1", .MH_CODE = "01", .DPN_TOTALAMT = "1000",
            .DMC_ALLOCREMARKS = "SPLIT WITH INSURER", .DMC_INSCLAIM = "CLM77"}
        ' The serial is fetched before the lines are built so that both lines can carry the same
        ' one. With '2425' and '01' it comes back as '242501000001': the two codes followed by a
        ' six-digit serial, which starts at 000001 on the emptied table.
        Dim dpcSlno = New BedShiftListBLL().GetDPCSLNO("2425", "01")
        ' One line is the insurer's (customer C1, 800 credit, tied to H1). The other is the
        ' patient's (empty CU_CODE, 200 payable).
        For Each line In {New DisbillpayeeallocDto With {.DPN_ROWSLNO = "1", .CU_CODE = "C1", .DPN_CREDIT = "800", .DPN_PTPAYABLE = "0", .HIC_SLNO = "H1"},
                          New DisbillpayeeallocDto With {.DPN_ROWSLNO = "2", .CU_CODE = "", .DPN_CREDIT = "0", .DPN_PTPAYABLE = "200"}}
            ' Fields common to both lines are copied onto each. The DP_NO set here, '000007', is
            ' what SaveDisbillPayeeAlloc is expected to return.
            line.DPC_SLNO = dpcSlno : line.DP_NO = "000007" : line.PT_NO = "P1" : line.IP_NO = "IP1" : line.DMC_SLNO = "D1" : line.DMC_CACR = "R"
            line.US_CODE = "ADMN" : line.MH_CODE = "01" : line.DPD_DATE = Date.Today.AddHours(11)
            alloc.DisbillpayeeallocList.Add(line)
        Next
        ' The 150 advance AR1 is expected in opbilladv under the discharge bill's serial D1 with
        ' module 'IPC'.
        alloc.DisbillpayeeAdvance.Add(New DisbillpayeeAdvanceDto With {.AR_SLNO = "AR1", .OAC_AMOUNT = "150", .OAC_MHCODE = "01"})

        Dim dpNo = New BedShiftListBLL().SaveDisbillPayeeAlloc(alloc)
        ' The search covers today only. It finds the allocation because DMD_DATE falls at 11:00
        ' today.
        Dim found As DataTable = New BedShiftListBLL().GetDisbillpayeesearch("01", Date.Today, Date.Today)
        ' The lines are loaded by allocation number and bill serial. Row 0 is expected to be the
        ' insurer line and row 1 the patient line.
        Dim lines As DataTable = New BedShiftListBLL().GetDisbillPendingsinglesearchLoadmode("000007", "D1")

        Assert.Equal("000007", dpNo)
        Assert.Equal("242501000001", dpcSlno)
        Assert.Equal(2L, TestDb.Rows("SELECT count(*) FROM disbillpayeealloc WHERE dpc_slno = '242501000001'").Rows(0)(0))
        Assert.Equal(1, found.Rows.Count)
        ' ptname joins the salutation alias 'Mr.' to the patient's name with a space.
        Assert.Equal("Mr. JOHN MATHEW", found.Rows(0)("ptname"))
        Assert.Equal(1000D, CDec(found.Rows(0)("DPN_TOTALAMT")))
        Assert.Equal(2, lines.Rows.Count)
        Assert.Equal("AXA GULF", lines.Rows(0)("customer"))
        Assert.Equal(800D, CDec(lines.Rows(0)("amount")))
        Assert.Equal(200D, CDec(lines.Rows(1)("DPN_PTPAYABLE")))
        ' The claim number is set only on the master DTO, yet it is read back on the allocation
        ' lines.
        Assert.Equal("CLM77", lines.Rows(0)("DMC_INSCLAIM"))
        Dim bill = TestDb.Rows("SELECT dmc_cacr, dmn_finalcredit, dmn_finalptpayable, dmn_advancech, dmc_allocremarks FROM disbillmast WHERE dmc_slno = 'D1'").Rows(0)
        Assert.Equal({"R", "SPLIT WITH INSURER"}, {bill("dmc_cacr"), bill("dmc_allocremarks")})
        ' The final credit, final patient payable and advance figures on the bill are the master
        ' DTO's 800, 200 and 150.
        Assert.Equal({800D, 200D, 150D}, {CDec(bill("dmn_finalcredit")), CDec(bill("dmn_finalptpayable")), CDec(bill("dmn_advancech"))})
        Assert.Equal(150D, CDec(TestDb.Rows("SELECT oac_amount FROM opbilladv WHERE opc_slno = 'D1' AND ar_slno = 'AR1' AND oac_module = 'IPC'").Rows(0)(0)))
        Assert.Equal(900D, CDec(TestDb.Rows("SELECT hin_usedamt FROM hospinsurancemast WHERE hic_slno = 'H1'").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub PackageBedDaysLeftAreTheRoomTypesDaysLessTheStayOnThePackage()
        TestDb.StartPage()
        TestDb.Empty("bed", "packagedetail_room", "rmall")
        TestDb.Exec("INSERT INTO bed (bd_code, rt_code) VALUES ('B1', 'RT1'), ('B2', 'RT2')")
        ' Package PK1 gives room type RT1 5 days with status 'Y', and RT2 2 days with status 'N'.
        TestDb.Exec("INSERT INTO packagedetail_room (pk_code, rt_code, pk_noofday, pk_status) VALUES ('PK1', 'RT1', 5, 'Y'), ('PK1', 'RT2', 2, 'N')")
        ' IP1 and IP2 both stayed on bed B1 under PK1. IP1 stayed from 2024-05-01 10:00 to
        ' 2024-05-04 09:00, which is 2 days 23 hours; IP2 stayed exactly 2 days.
        TestDb.Exec("INSERT INTO rmall (ip_no, rm_slno, bd_code, rmc_rtcode, pk_code, rmd_occupdate, rmd_relesedate) VALUES " &
                    "('IP1', '1', 'B1', 'RT1', 'PK1', '2024-05-01 10:00', '2024-05-04 09:00'), ('IP2', '1', 'B1', 'RT1', 'PK1', '2024-05-01 10:00', '2024-05-03 10:00')")
        Dim bll As New BedShiftListBLL()

        ' 5 days for RT1 less IP1's own stay, counted as 2 days, gives 3. The result is 3 and not
        ' 1, so IP2's stay on the same bed is not subtracted.
        Assert.Equal(3, bll.GetPackageBedAvail("PK1", "B1", "IP1"))
        ' IP3 has no stay on the package, so the full 5 days of RT1 remain.
        Assert.Equal(5, bll.GetPackageBedAvail("PK1", "B1", "IP3"))
        ' Bed B2 is room type RT2, whose package row has status 'N'. The result is 0 even though
        ' that row holds 2 days.
        Assert.Equal(0, bll.GetPackageBedAvail("PK1", "B2", "IP1"))
    End Sub

End Class
