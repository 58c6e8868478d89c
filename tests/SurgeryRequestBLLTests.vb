' Checks that a theatre booking's release requests are written with one row per doctor asked. Both
' come back in status REQ under serials 1 and 2. Cancelling removes a request still in REQ and
' leaves a released one in place. Each test calls StartPage first and then PutRequests, so the
' session user and an empty table are in place before the save.
Imports System.Collections.Generic
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' SurgeryRequestBLL.SaveSurgeryReleaseRequest writes a theatre booking's release requests
''' (PATRELEASEDOCREQ, one per doctor asked, status REQ, next PDC_SLNO); GetSurgeryRequsetStatus
''' reads them back for the booking; CancelSurgeryReleaseRequest removes only a request still in REQ.
''' </summary>
Public Class SurgeryRequestBLLTests

    ''' <summary>
    ''' Empties the table and saves one booking with two doctors asked, so serials start again at 1
    ''' and 2 in every test that calls this.
    ''' </summary>
    Private Sub PutRequests()
        TestDb.Empty("patreleasedocreq")
        Dim booking As New SurgeryReleaseRequestDTO With {.reqDocode = "D001", .ptNo = "P0001", .ipNo = "IP0001", .thCode = "T1", .otCode = "OT1", .tbSlNo = "TB01", .mhCode = "01"}
        Dim asked As New List(Of SurgeryReleaseRequestDTO) From {New SurgeryReleaseRequestDTO With {.docode = "D002"}, New SurgeryReleaseRequestDTO With {.docode = "D003"}}
        Assert.True(New SurgeryRequestBLL().SaveSurgeryReleaseRequest(booking, asked))
    End Sub

    <Fact>
    Public Sub ReleaseRequestsAreWrittenAndReadBack()
        TestDb.StartPage()

        PutRequests()
        Dim found As DataTable = New SurgeryRequestBLL().GetSurgeryRequsetStatus("IP0001", "P0001", "D001", "01", "TB01")

        ' Serials are sorted before comparing because the read's row order is not part of what is
        ' checked.
        Assert.Equal({"1", "2"}, found.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("PDC_SLNO"))).OrderBy(Function(s) s).ToArray())
        Assert.All(found.Rows.Cast(Of DataRow), Sub(r) Assert.Equal("REQ", r("PDC_STATUS")))
        ' Ordering by pdc_slno ties serial 1 to D002 and serial 2 to D003, following the order of
        ' the asked list.
        Dim written = TestDb.Rows("SELECT do_code, th_code, ot_code, pdc_requscode FROM patreleasedocreq ORDER BY pdc_slno")
        Assert.Equal({"D002", "D003"}, written.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("do_code"))).ToArray())
        Assert.Equal("T1", written.Rows(1)("th_code"))
        Assert.Equal("OT1", written.Rows(1)("ot_code"))
        ' The booking sets no user code, and ADMN matches the user that StartPage puts in the
        ' session.
        Assert.Equal("ADMN", written.Rows(1)("pdc_requscode"))
    End Sub

    <Fact>
    Public Sub OnlyARequestStillPendingIsCancelled()
        TestDb.StartPage()
        PutRequests()
        ' Marks serial 2 as released, so only serial 1 is still pending when the cancels run.
        TestDb.Exec("UPDATE patreleasedocreq SET pdc_status = 'REL' WHERE pdc_slno = '2'")

        Assert.True(New SurgeryRequestBLL().CancelSurgeryReleaseRequest("1", "01"))
        ' The cancel returns True even for the released request, so its result does not show
        ' whether a row was removed.
        Assert.True(New SurgeryRequestBLL().CancelSurgeryReleaseRequest("2", "01"))

        Dim found As DataTable = New SurgeryRequestBLL().GetSurgeryRequsetStatus("IP0001", "P0001", "D001", "01", "TB01")
        ' One row is left, serial 2, which proves that only the pending request was cancelled.
        Assert.Equal("2", found.Rows.Cast(Of DataRow).Single()("PDC_SLNO"))
    End Sub

End Class
