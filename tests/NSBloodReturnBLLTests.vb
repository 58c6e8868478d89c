' Covers the blood-return flow: the print header of a request's patient, the bags issued for a
' request, the return of a bag, and a patient's crossmatched requests. Each test empties its
' tables and seeds only the rows the joins need. The return test reads the bag list before and
' after saving, which shows the save is what takes a bag off the list.
Imports System.Data
Imports System.Linq
Imports System.Collections.Generic
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' NSBloodReturnBLL: the bags issued against a patient's blood request are listed; returning one
''' writes BLOODBAGRETMAST (next serial) and BLOODBAGRETDETL, marks the stock bag returned and the
''' crossmatch no longer issued, so it leaves the list.
''' GetIssuedRequests lists a patient's crossmatched requests with their components joined.
''' </summary>
Public Class NSBloodReturnBLLTests

    <Fact>
    Public Sub PrintHeaderGivesTheAgeInYearsMonthsAndDays()
        TestDb.StartPage()
        ' The header needs the patient row for name, sex and the three age parts, and the
        ' admission and bed rows for BDC_NO 101.
        TestDb.Empty("bloodrequesthdr", "patient", "ipadmiss", "bed")
        TestDb.Exec("INSERT INTO bloodrequesthdr (br_code, br_patientid, mh_code) VALUES ('BR1', 'P0001', '01')")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname, ptc_sex, ptn_yearage, ptn_monthage, ptn_dayage) VALUES ('P0001', 'JOHN MATHEW', 'M', 34, 2, 5)")
        TestDb.Exec("INSERT INTO ipadmiss (pt_no, ip_no, bd_code) VALUES ('P0001', 'IP1', 'B1')")
        TestDb.Exec("INSERT INTO bed (bd_code, bdc_no) VALUES ('B1', '101')")

        Dim header As DataTable = New NSBloodReturnBLL().GetBloodReturnPatientData("BR1", "01")

        ' The age is built from the stored parts 34, 2 and 5. The exact spacing, including the
        ' padded day and the trailing space, is part of the expected text.
        Assert.Equal("34 Y / 2 M /  5  D ", header.Rows(0)("AGE"))
        Assert.Equal("101", header.Rows(0)("BDC_NO"))
    End Sub

    <Fact>
    Public Sub IssuedBagIsReturned()
        TestDb.StartPage()
        TestDb.Empty("bloodrequesthdr", "bloodrequestdtl", "bloodbankcrossmatch", "bloodcomponent", "bloodrbctypes", "bloodcomponentstockdetail", "bloodbagretmast", "bloodbagretdetl")
        TestDb.Exec("INSERT INTO bloodrequesthdr (br_code, br_patientid, mh_code) VALUES ('BR1', 'P0001', '01')")
        TestDb.Exec("INSERT INTO bloodrequestdtl (brd_brcode, brd_component, brd_pints, brd_type) VALUES ('BR1', 'PRBC', 2, 'LR')")
        TestDb.Exec("INSERT INTO bloodcomponent (bc_code, bcc_alias) VALUES ('PRBC', 'PRBC')")
        TestDb.Exec("INSERT INTO bloodrbctypes (brt_typecode, brt_typename) VALUES ('LR', 'LEUCOREDUCED')")
        ' Both bags are crossmatched with issue flag T, and both are in stock with status Y, so
        ' both are listed before the return.
        TestDb.Exec("INSERT INTO bloodbankcrossmatch (bbcm_requestcode, bbcm_componentcode, bbcm_bagno, bbcm_issue) VALUES ('BR1', 'PRBC', 'BAG1', 'T'), ('BR1', 'PRBC', 'BAG2', 'T')")
        TestDb.Exec("INSERT INTO bloodcomponentstockdetail (bcsd_finalbagno, bcsd_issuedstatus) VALUES ('BAG1', 'Y'), ('BAG2', 'Y')")

        Dim issued As DataTable = New NSBloodReturnBLL().GetReturnBags("P0001", "BR1", "01")

        Assert.Equal({"BAG1", "BAG2"}, issued.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("BBCM_BAGNO"))).OrderBy(Function(s) s).ToArray())
        ' The label joins the component alias PRBC with the RBC type name found through brd_type
        ' LR, giving PRBC (LEUCOREDUCED).
        Assert.Equal("PRBC (LEUCOREDUCED)", issued.Rows(0)("COMPONENT"))

        ' A return is a list of DTOs, one per bag. Status U with remarks NOT USED and zero wastage
        ' marks BAG1 as returned unused.
        Dim returned = New NSBloodReturnBLL().SaveBloodReturn(New List(Of BloodReturnDto) From {New BloodReturnDto With {
            .BR_CODE = "BR1", .BRD_RETURNDATE = New DateTime(2024, 3, 5), .BRD_EDDATE = New DateTime(2024, 3, 5), .US_CODE = "ADMN", .MH_CODE = "01",
            .BCSD_FINALBAGNO = "BAG1", .BRC_STATUS = "U", .BRC_REMARKS = "NOT USED", .BRN_WASTAGEQTY = 0}})

        Assert.True(returned)
        Assert.Equal({"BAG2"}, New NSBloodReturnBLL().GetReturnBags("P0001", "BR1", "01").Rows.Cast(Of DataRow).Select(Function(r) CStr(r("BBCM_BAGNO"))).ToArray())
        ' The return serial is the current year followed by 01000001 for the first return of
        ' hospital 01. Because it is built from Date.Now, it matches the year the save runs in.
        Dim serial = Date.Now.Year & "01000001"
        Assert.Equal(New DateTime(2024, 3, 5), TestDb.Rows("SELECT brd_returndate FROM bloodbagretmast WHERE brc_slno = $1 AND br_code = 'BR1'", serial).Rows(0)(0))
        Assert.Equal("NOT USED", TestDb.Rows("SELECT brc_remarks FROM bloodbagretdetl WHERE brc_slno = $1 AND bcsd_finalbagno = 'BAG1'", serial).Rows(0)(0))
        ' BAG1's stock status moves from Y to R. BAG2 stays issued, as the list read above
        ' confirms.
        Assert.Equal("R", TestDb.Rows("SELECT bcsd_issuedstatus FROM bloodcomponentstockdetail WHERE bcsd_finalbagno = 'BAG1'").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub IssuedRequestListsItsComponentsJoined()
        TestDb.StartPage()
        TestDb.Empty("bloodrequesthdr", "bloodrequestdtl", "bloodcomponent", "bloodrbctypes", "patient", "doctor", "admnreason")
        ' Requests 7 and 9 are crossmatched with Y. Request 8 has a null crossmatch flag, so it
        ' must not be listed.
        TestDb.Exec("INSERT INTO bloodrequesthdr (br_code, br_patientid, mh_code, br_crossmatch, br_requesteddoctor, br_indication) VALUES " &
                    "('7', 'P0001', '01', 'Y', 'D001', 'R1'), ('9', 'P0001', '01', 'Y', 'D001', 'R1'), ('8', 'P0001', '01', NULL, 'D001', 'R1')")
        TestDb.Exec("INSERT INTO bloodrequestdtl (brd_brcode, brd_component, brd_pints, brd_type) VALUES ('9', 'R001', 2, 'LR'), ('9', 'F001', 1, NULL), ('7', 'F001', 3, NULL), ('8', 'F001', 1, NULL)")
        TestDb.Exec("INSERT INTO bloodcomponent (bc_code, bcc_componentname) VALUES ('R001', 'PRBC'), ('F001', 'FFP')")
        TestDb.Exec("INSERT INTO bloodrbctypes (brt_typecode, brt_typename) VALUES ('LR', 'LEUCOREDUCED')")
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname) VALUES ('P0001', 'ASHA')")
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('D001', 'ANIL')")
        TestDb.Exec("INSERT INTO admnreason (rs_code, rsc_desc) VALUES ('R1', 'ANAEMIA')")

        Dim requests As DataTable = New NSBloodReturnBLL().GetIssuedRequests("P0001", "01")

        ' Requests come higher code first, 9 before 7.
        Assert.Equal({"9", "7"}, requests.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("RequestCode"))).ToArray())
        ' Each component reads as its name, the RBC type in brackets when brd_type is set, the
        ' literal -nbsp- and the pints. The parts are joined by commas, and the test sorts them,
        ' so it does not depend on their order.
        Assert.Equal({"FFP-nbsp-1", "PRBC(LEUCOREDUCED)-nbsp-2"}, CStr(requests.Rows(0)("RequstedComponents")).Split(","c).OrderBy(Function(c) c).ToArray())
        Assert.Equal("FFP-nbsp-3", requests.Rows(1)("RequstedComponents"))
    End Sub

End Class
