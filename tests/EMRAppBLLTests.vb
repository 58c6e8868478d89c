' Checks the doctor app's list queries against a test database. Each test empties the tables it
' touches, inserts a few rows that differ in one respect, and asserts which codes come back and in
' what order. Rows are read through column aliases such as IP_NO, DO_CODE or PDCODE, so those
' names are part of what the tests pin down. Seeded rows share hospital 01 and user ADMN and are
' active where the table has a status, so only the condition under test removes them. Times are
' set relative to now(), which keeps ordering and today's date-range checks valid on any day.
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' EMRAppBLL.GetInpatientList: the doctor app's list of the user's inpatients - admissions of the
''' hospital under the doctors linked to the user (USERDRLINK, type D) with bed, ward, doctor and
''' department, by admission date; "admitted" leaves out those whose discharge has begun
''' (IPC_STATUS set) and doctors not linked to the user are never listed.
''' </summary>
Public Class EMRAppBLLTests

    <Fact>
    Public Sub ListsTheUsersAdmittedInpatients()
        TestDb.StartPage()
        TestDb.Empty("ipadmiss", "admnreason", "nurstation", "bed", "salutation", "patient", "doctor", "speciality", "department", "pattype",
                     "userdrlink", "ippatientconsult", "ippatientrounds", "pat_dis_status")
        TestDb.Exec("INSERT INTO userdrlink (us_code, do_code, us_type, udc_opip) VALUES ('ADMN', 'D001', 'D', 'I')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name, sp_code) VALUES ('D001', 'ANIL KUMAR', '01'), ('D002', 'MEERA NAIR', '01')")
        TestDb.Exec("INSERT INTO speciality (sp_code, dp_code) VALUES ('01', '01')")
        TestDb.Exec("INSERT INTO department (dp_code, dpc_desc) VALUES ('01', 'MEDICINE')")
        TestDb.Exec("INSERT INTO pattype (pt_code, ptc_desc) VALUES ('GEN', 'GENERAL')")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MR', 'MR.')")
        TestDb.Exec("INSERT INTO admnreason (rs_code, rsc_desc) VALUES ('R1', 'FEVER')")
        TestDb.Exec("INSERT INTO nurstation (ns_code, nsc_desc, nsc_alias) VALUES ('N1', 'WARD A', 'WA')")
        TestDb.Exec("INSERT INTO bed (bd_code, bdc_no, ns_code) VALUES ('B1', '101', 'N1'), ('B2', '102', 'N1'), ('B3', '103', 'N1')")
        TestDb.Exec("INSERT INTO patient (pt_no, pt_code, ptc_ptname) VALUES ('P001', 'GEN', 'JOHN MATHEW'), ('P002', 'GEN', 'RAVI MENON'), ('P003', 'GEN', 'SARA THOMAS')")
        ' IP1 belongs to the linked doctor and has no IPC_STATUS. IP2 has the same doctor but
        ' IPC_STATUS 'D'. IP3 belongs to D002, who has no USERDRLINK row for ADMN.
        TestDb.Exec("INSERT INTO ipadmiss (ip_no, pt_no, do_code, ipd_date, ptc_ptname, bd_code, rs_code, sa_code, ipc_mhcode, ipc_status) VALUES " &
                    "('IP1', 'P001', 'D001', now() - interval '2 day', 'JOHN MATHEW', 'B1', 'R1', 'MR', '01', NULL), " &
                    "('IP2', 'P002', 'D001', now() - interval '1 day', 'RAVI MENON', 'B2', 'R1', 'MR', '01', 'D'), " &
                    "('IP3', 'P003', 'D002', now() - interval '1 day', 'SARA THOMAS', 'B3', 'R1', 'MR', '01', NULL)")

        Dim admitted As DataTable = New EMRAppBLL().GetInpatientList("ADMN", "01", admitPatient:=True)
        ' Adding dischargedPatient brings IP2 back but never IP3. IP1 comes before IP2 because it
        ' was admitted a day earlier.
        Dim all As DataTable = New EMRAppBLL().GetInpatientList("ADMN", "01", admitPatient:=True, dischargedPatient:=True)

        Assert.Equal({"IP1"}, admitted.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("IP_NO"))).ToArray())
        Dim row = admitted.Rows(0)
        ' The patient name comes back in title case, while DOC_NAME keeps its stored case.
        Assert.Equal("John Mathew", row("PTNAME"))
        Assert.Equal("101", row("BDC_NO"))
        ' NURSTATION is the ward's nsc_desc, not its alias WA.
        Assert.Equal("WARD A", row("NURSTATION"))
        Assert.Equal("ANIL KUMAR", row("DOC_NAME"))
        ' The department is not stored on the admission; it is reached from the doctor through
        ' speciality.dp_code.
        Assert.Equal("MEDICINE", row("DPC_DESC"))
        Assert.Equal("FEVER", row("RSC_DESC"))
        Assert.Equal({"IP1", "IP2"}, all.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("IP_NO"))).ToArray())
    End Sub

    <Fact>
    Public Sub NextPageOfAListStartsAfterTheLastRowOfThePageBefore()
        TestDb.StartPage()
        TestDb.Empty("doctor", "doctor_multi", "userdrlink", "nurstation", "department", "pattype")
        ' Every seeded row is active and tied to hospital 01 where the table has such a column, so
        ' paging is the only thing that removes rows.
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name, doc_status) VALUES ('D1', 'ANIL', 'Y'), ('D2', 'BINU', 'Y'), ('D3', 'CIBY', 'Y')")
        TestDb.Exec("INSERT INTO doctor_multi (do_code, mh_code, doc_status) VALUES ('D1', '01', 'Y'), ('D2', '01', 'Y'), ('D3', '01', 'Y')")
        TestDb.Exec("INSERT INTO userdrlink (us_code, do_code, ud_mhcode) VALUES ('ADMN', 'D1', '01'), ('ADMN', 'D2', '01'), ('ADMN', 'D3', '01')")
        TestDb.Exec("INSERT INTO nurstation (ns_code, nsc_desc, nsc_mhcode, nsc_status) VALUES ('N1', 'WARD A', '01', 'Y'), ('N2', 'WARD B', '01', 'Y'), ('N3', 'WARD C', '01', 'Y')")
        TestDb.Exec("INSERT INTO department (dp_code, dpc_desc, dpc_status, dpc_consult) VALUES ('1', 'CARDIOLOGY', 'Y', 'Y'), ('2', 'MEDICINE', 'Y', 'Y'), ('3', 'SURGERY', 'Y', 'Y')")
        TestDb.Exec("INSERT INTO pattype (pt_code, ptc_desc, ptc_status) VALUES ('C', 'CORPORATE', 'Y'), ('G', 'GENERAL', 'Y'), ('S', 'STAFF', 'Y')")
        Dim bll As New EMRAppBLL()

        ' Each list gets two trailing 2s, one for page size and one for page number, which are
        ' equal here. With three rows per table, page 2 of size 2 holds only the third row, so
        ' each call must skip exactly the first two. User types D and U give the same doctor page.
        Assert.Equal({"D3"}, bll.GetDoctorList("ADMN", "D", "01", 2, 2).Rows.Cast(Of DataRow).Select(Function(r) CStr(r("DO_CODE"))).ToArray())
        Assert.Equal({"D3"}, bll.GetDoctorList("ADMN", "U", "01", 2, 2).Rows.Cast(Of DataRow).Select(Function(r) CStr(r("DO_CODE"))).ToArray())
        Assert.Equal({"N3"}, bll.GetNSList("ADMN", "D", "01", 2, 2).Rows.Cast(Of DataRow).Select(Function(r) CStr(r("NS_CODE"))).ToArray())
        Assert.Equal({"3"}, bll.GetDepartmentList("ADMN", "D", "01", 2, 2).Rows.Cast(Of DataRow).Select(Function(r) CStr(r("DP_CODE"))).ToArray())
        Assert.Equal({"S"}, bll.GetPatientTypeList("ADMN", "D", "01", 2, 2).Rows.Cast(Of DataRow).Select(Function(r) CStr(r("PT_CODE"))).ToArray())
    End Sub

    <Fact>
    Public Sub ReferredPatientsJoinTheListAndDepartmentsFilterIt()
        TestDb.StartPage()
        TestDb.Empty("ipadmiss", "admnreason", "nurstation", "bed", "salutation", "patient", "doctor", "speciality", "department", "pattype",
                     "userdrlink", "transferdoc", "patcrossvisit", "ippatientconsult", "ippatientrounds", "pat_dis_status")
        ' ADMN is linked only to D001.
        TestDb.Exec("INSERT INTO userdrlink (us_code, do_code, us_type, udc_opip) VALUES ('ADMN', 'D001', 'D', 'I')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name, sp_code) VALUES ('D001', 'ANIL KUMAR', '01'), ('D002', 'MEERA NAIR', '02')")
        TestDb.Exec("INSERT INTO speciality (sp_code, dp_code) VALUES ('01', '01'), ('02', '02')")
        TestDb.Exec("INSERT INTO department (dp_code, dpc_desc) VALUES ('01', 'MEDICINE'), ('02', 'SURGERY')")
        TestDb.Exec("INSERT INTO pattype (pt_code, ptc_desc) VALUES ('GEN', 'GENERAL')")
        TestDb.Exec("INSERT INTO salutation (sa_code, sac_alias) VALUES ('MR', 'MR.')")
        TestDb.Exec("INSERT INTO admnreason (rs_code, rsc_desc) VALUES ('R1', 'FEVER')")
        TestDb.Exec("INSERT INTO nurstation (ns_code, nsc_desc, nsc_alias) VALUES ('N1', 'WARD A', 'WA')")
        TestDb.Exec("INSERT INTO bed (bd_code, bdc_no, ns_code) VALUES ('B1', '101', 'N1'), ('B3', '103', 'N1')")
        TestDb.Exec("INSERT INTO patient (pt_no, pt_code, ptc_ptname) VALUES ('P001', 'GEN', 'JOHN MATHEW'), ('P003', 'GEN', 'SARA THOMAS')")
        TestDb.Exec("INSERT INTO ipadmiss (ip_no, pt_no, do_code, ipd_date, ptc_ptname, bd_code, rs_code, sa_code, ipc_mhcode) VALUES " &
                    "('IP1', 'P001', 'D001', now() - interval '2 day', 'JOHN MATHEW', 'B1', 'R1', 'MR', '01'), " &
                    "('IP3', 'P003', 'D002', now() - interval '1 day', 'SARA THOMAS', 'B3', 'R1', 'MR', '01')")
        ' IP3 is admitted under D002 in department 02, but this transfer row names the linked D001
        ' as tr_crdocode. The next row gives IP1 a cross-visit with D002.
        TestDb.Exec("INSERT INTO transferdoc (ip_no, tr_crdocode, tr_nwdocode) VALUES ('IP3', 'D001', 'D002')")
        TestDb.Exec("INSERT INTO patcrossvisit (ip_no, cv_slno, do_code, cvc_ipop) VALUES ('IP1', 1, 'D002', 'I')")
        Dim bll As New EMRAppBLL()
        Dim ipNos = Function(t As DataTable) t.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("IP_NO"))).ToArray()

        ' With refPatient both admissions come back, older admission first.
        Assert.Equal({"IP1", "IP3"}, ipNos(bll.GetInpatientList("ADMN", "01", refPatient:=True)))
        ' ListCount 1 pages through that same ordered list, so the page is taken over the combined
        ' rows: page 1 is IP1 and page 2 is IP3.
        Assert.Equal({"IP1"}, ipNos(bll.GetInpatientList("ADMN", "01", ListCount:=1, PageNumber:=1, refPatient:=True)))
        Assert.Equal({"IP3"}, ipNos(bll.GetInpatientList("ADMN", "01", ListCount:=1, PageNumber:=2, refPatient:=True)))
        ' IP1's doctor D001 maps through speciality 01 to department 01, which matches sDpCodes.
        Assert.Equal({"IP1"}, ipNos(bll.GetInpatientList("ADMN", "01", sDpCodes:="01", admitPatient:=True)))
    End Sub

    <Fact>
    Public Sub NurseNotesAreFilteredByTheSearchTerm()
        TestDb.StartPage()
        TestDb.Empty("patnursnotes", "users")
        TestDb.Exec("INSERT INTO patnursnotes (ip_no, nt_slno, ntc_desc, ntd_date, em_code) VALUES " &
                    "('IP1', 1, 'Fever spike at night', now() - interval '2 hour', 'ADMN'), ('IP1', 2, 'Slept well', now() - interval '1 hour', 'ADMN')")

        ' The term is uppercase while the matching note is mixed case, so the match ignores case.
        ' REQNO carries the matching note's nt_slno, 1.
        Dim notes As DataTable = New EMRAppBLL().GetNurseNotes("01", "IP1", sSearchTerm:="FEVER")

        Assert.Equal({1D}, notes.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("REQNO"))).ToArray())
    End Sub

    <Fact>
    Public Sub InvestigationItemsCarryTheirOwnSchemeRate()
        TestDb.StartPage()
        TestDb.Empty("prodescription", "prodescription_multi", "drprocedure", "billcounter", "progroup", "pickupcontainers", "schemeip", "prdescdetl",
                     "commonproceduremast", "commonproceduremast_dept", "commonproceduredetl")
        TestDb.Exec("INSERT INTO progroup (pg_code) VALUES ('PG1')")
        TestDb.Exec("INSERT INTO billcounter (ou_code, bcc_desc) VALUES ('LAB', 'LABORATORY')")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc, pg_code, ou_code, pdc_status, pdc_reqinbillscrn) VALUES " &
                    "('L01', 'HBA1C', 'PG1', 'LAB', 'Y', 'Y'), ('L02', 'LIPID PROFILE', 'PG1', 'LAB', 'Y', 'Y')")
        TestDb.Exec("INSERT INTO prodescription_multi (pd_code, mh_code, pdn_rate) VALUES ('L01', '01', 400), ('L02', '01', 600)")
        ' Each item has a hospital rate in prodescription_multi (400 and 600) and a scheme rate in
        ' schemeip (300 and 500).
        TestDb.Exec("INSERT INTO schemeip (sc_code, rc_code, pd_code, scn_iprate, sc_status, scc_mhcode) VALUES ('S1', 'R1', 'L01', 300, 'Y', '01'), ('S1', 'R1', 'L02', 500, 'Y', '01')")

        Dim items As DataTable = New EMRAppBLL().GetInvestigationItems("ALL", "D001", "S1", "R1", hospitalCode:="01", Favourite:=False)

        ' IPRATE must be each item's own scheme rate: L01 at 300 and L02 at 500, not the hospital
        ' rate and not another item's rate.
        Assert.Equal({"L01:300", "L02:500"}, items.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("PDCODE")) & ":" & CDec(r("IPRATE")).ToString("0")).ToArray())
    End Sub

    <Fact>
    Public Sub BedInfoIsTheLatestOccupiedBed()
        TestDb.StartPage()
        ' The room category, room master and package tables are emptied and left unseeded, yet a
        ' row is expected, so no join to them may drop the bed.
        TestDb.Empty("rmall", "bed", "ipadmiss", "roomcategory", "roommaster", "roomtype", "nurstation", "doctor", "admnreason", "packagemaster", "salutation")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL KUMAR')")
        TestDb.Exec("INSERT INTO admnreason (rs_code, rsc_desc) VALUES ('R1', 'FEVER')")
        TestDb.Exec("INSERT INTO nurstation (ns_code, nsc_desc) VALUES ('N1', 'WARD A')")
        TestDb.Exec("INSERT INTO roomtype (rt_code, rtc_desc) VALUES ('RT1', 'SINGLE')")
        TestDb.Exec("INSERT INTO bed (bd_code, bdc_no, ns_code, rt_code) VALUES ('B1', '101', 'N1', 'RT1'), ('B2', '102', 'N1', 'RT1')")
        TestDb.Exec("INSERT INTO ipadmiss (ip_no, pt_no, do_code, rs_code, ipd_date) VALUES ('IP1', 'P001', 'D001', 'R1', now() - interval '3 day')")
        ' B1 was occupied three days ago and B2 one day ago; only the later occupation, bed 102,
        ' should be returned.
        TestDb.Exec("INSERT INTO rmall (ip_no, bd_code, rmc_occupby, rmd_occupdate) VALUES ('IP1', 'B1', 'P', now() - interval '3 day'), ('IP1', 'B2', 'P', now() - interval '1 day')")

        Dim bed As DataTable = New EMRAppBLL().GetPatientBedInfoById("IP1")

        Assert.Equal({"102"}, bed.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("BED_NUMBER"))).ToArray())
    End Sub

    <Fact>
    Public Sub DischargeRequestsAreListedOnceEach()
        TestDb.StartPage()
        TestDb.Empty("disrequestdetl", "ipadmiss", "doctor", "speciality", "bed", "nurstation", "salutation", "patient", "dischargesummary")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name, sp_code) VALUES ('D001', 'ANIL KUMAR', '01')")
        TestDb.Exec("INSERT INTO speciality (sp_code, dp_code) VALUES ('01', '01')")
        TestDb.Exec("INSERT INTO nurstation (ns_code, nsc_alias) VALUES ('N1', 'WA')")
        TestDb.Exec("INSERT INTO bed (bd_code, bdc_no, ns_code) VALUES ('B1', '101', 'N1'), ('B2', '102', 'N1')")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname) VALUES ('P001', 'JOHN MATHEW'), ('P002', 'RAVI MENON')")
        ' Both admissions carry ipc_dicreqstatus Y, and each has a request dated now, which falls
        ' inside today's range.
        TestDb.Exec("INSERT INTO ipadmiss (ip_no, pt_no, do_code, bd_code, ptc_sex, ipc_mhcode, ipc_dicreqstatus) VALUES " &
                    "('IP1', 'P001', 'D001', 'B1', 'M', '01', 'Y'), ('IP2', 'P002', 'D001', 'B2', 'M', '01', 'Y')")
        TestDb.Exec("INSERT INTO disrequestdetl (ip_no, req_date) VALUES ('IP1', now()), ('IP2', now())")
        ' Only IP1 has a discharge summary, under its own doctor. IP9 has a summary but no
        ' admission. Neither case may add or drop a request row.
        TestDb.Exec("INSERT INTO dischargesummary (ip_no, do_code) VALUES ('IP1', 'D001'), ('IP9', 'D002')")

        Dim list As DataTable = New EMRAppBLL().GetDischargeRequestList("01", "D001", "ADMN", Date.Today.ToString("yyyy-MM-dd"), Date.Today.ToString("yyyy-MM-dd"))

        ' The codes are sorted before comparing, so the test checks membership and single
        ' occurrence, not the query's order.
        Assert.Equal({"IP1", "IP2"}, list.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("IP_NO"))).OrderBy(Function(s) s).ToArray())
    End Sub

    <Fact>
    Public Sub EquipmentOfASchemeIsListedOnceWithItsCover()
        TestDb.StartPage()
        TestDb.Empty("prodescription", "prodescription_multi", "procategory", "progroup", "schemedetl", "schemeip")
        TestDb.Exec("INSERT INTO procategory (pc_code) VALUES ('PC1')")
        TestDb.Exec("INSERT INTO progroup (pg_code, pc_code) VALUES ('PG1', 'PC1')")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc, pg_code, equipment, pdc_status) VALUES " &
                    "('E1', 'ECG MONITOR', 'PG1', 'Y', 'Y'), ('E2', 'VENTILATOR', 'PG1', 'Y', 'Y'), ('L1', 'HBA1C', 'PG1', 'N', 'Y')")
        TestDb.Exec("INSERT INTO prodescription_multi (pd_code, mh_code) VALUES ('E1', '01'), ('E2', '01'), ('L1', '01')")
        ' E1 is in both schemedetl and schemeip, and E2 is only in schemedetl. L1 is covered in
        ' schemeip but not flagged as equipment.
        TestDb.Exec("INSERT INTO schemedetl (sc_code, pd_code) VALUES ('S1', 'E1'), ('S1', 'E2')")
        TestDb.Exec("INSERT INTO schemeip (sc_code, rc_code, pd_code, sc_status, scc_mhcode) VALUES ('S1', 'R1', 'E1', 'Y', '01'), ('S1', 'R1', 'L1', 'Y', '01')")

        Dim list As DataTable = New EMRAppBLL().GetEquipmentProcedureListByProDesc("", "S1", "R1", "01")

        ' E1 appears once with INSURED Y, E2 gets N because it has no schemeip row, and L1 is left
        ' out.
        Assert.Equal({"E1:Y", "E2:N"}, list.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("PROCODE")) & ":" & CStr(r("INSURED"))).ToArray())
    End Sub

End Class
