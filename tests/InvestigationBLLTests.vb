' Each test seeds its own tables through TestDb, drives one InvestigationBLL method and checks the
' DataTable, the return value or the rows left in the database. The save tests follow a
' write-then-read path: Save or SaveDischrgeInvgst writes the orders and the request and fills
' PRSlno back onto the passed InvestigationDto, then LoadInvestigations or LoadDischargeInvgst
' reads the same orders back. Several tests seed one decoy row per condition, such as another
' hospital, doctor or visit, so that a Single() or an exact array proves each filter. Hospital
' '01' is the one most seeded rates, parameters and consultations use.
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

    ''' <summary>
    ''' Full path for one sent lab order: visit V1 of P1 today with DR1 at hospital '01',
    ''' consultation key 77, and CBC in group BIOCHEMISTRY; Save must succeed and number the
    ''' request, and LoadInvestigations(77) must find the order with its group, type, value and
    ''' request number.
    ''' </summary>
    <Fact>
    Public Sub SentOrderIsWrittenWithItsRequestAndReadBack()
        TestDb.StartPage()
        TestDb.Empty("visitmast", "visitdetl", "visitreqmast", "oppatientconsult", "doctor", "users", "salutation", "clinicalparam", "outlet",
                     "oppatientinvgst", "futureinvgstreq", "patprocdreqmst", "patprocdreqdet", "insprocreqmst", "insprocreqdetl", "prodescription", "prodescription_multi",
                     "progroup", "procategory", "drprocedure", "tax", "patprocdreqexamdetl", "radiologyinvgstchecklist", "schemeop", "testgroup", "pharmacysettings")
        TestDb.Exec("INSERT INTO visitmast (vs_no, vsc_slno, pt_no, vsd_date, vsc_slnouniq) VALUES ('1', 'V1', 'P1', $1, 'VU1')", Date.Today)
        TestDb.Exec("INSERT INTO visitdetl (vsc_slno, do_code, vsd_date, mh_code) VALUES ('V1', 'DR1', $1, '01')", Date.Today)
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('DR1', 'MEERA NAIR')")
        TestDb.Exec("INSERT INTO users (us_code, usc_name) VALUES ('ADMN', 'ADMIN')")
        TestDb.Exec("INSERT INTO oppatientconsult (opn_key, vsc_slno, do_code, us_code, opc_mhcode) VALUES (77, 'V1', 'DR1', 'ADMN', '01')")
        ' cpc_oucode of hospital '01' is expected to become the ou_code of the request master
        ' (CL1), while the order's own OutletCode LAB1 goes to the detail's prc_lbcode.
        TestDb.Exec("INSERT INTO clinicalparam (mh_code, cpc_oucode) VALUES ('01', 'CL1')")
        TestDb.Exec("INSERT INTO procategory (pc_code) VALUES ('PC1')")
        TestDb.Exec("INSERT INTO progroup (pg_code, pc_code, pgc_desc) VALUES ('PG1', 'PC1', 'BIOCHEMISTRY')")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc, pg_code) VALUES ('CBC', 'COMPLETE BLOOD COUNT', 'PG1')")
        TestDb.Exec("INSERT INTO prodescription_multi (pd_code, mh_code) VALUES ('CBC', '01')")
        Dim order As New InvestigationDto With {.ProcedureCode = "CBC", .ItemSlno = 1, .InvestType = InvestigationDto.InvestigationType.Laboratory,
                                                .Rate = 350, .Quantity = 1, .Remarks = "FASTING", .OutletCode = "LAB1", .ProcdPriority = "H"}
        ' The consult carries no consultation key; the order is later found under 77, the key of
        ' the oppatientconsult row for V1.
        Dim consult As New OpConsultDto With {.VisitSlNo = "V1", .PatientNo = "P1", .DoctorCode = "DR1", .Priority = "H"}

        ' True sends the order, so a request is raised; Save writes the request number back into
        ' order.PRSlno, which the next assertion reads.
        Assert.True(New InvestigationBLL().Save(New List(Of InvestigationDto) From {order}, consult, True, ""))

        ' The first serial is the year followed by 000001, e.g. "2026000001" when run in 2026.
        Dim prSlno = Date.Today.Year & "000001"
        Assert.Equal(prSlno, order.PRSlno)
        Dim found As DataTable = New InvestigationBLL().LoadInvestigations(77)
        Dim row = found.Rows.Cast(Of DataRow).Single()
        Assert.Equal("CBC", row("PdCode"))
        Assert.Equal("COMPLETE BLOOD COUNT", row("Description"))
        Assert.Equal("BIOCHEMISTRY", row("Group"))
        ' Type is the order's InvestigationType as text, "1" for Laboratory, and Value comes back
        ' as the Double 350.
        Assert.Equal("1", row("Type"))
        Assert.Equal(350.0, row("Value"))
        Assert.Equal("FASTING", row("Remarks"))
        Assert.Equal("LAB1", row("OutletCode"))
        Assert.Equal(prSlno, row("PRSlno"))
        ' A fresh order reads back as not billed.
        Assert.Equal("N", row("Billed"))
        ' Exactly one master and one detail row are expected, joined on pr_slno; each column is
        ' compared as text.
        Dim request = TestDb.Rows("SELECT m.pt_no, m.visit_slno, m.ou_code, d.pd_code, d.prc_lbcode FROM patprocdreqmst m JOIN patprocdreqdet d ON d.pr_slno = m.pr_slno").Rows.Cast(Of DataRow).Single()
        Assert.Equal({"P1", "V1", "CL1", "CBC", "LAB1"}, request.ItemArray.Select(Function(v) CStr(v)).ToArray())
    End Sub

    ''' <summary>
    ''' Loading by department with a doctor gives that doctor's favourites: CBC is ranked for DR1 in
    ''' drprocedure with consult type 'O', while XR, a radiology procedure and no favourite of DR1,
    ''' is not expected for a Laboratory load.
    ''' </summary>
    <Fact>
    Public Sub DoctorsFavouritesAreListedWhenProceduresLoadByDepartment()
        PutOrderableProcedures()
        TestDb.Exec("INSERT INTO drprocedure (do_code, pd_code, dpc_consulttype, dr_rank) VALUES ('DR1', 'CBC', 'O', 1)")

        Dim items As DataTable = New InvestigationBLL().GetItems(InvestigationDto.InvestigationType.Laboratory, "DR1", DeptWisePrcd:=True)

        Assert.Equal({"CBC"}, items.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("PDCode"))).ToArray())
    End Sub

    ''' <summary>
    ''' Ten consultation orders numbered 1 to 10 and one dental order for tooth 36 share key 77; the
    ''' dental line must get ItemSlno 11, one above the highest order.
    ''' </summary>
    <Fact>
    Public Sub DentalOrderIsNumberedAfterTheTenthOrder()
        TestDb.StartPage()
        TestDb.Empty("visitmast", "oppatientinvgst", "futureinvgstreq", "patdentalorderdetl", "prodescription", "prodescription_multi", "progroup", "procategory",
                     "doctor", "users", "salutation", "drprocedure", "tax", "patprocdreqexamdetl", "radiologyinvgstchecklist", "schemeop", "testgroup", "pharmacysettings",
                     "patprocdreqmst", "patprocdreqdet", "insprocreqmst", "insprocreqdetl")
        TestDb.Exec("INSERT INTO visitmast (vsc_slno, vsc_slnouniq, pt_no, vsd_date) VALUES ('V1', 'VU1', 'P1', $1)", New Date(2024, 3, 1, 10, 0, 0))
        TestDb.Exec("INSERT INTO procategory (pc_code) VALUES ('PC1')")
        TestDb.Exec("INSERT INTO progroup (pg_code, pc_code) VALUES ('PG1', 'PC1')")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc, pg_code) VALUES ('CBC', 'COMPLETE BLOOD COUNT', 'PG1'), ('RCT', 'ROOT CANAL', 'PG1')")
        TestDb.Exec("INSERT INTO prodescription_multi (pd_code, mh_code) VALUES ('CBC', '01'), ('RCT', '01')")
        ' generate_series makes the ten rows; with ten orders the highest number has two digits,
        ' and as text "9" sorts above "10", so 11 is expected only from a numeric maximum.
        TestDb.Exec("INSERT INTO oppatientinvgst (opn_key, vsc_slno, pt_no, do_code, pd_code, procname, rate, vsn_order, opc_mhcode) SELECT 77, 'V1', 'P1', 'DR1', 'CBC', 'LAB', 350, n, '01' FROM generate_series(1, 10) n")
        TestDb.Exec("INSERT INTO patdentalorderdetl (opn_key, vsc_slno, pt_no, do_code, pd_code, pdc_mhcode, pon_rate, po_slno, pd_slno, poc_toothno, pod_date) VALUES (77, 'V1', 'P1', 'DR1', 'RCT', '01', 900, 1, 1, '36', $1)", New Date(2024, 3, 1, 10, 30, 0))

        Dim found = CType(New InvestigationBLL().LoadInvestigations(77, CallFrom:="INS"), DataTable).Rows.Cast(Of DataRow)

        Assert.Equal("11", CStr(found.Single(Function(r) CStr(r("PdCode")) = "RCT")("ItemSlno")))
    End Sub

    ''' <summary>
    ''' With InvestigationType.All and no doctor code, every active procedure allowed on the billing
    ''' screen is listed; the codes are sorted before comparing because the row order is not part of
    ''' the check.
    ''' </summary>
    <Fact>
    Public Sub AllTypesWithoutADoctorListEveryOrderableProcedure()
        PutOrderableProcedures()

        Dim items As DataTable = New InvestigationBLL().GetItems(InvestigationDto.InvestigationType.All)

        Assert.Equal({"CBC", "XR"}, items.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("PDCode"))).OrderBy(Function(s) s).ToArray())
    End Sub

    ''' <summary>A lab test and an X-ray of this hospital, both orderable from the billing screen.</summary>
    Private Sub PutOrderableProcedures()
        TestDb.StartPage()
        TestDb.Empty("prodescription", "prodescription_multi", "progroup", "procategory", "billcounter", "tax", "drprocedure", "deptprocedure", "pharmacysettings", "testgroup", "commonproceduremast")
        TestDb.Exec("INSERT INTO procategory (pc_code) VALUES ('PC1')")
        TestDb.Exec("INSERT INTO progroup (pg_code, pc_code) VALUES ('PG1', 'PC1')")
        TestDb.Exec("INSERT INTO billcounter (ou_code, bcc_desc) VALUES ('LAB1', 'MAIN LAB')")
        ' Both procedures share group PG1 and outlet LAB1 and differ only in clinicalproccode, LAB
        ' against RADIOLOGY, so a type filter shows in the result.
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc, pg_code, ou_code, clinicalproccode, pdc_status, pdc_reqinbillscrn) VALUES " &
                    "('CBC', 'COMPLETE BLOOD COUNT', 'PG1', 'LAB1', 'LAB', 'Y', 'Y'), ('XR', 'X-RAY CHEST', 'PG1', 'LAB1', 'RADIOLOGY', 'Y', 'Y')")
        ' Rates exist only for hospital '01': 350 for CBC and 600 for XR.
        TestDb.Exec("INSERT INTO prodescription_multi (pd_code, mh_code, pdn_rate) VALUES ('CBC', '01', 350), ('XR', '01', 600)")
    End Sub

    ''' <summary>
    ''' An order whose procedure sits in an open approval request, with its mark still 'N', must
    ''' read back with ApprovalStatus "NotApproved".
    ''' </summary>
    <Fact>
    Public Sub OrderWithAPendingApprovalShowsNotApproved()
        TestDb.StartPage()
        TestDb.Empty("visitmast", "oppatientinvgst", "futureinvgstreq", "patprocdreqmst", "patprocdreqdet", "insprocreqmst", "insprocreqdetl", "prodescription", "prodescription_multi",
                     "progroup", "procategory", "doctor", "users", "salutation", "drprocedure", "tax", "patprocdreqexamdetl", "radiologyinvgstchecklist", "schemeop", "testgroup")
        TestDb.Exec("INSERT INTO visitmast (vsc_slno, vsc_slnouniq, pt_no, vsd_date) VALUES ('V1', 'VU1', 'P1', $1)", New Date(2024, 3, 1, 10, 0, 0))
        TestDb.Exec("INSERT INTO procategory (pc_code) VALUES ('PC1')")
        TestDb.Exec("INSERT INTO progroup (pg_code, pc_code) VALUES ('PG1', 'PC1')")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc, pg_code) VALUES ('CBC', 'COMPLETE BLOOD COUNT', 'PG1')")
        TestDb.Exec("INSERT INTO prodescription_multi (pd_code, mh_code) VALUES ('CBC', '01')")
        TestDb.Exec("INSERT INTO oppatientinvgst (opn_key, vsc_slno, pt_no, do_code, pd_code, procname, rate, vsn_order, opc_mhcode) VALUES (77, 'V1', 'P1', 'DR1', 'CBC', 'LAB', 350, 1, '01')")
        ' The approval request names the visit by VU1, the vsc_slnouniq of visit V1, not by V1
        ' itself; it is dated half an hour after the visit, and inc_close 'N' keeps it open.
        TestDb.Exec("INSERT INTO insprocreqmst (inc_slno, pt_no, vsc_slno, do_code, ins_date, inc_close) VALUES ('I1', 'P1', 'VU1', 'DR1', $1, 'N')", New Date(2024, 3, 1, 10, 30, 0))
        ' The approval line is for CBC with item number 1, the same procedure and number as the
        ' consultation order.
        TestDb.Exec("INSERT INTO insprocreqdetl (inc_slno, pd_code, prn_itemslno, ins_mark) VALUES ('I1', 'CBC', 1, 'N')")

        Dim row = CType(New InvestigationBLL().LoadInvestigations(77), DataTable).Rows.Cast(Of DataRow).Single()

        Assert.Equal("NotApproved", row("ApprovalStatus"))
    End Sub

    ''' <summary>
    ''' Doctor favourites are saved twice, the second call unmarking ECG, and XR is saved as a
    ''' department favourite; DR1's speciality SP1 belongs to department DP1, and MRI is offered
    ''' only at hospital '02'.
    ''' </summary>
    <Fact>
    Public Sub FavouritesOfTheDoctorAndOfHisDepartmentAreSavedAndListed()
        TestDb.StartPage()
        TestDb.Empty("prodescription", "prodescription_multi", "doctor", "speciality", "drprocedure", "deptprocedure")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name, sp_code) VALUES ('DR1', 'MEERA NAIR', 'SP1')")
        TestDb.Exec("INSERT INTO speciality (sp_code, dp_code) VALUES ('SP1', 'DP1')")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc, clinicalproccode, pdc_status, pdc_reqinbillscrn) VALUES " &
                    "('CBC', 'COMPLETE BLOOD COUNT', 'LAB', 'Y', 'Y'), ('ECG', 'ELECTROCARDIOGRAM', 'PROCEDURE', 'Y', 'Y'), " &
                    "('XR', 'X-RAY CHEST', 'RADIOLOGY', 'Y', 'Y'), ('MRI', 'MRI BRAIN', 'SCAN', 'Y', 'Y')")
        TestDb.Exec("INSERT INTO prodescription_multi (pd_code, mh_code) VALUES ('CBC', '01'), ('ECG', '01'), ('XR', '01'), ('MRI', '02')")
        Dim bll As New InvestigationBLL()

        Assert.True(bll.SaveFavourite(New List(Of InverstigationFavouriteDTO) From {
            New InverstigationFavouriteDTO With {.DocCode = "DR1", .ProcCode = "CBC", .Favourite = True, .NickName = "BLOOD", .SortOrder = 2, .DefaultValue = True},
            New InverstigationFavouriteDTO With {.DocCode = "DR1", .ProcCode = "ECG", .Favourite = True, .SortOrder = 1}}))
        ' Saving ECG with Favourite False takes it off again: afterwards drprocedure holds CBC
        ' alone.
        Assert.True(bll.SaveFavourite(New List(Of InverstigationFavouriteDTO) From {New InverstigationFavouriteDTO With {.DocCode = "DR1", .ProcCode = "ECG", .Favourite = False}}))
        Assert.True(bll.SaveDepartFavourite(New List(Of InverstigationFavouriteDTO) From {New InverstigationFavouriteDTO With {.DocCode = "DR1", .ProcCode = "XR", .Favourite = True, .SortOrder = 3}}))

        ' With filter "ALL" only CBC remains a favourite of DR1, with its nick name, DefaultValue
        ' True read back as "Y", and sort order 2.
        Dim mine = bll.LoadProcedureForFavourite("DR1", "ALL").Rows.Cast(Of DataRow).Single()
        Assert.Equal({"CBC", "BLOOD", "Y", "2"}, {mine("PD_CODE"), mine("NickName"), mine("DefaultValue"), mine("SortOrder")}.Select(Function(v) CStr(v)).ToArray())
        ' With bFavourites False every procedure of hospital '01' is listed with a Y/N favourite
        ' flag: XR shows N because a department favourite is not a doctor favourite, and MRI of
        ' hospital '02' is absent; the order is asserted as returned.
        Dim all = bll.LoadProcedureForFavourite("DR1", "", bFavourites:=False).Rows.Cast(Of DataRow)
        Assert.Equal({"CBC:Y", "ECG:N", "XR:N"}, all.Select(Function(r) r("PD_CODE") & ":" & r("Favourite")).ToArray())
        ' The department favourite is read by type RADIOLOGY and keeps its sort order 3.
        Dim dept = bll.GetProcedureforDeptFavourite("DR1", "RADIOLOGY").Rows.Cast(Of DataRow).Single()
        Assert.Equal({"XR", "3"}, {CStr(dept("PD_CODE")), CStr(dept("SortOrder"))})
        ' The one drprocedure row carries the department and speciality looked up from the doctor,
        ' plus consult type 'O'; the department favourite XR is not stored there.
        Assert.Equal({"DP1:SP1:DR1:CBC:O"}, TestDb.Rows("SELECT dp_code || ':' || sp_code || ':' || do_code || ':' || pd_code || ':' || dpc_consulttype FROM drprocedure").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray())
        ' GetProcedureType returns one column of types, in this order; SCAN, used only by MRI of
        ' hospital '02', is not expected.
        Assert.Equal({"LAB", "PROCEDURE", "RADIOLOGY"}, bll.GetProcedureType().Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray())
    End Sub

    ''' <summary>
    ''' Three lookups are made with their optional arguments left at the defaults: a template's
    ''' items, an item's billing mark and recent eGFR results.
    ''' </summary>
    <Fact>
    Public Sub OptionalArgumentsLeftOutStillFindTheTemplateTheMarkAndTheResults()
        TestDb.StartPage()
        TestDb.Empty("prodescription", "prodescription_multi", "progroup", "billcounter", "commonproceduremast", "commonproceduredetl", "tax", "schemeop", "pharmacysettings",
                     "patprocdreqmst", "patprocdreqdet", "insprocreqmst", "insprocreqdetl", "clinicalparam", "testresult", "billmast")
        TestDb.Exec("INSERT INTO progroup (pg_code, pc_code) VALUES ('PG1', 'PC1')")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc, pg_code, ou_code, clinicalproccode, pdc_status, pdc_reqinbillscrn) VALUES ('CBC', 'COMPLETE BLOOD COUNT', 'PG1', 'LAB1', 'LAB', 'Y', 'Y')")
        TestDb.Exec("INSERT INTO prodescription_multi (pd_code, mh_code, pdn_rate) VALUES ('CBC', '01', 350)")
        TestDb.Exec("INSERT INTO billcounter (ou_code, bcc_desc) VALUES ('LAB1', 'LABORATORY')")
        TestDb.Exec("INSERT INTO commonproceduremast (co_code, coc_desc) VALUES ('T1', 'FEVER PANEL')")
        ' Template T1 holds CBC alone, so GetTemplateItems for T1 must return just CBC.
        TestDb.Exec("INSERT INTO commonproceduredetl (co_code, pd_code, con_qty) VALUES ('T1', 'CBC', 1)")
        TestDb.Exec("INSERT INTO patprocdreqmst (pr_slno, pt_no, visit_slno, prc_mhcode) VALUES ('R1', 'P1', 'V1', '01')")
        ' pac_mark 'Y' on CBC in request R1 of P1 and V1 is what CheckItemBilling must return for
        ' that procedure, patient and visit.
        TestDb.Exec("INSERT INTO patprocdreqdet (pr_slno, pd_code, pac_mark) VALUES ('R1', 'CBC', 'Y')")
        ' egfr_pdcode names EGFR as the eGFR sub-code at hospital '01'; the result below is under
        ' procedure RFT with sub-code EGFR, so it must be found by its sub-code.
        TestDb.Exec("INSERT INTO clinicalparam (mh_code, egfr_pdcode) VALUES ('01', 'EGFR')")
        TestDb.Exec("INSERT INTO billmast (bmc_slno, pt_no) VALUES ('B1', 'P1')")
        ' The result is checked ('Y'), collected today and has the value 92.
        TestDb.Exec("INSERT INTO testresult (bmc_slno, bmc_cnt, pd_code, tsc_pdcodesub, pt_no, tsc_checked, tsn_result, bmd_coll) VALUES ('B1', '1', 'RFT', 'EGFR', 'P1', 'Y', 92, $1)", Date.Today)
        Dim bll As New InvestigationBLL()

        Dim items = bll.GetTemplateItems(InvestigationDto.InvestigationType.Lab, TemplateCode:="T1")
        Assert.Equal({"CBC"}, items.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("PDCode"))).ToArray())
        Assert.Equal("Y", bll.CheckItemBilling("CBC", "DR1", "P1", "V1"))
        ' The window starts seven days back, so today's result is the one row expected.
        Assert.Equal(1, bll.GeteGFRResult("P1", Date.Today.AddDays(-7)).Rows.Count)
    End Sub

    ''' <summary>
    ''' ICD code J18 is mapped to CBC (LAB) and XR (RADIOLOGY); asking for all types must list both,
    ''' sorted before comparing.
    ''' </summary>
    <Fact>
    Public Sub AllTypesListsTheMappedItemsOfEveryType()
        TestDb.StartPage()
        TestDb.Empty("prodescription", "prodescription_multi", "progroup", "procategory", "billcounter", "icdproc")
        TestDb.Exec("INSERT INTO procategory (pc_code) VALUES ('PC1')")
        TestDb.Exec("INSERT INTO progroup (pg_code, pc_code) VALUES ('PG1', 'PC1')")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc, pg_code, ou_code, clinicalproccode, pdc_status, pdc_reqinbillscrn) VALUES " &
                    "('CBC', 'COMPLETE BLOOD COUNT', 'PG1', 'LAB1', 'LAB', 'Y', 'Y'), ('XR', 'X-RAY CHEST', 'PG1', 'LAB1', 'RADIOLOGY', 'Y', 'Y')")
        TestDb.Exec("INSERT INTO prodescription_multi (pd_code, mh_code, pdn_rate) VALUES ('CBC', '01', 350), ('XR', '01', 600)")
        TestDb.Exec("INSERT INTO billcounter (ou_code, bcc_desc) VALUES ('LAB1', 'LABORATORY')")
        TestDb.Exec("INSERT INTO icdproc (ic_code, pd_code) VALUES ('J18', 'CBC'), ('J18', 'XR')")

        Dim items = CType(New InvestigationBLL().GetItemsByICDMapping(New List(Of String) From {"J18"}, InvestigationDto.InvestigationType.All), DataTable)

        Assert.Equal({"CBC", "XR"}, items.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("PDCode"))).OrderBy(Function(c) c).ToArray())
    End Sub

    ''' <summary>
    ''' P1 is on scheme SC1, whose CBC rate is 200 at hospital '01' and 260 at '02', against the
    ''' plain rate 350; today's request asks for 2.
    ''' </summary>
    <Fact>
    Public Sub SchemeRatesOfAnotherHospitalDoNotRepeatTheAppointmentsRequests()
        TestDb.StartPage()
        TestDb.Empty("patprocdreqmst", "patprocdreqdet", "prodescription", "prodescription_multi", "patient", "outlet", "policymaster", "patinsurance", "schemeop")
        TestDb.Exec("INSERT INTO patient (pt_no, sc_code) VALUES ('P1', 'SC1')")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc) VALUES ('CBC', 'COMPLETE BLOOD COUNT')")
        TestDb.Exec("INSERT INTO prodescription_multi (pd_code, mh_code, pdn_rate) VALUES ('CBC', '01', 350)")
        TestDb.Exec("INSERT INTO schemeop (sc_code, pd_code, scc_mhcode, scn_oprate) VALUES ('SC1', 'CBC', '01', 200), ('SC1', 'CBC', '02', 260)")
        TestDb.Exec("INSERT INTO patprocdreqmst (pr_slno, pt_no, prd_date) VALUES ('R1', 'P1', $1)", Date.Today)
        TestDb.Exec("INSERT INTO patprocdreqdet (pr_slno, pd_code, prn_qty) VALUES ('R1', 'CBC', 2)")

        ' Single() fails if the second hospital's scheme rate adds a duplicate row.
        Dim found = New InvestigationBLL().LoadInvestigationsForAppointment(Date.Today, "P1").Rows.Cast(Of DataRow).Single()

        ' Rate is the scheme rate of hospital '01', neither 350 nor 260, and Amount is 2 × 200 =
        ' 400.
        Assert.Equal(200D, CDec(found("Rate")))
        Assert.Equal(400D, CDec(found("Amount")))
    End Sub

    ''' <summary>
    ''' Eleven discharge orders of IP1: T1 to T10 take dpn_order 1 to 10 and T11 takes 99; T11 must
    ''' be shown as item 11, right after the tenth.
    ''' </summary>
    <Fact>
    Public Sub DischargeOrderWithoutAPlaceIsNumberedAfterTheTenthOrder()
        TestDb.StartPage()
        TestDb.Empty("dischargeinvgstreq", "patprocdreqmst", "patprocdreqdet", "insprocreqmst", "insprocreqdetl", "prodescription", "prodescription_multi",
                     "progroup", "procategory", "doctor", "users", "salutation", "tax", "pharmacysettings")
        TestDb.Exec("INSERT INTO users (us_code, usc_name) VALUES ('ADMN', 'ADMIN')")
        TestDb.Exec("INSERT INTO procategory (pc_code) VALUES ('PC1')")
        TestDb.Exec("INSERT INTO progroup (pg_code, pc_code) VALUES ('PG1', 'PC1')")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc, pg_code) SELECT 'T' || n, 'TEST ' || n, 'PG1' FROM generate_series(1, 11) n")
        TestDb.Exec("INSERT INTO prodescription_multi (pd_code, mh_code) SELECT 'T' || n, '01' FROM generate_series(1, 11) n")
        ' $1 binds today for dpd_date and $2 the current time for requested_date.
        TestDb.Exec("INSERT INTO dischargeinvgstreq (ip_no, pt_no, pd_code, dpn_order, dpc_mhcode, rate, do_code, us_code, procname, dpd_date, requested_date) " &
                    "SELECT 'IP1', 'P1', 'T' || n, CASE WHEN n = 11 THEN 99 ELSE n END, '01', 100, 'DR1', 'ADMN', 'LAB', $1, $2 FROM generate_series(1, 11) n", Date.Today, Date.Now)

        ' Only the ItemSlno of T11 is checked.
        Dim rows = CType(New InvestigationBLL().LoadDischargeInvgst("IP1", "DR1"), DataTable).Rows.Cast(Of DataRow)

        Assert.Equal("11", CStr(rows.Single(Function(r) CStr(r("PdCode")) = "T11")("ItemSlno")))
    End Sub

    ''' <summary>
    ''' A consent saved by DR1 gets code "1"; saving the same code again as DR2 returns "" and
    ''' leaves its surgery rows as they were.
    ''' </summary>
    <Fact>
    Public Sub UpdateOfAConsentByAnotherDoctorLeavesItsProceduresAsTheyWere()
        TestDb.StartPage()
        TestDb.Empty("consent", "surgeryconsent")
        Dim bll As New InvestigationBLL()
        Dim consent As New ConsentDto With {.Ptno = "P1", .Visitno = "V1", .Docode = "DR1", .SurgeryType = "S", .ConsentDate = Date.Today, .Treatment = "APPENDICECTOMY"}
        ' The first array ends up as sr_code in surgeryconsent.
        Dim code As String = bll.SaveConsent(consent, {"SR1"}, {"APPENDICECTOMY"})
        Assert.Equal("1", code)

        consent.ConsentCode = code
        consent.Docode = "DR2"
        ' The empty string shows the update by DR2 was not made.
        Assert.Equal("", bll.SaveConsent(consent, {"SR2"}, {"HERNIA REPAIR"}))

        Assert.Equal({"SR1"}, TestDb.Rows("SELECT sr_code FROM surgeryconsent").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray())
    End Sub

    ''' <summary>
    ''' CheckResultStatus reports a pending result until the doctor views it: DR1's CBC bill line
    ''' for P1 and visit V1 has a checked HB result.
    ''' </summary>
    <Fact>
    Public Sub ResultViewedByTheDoctorIsNoLongerPending()
        TestDb.StartPage()
        TestDb.Empty("billmast", "billdetl", "testresult", "scanresult")
        TestDb.Exec("INSERT INTO billmast (bmc_slno, pt_no, vsc_slno) VALUES ('B1', 'P1', 'V1')")
        TestDb.Exec("INSERT INTO billdetl (bmc_slno, bmc_cnt, pd_code, bmc_do_code) VALUES ('B1', '1', 'CBC', 'DR1')")
        TestDb.Exec("INSERT INTO testresult (bmc_slno, bmc_cnt, pd_code, tsc_pdcodesub, pt_no, tsc_checked) VALUES ('B1', '1', 'CBC', 'HB', 'P1', 'Y')")
        Dim bll As New InvestigationBLL()
        ' True for DR1 with or without visit V1; False for another visit V2 or another doctor DR2.
        Assert.True(bll.CheckResultStatus("DR1", "P1"))
        Assert.True(bll.CheckResultStatus("DR1", "P1", "V1"))
        Assert.False(bll.CheckResultStatus("DR1", "P1", "V2"))
        Assert.False(bll.CheckResultStatus("DR2", "P1"))

        ' ChangeViewStatus names the result by bill number, bill line, procedure and sub-code,
        ' plus the viewing doctor.
        Assert.True(bll.ChangeViewStatus("B1", "1", "CBC", "HB", "DR1"))

        ' Once viewed, the same check turns False, and the row holds view flag Y, the doctor and a
        ' view date.
        Assert.False(bll.CheckResultStatus("DR1", "P1"))
        Dim viewed = TestDb.Rows("SELECT tdc_doctorview, tsc_vieweddocode, tsd_doctorviewdate FROM testresult").Rows(0)
        Assert.Equal("Y", viewed("tdc_doctorview"))
        Assert.Equal("DR1", viewed("tsc_vieweddocode"))
        Assert.False(IsDBNull(viewed("tsd_doctorviewdate")))
    End Sub

    ''' <summary>
    ''' A future order for 8 March, requested on 1 March at 10:25:40, must show the request time to
    ''' the second in both RequestedDate and ORDER_DATE.
    ''' </summary>
    <Fact>
    Public Sub FutureOrderShowsTheMinutesItWasRequestedAt()
        TestDb.StartPage()
        TestDb.Empty("visitmast", "oppatientinvgst", "futureinvgstreq", "patprocdreqmst", "patprocdreqdet", "insprocreqmst", "insprocreqdetl", "prodescription", "prodescription_multi",
                     "progroup", "procategory", "doctor", "users", "salutation", "drprocedure", "tax", "patprocdreqexamdetl", "radiologyinvgstchecklist", "schemeop", "testgroup")
        TestDb.Exec("INSERT INTO visitmast (vsc_slno, pt_no, vsd_date) VALUES ('V1', 'P1', $1)", New Date(2024, 3, 1, 10, 0, 0))
        TestDb.Exec("INSERT INTO procategory (pc_code) VALUES ('PC1')")
        TestDb.Exec("INSERT INTO progroup (pg_code, pc_code) VALUES ('PG1', 'PC1')")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc, pg_code) VALUES ('CBC', 'COMPLETE BLOOD COUNT', 'PG1')")
        TestDb.Exec("INSERT INTO prodescription_multi (pd_code, mh_code) VALUES ('CBC', '01')")
        TestDb.Exec("INSERT INTO futureinvgstreq (opn_key, vsc_slno, pt_no, do_code, pd_code, fin_order, procname, rate, future_date, requested_date) VALUES (77, 'V1', 'P1', 'DR1', 'CBC', 1, 'LAB', 350, $1, $2)",
                    New Date(2024, 3, 8), New Date(2024, 3, 1, 10, 25, 40))

        Dim row = CType(New InvestigationBLL().LoadInvestigations(77), DataTable).Rows.Cast(Of DataRow).Single()

        ' The text is day first with a 12-hour clock: 1 March 2024 10:25:40 reads "01/03/2024
        ' 10:25:40 AM"; ORDER_DATE is the request time, not future_date.
        Assert.Equal("01/03/2024 10:25:40 AM", row("RequestedDate"))
        Assert.Equal("01/03/2024 10:25:40 AM", row("ORDER_DATE"))
    End Sub

    ''' <summary>
    ''' A discharge order due in seven days is saved and sent for IP1, then read back and traced to
    ''' its request.
    ''' </summary>
    <Fact>
    Public Sub DischargeOrdersAreSavedRequestedAndReadBack()
        TestDb.StartPage()
        TestDb.Empty("dischargeinvgstreq", "clinicalparam", "outlet", "patprocdreqmst", "patprocdreqdet", "insprocreqmst", "insprocreqdetl", "prodescription",
                     "prodescription_multi", "progroup", "procategory", "doctor", "users", "salutation", "tax", "pharmacysettings")
        TestDb.Exec("INSERT INTO clinicalparam (mh_code, cpc_oucode) VALUES ('01', 'CL1')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('DR1', 'MEERA NAIR')")
        TestDb.Exec("INSERT INTO users (us_code, usc_name) VALUES ('ADMN', 'ADMIN')")
        TestDb.Exec("INSERT INTO procategory (pc_code) VALUES ('PC1')")
        TestDb.Exec("INSERT INTO progroup (pg_code, pc_code, pgc_desc) VALUES ('PG1', 'PC1', 'BIOCHEMISTRY')")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc, pg_code) VALUES ('LFT', 'LIVER FUNCTION TEST', 'PG1')")
        TestDb.Exec("INSERT INTO prodescription_multi (pd_code, mh_code) VALUES ('LFT', '01')")
        ' due is today plus seven days, e.g. 8 March when run on 1 March.
        Dim due = Date.Today.AddDays(7)
        Dim order As New InvestigationDto With {.ProcedureCode = "LFT", .ItemSlno = 1, .InvestType = InvestigationDto.InvestigationType.Laboratory,
                                                .Rate = 600, .Quantity = 1, .Remarks = "REVIEW", .OutletCode = "LAB1", .FutureReqDate = due}
        Dim discharge As New DischargeInvestigationDTO With {.IPNo = "IP1", .PatientNo = "P1", .DoCode = "DR1", .Priority = "L"}

        ' True sends the order, so a request master and detail are raised alongside the discharge
        ' row.
        Assert.True(New InvestigationBLL().SaveDischrgeInvgst(New List(Of InvestigationDto) From {order}, discharge, True, ""))

        Dim row = CType(New InvestigationBLL().LoadDischargeInvgst("IP1", "DR1"), DataTable).Rows.Cast(Of DataRow).Single()
        ' FutureDate reads back as dd/MM/yyyy text; Type "1" and ItemSlno also come back as text.
        Assert.Equal({"LFT", "LIVER FUNCTION TEST", "BIOCHEMISTRY", "1", "LAB1", "REVIEW", "1", due.ToString("dd/MM/yyyy")},
                     {"PdCode", "Description", "Group", "Type", "OutletCode", "Remarks", "ItemSlno", "FutureDate"}.Select(Function(c) CStr(row(c))).ToArray())
        Assert.Equal(600.0, row("Value"))
        Dim request = TestDb.Rows("SELECT m.pr_slno, m.ip_no, m.pt_no, m.prd_date, d.pd_code, d.prn_itemslno FROM patprocdreqmst m JOIN patprocdreqdet d ON d.pr_slno = m.pr_slno").Rows.Cast(Of DataRow).Single()
        Assert.Equal({Date.Today.Year & "000001", "IP1", "P1", "LFT", "1"}, {"pr_slno", "ip_no", "pt_no", "pd_code", "prn_itemslno"}.Select(Function(c) CStr(request(c))).ToArray())
        ' The request is dated on the due date, not on today.
        Assert.Equal(due, CDate(request("prd_date")))
    End Sub

End Class
