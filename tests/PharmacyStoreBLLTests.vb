' Drives PharmacyStoreBLL through the store's purchasing, receiving, issuing, return, adjustment,
' approval and numbering paths against the shared test database. Each fact starts with
' TestDb.StartPage, empties the tables it relies on, seeds just the rows the call reads, then
' checks the values the call returns or rows read back with TestDb.Rows. Numbering facts seed one
' existing document so the expected next serial or number can be traced: most yearly serials are
' the year, hospital '01' and a six-digit counter, and per-store numbers are that store's highest
' plus one. PutStore, Issue and PutStoreBatches build shared fixtures, and several facts reuse one
' PharmacyStoreBLL and lambda readers to watch the same stock across a run of saves and cancels.
Imports System.Collections.Generic
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' PharmacyStoreBLL.SavePurchaseOrder raises a store's purchase order: PORDMAST under the year's
''' next serial and the store's next order number, a PORDDETL row per item; GetPurchaseOrderMasterData
''' reads the order back with its supplier and manufacturer. Supplier return statements, stock
''' adjustments, damage entries, purchase and store returns and quotations take their store's or
''' hospital's next numbers (GEN_CREDITCRNO/SLNO, GEN_PST_STKADJ, GEN_PSTDAM_NO, GEN_PSTDAMAGE_SLNO,
''' GEN_PURRET_NO/SLNO, GEN_STRET_NO/SLNO, GEN_QUOTATIONNO[_SUPP]); GetItemPrate reads a stock line's rate.
''' UpdateBarcodes numbers items on from the year's last barcode; MonthlyStockProcessing moves an
''' outlet's or store's stock processing date to the next month; SaveCanteenReturn marks the finance
''' system's stock return taken. SaveGRN's lines against a purchase order or a temporary GRN recompute
''' whether it is closed (FB_POCLOSUPDT, FB_GRNCLOSUPDT).
''' A quotation enquiry and a stock verification are kept under new serials; NumberToWords spells
''' an amount for print. GetPurchaseOrderList shows an order as Expired or with its days left.
''' </summary>
Public Class PharmacyStoreBLLTests

    ''' <summary>
    ''' Store ST1 already holds an order with serial year + '01000003' and number '000007', so the
    ''' new order must take year + '01000004' and '000008'. GetPurchaseOrderMasterData then returns
    ''' it with its supplier and manufacturer names, amount, remark, date and the user's name.
    ''' </summary>
    <Fact>
    Public Sub PurchaseOrderIsWrittenUnderTheNextNumbersAndReadBack()
        TestDb.StartPage()
        ' Every table the order and its read-back touch is emptied, so the only serial and number
        ' to follow are the seeded ones.
        TestDb.Empty("pordmast", "porddetl", "poitemcharges", "pordothr", "potermstemplate", "meddesc", "supplier", "currancymast", "medmanuf", "users", "signature", "multihospital")
        ' The serial's prefix is the current year, so expectations are built from Date.Now rather
        ' than from the order date.
        Dim year = Date.Now.Year.ToString()
        TestDb.Exec("INSERT INTO pordmast (poc_slno, po_no, st_code, su_code) VALUES ($1, '000007', 'ST1', 'SU1')", year & "01000003")
        TestDb.Exec("INSERT INTO meddesc (it_code, itc_desc, itn_mrp, itn_pack, itn_strip) VALUES ('IT01', 'PARACETAMOL 500', 12, 10, 10)")
        TestDb.Exec("INSERT INTO supplier (su_code, suc_name) VALUES ('SU1', 'CITY DRUG HOUSE')")
        TestDb.Exec("INSERT INTO medmanuf (mf_code, mfc_desc) VALUES ('MF1', 'GOOD PHARMA')")
        TestDb.Exec("INSERT INTO users (us_code, usc_name) VALUES ('ADMN', 'ADMIN')")
        ' One line of 100 at 10.5 gives the value 1050 that the header's net amount repeats; 5
        ' free units are ordered on top.
        Dim order As New PurchaseOrderMasterDTO With {
            .PODDATE = New Date(2024, 3, 5), .SUCODE = "SU1", .TYPE = "S"c, .REPNAME = "RAJU", .NETAMOUNT = 1050, .US_CODE = "ADMN", .POCFINYEAR = "2324",
            .STCODE = "ST1", .DELIVERY = "WITHIN 7 DAYS", .PAYMENT = "30 DAYS CREDIT", .REMARK = "URGENT", .MF_CODE = "MF1", .POC_MHCODE = "01",
            .POD_VALIDUPTO = New Date(2024, 4, 5), .pod_edd = New Date(2024, 3, 12), .POC_PRIORITY = "SM", .InformedtoSupplier = "N", .POC_SPECIALAPPROVALREQ = "N",
            .ListDetailDTO = New List(Of PurchaseOrderDetailDTO) From {
                New PurchaseOrderDetailDTO With {.IT_CODE = "IT01", .ITC_PURTYPE = "S"c, .ITC_FRETYPE = "S"c, .POC_TAXONMRP = "N"c, .PDN_QTY = 100, .PDN_FREE = 5,
                                                 .PDN_RATE = 10.5, .PDN_VALUE = 1050, .T_DLYDATE = New Date(2024, 3, 12), .TX_CODE = "T0", .PDN_SPECIFICATION = "STRIP OF 10"}}}

        ' SavePurchaseOrder returns a DTO carrying the new serial and order number.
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
        ' The line is checked straight in porddetl by the new serial.
        Dim line = TestDb.Rows("SELECT pdn_qty, pdn_free, pdn_rate, pdn_mrp, pdn_order, po_no, pdn_specification FROM porddetl WHERE poc_slno = $1", saved.POCSLNO).Rows
        Assert.Equal(1, line.Count)
        Assert.Equal(100D, CDec(line(0)("pdn_qty")))
        Assert.Equal(10.5D, CDec(line(0)("pdn_rate")))
        ' pdn_mrp is not set on the DTO; 12 is the item master's itn_mrp.
        Assert.Equal(12D, CDec(line(0)("pdn_mrp")))
        ' The first and only line is numbered 1 in pdn_order.
        Assert.Equal(1D, CDec(line(0)("pdn_order")))
        Assert.Equal("STRIP OF 10", line(0)("pdn_specification"))
    End Sub

    ''' <summary>
    ''' Two orders raised today in ST1: order 1 valid until yesterday, order 2 for five more days.
    ''' </summary>
    <Fact>
    Public Sub PurchaseOrderListShowsExpiredOrTheDaysLeft()
        TestDb.StartPage()
        TestDb.Empty("pordmast", "porddetl", "supplier", "users")
        TestDb.Exec("INSERT INTO pordmast (poc_slno, po_no, st_code, su_code, us_code, pod_date, pod_validupto) VALUES " &
                    "('1', '000001', 'ST1', 'SU1', 'ADMN', current_date, current_date - 1), ('2', '000002', 'ST1', 'SU1', 'ADMN', current_date, current_date + 5)")
        TestDb.Exec("INSERT INTO supplier (su_code, suc_name) VALUES ('SU1', 'CITY DRUG HOUSE')")
        TestDb.Exec("INSERT INTO users (us_code, usc_name) VALUES ('ADMN', 'ADMIN')")

        Dim list As DataTable = New PharmacyStoreBLL().GetPurchaseOrderList("ST1", Date.Today, Date.Today)

        ' Order 2 is listed ahead of order 1.
        Assert.Equal({"000002", "000001"}, list.Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("PO_NO"))))
        ' EXPIRY is text: the days left for a valid order, 'Expired' once its valid-up-to date has
        ' passed.
        Assert.Equal({"5", "Expired"}, list.Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("EXPIRY"))))
    End Sub

    ''' <summary>
    ''' The item code D'CAL and the indent, quotation and quotation-document references all contain
    ''' an apostrophe, so every value must reach the tables unchanged through insert, update and
    ''' delete.
    ''' </summary>
    <Fact>
    Public Sub PurchaseOrderLinesWithApostrophesInTheirCodesAreWrittenEditedAndRemoved()
        TestDb.StartPage()
        TestDb.Empty("pordmast", "porddetl", "poitemcharges", "pordothr", "potermstemplate", "meddesc", "supplier", "users", "pstparam", "store", "applog", "multihospital")
        ' Two apostrophes inside an SQL literal store one.
        TestDb.Exec("INSERT INTO meddesc (it_code, itc_desc, itn_mrp, itn_pack, itn_strip) VALUES ('D''CAL', 'D''CAL TABLETS', 12, 10, 10), ('IT02', 'AMOXICILLIN 250', 5, 1, 1)")
        TestDb.Exec("INSERT INTO supplier (su_code, suc_name) VALUES ('SU1', 'CITY DRUG HOUSE')")
        TestDb.Exec("INSERT INTO pstparam (st_code, psc_desc, psc_mhcode) VALUES ('ST1', 'MAIN STORE', '01')")
        TestDb.Exec("INSERT INTO store (st_code, stc_status) VALUES ('ST1', 'Y')")
        ' Each line orders 100 at 10, a value of 1000; the two lines make the header's 2000.
        Dim line = Function(item As String) New PurchaseOrderDetailDTO With {.IT_CODE = item, .ITC_PURTYPE = "N"c, .ITC_FRETYPE = "N"c, .POC_TAXONMRP = "N"c, .PDN_QTY = 100,
            .PDN_RATE = 10, .PDN_VALUE = 1000, .T_DLYDATE = New Date(2024, 3, 12), .TX_CODE = "T0", .IN_NO = "IN'7", .QU_NO = "QU'3", .PDC_QUOTDOCNO = "MEDI'S/Q/112"}
        Dim lines As New List(Of PurchaseOrderDetailDTO) From {line("D'CAL"), line("IT02")}
        ' Only the first line has a freight charge FR of 2 %, worked out as 20.
        lines(0).ListOtherCharge.Add(New OtherChargesData With {.CH_CODE = "FR", .CHN_PER = 2, .CALCAMOUNT = 20})
        Dim order As New PurchaseOrderMasterDTO With {.PODDATE = New Date(2024, 3, 5), .SUCODE = "SU1", .TYPE = "S"c, .NETAMOUNT = 2000, .US_CODE = "ADMN", .STCODE = "ST1",
            .POC_MHCODE = "01", .POD_VALIDUPTO = New Date(2024, 4, 5), .pod_edd = New Date(2024, 3, 12), .POC_PRIORITY = "SM", .InformedtoSupplier = "N", .POC_SPECIALAPPROVALREQ = "N",
            .ListDetailDTO = lines}
        ' The left join shows a line without a charge as '-'; ORDER BY 1 sorts on the whole text,
        ' so D'CAL comes before IT02.
        Dim written = Function() TestDb.Rows("SELECT d.it_code || ' ' || d.pdn_qty || ' ' || d.in_no || ' ' || d.qu_no || ' ' || d.pdc_quotdocno || ' ' || CASE WHEN c.ch_code IS NULL THEN '-' ELSE c.ch_code || ' ' || c.pon_amount END " &
            "FROM porddetl d LEFT JOIN poitemcharges c USING (poc_slno, it_code) ORDER BY 1").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray()

        Assert.NotNull(New PharmacyStoreBLL().SavePurchaseOrder(order))
        ' Both lines with their references, and the first line's charge, are written.
        Assert.Equal({"D'CAL 100 IN'7 QU'3 MEDI'S/Q/112 FR 20", "IT02 100 IN'7 QU'3 MEDI'S/Q/112 -"}, written())

        ' With every line and the charge flagged saved, the same order is saved again after
        ' raising the first line to 120 with a charge of 24 and marking the second removed.
        lines.ForEach(Sub(l) l.Saved = True)
        lines(0).PDN_QTY = 120
        lines(0).ListOtherCharge(0).Saved = 1
        lines(0).ListOtherCharge(0).CALCAMOUNT = 24
        lines(1).Removed = True
        Assert.NotNull(New PharmacyStoreBLL().SavePurchaseOrder(order))
        ' Only the first line is left, carrying the new quantity and charge.
        Assert.Equal({"D'CAL 120 IN'7 QU'3 MEDI'S/Q/112 FR 24"}, written())
    End Sub

    ''' <summary>
    ''' A first order holds D'CAL and D'MINE, the latter with a freight charge of 20; an amended
    ''' copy keeps only D'CAL and closes the first.
    ''' </summary>
    <Fact>
    Public Sub ClosingAnAmendedOrderCarriesTheLinesLeftOutToANewOrderWithTheirOwnCodes()
        TestDb.StartPage()
        TestDb.Empty("pordmast", "porddetl", "poitemcharges", "pordothr", "potermstemplate", "meddesc", "supplier", "users", "medmanuf", "currancymast", "signature", "multihospital")
        ' D'MINE's item master has strip 0.
        TestDb.Exec("INSERT INTO meddesc (it_code, itc_desc, itn_mrp, itn_pack, itn_strip) VALUES ('D''CAL', 'D''CAL TABLETS', 12, 10, 10), ('D''MINE', 'D''MINE DROPS', 5, 1, 0)")
        TestDb.Exec("INSERT INTO supplier (su_code, suc_name) VALUES ('SU1', 'CITY DRUG HOUSE')")
        Dim line = Function(item As String) New PurchaseOrderDetailDTO With {.IT_CODE = item, .ITC_PURTYPE = "N"c, .ITC_FRETYPE = "N"c, .POC_TAXONMRP = "N"c, .PDN_QTY = 100,
            .PDN_RATE = 10, .PDN_VALUE = 1000, .T_DLYDATE = New Date(2024, 3, 12), .TX_CODE = "T0", .IN_NO = "IN'7", .QU_NO = "QU'3", .PDC_QUOTDOCNO = "MEDI'S/Q/112"}
        Dim order = Function(lines As List(Of PurchaseOrderDetailDTO)) New PurchaseOrderMasterDTO With {.PODDATE = New Date(2024, 3, 5), .SUCODE = "SU1", .TYPE = "S"c,
            .NETAMOUNT = 1000, .US_CODE = "ADMN", .STCODE = "ST1", .POC_MHCODE = "01", .POD_VALIDUPTO = New Date(2024, 4, 5), .pod_edd = New Date(2024, 3, 12), .POC_PRIORITY = "SM",
            .InformedtoSupplier = "N", .POC_SPECIALAPPROVALREQ = "N", .ListDetailDTO = lines}
        Dim carried = line("D'MINE")
        carried.ListOtherCharge.Add(New OtherChargesData With {.CH_CODE = "FR", .CHN_PER = 2, .CALCAMOUNT = 20})
        Dim first = New PharmacyStoreBLL().SavePurchaseOrder(order(New List(Of PurchaseOrderDetailDTO) From {line("D'CAL"), carried}))
        Dim amended = order(New List(Of PurchaseOrderDetailDTO) From {line("D'CAL")})
        ' AmendMendStatus, AmendMendFromSlno and orgPOCSLNO tie the amendment to the first order;
        ' POCCLOSE 'Y' closes that order.
        amended.AmendMendStatus = "Y"c
        amended.AmendMendFromSlno = first.POCSLNO
        amended.POCCLOSE = "Y"
        amended.orgPOCSLNO = first.POCSLNO

        ' The left-out D'MINE line must turn up on a third order, neither the first nor the
        ' amended one, with its own code and references, its freight charge of 20, and strip 1
        ' where the master holds 0.
        Assert.NotNull(New PharmacyStoreBLL().SavePurchaseOrder(amended))
        Assert.Equal({"D'MINE 1 IN'7 QU'3 MEDI'S/Q/112 FR 20"}, TestDb.Rows("SELECT d.it_code || ' ' || d.itn_strip || ' ' || d.in_no || ' ' || d.qu_no || ' ' || d.pdc_quotdocno || ' ' || " &
            "c.ch_code || ' ' || c.pon_amount FROM porddetl d JOIN poitemcharges c USING (poc_slno, it_code) WHERE poc_slno NOT IN ($1, $2)", first.POCSLNO, amended.POCSLNO).Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray())
    End Sub

    ''' <summary>
    ''' Store ST1's last issue number psn_lsino is 41, so its next issue is numbered '000042'; the
    ''' argument decides whether direct issues need acknowledgement. Both items are in
    ''' batch-required category TB, with 500 and 300 on hand, and go to ward WD1 for user ADMN.
    ''' </summary>
    Private Sub PutStore(ByVal ackRequired As String)
        TestDb.Empty("sismedmast", "sismeddetl", "strmedissuedetl", "strmedmast", "strmeddetl", "pstparam", "pstmeddetl", "meddesc", "medcategory", "outlet",
                     "users", "multihospital", "phameddetl", "psrackmast", "medmanuf")
        TestDb.Exec("INSERT INTO pstparam (st_code, psc_desc, psn_lsino, psc_siamt, psc_directiss_ackmnt) VALUES ('ST1', 'MAIN STORE', 41, 'M', $1)", ackRequired)
        TestDb.Exec("INSERT INTO medcategory (mc_code, mcc_alias, mcc_batchrqd) VALUES ('TB', 'TABLETS', 'Y')")
        TestDb.Exec("INSERT INTO meddesc (it_code, itc_desc, mc_code) VALUES ('IT01', 'PARACETAMOL 500', 'TB'), ('IT02', 'CALPOL 500', 'TB')")
        TestDb.Exec("INSERT INTO pstmeddetl (st_code, it_code, itn_qoh) VALUES ('ST1', 'IT01', 500), ('ST1', 'IT02', 300)")
        TestDb.Exec("INSERT INTO outlet (ou_code, ouc_desc) VALUES ('WD1', 'WARD ONE')")
        TestDb.Exec("INSERT INTO users (us_code, usc_name, usc_alias) VALUES ('ADMN', 'ADMIN', 'ADM')")
    End Sub

    ''' <summary>
    ''' One-line issue from ST1 to WD1 of the given item and quantity, batch B12, at MRP 2 and
    ''' purchase rate 1.5, taken from purchase document '0000000001' serial 1. The header amount is
    ''' fixed at 20, which is 10 units at MRP 2.
    ''' </summary>
    Private Function Issue(ByVal itemCode As String, ByVal qty As String) As StoreIssueMasterDto
        Return New StoreIssueMasterDto With {.OU_CODE = "WD1", .ST_CODE = "ST1", .SIC_ISSUEDBY = "RAVI", .SIC_RECVDBY = "ANU", .SIN_AMOUNT = "20", .SIC_MHCODE = "01", .UserCode = "ADMN",
            .SIC_DETL = New List(Of StoreIssueDetailDTO) From {
                New StoreIssueDetailDTO With {.IT_CODE = itemCode, .ITC_BATCHNO = "B12", .ITD_EXPDATE = New Date(2026, 1, 31), .SIN_QTY = qty, .ITN_MRP = "2", .ITN_PRATE = "1.5",
                                              .ITN_PACK = "10", .ITN_STRIP = "10", .ITC_DOCNO = "0000000001", .ITC_DOCTYPE = "P", .ITC_SLNO = "1", .SU_CODE = "SU1", .TX_CODE = "T0"}}}
    End Function

    ''' <summary>
    ''' Request R1, numbered '000005', is open for ward WD1.
    ''' </summary>
    <Fact>
    Public Sub IssueAgainstARequestIsWrittenAndClosesTheRequest()
        TestDb.StartPage()
        PutStore("N")
        TestDb.Exec("INSERT INTO strmedmast (src_slno, sr_no, st_code, ou_code, src_close) VALUES ('R1', '000005', 'ST1', 'WD1', 'N')")
        Dim request = Issue("IT01", "10")
        request.SR_NO = "R1"
        ' The request asked for IT01 but IT02 is issued in its place, so the read-back shows the
        ' requested and the issued item separately.
        request.SIC_DETL(0).SMC_ISSITCODE = "IT02"

        ' The save fills request.SIC_SLNO with the year's first issue serial; the issue takes
        ' number '000042' from the store's last issue number 41.
        Assert.True(CBool(New PharmacyStoreBLL().SavIssuetoStoreFromRequest(request)))

        Dim found As DataTable = New PharmacyStoreBLL().GetStoreIssueDetailsFromRequest(request.SIC_SLNO, "ST1")
        Assert.Equal(Date.Now.Year.ToString() & "01000001", request.SIC_SLNO)
        Assert.Equal("000042", found.Rows(0)("SI_NO"))
        Assert.Equal("PARACETAMOL 500", found.Rows(0)("REQITEM"))
        Assert.Equal("CALPOL 500", found.Rows(0)("ISSITEM"))
        Assert.Equal(10D, CDec(found.Rows(0)("SIN_QTY")))
        Assert.Equal("000005", found.Rows(0)("ReqNo"))
        Assert.Equal("WARD ONE", found.Rows(0)("OUC_DESC"))
        ' The fulfilled request is closed.
        Assert.Equal("Y", TestDb.Rows("SELECT src_close FROM strmedmast WHERE src_slno = 'R1'").Rows(0)(0))
    End Sub

    ''' <summary>
    ''' ST1's full-request flag is NULL, and the only open request, R1 for ward WD1, is addressed to
    ''' store ST2.
    ''' </summary>
    <Fact>
    Public Sub RequisitionsToCancelListEveryStoreWhenTheFullRequestFlagIsUnset()
        TestDb.StartPage()
        TestDb.Empty("pstparam", "strmedmast", "strmeddetl", "outlet", "multihospital", "intentauth")
        TestDb.Exec("INSERT INTO pstparam (st_code, psc_streqfull) VALUES ('ST1', NULL)")
        TestDb.Exec("INSERT INTO multihospital (mh_code, mhc_desc) VALUES ('01', 'CITY HOSPITAL')")
        TestDb.Exec("INSERT INTO outlet (ou_code, ouc_desc, ouc_mhcode) VALUES ('WD1', 'WARD ONE', '01')")
        TestDb.Exec("INSERT INTO strmedmast (src_slno, sr_no, st_code, ou_code, src_mhcode, src_reqto, srd_date) VALUES ('R1', '000005', 'ST2', 'WD1', '01', 'S', TIMESTAMP '2024-03-05 10:00:00')")
        ' The request line has nothing supplied yet.
        TestDb.Exec("INSERT INTO strmeddetl (src_slno, it_code, srn_supqty) VALUES ('R1', 'IT01', 0)")
        Try
            ' Asked from ST1 with the range as day/month/year text, R1 is still listed: with the
            ' flag unset the list is not limited to the asking store.
            Dim found As DataTable = New PharmacyStoreBLL().GetCancellingRequisitions("ST1", "01", "01/03/2024", "31/03/2024")
            Assert.Equal("000005", found.Rows.Cast(Of DataRow).Single()("SR_NO"))
        Finally
            TestDb.Empty("pstparam", "strmedmast", "strmeddetl", "outlet", "multihospital")
        End Try
    End Sub

    ''' <summary>
    ''' Three issues from ST1 in save order: a direct issue while acknowledgement is off, a plain
    ''' issue, and a direct issue after acknowledgement is turned on.
    ''' </summary>
    <Fact>
    Public Sub DirectIssueIsMarkedReceivedUnlessTheStoreAsksForAcknowledgement()
        TestDb.StartPage()
        PutStore("N")
        Dim direct = Issue("IT01", "10")
        Dim plain = Issue("IT02", "4")

        Assert.True(CBool(New PharmacyStoreBLL().SaveDirectIssuetoStore(direct)))
        Assert.True(CBool(New PharmacyStoreBLL().SavIssuetoStore(plain)))
        ' From here on, direct issues of ST1 need acknowledgement.
        TestDb.Exec("UPDATE pstparam SET psc_directiss_ackmnt = 'Y'")
        Dim acknowledged = Issue("IT01", "1")
        Assert.True(CBool(New PharmacyStoreBLL().SaveDirectIssuetoStore(acknowledged)))

        ' The direct issue's lines read back with the item name, amount 10 × 2 = 20 and the
        ' store's description.
        Dim items As DataTable = New PharmacyStoreBLL().GetDirectStoreIssueItemDetails(direct.SIC_SLNO, "M")
        Assert.Equal("PARACETAMOL 500", items.Rows(0)("ITEMNAME"))
        Assert.Equal(20D, CDec(items.Rows(0)("AMOUNT")))
        Assert.Equal("MAIN STORE", items.Rows(0)("psc_desc"))
        Dim listed As DataTable = New PharmacyStoreBLL().GetStoreIssueList("ST1", Today, Today)
        ' All three issues are dated today, so the day's list holds three.
        Assert.Equal(3, listed.Rows.Count)
        Dim marks = TestDb.Rows("SELECT sic_slno, sic_mark FROM sismedmast ORDER BY sic_slno").Rows
        ' Serials rise in save order, so ordering by serial returns the issues as saved.
        Assert.Equal({direct.SIC_SLNO, plain.SIC_SLNO, acknowledged.SIC_SLNO}, marks.Cast(Of DataRow).Select(Function(r) CStr(r("sic_slno"))).ToArray())
        ' Only the direct issue saved without acknowledgement is marked received; the plain issue
        ' and the acknowledged direct issue stay 'N'.
        Assert.Equal({"Y", "N", "N"}, marks.Cast(Of DataRow).Select(Function(r) CStr(r("sic_mark"))).ToArray())
    End Sub

    ''' <summary>
    ''' Return R1 from ward WD1 to ST1 is neither marked nor cancelled; order P1 has one uncancelled
    ''' charge C1.
    ''' </summary>
    <Fact>
    Public Sub StoreReturnListAndOrderChargesAreRead()
        TestDb.StartPage()
        TestDb.Empty("storeretmast", "storeretdetl", "outlet", "multihospital", "poitemcharges", "charges")
        Try
            TestDb.Exec("INSERT INTO storeretmast (smc_slno, sm_no, smd_date, smc_mark, smc_cancel, ou_code, smc_mhcode, st_code) VALUES ('R1', '000012', current_date, 'N', 'N', 'WD1', '01', 'ST1')")
            TestDb.Exec("INSERT INTO storeretdetl (smc_slno, it_code) VALUES ('R1', 'IT01')")
            TestDb.Exec("INSERT INTO outlet (ou_code, ouc_desc) VALUES ('WD1', 'WARD ONE')")
            TestDb.Exec("INSERT INTO multihospital (mh_code, mhc_desc) VALUES ('01', 'MAIN')")
            TestDb.Exec("INSERT INTO poitemcharges (poc_slno, ch_code, it_code, poc_cancel) VALUES ('P1', 'C1', 'IT01', 'N')")
            TestDb.Exec("INSERT INTO charges (ch_code, chc_alias) VALUES ('C1', 'FREIGHT')")

            Dim returns As DataTable = New PharmacyStoreBLL().GetStoreReturnMasterDetails("ST1")
            Dim charges As DataTable = New PharmacyStoreBLL().GetPurchaseOrderOtherCharges("P1")

            ' SM_NO '000012' comes back in a form CDec reads as 12.
            Assert.Equal({12D}, returns.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("SM_NO"))).ToArray())
            ' The charge's alias is returned under CHARGES.
            Assert.Equal({"FREIGHT"}, charges.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("CHARGES"))).ToArray())
        Finally
            TestDb.Empty("storeretmast", "storeretdetl", "outlet", "multihospital", "poitemcharges", "charges")
        End Try
    End Sub

    ''' <summary>
    ''' ReservePrintingItems returns the code under which the labels are held; deleting by that code
    ''' must leave none to read back.
    ''' </summary>
    <Fact>
    Public Sub DeletingReservedLabelsRemovesThem()
        TestDb.StartPage()
        TestDb.Empty("pstbarcodeprintlist")
        Try
            Dim code = New PharmacyStoreBLL().ReservePrintingItems(New List(Of BarcodePrintingItems) From {
                New BarcodePrintingItems With {.ItemCode = "IT01", .Barcode = "20240001", .Batch = "B12", .DocType = "P", .ExpiryDate = New Date(2026, 1, 31),
                                               .ReceivedDate = Date.Today, .GeneratedTime = Date.Now, .NoOfCopies = 2, .MRP = 12, .OrgMRP = 12, .PurchaseRate = 9, .SupplierCode = "SU1"}}, "ADMN")

            Assert.True(CBool(New PharmacyStoreBLL().DeleteBarcodeData(code)))

            Assert.Equal(0, New PharmacyStoreBLL().GetReservedBarcodeDetails(code).Rows.Count)
        Finally
            TestDb.Empty("pstbarcodeprintlist")
        End Try
    End Sub

    ''' <summary>
    ''' One issue and one sale of 30 units each fall at ten o'clock today; the from and to dates are
    ''' both today as invariant day/month/year text.
    ''' </summary>
    <Fact>
    Public Sub ReorderLevelsOfASameDayRangeCountThatDaysSalesOnce()
        TestDb.StartPage()
        TestDb.Empty("medcategory", "meddesc", "medstore", "pstmeddetl", "sismeddetl", "pbilldetl")
        Try
            TestDb.Exec("INSERT INTO medcategory (mc_code, mcc_desc) VALUES ('TB', 'TABLETS')")
            TestDb.Exec("INSERT INTO meddesc (it_code, itc_desc, mc_code, itc_status) VALUES ('IT01', 'PARACETAMOL 500', 'TB', 'Y')")
            TestDb.Exec("INSERT INTO medstore (it_code, st_code) VALUES ('IT01', 'ST1')")
            TestDb.Exec("INSERT INTO pstmeddetl (st_code, it_code, rk_code) VALUES ('ST1', 'IT01', 'R1')")
            TestDb.Exec("INSERT INTO sismeddetl (sic_slno, st_code, it_code, sic_mhcode, sid_date, sin_qty, sic_cancel) VALUES ('S1', 'ST1', 'IT01', '01', current_date + interval '10 hours', 30, 'N')")
            TestDb.Exec("INSERT INTO pbilldetl (bmc_slno, it_code, bmd_date, bdn_qty, bdc_cancel) VALUES ('B1', 'IT01', current_date + interval '10 hours', 30, 'N')")
            Dim today = Date.Today.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture)

            ' Both the issue-based and the sales-based calls, given the same five numbers, must
            ' give a minimum stock of 300 from that single day's 30 units.
            Dim issued As DataTable = New PharmacyStoreBLL().GetItemsByCategoryForReOrderUpdate("ST1", "TB", today, today, 20, 10, 15, 12, 8)
            ' The zero variant lists IT01, the item with movement in the range.
            Dim withIssues As DataTable = New PharmacyStoreBLL().GetItemsByCategoryForReOrderUpdateAsZero("ST1", "TB", today, today)
            Dim sold As DataTable = New PharmacyStoreBLL().GetItemsByCategoryForReOrderUpdateSales("ST1", "TB", today, today, 20, 10, 15, 12, 8)

            Assert.Equal({300D}, issued.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("MINSTOCK"))).ToArray())
            Assert.Equal({"IT01"}, withIssues.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("IT_CODE"))).ToArray())
            Assert.Equal({300D}, sold.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("MINSTOCK"))).ToArray())
        Finally
            TestDb.Empty("medcategory", "meddesc", "medstore", "pstmeddetl", "sismeddetl", "pbilldetl")
        End Try
    End Sub

    ''' <summary>
    ''' A purchase of 100 and a marked issue of 40, both dated today in ST1 of hospital 01.
    ''' </summary>
    <Fact>
    Public Sub DashboardShowsPurchasesAndIssuesInTheirOwnColumns()
        TestDb.StartPage()
        TestDb.Empty("purmast", "sismedmast")
        Try
            TestDb.Exec("INSERT INTO purmast (puc_slno, st_code, puc_mhcode, pud_date, pun_amount) VALUES ('P1', 'ST1', '01', current_date, 100)")
            TestDb.Exec("INSERT INTO sismedmast (sic_slno, st_code, sic_mhcode, sic_mark, sid_date, sin_amount) VALUES ('S1', 'ST1', '01', 'Y', current_date, 40)")

            ' The monthly view ('M') puts both into one row, purchases under P_AMOUNT and issues
            ' under I_AMOUNT.
            Dim months As DataTable = New PharmacyStoreBLL().GetPurchaseAndIssueForDashboard("ST1", "M")

            Assert.Equal(1, months.Rows.Count)
            Assert.Equal(100D, CDec(months.Rows(0)("P_AMOUNT")))
            Assert.Equal(40D, CDec(months.Rows(0)("I_AMOUNT")))
        Finally
            TestDb.Empty("purmast", "sismedmast")
        End Try
    End Sub

    ''' <summary>
    ''' Orders 1 and 2 are closed and order 3 open; orders 1 and 3 hold IT01 and order 2 holds IT02.
    ''' </summary>
    <Fact>
    Public Sub OrdersAreListedByItemAndAnUnsuppliedLineIsPending()
        TestDb.StartPage()
        TestDb.Empty("pordmast", "porddetl", "supplier", "users")
        Try
            TestDb.Exec("INSERT INTO pordmast (poc_slno, po_no, st_code, su_code, us_code, pod_date, poc_close) VALUES " &
                        "('1', '000001', 'ST1', 'SU1', 'ADMN', current_date, 'Y'), ('2', '000002', 'ST1', 'SU1', 'ADMN', current_date, 'Y'), ('3', '000003', 'ST1', 'SU1', 'ADMN', current_date, 'N')")
            TestDb.Exec("INSERT INTO porddetl (poc_slno, po_no, pod_date, it_code, pdn_qty, pdn_free) VALUES " &
                        "('1', '000001', current_date, 'IT01', 10, 0), ('2', '000002', current_date, 'IT02', 10, 0), ('3', '000003', current_date, 'IT01', 10, 0)")
            TestDb.Exec("INSERT INTO supplier (su_code, suc_name) VALUES ('SU1', 'CITY DRUG HOUSE')")
            TestDb.Exec("INSERT INTO users (us_code, usc_name) VALUES ('ADMN', 'ADMIN')")

            ' The open and closed filters are passed as SQL fragments and the list is narrowed to
            ' IT01: order 3, then order 1, while order 2 is left out for lacking the item.
            Dim closed As DataTable = New PharmacyStoreBLL().GetPurchaseOrderList("ST1", Date.Today, Date.Today, "", " AND NVL(PORDMAST.POC_CLOSE,'N') = 'N' ", " AND NVL(PORDMAST.POC_CLOSE,'N') = 'Y' ", "IT01")
            ' Only the open order is pending for IT01.
            Dim pending As DataTable = New PharmacyStoreBLL().GetPendingPurchase("IT01")

            Assert.Equal({"000003", "000001"}, closed.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("PO_NO"))).ToArray())
            Assert.Equal({"000003"}, pending.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("PO_NO"))).ToArray())
        Finally
            TestDb.Empty("pordmast", "porddetl", "supplier", "users")
        End Try
    End Sub

    ''' <summary>
    ''' The last GRN is '0000000006' with number '000011'; a held GRN '0000000002' numbered '000012'
    ''' has one line.
    ''' </summary>
    <Fact>
    Public Sub GrnIsWrittenUnderTheNextNumbersAndTheHeldOneDropped()
        TestDb.StartPage()
        TestDb.Empty("purmast", "purdetl", "puritemcharges", "purothr", "purmast_hold", "purdetl_hold", "puritemcharges_hold", "purothr_hold", "pstparam", "pstmedstock",
                     "meddesc", "medcategory", "tax", "supplier", "users", "uom", "medmanuf")
        TestDb.Exec("INSERT INTO purmast (puc_slno, pu_no, st_code) VALUES ('0000000006', '000011', 'ST1')")
        TestDb.Exec("INSERT INTO purmast_hold (puc_slno, pu_no, st_code) VALUES ('0000000002', '000012', 'ST1')")
        TestDb.Exec("INSERT INTO purdetl_hold (puc_slno, it_code) VALUES ('0000000002', 'IT01')")
        TestDb.Exec("INSERT INTO medcategory (mc_code, mcc_stockable) VALUES ('TB', 'Y')")
        TestDb.Exec("INSERT INTO meddesc (it_code, itc_desc, mc_code) VALUES ('IT01', 'PARACETAMOL 500', 'TB')")
        TestDb.Exec("INSERT INTO tax (tx_code, txc_desc, txn_purper) VALUES ('T5', 'GST 5', 5)")
        TestDb.Exec("INSERT INTO supplier (su_code, suc_name) VALUES ('SU1', 'CITY DRUG HOUSE')")
        TestDb.Exec("INSERT INTO users (us_code, usc_name) VALUES ('ADMN', 'ADMIN')")
        ' One line of 100 plus 10 free at 10 with tax of 5 % (50), and a second line already
        ' marked removed.
        Dim grn As New GRNMasterDTO With {.SupplierCode = "SU1", .PucType = "C"c, .PucBillno = "INV-77", .PudBillDate = New Date(2024, 3, 4), .PudRecdDate = New Date(2024, 3, 5),
            .PunAmount = 1000, .PunTax = 50, .UsCode = "ADMN", .StoreCode = "ST1", .HoCode = "01", .PucApproval = "N"c,
            .ListDetailDTO = New List(Of GRNDetailsDTO) From {
                New GRNDetailsDTO With {.ItemCode = "IT01", .ItcBatchNo = "B12", .ItdExpDate = New Date(2026, 1, 31), .PdnQty = 100, .PdnFree = 10, .PdnRate = 10, .PdnTaxPer = 5,
                                        .PdnTaxAmount = 50, .TaxCode = "T5", .ItnMrp = 12, .ItnPack = 10, .ItnStrip = 10, .PdcType = "D"c, .ItcSlNo = "1", .MccBatchRequired = "Y"c,
                                        .ItcPType = "S"c, .ItcMrpType = "S"c, .ItcFreeType = "S"c, .PdnOrder = 1},
                New GRNDetailsDTO With {.ItemCode = "IT01", .ItcBatchNo = "B13", .PdnQty = 5, .TaxCode = "T5", .ItcSlNo = "2", .Removed = True}}}

        ' The held GRN's serial is passed last; SaveGRN reports success with 'T'.
        Assert.Equal("T", New PharmacyStoreBLL().SaveGRN(grn, Nothing, Nothing, "0000000002"))

        Dim master As DataTable = New PharmacyStoreBLL().GetSavedGRNmasterInfo(grn.PucSlNo)
        Dim lines As DataTable = New PharmacyStoreBLL().GetSavedGRNdetailInfo(grn.PucSlNo)
        ' The GRN takes the next serial, '0000000007'; its number '000012' is both the one after
        ' '000011' and the held GRN's own.
        Assert.Equal("0000000007", grn.PucSlNo)
        Assert.Equal("000012", master.Rows(0)("PU_NO"))
        Assert.Equal("CITY DRUG HOUSE", master.Rows(0)("SUC_NAME"))
        Assert.Equal("INV-77", master.Rows(0)("PUC_BILLNO"))
        ' TMPAMT is the amount 1000 plus the tax 50.
        Assert.Equal(1050D, CDec(master.Rows(0)("TMPAMT")))
        Assert.Equal("ADMIN", master.Rows(0)("USC_NAME"))
        ' The removed line is not written.
        Assert.Equal(1, lines.Rows.Count)
        Assert.Equal("PARACETAMOL 500", lines.Rows(0)("ITC_DESC"))
        Assert.Equal(100D, CDec(lines.Rows(0)("PDN_QTY")))
        Assert.Equal(10D, CDec(lines.Rows(0)("PDN_FREE")))
        Assert.Equal("B12", lines.Rows(0)("ITC_BATCHNO"))
        ' The held GRN's master and line rows are gone once it is saved.
        Assert.Equal(0L, TestDb.Rows("SELECT count(*) FROM purmast_hold").Rows(0)(0))
        Assert.Equal(0L, TestDb.Rows("SELECT count(*) FROM purdetl_hold").Rows(0)(0))
    End Sub

    ''' <summary>
    ''' The claim line carries return type 'D', which must be copied into the statement's line.
    ''' </summary>
    <Fact>
    Public Sub ReturnStatementKeepsTheReturnTypeOfItsLine()
        TestDb.StartPage()
        Try
            TestDb.Empty("crnotemast", "crnotedetl", "hospital", "purclaimast", "purclaidetl")
            ' Hospital 01's financial year starts in month 4.
            TestDb.Exec("INSERT INTO hospital (ho_code, hon_fmonth) VALUES ('01', 4)")
            TestDb.Exec("INSERT INTO purclaimast (pcc_slno, pc_no, su_code) VALUES ('PC1', '000001', 'SU1')")
            TestDb.Exec("INSERT INTO purclaidetl (pcc_slno, it_code, itc_doctype, itc_docno, itc_slno, pdn_qty) VALUES ('PC1', 'IT01', 'P', 'PU1', '1', 10)")
            Dim line As New ReturnStatementDetailDTO With {.CRC_TYPE = "C"c, .CRC_DOCSLNO = "PC1", .IT_CODE = "IT01", .CRC_ITCDOCNO = "PU1", .CRC_DOCTYPE = "P", .CRC_ITCSLNO = "1",
                .ITC_MRPTYPE = "N"c, .ITC_PURTYPE = "N"c, .CrnQuantity = 4, .PRC_RETTYPE = "D"c}

            Dim slno = New PharmacyStoreBLL().SaveReturnStatement(New ReturnStatementMasterDTO With {.SuCode = "SU1", .RefNo = "INV-1", .usCode = "ADMN", .StCode = "ST1", .MhCode = "01"},
                                                                 New List(Of ReturnStatementDetailDTO) From {line}, Nothing)

            Assert.Equal("D", TestDb.Rows("SELECT prc_rettype FROM crnotedetl WHERE cr_slno = $1", slno).Rows(0)(0))
        Finally
            TestDb.Empty("crnotemast", "crnotedetl", "hospital", "purclaimast", "purclaidetl")
        End Try
    End Sub

    ''' <summary>
    ''' Both searches ask for pending orders ('PendPO'), one by order number and one by serial; an
    ''' order whose units and free boxes were all received must appear in neither.
    ''' </summary>
    <Fact>
    Public Sub PendingOrderSearchesDropAnOrderWhoseBoxFreeGoodsWereAllSupplied()
        TestDb.StartPage()
        TestDb.Empty("pordmast", "porddetl", "supplier", "meddesc", "uom", "tax")
        Try
            TestDb.Exec("INSERT INTO supplier (su_code, suc_name) VALUES ('SU1', 'CITY DRUG HOUSE')")
            TestDb.Exec("INSERT INTO uom (un_code, unc_alias) VALUES ('U1', 'NOS')")
            TestDb.Exec("INSERT INTO tax (tx_code, txc_desc) VALUES ('T5', 'GST 5')")
            TestDb.Exec("INSERT INTO meddesc (it_code, itc_desc, un_code, itn_pack, itn_strip) VALUES ('IT01', 'PARACETAMOL 500', 'U1', 10, 10)")
            TestDb.Exec("INSERT INTO pordmast (poc_slno, po_no, st_code, su_code) VALUES ('PS1', '000021', 'ST1', 'SU1')")
            ' 2 boxes and 1 free box of 10 x 10 ordered; 200 units and 100 free units came in.
            TestDb.Exec("INSERT INTO porddetl (poc_slno, po_no, it_code, tx_code, itc_purtype, itc_fretype, pdn_qty, pdn_free, pon_pack, itn_strip, pdn_supqty, pdn_supfrqty, pdn_order) " &
                        "VALUES ('PS1', '000021', 'IT01', 'T5', 'B', 'B', 2, 1, 10, 10, 200, 100, 1)")

            Assert.Equal(0, New PharmacyStoreBLL().GetSupplierDetailsforCommonSearch("ST1", "PendPO", "", "", "000021").Rows.Count)
            Assert.Equal(0, New PharmacyStoreBLL().GetSupplierInDetailsforCommonSearch("PS1", "PendPO").Rows.Count)
        Finally
            TestDb.Empty("pordmast", "porddetl", "supplier", "meddesc", "uom", "tax")
        End Try
    End Sub

    ''' <summary>
    ''' Purchase type 'N' for the 10 ordered units and free type 'B' for the 2 free boxes, with pack
    ''' 10 and strip 10, so a free box is 100 units.
    ''' </summary>
    <Fact>
    Public Sub PendingOrderLineOwesItsBoxFreeQuantityLessTheBoxesSupplied()
        TestDb.StartPage()
        Try
            TestDb.Empty("porddetl", "meddesc", "medcategory", "tax")
            TestDb.Exec("INSERT INTO medcategory (mc_code, mcc_batchrqd) VALUES ('TB', 'Y')")
            TestDb.Exec("INSERT INTO meddesc (it_code, itc_desc, mc_code) VALUES ('AMX', 'AMOXYCILLIN 500MG', 'TB')")
            TestDb.Exec("INSERT INTO tax (tx_code, txn_purper) VALUES ('T0', 0)")
            TestDb.Exec("INSERT INTO porddetl (poc_slno, it_code, pdn_qty, itc_purtype, pdn_free, itc_fretype, pon_pack, itn_strip, tx_code, poc_mhcode, st_code) " &
                        "VALUES ('PO1', 'AMX', 10, 'N', 2, 'B', 10, 10, 'T0', '01', 'S75')")
            ' The supplied free quantity, 100 units, is set after the insert on every porddetl
            ' row.
            TestDb.Exec("UPDATE porddetl SET pdn_supfrqty = 100")

            Dim owed = New PharmacyStoreBLL().GetPendingPurchaseOrderItemsByPocSlNo("S75", "PO1").Rows(0)

            ' 100 supplied units are one box, so the balance is 2 − 1 = 1 box.
            Assert.Equal(1D, CDec(owed("bal_FREE")))
            ' A free box line with no pack recorded counts its pack as 1.
            TestDb.Exec("INSERT INTO porddetl (poc_slno, it_code, pdn_qty, itc_purtype, pdn_free, itc_fretype, itn_strip, pdn_supfrqty, tx_code, poc_mhcode, st_code) " &
                        "VALUES ('PO2', 'AMX', 10, 'N', 2, 'B', 10, 10, 'T0', '01', 'S75')")
            ' With pack 1 and strip 10 a box is 10 units: the 10 supplied make one box, leaving 2
            ' − 1 = 1.
            Assert.Equal(1D, CDec(New PharmacyStoreBLL().GetPendingPurchaseOrderItemsByPocSlNo("S75", "PO2").Rows(0)("bal_FREE")))
        Finally
            TestDb.Empty("porddetl", "meddesc", "medcategory", "tax")
        End Try
    End Sub

    ''' <summary>
    ''' AMX has 40 in S75 and 7 in S76; issue SI1 is from S75.
    ''' </summary>
    <Fact>
    Public Sub StoreIssueReadWithoutItsStoreCodeListsItsLines()
        TestDb.StartPage()
        Try
            TestDb.Empty("sismedmast", "sismeddetl", "pstmeddetl", "pstmedstock", "meddesc", "medcategory", "outlet", "strmedmast", "strmeddetl", "pstparam")
            TestDb.Exec("INSERT INTO medcategory (mc_code, mcc_batchrqd) VALUES ('TB', 'Y')")
            TestDb.Exec("INSERT INTO meddesc (it_code, itc_desc, mc_code) VALUES ('AMX', 'AMOXYCILLIN 500MG', 'TB')")
            TestDb.Exec("INSERT INTO pstmeddetl (it_code, st_code, itn_qoh) VALUES ('AMX', 'S75', 40)")
            TestDb.Exec("INSERT INTO pstmeddetl (it_code, st_code, itn_qoh) VALUES ('AMX', 'S76', 7)")
            TestDb.Exec("INSERT INTO sismedmast (sic_slno, si_no, st_code, ou_code) VALUES ('SI1', '000001', 'S75', 'PH1')")
            TestDb.Exec("INSERT INTO sismeddetl (sic_slno, it_code, sin_qty) VALUES ('SI1', 'AMX', 0)")

            ' Read by the issue serial alone, the store is taken from the issue, so its one line
            ' reports S75's 40 on hand.
            Dim lines = New PharmacyStoreBLL().GetStoreIssueDetails("SI1")

            Assert.Equal({40D}, lines.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("Qoh"))).ToArray())
        Finally
            TestDb.Empty("sismedmast", "sismeddetl", "pstmeddetl", "pstmedstock", "meddesc", "medcategory", "outlet", "strmedmast", "strmeddetl", "pstparam")
        End Try
    End Sub

    ''' <summary>
    ''' The evaluation row's remarks land in the remarks column, and the save returns True.
    ''' </summary>
    <Fact>
    Public Sub VendorEvaluationMasterSaveReportsSuccess()
        TestDb.StartPage()
        Try
            TestDb.Empty("vendor_evalmast")

            Assert.True(New PharmacyStoreBLL().saveVenderEavlMastData(New List(Of venerEvalMast) From {New venerEvalMast With {.VEN_SLNO = 1, .VEC_Remarks = "ON TIME"}}))
            Assert.Equal("ON TIME", TestDb.Rows("SELECT remarks FROM vendor_evalmast WHERE ven_slno = 1").Rows(0)(0))
        Finally
            TestDb.Empty("vendor_evalmast")
        End Try
    End Sub

    ''' <summary>
    ''' The supplier's name and the outlet's description contain apostrophes; both cancels must
    ''' still succeed and set their flags.
    ''' </summary>
    <Fact>
    Public Sub QuotationAndIndentAreCancelledWhenTheSupplierOrOutletNameHasAnApostrophe()
        TestDb.StartPage()
        TestDb.Empty("quotationmast", "quotationdetl", "supplier", "applog", "indentmast", "outlet", "store", "strmeddetl")
        Try
            TestDb.Exec("INSERT INTO supplier (su_code, suc_name) VALUES ('SU1', 'D''SOUZA PHARMA')")
            TestDb.Exec("INSERT INTO quotationmast (quc_slno, qu_no, qud_date, su_code, us_code) VALUES ('QS1', '000005', DATE '2024-03-05', 'SU1', 'ADMN')")
            TestDb.Exec("INSERT INTO outlet (ou_code, ouc_desc) VALUES ('OU1', 'ST. MARY''S WARD')")
            TestDb.Exec("INSERT INTO store (st_code, stc_desc) VALUES ('ST1', 'MAIN STORE')")
            TestDb.Exec("INSERT INTO indentmast (inc_slno, in_no, ind_date, inc_type, ou_code, st_code, us_code) VALUES ('IS1', '000009', DATE '2024-03-05', 'S', 'OU1', 'ST1', 'ADMN')")

            Assert.True(New PharmacyStoreBLL().UpdateCancelQuotation("QS1", "RATES CHANGED", "ADMN", "01"))
            Assert.True(New PharmacyStoreBLL().UpdateIndentCancellation("IS1", "ADMN", "ST1"))

            Assert.Equal("Y", TestDb.Rows("SELECT quc_cancel FROM quotationmast WHERE quc_slno = 'QS1'").Rows(0)(0))
            Assert.Equal("Y", TestDb.Rows("SELECT inc_cancel FROM indentmast WHERE inc_slno = 'IS1'").Rows(0)(0))
            ' The quotation's before-image in applog quotes the supplier name with its apostrophe
            ' intact, in the exact spacing shown.
            Assert.Equal("TEMPORARY  ( D'SOUZA PHARMA ) ", TestDb.Rows("SELECT apc_before FROM applog WHERE apc_docno = '000005'").Rows(0)(0))
        Finally
            TestDb.Empty("quotationmast", "quotationdetl", "supplier", "applog", "indentmast", "outlet", "store", "strmeddetl")
        End Try
    End Sub

    ''' <summary>
    ''' The order and temporary GRN lines are box type 'B', with no strip or pack on the lines or on
    ''' the item master; each search must still return its one line.
    ''' </summary>
    <Fact>
    Public Sub OrderAndTemporaryGrnLinesAreListedForABoxItemWithNoStripOrPackRecorded()
        TestDb.StartPage()
        TestDb.Empty("pordmast", "porddetl", "grnmast", "grndetl", "pstmedstock", "pstmeddetl", "supplier", "meddesc", "uom", "tax")
        Try
            TestDb.Exec("INSERT INTO supplier (su_code, suc_name) VALUES ('SU1', 'CITY DRUG HOUSE')")
            TestDb.Exec("INSERT INTO uom (un_code, unc_alias) VALUES ('U1', 'NOS')")
            TestDb.Exec("INSERT INTO tax (tx_code, txc_desc) VALUES ('T5', 'GST 5')")
            TestDb.Exec("INSERT INTO meddesc (it_code, itc_desc, un_code) VALUES ('IT02', 'GAUZE ROLL', 'U1')")
            TestDb.Exec("INSERT INTO pordmast (poc_slno, po_no, st_code, su_code) VALUES ('PS2', '000022', 'ST1', 'SU1')")
            TestDb.Exec("INSERT INTO porddetl (poc_slno, po_no, it_code, tx_code, itc_purtype, itc_fretype, pdn_qty, pdn_free, pdn_order) VALUES ('PS2', '000022', 'IT02', 'T5', 'B', 'B', 5, 1, 1)")
            TestDb.Exec("INSERT INTO grnmast (grc_slno, gr_no, st_code, su_code) VALUES ('GS2', '000023', 'ST1', 'SU1')")
            TestDb.Exec("INSERT INTO grndetl (grc_slno, gr_no, it_code, tx_code, itc_purtype, itc_fretype, grn_qty, grn_free, itc_slno, st_code) VALUES ('GS2', '000023', 'IT02', 'T5', 'B', 'B', 5, 1, '1', 'ST1')")

            Assert.Equal(1, New PharmacyStoreBLL().GetSupplierInDetailsforCommonSearch("PS2", "PO").Rows.Count)
            Assert.Equal(1, New PharmacyStoreBLL().GetSupplierInDetailsforCommonSearch("GS2", "TmpGRN").Rows.Count)
        Finally
            TestDb.Empty("pordmast", "porddetl", "grnmast", "grndetl", "pstmedstock", "pstmeddetl", "supplier", "meddesc", "uom", "tax")
        End Try
    End Sub

    ''' <summary>
    ''' Order PO1 asks 130 with 10 cancelled; temporary GRN G1 already brought 20 of IT01 against
    ''' PO1 and holds 50 of IT02 of its own.
    ''' </summary>
    <Fact>
    Public Sub GrnLinesAgainstAnOrderAndATemporaryGrnRecomputeTheirClosing()
        TestDb.StartPage()
        TestDb.Empty("purmast", "purdetl", "pordmast", "porddetl", "grnmast", "grndetl", "pstparam", "pstmedstock", "meddesc", "medcategory")
        TestDb.Exec("INSERT INTO pordmast (poc_slno, poc_close) VALUES ('PO1', 'N')")
        TestDb.Exec("INSERT INTO porddetl (poc_slno, it_code, pdn_qty, pon_canqty) VALUES ('PO1', 'IT01', 130, 10)")
        TestDb.Exec("INSERT INTO grnmast (grc_slno, grc_closed) VALUES ('G1', NULL)")
        TestDb.Exec("INSERT INTO grndetl (grc_slno, it_code, grn_qty, grc_type, grc_docno) VALUES ('G1', 'IT01', 20, 'P', 'PO1'), ('G1', 'IT02', 50, 'D', NULL)")
        ' The GRN takes 100 of IT01 against the order and 30 of IT02 against G1.
        Dim grn As New GRNMasterDTO With {.SupplierCode = "SU1", .PucType = "C"c, .UsCode = "ADMN", .StoreCode = "ST1", .HoCode = "01",
            .ListDetailDTO = New List(Of GRNDetailsDTO) From {
                New GRNDetailsDTO With {.ItemCode = "IT01", .ItcBatchNo = "B12", .PdnQty = 100, .PdcType = "P"c, .PdcDocNo = "PO1", .ItcSlNo = "1", .MccBatchRequired = "Y"c},
                New GRNDetailsDTO With {.ItemCode = "IT02", .ItcBatchNo = "B13", .PdnQty = 30, .PdcType = "G"c, .PdcDocNo = "G1", .ItcSlNo = "2", .MccBatchRequired = "Y"c}}}

        Assert.Equal("T", New PharmacyStoreBLL().SaveGRN(grn))

        ' 20 + 100 = 120 covers the 130 ordered less 10 cancelled, so the order closes.
        Assert.Equal("Y", TestDb.Rows("SELECT poc_close FROM pordmast").Rows(0)(0))
        ' 30 of G1's 50 leaves 20 outstanding, so G1 is recomputed from NULL to 'N'.
        Assert.Equal("N", TestDb.Rows("SELECT grc_closed FROM grnmast").Rows(0)(0))
    End Sub

    ''' <summary>
    ''' The last temporary GRN is '0000000003' numbered '000009', so the new one must take
    ''' '0000000004' and '000010'.
    ''' </summary>
    <Fact>
    Public Sub TemporaryGrnIsWrittenUnderTheNextNumbersAndReadBack()
        TestDb.StartPage()
        TestDb.Empty("grnmast", "grndetl", "pstparam", "pstmedstock", "supplier", "medmanuf")
        TestDb.Exec("INSERT INTO grnmast (grc_slno, gr_no, st_code, su_code) VALUES ('0000000003', '000009', 'ST1', 'SU1')")
        TestDb.Exec("INSERT INTO supplier (su_code, suc_name) VALUES ('SU1', 'CITY DRUG HOUSE')")
        TestDb.Exec("INSERT INTO medmanuf (mf_code, mfc_desc) VALUES ('MF1', 'GOOD PHARMA')")
        ' A delivery note with one line of 50 at 10 that needs no batch.
        Dim grn As New TemporaryGrnMasterDTO With {.SupplierCode = "SU1", .GRC_DELNO = "DC-55", .GRD_DELDATE = New Date(2024, 3, 4), .GrnAmount = 500, .UesrCode = "ADMN",
            .StoreCode = "ST1", .HoCode = "01", .GRC_MFCODE = "MF1",
            .ListDetailDTO = New List(Of TemporaryGrnDetailsDTO) From {
                New TemporaryGrnDetailsDTO With {.ItemCode = "IT01", .BatchRequired = "N"c, .GRC_TYPE = "D"c, .Strip = 10, .Pack = 10, .ITC_SLNO = "1", .GRN_QTY = 50,
                                                 .GRN_RATE = 10, .ITN_MRP = 12, .TaxCode = "T5", .StoreCode = "ST1"}}}

        Dim saved = New PharmacyStoreBLL().SaveTemporaryGRN(grn)

        ' The master comes back as a list of DTOs rather than a DataTable.
        Dim master = CType(New PharmacyStoreBLL().GetTemperoryGrnMasterBySlNo(saved.GrcSLNO), List(Of TemporaryGrnMasterDTO))(0)
        Assert.Equal("0000000004", saved.GrcSLNO)
        Assert.Equal("000010", master.GR_NO)
        Assert.Equal("CITY DRUG HOUSE", master.SupplierName)
        Assert.Equal("DC-55", master.GRC_DELNO)
        ' GrnAmount is a Double.
        Assert.Equal(500.0, master.GrnAmount)
        Assert.Equal("N", master.GRC_CANCEL.ToString())
        Dim line = TestDb.Rows("SELECT it_code, grn_qty, itc_batchno, itd_expdate, grc_cancel FROM grndetl WHERE grc_slno = '0000000004'").Rows(0)
        Assert.Equal(50D, CDec(line("grn_qty")))
        ' With no batch required, the line's batch number is the GRN serial itself.
        Assert.Equal("0000000004", line("itc_batchno"))
        ' Its expiry is set ten years from today.
        Assert.Equal(Today.AddYears(10), line("itd_expdate"))
    End Sub

    ''' <summary>
    ''' HoldingGRN runs with the session's store counter set to S1, the GRN's own store.
    ''' </summary>
    <Fact>
    Public Sub NewHeldGrnIsKeptUnderANewSerialWithItsLines()
        TestDb.StartPage()
        System.Web.HttpContext.Current.Session("StoreCounter") = "S1"
        ' The table list is passed whole to TestDb.Empty before and after.
        Dim tables = {"purmast_hold", "purdetl_hold", "puritemcharges_hold", "purothr_hold", "purmast", "meddesc", "medcategory", "applog"}
        TestDb.Empty(tables)
        Try
            TestDb.Exec("INSERT INTO medcategory (mc_code, mcc_stockable) VALUES ('TB', 'Y')")
            TestDb.Exec("INSERT INTO meddesc (it_code, itc_desc, mc_code) VALUES ('PCM', 'PARACETAMOL 500', 'TB')")
            Dim grn As New GRNMasterDTO With {.SupplierCode = "SU1", .PucType = "C"c, .PucApproval = "N"c, .PucBillno = "B-7", .PudDate = Today, .PudBillDate = Today,
                .PudRecdDate = Today, .PunAmount = 500, .Usercode = "ADMN", .StoreCode = "S1", .HoCode = "01", .PayDueDate = Today,
                .ListDetailDTO = New List(Of GRNDetailsDTO) From {New GRNDetailsDTO With {.ItemCode = "PCM", .MccBatchRequired = "Y"c, .ItcBatchNo = "B1",
                    .ItdExpDate = Today.AddYears(1), .ItcPType = "N"c, .ItcFreeType = "N"c, .ItcMrpType = "M"c, .PdcType = "P"c, .ItcFlag = "N"c, .PdcDocType = " "c, .PdnQty = 50}}}

            ' With no held GRN yet, the first one takes serial '0000000001' and number '000001',
            ' and 'T' reports success.
            Assert.Equal("T", New PharmacyStoreBLL().HoldingGRN(grn))

            ' Master and line are both kept in the hold tables under the new serial.
            Assert.Equal({"0000000001 000001 B-7"}, TestDb.Rows("SELECT puc_slno || ' ' || pu_no || ' ' || puc_billno FROM purmast_hold").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray())
            Assert.Equal({"0000000001 PCM B1"}, TestDb.Rows("SELECT puc_slno || ' ' || it_code || ' ' || itc_batchno FROM purdetl_hold").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray())
        Finally
            TestDb.Empty(tables)
        End Try
    End Sub

    ''' <summary>
    ''' Enquiry Q1, number '000004', already exists with a stored date; the save edits it with a
    ''' reason and one line.
    ''' </summary>
    <Fact>
    Public Sub EnquiryWithoutLinesIsEditedAndLoggedUnderItsDate()
        TestDb.StartPage()
        System.Web.HttpContext.Current.Session("StoreCounter") = "S1"
        Dim tables = {"hospital", "quotenquirymast", "quotenquirydetl", "supplier", "meddesc", "applog"}
        TestDb.Empty(tables)
        Try
            TestDb.Exec("INSERT INTO hospital (ho_code, hon_fmonth) VALUES ('01', 4)")
            TestDb.Exec("INSERT INTO supplier (su_code, suc_name) VALUES ('SU1', 'CITY DRUG HOUSE')")
            TestDb.Exec("INSERT INTO quotenquirymast (qec_slno, qe_no, st_code, su_code, mh_code, us_code, qed_date) VALUES ('Q1', '000004', 'S1', 'SU1', '01', 'ADMN', $1)", New Date(2024, 3, 25))
            Dim enquiry As New QuotationEnquiryDto With {
                .masterlist = New List(Of QuotationEnquiryMstDto) From {New QuotationEnquiryMstDto With {.qec_slno = "Q1", .qe_no = "000004", .st_code = "S1", .su_code = "SU1",
                    .qec_remarks = "MONTHLY RATES", .us_code = "ADMN", .mh_code = "01", .editreason = "ADD ITEM"}},
                .itemlist = New List(Of QuotationEnquiryDtlsDto) From {New QuotationEnquiryDtlsDto With {.it_code = "PCM", .qdn_qty = 100}}}

            ' Editing returns the existing serial rather than a new one.
            Assert.Equal("Q1", New PharmacyStoreBLL().SaveQuotationEnquiry(enquiry))

            Assert.Equal({"PCM"}, TestDb.Rows("SELECT it_code FROM quotenquirydetl WHERE qec_slno = 'Q1'").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray())
            ' The change is logged under the enquiry's stored date, not today.
            Assert.Equal(New Date(2024, 3, 25), TestDb.Rows("SELECT apd_docdate FROM applog WHERE apc_docno = 'Q1'").Rows(0)(0))
        Finally
            TestDb.Empty(tables)
        End Try
    End Sub

    ''' <summary>
    ''' Order P1 is locked by screen POA; P2 is not locked.
    ''' </summary>
    <Fact>
    Public Sub OrderLockedUnderAnotherScreenIsNotReportedForAnOrderNotLocked()
        TestDb.StartPage()
        Dim tables = {"transblcklog", "pordmast"}
        TestDb.Empty(tables)
        Try
            TestDb.Exec("INSERT INTO pordmast (poc_slno, po_no, st_code) VALUES ('P1', '000001', 'S1'), ('P2', '000002', 'S1')")
            TestDb.Exec("INSERT INTO transblcklog (trc_pkslno, trc_module, trc_screen) VALUES ('P1', 'PS', 'POA')")
            Dim entry As New TransBlockLoc With {.SerialNo = "P2", .ModuleCode = "PS", .ScreenCode = "POE", .UserCode = "ADMN"}

            ' Checking P2 against screen POA reports nothing, an empty string.
            Assert.Equal("", New PharmacyStoreBLL().GetLockedPurchaseOrderes(New List(Of TransBlockLoc) From {entry}, "POA"))
        Finally
            TestDb.Empty(tables)
        End Try
    End Sub

    ''' <summary>
    ''' Quotation QS1 of hospital 01 prices PCM, whose generic G1 is active and whose category is
    ''' TB.
    ''' </summary>
    <Fact>
    Public Sub LevelFourSelectionListsTheQuotationsOfTheGivenDates()
        TestDb.StartPage()
        Dim tables = {"quotationmastsupp", "quotationdetlsupp", "meddesc", "tax", "medgencomb", "medcategory", "supplier", "medmanuf"}
        TestDb.Empty(tables)
        Try
            TestDb.Exec("INSERT INTO quotationmastsupp (quc_slno, qu_no, qud_date, quc_mhcode, su_code) VALUES ('QS1', '000001', $1, '01', 'SU1')", New Date(2024, 3, 25))
            TestDb.Exec("INSERT INTO quotationdetlsupp (quc_slno, it_code, qun_rate) VALUES ('QS1', 'PCM', 10)")
            TestDb.Exec("INSERT INTO meddesc (it_code, itc_desc, mc_code, cm_code) VALUES ('PCM', 'PARACETAMOL 500', 'TB', 'G1')")
            TestDb.Exec("INSERT INTO medgencomb (cm_code, cmc_desc, cmc_status) VALUES ('G1', 'PARACETAMOL', 'Y')")
            TestDb.Exec("INSERT INTO medcategory (mc_code, mcc_alias) VALUES ('TB', 'TAB')")

            ' The quotation's date lies inside the range, so it is listed.
            Dim listed = New PharmacyStoreBLL().GetLevel4sel(1, "G1", "TB", New Date(2024, 3, 1), New Date(2024, 3, 31))

            Assert.Equal({"000001"}, listed.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("QU_NO"))).ToArray())
        Finally
            TestDb.Empty(tables)
        End Try
    End Sub

    ''' <summary>
    ''' The only batch expires today and still holds 20.
    ''' </summary>
    <Fact>
    Public Sub BatchExpiringTodayStaysInTheBatchHistory()
        TestDb.StartPage()
        Dim tables = {"sismeddetl", "pstmedstop", "stkadjpst", "pstmedstock", "tax", "supplier"}
        TestDb.Empty(tables)
        Try
            TestDb.Exec("INSERT INTO tax (tx_code, txc_desc) VALUES ('T5', 'GST 5')")
            TestDb.Exec("INSERT INTO pstmedstock (it_code, st_code, itc_batchno, itd_expdate, itn_qty, tx_code) VALUES ('PCM', 'S1', 'B1', $1, 20, 'T5')", Today)

            ' The history must list it: a batch is not dropped on its expiry day.
            Dim history = New PharmacyStoreBLL().GetBatchHistory("S1", "PCM")

            Assert.Equal({"B1"}, history.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("ITC_BATCHNO"))).ToArray())
        Finally
            TestDb.Empty(tables)
        End Try
    End Sub

    ''' <summary>
    ''' The last claim is '4' numbered '000004', so the new claim must take '5' and '000005'.
    ''' </summary>
    <Fact>
    Public Sub PurchaseClaimIsWrittenWithItsLinesAndReadBack()
        TestDb.StartPage()
        TestDb.Empty("purclaimast", "purclaidetl", "pstparam", "supplier", "meddesc")
        TestDb.Exec("INSERT INTO purclaimast (pcc_slno, pc_no, st_code, su_code) VALUES ('4', '000004', 'ST1', 'SU1')")
        TestDb.Exec("INSERT INTO supplier (su_code, suc_name) VALUES ('SU1', 'CITY DRUG HOUSE')")
        TestDb.Exec("INSERT INTO meddesc (it_code, itc_desc) VALUES ('IT01', 'PARACETAMOL 500')")
        ' One line of 6 at 10 gives the total 60; a second line is marked removed.
        Dim claim As New PurchaseClaimDTO With {.SupplierCode = "SU1", .CreditOrCash = "C"c, .PurClaimDesc = "SHORT SUPPLY", .PurClaimTotalAmnt = 60, .PurClaimUserCode = "ADMN",
            .StoreCode = "ST1", .HoCode = "01",
            .PurchaseClaimDetail = New List(Of PurchaseClaimDetailDTO) From {
                New PurchaseClaimDetailDTO With {.ItemCode = "IT01", .BatchNo = "B12", .Qty = 6, .Rate = 10, .Amount = 60, .TaxCode = "T5", .ItemSlno = "1", .DocNo = "0000000007", .DocType = "P"c},
                New PurchaseClaimDetailDTO With {.ItemCode = "IT01", .BatchNo = "B13", .Qty = 1, .Amount = 10, .Removed = True}}}

        ' The claim serial is converted with CStr before reading back.
        Dim slno = New PharmacyStoreBLL().SavePurchaseClaim(claim)

        Dim master As DataTable = New PharmacyStoreBLL().GetPurchaseClaimMaster(CStr(slno))
        Dim lines As DataTable = New PharmacyStoreBLL().GetPurchaseClaimDetails(CStr(slno))
        Assert.Equal("5", slno)
        Assert.Equal("000005", master.Rows(0)("PC_NO"))
        Assert.Equal("CITY DRUG HOUSE", master.Rows(0)("SUC_NAME"))
        Assert.Equal("SHORT SUPPLY", master.Rows(0)("PCC_DESC"))
        Assert.Equal(60D, CDec(master.Rows(0)("PCN_AMOUNT")))
        Assert.Equal(1, lines.Rows.Count)
        Assert.Equal("PARACETAMOL 500", lines.Rows(0)("ITC_DESC"))
        Assert.Equal(6D, CDec(lines.Rows(0)("PDN_QTY")))
        ' The line carries the header's supplier SU1.
        Assert.Equal("SU1", lines.Rows(0)("SU_CODE"))
    End Sub

    ''' <summary>
    ''' In outlet OU1, IT01's minimum level is 20. In store ST1 it has 5 on hand with levels 10, 30
    ''' and 60.
    ''' </summary>
    <Fact>
    Public Sub ReorderLevelsAreReadForTheItemInTheOutletAndAtTheChosenLevel()
        TestDb.StartPage()
        TestDb.Empty("phameddetl", "vw_itempendingmarkqty", "pstmeddetl", "meddesc", "tax", "medcategory", "uom", "medstore", "itemsupplier", "medmanuf")
        TestDb.Exec("INSERT INTO phameddetl (ou_code, it_code, itn_reminlvl, itn_reorderqty, itn_qoh) VALUES ('OU1', 'IT01', 20, 50, 5)")
        TestDb.Exec("INSERT INTO vw_itempendingmarkqty (ou_code, it_code) VALUES ('OU1', 'IT01')")
        TestDb.Exec("INSERT INTO pstmeddetl (st_code, psc_mhcode, it_code, itn_qoh, itn_reminlvl, itn_remedlvl, itn_remaxlvl) VALUES ('ST1', '01', 'IT01', 5, 10, 30, 60)")
        TestDb.Exec("INSERT INTO meddesc (it_code, itc_desc, tx_code, mc_code, un_code, mf_code, itc_status) VALUES ('IT01', 'PARACETAMOL 500', 'T5', 'TB', 'NO', 'MF1', 'Y')")
        TestDb.Exec("INSERT INTO tax (tx_code, txc_desc) VALUES ('T5', 'GST 5')")
        TestDb.Exec("INSERT INTO medcategory (mc_code, mcc_desc) VALUES ('TB', 'TABLETS')")
        TestDb.Exec("INSERT INTO uom (un_code, unc_alias) VALUES ('NO', 'NOS')")
        TestDb.Exec("INSERT INTO medstore (st_code, it_code) VALUES ('ST1', 'IT01')")
        TestDb.Exec("INSERT INTO itemsupplier (su_code, it_code) VALUES ('SU1', 'IT01')")
        TestDb.Exec("INSERT INTO medmanuf (mf_code, mfc_desc) VALUES ('MF1', 'GOOD PHARMA')")

        Dim outlet As DataTable = New PharmacyStoreBLL().GetReorderLevel("IT01", "OU1")
        ' Asked for the 'MED' level, the store row reports 'Medium' with a reorder and unit
        ' quantity of 30, the medium level itself rather than 30 less the 5 on hand.
        Dim forPO = CType(New PharmacyStoreBLL().GetReorderLevelItemForPO("MED", "01", "ST1", "SU1"), DataTable)

        Assert.Equal(1, outlet.Rows.Count)
        Assert.Equal(20D, CDec(outlet.Rows(0)("ITN_REMINLVL")))
        Assert.Equal("Medium", forPO.Rows(0)("REORDERLEVEL"))
        Assert.Equal("Medium Reorder Level", forPO.Rows(0)("REMARKS1"))
        Assert.Equal(30D, CDec(forPO.Rows(0)("REOQTY")))
        Assert.Equal(30D, CDec(forPO.Rows(0)("UNITQTY")))
    End Sub

    ''' <summary>
    ''' PO1 in ST1 has an approver and a remark; PO2 in ST2 has neither but one approval completed.
    ''' Neither has had anything supplied.
    ''' </summary>
    <Fact>
    Public Sub ApprovedOrdersOfEveryStoreAreListedAndEachCancelLogsItsOwnApproval()
        TestDb.StartPage()
        TestDb.Empty("pordmast", "porddetl", "pordapprovaldetl", "applog", "supplier", "users", "pstparam")
        TestDb.Exec("INSERT INTO pordmast (poc_slno, po_no, st_code, su_code, us_code, poc_mhcode, pod_date, po_appr_usr, poc_appremark, pon_totapprovalscomp) VALUES " &
                    "('PO1', '000001', 'ST1', 'SU1', 'ADMN', '01', current_date, 'RAVI', 'PRICE OK', 0), ('PO2', '000002', 'ST2', 'SU1', 'ADMN', '01', current_date, NULL, NULL, 1)")
        TestDb.Exec("INSERT INTO porddetl (poc_slno, it_code, pdn_supqty, pdn_supfrqty) VALUES ('PO1', 'IT01', 0, 0), ('PO2', 'IT01', 0, 0)")
        TestDb.Exec("INSERT INTO supplier (su_code, suc_name) VALUES ('SU1', 'CITY DRUG HOUSE')")
        TestDb.Exec("INSERT INTO users (us_code, usc_name) VALUES ('ADMN', 'ADMIN')")
        TestDb.Exec("INSERT INTO pstparam (st_code, psc_desc) VALUES ('ST1', 'MAIN STORE'), ('ST2', 'SUB STORE')")

        Dim listed As DataTable = New PharmacyStoreBLL().POApprovedList(Date.Today, Date.Today, hocode:="01")
        Dim result = New PharmacyStoreBLL().CancelPOApprDisp(New List(Of POApprove) From {New POApprove With {.POC_SLNO = "PO1"}, New POApprove With {.POC_SLNO = "PO2"}}, "", "", "")

        ' Orders of both stores are listed for hospital 01; the numbers are sorted before
        ' comparing.
        Assert.Equal({"000001", "000002"}, listed.Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("PO_NO"))).OrderBy(Function(n) n).ToArray())
        ' Cancelling both approvals reports 'Success'.
        Assert.Equal("Success", result)
        Dim logged = TestDb.Rows("SELECT apc_before FROM applog WHERE apc_docno = 'PO2'").Rows
        ' PO2 is logged once, and its before-image carries none of PO1's approver or remark.
        Assert.Equal(1, logged.Count)
        Assert.DoesNotContain("RAVI", CStr(logged(0)(0)))
        Assert.DoesNotContain("PRICE OK", CStr(logged(0)(0)))
    End Sub

    ''' <summary>
    ''' ADMN has slabs in hospital 01 up to 1000 at level 1 and in hospital 02 up to 9000 at level
    ''' 2; ADMN's group 7 has one in 01 up to 5000 at level 3.
    ''' </summary>
    <Fact>
    Public Sub ApprovalLimitsComeFromTheUsersHospitalAndTheirOwnSlabs()
        TestDb.StartPage()
        TestDb.Empty("poapprovalslab", "poapprovalusers", "users")
        TestDb.Exec("INSERT INTO users (us_code, usc_name, grp_key) VALUES ('ADMN', 'ADMIN', 7)")
        TestDb.Exec("INSERT INTO poapprovalslab (psn_slno) VALUES (1), (2), (3)")
        TestDb.Exec("INSERT INTO poapprovalusers (psn_slno, psc_uscode, psc_grpkey, psc_mhcode, psn_amountto, psn_applevel, psc_forallpo) VALUES " &
                    "(1, 'ADMN', NULL, '01', 1000, 1, 'N'), (2, 'ADMN', NULL, '02', 9000, 2, 'N'), (3, NULL, '7', '01', 5000, 3, 'N')")

        Dim limits As DataTable = New PharmacyStoreBLL().GetPOApprovalUser("ADMN")

        ' Only the hospital 01 slabs come back, the group slab with them, level 3 ahead of level
        ' 1.
        Assert.Equal({5000D, 1000D}, limits.Rows.Cast(Of DataRow)().Select(Function(r) CDec(r("MAXLIMIT"))).ToArray())
        Assert.Equal({3D, 1D}, limits.Rows.Cast(Of DataRow)().Select(Function(r) CDec(r("PSN_APPLEVEL"))).ToArray())
    End Sub

    ''' <summary>
    ''' IT01 is fully supplied (10 of 10) and IT02 not at all (0 of 10).
    ''' </summary>
    <Fact>
    Public Sub FollowupCancellingASuppliedLineLeavesTheOrderOpenWhileAnotherLineIsShort()
        TestDb.StartPage()
        TestDb.Empty("pordmast", "porddetl", "po_followupdetl")
        TestDb.Exec("INSERT INTO pordmast (poc_slno, po_no, poc_close) VALUES ('PO1', '000001', 'N')")
        TestDb.Exec("INSERT INTO porddetl (poc_slno, it_code, pdn_qty, pdn_supqty) VALUES ('PO1', 'IT01', 10, 10), ('PO1', 'IT02', 10, 0)")
        Dim lines As New List(Of PurchaseOrderDetailDTO) From {
            New PurchaseOrderDetailDTO With {.POC_SLNO = "PO1", .IT_CODE = "IT01", .T_DLYDATE = Date.Today, .POC_CANCEL = "C"c, .POC_REMARK = "NOT NEEDED"}}

        ' Cancelling the supplied IT01 line returns True.
        Assert.True(New PharmacyStoreBLL().UpdateFollowup("PO1", "", Date.Today, "Y", lines))

        Assert.Equal("C", TestDb.Rows("SELECT poc_cancel FROM porddetl WHERE it_code = 'IT01'").Rows(0)(0))
        ' With IT02 still short, the order stays open.
        Assert.Equal("N", TestDb.Rows("SELECT poc_close FROM pordmast").Rows(0)(0))
    End Sub

    ''' <summary>
    ''' In en-GB dates are written day first; LastDate must still give the month's last day.
    ''' </summary>
    <Fact>
    Public Sub LastDateOfTheMonthHoldsInADayFirstServerCulture()
        TestDb.StartPage()
        Dim serverCulture = System.Threading.Thread.CurrentThread.CurrentCulture
        System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("en-GB")
        Try
            Assert.Equal(New Date(2024, 3, 31), New PharmacyStoreBLL().LastDate(New Date(2024, 3, 5)).Date)
        Finally
            ' Restoring the culture in Finally keeps later facts on the server's own.
            System.Threading.Thread.CurrentThread.CurrentCulture = serverCulture
        End Try
    End Sub

    ''' <summary>
    ''' Store ST2 already has statement number 7; ST1 has none.
    ''' </summary>
    <Fact>
    Public Sub SupplierReturnStatementsAreNumberedPerStore()
        TestDb.StartPage()
        TestDb.Empty("crnotemast", "hospital")
        TestDb.Exec("INSERT INTO hospital (ho_code, hon_fmonth) VALUES ('01', 4)")
        TestDb.Exec("INSERT INTO crnotemast (cr_slno, cr_no, st_code) VALUES ('X', '7', 'ST2')")
        Dim store As New PharmacyStoreBLL
        Dim statement = Function(ref As String) New ReturnStatementMasterDTO With {.SuCode = "SU1", .RefNo = ref, .BillDate = Date.Today, .CrDate = Date.Today,
            .CrAmount = 250, .usCode = "ADMN", .StCode = "ST1", .MhCode = "01"}

        ' Saved with empty detail lists, each statement still gets a master row; numbers run per
        ' store, '1' then '2', and serials per year, year + '01000001' then year + '01000002'.
        Dim first = store.SaveReturnStatement(statement("INV-1"), New List(Of ReturnStatementDetailDTO), Nothing)
        Dim second = store.SaveReturnStatement(statement("INV-2"), New List(Of ReturnStatementDetailDTO), Nothing)

        Assert.Equal({Date.Today.Year & "01000001", Date.Today.Year & "01000002"}, {first, second})
        Dim notes = TestDb.Rows("SELECT cr_no, crc_billno, crn_cramt FROM crnotemast WHERE st_code = 'ST1' ORDER BY cr_slno")
        Assert.Equal({"1", "2"}, notes.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("cr_no"))).ToArray())
        ' The second note keeps its reference and its amount 250.
        Assert.Equal("INV-2", notes.Rows(1)("crc_billno"))
        Assert.Equal(250D, notes.Rows(1)("crn_cramt"))
    End Sub

    ''' <summary>
    ''' stkadjpst's highest serial has counter 2, but the yearly counter of module PST, transaction
    ''' STA for hospital 01 has already handed out 5.
    ''' </summary>
    <Fact>
    Public Sub StockAdjustmentsNeverReuseAHandedOutSerial()
        TestDb.StartPage()
        TestDb.Empty("stkadjpst", "lastslnobilyearly")
        Dim year = Date.Today.Year & "01"
        TestDb.Exec("INSERT INTO stkadjpst (st_slno, it_code) VALUES ($1, 'OLD')", year & "000002")
        TestDb.Exec("INSERT INTO lastslnobilyearly (lnc_module, lnc_trans, la_year, mh_code, lan_lastslno) VALUES ('PST', 'STA', $1, '01', 5)", CStr(Date.Today.Year))
        Dim adjustment = Function(item As String) New StoreStockAdjustmentDto With {.ItemCode = item, .ItemType = "E", .ItemBatchNo = "B1", .ItemExpDate = Date.Today.AddYears(1),
            .ItemDocDate = Date.Today, .Qty = -2, .PhysicalStock = 8, .StCode = "ST1", .MhCode = "01", .UserCode = "ADMN", .ItcNew = "N"}

        ' Two adjustments saved together in one list.
        Assert.Equal(True, New PharmacyStoreBLL().SaveMultipleStockAdjustment(New List(Of StoreStockAdjustmentDto) From {adjustment("PARA"), adjustment("ASP")}))

        Dim rows = TestDb.Rows("SELECT st_slno, it_code FROM stkadjpst WHERE it_code <> 'OLD' ORDER BY st_slno")
        ' They take 6 and 7, never reusing 3 to 5; ASP, second in the list, gets 7.
        Assert.Equal({year & "000006", year & "000007"}, rows.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("st_slno"))).ToArray())
        Assert.Equal("ASP", rows.Rows(1)("it_code"))
    End Sub

    ''' <summary>
    ''' Store ST1's last damage entry is number 4 under serial '01' + two-digit year + '000002'.
    ''' </summary>
    <Fact>
    Public Sub DamageEntryTakesTheStoresNextNumber()
        TestDb.StartPage()
        TestDb.Empty("pstdamast", "hospital")
        TestDb.Exec("INSERT INTO hospital (ho_code, hon_fmonth) VALUES ('01', 4)")
        Dim yy = Date.Today.ToString("yy")
        TestDb.Exec("INSERT INTO pstdamast (dm_no, dmc_slno, st_code) VALUES ('4', $1, 'ST1')", "01" & yy & "000002")
        ' GetSlNo reads the store from the session's StoreCounter.
        System.Web.HttpContext.Current.Session("StoreCounter") = "ST1"
        Dim store As New PharmacyStoreBLL

        ' The next number is 5.
        Dim no = store.GetSlNo()
        ' SaveDamageEntry reports success as the text 'True'.
        Assert.Equal("True", store.SaveDamageEntry(New DamageDto With {.DM_NO = CStr(no), .ST_CODE = "ST1", .DMD_DATE = Date.Today, .DMN_AMOUNT = 120,
            .DMC_DESCRIPTION = "BROKEN VIALS", .US_CODE = "ADMN", .MH_CODE = "01"}))

        Assert.Equal(5, no)
        Dim entry = TestDb.Rows("SELECT dmc_slno, dmc_description FROM pstdamast WHERE dm_no = '5'").Rows.Cast(Of DataRow).Single()
        ' The new entry's serial is '01' + two-digit year + '000003'.
        Assert.Equal("01" & yy & "000003", entry("dmc_slno"))
        Assert.Equal("BROKEN VIALS", entry("dmc_description"))
    End Sub

    ''' <summary>
    ''' ST1's last return is '000003'; two stock lines of one GRN document differ only in serial and
    ''' rate.
    ''' </summary>
    <Fact>
    Public Sub PurchaseReturnIsNumberedInItsStore()
        TestDb.StartPage()
        TestDb.Empty("puretmast", "pstmedstock", "hospital")
        TestDb.Exec("INSERT INTO hospital (ho_code, hon_fmonth) VALUES ('01', 4)")
        TestDb.Exec("INSERT INTO puretmast (prc_slno, pr_no, st_code) VALUES ('X', '000003', 'ST1')")
        TestDb.Exec("INSERT INTO pstmedstock (itc_docno, itc_doctype, it_code, itc_slno, itn_prate, st_code) VALUES ('GRN1', 'G', 'PARA', '1', 1.25, 'ST1'), ('GRN1', 'G', 'PARA', '2', 1.4, 'ST1')")
        Dim store As New PharmacyStoreBLL

        ' ST1 gets '000004'; ST2, without returns, gets '000001'.
        Assert.Equal("000004", store.GetPurchaseRetNumber("ST1"))
        Assert.Equal("000001", store.GetPurchaseRetNumber("ST2"))
        ' Serial 2 picks the rate 1.4.
        Assert.Equal(1.4D, store.GetItemPrate("GRN1", "G", "PARA", "2"))
        ' Saved with no lines, the return takes the year's first serial and ST1's next number.
        Dim slno = store.SavePurchaseReturn(New PurchaseReturnDTO With {.MastSuCode = "SU1", .Prc_Type = "C", .BillNo = "INV-9", .PrnAmount = "0", .prnTax = "0", .StCode = "ST1",
            .UserCode = "ADMN", .MultiHospitalCode = "01", .PurchaseRetDetl = New List(Of PurchaseReturnDetlDTO)}, "S")

        Assert.Equal(Date.Today.Year & "01000001", slno)
        Assert.Equal("000004", TestDb.Rows("SELECT pr_no FROM puretmast WHERE prc_slno = $1", slno).Rows(0)(0))
    End Sub

    ''' <summary>
    ''' Quotations: ST1 at 11 and ST2 at 30; supplier/manufacturer quotations: ST1 at 4 only.
    ''' </summary>
    <Fact>
    Public Sub QuotationNumbersRunPerStore()
        TestDb.StartPage()
        TestDb.Empty("quotationmast", "quotationmastsupp")
        TestDb.Exec("INSERT INTO quotationmast (quc_slno, qu_no, quc_stcode) VALUES ('X', '000011', 'ST1'), ('Y', '000030', 'ST2')")
        TestDb.Exec("INSERT INTO quotationmastsupp (quc_slno, qu_no, quc_stcode) VALUES ('X', '000004', 'ST1')")
        Dim store As New PharmacyStoreBLL

        ' Each store counts its own, so ST1 gets '000012', its supplier/manufacturer quotation
        ' '000005', and ST2's '000001'.
        Assert.Equal("000012", store.GetQuotationNo("ST1"))
        Assert.Equal("000005", store.GetQuotationNoSupplierAndManufType("ST1"))
        Assert.Equal("000001", store.GetQuotationNoSupplierAndManufType("ST2"))
    End Sub

    ''' <summary>
    ''' ST1's last return number is '2', unpadded.
    ''' </summary>
    <Fact>
    Public Sub StoreReturnIsNumberedInItsStore()
        TestDb.StartPage()
        TestDb.Empty("storeretmast", "hospital")
        TestDb.Exec("INSERT INTO hospital (ho_code, hon_fmonth) VALUES ('01', 4)")
        TestDb.Exec("INSERT INTO storeretmast (smc_slno, sm_no, st_code) VALUES ('X', '2', 'ST1')")
        Dim store As New PharmacyStoreBLL

        ' '3' is offered before saving.
        Dim offered = store.GetStoreRetNumber("ST1")
        Assert.Equal(True, store.SaveStoreReturn(New StoreReturnMasterDTO With {.OuCode = "01", .StCode = "ST1", .RetBy = "NURSE", .RecBy = "STORE", .UserCode = "ADMN",
            .MultiHospitalCode = "01", .StoreRetDetl = New List(Of StoreReturnDetMEDDTO)}, "S"))

        ' The saved return keeps '3', while the seeded serial 'X' leaves the yearly serial at its
        ' first.
        Assert.Equal("3", offered)
        Dim saved = TestDb.Rows("SELECT sm_no, smc_slno FROM storeretmast WHERE smc_slno <> 'X'").Rows.Cast(Of DataRow).Single()
        Assert.Equal("3", saved("sm_no"))
        Assert.Equal(Date.Today.Year & "01000001", saved("smc_slno"))
    End Sub

    ''' <summary>
    ''' head is '01' + two-digit year; quotationmast already holds head + '000004'.
    ''' </summary>
    <Fact>
    Public Sub QuotationsAreNumberedByHospitalAndYear()
        TestDb.StartPage()
        TestDb.Empty("quotationmast", "quotationdetl", "quotationmastsupp", "quotationdetlsupp")
        Dim head = "01" & (Date.Now.Year Mod 100).ToString("00")
        TestDb.Exec("INSERT INTO quotationmast (quc_slno, quc_mhcode) VALUES ($1, '01')", head & "000004")
        Dim store As New StoreQuotationDTO With {.Quodate = Date.Today, .SuCode = "SU1", .QuoType = "S"c, .QuoExpiryDate = Date.Today.AddDays(30), .QuoSlNo = "",
                                                 .UserCode = "ADMN", .MhCode = "01", .StCode = "ST1"}
        Dim supplier As New QuotationSupplierAndManufTypeMasterDTO With {.QUD_DATE = Date.Today, .QUD_EXPIRY = Date.Today.AddDays(30), .QUC_SLNO = "", .US_CODE = "ADMN",
                                                                        .QUC_MHCODE = "01", .QUC_STCODE = "ST1"}

        ' Each save writes the new serial back into the DTO passed in, which the asserts then
        ' read.
        Call New PharmacyStoreBLL().SaveQuotation(store)
        Call New PharmacyStoreBLL().SaveMnufAndSupplierQuotation(supplier)

        ' The store quotation follows head + '000004'; the supplier table, empty, starts at head +
        ' '000001'.
        Assert.Equal(head & "000005", store.QuoSlNo)
        Assert.Equal(head & "000001", supplier.QUC_SLNO)
    End Sub

    ''' <summary>
    ''' The year's last purchase is year + '01' + '000006'; transfer T1 comes from hospital 02 as
    ''' number 25, worth 500.
    ''' </summary>
    <Fact>
    Public Sub TransferredStockIsReceivedUnderTheYearsPurchaseSerial()
        TestDb.StartPage()
        TestDb.Empty("stocktransfer", "purmast", "purdetl", "pstparam")
        Dim y = Date.Now.Year & "01"
        TestDb.Exec("INSERT INTO purmast (puc_slno, pu_no, st_code) VALUES ($1, '000003', 'ST1')", y & "000006")
        TestDb.Exec("INSERT INTO stocktransfer (sic_slno, suc_transferedhocode, su_code, si_no, sid_date, pun_amount) VALUES ('T1', '02', 'SU1', '25', $1, 500)", Date.Today)

        ' The result is 'T' followed by the new purchase serial.
        Assert.Equal("T" & y & "000007", New PharmacyStoreBLL().SavePendingTranferredStock("T1", "02", "ST1", "ADMN", "T5"))
        ' The transfer records the purchase serial it became.
        Assert.Equal(y & "000007", TestDb.Rows("SELECT stc_convpucslno FROM stocktransfer").Rows(0)(0))
        ' The purchase's bill number joins the source hospital, '-Trns' and the transfer number.
        Assert.Equal("02-Trns25", TestDb.Rows("SELECT puc_billno FROM purmast WHERE puc_slno = $1", y & "000007").Rows(0)(0))
    End Sub

    ''' <summary>
    ''' pstbarcode holds this year's last barcode, year + '41', and a larger one from last year.
    ''' </summary>
    <Fact>
    Public Sub BarcodesFollowTheYearsLastOneAndProcessedMonthsMoveTheProcessDates()
        TestDb.StartPage()
        TestDb.Empty("pstbarcode", "pstmedstock", "outlet", "pharmacy", "pstparam")
        Dim year = Date.Now.Year
        ' CDec turns the concatenated strings into the numbers stored.
        TestDb.Exec("INSERT INTO pstbarcode (pdn_barcode, it_code) VALUES ($1, 'IT01'), ($2, 'IT01')", CDec(year & "41"), CDec((year - 1) & "900"))
        TestDb.Exec("INSERT INTO pstmedstock (it_code, itc_doctype, itc_docno, itc_slno, st_code) VALUES ('IT01', 'G', 'GR1', '1', 'ST1'), ('IT02', 'G', 'GR1', '2', 'ST1')")
        TestDb.Exec("INSERT INTO outlet (ou_code, oud_stedit) VALUES ('OU1', '2024-03-01'), ('PH1', '2024-03-01')")
        TestDb.Exec("INSERT INTO pharmacy (ou_code, phd_stedit) VALUES ('PH1', '2024-03-01')")
        TestDb.Exec("INSERT INTO pstparam (st_code, psd_edit) VALUES ('ST1', '2024-03-01'), ('ST2', '2024-03-01')")
        Dim items As New List(Of BarcodeItems)
        For Each line In {"IT01:1", "IT02:2"}
            items.Add(New BarcodeItems With {.ItemCode = line.Split(":"c)(0), .ItemDocType = "G", .ItemDocNo = "GR1", .ItemSerial = line.Split(":"c)(1), .StoreCode = "ST1", .UserCode = "ADMN"})
        Next
        ' Outlet PH1 and store ST1 are processed from the first of their current month.
        Dim months As New PharmacyStoreDTO With {.MonthlyStockProcessList = New List(Of PharmacyStoreDTO) From {
            New PharmacyStoreDTO With {.sType = "Outlet", .OutorStoreCode = "PH1", .processdate = New Date(2024, 3, 1)},
            New PharmacyStoreDTO With {.sType = "Store", .OutorStoreCode = "ST1", .processdate = New Date(2024, 3, 1)}}}

        Dim status = New PharmacyStoreBLL().UpdateBarcodes(items)
        Dim processed = New PharmacyStoreBLL().MonthlyStockProcessing(months)

        ' Numbering follows this year's last barcode, not last year's larger one: the two stock
        ' lines get year + '42' and year + '43', reported as StartNo and LastNo.
        Assert.Equal({CInt(year & "42"), CInt(year & "43")}, {status.StartNo, status.LastNo})
        ' pdn_barcode::text reads the numbers as text, ordered by item.
        Assert.Equal({year & "42", year & "43"}, TestDb.Rows("SELECT pdn_barcode::text FROM pstmedstock ORDER BY it_code").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray())
        ' MonthlyStockProcessing reports success as the text 'True'.
        Assert.Equal("True", processed)
        ' PH1 moves on to the first of the next month in outlet; OU1, not processed, stays.
        Assert.Equal({"OU1 2024-03-01", "PH1 2024-04-01"}, TestDb.Rows("SELECT ou_code || ' ' || to_char(oud_stedit, 'YYYY-MM-DD') FROM outlet ORDER BY 1").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray())
        ' PH1's pharmacy row moves by the same month.
        Assert.Equal(New Date(2024, 4, 1), TestDb.Rows("SELECT phd_stedit FROM pharmacy").Rows(0)(0))
        ' ST1 moves a month in pstparam; ST2 stays.
        Assert.Equal({"ST1 2024-04-01", "ST2 2024-03-01"}, TestDb.Rows("SELECT st_code || ' ' || to_char(psd_edit, 'YYYY-MM-DD') FROM pstparam ORDER BY 1").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray())
    End Sub

    ''' <summary>
    ''' Two stock returns wait in the finance system's table, references 10 and 11 of the same
    ''' financial year.
    ''' </summary>
    <Fact>
    Public Sub CanteenReturnSavedMarksTheFinanceStockReturnTaken()
        TestDb.StartPage()
        TestDb.Empty("medi_stockreturn", "storeretmast", "storeretdetl")
        TestDb.Exec("INSERT INTO medi_stockreturn (invcfin_year, invnref_no, cmedi_itemcode, invnvalue) VALUES ('2425', '10', 'IT01', 50), ('2425', '11', 'IT02', 70)")
        Dim ret As New StoreReturnMedMasterDTO With {.OuCode = "OU1", .StCode = "ST1", .finyear = "2425", .refnum = "10", .Amounttot = 50,
            .StoreRetDetMed = New List(Of StoreReturnDetMEDDTO) From {New StoreReturnDetMEDDTO With {.ItCode = "IT01", .Qty = 5, .Amount = 50}}}

        ' Saving a store return for reference 10 marks that return taken.
        Assert.Equal(True, New PharmacyStoreBLL().SaveCanteenReturn(New List(Of StoreReturnMedMasterDTO) From {ret}, "S"))

        ' Only reference 11 is still listed.
        Assert.Equal({"11"}, New PharmacyStoreBLL().GetStoreReturn_mediware().Rows.Cast(Of DataRow).Select(Function(r) CStr(r("INVNREF_NO"))).ToArray())
    End Sub

    ''' <summary>
    ''' Store S1's last enquiry number is '000004'; S2's '000009' does not count.
    ''' </summary>
    <Fact>
    Public Sub QuotationEnquiryIsSavedUnderTheStoresNextNumber()
        TestDb.StartPage()
        TestDb.Empty("hospital", "quotenquirymast", "quotenquirydetl")
        TestDb.Exec("INSERT INTO hospital (ho_code, hon_fmonth) VALUES ('01', 4)")
        TestDb.Exec("INSERT INTO quotenquirymast (qec_slno, qe_no, st_code, mh_code, qed_date) VALUES ('Q1', '000004', 'S1', '01', $1), ('Q2', '000009', 'S2', '01', $1)", Date.Now)
        Dim offered = New PharmacyStoreBLL().GetQuotationEnquiryNo("S1", "01")
        Dim enquiry As New QuotationEnquiryDto With {
            .masterlist = New List(Of QuotationEnquiryMstDto) From {New QuotationEnquiryMstDto With {.st_code = "S1", .su_code = "SU1", .qec_remarks = "MONTHLY RATES", .us_code = "ADMN", .mh_code = "01"}},
            .itemlist = New List(Of QuotationEnquiryDtlsDto) From {New QuotationEnquiryDtlsDto With {.it_code = "PCM", .qdn_qty = 100}}}

        Dim slno = New PharmacyStoreBLL().SaveQuotationEnquiry(enquiry)

        ' S1's next number is offered as '000005'; the saved enquiry's serial is the year's first,
        ' and its line carries the offered number.
        Assert.Equal("000005", offered)
        Assert.Equal(Date.Now.Year & "01000001", slno)
        Assert.Equal({offered, "PCM"}, TestDb.Rows("SELECT qe_no, it_code FROM quotenquirydetl WHERE qec_slno = $1", slno).Rows(0).ItemArray.Select(Function(v) CStr(v)).ToArray())
    End Sub

    ''' <summary>
    ''' Two verified batches, B1 and B2, of PCM in store S1.
    ''' </summary>
    <Fact>
    Public Sub EachVerifiedBatchIsKeptUnderItsOwnSerialAndListed()
        TestDb.StartPage()
        TestDb.Empty("stockverificationst", "meddesc", "pharmacy")
        TestDb.Exec("INSERT INTO meddesc (it_code, itc_desc) VALUES ('PCM', 'PARACETAMOL 500')")
        Dim batch = Function(no As String) New StockVerificationDto With {.StoreCode = "S1", .SupplierCode = "SU1", .ItemCode = "PCM", .ItcType = "N", .ItcDocNo = "G1",
            .ItcDocType = "GRN", .ItcSlNo = "1", .ItcBatchNo = no, .ItcNew = "Y", .ItnQty = 40, .ItcPurType = "P", .ItcMrpType = "M", .TaxCode = "T5",
            .UserCode = "ADMN", .MhCode = "01", .PhysicalStock = 40, .AdjQty = 0, .ItdDocDate = Date.Today, .ItdExpDate = Date.Today.AddYears(2)}

        ' Each batch is kept under its own yearly serial, the first for B1 and the second for B2.
        Assert.True(New PharmacyStoreBLL().SaveStockVerification(New List(Of StockVerificationDto) From {batch("B1"), batch("B2")}))

        Dim day = Date.Today.ToString("dd/MM/yyyy")
        Dim listed As DataTable = New PharmacyStoreBLL().GetStockVerifiedHistory("S1", day, day, "PCM")
        ' The history lists the later serial first.
        Assert.Equal({"B2:" & Date.Now.Year & "01000002", "B1:" & Date.Now.Year & "01000001"}, listed.Rows.Cast(Of DataRow).Select(Function(r) r("ITC_BATCHNO") & ":" & r("STC_SLNO")).ToArray())
    End Sub

    ''' <summary>
    ''' The hospital row supplies the currency and coin words.
    ''' </summary>
    <Fact>
    Public Sub AmountIsSpelledInTheRegistrationTypesNumbering()
        TestDb.StartPage()
        TestDb.Empty("hospital")
        TestDb.Exec("INSERT INTO hospital (ho_code, currancy, coinnotation) VALUES ('01', 'Rupees', 'Paise')")

        ' By default the amount is grouped in lakhs: 120515 reads one lakh, twenty thousand, five
        ' hundred fifteen, and 50 are its paise; words are upper-cased and end with 'ONLY '.
        Assert.Equal("RUPEES ONE LAKH TWENTY THOUSAND FIVE HUNDRED FIFTEEN AND FIFTY PAISE ONLY ", New PharmacyStoreBLL().NumberToWords("120515", "50"))
        ' With 'U' the grouping is in millions and thousands: 1200000 reads one million two
        ' hundred thousand, and no paise are spelled for '0'.
        Assert.Equal("RUPEES ONE MILLION TWO HUNDRED THOUSAND ONLY ", New PharmacyStoreBLL().NumberToWords("1200000", "0", "U"))
    End Sub

    ''' <summary>
    ''' Store S75 orders 20 AMX by pack and 50 PCS by unit, receives them in two GRNs, then issues
    ''' part of the first GRN to the stock-keeping outlet PH1.
    ''' </summary>
    <Fact>
    Public Sub OrderedReceivedAndIssuedQuantitiesMoveWhatTheOrderOwesAndTheStock()
        TestDb.StartPage()
        TestDb.Empty("pordmast", "porddetl", "poitemcharges", "pordothr", "potermstemplate", "purmast", "purdetl", "puritemcharges", "purothr", "grndetl", "pstparam",
                     "pstmedstock", "pstmeddetl", "psrackmast", "sismedmast", "sismeddetl", "phamedstock", "phameddetl", "meddesc", "medcategory", "tax", "supplier",
                     "medmanuf", "users", "multihospital", "outlet", "applog")
        TestDb.Exec("INSERT INTO pstparam (st_code, psc_desc, psn_lsino) VALUES ('S75', 'MAIN STORE', 0)")
        TestDb.Exec("INSERT INTO medcategory (mc_code, mcc_stockable, mcc_batchrqd) VALUES ('TB', 'Y', 'Y')")
        ' AMX has strip 10 and pack 1, so one AMX pack is 10 units; PCS has strip 1 and pack 1.
        TestDb.Exec("INSERT INTO meddesc (it_code, itc_desc, mc_code, itn_strip, itn_pack) VALUES ('AMX', 'AMOXYCILLIN 500MG', 'TB', 10, 1), ('PCS', 'PARACETAMOL SYRUP', 'TB', 1, 1)")
        TestDb.Exec("INSERT INTO tax (tx_code, txn_purper) VALUES ('T0', 0)")
        TestDb.Exec("INSERT INTO outlet (ou_code, ouc_desc, ouc_stock) VALUES ('PH1', 'MAIN PHARMACY', 'Y')")
        Dim bll As New PharmacyStoreBLL()
        Dim orderLine = Function(item As String, type As Char, qty As Integer) New PurchaseOrderDetailDTO With {.IT_CODE = item, .ITC_PURTYPE = type, .ITC_FRETYPE = type,
            .POC_TAXONMRP = "N"c, .PDN_QTY = qty, .PDN_RATE = 10, .PDN_VALUE = qty * 10, .T_DLYDATE = Today, .TX_CODE = "T0"}
        Dim order = bll.SavePurchaseOrder(New PurchaseOrderMasterDTO With {.PODDATE = Today, .SUCODE = "SU1", .TYPE = "S"c, .US_CODE = "ADMN", .STCODE = "S75", .MF_CODE = "MF1",
            .POC_MHCODE = "01", .POD_VALIDUPTO = Today.AddDays(30), .pod_edd = Today, .ListDetailDTO = New List(Of PurchaseOrderDetailDTO) From {orderLine("AMX", "P"c, 20), orderLine("PCS", "N"c, 50)}})
        ' The order is confirmed before anything is received against it.
        Assert.True(bll.ConfirmPurchaseOrder(order.POCSLNO, "OK", order.PONO, "CITY DRUG HOUSE", "S", "700", "", Today, "ADMN"))
        ' Each call returns what every line still owes in units: the actual ordered quantity less
        ' what was supplied.
        Dim owed = Function() bll.GetPendingPurchaseOrderItemsByPocSlNo("S75", order.POCSLNO).Rows.Cast(Of DataRow).Select(Function(r) r("IT_CODE") & " " & CInt(r("PON_ACTQTY") - r("PDN_SUPQTY"))).ToArray()
        ' Receipt lines are built from 'item qty' text; batches are B0, B1 and stock serials 1, 2
        ' in line order, all against the order.
        Dim receipt = Function(lines() As String) New GRNMasterDTO With {.SupplierCode = "SU1", .PucType = "C"c, .UsCode = "ADMN", .StoreCode = "S75", .HoCode = "01",
            .ListDetailDTO = lines.Select(Function(l, i) New GRNDetailsDTO With {.ItemCode = l.Split(" "c)(0), .PdnQty = CInt(l.Split(" "c)(1)), .ItcPType = If(l.StartsWith("AMX"), "P"c, "N"c),
                .ItnStrip = If(l.StartsWith("AMX"), 10, 1), .ItnPack = 1, .TaxCode = "T0", .ItcBatchNo = "B" & i, .PdcType = "P"c, .PdcDocNo = order.POCSLNO, .ItcSlNo = CStr(i + 1), .MccBatchRequired = "Y"c}).ToList()}
        ' Each call reads the store's on-hand for AMX and PCS.
        Dim stock = Function() {"AMX", "PCS"}.Select(Function(item) CInt(bll.GetStoreData("S75", item).Rows(0)("ITN_QOH"))).ToArray()
        ' 20 packs × 10 = 200 units of AMX and 50 of PCS are owed.
        Assert.Equal({"AMX 200", "PCS 50"}, owed())

        Dim first = receipt({"AMX 15", "PCS 50"})
        Assert.Equal("T", bll.SaveGRN(first))
        ' 15 packs are 150 units, leaving 50 of AMX; PCS is complete and drops out.
        Assert.Equal({"AMX 50"}, owed())
        Dim second = receipt({"AMX 5"})
        Assert.Equal("T", bll.SaveGRN(second))
        ' Five more packs cover the last 50.
        Assert.Empty(owed())
        ' On hand: 150 + 50 = 200 AMX and 50 PCS.
        Assert.Equal({200, 50}, stock())
        ' medstockqty shows what each GRN line still has in stock: 150 and 50 for the first GRN,
        ' 50 for the second.
        Assert.Equal({150, 50}, bll.GetSavedGRNdetailInfo(first.PucSlNo).Rows.Cast(Of DataRow).Select(Function(r) CInt(r("medstockqty"))).ToArray())
        Assert.Equal(50, CInt(bll.GetSavedGRNdetailInfo(second.PucSlNo).Rows(0)("medstockqty")))

        ' The issue takes 40 AMX from the first GRN's batch B0 (serial 1) and 10 PCS from B1
        ' (serial 2).
        Dim issue As New StoreIssueMasterDto With {.OU_CODE = "PH1", .ST_CODE = "S75", .OUC_STOCK = "Y", .SIN_AMOUNT = "500", .SIC_MHCODE = "01", .UserCode = "ADMN",
            .SIC_DETL = {"AMX 40 1", "PCS 10 2"}.Select(Function(l) New StoreIssueDetailDTO With {.IT_CODE = l.Split(" "c)(0), .SIN_QTY = l.Split(" "c)(1), .ITC_DOCNO = first.PucSlNo,
                .ITC_DOCTYPE = "P", .ITC_SLNO = l.Split(" "c)(2), .ITC_BATCHNO = "B" & (CInt(l.Split(" "c)(2)) - 1), .ITN_MRP = "12", .ITN_PRATE = "10", .ITN_PACK = "1", .ITN_STRIP = "1"}).ToList()}
        Assert.True(CBool(bll.SaveDirectIssuetoStore(issue)))
        ' On hand drops to 200 − 40 = 160 and 50 − 10 = 40.
        Assert.Equal({160, 40}, stock())
        ' The first GRN's lines keep 150 − 40 = 110 and 50 − 10 = 40.
        Assert.Equal({110, 40}, bll.GetSavedGRNdetailInfo(first.PucSlNo).Rows.Cast(Of DataRow).Select(Function(r) CInt(r("medstockqty"))).ToArray())
        ' The outlet gets one batch row per issued line under the same document and batch, and its
        ' on-hand matches: 40 and 10.
        Assert.Equal({"AMX B0 40 40", "PCS B1 10 10"}, TestDb.Rows("SELECT s.it_code || ' ' || s.itc_batchno || ' ' || s.itn_qty || ' ' || d.itn_qoh FROM phamedstock s JOIN phameddetl d USING (ou_code, it_code) " &
            "WHERE ou_code = 'PH1' AND itc_doctype = 'P' AND itc_docno = $1 ORDER BY 1", first.PucSlNo).Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray())
    End Sub

    ''' <summary>
    ''' Two lines saved in one order and read back by its serial.
    ''' </summary>
    <Fact>
    Public Sub PurchaseOrderLinesAreReadBackInTheirOrder()
        TestDb.StartPage()
        ' The session's store counter is set to the order's store ST1.
        System.Web.HttpContext.Current.Session("StoreCounter") = "ST1"
        TestDb.Empty("pordmast", "porddetl", "poitemcharges", "pordothr", "potermstemplate", "meddesc", "supplier", "users", "signature", "multihospital", "pstparam", "quotationmast")
        TestDb.Exec("INSERT INTO meddesc (it_code, itc_desc) VALUES ('IT01', 'PARACETAMOL 500'), ('IT02', 'AMOXICILLIN 250')")
        TestDb.Exec("INSERT INTO pstparam (st_code, psc_mhcode, psn_purchtaxmrpwise) VALUES ('ST1', '01', 'N')")
        Dim line = Function(item As String, qty As Decimal, rate As Decimal) New PurchaseOrderDetailDTO With {.IT_CODE = item, .ITC_PURTYPE = "N"c, .ITC_FRETYPE = "N"c,
            .POC_TAXONMRP = "N"c, .PDN_QTY = qty, .PDN_RATE = rate, .PDN_VALUE = qty * rate, .T_DLYDATE = New Date(2024, 3, 12), .TX_CODE = "T0"}
        Dim order As New PurchaseOrderMasterDTO With {.PODDATE = New Date(2024, 3, 5), .SUCODE = "SU1", .TYPE = "S"c, .NETAMOUNT = 1250, .US_CODE = "ADMN", .POCFINYEAR = "2324",
            .STCODE = "ST1", .POC_MHCODE = "01", .POD_VALIDUPTO = New Date(2024, 4, 5), .pod_edd = New Date(2024, 3, 12), .POC_PRIORITY = "SM", .InformedtoSupplier = "N",
            .POC_SPECIALAPPROVALREQ = "N", .ListDetailDTO = New List(Of PurchaseOrderDetailDTO) From {line("IT01", 100, 10.5D), line("IT02", 20, 10)}}

        Dim lines = New PharmacyStoreBLL().GetPurchaseOrderDetailData(New PharmacyStoreBLL().SavePurchaseOrder(order).POCSLNO).Rows.Cast(Of DataRow).ToArray()

        Assert.Equal({"1", "2"}, lines.Select(Function(r) CStr(r("Sl"))))
        ' The content is compared after sorting, so this check does not depend on the order rows
        ' come back in.
        Assert.Equal({"IT01 100 10.5", "IT02 20 10"}, lines.Select(Function(r) r("it_code") & " " & CDec(r("pdn_qty")) & " " & CDec(r("pdn_rate"))).OrderBy(Function(x) x))
    End Sub

    ''' <summary>
    ''' Each argument 'serial batch qty' becomes a batch of AMX in store S75 from purchase document
    ''' PU1, expiring in two years; the store's on-hand is then summed from the batches so both
    ''' agree.
    ''' </summary>
    Private Sub PutStoreBatches(ByVal ParamArray batches() As String)
        TestDb.Empty("stkadjpst", "stockverificationst", "pstdamast", "pstdadetl", "puretmast", "puretdetl", "pstmedstock", "pstmeddetl", "pstparam", "meddesc",
                     "medcategory", "tax", "supplier", "hospital", "applog", "post", "faparam")
        TestDb.Exec("INSERT INTO medcategory (mc_code, mcc_batchrqd, mcc_stockable) VALUES ('TB', 'Y', 'Y')")
        TestDb.Exec("INSERT INTO meddesc (it_code, itc_desc, mc_code) VALUES ('AMX', 'AMOXYCILLIN 500MG', 'TB')")
        TestDb.Exec("INSERT INTO tax (tx_code, txc_desc) VALUES ('T0', 'NIL')")
        TestDb.Exec("INSERT INTO supplier (su_code, suc_name) VALUES ('SU1', 'CITY DRUG HOUSE')")
        TestDb.Exec("INSERT INTO hospital (ho_code, hon_fmonth) VALUES ('01', 4)")
        For Each b In batches
            TestDb.Exec("INSERT INTO pstmedstock (st_code, it_code, itc_doctype, itc_docno, itc_slno, itc_batchno, itd_expdate, itn_qty, tx_code, su_code) " &
                        "VALUES ('S75', 'AMX', 'P', 'PU1', $1, $2, $3, $4, 'T0', 'SU1')", b.Split(" "c)(0), b.Split(" "c)(1), Today.AddYears(2), CDec(b.Split(" "c)(2)))
        Next
        TestDb.Exec("INSERT INTO pstmeddetl (st_code, it_code, itn_qoh) SELECT st_code, it_code, sum(itn_qty) FROM pstmedstock GROUP BY 1, 2")
    End Sub

    ''' <summary>
    ''' Batches B1 100 and B2 50 go through a shortage, an excess, a verification that adds a batch
    ''' and a damage, then two of those are undone.
    ''' </summary>
    <Fact>
    Public Sub StoreAdjustmentsVerificationAndDamageMoveTheBatchesAndTheirCancelsRestoreThem()
        TestDb.StartPage()
        System.Web.HttpContext.Current.Session("StoreCounter") = "S75"
        PutStoreBatches("1 B1 100", "2 B2 50")
        Dim bll As New PharmacyStoreBLL()
        ' Each adjustment names an existing batch by document PU1, its serial and batch 'B' +
        ' serial; only the type and quantity vary.
        Dim adjustment = Function(type As String, slno As String, qty As Integer) New StoreStockAdjustmentDto With {.ItemCode = "AMX", .ItemType = type, .ItemDocType = "P",
            .ItemDocNo = "PU1", .ItemSlNo = slno, .ItemBatchNo = "B" & slno, .ItemDocDate = Today, .ItemExpDate = Today.AddYears(2), .Qty = qty, .ItcNew = "O", .StCode = "S75",
            .MhCode = "01", .UserCode = "ADMN", .SupplierCode = "SU1", .TaxCode = "T0"}
        Dim short12 = adjustment("S", "1", 12)
        Dim damaged As New DamageItemDto With {.ST_CODE = "S75", .IT_CODE = "AMX", .ITC_DOCTYPE = "P", .ITC_DOCNO = "PU1", .ITC_SLNO = "2", .ITC_BATCHNO = "B2", .DAN_QTY = "3"}
        ' Each call lists the item's batches in S75 as 'batch qty'.
        Dim batches = Function() bll.GetBatchDetailsForMultipleItemStockAdjustment("AMX", "S75").Rows.Cast(Of DataRow).Select(Function(r) r("BATCH") & " " & CInt(r("ITN_QTY"))).ToArray()

        ' Shortage 'S' of 12 on B1: 100 − 12 = 88.
        Assert.Equal(True, bll.SaveStockAdjustment(short12, "S"))
        ' Excess 'E' of 5 on B2: 50 + 5 = 55.
        Assert.Equal(True, bll.SaveMultipleStockAdjustment(New List(Of StoreStockAdjustmentDto) From {adjustment("E", "2", 5)}))
        ' The verification adds batch B3 of 7.
        Assert.True(bll.SaveStockVerification(New List(Of StockVerificationDto) From {New StockVerificationDto With {.StoreCode = "S75", .SupplierCode = "SU1", .ItemCode = "AMX",
            .ItcType = "E", .ItcNew = "N", .ItcDocType = "P", .ItcSlNo = "1", .ItcBatchNo = "B3", .ItnQty = 7, .AdjQty = 7, .PhysicalStock = 7, .TaxCode = "T0", .UserCode = "ADMN",
            .MhCode = "01", .ItdDocDate = Today, .ItdExpDate = Today.AddYears(2)}}))
        ' Damage of 3 on B2: 55 − 3 = 52.
        Assert.Equal("True", bll.SaveDamageEntry(New DamageDto With {.DM_NO = "1", .ST_CODE = "S75", .DMD_DATE = Today, .DMC_CANCEL = "N", .US_CODE = "ADMN", .MH_CODE = "01",
            .DamageItem = New List(Of DamageItemDto) From {damaged}}))
        Assert.Equal({"B1 88", "B2 52", "B3 7"}, batches())
        ' On hand 88 + 52 + 7 = 147.
        Assert.Equal(147, CInt(bll.GetStoreData("S75", "AMX").Rows(0)("ITN_QOH")))

        ' The damage entry's serial is read from pstdamast, since SaveDamageEntry returns only
        ' 'True'.
        damaged.DMC_SLNO = CStr(TestDb.Rows("SELECT dmc_slno FROM pstdamast").Rows(0)(0))
        damaged.DMC_CANCEL = "Y"
        ' SaveStockAdjustment filled short12.StockSlNo; cancelling it returns the 12 to B1.
        Assert.Equal(True, bll.CancelStockAdjustment(short12.StockSlNo, "S75"))
        Assert.True(bll.deleteDamageEntry(New DamageDto With {.DMC_SLNO = damaged.DMC_SLNO, .DMC_CANCEL = "Y", .DamageItem = New List(Of DamageItemDto) From {damaged}}))
        ' Deleting the damage returns 3 to B2: 100, 55 and 7.
        Assert.Equal({"B1 100", "B2 55", "B3 7"}, batches())
        ' 100 + 55 + 7 = 162.
        Assert.Equal(162, CInt(bll.GetStoreData("S75", "AMX").Rows(0)("ITN_QOH")))
    End Sub

    ''' <summary>
    ''' One batch B1 of 100.
    ''' </summary>
    <Fact>
    Public Sub PurchaseReturnLeavesTheBatchAndItsCancelBringsItBack()
        TestDb.StartPage()
        PutStoreBatches("1 B1 100")
        Dim bll As New PharmacyStoreBLL()
        Dim stock = Function() CInt(bll.GetBatchDetails("", "AMX", "S75").Rows(0)("ITN_QTY"))

        ' Returning 8 to the supplier takes the batch to 92.
        Dim slno = CStr(bll.SavePurchaseReturn(New PurchaseReturnDTO With {.MastSuCode = "SU1", .Prc_Type = "C", .BillNo = "INV-9", .PrnAmount = "80", .prnTax = "0",
            .StCode = "S75", .UserCode = "ADMN", .MultiHospitalCode = "01", .PurchaseRetDetl = New List(Of PurchaseReturnDetlDTO) From {New PurchaseReturnDetlDTO With {
                .ItCode = "AMX", .Batchno = "B1", .Qty = 8, .Amount = 80, .DocType = "P", .DocNo = "PU1", .ItcSlno = "1", .DocDate = Today, .ExpDate = Today.AddYears(2)}}}, "S"))
        Assert.Equal(92, stock())

        ' Cancelling by serial, store and return number succeeds.
        Assert.Equal(True, bll.CancelPurchaseReturn(slno, "S75", "000001"))
        Assert.Equal("Y", bll.GetPurchaseReturnMaster(slno).Rows(0)("PRC_CANCEL"))
        ' The batch and the store's on-hand are back to 100.
        Assert.Equal(100, stock())
        Assert.Equal(100, CInt(bll.GetStoreData("S75", "AMX").Rows(0)("ITN_QOH")))
    End Sub

    ''' <summary>
    ''' Two return lines of 4, from batches B1 and B2.
    ''' </summary>
    <Fact>
    Public Sub PurchaseReturnWhoseLaterLineIsSettledIsNotCancelled()
        TestDb.StartPage()
        PutStoreBatches("1 B1 100", "2 B2 50")
        Dim bll As New PharmacyStoreBLL()
        Dim line = Function(n As String) New PurchaseReturnDetlDTO With {.ItCode = "AMX", .Batchno = "B" & n, .Qty = 4, .Amount = 40, .DocType = "P", .DocNo = "PU1",
            .ItcSlno = n, .DocDate = Today, .ExpDate = Today.AddYears(2)}
        Dim slno = CStr(bll.SavePurchaseReturn(New PurchaseReturnDTO With {.MastSuCode = "SU1", .Prc_Type = "C", .BillNo = "INV-9", .PrnAmount = "80", .prnTax = "0",
            .StCode = "S75", .UserCode = "ADMN", .MultiHospitalCode = "01", .PurchaseRetDetl = New List(Of PurchaseReturnDetlDTO) From {line("1"), line("2")}}, "S"))
        ' After saving, only the second line is marked settled in full.
        TestDb.Exec("UPDATE puretdetl SET prn_settqty = CASE itc_slno WHEN '2' THEN 4 ELSE 0 END")

        ' The cancel is refused with a message because a line is settled, even though it is not
        ' the first.
        Assert.Equal("Return Statement Entered..cannot delete", bll.CancelPurchaseReturn(slno, "S75", "000001"))
        ' The return stays uncancelled.
        Assert.Equal("N", bll.GetPurchaseReturnMaster(slno).Rows(0)("PRC_CANCEL"))
    End Sub

    ''' <summary>
    ''' Claim PC1 has a line of 10; return PR1 a line of 5 with nothing settled.
    ''' </summary>
    <Fact>
    Public Sub ReturnStatementSettlesTheClaimAndReturnLinesItCoversUntilDeleted()
        TestDb.StartPage()
        TestDb.Empty("crnotemast", "crnotedetl", "hospital", "purclaimast", "purclaidetl", "puretmast", "puretdetl")
        TestDb.Exec("INSERT INTO hospital (ho_code, hon_fmonth) VALUES ('01', 4)")
        TestDb.Exec("INSERT INTO purclaimast (pcc_slno, pc_no, su_code) VALUES ('PC1', '000001', 'SU1')")
        TestDb.Exec("INSERT INTO purclaidetl (pcc_slno, it_code, itc_doctype, itc_docno, itc_slno, pdn_qty) VALUES ('PC1', 'IT01', 'P', 'PU1', '1', 10)")
        TestDb.Exec("INSERT INTO puretmast (prc_slno, pr_no, su_code) VALUES ('PR1', '000001', 'SU1')")
        TestDb.Exec("INSERT INTO puretdetl (prc_slno, it_code, itc_doctype, itc_docno, itc_slno, prn_qty, prn_settqty) VALUES ('PR1', 'IT01', 'P', 'PU1', '2', 5, 0)")
        Dim store As New PharmacyStoreBLL
        ' The statement covers 4 of the claim line, with RPN_QTY 2, and all 5 of the return line.
        Dim lines = New List(Of ReturnStatementDetailDTO) From {
            New ReturnStatementDetailDTO With {.CRC_TYPE = "C"c, .CRC_DOCSLNO = "PC1", .IT_CODE = "IT01", .CRC_ITCDOCNO = "PU1", .CRC_DOCTYPE = "P", .CRC_ITCSLNO = "1", .ITC_MRPTYPE = "N"c, .ITC_PURTYPE = "N"c, .CrnQuantity = 4, .RPN_QTY = 2},
            New ReturnStatementDetailDTO With {.CRC_TYPE = "R"c, .CRC_DOCSLNO = "PR1", .IT_CODE = "IT01", .CRC_ITCDOCNO = "PU1", .CRC_DOCTYPE = "P", .CRC_ITCSLNO = "2", .ITC_MRPTYPE = "N"c, .ITC_PURTYPE = "N"c, .CrnQuantity = 5}}

        Dim slno = store.SaveReturnStatement(New ReturnStatementMasterDTO With {.SuCode = "SU1", .RefNo = "INV-1", .usCode = "ADMN", .StCode = "ST1", .MhCode = "01"}, lines, Nothing)

        ' Each call lists what is still pending on the supplier's return and claim lines.
        Dim pending = Function() store.GetPendingPOForReturnStatement("SU1", "PR1", "PC1").Rows.Cast(Of DataRow).Select(Function(r) CDec(r("PendingQty"))).ToArray()
        ' The return line has 5 − 5 = 0 left; the claim line's 10 less 4 and 2 leaves 4.
        Assert.Equal({0D, 4D}, pending())
        Assert.True(store.DeleteReturnStatement(slno))
        ' Deleting the statement puts both back at their full 5 and 10.
        Assert.Equal({5D, 10D}, pending())
    End Sub

    ''' <summary>
    ''' The last opening stock document is '0000000041', in another store and item.
    ''' </summary>
    <Fact>
    Public Sub OpeningStockLineTakesTheNextDocumentNumberIntoTheStoreBatchAndLeavesItWhenRemoved()
        TestDb.StartPage()
        TestDb.Empty("pstmedstop", "pstmedstock", "pstmeddetl", "psrackmast", "supplier", "tax", "meddesc", "medcategory")
        TestDb.Exec("INSERT INTO pstmedstop (itc_docno, itc_doctype, it_code, st_code) VALUES ('0000000041', 'O', 'IT09', 'ST2')")
        TestDb.Exec("INSERT INTO supplier (su_code, suc_name) VALUES ('SU1', 'CITY DRUG HOUSE')")
        Dim bll As New PharmacyStoreBLL()
        Dim line As New OpeningStockDTO With {.ItemCode = "IT01", .StoreCode = "ST1", .HoCode = "01", .SupplierCode = "SU1", .BatchNo = "B1", .ExpDate = New Date(2027, 1, 31),
            .Qty = 40, .PurType = "N"c, .PurRate = 10, .MrpType = "N"c, .Mrp = 12, .TaxCode = "T0", .SlNo = "1", .DocDate = Today, .BatchReqd = "Y"c}

        ' The line takes the next number, '0000000042', as its document, with 40 in stock and
        ' still editable.
        Assert.True(bll.SaveOpeningStock(New List(Of OpeningStockDTO) From {line}))
        Dim saved = bll.GetOpeningStock("IT01", "ST1").Rows.Cast(Of DataRow).Single()
        Assert.Equal({"0000000042", "40", "Y"}, {CStr(saved("ITC_DOCNO")), CStr(CInt(saved("STOCKQTY"))), CStr(saved("ISEDITABLE"))})
        ' The store's on-hand shows the 40.
        Assert.Equal(40, CInt(bll.GetStoreData("ST1", "IT01").Rows(0)("ITN_QOH")))

        ' Flagged as saved and removed, the same line is saved again.
        line.Saved = True
        line.Removed = True
        Assert.True(bll.SaveOpeningStock(New List(Of OpeningStockDTO) From {line}))
        ' The 40 then leave the store.
        Assert.Equal(0, CInt(bll.GetStoreData("ST1", "IT01").Rows(0)("ITN_QOH")))
    End Sub

    ''' <summary>
    ''' One temporary GRN of AMX and one order PO1 of 10 units pass through an issue, a GRN and
    ''' cancels; the store's stock must move once for each step.
    ''' </summary>
    <Fact>
    Public Sub TemporaryGrnIssueAndGrnCancelsMoveTheStoreStockOnceEach()
        TestDb.StartPage()
        System.Web.HttpContext.Current.Session("StoreCounter") = "S75"
        TestDb.Empty("grnmast", "grndetl", "purmast", "purdetl", "puritemcharges", "purothr", "pstparam", "store", "pstmedstock", "pstmeddetl", "psrackmast", "sismedmast",
                     "sismeddetl", "strmedissuedetl", "phamedstock", "phameddetl", "meddesc", "medcategory", "tax", "supplier", "outlet", "pordmast", "porddetl", "post", "faparam", "applog")
        TestDb.Exec("INSERT INTO pstparam (st_code, psc_desc, psc_mhcode, psn_lsino, psc_barcode) VALUES ('S75', 'MAIN STORE', '01', 0, 'N')")
        TestDb.Exec("INSERT INTO store (st_code, stc_status) VALUES ('S75', 'Y')")
        TestDb.Exec("INSERT INTO medcategory (mc_code, mcc_batchrqd) VALUES ('TB', 'Y')")
        TestDb.Exec("INSERT INTO meddesc (it_code, itc_desc, mc_code) VALUES ('AMX', 'AMOXYCILLIN 500MG', 'TB')")
        TestDb.Exec("INSERT INTO tax (tx_code, txn_purper) VALUES ('T0', 0)")
        TestDb.Exec("INSERT INTO outlet (ou_code, ouc_desc, ouc_stock) VALUES ('PH1', 'MAIN PHARMACY', 'Y')")
        ' PO1's line buys 10 by unit ('N').
        TestDb.Exec("INSERT INTO porddetl (poc_slno, it_code, pdn_qty, itc_purtype, tx_code, poc_mhcode, st_code) VALUES ('PO1', 'AMX', 10, 'N', 'T0', '01', 'S75')")
        Dim bll As New PharmacyStoreBLL()
        Dim stock = Function() CInt(bll.GetStoreData("S75", "AMX").Rows(0)("ITN_QOH"))
        Dim owed = Function() bll.GetPendingPurchaseOrderItemsByPocSlNo("S75", "PO1").Rows.Cast(Of DataRow).Select(Function(r) CInt(r("bal_QTY"))).ToArray()
        Dim pending = Function(slno As String) bll.GetDetailedTMPgrn(slno).Rows.Cast(Of DataRow).Select(Function(r) CInt(r("Bal_Qty"))).ToArray()
        ' 5 packs × strip 10 × pack 1 = 50 units come into the store.
        Dim temp = bll.SaveTemporaryGRN(New TemporaryGrnMasterDTO With {.SupplierCode = "SU1", .GRD_DELDATE = Today, .UesrCode = "ADMN", .StoreCode = "S75", .HoCode = "01",
            .ListDetailDTO = New List(Of TemporaryGrnDetailsDTO) From {New TemporaryGrnDetailsDTO With {.ItemCode = "AMX", .BatchRequired = "Y"c, .BatchNo = "B1", .GRC_TYPE = "D"c,
                .Strip = 10, .Pack = 1, .ITC_SLNO = "1", .GRN_QTY = 5, .PurType = "P"c, .FreeType = "P"c, .GRN_RATE = 10, .TaxCode = "T0", .StoreCode = "S75"}}})
        Assert.Equal(50, stock())
        ' All 5 packs of the temporary GRN are still to be taken into a purchase.
        Assert.Equal({5}, pending(temp.GrcSLNO))

        Dim issue As New StoreIssueMasterDto With {.OU_CODE = "PH1", .ST_CODE = "S75", .OUC_STOCK = "Y", .SIN_AMOUNT = "200", .SIC_MHCODE = "01", .UserCode = "ADMN",
            .SIC_DETL = New List(Of StoreIssueDetailDTO) From {New StoreIssueDetailDTO With {.IT_CODE = "AMX", .SIN_QTY = "20", .ITC_DOCNO = temp.GrcSLNO, .ITC_DOCTYPE = "G",
                .ITC_SLNO = "1", .ITC_BATCHNO = "B1", .ITN_MRP = "12", .ITN_PRATE = "10", .ITN_PACK = "1", .ITN_STRIP = "10"}}}
        ' Issuing 20 units of batch B1 to PH1 leaves 30.
        Assert.True(CBool(bll.SaveDirectIssuetoStore(issue)))
        Assert.Equal(30, stock())
        ' Cancelling the issue brings the store back to 50 and PH1's on-hand to 0.
        Assert.True(CBool(bll.CancelDirectIssuetoOutlet(issue.SIC_SLNO, "S75")))
        Assert.Equal(50, stock())
        Assert.Equal(0, CInt(TestDb.Rows("SELECT itn_qoh FROM phameddetl WHERE ou_code = 'PH1' AND it_code = 'AMX'").Rows(0)(0)))

        ' The GRN takes the temporary GRN's 5 packs on its first line and 10 units against PO1 on
        ' its second.
        Dim grn As New GRNMasterDTO With {.SupplierCode = "SU1", .PucType = "C"c, .PudBillDate = Today, .UsCode = "ADMN", .StoreCode = "S75", .HoCode = "01",
            .ListDetailDTO = New List(Of GRNDetailsDTO) From {New GRNDetailsDTO With {.ItemCode = "AMX", .ItcBatchNo = "B1", .PdnQty = 5, .ItcPType = "P"c, .ItnStrip = 10, .ItnPack = 1,
                .TaxCode = "T0", .PdcType = "G"c, .PdcDocNo = temp.GrcSLNO, .PdcDocSlNo = "1", .ItcSlNo = "1", .MccBatchRequired = "Y"c},
            New GRNDetailsDTO With {.ItemCode = "AMX", .ItcBatchNo = "B2", .PdnQty = 10, .ItcPType = "N"c, .TaxCode = "T0", .PdcType = "P"c, .PdcDocNo = "PO1", .ItcSlNo = "2",
                .MccBatchRequired = "Y"c}}}
        Assert.Equal("T", bll.SaveGRN(grn))
        ' The temporary GRN's 50 were already in stock and are not added again; only PO1's 10 are:
        ' 50 + 10 = 60.
        Assert.Equal(60, stock())
        ' Nothing is owed on PO1 and nothing is pending on the temporary GRN.
        Assert.Empty(owed())
        Assert.Empty(pending(temp.GrcSLNO))
        ' A temporary GRN taken into a purchase cannot be cancelled.
        Assert.Equal("GRN already marked in Purchase, Cannot edit", bll.CancelTemporaryGRN(temp.GrcSLNO, "WRONG SUPPLY"))
        ' Cancelling the GRN reopens the 5 packs and PO1's 10, and removes PO1's 10 units: 60 − 10
        ' = 50.
        Assert.Equal(True, bll.CancelGRN(grn.PucSlNo, "WRONG BILL"))
        Assert.Equal({5}, pending(temp.GrcSLNO))
        Assert.Equal({10}, owed())
        Assert.Equal(50, stock())
        ' Now the temporary GRN cancels, and its 50 leave: 0.
        Assert.Equal(True, bll.CancelTemporaryGRN(temp.GrcSLNO, "WRONG SUPPLY"))
        Assert.Equal(0, stock())
    End Sub

    ''' <summary>
    ''' ADMN's slabs reach 1000 in hospital 01 and 9000 in hospital 02; order PS1 of 5000 belongs to
    ''' hospital 01, so only the 1000 slab applies to it.
    ''' </summary>
    <Fact>
    Public Sub OrdersForApprovalAreWeighedAgainstTheUsersSlabsOfThisHospitalOnly()
        TestDb.StartPage()
        TestDb.Empty("pordmast", "supplier", "users", "pstparam", "poapprovalslab", "poapprovalusers")
        Try
            TestDb.Exec("INSERT INTO users (us_code, usc_name, grp_key) VALUES ('ADMN', 'ADMIN', 7)")
            TestDb.Exec("INSERT INTO supplier (su_code, suc_name) VALUES ('SU1', 'CITY DRUG HOUSE')")
            TestDb.Exec("INSERT INTO pstparam (st_code, psc_desc) VALUES ('ST1', 'MAIN STORE')")
            TestDb.Exec("INSERT INTO poapprovalslab (psn_slno) VALUES (1), (2)")
            TestDb.Exec("INSERT INTO poapprovalusers (psn_slno, psc_uscode, psc_mhcode, psn_amountto) VALUES (1, 'ADMN', '01', 1000), (2, 'ADMN', '02', 9000)")
            TestDb.Exec("INSERT INTO pordmast (poc_slno, po_no, pod_date, pod_validupto, pon_amount, poc_mhcode, st_code, su_code, us_code) " &
                        "VALUES ('PS1', '000031', current_date, current_date + 30, 5000, '01', 'ST1', 'SU1', 'ADMN')")
            Dim store As New PharmacyStoreBLL

            ' Listed with 'A' for hospital 01, the order appears.
            Assert.Equal({"PS1"}, store.POListforApproval(Today, Today, "", "01", "", "A").Rows.Cast(Of DataRow).Select(Function(r) CStr(r("POC_SLNO"))).ToArray())
            ' Listed with 'U', nothing appears.
            Assert.Equal(0, store.POListforApproval(Today, Today, "", "01", "", "U").Rows.Count)
        Finally
            TestDb.Empty("pordmast", "supplier", "users", "pstparam", "poapprovalslab", "poapprovalusers")
        End Try
    End Sub

    ''' <summary>
    ''' AMX has 40 in S75 and 7 in S76; issue SI1 goes from S75 to S76.
    ''' </summary>
    <Fact>
    Public Sub StoreToStoreIssueReadWithoutItsStoreCodeListsItsLines()
        TestDb.StartPage()
        TestDb.Empty("sismedmast", "sismeddetl", "pstmeddetl", "pstmedstock", "meddesc", "medcategory", "outlet", "strmedmast", "strmeddetl", "pstparam", "store")
        Try
            TestDb.Exec("INSERT INTO medcategory (mc_code, mcc_batchrqd) VALUES ('TB', 'Y')")
            TestDb.Exec("INSERT INTO meddesc (it_code, itc_desc, mc_code) VALUES ('AMX', 'AMOXYCILLIN 500MG', 'TB')")
            TestDb.Exec("INSERT INTO pstmeddetl (it_code, st_code, itn_qoh) VALUES ('AMX', 'S75', 40), ('AMX', 'S76', 7)")
            TestDb.Exec("INSERT INTO sismedmast (sic_slno, si_no, st_code, sic_deststcode) VALUES ('SI1', '000001', 'S75', 'S76')")
            TestDb.Exec("INSERT INTO sismeddetl (sic_slno, it_code, sin_qty) VALUES ('SI1', 'AMX', 0)")

            ' Read by serial alone, the line reports the source store's 40.
            Dim lines = New PharmacyStoreBLL().GetStoreToStoreIssueDetails("SI1")

            Assert.Equal({40D}, lines.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("Qoh"))).ToArray())
        Finally
            TestDb.Empty("sismedmast", "sismeddetl", "pstmeddetl", "pstmedstock", "meddesc", "medcategory", "outlet", "strmedmast", "strmeddetl", "pstparam", "store")
        End Try
    End Sub

    ''' <summary>
    ''' The batch number is stored in capitals as 'AB12'.
    ''' </summary>
    <Fact>
    Public Sub ReturnBatchSearchMatchesALowerCaseWord()
        TestDb.StartPage()
        TestDb.Empty("pstmedstock", "tax", "supplier", "meddesc", "medcategory")
        Try
            TestDb.Exec("INSERT INTO medcategory (mc_code, mcc_batchrqd) VALUES ('TB', 'Y')")
            TestDb.Exec("INSERT INTO meddesc (it_code, itc_desc, mc_code) VALUES ('PCM', 'PARACETAMOL 500', 'TB')")
            TestDb.Exec("INSERT INTO tax (tx_code, txc_desc) VALUES ('T5', 'GST 5')")
            TestDb.Exec("INSERT INTO pstmedstock (it_code, st_code, itc_batchno, itd_expdate, itn_qty, tx_code) VALUES ('PCM', 'S1', 'AB12', DATE '2027-01-31', 20, 'T5')")

            ' A lower-case part of it, 'ab1', still finds the batch.
            Dim batches = New PharmacyStoreBLL().GetBatchDetailsForReturnAndClaim("ab1", "PCM", "S1")

            Assert.Equal({"AB12"}, batches.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("ITC_BATCHNO"))).ToArray())
        Finally
            TestDb.Empty("pstmedstock", "tax", "supplier", "meddesc", "medcategory")
        End Try
    End Sub

    ''' <summary>
    ''' Both searches ask for pending orders, by order number and by serial.
    ''' </summary>
    <Fact>
    Public Sub PendingOrderSearchesKeepAnOrderOwingBoxFreeGoodsWithNoPackRecorded()
        TestDb.StartPage()
        TestDb.Empty("pordmast", "porddetl", "supplier", "meddesc", "uom", "tax")
        Try
            TestDb.Exec("INSERT INTO supplier (su_code, suc_name) VALUES ('SU1', 'CITY DRUG HOUSE')")
            TestDb.Exec("INSERT INTO uom (un_code, unc_alias) VALUES ('U1', 'NOS')")
            TestDb.Exec("INSERT INTO tax (tx_code, txc_desc) VALUES ('T5', 'GST 5')")
            TestDb.Exec("INSERT INTO meddesc (it_code, itc_desc, un_code) VALUES ('IT01', 'PARACETAMOL 500', 'U1')")
            TestDb.Exec("INSERT INTO pordmast (poc_slno, po_no, st_code, su_code) VALUES ('PS1', '000021', 'ST1', 'SU1')")
            ' 20 units and 1 free box of strip 10 ordered, no pack recorded; all 20 units came in, no free goods yet.
            TestDb.Exec("INSERT INTO porddetl (poc_slno, po_no, it_code, tx_code, itc_purtype, itc_fretype, pdn_qty, pdn_free, itn_strip, pdn_supqty, pdn_supfrqty, pdn_order) " &
                        "VALUES ('PS1', '000021', 'IT01', 'T5', 'N', 'B', 20, 1, 10, 20, 0, 1)")

            ' The 20 units are all in, but the free box is still owed: with strip 10 and pack
            ' taken as 1 it is 10 units against 0 supplied, so both searches keep the order.
            Assert.Equal(1, New PharmacyStoreBLL().GetSupplierDetailsforCommonSearch("ST1", "PendPO", "", "", "000021").Rows.Count)
            Assert.Equal(1, New PharmacyStoreBLL().GetSupplierInDetailsforCommonSearch("PS1", "PendPO").Rows.Count)
        Finally
            TestDb.Empty("pordmast", "porddetl", "supplier", "meddesc", "uom", "tax")
        End Try
    End Sub

    ''' <summary>
    ''' Thai culture's default calendar is the Buddhist one, whose year numbers differ from the
    ''' Gregorian.
    ''' </summary>
    <Fact>
    Public Sub PurchaseReturnsOfADayAreSummedInAServerCultureWithAnotherCalendar()
        TestDb.StartPage()
        TestDb.Empty("puretdetl", "supplier", "pstmedstock", "pstmeddetl")
        Dim serverCulture = System.Threading.Thread.CurrentThread.CurrentCulture
        Try
            TestDb.Exec("INSERT INTO supplier (su_code, suc_name, suc_alias) VALUES ('SU1', 'CITY DRUG HOUSE', 'CDH')")
            TestDb.Exec("INSERT INTO puretdetl (prc_slno, su_code, it_code, st_code, itc_purtype, prn_qty, prd_date) VALUES ('PR1', 'SU1', 'PCM', 'S1', 'N', 4, TIMESTAMP '2024-03-05 10:00:00')")
            ' The culture is set only after the seed rows are written, so only the call runs under
            ' it.
            System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("th-TH")

            Dim returns = New PharmacyStoreBLL().GetPurchaseReturnDtls(New Date(2024, 3, 5), New Date(2024, 3, 5), "PCM")

            ' The day's return of 4 is summed, which holds only if the dates reach the query with
            ' their Gregorian year.
            Assert.Equal({4D}, returns.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("Returned Qty"))).ToArray())
        Finally
            System.Threading.Thread.CurrentThread.CurrentCulture = serverCulture
            TestDb.Empty("puretdetl", "supplier", "pstmedstock", "pstmeddetl")
        End Try
    End Sub

    ''' <summary>
    ''' IT01 has no compound; IT02 has compound G2. Both are stocked in ST1.
    ''' </summary>
    <Fact>
    Public Sub ItemWithNoCompoundHasNoAlternatives()
        TestDb.StartPage()
        Dim tables = {"meddesc", "medcategory", "tax", "uom", "medgencomb", "pstmeddetl", "pstmedstock", "medstore"}
        TestDb.Empty(tables)
        Try
            TestDb.Exec("INSERT INTO meddesc (it_code, itc_desc, mc_code, tx_code, un_code, itc_status, cm_code) VALUES ('IT01', 'PARACETAMOL 500', 'TB', 'T0', 'TAB', 'Y', NULL), " &
                        "('IT02', 'IBUPROFEN 400', 'TB', 'T0', 'TAB', 'Y', 'G2')")
            TestDb.Exec("INSERT INTO medcategory (mc_code, mcc_stockable) VALUES ('TB', 'Y')")
            TestDb.Exec("INSERT INTO tax (tx_code, txc_desc) VALUES ('T0', 'NIL')")
            TestDb.Exec("INSERT INTO uom (un_code, unc_alias) VALUES ('TAB', 'Tab')")
            TestDb.Exec("INSERT INTO medgencomb (cm_code, cmc_desc) VALUES ('G2', 'IBUPROFEN')")
            TestDb.Exec("INSERT INTO pstmeddetl (st_code, it_code) VALUES ('ST1', 'IT01'), ('ST1', 'IT02')")
            TestDb.Exec("INSERT INTO pstmedstock (st_code, it_code, itc_batchno, itd_expdate, itn_qty) VALUES ('ST1', 'IT01', 'B1', $1, 10), ('ST1', 'IT02', 'B2', $1, 10)", Today.AddMonths(6))
            TestDb.Exec("INSERT INTO medstore (it_code, st_code) VALUES ('IT01', 'ST1'), ('IT02', 'ST1')")

            ' Alternatives for IT01 come back as an empty table, not Nothing.
            Dim alternatives = New PharmacyStoreBLL().GetAlternateMedicineDetailsForIssue("ST1", itemCode:="IT01")

            Assert.NotNull(alternatives)
            Assert.Empty(alternatives.Rows)
        Finally
            TestDb.Empty(tables)
        End Try
    End Sub

    ''' <summary>
    ''' QS2 is dated later than QS1 and is inserted first.
    ''' </summary>
    <Fact>
    Public Sub SavedSupplierQuotationsAreNumberedInTheirListedOrder()
        TestDb.StartPage()
        Dim tables = {"quotationmastsupp", "quotationdetlsupp", "users", "supplier", "medmanuf"}
        TestDb.Empty(tables)
        Try
            TestDb.Exec("INSERT INTO users (us_code, usc_name) VALUES ('ADMN', 'ADMIN')")
            TestDb.Exec("INSERT INTO quotationmastsupp (quc_slno, qu_no, qud_date, qud_expiry, quc_stcode, quc_mhcode, us_code) VALUES ('QS2', '000002', $1, $1, 'ST1', '01', 'ADMN')", New Date(2024, 3, 25))
            TestDb.Exec("INSERT INTO quotationmastsupp (quc_slno, qu_no, qud_date, qud_expiry, quc_stcode, quc_mhcode, us_code) VALUES ('QS1', '000001', $1, $1, 'ST1', '01', 'ADMN')", New Date(2024, 3, 5))

            Dim listed = New PharmacyStoreBLL().GetSavedManufAndSupplierWiseQuotations("", "ST1", "01")

            ' The later quotation is listed first.
            Assert.Equal({"000002", "000001"}, listed.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("QU_NO"))).ToArray())
            ' SLNO numbers the rows 1 and 2 in the listed order, not by serial or quotation
            ' number.
            Assert.Equal({1, 2}, listed.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("SLNO"))).ToArray())
        Finally
            TestDb.Empty(tables)
        End Try
    End Sub

    ''' <summary>
    ''' Under de-DE the decimal separator is a comma, so culture-sensitive formatting would write
    ''' 1.5 as '1,5'.
    ''' </summary>
    <Fact>
    Public Sub MarkedPurchaseOrderKeepsThePaiseOfItsTaxOnAServerWritingDecimalCommas()
        TestDb.StartPage()
        Dim tables = {"pordmast", "porddetl", "supplier", "quotationdetl", "tax", "indentdetl", "orderprep"}
        TestDb.Empty(tables)
        Dim serverCulture = System.Threading.Thread.CurrentThread.CurrentCulture
        Try
            TestDb.Exec("INSERT INTO tax (tx_code, txn_purper, txn_mrpper) VALUES ('T5', 5, 0)")
            System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("de-DE")
            ' 3 units marked by hand at rate 10 with purchase tax of 5 %: 30 + 1.5 = 31.5.
            Dim marking As New PurchaseOrderMarkingDTO With {
                .ItemListPordmast = New List(Of AddPordMastList) From {New AddPordMastList With {.SU_CODE = "SU1", .ST_CODE = "ST1", .US_CODE = "ADMN", .MH_CODE = "01",
                    .POD_VALIDUPTO = New Date(2024, 4, 5), .POD_EDD = New Date(2024, 3, 12)}},
                .ItemList = New List(Of EditEntrylistDTO) From {New EditEntrylistDTO With {.IT_CODE = "IT01", .itc_purtype = "N", .itc_fretype = "N", .ORN_MANUAL = 3,
                    .PDN_RATE = 10D, .TAXCODE = "T5", .SU_CODE = "SU1", .ST_CODE = "ST1", .MHCODE = "01", .validupto = New Date(2024, 4, 5), .OR_DATE = New Date(2024, 3, 5)}}}

            ' The marking returns the new order's serial.
            Dim saved = New PharmacyStoreBLL().SavePurchaseOrderMarking(marking)

            Assert.NotNull(saved)
            Dim line = TestDb.Rows("SELECT pdn_taxamt, pdn_value FROM porddetl WHERE poc_slno = $1", saved).Rows(0)
            ' The line keeps tax 1.5 and value 31.5.
            Assert.Equal({1.5D, 31.5D}, {CDec(line("pdn_taxamt")), CDec(line("pdn_value"))})
            Dim order = TestDb.Rows("SELECT pon_taxamt, pon_amount FROM pordmast WHERE poc_slno = $1", saved).Rows(0)
            ' The order header carries the same totals.
            Assert.Equal({1.5D, 31.5D}, {CDec(order("pon_taxamt")), CDec(order("pon_amount"))})
        Finally
            ' The server's culture is restored before the tables are emptied.
            System.Threading.Thread.CurrentThread.CurrentCulture = serverCulture
            TestDb.Empty(tables)
        End Try
    End Sub

End Class
