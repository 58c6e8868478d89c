Imports System.Collections.Generic
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' NSMedicineAcceptBLL: the ward lists the pharmacy bills of its drug requests not yet accepted
''' (GetMedBillList), accepts them (SaveAcceptance sets PATDRGREQMST.DRC_ACCEPT with the user), after
''' which they are listed for delivery ("MEDDEL") until SaveDelivery marks them issued.
''' </summary>
Public Class NSMedicineAcceptBLLTests

    Private ReadOnly Day As Date = New Date(2024, 7, 1)

    <Fact>
    Public Sub AcceptedBillMovesToDeliveryAndLeavesOnceIssued()
        TestDb.StartPage()
        TestDb.Empty("pbillmast", "patdrgreqmst", "pharmacy", "salutation")
        TestDb.Exec("INSERT INTO pharmacy (ph_code, phc_name) VALUES ('PH1', 'MAIN PHARMACY')")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MR', 'Mr')")
        TestDb.Exec("INSERT INTO pbillmast (bmc_slno, bm_no, bmd_date, pt_no, sa_code, hoc_ptname, bmc_cancel) VALUES " &
                    "('B1', '101', $1, 'P0001', 'MR', 'JOHN MATHEW', 'N'), ('B2', '102', $1, 'P0002', NULL, 'ANU', 'N'), ('B3', '103', $1, 'P0003', NULL, 'CANCELLED', 'Y')", Day.AddHours(9))
        TestDb.Exec("INSERT INTO patdrgreqmst (dr_slno, bmc_slno, ph_code, ou_code, drd_date, drc_accept, drc_issued) VALUES " &
                    "('R1', 'B1', 'PH1', 'NS1', $1, 'N', 'N'), ('R2', 'B2', 'PH1', 'NS2', $1, 'N', 'N'), ('R3', 'B3', 'PH1', 'NS1', $1, 'N', 'N')", Day)
        Dim bll As New NSMedicineAcceptBLL()

        Dim pending As DataTable = bll.GetMedBillList("NS1", Day, Day)
        Assert.Equal({"R1"}, pending.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("DR_SLNO"))).ToArray())
        Assert.Equal("Mr.John Mathew", pending.Rows(0)("HOC_PTNAME"))
        Assert.Equal("MAIN PHARMACY", pending.Rows(0)("PHC_NAME"))

        Assert.True(bll.SaveAcceptance(New List(Of String) From {"R1"}))
        Assert.Equal(0, bll.GetMedBillList("NS1", Day, Day).Rows.Count)
        Assert.Equal({"B1"}, bll.GetMedBillList("NS1", Day, Day, "MEDDEL").Rows.Cast(Of DataRow).Select(Function(r) CStr(r("BMC_SLNO"))).ToArray())
        Dim accepted = TestDb.Rows("SELECT drc_accuscode, drd_acceptdate IS NOT NULL FROM patdrgreqmst WHERE dr_slno = 'R1'")
        Assert.Equal({"ADMN", CObj(True)}, {accepted.Rows(0)(0), accepted.Rows(0)(1)})

        Assert.True(bll.SaveDelivery(New List(Of String) From {"R1"}))
        Assert.Equal(0, bll.GetMedBillList("NS1", Day, Day, "MEDDEL").Rows.Count)
        Assert.Equal({"Y", "ADMN"}, TestDb.Rows("SELECT drc_issued, drc_issuscode FROM patdrgreqmst WHERE dr_slno = 'R1'").Rows(0).ItemArray)
    End Sub

End Class
