' Seeds issues and lines across two outlets in marked, cancelled and open states, lists what OU1
' still has to mark and the unmarked lines of S1, then marks one issue and checks the issue, its
' lines and the pharmacy processing dates.
Imports System.Collections.Generic
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' CAIssueMarkingBLL: the outlet's medicine issues waiting to be marked (SISMEDMAST marked 'N', not
''' cancelled, with an unmarked line of the outlet) and the unmarked lines of one issue with item
''' and category. SaveIssueMarking marks issues and their lines and brings the pharmacy's stock
''' processing date back to the marking (PHAM_PROCESSDATE).
''' </summary>
Public Class CAIssueMarkingBLLTests

    <Fact>
    Public Sub PendingIssuesOfTheOutletAndTheirUnmarkedLinesAreListed()
        TestDb.StartPage()
        TestDb.Empty("sismedmast", "sismeddetl", "meddesc", "medcategory")
        TestDb.Exec("INSERT INTO medcategory (mc_code, mcc_alias) VALUES ('TB', 'TAB'), ('IN', 'INJ')")
        TestDb.Exec("INSERT INTO meddesc (it_code, itc_desc, mc_code) VALUES ('I1', 'PARACETAMOL 500', 'TB'), ('I2', 'CEFTRIAXONE 1G', 'IN')")
        ' S3 is already marked, S4 cancelled with 'C' and S5 at OU2; S6 passes on its master but
        ' its only line is cancelled, so it is expected to be left out. S1's cancel flag 'N'
        ' counts as not cancelled, as NULL does.
        TestDb.Exec("INSERT INTO sismedmast (sic_slno, si_no, sid_date, ou_code, sic_mark, sic_cancel) VALUES " &
                    "('S2', '12', '2024-06-05', 'OU1', 'N', NULL), ('S1', '11', '2024-06-04', 'OU1', 'N', 'N'), ('S3', '13', '2024-06-05', 'OU1', 'Y', NULL), " &
                    "('S4', '14', '2024-06-05', 'OU1', 'N', 'C'), ('S5', '15', '2024-06-05', 'OU2', 'N', NULL), ('S6', '16', '2024-06-05', 'OU1', 'N', NULL)")
        ' S1's batch B10 line is already marked and should not appear among its lines.
        TestDb.Exec("INSERT INTO sismeddetl (sic_slno, it_code, itc_batchno, sin_qty, itn_mrp, ou_code, sic_mark, sic_cancel) VALUES " &
                    "('S1', 'I2', 'B22', 2, 85, 'OU1', 'N', NULL), ('S1', 'I1', 'B11', 10, 2, 'OU1', 'N', NULL), ('S1', 'I1', 'B10', 5, 2, 'OU1', 'Y', NULL), " &
                    "('S2', 'I1', 'B11', 4, 2, 'OU1', 'N', NULL), ('S4', 'I1', 'B11', 1, 2, 'OU1', 'N', NULL), ('S5', 'I1', 'B11', 1, 2, 'OU2', 'N', NULL), " &
                    "('S6', 'I1', 'B11', 3, 2, 'OU1', 'N', 'C')")

        Dim pending As DataTable = New CAIssueMarkingBLL().GetIssuedMarkPending("OU1")
        Dim lines As DataTable = New CAIssueMarkingBLL().GetIssuedMarkDetls("S1")

        ' S1 comes first, having the earlier date and lower issue number, though inserted after
        ' S2.
        Assert.Equal({"S1", "S2"}, pending.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("SIC_SLNO"))).ToArray())
        ' Lines are expected sorted by item description, with the category alias joined in through
        ' meddesc.
        Assert.Equal({"CEFTRIAXONE 1G", "PARACETAMOL 500"}, lines.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("ITC_DESC"))).ToArray())
        Assert.Equal("INJ", lines.Rows(0)("MCC_ALIAS"))
        ' Row 1 is the B11 line of quantity 10, not the marked B10 line of 5.
        Assert.Equal(10D, CDec(lines.Rows(1)("SIN_QTY")))
        Assert.Equal("B11", lines.Rows(1)("ITC_BATCHNO"))
    End Sub

    <Fact>
    Public Sub MarkedIssuesAreMarkedAndThePharmacysProcessDateBroughtBack()
        TestDb.StartPage()
        TestDb.Empty("sismedmast", "sismeddetl", "pharmacy")
        TestDb.Exec("INSERT INTO sismedmast (sic_slno, ou_code, sic_mark) VALUES ('S1', 'OU1', 'N'), ('S2', 'OU1', 'N')")
        TestDb.Exec("INSERT INTO sismeddetl (sic_slno, it_code, sic_mark) VALUES ('S1', 'I1', 'N'), ('S1', 'I2', 'N'), ('S2', 'I1', 'N')")
        ' Both outlets' processing dates are set five days ahead so a change back is visible.
        TestDb.Exec("INSERT INTO pharmacy (ou_code, phd_stedit) VALUES ('OU1', $1), ('OU2', $1)", Date.Today.AddDays(5))

        Assert.True(New CAIssueMarkingBLL().SaveIssueMarking(New List(Of String) From {"S1"}, "OU1"))

        ' Only S1 is marked; S2 stays 'N'.
        Assert.Equal({"Y", "N"}, TestDb.Rows("SELECT sic_mark FROM sismedmast ORDER BY sic_slno").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray())
        ' Ordered by serial then item: S1's two lines are marked and S2's line is not.
        Assert.Equal({"Y", "Y", "N"}, TestDb.Rows("SELECT sic_mark FROM sismeddetl ORDER BY sic_slno, it_code").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray())
        Dim processed = TestDb.Rows("SELECT ou_code, phd_stedit FROM pharmacy ORDER BY ou_code")
        Assert.Equal(Date.Today, CDate(processed.Rows(0)("phd_stedit")).Date)
        ' OU2 was not part of the marking and keeps its future date.
        Assert.Equal(Date.Today.AddDays(5), processed.Rows(1)("phd_stedit"))
    End Sub

End Class
