Imports System.Collections.Generic
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' IndentAuthorizeBLL: Authorizeload lists the unapproved lines of a store's open indents with
''' their stock; saveindentauthorize approves lines (supplier, authority), flags the indent and logs
''' to APPLOG, after which the lines leave the list.
''' </summary>
Public Class IndentAuthorizeBLLTests

    <Fact>
    Public Sub ApprovedIndentLineIsWrittenAndLeavesTheList()
        TestDb.StartPage()
        TestDb.Empty("indentmast", "indentdetl", "pstmeddetl", "phameddetl", "meddesc", "outlet", "supplier", "applog")
        TestDb.Exec("INSERT INTO indentmast (inc_slno, in_no, ind_date, ou_code, st_code, us_code, inc_cancel) VALUES " &
                    "('I1', 'IN/1', $1, 'O1', 'S1', 'ADMN', 'N'), ('I2', 'IN/2', $1, 'O1', 'S1', 'ADMN', 'Y')", Date.Today)
        TestDb.Exec("INSERT INTO indentdetl (inc_slno, it_code, itn_slno, inn_qty, su_code, inc_mark) VALUES " &
                    "('I1', 'M1', 1, 20, 'SU1', 'N'), ('I1', 'M2', 2, 5, 'SU1', NULL), ('I2', 'M1', 1, 7, 'SU1', 'N')")
        TestDb.Exec("INSERT INTO pstmeddetl (st_code, it_code, itn_qoh) VALUES ('S1', 'M1', 12), ('S1', 'M2', 0)")
        TestDb.Exec("INSERT INTO phameddetl (phc_mhcode, it_code, itn_qoh, itn_losse) VALUES ('01', 'M1', 3, 0)")
        TestDb.Exec("INSERT INTO meddesc (it_code, itc_desc, itc_breakable) VALUES ('M1', 'PARACETAMOL 500', 'N'), ('M2', 'AMOXICILLIN 250', 'N')")
        TestDb.Exec("INSERT INTO outlet (ou_code, ouc_desc) VALUES ('O1', 'WARD 1')")
        TestDb.Exec("INSERT INTO supplier (su_code, suc_name) VALUES ('SU1', 'ALPHA PHARMA'), ('SU2', 'BETA DRUGS')")

        Dim before As DataTable = New IndentAuthorizeBLL().Authorizeload("S1")

        Assert.Equal({"M2", "M1"}, before.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("IT_CODE"))).ToArray())
        Assert.Equal("PARACETAMOL 500", before.Rows(1)("ITC_DESC"))
        Assert.Equal("WARD 1", before.Rows(1)("OUC_DESC"))
        Assert.Equal("ALPHA PHARMA", before.Rows(1)("SUC_NAME"))
        Assert.Equal(15D, CDec(before.Rows(1)("ITN_QOH")))

        Dim saved = New IndentAuthorizeBLL().saveindentauthorize(New List(Of IndentAuthorizeDto) From {
            New IndentAuthorizeDto With {.incslno = "I1", .itcode = "M1", .itnslno = "1", .inno = "IN/1", .apddocdate = Date.Today,
                .dacode = "DA1", .sucode = "SU2", .supbefore = "ALPHA PHARMA", .supafter = "BETA DRUGS", .itemname = "PARACETAMOL 500",
                .uscode = "ADMN", .crtuscode = "ADMN", .mhcode = "01", .apcmachine = "PC1", .apcosuser = "nurse"}})
        Dim after As DataTable = New IndentAuthorizeBLL().Authorizeload("S1")

        Assert.True(saved)
        Assert.Equal({"M2"}, after.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("IT_CODE"))).ToArray())
        Dim line = TestDb.Rows("SELECT inc_mark, da_code, su_code FROM indentdetl WHERE inc_slno = 'I1' AND it_code = 'M1'").Rows(0)
        Assert.Equal({"Y", "DA1", "SU2"}, line.ItemArray.Cast(Of Object).Select(Function(v) CStr(v)).ToArray())
        Assert.Equal("Y", TestDb.Rows("SELECT inc_mark FROM indentmast WHERE inc_slno = 'I1'").Rows(0)(0))
        Dim log = TestDb.Rows("SELECT apc_type, apc_after FROM applog WHERE apc_docno = 'IN/1'").Rows(0)
        Assert.Equal("INDENT AUTHORIZATION", log("apc_type"))
        Assert.Equal("Item : PARACETAMOL 500 Supplier:  BETA DRUGS", log("apc_after"))
    End Sub

End Class
