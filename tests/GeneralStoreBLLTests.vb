' Two tests seed medicine, tax, category and stock tables and query GeneralStoreBLL. The first
' searches outlet PH1 for the text PA with and without the in-stock filter, then lists the batches
' of I01. The second reads one reorder row. Rows for outlet PH2 are seeded in both, so the results
' show that only the outlet asked for counts.
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' GeneralStoreBLL: picking a medicine and its batch in an outlet. GetMedicineListForOutlet lists
''' the outlet's active medicines matching the search (in stock only when asked), with stock on hand
''' and category flags; GetBatchDetailsForMedicine lists the medicine's unexpired batches with
''' stock in the outlet, earliest expiry first; GetReorderLevel reads an item's reorder level,
''' reorder quantity and stock in an outlet.
''' </summary>
Public Class GeneralStoreBLLTests

    <Fact>
    Public Sub MedicinesInStockAndTheirUnexpiredBatchesAreListed()
        TestDb.StartPage()
        TestDb.Empty("meddesc", "tax", "medcategory", "phameddetl", "phamedstock")
        TestDb.Exec("INSERT INTO tax (tx_code, txc_desc, txn_salper) VALUES ('T5', 'VAT 5', 5)")
        TestDb.Exec("INSERT INTO medcategory (mc_code, mcc_stockable, mcc_batchrqd) VALUES ('TAB', 'Y', 'Y')")
        ' All three names contain PA; PARAFFIN LIQUID is inactive and is expected to be left out
        ' of both searches.
        TestDb.Exec("INSERT INTO meddesc (it_code, itc_desc, itc_alias, tx_code, mc_code, itc_status) VALUES " &
                    "('I01', 'PARACETAMOL 500MG', 'PCM', 'T5', 'TAB', 'Y'), ('I02', 'PANTOPRAZOLE 40MG', 'PAN', 'T5', 'TAB', 'Y'), ('I03', 'PARAFFIN LIQUID', 'PRF', 'T5', 'TAB', 'N')")
        ' I02 has nothing on hand, so only I01 is expected once the in-stock filter is on; I01's 5
        ' in PH2 must not add to its 120 in PH1.
        TestDb.Exec("INSERT INTO phameddetl (it_code, ou_code, itn_qoh) VALUES ('I01', 'PH1', 120), ('I02', 'PH1', 0), ('I03', 'PH1', 10), ('I01', 'PH2', 5)")
        ' Of I01's batches in PH1, B0 expired five days ago and B3 has no quantity, so B1 (30
        ' days) then B2 (200 days) remain; B9 belongs to PH2.
        TestDb.Exec("INSERT INTO phamedstock (it_code, ou_code, tx_code, itc_batchno, itd_expdate, itn_qty, itn_loose, itn_mrp) VALUES " &
                    "('I01', 'PH1', 'T5', 'B2', localtimestamp + interval '200 day', 80, 0, 2.5), ('I01', 'PH1', 'T5', 'B1', localtimestamp + interval '30 day', 40, 0, 2.5), " &
                    "('I01', 'PH1', 'T5', 'B0', localtimestamp - interval '5 day', 15, 0, 2.5), ('I01', 'PH1', 'T5', 'B3', localtimestamp + interval '90 day', 0, 0, 2.5), " &
                    "('I01', 'PH2', 'T5', 'B9', localtimestamp + interval '60 day', 5, 0, 2.5)")

        Dim found As DataTable = New GeneralStoreBLL().GetMedicineListForOutlet("PH1", "PA")
        Dim inStock As DataTable = New GeneralStoreBLL().GetMedicineListForOutlet("PH1", "PA", True)
        Dim batches As DataTable = New GeneralStoreBLL().GetBatchDetailsForMedicine("I01", "PH1")

        Assert.Equal({"PANTOPRAZOLE 40MG", "PARACETAMOL 500MG"}, found.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("ITC_DESC"))).ToArray())
        Assert.Equal({"I01"}, inStock.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("IT_CODE"))).ToArray())
        Assert.Equal(120D, inStock.Rows(0)("ITN_QOH"))
        Assert.Equal("Y", inStock.Rows(0)("MCC_BATCHRQD"))
        Assert.Equal({"B1", "B2"}, batches.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("ITC_BATCHNO"))).ToArray())
        Assert.Equal(40D, batches.Rows(0)("ITN_QTY"))
        ' 5 is the sale percentage of tax T5, the batch's tax code.
        Assert.Equal(5D, batches.Rows(0)("TXN_SALPER"))
    End Sub

    <Fact>
    Public Sub ReorderLevelOfAnItemInAnOutletIsRead()
        TestDb.StartPage()
        TestDb.Empty("phameddetl")
        ' PH2's row differs in every value, so reading 20, 100 and 12 shows the outlet filter at
        ' work.
        TestDb.Exec("INSERT INTO phameddetl (it_code, ou_code, itn_reminlvl, itn_reorderqty, itn_qoh) VALUES ('I01', 'PH1', 20, 100, 12), ('I01', 'PH2', 5, 10, 50)")

        Dim level As DataTable = New GeneralStoreBLL().GetReorderLevel("I01", "PH1")

        Assert.Equal(1, level.Rows.Count)
        ' The item array order shows the three columns come back as level, reorder quantity, then
        ' stock on hand.
        Assert.Equal({20D, 100D, 12D}, level.Rows(0).ItemArray.Select(Function(v) CDec(v)).ToArray())
    End Sub

End Class
