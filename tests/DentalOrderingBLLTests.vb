' Runs DentalOrderingBLL against the test database as xUnit facts. Each test calls
' TestDb.StartPage, empties the tables the call reads or writes, and seeds visit, doctor or master
' rows with parameterised SQL. It then calls the business method and checks either the DataTable
' that comes back or the rows left behind. Most tests reuse one visit, V001 of patient P001 with
' doctor D001 on 5 March 2024. The expected keys and serials assume that only the seeded rows
' exist, so a save and a read are checked together through the same data.
Imports System.Collections.Generic
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' DentalOrderingBLL.SaveDentalExam charts a periodontal examination for an out-patient visit: it
''' opens the visit's consultation (OPPATIENTCONSULT) when there is none and writes the chart
''' (PERIODONTICSCONSULT) under it; GetDentalExam reads the chart of that consultation back.
''' SaveDentalOrder requests a visit's ordered procedures (PATPROCDREQMST/DET) and keeps each order
''' line (PATDENTALORDERDETL) under its own serial.
''' For an insured visit, the procedures that need approval go under one insurance request (INSPROCREQMST/DETL).
''' GetExmTrtDentalCoordsMstHtml joins the active coordinates into one area map.
''' </summary>
Public Class DentalOrderingBLLTests

    <Fact>
    Public Sub PeriodontalChartIsSavedUnderANewConsultationAndReadBack()
        ' The consultation and chart tables are emptied as well, so this save starts with no
        ' consultation for the visit.
        TestDb.StartPage()
        TestDb.Empty("visitmast", "visitdetl", "visitreqmast", "oppatientconsult", "periodonticsconsult", "doctor", "users")
        Dim visited As New Date(2024, 3, 5, 10, 0, 0)
        ' The visit row and its doctor line share a timestamp with a 10:00 time, so the date-only
        ' read-back further down shows the time being dropped.
        TestDb.Exec("INSERT INTO visitmast (vs_no, vsc_slno, pt_no, vsd_date) VALUES ('12', 'V001', 'P001', $1)", visited)
        TestDb.Exec("INSERT INTO visitdetl (vsc_slno, do_code, vsd_date, mh_code) VALUES ('V001', 'D001', $1, '01')", visited)
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR')")

        ' Only three chart sites and the plan are filled. Every other site keeps its default,
        ' which the read-back expects as "0".
        Dim chart = New DentalExamDto With {.UBUC_RPOC1 = 3, .UBUC_RPOC2 = 5, .LLINGBUC_LMOB8 = 2, .PCC_TREATMENTPLAN = "SCALING AND ROOT PLANING"}
        Dim consult = New OpConsultDto With {.VisitSlNo = "V001", .PatientNo = "P001", .DoctorCode = "D001", .VisitDate = visited, .UserCode = "ADMN"}
        ' No consultation exists yet for V001 and D001, so this save has to create one before it
        ' can write the chart under it.
        Assert.True(New DentalOrderingBLL().SaveDentalExam(New List(Of DentalExamDto) From {chart}, consult))

        ' The consultation is looked up by visit and doctor, the same pair the consult DTO
        ' carried.
        Dim opnKey = TestDb.Rows("SELECT opn_key FROM oppatientconsult WHERE vsc_slno = 'V001' AND do_code = 'D001'")
        Assert.Equal(1, opnKey.Rows.Count)
        ' In the emptied table the new consultation gets key 1. It is compared as Decimal because
        ' Assert.Equal matches boxed values with Equals, so an Integer 1 would not equal the
        ' column's value.
        Assert.Equal(1D, opnKey.Rows(0)(0))
        ' Reads by patient, visit and doctor plus 1, and must return the single chart just
        ' written.
        Dim found As DataTable = New DentalOrderingBLL().GetDentalExam("P001", "V001", "D001", 1)
        Assert.Equal(1, found.Rows.Count)
        ' The chart's own serial also starts at 1.
        Assert.Equal(1D, found.Rows(0)("GI_SLNO"))
        ' Integer sites come back as text, so 3 is expected as "3".
        Assert.Equal("3", found.Rows(0)("UBUC_RPOC1"))
        Assert.Equal("5", found.Rows(0)("UBUC_RPOC2"))
        Assert.Equal("2", found.Rows(0)("LLINGBUC_LMOB8"))
        ' UPAL_RPOC1 was never set on the DTO, and its unset default is expected back as "0".
        Assert.Equal("0", found.Rows(0)("UPAL_RPOC1"))
        Assert.Equal("SCALING AND ROOT PLANING", found.Rows(0)("PCC_TREATMENTPLAN"))
        ' Expected at midnight although the visit was at 10:00, so the read returns only the
        ' visit's date.
        Assert.Equal(New Date(2024, 3, 5), found.Rows(0)("VSD_DATE"))
        ' "01" appears only as the mh_code of the seeded visit line, and the consult DTO carries
        ' no such code, so the read takes POC_MHCODE from the visit line.
        Assert.Equal("01", found.Rows(0)("POC_MHCODE"))
    End Sub

    <Fact>
    Public Sub OrderedProceduresAreRequestedAndEachNumbered()
        TestDb.StartPage()
        TestDb.Empty("visitmast", "visitdetl", "visitreqmast", "oppatientconsult", "periodonticsconsult", "patprocdreqmst", "patprocdreqdet", "patdentalorderdetl", "doctor")
        Dim visited As New Date(2024, 3, 5, 10, 0, 0)
        TestDb.Exec("INSERT INTO visitmast (vs_no, vsc_slno, pt_no, vsd_date) VALUES ('12', 'V001', 'P001', $1)", visited)
        TestDb.Exec("INSERT INTO visitdetl (vsc_slno, do_code, vsd_date, mh_code) VALUES ('V001', 'D001', $1, '01')", visited)
        Dim orders As New List(Of DentalGraphicalDto)
        ' Two lines, RCT and XRAY, on the same tooth. Both have empty po_slno and pr_slno, so the
        ' save has to assign both serials.
        For Each code In {"RCT", "XRAY"}
            orders.Add(New DentalGraphicalDto With {.pd_code = code, .lb_CODE = "DEN", .pod_date = visited, .pt_no = "P001", .vsc_slno = "V001", .do_code = "D001",
                                                   .pon_qty = 1, .poc_Remarks = "", .Approvalrequired = "N", .ToothNo = "36", .po_slno = "", .pr_slno = ""})
        Next
        Dim consult = New OpConsultDto With {.VisitSlNo = "V001", .PatientNo = "P001", .DoctorCode = "D001", .VisitDate = visited, .UserCode = "ADMN"}

        ' The third argument is False here and True in the insured test. This test's visit row has
        ' no ins_slno.
        Assert.True(New DentalOrderingBLL().SaveDentalOrder(orders, consult, False))

        Dim lines = TestDb.Rows("SELECT po_slno, pd_code, pr_slno FROM patdentalorderdetl ORDER BY po_slno")
        ' Each order line gets its own po_slno in list order: 2024000001 for RCT, then 2024000002
        ' for XRAY.
        Assert.Equal({"2024000001:RCT", "2024000002:XRAY"}, lines.Rows.Cast(Of DataRow).Select(Function(r) r("po_slno") & ":" & r("pd_code")).ToArray())
        ' The first line's request serial is the same number as its own po_slno.
        Assert.Equal("2024000001", lines.Rows(0)("pr_slno"))
        ' The request detail holds both procedures under that one serial. The count is expected as
        ' a Long because Assert.Equal compares the boxed value with Equals.
        Assert.Equal(2L, TestDb.Rows("SELECT count(*) FROM patprocdreqdet WHERE pr_slno = '2024000001'").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub InsuredVisitsProceduresNeedingApprovalShareOneInsuranceRequest()
        TestDb.StartPage()
        TestDb.Empty("visitmast", "visitdetl", "visitreqmast", "oppatientconsult", "periodonticsconsult", "patprocdreqmst", "patprocdreqdet", "patdentalorderdetl", "insprocreqmst", "insprocreqdetl", "doctor")
        Dim visited As New Date(2024, 3, 5, 10, 0, 0)
        ' ins_slno I001 makes this visit insured; the non-insured tests leave that column out.
        TestDb.Exec("INSERT INTO visitmast (vs_no, vsc_slno, pt_no, vsd_date, ins_slno) VALUES ('12', 'V001', 'P001', $1, 'I001')", visited)
        TestDb.Exec("INSERT INTO visitdetl (vsc_slno, do_code, vsd_date, mh_code) VALUES ('V001', 'D001', $1, '01')", visited)
        Dim orders As New List(Of DentalGraphicalDto)
        ' Approvalrequired is "Y" on both lines here, so both should go under the insurance
        ' request.
        For Each code In {"RCT", "XRAY"}
            orders.Add(New DentalGraphicalDto With {.pd_code = code, .lb_CODE = "DEN", .pod_date = visited, .pt_no = "P001", .vsc_slno = "V001", .do_code = "D001",
                                                   .pon_qty = 1, .poc_Remarks = "", .Approvalrequired = "Y", .ToothNo = "36", .po_slno = "", .pr_slno = ""})
        Next
        Dim consult = New OpConsultDto With {.VisitSlNo = "V001", .PatientNo = "P001", .DoctorCode = "D001", .VisitDate = visited, .UserCode = "ADMN"}

        ' The True argument goes together with the insured visit.
        Assert.True(New DentalOrderingBLL().SaveDentalOrder(orders, consult, True))

        ' Exactly one request master is expected for the two lines.
        Dim request = TestDb.Rows("SELECT inc_slno, ins_slno, pt_no, do_code, inc_vscslno FROM insprocreqmst")
        Assert.Equal(1, request.Rows.Count)
        ' The request copies the visit's insurance serial, patient, doctor and visit serial.
        ' Joining them into one string checks all four in a single assertion.
        Assert.Equal("I001:P001:D001:V001", request.Rows(0)("ins_slno") & ":" & request.Rows(0)("pt_no") & ":" & request.Rows(0)("do_code") & ":" & request.Rows(0)("inc_vscslno"))
        ' inc_slno is read back from the master and put into the query, so the check does not
        ' depend on how the request serial is numbered.
        Assert.Equal(2L, TestDb.Rows("SELECT count(*) FROM insprocreqdetl WHERE inc_slno = '" & request.Rows(0)("inc_slno") & "'").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub CoordinatesBecomeOneAreaMapInCodeOrder()
        TestDb.StartPage()
        TestDb.Empty("prodentalcoords")
        ' Rows are inserted out of code order, with T12 before T11. T13 has status N, and the T11
        ' coordinate text is "1,2x,x".
        TestDb.Exec("INSERT INTO prodentalcoords (pc_slno, pcc_code, pcc_desc, pcc_coordinate, pcc_status, pcc_type) VALUES " &
                    "('2', 'T12', 'UPPER LEFT', '5,6', 'Y', 'A'), ('1', 'T11', 'UPPER RIGHT', '1,2x,x', 'Y', 'A'), ('3', 'T13', 'LOWER', '7,8', 'N', 'A')")

        ' All three rows have type A, the argument passed, so their status is what keeps T13 out
        ' of the expected map.
        Dim html = New DentalOrderingBLL().GetExmTrtDentalCoordsMstHtml("A")

        ' In the expected map T11 comes before T12 by code. Key is the description without its
        ' space (UPPER RIGHT becomes UPPERRIGHT), slno is pc_slno, T11's coords are "1,2" rather
        ' than the stored "1,2x,x", and each area tag ends with a space.
        Assert.Equal("<area Key=""UPPERRIGHT"" id=""T11"" AreaName=""UPPER RIGHT"" data-pdCode=""T11"" shape=""poly"" value=""1"" slno=""1"" coords=""1,2"" " &
                     "ondrop=""dropTeeth(event)"" ondragover=""allowDropTeeth(event)"" href=""#"" /> <area Key=""UPPERLEFT"" id=""T12"" AreaName=""UPPER LEFT"" " &
                     "data-pdCode=""T12"" shape=""poly"" value=""1"" slno=""2"" coords=""5,6"" ondrop=""dropTeeth(event)"" ondragover=""allowDropTeeth(event)"" href=""#"" /> ", html)
    End Sub

    <Fact>
    Public Sub ProceduresAreListedWithoutADoctorAndForADoctorsFavouritesByDepartment()
        TestDb.StartPage()
        ' deptprocedure and pharmacysettings are emptied but not seeded, so the department-wise
        ' call runs with no rows in them.
        TestDb.Empty("prodescription", "prodescription_multi", "progroup", "procategory", "billcounter", "dentalprocmapping", "drprocedure", "deptprocedure", "pharmacysettings")
        ' RCT is seeded with status and billing-screen flag both Y, group G1 and counter DEN. The
        ' following rows add a rate, a category, a counter name, a dental mapping to C01 and a
        ' doctor ranking.
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc, pdc_alias, cpt_code, clinicalproccode, ou_code, pg_code, pdc_status, pdc_reqinbillscrn) " &
                    "VALUES ('RCT', 'ROOT CANAL', 'RC', 'D3310', 'PROCEDURE', 'DEN', 'G1', 'Y', 'Y')")
        TestDb.Exec("INSERT INTO prodescription_multi (pd_code, mh_code, pdn_rate) VALUES ('RCT', '01', 900)")
        TestDb.Exec("INSERT INTO progroup (pg_code, pc_code) VALUES ('G1', 'C1')")
        TestDb.Exec("INSERT INTO procategory (pc_code) VALUES ('C1')")
        TestDb.Exec("INSERT INTO billcounter (ou_code, bcc_desc) VALUES ('DEN', 'DENTAL')")
        TestDb.Exec("INSERT INTO dentalprocmapping (pd_code, dc_code) VALUES ('RCT', 'C01')")
        ' D001 ranks RCT first for consult type O; this row is the only source of the favourite
        ' flag "Y".
        TestDb.Exec("INSERT INTO drprocedure (do_code, pd_code, dpc_consulttype, dr_rank) VALUES ('D001', 'RCT', 'O', 1)")

        Dim all As DataTable = New DentalOrderingBLL().GetItems()
        Dim favourites As DataTable = New DentalOrderingBLL().GetItems(DoCode:="D001", DeptWisePrcd:=True)

        ' With no doctor given, the favourite column reads "N".
        Assert.Equal({"RCT:ROOT CANAL:N"}, all.Rows.Cast(Of DataRow).Select(Function(r) r("PDCode") & ":" & r("Description") & ":" & r("favourite")).ToArray())
        ' The first parameter takes a ready-quoted, comma-separated code list. RCT matches through
        ' its mapping to C01, and C02 has no mapping.
        Assert.Equal({"RCT"}, New DentalOrderingBLL().GetItems("'C02', 'C01'").Rows.Cast(Of DataRow).Select(Function(r) CStr(r("PDCode"))).ToArray())
        ' With D001 and the department switch on, RCT comes back flagged "Y" from its drprocedure
        ' row.
        Assert.Equal({"RCT:ROOT CANAL:Y"}, favourites.Rows.Cast(Of DataRow).Select(Function(r) r("PDCode") & ":" & r("Description") & ":" & r("favourite")).ToArray())
    End Sub

    <Fact>
    Public Sub DiagnosisOfANewConsultationOpensItsPeriodontalChart()
        TestDb.StartPage()
        TestDb.Empty("visitmast", "visitdetl", "visitreqmast", "oppatientconsult", "periodonticsconsult", "dentaldiagnosis", "doctor")
        Dim visited As New Date(2024, 3, 5, 10, 0, 0)
        TestDb.Exec("INSERT INTO visitmast (vs_no, vsc_slno, pt_no, vsd_date) VALUES ('12', 'V001', 'P001', $1)", visited)
        TestDb.Exec("INSERT INTO visitdetl (vsc_slno, do_code, vsd_date, mh_code) VALUES ('V001', 'D001', $1, '01')", visited)
        Dim consult = New OpConsultDto With {.VisitSlNo = "V001", .PatientNo = "P001", .DoctorCode = "D001", .VisitDate = visited, .UserCode = "ADMN"}
        ' A single ICD-10 diagnosis on tooth 36.
        Dim caries = New DiagnosisDto With {.ICD_Code = "K02.1", .ICD_Version = "10", .Type = 1, .Level = 1, .UserCode = "ADMN", .ToothNo = "36"}

        ' No consultation exists, so the diagnosis save has to open one first.
        Assert.True(New DentalOrderingBLL().SaveDentalDiagnosis(New List(Of DiagnosisDto) From {caries}, consult))

        ' The chart read returns one row although no chart was saved, so opening the consultation
        ' through a diagnosis also creates its periodontal chart.
        Assert.Equal(1, New DentalOrderingBLL().GetDentalExam("P001", "V001", "D001", 1).Rows.Count)
        ' The diagnosis row is stored under consultation key 1, the one just opened.
        Assert.Equal("K02.1", TestDb.Rows("SELECT icd_code FROM dentaldiagnosis WHERE opn_key = 1").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub EachRequestedProcedureKeepsOnlyItsOwnToothSurfaces()
        TestDb.StartPage()
        TestDb.Empty("visitmast", "visitdetl", "visitreqmast", "oppatientconsult", "periodonticsconsult", "patprocdreqmst", "patprocdreqdet", "patdentalorderdetl", "doctor")
        Dim visited As New Date(2024, 3, 5, 10, 0, 0)
        TestDb.Exec("INSERT INTO visitmast (vs_no, vsc_slno, pt_no, vsd_date) VALUES ('12', 'V001', 'P001', $1)", visited)
        TestDb.Exec("INSERT INTO visitdetl (vsc_slno, do_code, vsd_date, mh_code) VALUES ('V001', 'D001', $1, '01')", visited)
        Dim orders As New List(Of DentalGraphicalDto)
        ' Each string holds a procedure code and its surfaces, split on the colon. For example
        ' "RCT:MO" gives pd_code RCT and Surfaces MO.
        For Each order In {"RCT:MO", "XRAY:DO"}
            orders.Add(New DentalGraphicalDto With {.pd_code = order.Split(":"c)(0), .Surfaces = order.Split(":"c)(1), .lb_CODE = "DEN", .pod_date = visited, .pt_no = "P001", .vsc_slno = "V001",
                                                   .do_code = "D001", .pon_qty = 1, .poc_Remarks = "", .Approvalrequired = "N", .ToothNo = "36", .po_slno = "", .pr_slno = ""})
        Next
        Dim consult = New OpConsultDto With {.VisitSlNo = "V001", .PatientNo = "P001", .DoctorCode = "D001", .VisitDate = visited, .UserCode = "ADMN"}

        Assert.True(New DentalOrderingBLL().SaveDentalOrder(orders, consult, False))

        ' Ordering by pd_code keeps insert order out of the check.
        Dim requested = TestDb.Rows("SELECT pd_code, prc_toothno FROM patprocdreqdet ORDER BY pd_code")
        ' prc_toothno is expected to hold each procedure's own surfaces (MO and DO), not the tooth
        ' number 36 and not both lines' surfaces merged.
        Assert.Equal({"RCT:MO", "XRAY:DO"}, requested.Rows.Cast(Of DataRow).Select(Function(r) r("pd_code") & ":" & r("prc_toothno")).ToArray())
    End Sub

End Class
