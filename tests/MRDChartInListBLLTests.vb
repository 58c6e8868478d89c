' Tests MRDChartInListBLL's pending chart list and its SaveChartIn. PutCharts seeds two visit
' charts sent out at the same time at hospital 01, one of them for a patient still admitted there,
' and every test starts from it. The tests then vary the discharge state, the filters passed to
' GetPendingChartinList and the movement rows present before a save.
Imports System.Data
Imports System.Linq
Imports System.Collections.Generic
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' MRDChartInListBLL: charts out in a date range and not yet back (patients admitted at the
''' session hospital left out) are listed; SaveChartIn writes CHARTIN and closes the CHARTOUT row.
''' </summary>
Public Class MRDChartInListBLLTests

    Private ReadOnly OutAt As New DateTime(2024, 3, 5, 9, 15, 0)

    Private Sub PutCharts()
        ' Every table the list joins is emptied so that only the rows below decide the result.
        TestDb.Empty("chartout", "chartin", "chartmovement", "patient", "salutation", "doctor", "oprack", "ipadmiss")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MR', 'Mr')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'MEERA NAIR')")
        TestDb.Exec("INSERT INTO oprack (rk_code, rkc_desc) VALUES ('R1', 'RACK ONE')")
        TestDb.Exec("INSERT INTO patient (pt_no, sa_code, ptc_ptname, ptc_sex, ptn_yearage, rk_code) VALUES ('P0001', 'MR', 'ANIL KUMAR', 'M', 40, 'R1'), ('P0002', 'MR', 'BINU JOSE', 'M', 30, NULL)")
        TestDb.Exec("INSERT INTO chartout (pt_no, chd_out, vsc_slno, chc_type, do_code, chc_mhcode) VALUES ('P0001', $1, 'V1', 'V', 'D001', '01'), ('P0002', $1, 'V2', 'V', 'D001', '01')", OutAt)
        ' P0002 is admitted at 01 with no discharge date, which keeps that chart off the pending
        ' list until the second test discharges it.
        TestDb.Exec("INSERT INTO ipadmiss (pt_no, ipc_mhcode) VALUES ('P0002', '01')")
    End Sub

    <Fact>
    Public Sub PendingChartIsListedAndCheckedIn()
        TestDb.StartPage()
        PutCharts()

        ' The start and end are both the chart-out day, and 01 is the hospital asked.
        Dim pending As DataTable = New MRDChartInListBLL().GetPendingChartinList(OutAt.Date, OutAt.Date, "01")

        Assert.Equal({"P0001"}, pending.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("PT_NO"))).ToArray())
        ' The salutation and name are joined with a dot, and the name is put in title case.
        Assert.Equal("Mr.Anil Kumar", pending.Rows(0)("PTNAME"))
        Assert.Equal("Dr.Meera Nair", pending.Rows(0)("DOC_NAME"))
        Assert.Equal("Visit", pending.Rows(0)("CTYPE"))
        ' The age text keeps a trailing space after the year part.
        Assert.Equal("40Y ", pending.Rows(0)("PTAGE"))
        Assert.Equal("RACK ONE", pending.Rows(0)("RKC_DESC"))

        ' User and hospital are passed apart from the list, and ChartOutDate equals the seeded out
        ' time, so the chd_in check below shows that this row was closed.
        Dim saved = New MRDChartInListBLL().SaveChartIn(New List(Of MRDChartInListDto) From {New MRDChartInListDto With {
            .PatientNo = "P0001", .Do_Code = "D001", .ChType = "V", .Vscslno = "V1", .ChartOutDate = OutAt, .chkinslno = ""}}, "ADMN", "01")

        Assert.True(saved)
        Assert.Equal(0, New MRDChartInListBLL().GetPendingChartinList(OutAt.Date, OutAt.Date, "01").Rows.Count)
        Dim chartin = TestDb.Rows("SELECT chc_slno, us_code, chc_mhcode FROM chartin WHERE pt_no = 'P0001'")
        Assert.Equal(2D, chartin.Rows(0)("chc_slno"))
        Assert.Equal("ADMN", chartin.Rows(0)("us_code"))
        ' The same serial, 2, is written to both CHARTIN and the closed CHARTOUT row.
        Assert.Equal(2D, TestDb.Rows("SELECT chc_slno FROM chartout WHERE pt_no = 'P0001' AND chd_in IS NOT NULL").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub DischargedPatientsChartAndTypeFilter()
        TestDb.StartPage()
        PutCharts()
        ' Every admission gets a discharge date equal to the chart-out time.
        TestDb.Exec("UPDATE ipadmiss SET ipd_disc = $1", OutAt)

        ' Once P0002 is discharged, both charts are pending.
        Assert.Equal(2, New MRDChartInListBLL().GetPendingChartinList(OutAt.Date, OutAt.Date, "01").Rows.Count)
        ' Passing type 'I' leaves none, since both charts are of type 'V'.
        Assert.Equal(0, New MRDChartInListBLL().GetPendingChartinList(OutAt.Date, OutAt.Date, "01", 0, "I").Rows.Count)
        ' A fourth argument of 1 narrows the list to a single chart.
        Assert.Equal(1, New MRDChartInListBLL().GetPendingChartinList(OutAt.Date, OutAt.Date, "01", 1).Rows.Count)
        ' A day after the chart-out day nothing is pending.
        Assert.Equal(0, New MRDChartInListBLL().GetPendingChartinList(OutAt.Date.AddDays(1), OutAt.Date.AddDays(1), "01").Rows.Count)
    End Sub

    <Fact>
    Public Sub CheckedInChartLogsItsMovementOnceWithTheOpenRequestsDetails()
        TestDb.StartPage()
        PutCharts()
        ' The open request for CK2 carries requesting outlet OU1 and admission IP9.
        TestDb.Exec("INSERT INTO chartmovement (cmc_slno, pt_no, vsc_slno, ip_no, cmd_date, cmd_out, cmc_type, mh_code, cmc_checkinslno, cmc_reqoucode) VALUES " &
                    "('202401000001', 'P0001', 'V1', NULL, $1, $1, 'M', '01', 'CK1', NULL), " &
                    "('202401000002', 'P0002', 'V2', 'IP9', $1, NULL, 'R', '01', 'CK2', 'OU1')", OutAt)

        Dim saved = New MRDChartInListBLL().SaveChartIn(New List(Of MRDChartInListDto) From {
            New MRDChartInListDto With {.PatientNo = "P0001", .Do_Code = "D001", .ChType = "V", .Vscslno = "V1", .ChartOutDate = OutAt, .chkinslno = "CK1"},
            New MRDChartInListDto With {.PatientNo = "P0002", .Do_Code = "D001", .ChType = "V", .Vscslno = "V2", .ChartOutDate = OutAt, .chkinslno = "CK2"}}, "ADMN", "01")

        Assert.True(saved)
        Assert.Equal(1L, TestDb.Rows("SELECT count(*) FROM chartmovement WHERE cmc_checkinslno = 'CK1'").Rows(0)(0))
        Dim logged = TestDb.Rows("SELECT cmc_reqoucode, ip_no, vsc_slno FROM chartmovement WHERE cmc_checkinslno = 'CK2' AND cmc_type = 'M'")
        Assert.Equal(1, logged.Rows.Count)
        ' The requesting outlet is copied into the new movement along with the admission and
        ' visit.
        Assert.Equal("OU1", logged.Rows(0)("cmc_reqoucode"))
        Assert.Equal("IP9", logged.Rows(0)("ip_no"))
        Assert.Equal("V2", logged.Rows(0)("vsc_slno"))
    End Sub

End Class
