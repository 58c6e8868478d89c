' Each test calls TestDb.StartPage and TestDb.Empty, seeds rows with TestDb.Exec, then calls a new
' InventoryAPIBLL and asserts on the returned DataTable or count. The seed rows are built so that
' all but one fail exactly one condition, which lets a single Single() call check every filter at
' once.
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' InventoryAPIBLL: GetGRNAssetItemsList gives the asset items received on uncancelled purchases
''' (GRNs) of a hospital between two dates, with category, tax and bill; ValidateUser counts the
''' active API users with that name (any case) and token.
''' </summary>
Public Class InventoryAPIBLLTests

    <Fact>
    Public Sub ListsAssetItemsOfUncancelledPurchasesInTheRange()
        TestDb.StartPage()
        TestDb.Empty("purdetl", "purmast", "meddesc", "medcategory", "tax")
        TestDb.Exec("INSERT INTO medcategory (mc_code, mcc_desc) VALUES ('C1', 'EQUIPMENT')")
        TestDb.Exec("INSERT INTO tax (tx_code, txc_desc) VALUES ('T1', 'GST 18%')")
        ' M1 is marked 'N' in itc_assestitem, so its line on G1 must be dropped even though its
        ' purchase qualifies.
        TestDb.Exec("INSERT INTO meddesc (it_code, itc_desc, itc_alias, mc_code, itc_assestitem) VALUES " &
                    "('A1', 'INFUSION PUMP', 'IPUMP', 'C1', 'Y'), ('M1', 'GLOVES', 'GLV', 'C1', 'N')")
        ' Only G1 should pass: G2 has puc_cancel 'Y', G3 (cancel NULL) is dated 1 May outside the
        ' March range, and G4 belongs to hospital '02'; $1 and $2 bind the two dates that follow.
        TestDb.Exec("INSERT INTO purmast (puc_slno, pud_date, pud_billdate, pun_amount, puc_cancel, puc_mhcode) VALUES " &
                    "('G1', $1, $1, 118000, 'N', '01'), ('G2', $1, $1, 5900, 'Y', '01'), ('G3', $2, $2, 2000, NULL, '01'), ('G4', $1, $1, 9000, NULL, '02')",
                    New Date(2026, 3, 10), New Date(2026, 5, 1))
        TestDb.Exec("INSERT INTO purdetl (puc_slno, it_code, pdn_qty, pdn_rate, pdn_taxamt, tx_code) VALUES " &
                    "('G1', 'A1', 2, 50000, 18000, 'T1'), ('G1', 'M1', 100, 10, 180, 'T1'), ('G2', 'A1', 1, 5000, 900, 'T1'), ('G3', 'A1', 1, 2000, 0, 'T1'), ('G4', 'A1', 1, 9000, 0, 'T1')")

        ' The dates are passed day first; 10 March falls inside the range only if "31/03/2026" is
        ' read as 31 March.
        Dim items As DataTable = New InventoryAPIBLL().GetGRNAssetItemsList("01/03/2026", "31/03/2026", "01")

        Dim item = items.Rows.Cast(Of DataRow).Single()
        Assert.Equal("G1", item("PUC_SLNO"))
        Assert.Equal("INFUSION PUMP", item("ITC_DESC"))
        Assert.Equal("EQUIPMENT", item("MCC_DESC"))
        Assert.Equal("GST 18%", item("TXC_DESC"))
        Assert.Equal(2D, CDec(item("PDN_QTY")))
        ' PUN_AMOUNT is the purchase total from purmast, 118000, not the line's 2 × 50000 =
        ' 100000.
        Assert.Equal(118000D, CDec(item("PUN_AMOUNT")))
    End Sub

    <Fact>
    Public Sub OnlyAnActiveUserWithItsTokenIsValid()
        TestDb.StartPage()
        TestDb.Empty("apiusers")
        TestDb.Exec("INSERT INTO apiusers (auc_username, auc_authid, auc_status) VALUES ('AssetApp', 'TOKEN-1', 'Y'), ('OldApp', 'TOKEN-2', 'N')")

        ' The name differs in case and has a trailing space yet still counts 1, so the match
        ' ignores both.
        Assert.Equal(1L, CLng(New InventoryAPIBLL().ValidateUser("assetapp ", "TOKEN-1")))
        ' TOKEN-2 belongs to OldApp, so it fails for assetapp; OldApp with its own token still
        ' gives 0 because its auc_status is 'N'.
        Assert.Equal(0L, CLng(New InventoryAPIBLL().ValidateUser("assetapp", "TOKEN-2")))
        Assert.Equal(0L, CLng(New InventoryAPIBLL().ValidateUser("oldapp", "TOKEN-2")))
    End Sub

End Class
