' Walks one chart requisition through save, edit and cancel, checking the stored row directly and
' through CheckChartRequest.
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' NSChartRequistionBLL: a ward asks the records room for a patient's chart (RECORDREQUISITION under
''' the hospital's next GEN_REQSLNO serial); the request is edited and, once marked out, found by
''' CheckChartRequest; cancelling marks it 'C'.
''' </summary>
Public Class NSChartRequistionBLLTests

    <Fact>
    Public Sub ChartRequestIsSavedEditedAndCancelled()
        TestDb.StartPage()
        TestDb.Empty("recordrequisition")
        Dim request As New NSChartRequistionDto With {.PTNO = "P0001", .CRCDESC = "FOR REVIEW", .USCODE = "ADMN", .CRDDATE = New DateTime(2024, 3, 5, 15, 20, 0),
            .CRCREQBY = "SISTER ANNA", .CRCCHATOUTSTATUS = "N", .OUCODE = "W1", .CRCTAKEN = "", .CRCMHCODE = "01"}

        Assert.True(New NSChartRequistionBLL().SaveChartRequsition(request, "S"))

        ' The serial is hospital 01, the two-digit current year and a six-digit counter, for
        ' example 0124000001 in 2024. The first request in an empty table takes 000001.
        Dim serial = "01" & Date.Now.ToString("yy") & "000001"
        Dim saved = TestDb.Rows("SELECT pt_no, rrc_desc, ou_code, rrd_date, rrc_cancel FROM recordrequisition WHERE rr_slno = $1", serial)
        Assert.Equal(1, saved.Rows.Count)
        Assert.Equal("FOR REVIEW", saved.Rows(0)("rrc_desc"))
        Assert.Equal(New DateTime(2024, 3, 5, 15, 20, 0), saved.Rows(0)("rrd_date"))
        ' While the chart-out status is N, CheckChartRequest returns nothing for the request. The
        ' edit sets the status to Y, after which it is found.
        Assert.Equal(0, New NSChartRequistionBLL().CheckChartRequest("P0001", serial).Rows.Count)

        ' The edit is keyed by CRSLNO, so the serial the save assigned must be put on the DTO
        ' first.
        request.CRSLNO = serial
        request.CRCDESC = "URGENT REVIEW"
        request.CRCCHATOUTSTATUS = "Y"
        Assert.True(New NSChartRequistionBLL().SaveChartRequsition(request, "E"))
        Dim found As DataTable = New NSChartRequistionBLL().CheckChartRequest("P0001", serial)
        Assert.Equal("URGENT REVIEW", found.Rows(0)("RRC_DESC"))
        ' REQUESTDATE is day/month/year text with a 12-hour clock: 15:20 on 5 March 2024 reads
        ' 05/03/2024 03:20:00 PM.
        Assert.Equal("05/03/2024 03:20:00 PM", found.Rows(0)("REQUESTDATE"))

        ' Cancelling needs only the serial. The row is kept and rrc_cancel becomes C.
        Assert.True(New NSChartRequistionBLL().SaveChartRequsition(New NSChartRequistionDto With {.CRSLNO = serial}, "D"))
        Assert.Equal("C", TestDb.Rows("SELECT rrc_cancel FROM recordrequisition WHERE rr_slno = $1", serial).Rows(0)(0))
    End Sub

End Class
