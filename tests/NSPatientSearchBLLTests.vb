' Tests for the nurse station's patient search and for the patient discount balance, against a
' test database. The first test seeds three admissions so that exactly one passes the station
' criterion. It then checks how each output column is formatted, and searches again by first name
' with no station. The second test checks GetAvailableDIscountBalance, then PatientWiseDiscCheck
' and its negative codes, then UpdateDiscount writing the new balance.
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' NSPatientSearchBLL.GetPatientListasdt: the nurse station's search of the patients now admitted
''' (IPADMISS not discharged, in a bed of RMALL not released) by the page's criteria (station, first
''' name, ...), with bed, doctor, address and age.
''' </summary>
Public Class NSPatientSearchBLLTests

    <Fact>
    Public Sub StationListsItsAdmittedPatientsOnly()
        TestDb.StartPage()
        TestDb.Empty("ipadmiss", "admnreason", "patient", "salutation", "bed", "nurstation", "doctor", "rmall")
        TestDb.Exec("INSERT INTO admnreason (rs_code, rsc_desc) VALUES ('R1', 'FEVER')")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MR', 'MR.')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR')")
        TestDb.Exec("INSERT INTO nurstation (ns_code, nsc_alias) VALUES ('NS1', 'WARD 1'), ('NS2', 'WARD 2')")
        TestDb.Exec("INSERT INTO bed (bd_code, bdc_no, ns_code) VALUES ('B1', '101', 'NS1'), ('B2', '201', 'NS2'), ('B3', '102', 'NS1')")
        ' P0001 is the expected match. P0002 lies in a bed of NS2, and P0003 lies in an NS1 bed
        ' but its admission has a discharge number (dmc_slno).
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname, firstname, sa_code, ptc_loadd1, ptc_loadd2, ptn_yearage, ptn_dayage) VALUES " &
                    "('P0001', 'JOHN MATHEW', 'JOHN', 'MR', 'ROSE VILLA', 'KOCHI', 34, 5), ('P0002', 'ANU', 'ANU', NULL, NULL, NULL, 20, 0), ('P0003', 'BINU', 'BINU', NULL, NULL, NULL, 40, 0)")
        TestDb.Exec("INSERT INTO ipadmiss (ip_no, pt_no, rs_code, bd_code, do_code, ptc_sex, ipd_date, dmc_slno) VALUES " &
                    "('IP1', 'P0001', 'R1', 'B1', 'D001', 'M', $1, NULL), ('IP2', 'P0002', 'R1', 'B2', 'D001', 'F', $1, NULL), ('IP3', 'P0003', 'R1', 'B3', 'D001', 'M', $1, 'DS1')", New Date(2024, 8, 1))
        ' All three beds have an occupancy row marked 'P', so the exclusions come from ward and
        ' discharge, not from RMALL.
        TestDb.Exec("INSERT INTO rmall (ip_no, bd_code, rmc_occupby) VALUES ('IP1', 'B1', 'P'), ('IP2', 'B2', 'P'), ('IP3', 'B3', 'P')")
        Dim criteria As New Criteria()
        criteria.Add("NsCode", "=", "NS1", "AND")

        Dim found As DataTable = New NSPatientSearchBLL().GetPatientListasdt(criteria, "ADMN", "", "IP")

        Assert.Equal({"P0001"}, found.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("PatientNo"))).ToArray())
        Assert.Equal("IP1", found.Rows(0)("IP_NO"))
        ' Names come back title-cased, and the sex code 'M' is returned as "Male".
        Assert.Equal("John Mathew", found.Rows(0)("PTC_PTNAME"))
        Assert.Equal("Male", found.Rows(0)("PTC_SEX"))
        ' The two address lines are title-cased and joined with spaces. The two trailing spaces
        ' are part of the expected value, so changing how the address parts are joined breaks this
        ' check.
        Assert.Equal("Rose Villa Kochi  ", found.Rows(0)("ADDRESS"))
        ' An age of 34 years and 5 days is shown as "34Y 5D ", with a trailing space.
        Assert.Equal("34Y 5D ", found.Rows(0)("AGE"))
        Assert.Equal("Anil Kumar", found.Rows(0)("ADMITDOCTORNAME"))
        Assert.Equal("101", found.Rows(0)("BDC_NO"))
        ' The admission date is returned as a dd/MM/yyyy string, so 1 August 2024 becomes
        ' "01/08/2024".
        Assert.Equal("01/08/2024", found.Rows(0)("ADMITDATE"))
        ' The occupant code 'P' is returned as the word "Patient".
        Assert.Equal("Patient", found.Rows(0)("RMC_OCCUPBY"))
        Dim byFirstName As New Criteria()
        ' With no station criterion, patients in other wards are searched too. The lowercase "an"
        ' matches the first name ANU (P0002, ward NS2), but not JOHN or the discharged BINU.
        byFirstName.Add("PtFirstName", "LIKE", "an", "")
        Dim named As DataTable = New NSPatientSearchBLL().GetPatientListasdt(byFirstName, "ADMN", "", "IP")
        Assert.Equal({"P0002"}, named.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("PatientNo"))).ToArray())
    End Sub

    <Fact>
    Public Sub DiscountIsCheckedAgainstThePatientsBalanceAndBooked()
        TestDb.StartPage()
        TestDb.Empty("patient", "patient_paymenttype")
        TestDb.Exec("INSERT INTO patient (pt_no, disc_bal) VALUES ('P0001', 100), ('P0002', 0), ('P0003', 50)")
        ' P0003's payment-type row is active ('Y') but its valid-to date is yesterday, so it has
        ' expired.
        TestDb.Exec("INSERT INTO patient_paymenttype (pt_no, ptc_status, ptd_validto) VALUES ('P0003', 'Y', $1)", Date.Today.AddDays(-1))
        Dim bll As New NSPatientSearchBLL()

        Assert.Equal("100", bll.GetAvailableDIscountBalance("P0001"))
        ' Both results fit the smaller of (balance plus the second argument) and the third
        ' argument: min(100+0, 60) = 60 and min(100+10, 150) = 110.
        Assert.Equal("60", bll.PatientWiseDiscCheck("P0001", 0, 60))
        Assert.Equal("110", bll.PatientWiseDiscCheck("P0001", 10, 150))
        ' A zero balance gives "-1". P0003 has a balance of 50 but an expired payment type, which
        ' gives "-2", so that check comes first.
        Assert.Equal("-1", bll.PatientWiseDiscCheck("P0002", 0, 10))
        Assert.Equal("-2", bll.PatientWiseDiscCheck("P0003", 0, 10))
        ' The new balance is the balance plus the second argument minus the third: 100 + 10 − 60 =
        ' 50. It is both returned and stored in disc_bal.
        Assert.Equal("50", bll.UpdateDiscount("P0001", 10, 60))
        Assert.Equal(50D, TestDb.Rows("SELECT disc_bal FROM patient WHERE pt_no = 'P0001'").Rows(0)(0))
    End Sub

End Class
