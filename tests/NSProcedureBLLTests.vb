' Tests for the ward procedure logic against a test database. The first test checks the table
' GetPrescFreqSubDetails builds from one frequency's times. The second test seeds requests in two
' wards, with items that are unbilled, billed, and billed with a checked result. It then checks
' which items GetItems shows for NS1 and with what standing.
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' NSProcedureBLL.GetItems: the ward's board of its patients' requested investigations and
''' procedures (PATPROCDREQMST/DET) with where each stands (pending, billed, resulted); status 1
''' leaves out results already checked, and the nurse station filter leaves out other wards.
''' </summary>
Public Class NSProcedureBLLTests

    Private ReadOnly Day As Date = New Date(2024, 11, 4, 10, 0, 0)

    <Fact>
    Public Sub FrequencyTimesFillTheGivenColumns()
        TestDb.StartPage()
        TestDb.Empty("freqdetl")
        ' F1 has two times (08:00 and 20:00). F2 shares the 08:00 time but must not be returned.
        TestDb.Exec("INSERT INTO freqdetl (fm_code, fmc_desc, fmn_time) VALUES ('F1', 'BD', $1), ('F1', 'BD', $2), ('F2', 'OD', $1)", Day.Date.AddHours(8), Day.Date.AddHours(20))

        Dim times As DataTable = New NSProcedureBLL().GetPrescFreqSubDetails("F1")

        ' The table has exactly these three columns, in this order.
        Assert.Equal({"FreqCode", "FreqName", "FreqTime"}, times.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName).ToArray())
        ' Times are 12-hour strings with seconds. They are sorted before comparing, because the
        ' row order is not fixed.
        Assert.Equal({"08:00:00 AM", "08:00:00 PM"}, times.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("FreqTime"))).OrderBy(Function(s) s).ToArray())
        Assert.Equal({"BD", "BD"}, times.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("FreqName"))).ToArray())
        Assert.Equal({"F1", "F1"}, times.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("FreqCode"))).ToArray())
    End Sub

    <Fact>
    Public Sub WardBoardShowsItsOpenRequestsWithTheirStanding()
        TestDb.StartPage()
        TestDb.Empty("patprocdreqmst", "patprocdreqdet", "prodescription", "patient", "salutation", "billdetl", "testresult", "scanresult",
                     "doctor", "nurstation", "bed", "users", "samplecollection")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MR', 'MR')")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname, sa_code, ptn_yearage) VALUES ('P0001', 'JOHN MATHEW', 'MR', 34), ('P0002', 'ANU', 'MR', 20)")
        TestDb.Exec("INSERT INTO nurstation (ns_code, ou_code, nsc_desc) VALUES ('NS1', 'OU1', 'WARD 1'), ('NS2', 'OU2', 'WARD 2')")
        TestDb.Exec("INSERT INTO bed (bd_code, ns_code) VALUES ('B1', 'NS1'), ('B2', 'NS2')")
        TestDb.Exec("INSERT INTO users (us_code, usc_name) VALUES ('NRS1', 'ANU NURSE')")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc, clinicalproccode) VALUES ('T1', 'CBC', 'LAB'), ('T2', 'ESR', 'LAB'), ('T3', 'DRESSING', 'PROCEDURE')")
        ' PR2 belongs to patient ANU in bed B2 of NS2, so it must not appear on the NS1 board.
        TestDb.Exec("INSERT INTO patprocdreqmst (pr_slno, pt_no, bd_code, ou_code, us_code, prd_date) VALUES ('PR1', 'P0001', 'B1', 'OU1', 'NRS1', $1), ('PR2', 'P0002', 'B2', 'OU2', 'NRS1', $1)", Day)
        ' For PR1, T1 is unbilled, T2 is billed and later gets a checked result, and T3 is billed
        ' with no result.
        TestDb.Exec("INSERT INTO patprocdreqdet (pr_slno, pd_code, bmc_slno, pdc_mhcode) VALUES " &
                    "('PR1', 'T1', NULL, '01'), ('PR1', 'T2', 'BL1', '01'), ('PR1', 'T3', 'BL1', '01'), ('PR2', 'T1', NULL, '01')")
        TestDb.Exec("INSERT INTO billdetl (bmc_slno, bmc_cnt, pd_code, bmd_date, bmc_do_code) VALUES ('BL1', '1', 'T2', $1, 'D001'), ('BL1', '2', 'T3', $1, 'D001')", Day.AddHours(1))
        ' ESR's result is both entered and checked, so the board leaves it out.
        TestDb.Exec("INSERT INTO testresult (bmc_slno, bmc_cnt, pd_code, tsc_entered, tsc_checked) VALUES ('BL1', '1', 'T2', 'Y', 'Y')")

        Dim board As DataTable = New NSProcedureBLL().GetItems(NurseStation:="NS1")

        Dim items = board.Rows.Cast(Of DataRow).OrderBy(Function(r) CStr(r("PDC_DESC"))).ToArray()
        ' Only CBC (unbilled) and DRESSING (billed, no result) remain. ESR and PR2's CBC are gone.
        Assert.Equal({"CBC", "DRESSING"}, items.Select(Function(r) CStr(r("PDC_DESC"))).ToArray())
        ' An unbilled item stands as "Pending", and a billed item with no result stands as "Bill
        ' Generated".
        Assert.Equal({"Pending", "Bill Generated"}, items.Select(Function(r) CStr(r("RESULT"))).ToArray())
        ' The salutation "MR" is title-cased and followed by a dot before the title-cased name.
        Assert.Equal("Mr.John Mathew", items(0)("PTC_PTNAME"))
        ' With no day age set, only the years are shown: "34Y ", with a trailing space.
        Assert.Equal("34Y ", items(0)("PTAGE"))
        Assert.Equal("ANU NURSE", items(1)("USC_NAME"))
        Assert.Equal("BL1", items(1)("BMC_SLNO"))
    End Sub

End Class
