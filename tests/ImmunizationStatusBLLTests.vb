Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' ImmunizationStatusBLL: the list of charted vaccines falling due in a period (due date counted
''' from the date of birth, or due window still open at the period's end), for calling the families
''' (GetImmunizationStatus); PatientImmunizationInformed records the call on the chart.
''' </summary>
Public Class ImmunizationStatusBLLTests

    <Fact>
    Public Sub VaccinesDueInThePeriodAreListedAndTheCallIsRecorded()
        TestDb.StartPage()
        TestDb.Empty("immunization", "immunization_chart", "prodescription", "patient", "salutation")
        Dim born = Date.Today.AddDays(-35)
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('BO', 'Baby of')")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname, ptd_dob, sa_code, ptc_mobile) VALUES ('P1', 'MARY', $1, 'BO', '9847000001')", born)
        TestDb.Exec("INSERT INTO immunization (imm_slno, vaccination, duration, no_days, end_nodays, sortorder, status, imm_group) VALUES " &
                    "('PD1', 'BCG', 'Days', 0, 30, 1, 'Y', 0), ('PD2', 'OPV 1', 'Weeks', 42, 56, 2, 'Y', 0), ('PD3', 'MMR', 'Months', 270, 300, 3, 'Y', 0)")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc) VALUES ('PD1', 'BCG'), ('PD2', 'OPV'), ('PD3', 'MMR')")
        TestDb.Exec("INSERT INTO immunization_chart (pt_no, imm_slno) VALUES ('P1', 'PD1'), ('P1', 'PD2'), ('P1', 'PD3')")
        Dim status As New ImmunizationStatusBLL

        Dim due As DataTable = status.GetImmunizationStatus(Date.Today, Date.Today.AddDays(30))
        Assert.True(status.PatientImmunizationInformed(New ImmunizationStatusDto With {.ptNo = "P1", .ImmunSlno = "PD2",
            .InformDate = Date.Today.AddHours(10.5), .InformRemarks = "MOTHER WILL BRING THE CHILD"}))
        Dim afterCall As DataTable = status.GetImmunizationStatus(Date.Today, Date.Today.AddDays(30), "P1")

        Assert.Equal({"OPV 1"}, due.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("VACCINATION"))).ToArray())
        Assert.Equal(born.AddDays(42), due.Rows(0)("DueDate"))
        Assert.Equal("Baby of MARY", due.Rows(0)("PtcName"))
        Assert.True(IsDBNull(due.Rows(0)("InformedRemark")))
        Assert.Equal("MOTHER WILL BRING THE CHILD", afterCall.Rows(0)("InformedRemark"))
        Assert.Equal(Date.Today.ToString("dd/MM/yyyy") & " 10:30:00 am", afterCall.Rows(0)("InformedDate"))
    End Sub

End Class
