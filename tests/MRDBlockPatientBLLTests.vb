' Drives MRDBlockPatientBLL through saving a block, listing it for release and releasing it. It
' also covers the refusal of an overlapping range. The Block helper builds every request, so the
' tests differ only in the range ends. Each check after a save reads the table back, either
' through GetBlockPatientforRelease or through a direct query.
Imports System.Data
Imports System.Collections.Generic
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' MRDBlockPatientBLL: a range of patient numbers is blocked for an outlet (BLOCKPATIENTNO), listed
''' for release, and released; a range whose end lies inside an active block is refused.
''' </summary>
Public Class MRDBlockPatientBLLTests

    ''' <summary>
    ''' Builds an OP block request for outlet 01 dated today, taking only the two range ends from
    ''' the caller.
    ''' </summary>
    Private Function Block(ByVal fromNo As String, ByVal toNo As String) As MRDBlockPatientDto
        Return New MRDBlockPatientDto With {.BPC_Date = Date.Today, .BPC_Starting = fromNo, .BPC_Ending = toNo, .BPC_Outlet = "01", .BPC_Type = "OP"}
    End Function

    <Fact>
    Public Sub BlockedRangeIsListedAndReleased()
        TestDb.StartPage()
        TestDb.Empty("blockpatientno", "outlet")
        TestDb.Exec("INSERT INTO outlet (ou_code, ouc_desc) VALUES ('01', 'MAIN OPD')")

        Dim saved = New MRDBlockPatientBLL().SaveBlockPatient(Block("1000", "1099"))
        Dim listed As DataTable = New MRDBlockPatientBLL().GetBlockPatientforRelease()

        Assert.True(saved)
        Assert.Equal(1, listed.Rows.Count)
        Assert.Equal("1000", listed.Rows(0)("BPC_FROM"))
        Assert.Equal("1099", listed.Rows(0)("BPC_TO"))
        Assert.Equal("MAIN OPD", listed.Rows(0)("OUC_DESC"))
        ' No user is set on the DTO, yet ADMN is stored as the block's user.
        Assert.Equal("ADMN", listed.Rows(0)("US_CODE"))
        ' The first block saved into the emptied table gets number 1, which the release below
        ' passes as BPC_BLNO "1".
        Assert.Equal(1D, CDec(listed.Rows(0)("BLK_NO")))

        Dim released = New MRDBlockPatientBLL().SaveReleasePatient(New List(Of MRDReleasePatientDto) From {
            New MRDReleasePatientDto With {.BPC_BLNO = "1", .BPC_OUCODE = "01", .BPD_DATE = Date.Today}})

        Assert.True(released)
        Assert.Equal(0, New MRDBlockPatientBLL().GetBlockPatientforRelease().Rows.Count)
        ' The release keeps the row and sets bmc_cancel to 'Y', which is what drops it from the
        ' release list above.
        Assert.Equal("Y", TestDb.Rows("SELECT bmc_cancel FROM blockpatientno WHERE bpc_from = '1000'").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub RangeEndingInsideAnActiveBlockIsRefused()
        TestDb.StartPage()
        TestDb.Empty("blockpatientno", "outlet")
        Call New MRDBlockPatientBLL().SaveBlockPatient(Block("1000", "1099"))

        ' The range 0950–1050 ends inside the active 1000–1099 block, so the save returns False.
        Assert.False(New MRDBlockPatientBLL().SaveBlockPatient(Block("0950", "1050")))
        ' CheckstartID returns False for a number inside the active block and True for the number
        ' just past its end.
        Assert.False(New MRDBlockPatientBLL().CheckstartID("1050"))
        Assert.True(New MRDBlockPatientBLL().CheckstartID("1100"))
        ' The count stays at one, so the refused save wrote nothing.
        Assert.Equal(1L, TestDb.Rows("SELECT count(*) FROM blockpatientno").Rows(0)(0))
    End Sub

End Class
