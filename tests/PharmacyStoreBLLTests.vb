Imports System.Collections.Generic
Imports System.Data
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' PharmacyStoreBLL.SavePurchaseOrder raises a store's purchase order: PORDMAST under the year's
''' next serial and the store's next order number, a PORDDETL row per item; GetPurchaseOrderMasterData
''' reads the order back with its supplier and manufacturer.
''' </summary>
Public Class PharmacyStoreBLLTests

    <Fact>
    Public Sub PurchaseOrderIsWrittenUnderTheNextNumbersAndReadBack()
        TestDb.StartPage()
        TestDb.Empty("pordmast", "porddetl", "poitemcharges", "pordothr", "potermstemplate", "meddesc", "supplier", "currancymast", "medmanuf", "users", "signature", "multihospital")
        Dim year = Date.Now.Year.ToString()
        TestDb.Exec("INSERT INTO pordmast (poc_slno, po_no, st_code, su_code) VALUES ($1, '000007', 'ST1', 'SU1')", year & "01000003")
        TestDb.Exec("INSERT INTO meddesc (it_code, itc_desc, itn_mrp, itn_pack, itn_strip) VALUES ('IT01', 'PARACETAMOL 500', 12, 10, 10)")
        TestDb.Exec("INSERT INTO supplier (su_code, suc_name) VALUES ('SU1', 'CITY DRUG HOUSE')")
        TestDb.Exec("INSERT INTO medmanuf (mf_code, mfc_desc) VALUES ('MF1', 'GOOD PHARMA')")
        TestDb.Exec("INSERT INTO users (us_code, usc_name) VALUES ('ADMN', 'ADMIN')")
        Dim order As New PurchaseOrderMasterDTO With {
            .PODDATE = New Date(2024, 3, 5), .SUCODE = "SU1", .TYPE = "S"c, .REPNAME = "RAJU", .NETAMOUNT = 1050, .US_CODE = "ADMN", .POCFINYEAR = "2324",
            .STCODE = "ST1", .DELIVERY = "WITHIN 7 DAYS", .PAYMENT = "30 DAYS CREDIT", .REMARK = "URGENT", .MF_CODE = "MF1", .POC_MHCODE = "01",
            .POD_VALIDUPTO = New Date(2024, 4, 5), .pod_edd = New Date(2024, 3, 12), .POC_PRIORITY = "SM", .InformedtoSupplier = "N", .POC_SPECIALAPPROVALREQ = "N",
            .ListDetailDTO = New List(Of PurchaseOrderDetailDTO) From {
                New PurchaseOrderDetailDTO With {.IT_CODE = "IT01", .ITC_PURTYPE = "S"c, .ITC_FRETYPE = "S"c, .POC_TAXONMRP = "N"c, .PDN_QTY = 100, .PDN_FREE = 5,
                                                 .PDN_RATE = 10.5, .PDN_VALUE = 1050, .T_DLYDATE = New Date(2024, 3, 12), .TX_CODE = "T0", .PDN_SPECIFICATION = "STRIP OF 10"}}}

        Dim saved = New PharmacyStoreBLL().SavePurchaseOrder(order)
        Dim found As DataTable = New PharmacyStoreBLL().GetPurchaseOrderMasterData(saved.POCSLNO)

        Assert.Equal(year & "01000004", saved.POCSLNO)
        Assert.Equal("000008", saved.PONO)
        Assert.Equal(1, found.Rows.Count)
        Assert.Equal("000008", found.Rows(0)("PO_NO"))
        Assert.Equal("CITY DRUG HOUSE", found.Rows(0)("SUC_NAME"))
        Assert.Equal("GOOD PHARMA", found.Rows(0)("MFC_DESC"))
        Assert.Equal(1050D, CDec(found.Rows(0)("PON_AMOUNT")))
        Assert.Equal("URGENT", found.Rows(0)("POC_REMARK"))
        Assert.Equal(New Date(2024, 3, 5), found.Rows(0)("POD_DATE"))
        Assert.Equal("ADMIN", found.Rows(0)("USC_NAME"))
        Dim line = TestDb.Rows("SELECT pdn_qty, pdn_free, pdn_rate, pdn_mrp, pdn_order, po_no, pdn_specification FROM porddetl WHERE poc_slno = $1", saved.POCSLNO).Rows
        Assert.Equal(1, line.Count)
        Assert.Equal(100D, CDec(line(0)("pdn_qty")))
        Assert.Equal(10.5D, CDec(line(0)("pdn_rate")))
        Assert.Equal(12D, CDec(line(0)("pdn_mrp")))
        Assert.Equal(1D, CDec(line(0)("pdn_order")))
        Assert.Equal("STRIP OF 10", line(0)("pdn_specification"))
    End Sub

End Class
