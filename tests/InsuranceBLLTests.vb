Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' InsuranceBLL.AddPolicyToPatients attaches a policy to a patient (PATINSURANCE, serial MAX+1);
''' GetInsurances lists the patient's policies with their insurer, policy, scheme and TPA names,
''' with ValidOnly leaving out the policies that ended before today.
''' </summary>
Public Class InsuranceBLLTests

    <Fact>
    Public Sub AttachedPolicyIsListedAndExpiredOnesLeftOutWhenValidOnly()
        TestDb.StartPage()
        TestDb.Empty("patinsurance", "insurancemaster", "policymaster", "schememast", "tpamaster")
        TestDb.Exec("INSERT INTO insurancemaster (in_code, inc_desc, inc_payerid) VALUES ('IN1', 'STAR HEALTH', 'PAY1')")
        TestDb.Exec("INSERT INTO policymaster (in_code, po_code, poc_name, sc_code) VALUES ('IN1', 'PO1', 'FAMILY FLOATER', 'SC1')")
        TestDb.Exec("INSERT INTO schememast (sc_code, scc_desc) VALUES ('SC1', 'GOLD')")
        TestDb.Exec("INSERT INTO tpamaster (tp_code, tpa_name) VALUES ('TP1', 'MEDI ASSIST')")
        TestDb.Exec("INSERT INTO patinsurance (ins_slno, pt_no, in_code, po_code, tp_code, ins_policyno, ind_pfdate, ind_pto) VALUES " &
                    "('7', 'P1', 'IN1', 'PO1', 'TP1', 'OLD-1', $1, $2)", Date.Today.AddYears(-2), Date.Today.AddDays(-1))
        Dim policy As New InsuranceDto With {
            .PatientNo = "P1", .InsuranceCode = "IN1", .PolicyCode = "PO1", .TPACode = "TP1", .PolicyNumber = "SH-2026-001", .InsuranceMemberID = "M-55",
            .SchemeCode = "SC1", .FromDate = Date.Today.AddMonths(-1), .ToDate = Date.Today, .OPCoPaymentPer = 10, .MaxLimit_OP = 50000}

        Dim slno As String = New InsuranceBLL().AddPolicyToPatients(policy)

        Assert.Equal("8", slno)
        Dim all As DataTable = New InsuranceBLL().GetInsurances("P1", False)
        Assert.Equal({"OLD-1", "SH-2026-001"}, all.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("POLICYNUMBER"))).ToArray())
        Dim valid = New InsuranceBLL().GetInsurances("P1", True).Rows.Cast(Of DataRow).Single()
        Assert.Equal("8", valid("INSURANCESERIALNO"))
        Assert.Equal("STAR HEALTH", valid("INSURANCENAME"))
        Assert.Equal("FAMILY FLOATER", valid("POLICYNAME"))
        Assert.Equal("GOLD", valid("SCHEMEDISCRIPTION"))
        Assert.Equal("MEDI ASSIST", valid("TPANAME"))
        Assert.Equal("M-55", valid("INSURANCEMEMBERID"))
        Assert.Equal(Date.Today, valid("TODATE"))
        Assert.Equal(10D, CDec(valid("OPCOPAYMENTPER")))
        Assert.Equal(50000D, CDec(valid("IND_MAXLIMIT")))
    End Sub

End Class
