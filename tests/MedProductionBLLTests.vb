' Covers MedProductionBLL's save paths and its two ingredient allocators. Save writes a production
' master and its detail rows, taking pack, MRP and tax from the product master; SaveReturn writes
' a consumption master and splits the items between consumption and reusable detail.
' GetProductIngredients draws on outlet stock and GetSubItemsForKit on one production's batches;
' each multiplies the recipe quantity by the requested count. Shortages are returned through a
' message string the caller passes in.
Imports System.Data
Imports System.Linq
Imports System.Collections.Generic
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' MedProductionBLL: a production is saved as one PRODUCTIONMAST row (next GEN_MEDPRODUCTION
''' serial and outlet product number, pack/strip/tax from the product's MEDDESC row) with a
''' PRODUCTIONDETL row per ingredient batch; the ingredients of a recipe are allocated from the
''' outlet's stock, latest expiry first, and an ingredient without enough stock is reported. A return
''' is posted as a department consumption (DEPTCONSUMPTIONMAST under GEN_CONSUMPTIONSLNO) with its
''' items, the returnable ones apart.
''' </summary>
Public Class MedProductionBLLTests

    <Fact>
    Public Sub ProductionIsSavedWithItsIngredients()
        TestDb.StartPage()
        TestDb.Empty("productionmast", "productiondetl", "meddesc")
        TestDb.Exec("INSERT INTO meddesc (it_code, itc_desc, itn_pack, itn_strip, itn_originalmrp, tx_code) VALUES ('KIT01', 'DRESSING KIT', 10, 1, 55, 'T5')")
        ' The DTO's Mrp of 60 differs from meddesc's 55 so the test can show which one is stored,
        ' and MedProMH_Code carries a trailing space.
        Dim production As New MedProductionDto With {.ProductMedCode = "KIT01", .Quantity = 3, .BatchNo = "B24", .ExpiryDate = New DateTime(2026, 1, 31),
            .MrpType = "P"c, .Mrp = 60, .OutletCode = "01", .ProductRate = 40, .UserCode = "ADMN", .MedProMH_Code = "01 ",
            .IngredientsList = New List(Of MedIngredientsDto) From {New MedIngredientsDto With {.IngredientMedCode = "GAUZE", .Quantity = 6, .SupplierCode = "S1",
                .DocNo = "GRN9", .DocDate = New DateTime(2024, 1, 2), .DocType = "G"c, .ItscSlno = "1", .BatchNo = "G1", .ExpiryDate = New DateTime(2027, 6, 30),
                .PurchaseType = "C"c, .Rate = 2, .Mrp = 3, .MrpType = "P"c, .Strip = 1, .Pack = 1, .TaxCode = "T5", .MedInc_MH_Code = "01"}}}

        Assert.True(New MedProductionBLL().Save(production))

        ' The first serial is the current year followed by a six-digit counter starting at 000001;
        ' pm_no holds the counter alone.
        Dim serial = Date.Today.Year & "000001"
        Dim mast = TestDb.Rows("SELECT pm_slno, pm_no, pmn_qty, pmc_batchno, pmd_expdate, itn_pack, itn_originalmrp, tx_code, pmc_mhcode, pmc_cancel FROM productionmast")
        Assert.Equal(1, mast.Rows.Count)
        Assert.Equal(serial, mast.Rows(0)("pm_slno"))
        Assert.Equal("000001", mast.Rows(0)("pm_no"))
        Assert.Equal(3D, mast.Rows(0)("pmn_qty"))
        Assert.Equal(New DateTime(2026, 1, 31), mast.Rows(0)("pmd_expdate"))
        Assert.Equal(10D, mast.Rows(0)("itn_pack"))
        ' Pack 10, original MRP 55 and tax T5 are read from the product's meddesc row, not from
        ' the DTO.
        Assert.Equal(55D, mast.Rows(0)("itn_originalmrp"))
        Assert.Equal("T5", mast.Rows(0)("tx_code"))
        ' '01 ' from the DTO is stored as '01'.
        Assert.Equal("01", mast.Rows(0)("pmc_mhcode"))
        Dim detl = TestDb.Rows("SELECT it_code, pdn_qty, itc_batchno, itd_docdt FROM productiondetl WHERE pm_slno = $1", serial)
        Assert.Equal("GAUZE", detl.Rows(0)("it_code"))
        Assert.Equal(6D, detl.Rows(0)("pdn_qty"))
        Assert.Equal(New DateTime(2024, 1, 2), detl.Rows(0)("itd_docdt"))
        ' With one production saved, the next product number is '000002'.
        Assert.Equal("000002", New MedProductionBLL().GetProductNo())
    End Sub

    <Fact>
    Public Sub IngredientsAreTakenFromLatestExpiringStock()
        TestDb.StartPage()
        TestDb.Empty("medproddetl", "meddesc", "medcategory", "phamedstock", "tax", "pstparam")
        TestDb.Exec("INSERT INTO medcategory (mc_code, mcc_alias) VALUES ('C1', 'SURGICAL')")
        TestDb.Exec("INSERT INTO meddesc (it_code, itc_desc, mc_code) VALUES ('GAUZE', 'GAUZE ROLL', 'C1'), ('SWAB', 'COTTON SWAB', 'C1')")
        ' KIT01 needs 2 GAUZE and 1 SWAB per unit, and SWAB is marked returnable.
        TestDb.Exec("INSERT INTO medproddetl (it_code, mpc_code, mpn_qty, mpc_returnable) VALUES ('KIT01', 'GAUZE', 2, NULL), ('KIT01', 'SWAB', 1, 'Y')")
        TestDb.Exec("INSERT INTO tax (tx_code, txn_salper) VALUES ('T5', 5)")
        ' Outlet '01' holds GAUZE in batch EARLY (5, expiring in six months) and batch LATE (4, in
        ' twelve months). Outlet '02' holds more GAUZE and the only SWAB, which a call for outlet
        ' '01' must ignore.
        TestDb.Exec("INSERT INTO phamedstock (it_code, ou_code, itc_batchno, itd_expdate, itn_qty, tx_code) VALUES " &
                    "('GAUZE', '01', 'EARLY', $1, 5, 'T5'), ('GAUZE', '01', 'LATE', $2, 4, 'T5'), ('GAUZE', '02', 'OTHER', $2, 50, 'T5'), ('SWAB', '02', 'S1', $2, 50, 'T5')",
                    Date.Today.AddMonths(6), Date.Today.AddMonths(12))
        Dim message As String = ""

        ' The count '3' is a string, so GAUZE needs 2 × 3 = 6. message starts empty and is filled
        ' in by the call, so it is passed by reference.
        Dim taken As DataTable = New MedProductionBLL().GetProductIngredients("KIT01", "01", "3", message)

        ' Latest expiry comes first: LATE gives all 4 and EARLY the remaining 2, covering the 6
        ' needed, so no GAUZE shortage is reported.
        Assert.Equal({"LATE", "EARLY"}, taken.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("BATCH"))).ToArray())
        Assert.Equal({4D, 2D}, taken.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("QTY"))).ToArray())
        Assert.Equal("GAUZE ROLL", taken.Rows(0)("Medicine"))
        ' SWAB has no stock in outlet '01', so its description is reported, followed by ' Stock
        ' Not Found <br/>'.
        Assert.Equal("COTTON SWAB Stock Not Found <br/>", message)
    End Sub

    <Fact>
    Public Sub ReturnIsPostedAsADepartmentConsumption()
        TestDb.StartPage()
        TestDb.Empty("deptconsumptionmast", "deptconsumptiondetl", "deptreusableitemdetl")
        ' The master carries only the outlet, rate, user, financial year, hospital and patient; no
        ' product code or quantity is set for a return.
        Dim consumption As New MedProductionDto With {.OutletCode = "01", .ProductRate = 40, .UserCode = "ADMN", .FinYear = 2425, .MultiHospitalCode = "01", .PatientNo = "P1",
            .IngredientsList = New List(Of MedIngredientsDto) From {
                New MedIngredientsDto With {.IngredientMedCode = "GAUZE", .Quantity = 2, .DocNo = "GRN9", .DocDate = New DateTime(2024, 1, 2), .DocType = "G"c, .BatchNo = "G1",
                    .ExpiryDate = New DateTime(2027, 6, 30), .PurchaseType = "C"c, .MrpType = "P"c, .MultiHospitalCode = "01"},
                New MedIngredientsDto With {.IngredientMedCode = "SCISSORS", .Quantity = 1, .DocNo = "GRN9", .DocDate = New DateTime(2024, 1, 2), .DocType = "G"c, .BatchNo = "S1",
                    .ExpiryDate = New DateTime(2029, 6, 30), .PurchaseType = "C"c, .MrpType = "P"c, .Returnable = True, .MultiHospitalCode = "01"}}}

        Assert.True(New MedProductionBLL().SaveReturn(consumption))

        ' The consumption serial is the year, then '01', then a six-digit counter. dec_no holds
        ' the counter alone, and den_amount is the ProductRate of 40.
        Dim serial = Date.Today.Year & "01000001"
        Dim mast = TestDb.Rows("SELECT dec_slno, dec_no, den_amount, pt_no FROM deptconsumptionmast").Rows.Cast(Of DataRow).Single()
        Assert.Equal(serial, mast("dec_slno"))
        Assert.Equal("000001", mast("dec_no"))
        Assert.Equal(40D, mast("den_amount"))
        Assert.Equal("GAUZE", TestDb.Rows("SELECT it_code FROM deptconsumptiondetl WHERE dec_slno = $1", serial).Rows(0)(0))
        ' Returnable = True sends SCISSORS to deptreusableitemdetl under the same serial, while
        ' GAUZE goes to deptconsumptiondetl.
        Assert.Equal("SCISSORS", TestDb.Rows("SELECT it_code FROM deptreusableitemdetl WHERE dec_slno = $1", serial).Rows(0)(0))
    End Sub

    <Fact>
    Public Sub KitIngredientsTakeOnlyWhatTheRecipeNeedsFromTheProductionBatches()
        TestDb.StartPage()
        TestDb.Empty("medproddetl", "meddesc", "medcategory", "productiondetl", "phamedstock", "tax", "pstparam")
        TestDb.Exec("INSERT INTO medcategory (mc_code, mcc_alias) VALUES ('C1', 'SURGICAL')")
        TestDb.Exec("INSERT INTO meddesc (it_code, itc_desc, mc_code) VALUES ('GAUZE', 'GAUZE ROLL', 'C1')")
        TestDb.Exec("INSERT INTO medproddetl (it_code, mpc_code, mpn_qty) VALUES ('KIT01', 'GAUZE', 2)")
        TestDb.Exec("INSERT INTO tax (tx_code, txn_salper) VALUES ('T5', 5)")
        ' Both batches belong to production PM1 at outlet '01', EARLY with 5 and LATE with 4, as
        ' in the stock test but held in productiondetl instead of phamedstock.
        TestDb.Exec("INSERT INTO productiondetl (pm_slno, it_code, ou_code, itc_batchno, itd_expdate, pdn_qty, tx_code) VALUES " &
                    "('PM1', 'GAUZE', '01', 'EARLY', $1, 5, 'T5'), ('PM1', 'GAUZE', '01', 'LATE', $2, 4, 'T5')",
                    Date.Today.AddMonths(6), Date.Today.AddMonths(12))
        Dim message As String = ""

        ' The last argument names the production whose batches are drawn on.
        Dim taken As DataTable = New MedProductionBLL().GetSubItemsForKit("KIT01", "01", "3", message, "PM1")

        Assert.Equal("", message)
        Assert.Equal({"EARLY", "LATE"}, taken.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("BATCH"))).ToArray())
        ' Here earliest expiry comes first, the reverse of GetProductIngredients: EARLY gives all
        ' 5 and LATE only 1, making the 2 × 3 = 6 the recipe needs.
        Assert.Equal({5D, 1D}, taken.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("QTY"))).ToArray())
    End Sub

    <Fact>
    Public Sub IngredientBatchWithAFractionAndLooseUnitsKeepsItsWholeUnits()
        TestDb.StartPage()
        TestDb.Empty("medproddetl", "meddesc", "medcategory", "phamedstock", "tax", "pstparam")
        TestDb.Exec("INSERT INTO medcategory (mc_code, mcc_alias) VALUES ('C1', 'SURGICAL')")
        TestDb.Exec("INSERT INTO meddesc (it_code, itc_desc, mc_code) VALUES ('GAUZE', 'GAUZE ROLL', 'C1')")
        TestDb.Exec("INSERT INTO medproddetl (it_code, mpc_code, mpn_qty) VALUES ('KIT01', 'GAUZE', 2)")
        TestDb.Exec("INSERT INTO tax (tx_code, txn_salper) VALUES ('T5', 5)")
        ' The one batch has itn_qty 5.5 and itn_loose 3, and the recipe needs 2 × 1 = 2.
        TestDb.Exec("INSERT INTO phamedstock (it_code, ou_code, itc_batchno, itd_expdate, itn_qty, itn_loose, tx_code) VALUES ('GAUZE', '01', 'B1', $1, 5.5, 3, 'T5')",
                    Date.Today.AddMonths(6))
        Dim message As String = ""

        Dim taken As DataTable = New MedProductionBLL().GetProductIngredients("KIT01", "01", "1", message)

        Assert.Equal("", message)
        ' The single batch covers the whole need as one row of 2 units, with no shortage message.
        Assert.Equal(2D, CDec(taken.Rows.Cast(Of DataRow).Single()("QTY")))
    End Sub

End Class
