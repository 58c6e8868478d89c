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
''' </summary>
Public Class NSBloodReturnBLLTests

    <Fact>
    Public Sub IssuedBagIsReturned()
        TestDb.StartPage()
        TestDb.Empty("bloodrequesthdr", "bloodrequestdtl", "bloodbankcrossmatch", "bloodcomponent", "bloodrbctypes", "bloodcomponentstockdetail", "bloodbagretmast", "bloodbagretdetl")
        TestDb.Exec("INSERT INTO bloodrequesthdr (br_code, br_patientid, mh_code) VALUES ('BR1', 'P0001', '01')")
        TestDb.Exec("INSERT INTO bloodrequestdtl (brd_brcode, brd_component, brd_pints, brd_type) VALUES ('BR1', 'PRBC', 2, 'LR')")
        TestDb.Exec("INSERT INTO bloodcomponent (bc_code, bcc_alias) VALUES ('PRBC', 'PRBC')")
        TestDb.Exec("INSERT INTO bloodrbctypes (brt_typecode, brt_typename) VALUES ('LR', 'LEUCOREDUCED')")
        TestDb.Exec("INSERT INTO bloodbankcrossmatch (bbcm_requestcode, bbcm_componentcode, bbcm_bagno, bbcm_issue) VALUES ('BR1', 'PRBC', 'BAG1', 'T'), ('BR1', 'PRBC', 'BAG2', 'T')")
        TestDb.Exec("INSERT INTO bloodcomponentstockdetail (bcsd_finalbagno, bcsd_issuedstatus) VALUES ('BAG1', 'Y'), ('BAG2', 'Y')")

        Dim issued As DataTable = New NSBloodReturnBLL().GetReturnBags("P0001", "BR1", "01")

        Assert.Equal({"BAG1", "BAG2"}, issued.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("BBCM_BAGNO"))).OrderBy(Function(s) s).ToArray())
        Assert.Equal("PRBC (LEUCOREDUCED)", issued.Rows(0)("COMPONENT"))

        Dim returned = New NSBloodReturnBLL().SaveBloodReturn(New List(Of BloodReturnDto) From {New BloodReturnDto With {
            .BR_CODE = "BR1", .BRD_RETURNDATE = New DateTime(2024, 3, 5), .BRD_EDDATE = New DateTime(2024, 3, 5), .US_CODE = "ADMN", .MH_CODE = "01",
            .BCSD_FINALBAGNO = "BAG1", .BRC_STATUS = "U", .BRC_REMARKS = "NOT USED", .BRN_WASTAGEQTY = 0}})

        Assert.True(returned)
        Assert.Equal({"BAG2"}, New NSBloodReturnBLL().GetReturnBags("P0001", "BR1", "01").Rows.Cast(Of DataRow).Select(Function(r) CStr(r("BBCM_BAGNO"))).ToArray())
        Dim serial = Date.Now.Year & "01000001"
        Assert.Equal(New DateTime(2024, 3, 5), TestDb.Rows("SELECT brd_returndate FROM bloodbagretmast WHERE brc_slno = $1 AND br_code = 'BR1'", serial).Rows(0)(0))
        Assert.Equal("NOT USED", TestDb.Rows("SELECT brc_remarks FROM bloodbagretdetl WHERE brc_slno = $1 AND bcsd_finalbagno = 'BAG1'", serial).Rows(0)(0))
        Assert.Equal("R", TestDb.Rows("SELECT bcsd_issuedstatus FROM bloodcomponentstockdetail WHERE bcsd_finalbagno = 'BAG1'").Rows(0)(0))
    End Sub

End Class
