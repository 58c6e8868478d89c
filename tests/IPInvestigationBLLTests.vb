' Exercises IPInvestigationBLL against the test database. Each test seeds master rows through
' TestDb (StartPage, then Empty on the tables it touches, then Exec inserts), calls one or more
' BLL methods, and checks either the returned DataTable columns or rows read back with
' TestDb.Rows. The GetItems tests share PutLabProcedures, which builds two active laboratory
' procedures priced for hospital code 01; the scheme tests add schemeip and schemeop rows on top
' of it. The order test reads back by the OpnKey that Save writes into the visit object, so
' LoadInvestigations can only run after Save.
Imports System.Collections.Generic
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' IPInvestigationBLL.Save: a doctor orders investigations for an admitted patient: the visit is
''' saved when new, the orders go to IPPATIENTINVGST and, when sent, to a lab request
''' (PATPROCDREQMST/DET numbered by GEN_PROCD_REQ_SLNO); LoadInvestigations reads the orders back
''' with the request they went out on.
''' </summary>
Public Class IPInvestigationBLLTests

    ''' <summary>
    ''' Builds the chain the item tests rely on: category PC1, then group PG1, then two procedures
    ''' in outlet LAB. Both are active and marked for the billing screen, and each has a base rate
    ''' for hospital 01 (L01 400, L02 600). Tests add scheme, doctor or ICD rows after calling it,
    ''' so it must run first.
    ''' </summary>
    Private Sub PutLabProcedures()
        TestDb.StartPage()
        TestDb.Empty("prodescription", "prodescription_multi", "progroup", "procategory", "billcounter", "drprocedure", "deptprocedure", "pharmacysettings", "testgroup",
                     "schemeip", "schemeop", "prdescdetl", "commonproceduremast", "commonproceduredetl", "procdtemplatedocwise")
        TestDb.Exec("INSERT INTO procategory (pc_code, pcc_desc) VALUES ('PC1', 'LABORATORY')")
        TestDb.Exec("INSERT INTO progroup (pg_code, pgc_desc, pc_code) VALUES ('PG1', 'HAEMATOLOGY', 'PC1')")
        TestDb.Exec("INSERT INTO billcounter (ou_code, bcc_desc) VALUES ('LAB', 'LABORATORY')")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc, pg_code, ou_code, clinicalproccode, pdc_status, pdc_reqinbillscrn) VALUES " &
                    "('L01', 'HBA1C', 'PG1', 'LAB', 'LAB', 'Y', 'Y'), ('L02', 'LIPID PROFILE', 'PG1', 'LAB', 'LAB', 'Y', 'Y')")
        TestDb.Exec("INSERT INTO prodescription_multi (pd_code, mh_code, pdn_rate) VALUES ('L01', '01', 400), ('L02', '01', 600)")
    End Sub

    <Fact>
    Public Sub DoctorsFavouritesAreListedWhenDepartmentWiseLoadingIsOn()
        PutLabProcedures()
        ' Only L02 is on doctor D001's list for consult type I, although L01 is just as active.
        ' The expected result therefore shows that department-wise loading narrows the list to the
        ' doctor's own procedures and flags each one as a favourite.
        TestDb.Exec("INSERT INTO drprocedure (do_code, pd_code, dpc_consulttype, dr_rank) VALUES ('D001', 'L02', 'I', 1)")

        Dim items As DataTable = New IPInvestigationBLL().GetItems(InvestigationDto.InvestigationType.Lab, "D001", LoadDeptWiseprcd:=True)

        Assert.Equal({"L02:Y"}, items.Rows.Cast(Of DataRow).Select(Function(r) r("PDCode") & ":" & r("favourite")).ToArray())
    End Sub

    <Fact>
    Public Sub ItemsWithoutASchemeRowAreListedAtTheirBaseRate()
        PutLabProcedures()
        ' Scheme S1 prices only L01, at 300 for hospital 01 with no discount; L02 has no schemeip
        ' row.
        TestDb.Exec("INSERT INTO schemeip (sc_code, rc_code, pd_code, scn_iprate, scn_discountper, sc_status, scc_mhcode) VALUES ('S1', 'R1', 'L01', 300, 0, 'Y', '01')")

        Dim items As DataTable = New IPInvestigationBLL().GetItems(InvestigationDto.InvestigationType.Lab, "", False, "S1", MHCode:="01")

        ' Rows are sorted before comparing because the method's row order is not part of the
        ' check. L01 comes back at the scheme rate 300 with Scheme Y. L02 falls back to its base
        ' rate 600 from prodescription_multi with Scheme N, so an item is not dropped for lacking
        ' a scheme row.
        Assert.Equal({"L01:300:Y", "L02:600:N"}, items.Rows.Cast(Of DataRow).Select(Function(r) r("PDCode") & ":" & CDec(r("Rate")).ToString("0") & ":" & r("Scheme")).OrderBy(Function(s) s).ToArray())
    End Sub

    <Fact>
    Public Sub AllTypesWithoutADoctorListEveryTypeAlsoByDiagnosis()
        PutLabProcedures()
        TestDb.Empty("icdproc")
        ' R01 differs from the lab items only by clinicalproccode RADIOLOGY, so its presence in
        ' the result shows that type All does not restrict the list to lab procedures.
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc, pg_code, ou_code, clinicalproccode, pdc_status, pdc_reqinbillscrn) VALUES ('R01', 'X-RAY CHEST', 'PG1', 'LAB', 'RADIOLOGY', 'Y', 'Y')")
        TestDb.Exec("INSERT INTO prodescription_multi (pd_code, mh_code, pdn_rate) VALUES ('R01', '01', 500)")
        ' Diagnosis J18 maps to one lab item and one radiology item. L02 is left unmapped, so the
        ' ICD lookup must exclude it.
        TestDb.Exec("INSERT INTO icdproc (ic_code, pd_code) VALUES ('J18', 'L01'), ('J18', 'R01')")
        Dim bll As New IPInvestigationBLL()

        Dim items As DataTable = bll.GetItems(InvestigationDto.InvestigationType.All, "")
        Dim mapped = CType(bll.GetItemsByICDMapping(New List(Of String) From {"J18"}, InvestigationDto.InvestigationType.All), DataTable)

        Assert.Equal({"L01", "L02", "R01"}, items.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("PDCode"))).OrderBy(Function(s) s).ToArray())
        Assert.Equal({"L01", "R01"}, mapped.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("PDCode"))).OrderBy(Function(s) s).ToArray())
    End Sub

    <Fact>
    Public Sub SchemeOpRateIsTakenWhenTheIpRateIsEmpty()
        PutLabProcedures()
        ' The inpatient scheme row exists but its rate is NULL, so the lookup has to fall through
        ' to the outpatient scheme rate of 250.
        TestDb.Exec("INSERT INTO schemeip (sc_code, rc_code, pd_code, scn_iprate, sc_status, scc_mhcode) VALUES ('S1', 'R1', 'L01', NULL, 'Y', '01')")
        TestDb.Exec("INSERT INTO schemeop (sc_code, pd_code, scn_oprate, scn_discountper, sc_status, scc_mhcode) VALUES ('S1', 'L01', 250, 0, 'Y', '01')")

        ' The base rate is passed as "400", yet what comes back is the schemeop rate of 250.
        Dim rate As DataTable = New IPInvestigationBLL().GetSchemeRate("S1", "R1", "L01", "400")

        Assert.Equal({250D}, rate.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("Rate"))).ToArray())
    End Sub

    <Fact>
    Public Sub TemplateProcedureTakesItsSchemeOpRate()
        PutLabProcedures()
        TestDb.Exec("INSERT INTO commonproceduremast (co_code, coc_desc, coc_status) VALUES ('T1', 'DIABETIC PANEL', 'Y')")
        TestDb.Exec("INSERT INTO commonproceduredetl (co_code, pd_code) VALUES ('T1', 'L01'), ('T1', 'L02')")
        ' Only L01 has a scheme row: an OP rate of 250 with a 20 percent discount.
        TestDb.Exec("INSERT INTO schemeop (sc_code, pd_code, scn_oprate, scn_discountper, sc_status, scc_mhcode) VALUES ('S1', 'L01', 250, 20, 'Y', '01')")

        Dim lines As DataTable = New IPInvestigationBLL().GettemplateProcedures("T1", schemeCode:="S1")

        ' The expected oprate for L01 is 250 less 20 percent, that is 250 − 50 = 200. L02 has no
        ' scheme row and keeps its base rate of 600.
        Assert.Equal({"L01:200", "L02:600"}, lines.Rows.Cast(Of DataRow).Select(Function(r) r("pd_code") & ":" & CDec(r("oprate")).ToString("0")).OrderBy(Function(s) s).ToArray())
    End Sub

    <Fact>
    Public Sub OrderedInvestigationIsRequestedAndReadBack()
        TestDb.StartPage()
        TestDb.Empty("ippatientinvgst", "ippatientconsult", "prodescription", "progroup", "procategory", "doctor", "users", "radiologyinvgstchecklist",
                     "schemeip", "pharmacysettings", "testgroup", "insprocreqmst", "insprocreqdetl", "patprocdreqmst", "patprocdreqdet", "clinicalparam", "outlet")
        ' Clinical outlet CL1 for hospital 01 is the value the request head must carry, which is
        ' distinct from the line's outlet LB1.
        TestDb.Exec("INSERT INTO clinicalparam (mh_code, cpc_oucode) VALUES ('01', 'CL1')")
        TestDb.Exec("INSERT INTO procategory (pc_code, pcc_desc) VALUES ('PC1', 'LABORATORY')")
        TestDb.Exec("INSERT INTO progroup (pg_code, pgc_desc, pc_code) VALUES ('PG1', 'HAEMATOLOGY', 'PC1')")
        ' The procedure has no rate row, so the rate read back, 350, can only come from the order
        ' DTO.
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc, pg_code, cpt_code) VALUES ('PD1', 'COMPLETE BLOOD COUNT', 'PG1', '85025')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR')")
        TestDb.Exec("INSERT INTO users (us_code, usc_name) VALUES ('ADMN', 'ADMIN')")
        ' CVSlno and TRSlno are empty and no ippatientconsult row exists, so Save has to create
        ' the visit. The Priority H set here is expected on the request head.
        Dim visit As New IPConsultDto With {.VisitSlNo = "IP1", .PatientNo = "P1", .DoctorCode = "D001", .VisitDate = Date.Now, .CVSlno = "", .TRSlno = "", .Priority = "H"}
        Dim cbc As New IpInvestigationDTO With {.ProcedureCode = "PD1", .ProcedureName = "LAB", .VisitOrder = 1, .Rate = 350, .OutletCode = "LB1",
            .Remarks = "FASTING", .ApprovalReq = "N", .ProcdPriority = "H"}

        ' Save is called with True and an empty last argument. With these arguments a lab request
        ' is created, as the checks below show.
        Assert.True(New IPInvestigationBLL().Save(New List(Of IpInvestigationDTO) From {cbc}, visit, True, ""))
        Dim orders As DataTable = New IPInvestigationBLL().LoadInvestigations(visit.OpnKey)

        Dim requestNo = Date.Today.Year & "000001"
        ' Save writes OpnKey back into the visit object (1 here), and LoadInvestigations reads by
        ' that key.
        Assert.Equal(1L, visit.OpnKey)
        ' Save also writes the request number back into the order DTO.
        Assert.Equal(requestNo, cbc.PRSlno)
        Assert.Equal(1, orders.Rows.Count)
        Assert.Equal("COMPLETE BLOOD COUNT", orders.Rows(0)("Description"))
        Assert.Equal(350.0, orders.Rows(0)("Rate"))
        ' The doctor is stored in upper case but DocName is expected in title case, so the load
        ' reformats the name.
        Assert.Equal("Anil Kumar", orders.Rows(0)("DocName"))
        Assert.Equal("HAEMATOLOGY", orders.Rows(0)("Group"))
        Assert.Equal(requestNo, orders.Rows(0)("PRSlno"))
        Assert.Equal("N", orders.Rows(0)("Billed"))
        Dim request = TestDb.Rows("SELECT m.ip_no, m.ou_code, m.prc_priority, d.pd_code, d.remarks, d.prc_lbcode FROM patprocdreqmst m JOIN patprocdreqdet d ON d.pr_slno = m.pr_slno")
        Assert.Equal(1, request.Rows.Count)
        Assert.Equal("IP1", request.Rows(0)("ip_no"))
        ' ou_code comes from clinicalparam (CL1), while the order's own outlet LB1 lands in
        ' prc_lbcode. Swapping the two would fail both checks.
        Assert.Equal("CL1", request.Rows(0)("ou_code"))
        Assert.Equal("H", request.Rows(0)("prc_priority"))
        Assert.Equal("FASTING", request.Rows(0)("remarks"))
        Assert.Equal("LB1", request.Rows(0)("prc_lbcode"))
    End Sub

End Class
