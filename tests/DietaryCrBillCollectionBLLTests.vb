' Tests one credit collection end to end. It seeds two canteen bills, of which only B1 belongs to
' customer C01, and checks what is due before collecting. It then saves a receipt of 200 against
' B1 and reads back the due list, the receipt list and the receipt's bill lines. The receipt
' number is fetched from GetReceiptNo before the save, and the receipt list later shows that
' number.
Imports System.Collections.Generic
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' DietaryCrBillCollectionBLL.SaveCrBillColl collects money against a customer's credit canteen
''' bills: a receipt (CANRECPMAST, CANRECPDETL) under the outlet's next receipt number, and each
''' bill's collected amount raised, so LoadCanbill shows only what is still due. Loadbill and
''' GetBillDetails read the receipt back.
''' </summary>
Public Class DietaryCrBillCollectionBLLTests

    <Fact>
    Public Sub CollectionIsReceiptedAndLowersWhatIsDue()
        TestDb.StartPage()
        TestDb.Empty("canbillmast", "canrecpmast", "canrecpdetl", "customer", "users")
        TestDb.Exec("INSERT INTO users (us_code, usc_name) VALUES ('ADMN', 'ADMIN')")
        TestDb.Exec("INSERT INTO customer (cu_code, cuc_name) VALUES ('C01', 'NURSES HOSTEL')")
        ' B2 has type 'C' and no customer, and the unfiltered due list below returns only B1, so
        ' B2 stays out of it.
        TestDb.Exec("INSERT INTO canbillmast (cmc_slno, cm_no, cmd_date, cmc_cacr, cmc_name, cmn_netamt, cmn_outcoll, cu_code) VALUES " &
                    "('B1', '000011', $1, 'R', 'NURSES HOSTEL', 300, 0, 'C01'), ('B2', '000012', $1, 'C', 'WALK IN', 80, 0, NULL)", New Date(2024, 3, 5))
        ' Before any collection nothing has been collected, so the due amount equals the net
        ' amount of 300.
        Assert.Equal(300D, New DietaryCrBillCollectionBLL().LoadCanbill("cu_code = 'C01'").Rows(0)("amtdue"))

        Dim receipt = New DietaryCrBillCollectionDto With {.PRC_TYPE = "R", .CU_CODE = "C01", .PRN_AMOUNT = 200, .OU_CODE = "01", .FINYEAR = "2324", .UserCode = "ADMN"}
        Assert.Equal("000001", New DietaryCrBillCollectionBLL().GetReceiptNo())
        Assert.True(New DietaryCrBillCollectionBLL().SaveCrBillColl(receipt, New List(Of DietaryCrBillCollectionDetlDto) From {
            New DietaryCrBillCollectionDetlDto With {.CMC_SLNO = "B1", .PRN_AMOUNT = 200}}))

        Dim due As DataTable = New DietaryCrBillCollectionBLL().LoadCanbill()
        Assert.Equal(1, due.Rows.Count)
        ' The amount due is net minus collected: 300 - 200 = 100.
        Assert.Equal(100D, due.Rows(0)("amtdue"))
        Dim receipts As DataTable = New DietaryCrBillCollectionBLL().Loadbill()
        Assert.Equal(1, receipts.Rows.Count)
        Assert.Equal("000001", receipts.Rows(0)("pr_no"))
        Assert.Equal("NURSES HOSTEL", receipts.Rows(0)("cuc_name"))
        Assert.Equal(200D, receipts.Rows(0)("prn_amount"))
        Assert.Equal("ADMIN", receipts.Rows(0)("USC_NAME"))
        Dim bills As DataTable = New DietaryCrBillCollectionBLL().GetBillDetails("C01", CStr(receipts.Rows(0)("prc_slno")))
        Assert.Equal(1, bills.Rows.Count)
        Assert.Equal("000011", bills.Rows(0)("CM_NO"))
        ' GetBillDetails gives amtdue 300, the full net amount, while LoadCanbill above reports
        ' 100 for the same bill after this receipt.
        Assert.Equal(200D, bills.Rows(0)("collectedamt"))
        Assert.Equal(300D, bills.Rows(0)("amtdue"))
    End Sub

End Class
