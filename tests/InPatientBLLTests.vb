Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' InPatientBLL: the ward requests a patient's discharge (DISREQUESTDETL with the planned date,
''' approving doctor and reason; IPADMISS flagged), which GetDischargeRequestDetails shows; a second
''' request while one is open is refused, and a cancelled request is no longer shown.
''' SaveQuickResult bills and enters a bedside result, which LoadQuickProcedureList lists.
''' </summary>
Public Class InPatientBLLTests

    <Fact>
    Public Sub DischargeRequestIsRecordedRefusedTwiceAndCancelled()
        TestDb.StartPage()
        TestDb.Empty("disrequestdetl", "ipadmiss")
        TestDb.Exec("INSERT INTO ipadmiss (ip_no, pt_no) VALUES ('IP1', 'P1')")
        Dim planned = Date.Today.AddDays(1)
        Dim inPatients As New InPatientBLL

        Assert.True(inPatients.RequestDischarge("IP1", "N01", planned.ToString("dd/MM/yyyy"), "D001", "R"))
        Dim open As DataTable = inPatients.GetDischargeRequestDetails("IP1")
        Assert.False(inPatients.RequestDischarge("IP1", "N01", planned.ToString("dd/MM/yyyy"), "D001", "R"))
        Assert.True(inPatients.CancelDischargeRequset("IP1", "N02"))

        Assert.Equal(1, open.Rows.Count)
        Assert.Equal(planned, open.Rows(0)("DISCHARGE_DATE"))
        Assert.Equal("D001", open.Rows(0)("DRC_APPRDOCODE"))
        Assert.Equal("R", open.Rows(0)("DISCH_REASON"))
        Assert.Equal("N01", open.Rows(0)("REQ_USER"))
        Assert.Equal(0, inPatients.GetDischargeRequestDetails("IP1").Rows.Count)
        Dim cancelled = TestDb.Rows("SELECT cancel_user, cancel_date FROM disrequestdetl")
        Assert.Equal(1, cancelled.Rows.Count)
        Assert.Equal("N02", cancelled.Rows(0)("cancel_user"))
        Assert.True(IsDBNull(TestDb.Rows("SELECT ipc_dicreqstatus FROM ipadmiss").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub QuickResultIsBilledEnteredAndListed()
        TestDb.StartPage()
        TestDb.Empty("nurseparam", "prodescription", "patient", "billmast", "billdetl", "testresult", "quickresults", "normvalue")
        TestDb.Exec("INSERT INTO nurseparam (ns_key, ou_code, npc_quckrsltautoverification) VALUES ('1', '01', 'Y')")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc, pdn_rate, pdc_status, pdc_group, pdc_quickresult, pdc_normtype) VALUES ('GRBS', 'RANDOM BLOOD SUGAR', 60, 'Y', 'N', 'Y', 'N')")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname, ptc_sex, ptn_yearage) VALUES ('P1', 'JOHN MATHEW', 'M', 45)")
        TestDb.Exec("INSERT INTO normvalue (pd_code, agc_agetype, agc_limit, nrn_male_from, nrn_male_to) VALUES ('GRBS', 'Y', '150', 70, 140)")
        Dim yy = Date.Now.ToString("yy")

        Assert.True(New InPatientBLL().SaveQuickResult("P1", "GRBS", "182", "ADMN", "OU1", "CN1", "AFTER FOOD", "01", "mg/dl", "IP1"))

        Dim listed = New InPatientBLL().LoadQuickProcedureList("01", "P1", "IP1").Rows
        Assert.Equal(1, listed.Count)
        Assert.Equal({"01" & yy & "000001", "Random Blood Sugar", "182 Mg/Dl", "AFTER FOOD", "Y", "Y", "N"},
                     {"QRC_SLNO", "PDC_DESC", "QUC_RESULT", "QRC_REMARK", "CHECKED", "ENTERED", "CANCELLED"}.Select(Function(c) CStr(listed(0)(c))).ToArray())
        Assert.Equal({"R", "I", "60"}, TestDb.Rows("SELECT bmc_cacr, bmc_ipop, bmn_netamt::float8::text FROM billmast").Rows(0).ItemArray.Select(Function(v) CStr(v)).ToArray())
        Assert.Equal({"182", "70", "140"}, TestDb.Rows("SELECT tsn_result::text, tsn_from_norm::text, tsn_to_norm::text FROM testresult").Rows(0).ItemArray.Select(Function(v) CStr(v)).ToArray())
    End Sub

End Class
