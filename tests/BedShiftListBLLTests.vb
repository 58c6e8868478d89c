Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' BedShiftListBLL: assessed bed shift requests wait for IP approval (GetIPApprvlPending);
''' UpdateSave approves one onto a bed, after which it is listed as approved (GetIPApprvd). With
''' the hospital's auto-approval on, the approval also stands as the nurse station's.
''' </summary>
Public Class BedShiftListBLLTests

    Private Sub PutRequests()
        TestDb.Empty("bedshiftrequest", "ipadmiss", "doctor", "bed", "nurstation", "salutation", "roomcategory")
        TestDb.Exec("INSERT INTO ipadmiss (ip_no, pt_no, ptc_ptname, do_code, sa_code, ipc_mhcode) VALUES ('IP1', 'P1', 'JOHN MATHEW', 'D001', 'MR', '01'), ('IP2', 'P2', 'RAVI VARMA', 'D001', 'MR', '01')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR')")
        TestDb.Exec("INSERT INTO bed (bd_code, bdc_no) VALUES ('B1', '101'), ('B7', '207')")
        TestDb.Exec("INSERT INTO nurstation (ns_code, nsc_desc) VALUES ('N1', 'WARD A'), ('N2', 'WARD B')")
        TestDb.Exec("INSERT INTO roomcategory (rc_code, rcc_desc) VALUES ('R2', 'DELUXE')")
        TestDb.Exec("INSERT INTO bedshiftrequest (bsc_slno, bsd_date, pt_no, ip_no, bd_code, ns_code, bsc_reqrccode, bsc_assesstatus, bsc_ipaprovstatus, mh_code) VALUES " &
                    "('S1', '2024-05-02 09:00', 'P1', 'IP1', 'B1', 'N1', 'R2', 'C', NULL, '01'), ('S2', '2024-05-02 10:00', 'P2', 'IP2', 'B1', 'N1', 'R2', NULL, NULL, '01')")
    End Sub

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
        Dim pending As DataTable = New BedShiftListBLL().GetIPApprvlPending("01")

        Dim saved = New BedShiftListBLL().UpdateSave(Approval("N"))
        Dim approved As DataTable = New BedShiftListBLL().GetIPApprvd("01")

        Assert.Equal({"S1"}, pending.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("BSC_SLNO"))).ToArray())
        Assert.Equal("JOHN MATHEW", pending.Rows(0)("PTC_PTNAME"))
        Assert.Equal("DELUXE", pending.Rows(0)("BSC_REQRCCODEDESC"))
        Assert.True(saved)
        Assert.Equal(0, New BedShiftListBLL().GetIPApprvlPending("01").Rows.Count)
        Assert.Equal({"S1"}, approved.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("BSC_SLNO"))).ToArray())
        Assert.Equal("DELUXE ROOM FREE", approved.Rows(0)("BSC_IPAPROVREMARKS"))
        Dim row = TestDb.Rows("SELECT bsc_reqbdcode, bsc_reqnscode, bsd_ipaprovdate, bsc_reqnsapproval FROM bedshiftrequest WHERE bsc_slno = 'S1'").Rows(0)
        Assert.Equal("B7", row("bsc_reqbdcode"))
        Assert.Equal("N2", row("bsc_reqnscode"))
        Assert.Equal(New Date(2024, 5, 3), row("bsd_ipaprovdate"))
        Assert.Equal(DBNull.Value, row("bsc_reqnsapproval"))
    End Sub

    <Fact>
    Public Sub AutoApprovalAlsoWritesTheNurseStationApproval()
        TestDb.StartPage()
        PutRequests()

        Assert.True(New BedShiftListBLL().UpdateSave(Approval("Y")))

        Dim row = TestDb.Rows("SELECT bsc_ipaprovstatus, bsc_reqnsapproval, bsc_reqnsappremark, bsd_reqnsappdate FROM bedshiftrequest WHERE bsc_slno = 'S1'").Rows(0)
        Assert.Equal("C", row("bsc_ipaprovstatus"))
        Assert.Equal("Y", row("bsc_reqnsapproval"))
        Assert.Equal("AUTO", row("bsc_reqnsappremark"))
        Assert.Equal(New Date(2024, 5, 3), row("bsd_reqnsappdate"))
    End Sub

End Class
