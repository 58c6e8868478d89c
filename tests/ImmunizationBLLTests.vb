' Checks the immunization chart of a child born ten days ago. PutSchedule seeds a two-step
' schedule, BCG from day 0 and OPV 1 from day 42, together with the vaccine products, the patient
' and the clinic's outlet. One test saves a BCG dose given today and reads both the chart and the
' lab request the save created. Another test asks Validate about each vaccine. The last test adds
' more vaccines and searches them by name.
Imports System.Collections.Generic
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' ImmunizationBLL: a vaccine given today is saved on the child's immunization chart
''' (IMMUNIZATION_CHART) with a lab request for it (PATPROCDREQMST/DET); LoadImmunization shows the
''' schedule with the given dates and, for the rest, the due dates counted from the date of birth.
''' Validate refuses a vaccine while an earlier one of the schedule is still not given.
''' GetImmunization lists the vaccines found once each, the best match first.
''' </summary>
Public Class ImmunizationBLLTests

    ''' <summary>
    ''' Ten days old puts today inside BCG's window of day 0 to 30 and before OPV 1 starts at day
    ''' 42.
    ''' </summary>
    Private ReadOnly Born As Date = Date.Today.AddDays(-10)

    Private Sub PutSchedule()
        TestDb.StartPage()
        TestDb.Empty("immunization", "immunization_chart", "prodescription", "prodescription_multi", "patient", "users", "clinicalparam", "outlet", "patprocdreqmst", "patprocdreqdet", "immunization_medicinereq")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname, ptd_dob) VALUES ('P1', 'BABY OF MARY', $1)", Born)
        TestDb.Exec("INSERT INTO users (us_code, usc_name) VALUES ('ADMN', 'ADMIN')")
        ' The clinic outlet CL1 set here is what the saved request is expected to carry, not the
        ' vaccine's outlet LB1.
        TestDb.Exec("INSERT INTO clinicalparam (mh_code, cpc_oucode) VALUES ('01', 'CL1')")
        TestDb.Exec("INSERT INTO immunization (imm_slno, vaccination, disease, age, duration, no_days, end_nodays, sortorder, status, vacc_type, imm_group) VALUES " &
                    "('PD1', 'BCG', 'TUBERCULOSIS', '0', 'Days', 0, 30, 1, 'Y', 'M', 0), ('PD2', 'OPV 1', 'POLIO', '6', 'Weeks', 42, 56, 2, 'Y', 'M', 0)")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc, ou_code) VALUES ('PD1', 'BCG VACCINE', 'LB1'), ('PD2', 'OPV VACCINE', 'LB1')")
        TestDb.Exec("INSERT INTO prodescription_multi (pd_code, mh_code) VALUES ('PD1', '01'), ('PD2', '01')")
    End Sub

    <Fact>
    Public Sub VaccineGivenTodayIsChartedRequestedAndShownWithTheNextDue()
        PutSchedule()
        Dim bcg As New ImmunizationDto With {.PatientNo = "P1", .DoCode = "D001", .VisitDate = Date.Today, .ImmnSlno = "PD1", .GivenDate = Date.Today,
            .GivenRemarks = "LEFT ARM", .UserCode = "ADMN", .MultiHospitalCode = "01",
            .Vaccines = New InvestigationDto With {.ProcedureCode = "PD1", .OutletCode = "LB1", .Quantity = 1, .ItemSlno = 1, .Remarks = "BCG", .MultiHospitalCode = "01"}}

        Call New ImmunizationBLL().Save(New List(Of ImmunizationDto) From {bcg})
        Dim chart As DataTable = New ImmunizationBLL().LoadImmunization("P1")

        ' Rows are sorted by SORTORDER here, so BCG comes first and OPV 1 second whatever order
        ' the chart returns.
        Dim rows = chart.Rows.Cast(Of DataRow).OrderBy(Function(r) CDec(r("SORTORDER"))).ToList()
        Assert.Equal(2, rows.Count)
        Assert.Equal(Date.Today.ToString("dd/MM/yyyy"), rows(0)("given_date"))
        Assert.Equal("LEFT ARM", rows(0)("given_remarks"))
        Assert.Equal(Date.Today.Year & "000001", rows(0)("PR_SLNO"))
        Assert.True(IsDBNull(rows(1)("given_date")))
        ' OPV 1 is not given, so its due date is the birth date plus no_days 42, and its age reads
        ' as the age and duration joined: 6 Weeks.
        Assert.Equal(Born.AddDays(42).ToString("dd/MM/yyyy"), rows(1)("Due_DATE"))
        Assert.Equal("6 Weeks", rows(1)("AGE"))
        Dim request = TestDb.Rows("SELECT m.ou_code, m.lb_code, d.pd_code FROM patprocdreqmst m JOIN patprocdreqdet d ON d.pr_slno = m.pr_slno")
        Assert.Equal(1, request.Rows.Count)
        Assert.Equal("CL1", request.Rows(0)("ou_code"))
        Assert.Equal("PD1", request.Rows(0)("pd_code"))
    End Sub

    <Fact>
    Public Sub VaccineBeforeAnEarlierOneNotGivenIsRefused()
        PutSchedule()

        ' OPV 1 is refused while BCG, earlier in sortorder, has no given date; BCG has nothing
        ' before it, so it gets an empty answer.
        Assert.Equal("Give BCG Vaccine", New ImmunizationBLL().Validate("PD2", "P1", Date.Today))
        Assert.Equal("", New ImmunizationBLL().Validate("PD1", "P1", Date.Today))
    End Sub

    <Fact>
    Public Sub VaccinesFoundAreListedOnceBestMatchFirst()
        PutSchedule()
        ' PD5 has status N, PD2 gains a second hospital row, and BOPV only contains the searched
        ' text rather than starting with it.
        TestDb.Exec("INSERT INTO immunization (imm_slno, vaccination, status) VALUES ('PD3', 'BOPV', 'Y'), ('PD4', 'OPV 0', 'Y'), ('PD5', 'OPV 2', 'N')")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc) VALUES ('PD3', 'BOPV'), ('PD4', 'OPV 0'), ('PD5', 'OPV 2')")
        TestDb.Exec("INSERT INTO prodescription_multi (pd_code, mh_code) VALUES ('PD2', '02'), ('PD3', '01'), ('PD4', '01'), ('PD5', '01')")

        Dim found As DataTable = New ImmunizationBLL().GetImmunization("opv")

        ' The lowercase search still matches. OPV 2 is left out by its status, OPV 1 appears once
        ' despite its two hospital rows, and names starting with OPV come before BOPV.
        Assert.Equal({"OPV 0", "OPV 1", "BOPV"}, found.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("VACCINATION"))).ToArray())
    End Sub

End Class
