' Checks the reopening of a billed visit. Two billed visits of the same patient and doctor are
' seeded twenty days apart. The list must return only the later one, and reopening it must change
' the three visit tables and add a log row, while the earlier visit stays billed.
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' OPReopenBLL: a closed (billed) outpatient visit is opened again. GetVisitCloseList lists the
''' doctors' visits of the patient's latest visit day at the session's hospital; SaveReopenEntry
''' reopens one doctor's visit (VISIT_DOCTORS, VISITKEY, VISITDETL) and logs it in APPLOG.
''' </summary>
Public Class OPReopenBLLTests

    Private ReadOnly Day As Date = New Date(2025, 9, 8, 10, 15, 0)

    <Fact>
    Public Sub LatestDaysVisitIsListedAndReopened()
        TestDb.StartPage()
        TestDb.Empty("visitkey", "visit_doctors", "visitmast", "visitdetl", "patient", "doctor", "salutation", "patinsurance", "insurancemaster", "applog")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MR', 'Mr'), ('DR', 'Dr.')")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname, sa_code) VALUES ('P0001', 'JOHN MATHEW', 'MR')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name, sa_code) VALUES ('D001', 'ANIL KUMAR', 'DR')")
        ' VK1 falls on Day and VK0 twenty days earlier, and both are billed, so only VK1 belongs
        ' to the latest visit day.
        TestDb.Exec("INSERT INTO visitkey (vsc_slno, vsd_date, pt_no, vsc_mhcode, vsd_billgenerated) VALUES ('VK1', $1, 'P0001', '01', 'Y'), ('VK0', $2, 'P0001', '01', 'Y')", Day, Day.AddDays(-20))
        ' Both doctor rows are billed and carry a machine name; the reopen clears the name on VK1
        ' only.
        TestDb.Exec("INSERT INTO visit_doctors (vsc_slnouniq, do_code, vsc_billstatus, opc_machine) VALUES ('VK1', 'D001', 'Y', 'PC-7'), ('VK0', 'D001', 'Y', 'PC-7')")
        TestDb.Exec("INSERT INTO visitmast (vsc_slno, vsc_slnouniq) VALUES ('V1', 'VK1')")
        TestDb.Exec("INSERT INTO visitdetl (vsc_slno, do_code) VALUES ('V1', 'D001')")
        Dim bll As New OPReopenBLL()

        Dim visits As DataTable = bll.GetVisitCloseList("P0001")
        Assert.Equal({"VK1"}, visits.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("VSC_SLNO"))).ToArray())
        ' The list formats the names: salutation alias 'Mr' with 'JOHN MATHEW' becomes "Mr . John
        ' Mathew", and the doctor's 'Dr.' alias gives "Dr. Anil Kumar".
        Assert.Equal({"Mr . John Mathew", "Dr. Anil Kumar", "Y"}, {visits.Rows(0)("PTC_PTNAME"), visits.Rows(0)("DOCNAME"), visits.Rows(0)("VSC_BILLSTATUS")})

        ' The reopen time is passed as text, and "09/09/2025 11:30:00 AM" is stored as 9 September
        ' 2025 11:30.
        Assert.True(bll.SaveReopenEntry("D001", "VK1", "09/09/2025 11:30:00 AM", New VisitDto With {.pt_No = "P0001", .mh_Code = "01", .us_Code = "ADMN"}))

        ' Bill status goes back to 'N', the reopened flag is set to 'Y', the machine name is
        ' cleared and the reopen time is stored.
        Assert.Equal({"N", "Y", DBNull.Value, CObj(New Date(2025, 9, 9, 11, 30, 0))},
                     TestDb.Rows("SELECT vsc_billstatus, vsc_reopened, opc_machine, vsd_reopenededdt FROM visit_doctors WHERE vsc_slnouniq = 'VK1'").Rows(0).ItemArray)
        Assert.Equal("N", TestDb.Rows("SELECT vsd_billgenerated FROM visitkey WHERE vsc_slno = 'VK1'").Rows(0)(0))
        Assert.Equal("R", TestDb.Rows("SELECT vsc_reopenstatus FROM visitdetl WHERE vsc_slno = 'V1'").Rows(0)(0))
        ' The earlier visit VK0 of the same doctor keeps its billed status.
        Assert.Equal("Y", TestDb.Rows("SELECT vsc_billstatus FROM visit_doctors WHERE vsc_slnouniq = 'VK0'").Rows(0)(0))
        ' The log type is matched exactly, including its trailing space.
        Assert.Equal({"Visit Reopen ", "P0001", "ADMN"}, TestDb.Rows("SELECT apc_type, pt_no, us_code FROM applog").Rows(0).ItemArray)
    End Sub

End Class
