Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' OPChartIssueBLL.SaveChartIssue: a department asks the record room for a patient's chart. A new
''' requisition (mode "S") is numbered hospital || year || the next running number of
''' LASTSLNOOPYEARLY (OPB/CRQ) and written to RECORDREQUISITION; ChartIssueDetails reads it back
''' with the patient and the asking outlet; the first of a year (no counter row for the year yet)
''' takes 1, the next requisitions the next numbers, moving the year's one counter row.
''' </summary>
Public Class OPChartIssueBLLTests

    <Fact>
    Public Sub RequisitionIsNumberedSavedAndReadBack()
        TestDb.StartPage()
        TestDb.Empty("recordrequisition", "lastslnoopyearly_stored", "multihospital", "opparam", "opparam_multi", "hospital", "patient", "salutation", "outlet")
        TestDb.Exec("INSERT INTO hospital (hoc_name, hod_eddate) VALUES ('GENERAL HOSPITAL', $1)", Date.Today)
        TestDb.Exec("INSERT INTO opparam (opc_char, opc_patnogenmode) VALUES ('N', 'D')")
        TestDb.Exec("INSERT INTO opparam_multi (mh_code) VALUES ('01')")
        TestDb.Exec("INSERT INTO multihospital (mh_code) VALUES ('01')")
        TestDb.Exec("INSERT INTO lastslnoopyearly_stored (lnc_module, lnc_trans, mh_code, la_year, lan_lastslno) VALUES ('OPB', 'CRQ', '01', $1, 4)", CStr(Date.Now.Year - 1))
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MR', 'Mr.')")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname, sa_code, ptn_yearage) VALUES ('P0001', 'JOHN MATHEW', 'MR', 34)")
        TestDb.Exec("INSERT INTO outlet (ou_code, ouc_desc) VALUES ('OU5', 'CARDIOLOGY OPD')")
        Dim request As New OPChartIssueDto With {
            .PTNO = "P0001", .RRCDESC = "REVIEW OF OLD ECG", .USCODE = "ADMN", .RRDDATE = "06/03/2025 09:30:00 AM", .RRCREQBY = "DR ANIL",
            .RRCCHATOUTSTATUS = "N", .OUCODE = "OU5", .RRCTAKEN = "N", .RRCMHCODE = "01"}

        Assert.True(New OPChartIssueBLL().SaveChartIssue(request, Nothing, "S"))

        Dim serial = "01" & (Date.Now.Year Mod 100).ToString("00") & "000001"
        Assert.Equal(serial, request.RRSLNO)
        Dim saved As DataTable = New OPChartIssueBLL().ChartIssueDetails(serial)
        Assert.Equal(1, saved.Rows.Count)
        Assert.Equal({"P0001", "REVIEW OF OLD ECG", "JOHN MATHEW", "Mr.", "CARDIOLOGY OPD", "DR ANIL"},
                     {saved.Rows(0)("PT_NO"), saved.Rows(0)("RRC_DESC"), saved.Rows(0)("PTC_PTNAME"), saved.Rows(0)("SAC_ALIAS"), saved.Rows(0)("OUC_DESC"), saved.Rows(0)("RRC_REQBY")})
        Assert.Equal(New Date(2025, 3, 6, 9, 30, 0), saved.Rows(0)("RRD_DATE"))
        Assert.IsType(Of DBNull)(saved.Rows(0)("RRC_CANCEL"))

        request.RRCDESC = "FOLLOW UP"
        Assert.True(New OPChartIssueBLL().SaveChartIssue(request, Nothing, "S"))
        Assert.Equal("01" & (Date.Now.Year Mod 100).ToString("00") & "000002", request.RRSLNO)
        Assert.Equal(2L, TestDb.Rows("SELECT count(DISTINCT rr_slno) FROM recordrequisition").Rows(0)(0))
        Assert.True(New OPChartIssueBLL().SaveChartIssue(request, Nothing, "S"))
        Assert.Equal("01" & (Date.Now.Year Mod 100).ToString("00") & "000003", request.RRSLNO)
        Assert.Equal({3D}, TestDb.Rows("SELECT lan_lastslno FROM lastslnoopyearly_stored WHERE la_year = $1", CStr(Date.Now.Year)).Rows.Cast(Of DataRow).Select(Function(r) CDec(r(0))).ToArray())
    End Sub

End Class
