' Tests IndentAuthorizeBLL against a live database seeded with literal SQL through TestDb,
' checking the returned DataTables and the rows left behind. The first test loads the
' authorisation list, approves one line and loads again, so the second load shows what the save
' changed. The other tests call PutIndentLine first, because it empties and reseeds the indent,
' store and item tables. Each then adds only the pharmacy stock, offer tax or concurrent session
' it is about.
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
        ' Every table the load and the save touch is emptied, so the single APPLOG row read at the
        ' end comes from this save alone.
        TestDb.Empty("indentmast", "indentdetl", "pstmeddetl", "phameddetl", "meddesc", "outlet", "supplier", "applog")
        ' I2 is a cancelled indent (inc_cancel 'Y') at the same store; its M1 line is not among
        ' the rows the lists are expected to hold.
        TestDb.Exec("INSERT INTO indentmast (inc_slno, in_no, ind_date, ou_code, st_code, us_code, inc_cancel) VALUES " &
                    "('I1', 'IN/1', $1, 'O1', 'S1', 'ADMN', 'N'), ('I2', 'IN/2', $1, 'O1', 'S1', 'ADMN', 'Y')", Date.Today)
        ' M1 of I1 is marked 'N' and M2 has a NULL mark, and both are expected in the first load,
        ' so a NULL mark counts as not yet approved.
        TestDb.Exec("INSERT INTO indentdetl (inc_slno, it_code, itn_slno, inn_qty, su_code, inc_mark) VALUES " &
                    "('I1', 'M1', 1, 20, 'SU1', 'N'), ('I1', 'M2', 2, 5, 'SU1', NULL), ('I2', 'M1', 1, 7, 'SU1', 'N')")
        TestDb.Exec("INSERT INTO pstmeddetl (st_code, it_code, itn_qoh) VALUES ('S1', 'M1', 12), ('S1', 'M2', 0)")
        ' Pharmacy stock of M1 under hospital '01' is 3, so the expected ITN_QOH of 15 is the
        ' store's 12 plus this 3.
        TestDb.Exec("INSERT INTO phameddetl (phc_mhcode, it_code, itn_qoh, itn_losse) VALUES ('01', 'M1', 3, 0)")
        TestDb.Exec("INSERT INTO meddesc (it_code, itc_desc, itc_breakable) VALUES ('M1', 'PARACETAMOL 500', 'N'), ('M2', 'AMOXICILLIN 250', 'N')")
        TestDb.Exec("INSERT INTO outlet (ou_code, ouc_desc) VALUES ('O1', 'WARD 1')")
        TestDb.Exec("INSERT INTO supplier (su_code, suc_name) VALUES ('SU1', 'ALPHA PHARMA'), ('SU2', 'BETA DRUGS')")

        Dim before As DataTable = New IndentAuthorizeBLL().Authorizeload("S1")

        ' The list is expected as M2 before M1, not in itn_slno order, so before.Rows(1) in the
        ' asserts that follow is the M1 line.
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
        ' The approved line is marked 'Y' with authority DA1 and supplier SU2, and that mark is
        ' what drops it from the second load.
        Dim line = TestDb.Rows("SELECT inc_mark, da_code, su_code FROM indentdetl WHERE inc_slno = 'I1' AND it_code = 'M1'").Rows(0)
        Assert.Equal({"Y", "DA1", "SU2"}, line.ItemArray.Cast(Of Object).Select(Function(v) CStr(v)).ToArray())
        ' The indent header is expected marked 'Y' even though its M2 line is still unapproved and
        ' still listed.
        Assert.Equal("Y", TestDb.Rows("SELECT inc_mark FROM indentmast WHERE inc_slno = 'I1'").Rows(0)(0))
        Dim log = TestDb.Rows("SELECT apc_type, apc_after FROM applog WHERE apc_docno = 'IN/1'").Rows(0)
        Assert.Equal("INDENT AUTHORIZATION", log("apc_type"))
        ' Matched exactly: the item name after 'Item : ', then 'Supplier:' followed by two spaces
        ' and the new supplier's name.
        Assert.Equal("Item : PARACETAMOL 500 Supplier:  BETA DRUGS", log("apc_after"))
    End Sub

    ''' <summary>
    ''' One open indent line of item M1 at store S1 (store QOH 12) whose supplier SU1 is the one of the
    ''' item's offer, with the tables the authorization reads emptied.
    ''' </summary>
    Private Shared Sub PutIndentLine(ByVal breakable As String, ByVal breakQty As Integer)
        TestDb.StartPage()
        TestDb.Empty("indentmast", "indentdetl", "pstmeddetl", "pstmedstock", "phameddetl", "phamedstock", "pharmacy", "meddesc", "itemofferdetl", "tax", "purdetl", "doctor", "medgencomb", "medmanuf")
        TestDb.Exec("INSERT INTO indentmast (inc_slno, in_no, ind_date, ou_code, st_code, us_code, inc_cancel) VALUES ('I1', 'IN/1', $1, 'O1', 'S1', 'ADMN', 'N')", Date.Today)
        TestDb.Exec("INSERT INTO indentdetl (inc_slno, it_code, itn_slno, inn_qty, inn_rate, su_code, st_code, inc_mark, ind_date) VALUES ('I1', 'M1', 1, 20, 4, 'SU1', 'S1', 'N', $1)", Date.Today)
        TestDb.Exec("INSERT INTO pstmeddetl (st_code, it_code, itn_qoh) VALUES ('S1', 'M1', 12)")
        ' The breakable flag and break quantity come from the caller; the item's own tax is always
        ' T5, which the offer-tax test expects to be overridden.
        TestDb.Exec("INSERT INTO meddesc (it_code, itc_desc, itc_breakable, itn_breakqty, tx_code) VALUES ('M1', 'PARACETAMOL 500', $1, $2, 'T5')", breakable, breakQty)
    End Sub

    <Fact>
    Public Sub PharmacyStockOfABreakableItemAtTwoOutletsCarriesItsLooseUnitsIntoPacks()
        ' 1 strip and 6 loose tablets (strips of 10) at each of two outlets: 3 strips and 2 tablets.
        PutIndentLine("Y", 10)
        ' Each outlet holds 1 pack and 6 loose units in both the summary and the batch table. With
        ' a break quantity of 10, the 12 loose units carry into one more pack.
        TestDb.Exec("INSERT INTO phameddetl (phc_mhcode, ou_code, it_code, itn_qoh, itn_losse) VALUES ('01', 'O1', 'M1', 1, 6), ('01', 'O2', 'M1', 1, 6)")
        TestDb.Exec("INSERT INTO phamedstock (phc_mhcode, ou_code, it_code, itn_qty, itn_loose) VALUES ('01', 'O1', 'M1', 1, 6), ('01', 'O2', 'M1', 1, 6)")
        TestDb.Exec("INSERT INTO pharmacy (ou_code) VALUES ('O1'), ('O2')")
        Dim bll As New IndentAuthorizeBLL()

        ' The store's 12 plus the pharmacy's 3 packs and 2 loose units gives 15.2.
        Assert.Equal(15.2D, CDec(bll.Authorizeload("S1").Rows(0)("ITN_QOH")))
        ' The indent-preparation and PO-request views show only the pharmacy part, written as
        ' packs, a point and loose units, so both read 3.2.
        Assert.Equal("3.2", CStr(bll.GetIndentPreparationDetailsForAuth("I1").Rows(0)("LOC_STOCK")))
        Assert.Equal("3.2", CStr(bll.GetPORequestData("S1", Date.Today, Date.Today).Rows(0)("LOC_STOCK")))
    End Sub

    <Fact>
    Public Sub OfferTaxOfTheLineSupplierIsTakenOverTheItemTax()
        PutIndentLine("N", 0)
        ' The offer matches the line on item M1, supplier SU1 and hospital '01'. Its tax T12
        ' differs from the item's T5 on every column asserted below.
        TestDb.Exec("INSERT INTO itemofferdetl (it_code, su_code, mh_code, tx_code) VALUES ('M1', 'SU1', '01', 'T12')")
        TestDb.Exec("INSERT INTO tax (tx_code, txn_mrpper, txn_purper, txc_freeqtytax) VALUES ('T5', 5, 5, 'N'), ('T12', 12, 12, 'Y')")

        Dim line As DataRow = New IndentAuthorizeBLL().GetIndentPreparationDetailsForAuth("I1").Rows(0)

        ' All four fields must come from T12 (12, 12, 'Y'); T5's values (5, 5, 'N') would mean the
        ' item's own tax was used.
        Assert.Equal({"T12", "12", "12", "Y"}, {CStr(line("TX_CODE")), CStr(CDec(line("TXN_MRPPER"))), CStr(CDec(line("TXN_PURPER"))), CStr(line("TXC_FREEQTYTAX"))})
    End Sub

    <Fact>
    Public Sub QuotationLinkedWhileAnotherUserSplitsALineOfTheSameIndentTakesTheNextLineNumber()
        PutIndentLine("N", 0)
        TestDb.Empty("orderprep")
        ' Another user linking a quotation to the same indent holds its header, adds line 2 and
        ' commits a moment later.
        Using other As New Npgsql.NpgsqlConnection(System.Configuration.ConfigurationManager.AppSettings("ConnString"))
            other.Open()
            Dim adding = other.BeginTransaction()
            ' FOR UPDATE locks the I1 header row, so any other session that locks the same row
            ' waits until the commit.
            Call New Npgsql.NpgsqlCommand("SELECT inc_slno FROM indentmast WHERE inc_slno = 'I1' FOR UPDATE", other, adding).ExecuteNonQuery()
            Call New Npgsql.NpgsqlCommand("INSERT INTO indentdetl (inc_slno, it_code, itn_slno, inn_qty, st_code, inc_mark) VALUES ('I1', 'M2', 2, 5, 'S1', 'Y')", other, adding).ExecuteNonQuery()
            ' The commit comes about 1.5 seconds later on a pool thread, so the save below runs
            ' while the header is still locked.
            Dim commitLater = System.Threading.Tasks.Task.Run(Sub()
                                                                  System.Threading.Thread.Sleep(1500)
                                                                  adding.Commit()
                                                              End Sub)
            Assert.True(New IndentAuthorizeBLL().SaveQuotationLinkingHospitalData(New List(Of StoreQuotationLinking) From {
                New StoreQuotationLinking With {.INC_SLNO = "I1", .IT_CODE = "M1", .ITN_SLNO = 1, .QU_NO = "Q1", .SU_CODE = "SU1", .INN_RATE = 4,
                    .StCode = "S1", .ORC_MHCODE = "01", .OR_DATE = Date.Today, .IndDate = Date.Today, .OrderQty = 20, .InnQty = 15}}))
            ' Waiting ensures the commit has finished before End Using disposes the connection.
            commitLater.Wait()
        End Using

        ' The new M1 line must be number 3, because 2 belongs to the other user's line; 3 only
        ' comes out if the number is read after that commit is visible.
        Assert.Equal({"1 M1", "2 M2", "3 M1"}, TestDb.Rows("SELECT itn_slno || ' ' || it_code FROM indentdetl ORDER BY itn_slno, it_code").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray())
    End Sub

End Class
