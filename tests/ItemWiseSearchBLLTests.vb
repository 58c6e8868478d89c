' Builds the item masters (category, group, maker, type, tax, unit) and the per-store rows, then
' reads them through ItemWiseSearchBLL. Both the single-item lookup and the store search return
' names in title case even though the masters hold upper case. The search takes a store code plus
' a SQL fragment that begins with " AND". An empty fragment lists everything the store qualifies
' for, and the fragment narrows that list without changing the columns.
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' ItemWiseSearchBLL.ItemWiseSearch: the store's item lookup lists the active stockable items the
''' store keeps (MEDSTORE), by name, with category, group, maker, unit and the store's stock;
''' the page's filter narrows it.
''' </summary>
Public Class ItemWiseSearchBLLTests

    <Fact>
    Public Sub ItemWithoutGenericOrUnitHasItsDetails()
        TestDb.StartPage()
        ' Only the tables this lookup reads are emptied, so the item can be found without stock,
        ' store or margin rows. It also has no generic combination and no unit.
        TestDb.Empty("meddesc", "medcategory", "medgroup", "medgencomb", "medmanuf", "medtype", "tax", "uom")
        TestDb.Exec("INSERT INTO medcategory (mc_code, mcc_desc, mcc_stockable) VALUES ('C1', 'TABLETS', 'Y')")
        TestDb.Exec("INSERT INTO medgroup (mg_code, mgc_desc) VALUES ('G1', 'ANALGESICS')")
        TestDb.Exec("INSERT INTO medmanuf (mf_code, mfc_desc) VALUES ('F1', 'CIPLA')")
        TestDb.Exec("INSERT INTO medtype (mt_code, mtc_desc) VALUES ('T1', 'ORAL')")
        TestDb.Exec("INSERT INTO tax (tx_code) VALUES ('X1')")
        ' The row sets a type but no unit code, which is what the test name refers to.
        TestDb.Exec("INSERT INTO meddesc (it_code, itc_desc, mc_code, mg_code, mf_code, mt_code, tx_code, itc_status, itn_mrp) VALUES ('M1', 'PARACETAMOL 500', 'C1', 'G1', 'F1', 'T1', 'X1', 'Y', 2)")

        Dim details = New ItemWiseSearchBLL().GetManfacturingDetailsWithItemCode("M1").Rows.Cast(Of DataRow).Single()

        ' The lookup gives back title case, so "PARACETAMOL 500" comes out as "Paracetamol 500".
        Assert.Equal("Paracetamol 500", details("ITC_DESC"))
        Assert.Equal("Cipla", details("MFC_DESC"))
    End Sub

    <Fact>
    Public Sub ListsTheStoresActiveStockableItemsWithStock()
        TestDb.StartPage()
        TestDb.Empty("meddesc", "medcategory", "medgroup", "medgencomb", "medmanuf", "pstmeddetl", "tax", "uom", "medstore", "pratewiseitemmargin")
        ' C2 is not stockable, so items in it, like M4, must not be listed even when the store
        ' holds them.
        TestDb.Exec("INSERT INTO medcategory (mc_code, mcc_desc, mcc_stockable) VALUES ('C1', 'TABLETS', 'Y'), ('C2', 'SERVICES', 'N')")
        TestDb.Exec("INSERT INTO medgroup (mg_code, mgc_desc) VALUES ('G1', 'ANALGESICS')")
        TestDb.Exec("INSERT INTO medmanuf (mf_code, mfc_desc) VALUES ('F1', 'CIPLA')")
        TestDb.Exec("INSERT INTO tax (tx_code) VALUES ('T1')")
        TestDb.Exec("INSERT INTO uom (un_code, unc_desc, unc_alias) VALUES ('U1', 'NUMBERS', 'NOS')")
        TestDb.Exec("INSERT INTO meddesc (it_code, itc_desc, mc_code, mg_code, mf_code, tx_code, un_code, itc_status, itn_lprate) VALUES " &
                    "('M1', 'PARACETAMOL 500', 'C1', 'G1', 'F1', 'T1', 'U1', 'Y', 1.2), ('M2', 'ASPIRIN 75', 'C1', 'G1', 'F1', 'T1', 'U1', 'Y', 0.5), " &
                    "('M3', 'OLD SYRUP', 'C1', 'G1', 'F1', 'T1', 'U1', 'N', 1), ('M4', 'DRESSING', 'C2', 'G1', 'F1', 'T1', 'U1', 'Y', 1), ('M5', 'IBUPROFEN', 'C1', 'G1', 'F1', 'T1', 'U1', 'Y', 1)")
        ' M5 is active and stockable but belongs only to store S2, so a search of S1 must leave it
        ' out.
        TestDb.Exec("INSERT INTO medstore (st_code, it_code) VALUES ('S1', 'M1'), ('S1', 'M2'), ('S1', 'M3'), ('S1', 'M4'), ('S2', 'M5')")
        ' The stock of M2 is in S2, not S1, so M2 is listed for S1 but with no stock value.
        TestDb.Exec("INSERT INTO pstmeddetl (st_code, it_code, itn_qoh) VALUES ('S1', 'M1', 240), ('S2', 'M2', 99)")

        Dim items As DataTable = New ItemWiseSearchBLL().ItemWiseSearch("", "S1")
        ' The filter is appended as raw SQL against the MEDDESC alias, so it has to start with a
        ' connective and a leading space.
        Dim one As DataTable = New ItemWiseSearchBLL().ItemWiseSearch(" AND MEDDESC.IT_CODE = 'M1'", "S1")

        ' Four items are in S1, and M3 and M4 are filtered out. The other two come back by name
        ' ("ASPIRIN 75" before "PARACETAMOL 500"), not by code.
        Assert.Equal({"M2", "M1"}, items.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("it_code"))).ToArray())
        Dim paracetamol = one.Rows.Cast(Of DataRow).Single()
        Assert.Equal("Paracetamol 500", paracetamol("itc_desc"))
        Assert.Equal("Tablets", paracetamol("mcc_desc"))
        Assert.Equal("Cipla", paracetamol("mfc_desc"))
        ' The unit comes back as its alias, not its description.
        Assert.Equal("NOS", paracetamol("UNC_ALIAS"))
        Assert.Equal(240D, CDec(paracetamol("ITN_QOH")))
        ' Row 0 is M2. Its only stock row is in store S2, so the S1 search returns a null quantity
        ' for it instead of dropping the item.
        Assert.True(IsDBNull(items.Rows(0)("ITN_QOH")))
    End Sub

End Class
