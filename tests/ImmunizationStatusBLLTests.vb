' Checks the two lists the nurse works from. The first test charts three vaccines for a child born
' 35 days ago and asks which fall due in the next 30 days. It then records a call to the family
' with PatientImmunizationInformed and reads the list again for that patient. The second test
' gives two doses through ImmunizationBLL.Save and bills them with BillingBLL.SaveBilling. It then
' reads PendingImmunoRequest and ImmunoIdDetails before and after SaveRemarks; the bill depends on
' the save, because it reuses the request number the save wrote.
Imports System.Collections.Generic
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' ImmunizationStatusBLL: the list of charted vaccines falling due in a period (due date counted
''' from the date of birth, or due window still open at the period's end), for calling the families
''' (GetImmunizationStatus); PatientImmunizationInformed records the call on the chart.
''' Doses given (ImmunizationBLL.Save) and billed wait for the nurse (PendingImmunoRequest,
''' ImmunoIdDetails) until SaveRemarks records them.
''' </summary>
Public Class ImmunizationStatusBLLTests

    <Fact>
    Public Sub VaccinesDueInThePeriodAreListedAndTheCallIsRecorded()
        TestDb.StartPage()
        TestDb.Empty("immunization", "immunization_chart", "prodescription", "patient", "salutation")
        ' Born 35 days ago, the period from today to today plus 30 covers days 35 to 65 of life.
        Dim born = Date.Today.AddDays(-35)
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('BO', 'Baby of')")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname, ptd_dob, sa_code, ptc_mobile) VALUES ('P1', 'MARY', $1, 'BO', '9847000001')", born)
        ' BCG's window ends on day 30, before the period; OPV 1 is due on day 42, inside it; MMR's
        ' window of days 270 to 300 lies beyond it. So only OPV 1 is expected.
        TestDb.Exec("INSERT INTO immunization (imm_slno, vaccination, duration, no_days, end_nodays, sortorder, status, imm_group) VALUES " &
                    "('PD1', 'BCG', 'Days', 0, 30, 1, 'Y', 0), ('PD2', 'OPV 1', 'Weeks', 42, 56, 2, 'Y', 0), ('PD3', 'MMR', 'Months', 270, 300, 3, 'Y', 0)")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc) VALUES ('PD1', 'BCG'), ('PD2', 'OPV'), ('PD3', 'MMR')")
        TestDb.Exec("INSERT INTO immunization_chart (pt_no, imm_slno) VALUES ('P1', 'PD1'), ('P1', 'PD2'), ('P1', 'PD3')")
        Dim status As New ImmunizationStatusBLL

        ' The list is read before the call is recorded, so InformedRemark is still null in this
        ' result.
        Dim due As DataTable = status.GetImmunizationStatus(Date.Today, Date.Today.AddDays(30))
        Assert.True(status.PatientImmunizationInformed(New ImmunizationStatusDto With {.ptNo = "P1", .ImmunSlno = "PD2",
            .InformDate = Date.Today.AddHours(10.5), .InformRemarks = "MOTHER WILL BRING THE CHILD"}))
        ' The third argument narrows the list to patient P1.
        Dim afterCall As DataTable = status.GetImmunizationStatus(Date.Today, Date.Today.AddDays(30), "P1")

        Assert.Equal({"OPV 1"}, due.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("VACCINATION"))).ToArray())
        Assert.Equal(born.AddDays(42), due.Rows(0)("DueDate"))
        ' The name is prefixed with the salutation's alias, giving Baby of MARY.
        Assert.Equal("Baby of MARY", due.Rows(0)("PtcName"))
        Assert.True(IsDBNull(due.Rows(0)("InformedRemark")))
        Assert.Equal("MOTHER WILL BRING THE CHILD", afterCall.Rows(0)("InformedRemark"))
        ' The call time, 10.5 hours after midnight, reads back as 10:30:00 am, with a lowercase
        ' am.
        Assert.Equal(Date.Today.ToString("dd/MM/yyyy") & " 10:30:00 am", afterCall.Rows(0)("InformedDate"))
    End Sub

    <Fact>
    Public Sub DosesGivenAndBilledArePendingUntilTheNurseRecordsThem()
        TestDb.StartPage()
        TestDb.Empty("immunization_chart", "prodescription", "prodescription_multi", "patient", "salutation", "doctor", "userdrlink", "clinicalparam", "patprocdreqmst", "patprocdreqdet",
                     "billmast", "billdetl", "visitkey", "visit_doctors", "billcounter", "opbilladv")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('BO', 'Baby of')")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname, sa_code) VALUES ('P1', 'MARY', 'BO')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'DR ANIL')")
        ' userdrlink ties user ADMN to doctor D001 in hospital 01, the same user and hospital
        ' PendingImmunoRequest is asked with.
        TestDb.Exec("INSERT INTO userdrlink (us_code, do_code, ud_mhcode) VALUES ('ADMN', 'D001', '01')")
        TestDb.Exec("INSERT INTO clinicalparam (mh_code, cpc_oucode) VALUES ('01', 'CL1')")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc) VALUES ('PD1', 'BCG VACCINE'), ('PD2', 'OPV VACCINE')")
        TestDb.Exec("INSERT INTO prodescription_multi (pd_code, mh_code) VALUES ('PD1', '01'), ('PD2', '01')")
        TestDb.Exec("INSERT INTO billcounter (ou_code, bcc_status, blc_billno) VALUES ('OU1', 'Y', 'A')")
        Dim dose = Function(code As String, slno As Integer) New ImmunizationDto With {.PatientNo = "P1", .DoCode = "D001", .VisitDate = Date.Today, .ImmnSlno = code,
            .GivenDate = Date.Today, .UserCode = "ADMN", .MultiHospitalCode = "01",
            .Vaccines = New InvestigationDto With {.ProcedureCode = code, .OutletCode = "LB1", .Quantity = 1, .ItemSlno = slno, .MultiHospitalCode = "01"}}
        ' Both doses are saved in one call, and the test reads a single request number and uses it
        ' for both bill lines.
        Call New ImmunizationBLL().Save(New List(Of ImmunizationDto) From {dose("PD1", 1), dose("PD2", 2)})
        Dim request As String = TestDb.Rows("SELECT pr_slno FROM patprocdreqmst").Rows(0)(0)
        ' The bill of 300 covers the two doses at 100 and 200, and each line points back to the
        ' request through promastslNo.
        Call New BillingBLL().SaveBilling(New BillingDto With {.OuCode = "OU1", .billType = "C", .billMode = "O", .PatientNo = "P1", .PatientName = "MARY",
            .DoctorCode = "D001", .Do_Code = "D001", .MH_Code = "01", .UserCode = "ADMN", .BillDate = Date.Now, .GrossAmount = 300, .NetAmount = 300, .PatientPayable = 300, .bmc_cash = 300},
            New List(Of BillingDto) From {
                New BillingDto With {.procedureCode = "PD1", .LabCode = "LB1", .actualRate = 100, .quantity = 1, .NetAmount = 100, .promastslNo = request},
                New BillingDto With {.procedureCode = "PD2", .LabCode = "LB1", .actualRate = 200, .quantity = 1, .NetAmount = 200, .promastslNo = request}},
            New List(Of BillingDto))
        Dim status As New ImmunizationStatusBLL

        ' Both lists are read before SaveRemarks, while the doses are still waiting.
        Dim pending As DataTable = status.PendingImmunoRequest("01", "ADMN")
        Dim doses As DataTable = status.ImmunoIdDetails("P1", "D001", "01")
        ' VB's And evaluates both sides, so both doses are recorded even if the first call returns
        ' False.
        Assert.True(status.SaveRemarks("P1", "PD1", "NO REACTION", "B12") And status.SaveRemarks("P1", "PD2", "NO REACTION", "B13"))

        ' Two doses of one patient give a single pending row for P1.
        Assert.Equal({"P1"}, pending.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("PT_NO"))).ToArray())
        Assert.Equal({"PD1", "PD2"}, doses.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("IMM_SLNO"))).OrderBy(Function(c) c).ToArray())
        ' Once both doses are recorded, neither list has anything left for the patient.
        Assert.Equal(0, status.PendingImmunoRequest("01", "ADMN").Rows.Count)
        Assert.Equal(0, status.ImmunoIdDetails("P1", "D001", "01").Rows.Count)
    End Sub

End Class
