' Tests for the ward's acceptance of medicine requests against a test database. The first test
' checks GetResults: newest requests first, and narrowing by patient name. The second follows one
' request's bill through the pending list, acceptance, the "MEDDEL" delivery list and issue, and
' checks the flags and user codes written to PATDRGREQMST after each step.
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

    ''' <summary>
    ''' The same day is used as the bill and request date and as both ends of the range. Bills
    ''' stamped 09:00 on that day are still found, so a from-to range of one day covers the whole
    ''' day.
    ''' </summary>
    Private ReadOnly Day As Date = New Date(2024, 7, 1)

    <Fact>
    Public Sub RequestSearchFiltersByNameAndListsNewestFirst()
        TestDb.StartPage()
        TestDb.Empty("patdrgreqmst", "patdrgreqdet", "patdrgbilldet", "pbilldetl", "nurstation", "meddesc", "ipadmiss", "bed", "users")
        Try
            ' The salutation table is not in this test's Empty list. Deleting the MR row before
            ' inserting it, and again in Finally, keeps the insert from clashing with a leftover
            ' row and leaves nothing behind if an assertion fails.
            TestDb.Exec("DELETE FROM salutation WHERE sa_code = 'MR'")
            TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MR', 'Mr')")
            TestDb.Exec("INSERT INTO nurstation (ns_code, ou_code) VALUES ('NS1', 'OU1')")
            TestDb.Exec("INSERT INTO bed (bd_code, ns_code) VALUES ('B1', 'NS1'), ('B2', 'NS1')")
            TestDb.Exec("INSERT INTO users (us_code, usc_name) VALUES ('NRS1', 'ANU NURSE')")
            TestDb.Exec("INSERT INTO meddesc (it_code, itc_desc) VALUES ('IT1', 'PARACETAMOL 500')")
            TestDb.Exec("INSERT INTO ipadmiss (pt_no, ip_no, sa_code, bd_code, ptc_ptname) VALUES ('P0001', 'IP1', 'MR', 'B1', 'JOHN MATHEW'), ('P0002', 'IP2', 'MR', 'B2', 'ANU')")
            ' The requests are inserted out of date order: R1 is 2023-12-05, R2 is 2024-07-01 and
            ' R3 is 2024-02-03. Newest first therefore gives R2, R3, R1, not the insertion order.
            TestDb.Exec("INSERT INTO patdrgreqmst (dr_slno, drd_date, drc_mhcode, pt_no, ip_no, us_code) VALUES " &
                        "('R1', $1, '01', 'P0001', 'IP1', 'NRS1'), ('R2', $2, '01', 'P0002', 'IP2', 'NRS1'), ('R3', $3, '01', 'P0001', 'IP1', 'NRS1')",
                        New DateTime(2023, 12, 5, 9, 0, 0), New DateTime(2024, 7, 1, 9, 0, 0), New DateTime(2024, 2, 3, 9, 0, 0))
            TestDb.Exec("INSERT INTO patdrgreqdet (dr_slno, it_code, drn_qty, drn_loose) VALUES ('R1', 'IT1', 2, 0), ('R2', 'IT1', 2, 0), ('R3', 'IT1', 2, 0)")
            Dim bll As New NSMedicineAcceptBLL()

            Assert.Equal({"R2", "R3", "R1"}, bll.GetResults().Rows.Cast(Of DataRow).Select(Function(r) CStr(r("DR_SLNO"))).ToArray())
            ' The lowercase "anu" finds R2, whose patient is ANU. Every request's user is 'ANU
            ' NURSE', yet R1 and R3 are not returned, so the filter looks only at the patient's
            ' name.
            Assert.Equal({"R2"}, bll.GetResults(PatientName:="anu").Rows.Cast(Of DataRow).Select(Function(r) CStr(r("DR_SLNO"))).ToArray())
        Finally
            TestDb.Exec("DELETE FROM salutation WHERE sa_code = 'MR'")
        End Try
    End Sub

    <Fact>
    Public Sub AcceptedBillMovesToDeliveryAndLeavesOnceIssued()
        TestDb.StartPage()
        TestDb.Empty("pbillmast", "patdrgreqmst", "pharmacy", "salutation")
        TestDb.Exec("INSERT INTO pharmacy (ph_code, phc_name) VALUES ('PH1', 'MAIN PHARMACY')")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MR', 'Mr')")
        ' B3 is cancelled and R2 belongs to outpost NS2, so of the three requests only R1
        ' qualifies for NS1.
        TestDb.Exec("INSERT INTO pbillmast (bmc_slno, bm_no, bmd_date, pt_no, sa_code, hoc_ptname, bmc_cancel) VALUES " &
                    "('B1', '101', $1, 'P0001', 'MR', 'JOHN MATHEW', 'N'), ('B2', '102', $1, 'P0002', NULL, 'ANU', 'N'), ('B3', '103', $1, 'P0003', NULL, 'CANCELLED', 'Y')", Day.AddHours(9))
        TestDb.Exec("INSERT INTO patdrgreqmst (dr_slno, bmc_slno, ph_code, ou_code, drd_date, drc_accept, drc_issued) VALUES " &
                    "('R1', 'B1', 'PH1', 'NS1', $1, 'N', 'N'), ('R2', 'B2', 'PH1', 'NS2', $1, 'N', 'N'), ('R3', 'B3', 'PH1', 'NS1', $1, 'N', 'N')", Day)
        Dim bll As New NSMedicineAcceptBLL()

        Dim pending As DataTable = bll.GetMedBillList("NS1", Day, Day)
        Assert.Equal({"R1"}, pending.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("DR_SLNO"))).ToArray())
        ' The patient name is title-cased and prefixed with the salutation alias and a dot: 'Mr'
        ' and 'JOHN MATHEW' become "Mr.John Mathew".
        Assert.Equal("Mr.John Mathew", pending.Rows(0)("HOC_PTNAME"))
        Assert.Equal("MAIN PHARMACY", pending.Rows(0)("PHC_NAME"))

        Assert.True(bll.SaveAcceptance(New List(Of String) From {"R1"}))
        ' After acceptance R1 leaves the default list, so that list shows only requests not yet
        ' accepted.
        Assert.Equal(0, bll.GetMedBillList("NS1", Day, Day).Rows.Count)
        ' The "MEDDEL" list returns the accepted bill, and here it is read by bill number (B1),
        ' not by request number.
        Assert.Equal({"B1"}, bll.GetMedBillList("NS1", Day, Day, "MEDDEL").Rows.Cast(Of DataRow).Select(Function(r) CStr(r("BMC_SLNO"))).ToArray())
        Dim accepted = TestDb.Rows("SELECT drc_accuscode, drd_acceptdate IS NOT NULL FROM patdrgreqmst WHERE dr_slno = 'R1'")
        ' SaveAcceptance gets no user, yet ADMN is stored, so the user comes from state set up
        ' outside the call's arguments. The accept date must be filled in as well.
        Assert.Equal({"ADMN", CObj(True)}, {accepted.Rows(0)(0), accepted.Rows(0)(1)})

        Assert.True(bll.SaveDelivery(New List(Of String) From {"R1"}))
        Assert.Equal(0, bll.GetMedBillList("NS1", Day, Day, "MEDDEL").Rows.Count)
        ' Delivery sets the issued flag to Y and records the same page user as the issuer. The
        ' request then drops off the delivery list.
        Assert.Equal({"Y", "ADMN"}, TestDb.Rows("SELECT drc_issued, drc_issuscode FROM patdrgreqmst WHERE dr_slno = 'R1'").Rows(0).ItemArray)
    End Sub

End Class
