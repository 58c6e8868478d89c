' Seeds one day's activity for hospital 01, surrounded by decoys, and reads GetLiveDashboard,
' keying its rows by ID so each figure is checked on its own. The decoys are a cancelled visit, a
' visit in hospital 02, a visit on the next day and a cancelled pharmacy bill, each of which must
' stay out of the counts.
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' MisDashboardBLL.GetLiveDashboard: the day's figures for a hospital - new and repeat visits
''' (cancelled ones left out), admissions, discharges, pharmacy bills, bed occupancy, advances
''' and revenue in thousands - each as one row by Id.
''' </summary>
Public Class MisDashboardBLLTests

    <Fact>
    Public Sub DayFiguresAreCounted()
        TestDb.StartPage()
        TestDb.Empty("visitdetl", "ipadmiss", "billmast", "pbillmast", "bed", "ipadvance", "opadvance", "phadvanceentry", "advanceentry", "mretmast",
                     "refundbillmast", "receiptmast", "refundreceiptmast", "disbillmast", "iprefundmast", "opbillmast", "opbillrefundmast")
        Dim day As New DateTime(2024, 3, 5)
        ' On 5 March in 01, V1 is new, V2 and V3 are repeat visits, V4 is new but cancelled, V5
        ' belongs to another hospital and V6 falls on the next day, giving 1 new and 2 repeat.
        TestDb.Exec("INSERT INTO visitdetl (vsc_slno, mh_code, vsd_date, vsc_ent, vsc_cancel) VALUES " &
                    "('V1', '01', $1, 'N', NULL), ('V2', '01', $1, 'V', NULL), ('V3', '01', $1, 'V', NULL), ('V4', '01', $1, 'N', 'Y'), ('V5', '02', $1, 'N', NULL), ('V6', '01', $2, 'N', NULL)",
                    day.AddHours(10), day.AddDays(1))
        ' IP1 is admitted on the day and still in; IP2 was admitted three days earlier and
        ' discharged on the day.
        TestDb.Exec("INSERT INTO ipadmiss (ip_no, ipc_mhcode, ipd_date, ipd_disc) VALUES ('IP1', '01', $1, NULL), ('IP2', '01', $2, $1)", day.AddHours(9), day.AddDays(-3))
        TestDb.Exec("INSERT INTO bed (bd_code, bdc_mhcode, bdc_status) VALUES ('B1', '01', 'Y'), ('B2', '01', 'Y'), ('B3', '01', 'Y'), ('B4', '01', 'Y')")
        TestDb.Exec("INSERT INTO pbillmast (bmc_slno, mh_code, bmd_date, bmc_cancel, bmc_cacr, bmc_ipop, bmn_netamt) VALUES " &
                    "('PB1', '01', $1, NULL, 'C', 'OP', 1500), ('PB2', '01', $1, 'Y', 'C', 'OP', 700)", day.AddHours(11))
        TestDb.Exec("INSERT INTO opadvance (ard_date, arn_amount, arc_cancel, mh_code) VALUES ($1, 2500, NULL, '01')", day.AddHours(12))

        Dim board As DataTable = New MisDashboardBLL().GetLiveDashboard("01", day)
        Dim byId = board.Rows.Cast(Of DataRow).ToDictionary(Function(r) CInt(r("ID")))

        Assert.Equal(1D, CDec(byId(1)("VALUE")))
        Assert.Equal(2D, CDec(byId(1)("VALUE1")))
        Assert.Equal(1D, CDec(byId(3)("VALUE")))
        Assert.Equal(1D, CDec(byId(4)("VALUE")))
        Assert.Equal(1D, CDec(byId(6)("VALUE")))
        Assert.Equal(1D, CDec(byId(6)("VALUE1")))
        ' One of the four beds is held by IP1, which is not discharged, so 1 of 4 gives 25.
        Assert.Equal(25D, CDec(byId(8)("VALUE")))
        ' The advance of 2500, shown in thousands, is 2.5.
        Assert.Equal(2.5D, CDec(byId(9)("VALUE")))
        ' Only the live bill PB1 counts, so 1500 in thousands is 1.5; the cancelled 700 is left
        ' out.
        Assert.Equal(1.5D, CDec(byId(10)("VALUE")))
        Assert.Equal(1.5D, CDec(byId(10)("VALUE2")))
    End Sub

End Class
