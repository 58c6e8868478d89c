Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' GrowthChartBLL: a child's own points on the growth charts. The 0-36 month chart takes the largest
''' height of each month from the nurse assessments and the consultations; the 2-20 year chart takes
''' the largest height of each year of age, counted from the date of birth GetPatientDOBAndSex gives.
''' </summary>
Public Class GrowthChartBLLTests

    <Fact>
    Public Sub HeightsArePlottedPerMonthAndPerYearOfAge()
        TestDb.StartPage()
        TestDb.Empty("patient", "nurse_assessment", "oppatientconsult")
        Dim dob = Date.Today.AddYears(-3).AddDays(-10)
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_sex, ptd_dob, ptn_yearage) VALUES ('P0001', 'M', $1, 3)", dob)
        TestDb.Exec("INSERT INTO nurse_assessment (opn_key, pt_no, vsd_date, opn_height) VALUES " &
                    "(1, 'P0001', $1, 60), (2, 'P0001', $2, 68), (3, 'P0001', $3, 75), (4, 'P0001', $4, 90), (5, 'P0002', $2, 99)",
                    dob.AddDays(100), dob.AddDays(200), dob.AddDays(400), dob.AddDays(800))
        TestDb.Exec("INSERT INTO nurse_assessment (opn_key, pt_no, vsd_date, opn_height) VALUES (6, 'P0003', '2024-01-05', 50), (7, 'P0003', '2024-01-20', 52), (8, 'P0003', '2024-03-02', 55)")
        TestDb.Exec("INSERT INTO oppatientconsult (opn_key, pt_no, vsd_date, opn_height) VALUES (9, 'P0003', '2024-02-10', 53), (10, 'P0003', '2024-02-11', 0)")

        Dim born As DataTable = New GrowthChartBLL().GetPatientDOBAndSex("P0001")
        Dim yearly As DataTable = New GrowthChartBLL().GetPatient2To20Height("P0001", born)
        Dim monthly As DataTable = New GrowthChartBLL().GetPatient36Height("P0003")

        Assert.Equal("M", born.Rows(0)("PTSEX"))
        Assert.Equal(dob.ToString("dd/MM/yyyy"), born.Rows(0)("PTDOB"))
        Assert.Equal({"68", "75", "90"}, yearly.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("height"))).ToArray())
        Assert.Equal(CStr(dob.Year), yearly.Rows(0)("yr"))
        Assert.Equal({52D, 53D, 55D}, monthly.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("HEIGHT"))).ToArray())
        Assert.Equal({"01", "02", "03"}, monthly.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("MON"))).ToArray())
    End Sub

End Class
