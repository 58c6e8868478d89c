' Seeds eight visits, each with a master and a detail row, and checks the dashboard counts for
' today and for the week. Three visits fall outside today's count: V6 through a doctor of
' non-clinical department 02, V7 at hospital 02, and V8 two days back. The five left each take a
' different outcome, so every outcome count is 1.
Imports System.Data
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' CAQuickViewBLL.LoadCAStatus: the casualty dashboard's counts of the hospital's clinical visits
''' in the period: admitted the same day, deceased, brought dead, kept in observation, and the
''' rest as normal. Visits to non-clinical departments, of other hospitals or outside the period
''' are not counted.
''' </summary>
Public Class CAQuickViewBLLTests

    <Fact>
    Public Sub TodaysClinicalVisitsAreCountedByOutcome()
        TestDb.StartPage()
        TestDb.Empty("visitdetl", "visitmast", "ipadmiss", "deathregmast", "doctor", "speciality", "department")
        TestDb.Exec("INSERT INTO department (dp_code, dpc_dptype) VALUES ('01', 'C'), ('02', 'N')")
        TestDb.Exec("INSERT INTO speciality (sp_code, dp_code) VALUES ('S1', '01'), ('S2', '02')")
        TestDb.Exec("INSERT INTO doctor (do_code, sp_code) VALUES ('D001', 'S1'), ('D009', 'S2')")
        Dim today = Date.Today
        ' Tuple fields are visit serial, patient, doctor, hospital, day offset from today and
        ' observation flag.
        Dim visits = {("V1", "P1", "D001", "01", 0, "N"), ("V2", "P2", "D001", "01", 0, "N"), ("V3", "P3", "D001", "01", 0, "Y"), ("V4", "P4", "D001", "01", 0, "N"),
                      ("V5", "P5", "D001", "01", 0, "N"), ("V6", "P6", "D009", "01", 0, "N"), ("V7", "P7", "D001", "02", 0, "N"), ("V8", "P8", "D001", "01", -2, "N")}
        For Each v In visits
            TestDb.Exec("INSERT INTO visitmast (vsc_slno, pt_no, vsd_date, mh_code) VALUES ($1, $2, $3, $4)", v.Item1, v.Item2, today.AddDays(v.Item5).AddHours(9), v.Item4)
            TestDb.Exec("INSERT INTO visitdetl (vsc_slno, pt_no, do_code, vsd_date, vsc_observation) VALUES ($1, $2, $3, $4, $5)", v.Item1, v.Item2, v.Item3, today.AddDays(v.Item5), v.Item6)
        Next
        ' Admitting P2 today makes V2 the one admitted visit.
        TestDb.Exec("INSERT INTO ipadmiss (ip_no, pt_no, ipd_date) VALUES ('IP1', 'P2', $1)", today.AddHours(11))
        ' P4's death has no brought-dead flag and counts as deceased; P5's is flagged Y and counts
        ' as brought dead.
        TestDb.Exec("INSERT INTO deathregmast (dr_slno, pt_no, drd_date, drc_braughtdead) VALUES ('DR1', 'P4', $1, NULL), ('DR2', 'P5', $1, 'Y')", today.AddHours(12))

        Dim counts As DataTable = New CAQuickViewBLL().LoadCAStatus("TODAY")
        Dim week As DataTable = New CAQuickViewBLL().LoadCAStatus("WEEKLY")

        Dim row = counts.Rows(0)
        Assert.Equal(5D, CDec(row("TotVisit")))
        Assert.Equal(1D, CDec(row("Admitted")))
        Assert.Equal(1D, CDec(row("Deceased")))
        Assert.Equal(1D, CDec(row("Broughtdead")))
        Assert.Equal(1D, CDec(row("Observation")))
        Assert.Equal(1D, CDec(row("Normal")))
        ' The week adds V8 to today's five; V6 and V7 stay out.
        Assert.Equal(6D, CDec(week.Rows(0)("TotVisit")))
    End Sub

End Class
