' Tests for sending an admitted patient out of the ward and taking him back, against a test
' database. PutWard and GoingOut build shared fixtures. PutWard sets up the locations, doctor and
' beds; GoingOut builds a shift-out for a chosen bed with two locations. The first test runs the
' whole path through the object that CheckPatientIsOut returns. That object must be changed and
' passed back to SavePatientShiftIn. The second test checks what a second shift-out from another
' bed does to the first record.
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' NSPatientTrackingEntryBLL: the ward sends an admitted patient out of the bed to locations
''' (SavePatientShiftOut: IPSHIFTPOSMST status 'P' with its IPSHIFTPOSDET rows), sees him out
''' (CheckPatientIsOut) and takes him back (SavePatientShiftIn). Going out from a new bed closes the
''' record still open for the old bed.
''' </summary>
Public Class NSPatientTrackingEntryBLLTests

    Private ReadOnly OutAt As Date = New Date(2024, 9, 2, 15, 20, 0)

    ''' <summary>
    ''' Empties and seeds only the tables the tracking entry reads, so both tests start with no
    ''' movement records and number from 1.
    ''' </summary>
    Private Sub PutWard()
        TestDb.StartPage()
        TestDb.Empty("ipshiftposmst", "ipshiftposdet", "ipshiftlocation", "doctor", "bed")
        ' Location 3 has status 'N' and must not be offered in the location list.
        TestDb.Exec("INSERT INTO ipshiftlocation (sln_slno, slc_desc, slc_status) VALUES (1, 'X-RAY', 'Y'), (2, 'CT SCAN', 'Y'), (3, 'OLD OT', 'N')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR')")
        TestDb.Exec("INSERT INTO bed (bd_code, bdc_no) VALUES ('B1', '101'), ('B2', '102')")
    End Sub

    Private Function GoingOut(ByVal bed As String) As NSPatientTrackingEntryDto
        Dim shift As New NSPatientTrackingEntryDto With {
            .IpNo = "IP1", .BedCode = bed, .DocCode = "D001", .ShiftMastOutDate = OutAt, .ShiftMastOut = "Y"c,
            .ShiftMastOutReason = "FOR SCAN", .ShiftMastInOutStatus = "P"c, .UserCode = "ADMN"}
        ' ShiftDetlCnt numbers the locations within one movement, from 1 upward.
        shift.ShiftDetlList.Add(New NSPatShiftPostDetl With {.ShiftDetlCnt = 1, .LocSlNo = 1})
        shift.ShiftDetlList.Add(New NSPatShiftPostDetl With {.ShiftDetlCnt = 2, .LocSlNo = 2})
        Return shift
    End Function

    <Fact>
    Public Sub PatientSentOutIsSeenOutUntilTakenBack()
        PutWard()
        Dim bll As New NSPatientTrackingEntryBLL()

        ' Only the active locations 1 and 2 are listed, and their numbers are read as Decimal.
        Assert.Equal({1D, 2D}, bll.GetIPShiftLocation().Rows.Cast(Of DataRow).Select(Function(r) CDec(r("SlnSlno"))).ToArray())
        Assert.True(bll.SavePatientShiftOut(GoingOut("B1")))

        Dim seen = bll.CheckPatientIsOut(New NSPatientTrackingEntryDto With {.IpNo = "IP1", .BedCode = "B1"})
        Assert.Equal("P"c, seen.ShiftMastInOutStatus)
        ' The first movement in an empty table gets serial 1, and it is read back as a Long.
        Assert.Equal(1L, seen.ShiftMastSlNo)
        Assert.Equal(OutAt, seen.ShiftMastOutDate)
        Assert.Equal("FOR SCAN", seen.ShiftMastOutReason)
        Assert.Equal({1L, 2L}, seen.ShiftDetlList.Select(Function(d) d.LocSlNo).ToArray())
        Dim detail As DataTable = bll.GetDtPatientShiftDetl(seen)
        Assert.Equal({"X-RAY", "CT SCAN"}, detail.Rows.Cast(Of DataRow).OrderBy(Function(r) CDec(r("SDCnt"))).Select(Function(r) CStr(r("SDLocDesc"))).ToArray())

        ' To take the patient back, the caller reuses the object from CheckPatientIsOut. It keeps
        ' that object's serial number, sets the status to 'A' and fills in the in date.
        seen.ShiftMastInOutStatus = "A"c
        seen.shiftMastInDate = OutAt.AddHours(1)
        ' The reason placed in ShiftMastOutReason ends up in smc_inreason, so SavePatientShiftIn
        ' writes that property as the return reason.
        seen.ShiftMastOutReason = "SCAN DONE"
        Assert.True(bll.SavePatientShiftIn(seen))

        Assert.Equal("A"c, bll.CheckPatientIsOut(New NSPatientTrackingEntryDto With {.IpNo = "IP1", .BedCode = "B1"}).ShiftMastInOutStatus)
        Dim back = TestDb.Rows("SELECT smc_inreason, smd_indate, smc_uscode FROM ipshiftposmst WHERE smn_slno = 1")
        ' The return date and the user ADMN are written to movement 1.
        Assert.Equal({"SCAN DONE", CObj(OutAt.AddHours(1)), "ADMN"}, back.Rows(0).ItemArray)
    End Sub

    <Fact>
    Public Sub GoingOutFromANewBedClosesTheOldBedsOpenRecord()
        PutWard()
        Dim bll As New NSPatientTrackingEntryBLL()
        Assert.True(bll.SavePatientShiftOut(GoingOut("B1")))

        ' This second shift-out, from B2, comes while B1's record is still at status 'P'.
        Assert.True(bll.SavePatientShiftOut(GoingOut("B2")))

        Dim records = TestDb.Rows("SELECT smn_slno, bd_code, smc_inoutstatus, smd_bedchanged, smd_indate IS NOT NULL FROM ipshiftposmst ORDER BY smn_slno")
        ' The old record is closed: status 'A', bed-changed 'Y' and an in date set.
        Assert.Equal({1D, "B1", "A", "Y", CObj(True)}, records.Rows(0).ItemArray)
        ' The new record stays open and has no bed-changed mark.
        Assert.Equal({2D, "B2", "P", DBNull.Value, CObj(False)}, records.Rows(1).ItemArray)
        ' Four detail rows remain, two per movement, so closing the old movement does not delete
        ' its locations.
        Assert.Equal(4L, TestDb.Rows("SELECT count(*) FROM ipshiftposdet").Rows(0)(0))
    End Sub

End Class
