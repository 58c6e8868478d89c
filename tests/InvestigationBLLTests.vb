Imports System.Collections.Generic
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' InvestigationBLL.Save: the doctor's orders of a consultation are written (OPPATIENTINVGST) and,
''' when sent, raised as a request (PATPROCDREQMST/DET, serial from GEN_PROCD_REQ_SLNO);
''' LoadInvestigations reads the orders back with their request number.
''' </summary>
Public Class InvestigationBLLTests

    <Fact>
    Public Sub SentOrderIsWrittenWithItsRequestAndReadBack()
        TestDb.StartPage()
        TestDb.Empty("visitmast", "visitdetl", "visitreqmast", "oppatientconsult", "doctor", "users", "salutation", "clinicalparam", "outlet",
                     "oppatientinvgst", "futureinvgstreq", "patprocdreqmst", "patprocdreqdet", "insprocreqmst", "insprocreqdetl", "vw_prodescription",
                     "progroup", "procategory", "drprocedure", "tax", "patprocdreqexamdetl", "radiologyinvgstchecklist", "schemeop", "testgroup", "pharmacysettings")
        TestDb.Exec("INSERT INTO visitmast (vs_no, vsc_slno, pt_no, vsd_date, vsc_slnouniq) VALUES ('1', 'V1', 'P1', $1, 'VU1')", Date.Today)
        TestDb.Exec("INSERT INTO visitdetl (vsc_slno, do_code, vsd_date, mh_code) VALUES ('V1', 'DR1', $1, '01')", Date.Today)
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('DR1', 'MEERA NAIR')")
        TestDb.Exec("INSERT INTO users (us_code, usc_name) VALUES ('ADMN', 'ADMIN')")
        TestDb.Exec("INSERT INTO oppatientconsult (opn_key, vsc_slno, do_code, us_code, opc_mhcode) VALUES (77, 'V1', 'DR1', 'ADMN', '01')")
        TestDb.Exec("INSERT INTO clinicalparam (mh_code, cpc_oucode) VALUES ('01', 'CL1')")
        TestDb.Exec("INSERT INTO procategory (pc_code) VALUES ('PC1')")
        TestDb.Exec("INSERT INTO progroup (pg_code, pc_code, pgc_desc) VALUES ('PG1', 'PC1', 'BIOCHEMISTRY')")
        TestDb.Exec("INSERT INTO vw_prodescription (pd_code, pdc_desc, pg_code, mh_code) VALUES ('CBC', 'COMPLETE BLOOD COUNT', 'PG1', '01')")
        Dim order As New InvestigationDto With {.ProcedureCode = "CBC", .ItemSlno = 1, .InvestType = InvestigationDto.InvestigationType.Laboratory,
                                                .Rate = 350, .Quantity = 1, .Remarks = "FASTING", .OutletCode = "LAB1", .ProcdPriority = "H"}
        Dim consult As New OpConsultDto With {.VisitSlNo = "V1", .PatientNo = "P1", .DoctorCode = "DR1", .Priority = "H"}

        Assert.True(New InvestigationBLL().Save(New List(Of InvestigationDto) From {order}, consult, True, ""))

        Dim prSlno = Date.Today.Year & "000001"
        Assert.Equal(prSlno, order.PRSlno)
        Dim found As DataTable = New InvestigationBLL().LoadInvestigations(77)
        Dim row = found.Rows.Cast(Of DataRow).Single()
        Assert.Equal("CBC", row("PdCode"))
        Assert.Equal("COMPLETE BLOOD COUNT", row("Description"))
        Assert.Equal("BIOCHEMISTRY", row("Group"))
        Assert.Equal("1", row("Type"))
        Assert.Equal(350.0, row("Value"))
        Assert.Equal("FASTING", row("Remarks"))
        Assert.Equal("LAB1", row("OutletCode"))
        Assert.Equal(prSlno, row("PRSlno"))
        Assert.Equal("N", row("Billed"))
        Dim request = TestDb.Rows("SELECT m.pt_no, m.visit_slno, m.ou_code, d.pd_code, d.prc_lbcode FROM patprocdreqmst m JOIN patprocdreqdet d ON d.pr_slno = m.pr_slno").Rows.Cast(Of DataRow).Single()
        Assert.Equal({"P1", "V1", "CL1", "CBC", "LAB1"}, request.ItemArray.Select(Function(v) CStr(v)).ToArray())
    End Sub

End Class
