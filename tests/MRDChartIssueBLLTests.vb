' Walks one requisition through MRDChartIssueBLL: save, detail read, search, cancel and a second
' save. The save writes the serial onto the DTO it is given, and the later reads use that serial,
' so the steps must run in this order. The cancel is a save in mode 'D' carrying an ApplogDto. The
' final save checks that numbering continues past the cancelled serial.
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' MRDChartIssueBLL: a chart requisition is saved (mode "S") into RECORDREQUISITION under the
''' hospital's next GEN_REQSLNO serial and read back; a cancelled one (mode "D", logged in APPLOG)
''' leaves the search.
''' </summary>
Public Class MRDChartIssueBLLTests

    <Fact>
    Public Sub RequisitionIsSavedFoundAndCancelled()
        TestDb.StartPage()
        TestDb.Empty("recordrequisition", "applog", "patient", "salutation", "outlet")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MR', 'Mr.')")
        TestDb.Exec("INSERT INTO patient (pt_no, sa_code, ptc_ptname, ptn_yearage) VALUES ('P0001', 'MR', 'ANIL KUMAR', 40)")
        TestDb.Exec("INSERT INTO outlet (ou_code, ouc_desc) VALUES ('05', 'CARDIOLOGY OPD')")
        Dim request As New MRDChartIssueDto With {.PTNO = "P0001", .RRCDESC = "FOR REVIEW", .USCODE = "ADMN", .RRDDATE = New DateTime(2024, 3, 5, 10, 0, 0),
            .RRCREQBY = "DR MEERA", .RRCCHATOUTSTATUS = "N", .OUCODE = "05", .RRCTAKEN = "SELF", .RRCMHCODE = "01"}

        ' An empty ApplogDto is passed because mode "S" is only checked here for the requisition
        ' it writes.
        Dim saved = New MRDChartIssueBLL().SaveChartIssue(request, New ApplogDto(), "S")

        ' The expected serial is the hospital code, then the clock's two-digit year (not
        ' RRDDATE's), then a six-digit counter.
        Dim serial = "01" & Date.Now.ToString("yy") & "000001"
        Assert.True(saved)
        ' SaveChartIssue writes the new serial back onto the DTO passed in.
        Assert.Equal(serial, request.RRSLNO)
        Dim details As DataTable = New MRDChartIssueBLL().ChartIssueDetails(serial)
        Assert.Equal("FOR REVIEW", details.Rows(0)("RRC_DESC"))
        Assert.Equal("ANIL KUMAR", details.Rows(0)("PTC_PTNAME"))
        Assert.Equal("CARDIOLOGY OPD", details.Rows(0)("OUC_DESC"))
        Assert.Equal("DR MEERA", details.Rows(0)("RRC_REQBY"))
        ' SearchchartIssue takes a raw SQL condition on RECORDREQUISITION columns.
        Dim found As DataTable = New MRDChartIssueBLL().SearchchartIssue("RECORDREQUISITION.PT_NO = 'P0001'")
        Assert.Equal({serial}, found.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("RR_SLNO"))).ToArray())
        ' RRD_DATES is the request date as dd/MM/yyyy text.
        Assert.Equal("05/03/2024", found.Rows(0)("RRD_DATES"))

        ' A DTO holding only the serial is enough to cancel, and the ApplogDto supplies the log
        ' entry.
        Dim cancelled = New MRDChartIssueBLL().SaveChartIssue(New MRDChartIssueDto With {.RRSLNO = serial},
            New ApplogDto With {.APC_MODULE = "MRD", .APC_DOCNO = serial, .APD_DOCDATE = Date.Today, .APC_TYPE = "CANCEL", .PT_NO = "P0001", .US_CODE = "ADMN", .apc_mhcode = "01"}, "D")

        Assert.True(cancelled)
        Assert.Equal(0, New MRDChartIssueBLL().SearchchartIssue("RECORDREQUISITION.PT_NO = 'P0001'").Rows.Count)
        ' The cancelled row stays in the table with rrc_cancel 'C', which keeps it out of the
        ' search.
        Assert.Equal("C", TestDb.Rows("SELECT rrc_cancel FROM recordrequisition WHERE rr_slno = $1", serial).Rows(0)(0))
        Assert.Equal("CANCEL", TestDb.Rows("SELECT apc_type FROM applog WHERE apc_docno = $1", serial).Rows(0)(0))
        Dim nextOne As New MRDChartIssueDto With {.PTNO = "P0001", .RRDDATE = Date.Now, .RRCMHCODE = "01", .USCODE = "ADMN"}
        Call New MRDChartIssueBLL().SaveChartIssue(nextOne, New ApplogDto(), "S")
        ' The counter carries on after the cancel, so the next save takes 000002 instead of
        ' reusing the cancelled number.
        Assert.Equal("01" & Date.Now.ToString("yy") & "000002", nextOne.RRSLNO)
    End Sub

End Class
