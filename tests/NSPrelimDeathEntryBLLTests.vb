' Tests for the preliminary death record and the death-care request, against a test database. One
' test runs the whole path. SavePrelimDeath creates the record, GetPrelimDeathDetails reads it
' back with the doctor's name, GetPendingDeathRequisitionDetails lists the care request, and
' SaveDeathRequsitionStaus marks it viewed and closed. The later calls find the record by the
' number the save assigned.
Imports System.Collections.Generic
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' NSPrelimDeathEntryBLL: the ward records a patient's preliminary death (SavePrelimDeath "N" into
''' PRELIMINARYDEATH, numbered after the last) and reads it back (GetPrelimDeathDetails); one asking
''' for death care is listed to the hospital's mortuary (GetPendingDeathRequisitionDetails), which
''' marks it viewed and closed (SaveDeathRequsitionStaus).
''' </summary>
Public Class NSPrelimDeathEntryBLLTests

    Private ReadOnly DiedAt As Date = New Date(2024, 10, 5, 3, 40, 0)

    <Fact>
    Public Sub DeathIsRecordedReadBackAndItsCareRequestHandled()
        TestDb.StartPage()
        TestDb.Empty("preliminarydeath", "doctor", "ipadmiss", "nurstation", "users", "roomtype", "bed")
        ' An existing record numbered 6 for another patient sets the last number, so the new
        ' record is expected to be 7.
        TestDb.Exec("INSERT INTO preliminarydeath (pdn_slno, pt_no, ip_no, pdc_mhcode) VALUES (6, 'P0099', 'IP0099', '01')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR')")
        TestDb.Exec("INSERT INTO users (us_code, usc_name) VALUES ('NRS1', 'ANU')")
        TestDb.Exec("INSERT INTO ipadmiss (ip_no, pt_no, bd_code, ptc_ptname, ipd_date) VALUES ('IP1', 'P0001', 'B1', 'JOHN MATHEW', $1)", DiedAt.AddDays(-4))
        TestDb.Exec("INSERT INTO bed (bd_code, bdc_no, ns_code, rt_code) VALUES ('B1', '101', 'NS1', 'GW')")
        TestDb.Exec("INSERT INTO nurstation (ns_code, nsc_desc) VALUES ('NS1', 'WARD 1')")
        TestDb.Exec("INSERT INTO roomtype (rt_code, rtc_desc) VALUES ('GW', 'GENERAL WARD')")
        ' Death care is requested ('Y') 30 minutes after the death by user NRS1, and the pending
        ' list later shows that user's name.
        Dim death As New NSPrelimDeathEntryDto With {
            .PT_NO = "P0001", .IP_NO = "IP1", .US_CODE = "ADMN", .OU_CODE = "NS1", .DEATHDATE = DiedAt, .DECLAREDDOCODE = "D001",
            .MultiHospitalCode = "01", .PDC_DEATHCARE = "Y", .PDC_DEATHCAREDATE = DiedAt.AddMinutes(30), .PDC_DEATHCAREUSCODE = "NRS1"}
        Dim bll As New NSPrelimDeathEntryBLL()

        Assert.True(bll.SavePrelimDeath(death, "N"))

        Dim found As DataTable = bll.GetPrelimDeathDetails("P0001", "IP1")
        Assert.Equal(1, found.Rows.Count)
        ' 6 + 1 = 7, read back as a Decimal.
        Assert.Equal(7D, found.Rows(0)("PDN_SLNO"))
        Assert.Equal(DiedAt, found.Rows(0)("PDD_DEATHDATE"))
        Assert.Equal("ANIL KUMAR", found.Rows(0)("DOCNAME"))
        Assert.Equal(DiedAt.AddMinutes(30), found.Rows(0)("PDD_DEATHCAREDATE"))

        ' The second argument is the hospital code "01" the record was saved with.
        Dim pending As DataTable = bll.GetPendingDeathRequisitionDetails("", "01")
        Assert.Equal({"IP1"}, pending.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("IP_NO"))).ToArray())
        ' The requester's name comes from the death-care user (NRS1 → ANU), and the bed number
        ' comes through the admission's bed. The closed flag starts as "N".
        Assert.Equal({"JOHN MATHEW", "ANU", "101", "N"}, {pending.Rows(0)("PTC_PTNAME"), pending.Rows(0)("USC_NAME"), pending.Rows(0)("BDC_NO"), pending.Rows(0)("PDC_DEATHCARECLOSED")})
        ' The care date is returned as formatted text: 03:40 plus 30 minutes gives "05/10/2024
        ' 04:10:00 AM" in dd/MM/yyyy hh:mm:ss tt.
        Assert.Equal("05/10/2024 04:10:00 AM", pending.Rows(0)("PDD_DEATHCAREDATE"))

        ' Each status update finds its record by PDN_SLNO alone.
        Assert.True(bll.SaveDeathRequsitionStaus(New List(Of NSPrelimDeathEntryDto) From {
            New NSPrelimDeathEntryDto With {.PDN_SLNO = 7, .Viewed = "Y", .Closed = "Y", .Remarks = "BODY RELEASED"}}))
        Assert.Equal({"Y", "Y", "BODY RELEASED"}, TestDb.Rows("SELECT pdc_deathcareviewed, pdc_deathcareclosed, pdc_deathcareviewrem FROM preliminarydeath WHERE pdn_slno = 7").Rows(0).ItemArray)
    End Sub

End Class
