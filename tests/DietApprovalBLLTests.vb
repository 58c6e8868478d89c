' Tests DietApprovalBLL on two pending bookings set up by PutBookings: DB1 with a coded food item,
' and DB2, whose only item has no cs_code. Each test opens a session and then refills every table
' the pending list draws on. Approval is checked both through the lists and directly through
' dbc_approval.
Imports System.Collections.Generic
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' DietApprovalBLL: the dietitian approves pending diet bookings of patients (DIETBOOKINGMAST);
''' an approved booking leaves the pending list (LoadDietApprovalList) and shows in the approved
''' one ("A"). A booking without any food item is not approved.
''' </summary>
Public Class DietApprovalBLLTests

    Private Sub PutBookings()
        TestDb.Empty("dietbookingmast", "dietbookingdetl", "ipadmiss", "salutation", "bed", "vw_pathtadvance", "patient")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MR', 'Mr.')")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname) VALUES ('P001', 'JOHN MATHEW'), ('P002', 'PAUL VARGHESE')")
        TestDb.Exec("INSERT INTO bed (bd_code, bdc_no, ns_code) VALUES ('B12', '12', 'N1'), ('B14', '14', 'N1')")
        TestDb.Exec("INSERT INTO ipadmiss (ip_no, pt_no, ptc_ptname, sa_code, bd_code) VALUES ('IP001', 'P001', 'JOHN MATHEW', 'MR', 'B12'), ('IP002', 'P002', 'PAUL VARGHESE', 'MR', 'B14')")
        ' Only IP001 has an advance row; DB2 still has to appear in the pending list without one,
        ' and it also has no calorie total.
        TestDb.Exec("INSERT INTO vw_pathtadvance (ip_no, advance, balance) VALUES ('IP001', 5000, 3200)")
        TestDb.Exec("INSERT INTO dietbookingmast (db_slno, pt_no, ip_no, dbd_date, dmc_mhcode, dbn_totalcalory, dbc_remarks) VALUES " &
                    "('DB1', 'P001', 'IP001', $1, '01', 1800, 'LOW SALT'), ('DB2', 'P002', 'IP002', $1, '01', NULL, NULL)", New Date(2024, 3, 5, 8, 0, 0))
        TestDb.Exec("INSERT INTO dietbookingdetl (db_slno, dbc_type, cs_code, dt_code) VALUES ('DB1', 'P', 'BRK', 'D1'), ('DB2', 'P', NULL, 'D1')")
    End Sub

    <Fact>
    Public Sub ApprovedBookingMovesFromThePendingToTheApprovedList()
        TestDb.StartPage()
        PutBookings()
        Dim pending As DataTable = New DietApprovalBLL().LoadDietApprovalList()
        ' The serials are sorted here because the list's own order is not what is being tested.
        Assert.Equal({"DB1", "DB2"}, pending.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("DB_SLNO"))).OrderBy(Function(s) s).ToArray())
        Dim first = pending.Rows.Cast(Of DataRow).Single(Function(r) CStr(r("DB_SLNO")) = "DB1")
        ' The name is built from the salutation alias plus the patient's name in title case.
        Assert.Equal("Mr. John Mathew", first("PTC_PTNAME"))
        Assert.Equal("12", first("BDC_NO"))
        ' BALANCE is the vw_pathtadvance figure for IP001.
        Assert.Equal(3200D, first("BALANCE"))
        Assert.Equal(1800D, first("DBN_TOTALCALORY"))

        ' The list names the bookings to approve, and "Y" is passed with it.
        Assert.True(New DietApprovalBLL().SaveDietApproval(New List(Of String) From {"DB1"}, "Y"))

        Assert.Equal({"DB2"}, New DietApprovalBLL().LoadDietApprovalList().Rows.Cast(Of DataRow).Select(Function(r) CStr(r("DB_SLNO"))).ToArray())
        Dim approved As DataTable = New DietApprovalBLL().LoadDietApprovalList(_DietStatus:="A")
        Assert.Equal(1, approved.Rows.Count)
        Assert.Equal("DB1", approved.Rows(0)("DB_SLNO"))
        ' The approver is recorded as ADMN, the session user that StartPage opened.
        Assert.Equal("ADMN", approved.Rows(0)("USC_APPROVED"))
    End Sub

    <Fact>
    Public Sub BookingWithoutFoodItemsIsNotApproved()
        TestDb.StartPage()
        PutBookings()

        ' The only item of DB2 has a null cs_code, so approval is refused and dbc_approval stays
        ' null.
        Assert.False(New DietApprovalBLL().SaveDietApproval(New List(Of String) From {"DB2"}, "Y"))

        Assert.Equal(DBNull.Value, TestDb.Rows("SELECT dbc_approval FROM dietbookingmast WHERE db_slno = 'DB2'").Rows(0)(0))
    End Sub

End Class
