' Two tests seed a package, its tests and a consultation through TestDb, then read them back with
' InvestigationPackageBLL.LoadInvestigations: one after writing packageinvgst directly, one after
' Save. Qty is compared as text and Value as a Double. The second test also checks the request
' rows and the consultation comment that Save writes.
Imports System.Collections.Generic
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' InvestigationPackageBLL.Save: the tests of a health-check package ordered in a consultation are
''' written (PACKAGEINVGST) and, when sent, raised as one request per package (PATPROCDREQMST/DET);
''' LoadInvestigations reads them back with the package, its quantities, the request number and
''' the line's remark.
''' </summary>
Public Class InvestigationPackageBLLTests

    ''' <summary>
    ''' Visit V1 is on scheme SC1, whose package quantity for LFT is 2 against 3 in the plain
    ''' package detail; the expected Value 400 is 2 × 200, where the plain quantity would give 600.
    ''' </summary>
    <Fact>
    Public Sub ValueOfAPackageTestIsTheSchemeQuantityShownTimesTheRate()
        TestDb.StartPage()
        TestDb.Empty("visitmast", "packageinvgst", "patprocdreqmst", "patprocdreqdet", "insprocreqmst", "insprocreqdetl", "prodescription", "packagemaster", "packagedetail_op", "packagedetail_scheme")
        TestDb.Exec("INSERT INTO visitmast (vsc_slno, pt_no, vsd_date, vsc_slnouniq, sc_code) VALUES ('V1', 'P1', $1, 'VU1', 'SC1')", Date.Today)
        TestDb.Exec("INSERT INTO packagemaster (pk_code, pkc_desc, pkc_status) VALUES ('PK1', 'MASTER HEALTH CHECK', 'Y')")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc) VALUES ('LFT', 'LIVER FUNCTION TEST')")
        TestDb.Exec("INSERT INTO packagedetail_op (pk_code, pd_code, pkn_qty, pkn_rate) VALUES ('PK1', 'LFT', 3, 200)")
        TestDb.Exec("INSERT INTO packagedetail_scheme (pk_code, pd_code, sc_code, pkn_qty) VALUES ('PK1', 'LFT', 'SC1', 2)")
        ' The order row is written directly, so only the read path is tested.
        TestDb.Exec("INSERT INTO packageinvgst (opn_key, vsc_slno, pk_code, pt_no, pd_code, rate, vsn_order, do_code, oucode1) VALUES (88, 'V1', 'PK1', 'P1', 'LFT', 200, 1, 'DR1', 'LAB1')")

        Dim lft = CType(New InvestigationPackageBLL().LoadInvestigations(88), DataTable).Rows.Cast(Of DataRow).Single()

        Assert.Equal("2", lft("Qty"))
        Assert.Equal(400.0, lft("Value"))
    End Sub

    ''' <summary>
    ''' Two tests of package PK1 are saved and sent together; both must share one request number,
    ''' and the request's ou_code must be CL9.
    ''' </summary>
    <Fact>
    Public Sub SentPackageIsWrittenWithOneRequestAndReadBack()
        TestDb.StartPage()
        TestDb.Empty("visitmast", "visitdetl", "visitreqmast", "oppatientconsult", "doctor", "users", "salutation", "clinicalparam", "outlet", "packageinvgst",
                     "patprocdreqmst", "patprocdreqdet", "insprocreqmst", "insprocreqdetl", "prodescription", "packagemaster", "packagedetail_op", "packagedetail_scheme")
        TestDb.Exec("INSERT INTO visitmast (vs_no, vsc_slno, pt_no, vsd_date, vsc_slnouniq) VALUES ('1', 'V1', 'P1', $1, 'VU1')", Date.Today)
        TestDb.Exec("INSERT INTO visitdetl (vsc_slno, do_code, vsd_date, mh_code) VALUES ('V1', 'DR1', $1, '01')", Date.Today)
        TestDb.Exec("INSERT INTO doctor (do_code, doc_name) VALUES ('DR1', 'MEERA NAIR')")
        TestDb.Exec("INSERT INTO oppatientconsult (opn_key, vsc_slno, do_code, opc_mhcode) VALUES (77, 'V1', 'DR1', '01')")
        ' No clinicalparam row is seeded here; the request is expected to take CL9 from this
        ' outlet row.
        TestDb.Exec("INSERT INTO outlet (ou_code, ouc_desc) VALUES ('CL9', 'CLINICAL')")
        TestDb.Exec("INSERT INTO packagemaster (pk_code, pkc_desc, pkc_status) VALUES ('PK1', 'MASTER HEALTH CHECK', 'Y')")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pdc_desc, cpt_code) VALUES ('CBC', 'COMPLETE BLOOD COUNT', '85025'), ('LFT', 'LIVER FUNCTION TEST', '80076')")
        TestDb.Exec("INSERT INTO packagedetail_op (pk_code, pd_code, pkn_qty, pkn_rate) VALUES ('PK1', 'CBC', 1, 300), ('PK1', 'LFT', 2, 450)")
        Dim items As New List(Of InvestigationPackageDTO) From {
            New InvestigationPackageDTO With {.PackageCode = "PK1", .ProcedureCode = "CBC", .ItemSlno = 1, .Rate = 300, .ApprovedQuantity = 1, .OutletCode = "LAB1", .BillOutlet = "LAB1"},
            New InvestigationPackageDTO With {.PackageCode = "PK1", .ProcedureCode = "LFT", .ItemSlno = 2, .Rate = 450, .ApprovedQuantity = 2, .OutletCode = "LAB1", .BillOutlet = "LAB1", .Remarks = "FASTING SAMPLE"}}
        Dim consult As New OpConsultDto With {.VisitSlNo = "V1", .PatientNo = "P1", .DoctorCode = "DR1", .Priority = "L"}

        ' The fourth argument is expected later as opc_drcomments of consultation 77.
        Assert.True(New InvestigationPackageBLL().Save(items, consult, True, "ANNUAL CHECK", "01"))

        Dim found As DataTable = New InvestigationPackageBLL().LoadInvestigations(77)
        Dim prSlno = Date.Today.Year & "000001"
        ' Rows come back as CBC then LFT, matching ItemSlno 1 and 2.
        Assert.Equal({"CBC", "LFT"}, found.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("PdCode"))).ToArray())
        Dim lft = found.Rows(1)
        Assert.Equal("MASTER HEALTH CHECK", lft("pkgDesc"))
        Assert.Equal("2", lft("Qty"))
        Assert.Equal("2", lft("ApprQty"))
        ' LFT's Value is ApprovedQuantity 2 × rate 450 = 900.
        Assert.Equal(900.0, lft("Value"))
        Assert.Equal(prSlno, lft("PRSlno"))
        Assert.Equal("FASTING SAMPLE", lft("Remarks"))
        ' CBC carries the same PRSlno as LFT, so one request covers the whole package.
        Assert.Equal(prSlno, found.Rows(0)("PRSlno"))
        Assert.Equal(1L, TestDb.Rows("SELECT count(*) FROM patprocdreqmst WHERE pk_code = 'PK1' AND ou_code = 'CL9'").Rows(0)(0))
        Assert.Equal("ANNUAL CHECK", TestDb.Rows("SELECT opc_drcomments FROM oppatientconsult WHERE opn_key = 77").Rows(0)(0))
    End Sub

End Class
