' Tests IndentBLL, and DamageBLL for outlet damage entries, against a live database seeded through
' TestDb. Each test calls StartPage, empties the tables it needs, inserts literal rows and calls
' the BLL. Tests about outlet stock first set the session's IndentOutletCode. Most tests chain a
' write with the reads or cancellations that show its effect, so later asserts depend on the
' serials and stock moves of earlier calls. Expected serials are built from the current year, and
' some also from hospital code '01', because every test starts from empty document tables.
Imports System.Collections.Generic
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' IndentBLL.InsertRequisitionRequest: an outlet's requisition on a store is written (STRMEDMAST +
''' STRMEDDETL) under a GEN_STOREREQ serial with the financial year, the items numbered in list
''' order and pre-authorised as the outlet's store approval says; GetStoreRequestsList and
''' GetRequestedItemList read it back. _GenStockAdSlno offers the next outlet stock adjustment
''' serial (GEN_PHAM_STKADJ; on a central-hospital database within the session's hospital).
''' UpdateRequisitionRequest rewrites a line and deletes a removed one, logging it (APPLOG). On a
''' central-hospital database consumptions are numbered per hospital within the financial year
''' (GetStockConsumDec_No). GetReorderLevelItem lists a pharmacy's or store's items below their
''' reorder level in the chosen category.
''' </summary>
Public Class IndentBLLTests

    <Fact>
    Public Sub StoreRequisitionIsWrittenAndReadBack()
        TestDb.StartPage()
        ' Emptying STRMEDMAST makes this the first requisition of the year, which the expected
        ' serial depends on.
        TestDb.Empty("hospital", "strmedmast", "strmeddetl", "outlet", "outletstoreapproval", "pstparam", "pharmacy", "pstmeddetl", "phameddetl", "meddesc", "uom", "medcategory")
        ' hon_fmonth 4 makes the financial year start in April; on this non-central database the
        ' expected serial holds no hospital code.
        TestDb.Exec("INSERT INTO hospital (ho_code, hoc_name, hon_fmonth, hoc_centralhospital) VALUES ('01', 'GENERAL HOSPITAL', 4, 'N')")
        TestDb.Exec("INSERT INTO outlet (ou_code, ouc_desc) VALUES ('O1', 'WARD 1')")
        ' The outlet's approval type for store S1 is 'G'. Each item is expected back with APPROVE
        ' 'G', departmental authorisation already 'Y' and general authorisation still 'N'.
        TestDb.Exec("INSERT INTO outletstoreapproval (ou_code, st_code, ouc_approval) VALUES ('O1', 'S1', 'G')")
        TestDb.Exec("INSERT INTO pstparam (st_code, psc_desc) VALUES ('S1', 'MAIN STORE')")
        TestDb.Exec("INSERT INTO pstmeddetl (st_code, it_code, itn_qoh) VALUES ('S1', 'M1', 120)")
        TestDb.Exec("INSERT INTO medcategory (mc_code, mcc_desc) VALUES ('C1', 'TABLETS')")
        TestDb.Exec("INSERT INTO uom (un_code, unc_alias) VALUES ('U1', 'NOS')")
        TestDb.Exec("INSERT INTO meddesc (it_code, itc_desc, mc_code, un_code) VALUES ('M1', 'PARACETAMOL 500', 'C1', 'U1'), ('M2', 'AMOXICILLIN 250', 'C1', 'U1')")
        ' The request goes from an outlet ('O') to a store ('S'); PharmCode P9 is set, yet
        ' src_phacode is expected to be empty.
        Dim request As New StoreNewRequisitionDto With {
            .outletCode = "O1", .StoreRqsType = "N", .StoreRqtBy = "O", .StoreRqtTo = "S", .StoreCode = "S1", .PharmCode = "P9",
            .ReqDate = Date.Today, .StoreReqPriority = "H", .UserCode = "ADMN"}
        ' Both items send order 9 and a client QOH. Read back, the lines are numbered 1 and 2 by
        ' list position, and the QOH is the store's 120 rather than the 4 that was sent.
        request.ReqStoreItem.Add(New StoreNewRequisItem With {.Item_Code = "M1", .Srn_Qty = 30, .Srn_Qoh = "4", .SrItem_Order = "9", .StoreReqRemarks = "URGENT"})
        request.ReqStoreItem.Add(New StoreNewRequisItem With {.Item_Code = "M2", .Srn_Qty = 10, .Srn_Qoh = "0", .SrItem_Order = "9"})

        Dim saved = New IndentBLL().InsertRequisitionRequest(request)

        ' The financial-year label with an April start: any date from April 2025 to March 2026
        ' gives '2526', and February 2025 gives '2425'.
        Dim finYear = If(Date.Today.Month >= 4, Date.Today.ToString("yy") & Date.Today.AddYears(1).ToString("yy"), Date.Today.AddYears(-1).ToString("yy") & Date.Today.ToString("yy"))
        ' The calendar year, not the financial year, followed by a six-digit counter, e.g.
        ' 2025000001 for the first requisition of 2025.
        Dim slno = Date.Now.Year.ToString() & "000001"
        Assert.Equal(slno, saved.StoreReqSlno)
        Dim master = TestDb.Rows("SELECT st_code, src_phacode, sr_no, src_finyear, src_mhcode FROM strmedmast").Rows.Cast(Of DataRow).Single()
        ' NULLs are compared as empty strings; src_mhcode is expected to be '01', the only
        ' hospital row.
        Assert.Equal({"S1", "", slno, finYear, "01"}, master.ItemArray.Select(Function(v) If(IsDBNull(v), "", CStr(v))).ToArray())

        ' Searches by target type, store, outlet and a one-day date range that holds today's
        ' request.
        Dim found As DataTable = New IndentBLL().GetStoreRequestsList(New StoreNewRequisitionDto With {
            .StoreRqtTo = "S", .StoreCode = "S1", .outletCode = "O1", .StoreReqFromDate = Date.Today, .StoreReqToDate = Date.Today})
        Assert.Equal(slno, found.Rows.Cast(Of DataRow).Single()("StoreReqSlno"))
        Assert.Equal("WARD 1", found.Rows(0)("OutletName"))
        Assert.Equal("MAIN STORE", found.Rows(0)("StoreDesc"))
        Assert.Equal("H", found.Rows(0)("ReqPriprity"))

        Dim items As DataTable = New IndentBLL().GetRequestedItemList(New StoreNewRequisitionDto With {.StoreRqtTo = "S", .StoreReqSlno = slno})
        ' Lines come back with the highest order first, so Rows(1) below is M1, the first line
        ' entered.
        Assert.Equal({"M2", "M1"}, items.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("ItemCode"))).ToArray())
        Assert.Equal({2D, 1D}, items.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("OrderNo"))).ToArray())
        Assert.Equal(30D, CDec(items.Rows(1)("ItemQty")))
        Assert.Equal(120D, CDec(items.Rows(1)("QOH")))
        Assert.Equal("URGENT", items.Rows(1)("SRN_REMARK"))
        Assert.Equal("G", items.Rows(1)("APPROVE"))
        Assert.Equal("Y", items.Rows(1)("SRD_DEPAUTH"))
        Assert.Equal("N", items.Rows(1)("SRD_GENAUTH"))
    End Sub

    <Fact>
    Public Sub ReorderListCountsTheLevelsOnceForAnItemBothBilledAndConsumed()
        TestDb.StartPage()
        ' The sales and levels are expected for outlet O1, the code used in every seeded row.
        System.Web.HttpContext.Current.Session("IndentOutletCode") = "O1"
        TestDb.Empty("hospital", "medcategory", "meddesc", "phameddetl", "phamedstock", "pbilldetl", "deptconsumptiondetl")
        TestDb.Exec("INSERT INTO hospital (ho_code, hon_fmonth, hoc_centralhospital) VALUES ('01', 4, 'N')")
        TestDb.Exec("INSERT INTO medcategory (mc_code, mcc_desc) VALUES ('C1', 'TABLETS')")
        TestDb.Exec("INSERT INTO meddesc (it_code, itc_desc, mc_code) VALUES ('M1', 'PARACETAMOL 500', 'C1')")
        ' The levels are min 10, max 50, reorder min 20, max 40 and medium 30; each must come back
        ' once, not doubled by the billed and the consumed row.
        TestDb.Exec("INSERT INTO phameddetl (ou_code, it_code, itn_qoh, itn_minqty, itn_maxqty, itn_reminlvl, itn_remaxlvl, itn_remedlvl) VALUES ('O1', 'M1', 100, 10, 50, 20, 40, 30)")
        ' The 6 units billed here and the 4 consumed below, both today, give SALES 10.
        TestDb.Exec("INSERT INTO pbilldetl (ou_code, it_code, bdn_qty, bmd_date) VALUES ('O1', 'M1', 6, $1)", Date.Now)
        TestDb.Exec("INSERT INTO deptconsumptiondetl (ou_code, it_code, dcn_qty, ded_date) VALUES ('O1', 'M1', 4, $1)", Date.Now)
        Dim reorder As New ReorderSettingsDto With {.ReorderFromDate = Date.Today, .ReorderToDate = Date.Today}
        reorder.ReorderMedCat.Add("C1")

        ' Single() also checks that the item yields one row, not one per source.
        Dim row = New IndentBLL().GetReorderList(reorder, "IT").Rows.Cast(Of DataRow).Single()

        Assert.Equal({10D, 10D, 50D, 20D, 40D, 30D}, {"SALES", "MINSTOCK", "MAXSTOCK", "MINROL", "MAXROL", "MEDROL"}.Select(Function(c) CDec(row(c))).ToArray())
    End Sub

    <Fact>
    Public Sub PharmacyRequestLinesAreListedForApproval()
        TestDb.StartPage()
        TestDb.Empty("hospital", "strmedmast", "strmeddetl", "meddesc", "medcategory", "uom", "pharmacy", "phameddetl")
        TestDb.Exec("INSERT INTO hospital (ho_code, hon_fmonth, hoc_centralhospital) VALUES ('01', 4, 'N')")
        ' Pharmacy P1 is outlet PH1, so the stock expected on the line is PH1's 75.
        TestDb.Exec("INSERT INTO pharmacy (ph_code, ou_code, phc_name) VALUES ('P1', 'PH1', 'MAIN PHARMACY')")
        TestDb.Exec("INSERT INTO medcategory (mc_code, mcc_desc) VALUES ('C1', 'TABLETS')")
        TestDb.Exec("INSERT INTO uom (un_code, unc_alias) VALUES ('U1', 'NOS')")
        TestDb.Exec("INSERT INTO meddesc (it_code, itc_desc, mc_code, un_code) VALUES ('M1', 'PARACETAMOL 500', 'C1', 'U1')")
        TestDb.Exec("INSERT INTO phameddetl (ou_code, it_code, itn_qoh) VALUES ('PH1', 'M1', 75)")
        TestDb.Exec("INSERT INTO strmedmast (src_slno, src_reqto, src_phacode) VALUES ('R1', 'P', 'P1')")
        ' A departmental authorisation of 'P' is expected to come back as Pending True.
        TestDb.Exec("INSERT INTO strmeddetl (src_slno, srn_order, it_code, srn_qty, srd_depauth) VALUES ('R1', 1, 'M1', 30, 'P')")

        Dim line = New IndentBLL().ApproveDetails("R1", "P1", "P").Rows.Cast(Of DataRow).Single()

        ' The pharmacy name is stored in capitals and expected in title case.
        Assert.Equal({"M1", "True", "Main Pharmacy"}, {CStr(line("IT_CODE")), CStr(line("Pending")), CStr(line("phc_name"))})
        Assert.Equal({30D, 75D}, {CDec(line("SRN_QTY")), CDec(line("ITN_QOH"))})
    End Sub

    <Fact>
    Public Sub LookupsFindALowerCaseWord()
        TestDb.StartPage()
        TestDb.Empty("hospital", "multihospital", "outlet", "assign_outlet", "procategory")
        ' The database is a central-hospital one, and hospital 02 exists only in MULTIHOSPITAL.
        TestDb.Exec("INSERT INTO hospital (ho_code, hon_fmonth, hoc_centralhospital) VALUES ('01', 4, 'Y')")
        TestDb.Exec("INSERT INTO multihospital (mh_code, mhc_desc, mhc_status) VALUES ('02', 'CITY HOSPITAL', 'Y')")
        TestDb.Exec("INSERT INTO outlet (ou_code, ouc_desc, ouc_status) VALUES ('O1', 'WARD 1', 'Y')")
        ' User ADMN is assigned outlet O1 for module 'IT'.
        TestDb.Exec("INSERT INTO assign_outlet (us_code, ou_code, ouc_cmodule) VALUES ('ADMN', 'O1', 'IT')")
        TestDb.Exec("INSERT INTO procategory (pc_code, pcc_desc, pcc_status, pcc_type) VALUES ('PC1', 'HAEMATOLOGY', 'Y', 'L')")
        Dim indent As New IndentBLL

        ' All three searches pass lower-case words against upper-case descriptions, and each must
        ' find exactly one row.
        Assert.Equal("O1", indent.GetOutletList(sWord:="ward").Rows.Cast(Of DataRow).Single()("OU_CODE"))
        Assert.Equal("02", indent.GetMultiHospitalList("city").Rows.Cast(Of DataRow).Single()("MH_CODE"))
        Assert.Equal("PC1", indent.GetProcedureCategory("haem").Rows.Cast(Of DataRow).Single()("PC_CODE"))
    End Sub

    <Fact>
    Public Sub ConsumptionIsListedAmongTheOutletsTransactionsUntilCancelled()
        TestDb.StartPage()
        System.Web.HttpContext.Current.Session("IndentOutletCode") = "O1"
        ' Stock adjustment, damage and store-return details are emptied as well, so the outlet's
        ' transaction list holds only what this test writes.
        TestDb.Empty("hospital", "deptconsumptionmast", "deptconsumptiondetl", "phamedstock", "medcategory", "meddesc", "tax", "stkadjph", "phadadetl", "storeretdetl")
        TestDb.Exec("INSERT INTO hospital (ho_code, hon_fmonth, hoc_centralhospital) VALUES ('01', 4, 'N')")
        TestDb.Exec("INSERT INTO medcategory (mc_code, mcc_batchrqd) VALUES ('C1', 'Y')")
        TestDb.Exec("INSERT INTO meddesc (it_code, itc_desc, mc_code) VALUES ('R1', 'GLUCOSE REAGENT', 'C1')")
        TestDb.Exec("INSERT INTO tax (tx_code, txn_salper) VALUES ('T5', 5)")
        ' One batch, B7, of 40 units at MRP 12 under tax T5 (5%); the consumption line names it by
        ' doc type, doc number, serial and batch.
        TestDb.Exec("INSERT INTO phamedstock (ou_code, it_code, itc_doctype, itc_docno, itc_slno, itc_batchno, itn_qty, itn_mrp, tx_code) VALUES ('O1', 'R1', 'GRN', 'G1', '1', 'B7', 40, 12, 'T5')")
        ' The serial and document number are left unset for InsertConsumption to fill in.
        Dim consumption As New ReagentConsumptionDto With {.ReAgConspOuCode = "O1", .ReAgConspTotAmount = "24", .ReAgConspFinYear = "2526"}
        consumption.ReAgConspItem.Add(New ReagentItemConsumptionDto With {.ReAgConspItCode = "R1", .ReAgConspBatch = "B7", .ReAgConspDocType = "GRN", .ReAgConspDocNo = "G1",
            .ReAgConspItcSlno = "1", .ReAgConspQty = "2", .ReAgConspAmount = "24", .ReAgConspRemarks = "QC RUN"})
        Dim indent As New IndentBLL

        Assert.True(indent.InsertConsumption(consumption))

        ' InsertConsumption writes the serial (year plus six digits) and the document number back
        ' into the DTO, and the cancellation below uses that serial.
        Assert.Equal(Date.Now.Year & "000001", consumption.ReAgConspDecSlno)
        Assert.Equal("000001", consumption.ReAgConspDecNo)
        ' Filtering by 'CON' lists the consumption with its number, its title-cased item name and
        ' quantity 2.
        Dim listed As DataTable = indent.GetOutletTransaction("O1", "CON", Date.Today, Date.Today)
        Assert.Equal(1, listed.Rows.Count)
        Assert.Equal("000001", listed.Rows(0)("DOCNO"))
        Assert.Equal("Glucose Reagent", listed.Rows(0)("ITC_DESC"))
        Assert.Equal(2D, CDec(listed.Rows(0)("QTY")))
        ' dcn_qoh is expected to be 40, the batch quantity before the 2 consumed, and txn_salper
        ' copies T5's 5.
        Dim line = TestDb.Rows("SELECT dcn_qoh, itn_mrp, txn_salper, consumremark, mcc_batchrqd FROM deptconsumptiondetl").Rows(0)
        Assert.Equal(40D, CDec(line("dcn_qoh")))
        Assert.Equal(5D, CDec(line("txn_salper")))
        Assert.Equal("QC RUN", line("consumremark"))

        ' After the cancellation, the list with an empty type filter returns no rows.
        Assert.Equal(True, indent.DeleteConsumption(consumption.ReAgConspDecSlno))
        Assert.Equal(0, indent.GetOutletTransaction("O1", "", Date.Today, Date.Today).Rows.Count)
    End Sub

    <Fact>
    Public Sub CentralHospitalNumbersConsumptionsPerHospitalWithinTheYear()
        TestDb.StartPage()
        TestDb.Empty("hospital", "deptconsumptionmast")
        TestDb.Exec("INSERT INTO hospital (ho_code, hon_fmonth, hoc_centralhospital) VALUES ('01', 4, 'Y')")
        ' Three consumptions: 000041 for hospital 01 this year, 000090 for hospital 02 this year,
        ' and 000077 for hospital 01 two years back.
        TestDb.Exec("INSERT INTO deptconsumptionmast (dec_no, dec_mhcode, ded_date) VALUES ('000041', '01', $1), ('000090', '02', $1), ('000077', '01', $2)", Date.Now, Date.Now.AddYears(-2))

        ' Only 41 counts, because 90 belongs to another hospital and 77 to an earlier financial
        ' year; the next number is 41 + 1, padded to six digits.
        Assert.Equal("000042", New IndentBLL().GetStockConsumDec_No("").Rows(0)(0))
    End Sub

    <Fact>
    Public Sub DepartmentIssueIsWrittenAndReadBackWithItsSubstitute()
        TestDb.StartPage()
        System.Web.HttpContext.Current.Session("IndentOutletCode") = "O1"
        TestDb.Empty("hospital", "deptissuemast", "deptissuedetl", "deptmedissuedetl", "phamedstock", "meddesc", "outlet", "users", "multihospital")
        TestDb.Exec("INSERT INTO hospital (ho_code, hon_fmonth, hoc_centralhospital) VALUES ('01', 4, 'N')")
        TestDb.Exec("INSERT INTO meddesc (it_code, itc_desc) VALUES ('M1', 'GAUZE ROLL'), ('M2', 'GAUZE SWAB')")
        TestDb.Exec("INSERT INTO outlet (ou_code, ouc_desc) VALUES ('O1', 'CENTRAL STORE'), ('O2', 'THEATRE')")
        TestDb.Exec("INSERT INTO users (us_code, usc_name) VALUES ('ADMN', 'ADMIN')")
        TestDb.Exec("INSERT INTO multihospital (mh_code, mhc_desc, mhc_status) VALUES ('01', 'CITY HOSPITAL', 'Y')")
        ' Only M2 has stock: batch B1 of 50 units expiring on 31 January 2028.
        TestDb.Exec("INSERT INTO phamedstock (ou_code, it_code, itc_doctype, itc_docno, itc_slno, itc_batchno, itn_qty, itn_prate, itd_expdate) VALUES ('O1', 'M2', 'GRN', 'G1', '1', 'B1', 50, 4, $1)", New Date(2028, 1, 31))
        ' The issued stock is M2, with M1 named as its substitute (AltItcode).
        Dim issue As New DeptWiseIssueDto With {.DeptWiseIssue = New List(Of DeptWiseIssueItemList) From {
            New DeptWiseIssueItemList With {.Itcode = "M2", .AltItcode = "M1", .Doctype = "GRN", .Docno = "G1", .ItcSlno = "1", .ItcBatchNo = "B1", .PhyQty = 10, .QOH = 50,
                .ItnMrp = 5, .ItAmount = 50, .MccStockable = "Y", .Mcc_batchrqd = "Y"}}}
        Dim indent As New IndentBLL

        ' The receiver 'RAVI' and the target outlet O2 are passed beside the DTO, and the serial
        ' is returned.
        Dim slno As String = indent.SaveDeptWiseIssue(issue, "RAVI", 50, "O2", "01")

        ' This serial puts hospital code '01' between the year and the six-digit counter, unlike
        ' the requisition serial.
        Assert.Equal(Date.Now.Year & "01000001", slno)
        Dim history As DataTable = indent.GetDeptIssueHistory(Date.Today, Date.Today)
        Assert.Equal(1, history.Rows.Count)
        ' The history row shows document number 1, with the receiver and outlet names in title
        ' case.
        Assert.Equal("1", history.Rows(0)("IM_NO"))
        Assert.Equal("Theatre", history.Rows(0)("OUC_DESC"))
        Assert.Equal("Ravi", history.Rows(0)("IMC_RECV"))
        Dim items As DataTable = indent.GetDeptWiseIssueItemDetails(slno)
        Assert.Equal(1, items.Rows.Count)
        ' It_Code holds the substitute M1 while Issitem names the stocked item M2, and the expiry
        ' comes from the M2 batch.
        Assert.Equal("M1", items.Rows(0)("It_Code"))
        Assert.Equal("Gauze Swab", items.Rows(0)("Issitem"))
        Assert.Equal(10D, CDec(items.Rows(0)("Issueqty")))
        Assert.Equal(New Date(2028, 1, 31), items.Rows(0)("Itd_Expdate"))
    End Sub

    <Fact>
    Public Sub ConsumptionItemListSubtractsExpiredBatchesWhenEmptyItemsAreHidden()
        TestDb.StartPage()
        System.Web.HttpContext.Current.Session("IndentOutletCode") = "O1"
        TestDb.Empty("hospital", "outlet", "meddesc", "medcategory", "tax", "phameddetl", "phamedstock")
        TestDb.Exec("INSERT INTO hospital (ho_code, hon_fmonth, hoc_centralhospital) VALUES ('01', 4, 'N')")
        ' ouc_zerostockitem 'Y' on the outlet is the setting under which the expired stock is
        ' expected to be subtracted.
        TestDb.Exec("INSERT INTO outlet (ou_code, ouc_desc, ouc_zerostockitem) VALUES ('O1', 'WARD 1', 'Y')")
        TestDb.Exec("INSERT INTO medcategory (mc_code, mcc_desc) VALUES ('C1', 'TABLETS')")
        TestDb.Exec("INSERT INTO meddesc (it_code, itc_desc, mc_code, itc_status) VALUES ('M1', 'PARACETAMOL 500', 'C1', 'Y')")
        TestDb.Exec("INSERT INTO phameddetl (ou_code, it_code, itn_qoh) VALUES ('O1', 'M1', 30)")
        ' A batch of 12 units that expired three days ago.
        TestDb.Exec("INSERT INTO phamedstock (ou_code, it_code, itc_doctype, itc_docno, itc_slno, itc_batchno, itn_qty, itd_expdate) VALUES ('O1', 'M1', 'GRN', 'G1', '1', 'B1', 12, $1)", Date.Today.AddDays(-3))

        Dim items As DataTable = New IndentBLL().StockConsumGetMedList("", "O1")

        ' The outlet's 30 minus the expired 12 gives the expected 18.
        Assert.Equal(18D, CDec(items.Rows.Cast(Of DataRow).Single()("ITN_QOH")))
    End Sub

    <Fact>
    Public Sub PharmacyApprovalCheckListsTheRequestedLines()
        TestDb.StartPage()
        TestDb.Empty("hospital", "intentauth", "strmedmast", "strmeddetl", "meddesc", "medcategory", "uom", "phameddetl", "pharmacy")
        TestDb.Exec("INSERT INTO hospital (ho_code, hon_fmonth, hoc_centralhospital) VALUES ('01', 4, 'N')")
        TestDb.Exec("INSERT INTO medcategory (mc_code, mcc_desc) VALUES ('C1', 'TABLETS')")
        TestDb.Exec("INSERT INTO uom (un_code, unc_alias) VALUES ('U1', 'NOS')")
        TestDb.Exec("INSERT INTO meddesc (it_code, itc_desc, mc_code, un_code) VALUES ('M1', 'PARACETAMOL 500', 'C1', 'U1')")
        ' Pharmacy P1 is outlet O1, whose QOH of 70 is expected on the line.
        TestDb.Exec("INSERT INTO pharmacy (ph_code, ou_code) VALUES ('P1', 'O1')")
        TestDb.Exec("INSERT INTO phameddetl (ou_code, it_code, itn_qoh) VALUES ('O1', 'M1', 70)")
        TestDb.Exec("INSERT INTO strmedmast (src_slno, sr_no) VALUES ('R1', '1')")
        TestDb.Exec("INSERT INTO strmeddetl (src_slno, sr_no, it_code, srn_qty, srn_order, srd_depauth) VALUES ('R1', '1', 'M1', 20, 1, 'Y')")
        ' The authorisation row for R1 has status 'N', and its line is departmentally approved
        ' ('Y').
        TestDb.Exec("INSERT INTO intentauth (src_slno, iac_status) VALUES ('R1', 'N')")

        Dim lines As DataTable = New IndentBLL().GenApprovalItemCheck("R1", "P1", "01", "P", "O1")

        Assert.Equal("M1", lines.Rows.Cast(Of DataRow).Single()("IT_CODE"))
        Assert.Equal(70D, CDec(lines.Rows(0)("ITN_QOH")))
    End Sub

    <Fact>
    Public Sub ConsumptionPatientIsReadWhenThePatientHasNoSalutation()
        TestDb.StartPage()
        TestDb.Empty("deptconsumptionmast", "patient", "salutation")
        TestDb.Exec("INSERT INTO deptconsumptionmast (dec_slno, dec_no, pt_no) VALUES ('D1', '000001', 'P1')")
        ' The patient has no salutation code and the salutation table is empty, yet the call must
        ' still return the patient.
        TestDb.Exec("INSERT INTO patient (pt_no, ptc_ptname) VALUES ('P1', 'JOHN')")

        Dim patient As DataTable = New IndentBLL().GetPatientDetails("D1")

        Assert.Equal("P1", patient.Rows.Cast(Of DataRow).Single()("pt_no"))
    End Sub

    <Fact>
    Public Sub ProcedureSearchTakesALowerCaseWord()
        TestDb.StartPage()
        TestDb.Empty("prodescription", "procategory", "progroup")
        TestDb.Exec("INSERT INTO procategory (pc_code, pcc_desc, pcc_type) VALUES ('PC1', 'RADIOLOGY', 'R')")
        ' Only pdc_desc 'CHEST XRAY' contains 'xray'; the group text 'X-RAY' has a hyphen, so the
        ' match comes from the procedure description.
        TestDb.Exec("INSERT INTO progroup (pg_code, pc_code, pgc_desc) VALUES ('PG1', 'PC1', 'X-RAY')")
        TestDb.Exec("INSERT INTO prodescription (pd_code, pg_code, pdc_desc, pdc_status) VALUES ('D1', 'PG1', 'CHEST XRAY', 'Y')")

        Assert.Equal("D1", New IndentBLL().GetProcedure("xray").Rows.Cast(Of DataRow).Single()("PD_CODE"))
    End Sub

    <Fact>
    Public Sub OutletStockAdjustmentSerialFollowsTheHospitalsLast()
        TestDb.StartPage()
        TestDb.Empty("stkadjph", "hospital")
        TestDb.Exec("INSERT INTO hospital (ho_code, hoc_centralhospital) VALUES ('01', 'Y')")
        ' On this central-hospital database the last adjustment serial is the year, '01' and
        ' 000003, so the next must be 000004 with the same prefix.
        TestDb.Exec("INSERT INTO stkadjph (st_slno) VALUES ($1)", Date.Today.Year & "01000003")

        ' The year is passed as a string and forms the front of the serial.
        Dim serial As DataTable = New IndentBLL()._GenStockAdSlno(CStr(Date.Today.Year))

        Assert.Equal(Date.Today.Year & "01000004", serial.Rows(0)("SLNO"))
    End Sub

    <Fact>
    Public Sub RemovedLineIsLoggedAndDeletedAndTheOtherUpdated()
        TestDb.StartPage()
        TestDb.Empty("hospital", "strmedmast", "strmeddetl", "applog")
        TestDb.Exec("INSERT INTO hospital (ho_code, hon_fmonth, hoc_centralhospital) VALUES ('01', 4, 'N')")
        TestDb.Exec("INSERT INTO strmedmast (src_slno, srd_priority) VALUES ('R1', 'N')")
        TestDb.Exec("INSERT INTO strmeddetl (src_slno, srn_order, it_code, srn_qty) VALUES ('R1', 1, 'M1', 30), ('R1', 2, 'M2', 10)")
        Dim request As New StoreNewRequisitionDto With {.StoreReqSlno = "R1", .StoreReqPriority = "H"}
        request.ReqStoreItem.Add(New StoreNewRequisItem With {.DbSerialNo = "R1", .SrItem_Order = "1", .Item_Code = "M1", .Srn_Qty = 40})
        request.ReqStoreItem.Add(New StoreNewRequisItem With {.DbSerialNo = "R1", .SrItem_Order = "2", .Item_Code = "M2", .Src_Cancel = "C"})

        Assert.True(New IndentBLL().UpdateRequisitionRequest(request))

        Dim line = TestDb.Rows("SELECT it_code, srn_qty FROM strmeddetl").Rows.Cast(Of DataRow).Single()
        Assert.Equal({"M1", "40"}, {CStr(line("it_code")), CStr(line("srn_qty"))})
        ' The log text is '( item )( order) : serial', with a space before the order number.
        Assert.Equal("( M2 )( 2) : R1", TestDb.Rows("SELECT apc_after FROM applog").Rows.Cast(Of DataRow).Single()(0))
    End Sub

    <Fact>
    Public Sub OutletAdjustmentsAndDamageMoveTheBatchesUntilCancelled()
        TestDb.StartPage()
        ' Session outlet PH1 matches the seeded stock that the batch reads and the saves work on.
        System.Web.HttpContext.Current.Session("IndentOutletCode") = "PH1"
        TestDb.Empty("hospital", "outlet", "meddesc", "medcategory", "tax", "phamedstock", "phameddetl", "stkadjph", "applog", "phadamast", "phadadetl")
        TestDb.Exec("INSERT INTO hospital (ho_code, hoc_name, hon_fmonth, hoc_centralhospital) VALUES ('01', 'GENERAL HOSPITAL', 4, 'N')")
        TestDb.Exec("INSERT INTO outlet (ou_code, ouc_desc, ouc_status) VALUES ('PH1', 'PHARMACY', 'Y')")
        TestDb.Exec("INSERT INTO tax (tx_code, txn_salper) VALUES ('T5', 5)")
        TestDb.Exec("INSERT INTO medcategory (mc_code, mcc_stockable, mcc_batchrqd) VALUES ('TAB', 'Y', 'Y')")
        TestDb.Exec("INSERT INTO meddesc (it_code, itc_desc, itc_status, tx_code, mc_code) VALUES ('M1', 'PARACETAMOL 500', 'Y', 'T5', 'TAB')")
        ' The summary QOH of 150 equals the two batches: 100 in B1 and 50 in B2.
        TestDb.Exec("INSERT INTO phameddetl (ou_code, it_code, itn_qoh, itn_losse) VALUES ('PH1', 'M1', 150, 0)")
        TestDb.Exec("INSERT INTO phamedstock (ou_code, it_code, itc_doctype, itc_docno, itc_slno, itc_batchno, itn_qty, itn_loose, tx_code, itd_expdate) VALUES " &
                    "('PH1', 'M1', 'GRN', 'G1', '1', 'B1', 100, 0, 'T5', $1), ('PH1', 'M1', 'GRN', 'G1', '2', 'B2', 50, 0, 'T5', $1)", Date.Today.AddYears(2))
        Dim indent As New IndentBLL
        ' Reads the batch quantities in the order IT_CheckBatch returns them; it runs again at
        ' each call, so every assert sees the current stock.
        Dim batches = Function() indent.IT_CheckBatch("", "", "M1", "PH1").Rows.Cast(Of DataRow).Select(Function(r) CInt(r("Itn_Qty"))).ToArray()
        Dim adjustment As New StockAdjustmentDto
        ' Type 'S' with 12 takes 12 off B1, from 100 to 88.
        adjustment.stockAdj.Add(New StockAdjItemList With {.ItemCode = "M1", .Batch = "B1", .Doctype = "GRN", .Docno = "G1", .ItcSlno = "1", .ItcType = "S", .PhyQty = 12})
        ' A new batch B3 of 5 units under doc type ADJ, with its own expiry.
        adjustment.stockAdj.Add(New StockAdjItemList With {.ItemCode = "M1", .Batch = "B3", .Doctype = "ADJ", .ItcSlno = "1", .ItcNew = "N", .PhyQty = 5, .ExpiryDate = New Date(2028, 1, 31)})
        Dim count As New StockAdjustmentDto
        ' A plain count of 55 on B2 sets it from 50 to 55 through SaveStockAdj.
        count.stockAdj.Add(New StockAdjItemList With {.ItemCode = "M1", .Batch = "B2", .Doctype = "GRN", .Docno = "G1", .ItcSlno = "2", .PhyQty = 55})

        Assert.Equal(True, indent.SaveOutletStockAdj(adjustment))
        Assert.True(indent.SaveStockAdj(count))

        Assert.Equal({88, 55, 5}, batches())
        ' 150 - 12 + 5 + 5 = 148, so the summary moved with every batch.
        Assert.Equal(148D, CDec(indent.IT_CheckBatch("", "", "M1", "PH1").Rows(0)("ITN_QOH")))
        ' The three cancellations name serials 000001 to 000003 of the current year, which the two
        ' saves are expected to have written. Afterwards B1 and B2 are back at 100 and 50, and B3
        ' stays as a row holding 0.
        Assert.Equal(True, indent.CancelStockAdj(Date.Now.Year & "000001"))
        Assert.True(indent.CancelStkAdj(Date.Now.Year & "000002"))
        Assert.True(indent.CancelStkAdj(Date.Now.Year & "000003"))
        Assert.Equal({100, 50, 0}, batches())

        ' A damage entry of 8 units of B1 at PH1; the same DTO is passed to CancelDamageEntry
        ' afterwards.
        Dim damage As New DamageDto With {.OU_CODE = "PH1", .DM_NO = "1", .DMD_DATE = Date.Today, .DMC_CANCEL = "N", .US_CODE = "ADMN", .MH_CODE = "01",
            .DamageItem = New List(Of DamageItemDto) From {New DamageItemDto With {.IT_CODE = "M1", .ITC_BATCHNO = "B1", .DAN_QTY = "8", .DAN_AMOUNT = "8"}}}
        Assert.True(New DamageBLL().InsertDamageEntryForOutLet(damage))
        ' 100 - 8 = 92, and the cancellation restores 100.
        Assert.Equal({92, 50, 0}, batches())
        Assert.True(New DamageBLL().CancelDamageEntry(damage))
        Assert.Equal({100, 50, 0}, batches())
    End Sub

    <Fact>
    Public Sub DamageOnANonCentralHospitalIsNumberedInTheYearAndLeavesTheBatch()
        TestDb.StartPage()
        System.Web.HttpContext.Current.Session("IndentOutletCode") = "PH1"
        TestDb.Empty("hospital", "outlet", "meddesc", "medcategory", "tax", "phamedstock", "phameddetl", "phadamast", "phadadetl")
        TestDb.Exec("INSERT INTO hospital (ho_code, hon_fmonth, hoc_centralhospital) VALUES ('01', 4, 'N')")
        ' PH1 has ouc_stock 'Y', and the hospital is non-central.
        TestDb.Exec("INSERT INTO outlet (ou_code, ouc_stock) VALUES ('PH1', 'Y')")
        TestDb.Exec("INSERT INTO tax (tx_code, txn_salper) VALUES ('T5', 5)")
        TestDb.Exec("INSERT INTO medcategory (mc_code, mcc_stockable, mcc_batchrqd) VALUES ('TAB', 'Y', 'Y')")
        TestDb.Exec("INSERT INTO meddesc (it_code, itc_desc, mc_code) VALUES ('M1', 'PARACETAMOL 500', 'TAB')")
        TestDb.Exec("INSERT INTO phamedstock (ou_code, it_code, itc_doctype, itc_docno, itc_slno, itc_batchno, itn_qty, itn_prate) VALUES ('PH1', 'M1', 'GRN', 'G1', '1', 'B1', 40, 2)")
        Dim damage As New DamageMedicineDto
        ' 6 units of B1 at rate 2, amount 12, on an item that is not breakable.
        damage.DamageMedicne.Add(New DamageMedicineItemList With {.Itcode = "M1", .McCode = "TAB", .TxCode = "T5", .Doctype = "GRN", .Docno = "G1", .ItcSlno = "1",
            .ItcBatchNo = "B1", .PhyQty = 6, .ItnMrp = 2, .ItAmount = 12, .Breakable = "N", .BreakQty = 1})
        Dim indent As New IndentBLL

        ' The call returns only a flag; the damage serial is read from the session key '_dmcSlno'.
        Assert.True(indent.SaveDamageMedicine(damage, "1", "EXPIRED", 12))

        Dim serial = Date.Now.Year & "000001"
        Assert.Equal(serial, System.Web.HttpContext.Current.Session("_dmcSlno"))
        Dim lines As DataTable = indent.GetDamageItemItemDetails(serial)
        Assert.Equal(6D, CDec(lines.Rows.Cast(Of DataRow).Single()("issueqty")))
        ' The line's QOH is 34, the batch's 40 less the 6 damaged.
        Assert.Equal(34D, CDec(lines.Rows(0)("qoh")))
    End Sub

    <Fact>
    Public Sub StockToReturnToTheStoreSumsEveryIssueLine()
        TestDb.StartPage()
        TestDb.Empty("hospital", "sismeddetl", "meddesc", "medcategory")
        TestDb.Exec("INSERT INTO hospital (ho_code, hon_fmonth, hoc_centralhospital) VALUES ('01', 4, 'N')")
        TestDb.Exec("INSERT INTO medcategory (mc_code, mcc_desc) VALUES ('C1', 'TABLETS')")
        TestDb.Exec("INSERT INTO meddesc (it_code, itc_desc, mc_code) VALUES ('M1', 'PARACETAMOL 500', 'C1')")
        ' generate_series writes 150 identical marked issue lines of 3 units, each with 1 already
        ' returned.
        TestDb.Exec("INSERT INTO sismeddetl (st_code, ou_code, it_code, sin_qty, sin_retqty, sic_cancel, sic_mark) SELECT 'ST1', 'O1', 'M1', 3, 1, 'N', 'Y' FROM generate_series(1, 150)")

        Dim stock = New IndentBLL().MedStockReturnFromStore("ST1", "O1", "N").Rows.Cast(Of DataRow).Single()

        ' 150 × (3 - 1) = 300, and the single row shows that all the lines are summed into one per
        ' item.
        Assert.Equal({"M1", "PARACETAMOL 500", "TABLETS", "300"}, {stock("MedCode"), stock("MedDesc"), stock("MCC_DESC"), CStr(CDec(stock("QTY")))})
    End Sub

    <Fact>
    Public Sub StoreReturnCountsOnItsIssueLineUntilCancelled()
        TestDb.StartPage()
        System.Web.HttpContext.Current.Session("IndentOutletCode") = "O1"
        TestDb.Empty("hospital", "storeretmast", "storeretdetl", "sismeddetl", "meddesc", "medcategory", "tax")
        TestDb.Exec("INSERT INTO hospital (ho_code, hon_fmonth, hoc_centralhospital) VALUES ('01', 4, 'N')")
        TestDb.Exec("INSERT INTO medcategory (mc_code) VALUES ('C1')")
        TestDb.Exec("INSERT INTO meddesc (it_code, itc_desc, mc_code) VALUES ('M1', 'PARACETAMOL 500', 'C1')")
        TestDb.Exec("INSERT INTO tax (tx_code) VALUES ('T5')")
        TestDb.Exec("INSERT INTO sismeddetl (sic_slno, st_code, ou_code, it_code, itc_doctype, itc_docno, itc_slno, sin_qty, sic_mark, tx_code) VALUES ('SI1', 'S1', 'O1', 'M1', 'P', 'PU1', '1', 10, 'Y', 'T5')")
        Dim back As New StoreNewReturnDto With {.StoreCode = "S1", .OutStockable = "N", .UserCode = "ADMN"}
        ' Returns 4 units against issue line SI1, naming the same doc type, number and serial.
        back.RetStoreItem.Add(New StoreNewReturnItem With {.Item_Code = "M1", .SmcDoc_Type = "P", .SmcDoc_No = "PU1", .Itc_SlNo = "1", .Iss_SlNo = "SI1", .Smc_Qty = "4", .Itc_PRate = "2"})
        Dim indent As New IndentBLL

        Dim saved = indent.InsertReturnRequest(back)

        ' The return lowers the issue line to 10 - 4 = 6, and the cancellation restores 10.
        Assert.Equal(6D, CDec(indent.getItemIssue("M1").Rows(0)("SIN_QTY")))
        Assert.True(indent.CancelReturnRequest(saved))
        Assert.Equal(10D, CDec(indent.getItemIssue("M1").Rows(0)("SIN_QTY")))
    End Sub

    <Fact>
    Public Sub OutletOpeningStockLineTakesTheNextDocumentNumberIntoTheBatchAndAnEditMovesTheDifference()
        TestDb.StartPage()
        System.Web.HttpContext.Current.Session("IndentOutletCode") = "PH1"
        TestDb.Empty("phamedstop", "phamedstock", "phameddetl", "outlet", "meddesc", "medcategory", "supplier", "tax", "applog")
        ' An existing opening-stock row for another item and outlet holds 0000000007. The new
        ' line's expected 0000000008 shows that numbering runs across all rows, ten digits wide.
        TestDb.Exec("INSERT INTO phamedstop (itc_docno, itc_doctype, it_code, ou_code) VALUES ('0000000007', 'O', 'IT09', 'PH2')")
        TestDb.Exec("INSERT INTO outlet (ou_code, ouc_desc, ouc_status) VALUES ('PH1', 'MAIN PHARMACY', 'Y')")
        TestDb.Exec("INSERT INTO medcategory (mc_code, mcc_batchrqd) VALUES ('TB', 'Y')")
        TestDb.Exec("INSERT INTO meddesc (it_code, mc_code, itn_pack, itn_strip, itn_breakqty) VALUES ('IT01', 'TB', 1, 10, 10)")
        TestDb.Exec("INSERT INTO supplier (su_code, suc_name) VALUES ('SU1', 'CITY DRUG HOUSE')")
        TestDb.Exec("INSERT INTO tax (tx_code, txc_desc) VALUES ('T0', 'NIL')")
        Dim indent As New IndentBLL()
        ' 30 units and 5 loose; Saved is false, so this first call is an insert.
        Dim line As New OutletOpeningStockDTO With {.ItemCode = "IT01", .OuCode = "PH1", .HoCode = "01", .SupplierCode = "SU1", .BatchNo = "B1", .ExpDate = New Date(2027, 1, 31),
            .Qty = 30, .LooseQty = 5, .PurType = "N"c, .PurRate = 10, .MrpType = "N"c, .Mrp = 12, .TaxCode = "T0", .SlNo = "1", .DocDate = Today}
        ' Each row is read as document, stock, loose stock and CHANGE, joined by spaces.
        Dim read = Function() indent.GetOpeningStock("IT01", "PH1").Rows.Cast(Of DataRow).Select(Function(r) r("ITC_DOCNO") & " " & CInt(r("STOCKQTY")) & " " & CInt(r("STOCKLOOSEQTY")) & " " & CInt(r("CHANGE"))).ToArray()

        Assert.True(CBool(indent.SaveOpeningStock(New List(Of OutletOpeningStockDTO) From {line})))
        Assert.Equal({"0000000008 30 5 1"}, read())

        ' Marking the line saved, with ITC_SLNO '001', makes the second call an edit of the same
        ' row: the quantity drops to 25 on the same document and the loose units stay 5.
        line.Saved = True
        line.ITC_SLNO = "001"
        line.Qty = 25
        Assert.True(CBool(indent.SaveOpeningStock(New List(Of OutletOpeningStockDTO) From {line})))
        Assert.Equal({"0000000008 25 5 1"}, read())
    End Sub

    <Fact>
    Public Sub OpeningStockIsSavedForAnOutletWhoseNameHasAnApostrophe()
        TestDb.StartPage()
        System.Web.HttpContext.Current.Session("IndentOutletCode") = "PH1"
        TestDb.Empty("phamedstop", "phamedstock", "phameddetl", "outlet", "meddesc", "medcategory", "supplier", "tax", "applog")
        ' The outlet name contains an apostrophe, doubled here only because of the SQL literal.
        TestDb.Exec("INSERT INTO outlet (ou_code, ouc_desc, ouc_status) VALUES ('PH1', 'ST. MARY''S PHARMACY', 'Y')")
        TestDb.Exec("INSERT INTO medcategory (mc_code, mcc_batchrqd) VALUES ('TB', 'Y')")
        TestDb.Exec("INSERT INTO meddesc (it_code, mc_code, itn_pack, itn_strip, itn_breakqty) VALUES ('IT01', 'TB', 1, 10, 10)")
        TestDb.Exec("INSERT INTO supplier (su_code, suc_name) VALUES ('SU1', 'CITY DRUG HOUSE')")
        TestDb.Exec("INSERT INTO tax (tx_code, txc_desc) VALUES ('T0', 'NIL')")
        Dim line As New OutletOpeningStockDTO With {.ItemCode = "IT01", .OuCode = "PH1", .HoCode = "01", .SupplierCode = "SU1", .BatchNo = "B1", .ExpDate = New Date(2027, 1, 31),
            .Qty = 30, .PurType = "N"c, .PurRate = 10, .MrpType = "N"c, .Mrp = 12, .TaxCode = "T0", .SlNo = "1", .DocDate = Today}

        Assert.True(CBool(New IndentBLL().SaveOpeningStock(New List(Of OutletOpeningStockDTO) From {line})))

        ' The apostrophe must come through intact in the log's before text.
        Assert.Contains("ST. MARY'S PHARMACY", CStr(TestDb.Rows("SELECT apc_before FROM applog").Rows.Cast(Of DataRow).Single()(0)))
    End Sub

    <Fact>
    Public Sub StockRowLineAfterAMultiUseItemLineKeepsItsPurchaseRate()
        TestDb.StartPage()
        System.Web.HttpContext.Current.Session("IndentOutletCode") = "PH1"
        TestDb.Empty("hospital", "meddesc", "phamedstock", "phameddetl", "stkadjph")
        TestDb.Exec("INSERT INTO hospital (ho_code, hon_fmonth, hoc_centralhospital) VALUES ('01', 4, 'N')")
        ' M2 is multi-use and M1 is not.
        TestDb.Exec("INSERT INTO meddesc (it_code, itc_desc, itc_multiuse) VALUES ('M1', 'PARACETAMOL 500', 'N'), ('M2', 'NEBULISER MASK', 'Y')")
        TestDb.Exec("INSERT INTO phameddetl (ou_code, it_code, itn_qoh, itn_losse) VALUES ('PH1', 'M1', 100, 0), ('PH1', 'M2', 0, 0)")
        TestDb.Exec("INSERT INTO phamedstock (ou_code, it_code, itc_doctype, itc_docno, itc_slno, itc_batchno, itn_qty, itn_loose, itn_prate, itd_expdate) VALUES ('PH1', 'M1', 'GRN', 'G1', '1', 'B1', 100, 0, 4, $1)", Date.Today.AddYears(2))
        Dim adjustment As New StockAdjustmentDto
        ' The multi-use line comes first and carries purchase rate 3.
        adjustment.stockAdj.Add(New StockAdjItemList With {.ItemCode = "M2", .Batch = "B9", .Doctype = "ADJ", .ItcSlno = "1", .ItcNew = "N", .PhyQty = 5, .PurRate = 3, .ExpiryDate = New Date(2028, 1, 31)})
        ' The ordinary M1 line comes second, on a batch whose purchase rate is 4.
        adjustment.stockAdj.Add(New StockAdjItemList With {.ItemCode = "M1", .Batch = "B1", .Doctype = "GRN", .Docno = "G1", .ItcSlno = "1", .ItcType = "E", .PhyQty = 2})

        Assert.Equal(True, New IndentBLL().SaveOutletStockAdj(adjustment))

        Dim rates = TestDb.Rows("SELECT it_code, itn_prate, stn_actprate FROM stkadjph ORDER BY it_code").Rows.Cast(Of DataRow).Select(Function(r) r(0) & " " & CDec(r(1)) & " " & CDec(r(2))).ToArray()
        ' M1 keeps 4 in both rate columns, while M2 shows 0 as itn_prate and its own 3 as
        ' stn_actprate, so nothing from the first line carries into the second.
        Assert.Equal({"M1 4 4", "M2 0 3"}, rates)
    End Sub

    <Fact>
    Public Sub CentralHospitalCancelsOnlyItsOwnConsumption()
        TestDb.StartPage()
        System.Web.HttpContext.Current.Session("IndentOutletCode") = "O1"
        TestDb.Empty("hospital", "deptconsumptionmast", "deptconsumptiondetl")
        TestDb.Exec("INSERT INTO hospital (ho_code, hon_fmonth, hoc_centralhospital) VALUES ('01', 4, 'Y')")
        ' Two consumptions share serial C1, one for each hospital; the database's own hospital is
        ' '01'.
        TestDb.Exec("INSERT INTO deptconsumptionmast (ou_code, dec_slno, dec_mhcode, dec_cancel) VALUES ('O1', 'C1', '01', 'N'), ('O1', 'C1', '02', 'N')")
        TestDb.Exec("INSERT INTO deptconsumptiondetl (ou_code, dec_slno, it_code, dtc_mhcode, dcc_cancel) VALUES ('O1', 'C1', 'R1', '01', 'N'), ('O1', 'C1', 'R1', '02', 'N')")

        Assert.Equal(True, New IndentBLL().DeleteConsumption("C1"))

        ' Only hospital 01's master and detail rows are marked cancelled, and 02 stays 'N'.
        Assert.Equal({"01 Y", "02 N"}, TestDb.Rows("SELECT dec_mhcode || ' ' || dec_cancel FROM deptconsumptionmast ORDER BY 1").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray())
        Assert.Equal({"01 Y", "02 N"}, TestDb.Rows("SELECT dtc_mhcode || ' ' || dcc_cancel FROM deptconsumptiondetl ORDER BY 1").Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray())
    End Sub

    <Fact>
    Public Sub ConsumptionWithoutLinesIsCheckedAgainstTheOutletsProcessDateByItsOwnDate()
        TestDb.StartPage()
        System.Web.HttpContext.Current.Session("IndentOutletCode") = "O1"
        TestDb.Empty("hospital", "outlet", "deptconsumptionmast", "deptconsumptiondetl")
        TestDb.Exec("INSERT INTO hospital (ho_code, hon_fmonth, hoc_centralhospital) VALUES ('01', 4, 'N')")
        ' The outlet opened five days ago; the consumption is dated today and has no lines.
        TestDb.Exec("INSERT INTO outlet (ou_code, oud_opendate) VALUES ('O1', $1)", Date.Today.AddDays(-5))
        TestDb.Exec("INSERT INTO deptconsumptionmast (ou_code, dec_slno, ded_date) VALUES ('O1', 'C1', $1)", Date.Today)

        ' With no lines, the status comes from the master's own date, and 'DO' is the expected
        ' answer.
        Assert.Equal("DO", New IndentBLL().CheckingConsumptionStatus("C1"))
    End Sub

    <Fact>
    Public Sub RequisitionWhoseLinesAreAllRejectedAtEitherLevelIsMarkedRejected()
        TestDb.StartPage()
        TestDb.Empty("hospital", "strmedmast", "strmeddetl", "intentauth")
        TestDb.Exec("INSERT INTO hospital (ho_code, hon_fmonth, hoc_centralhospital) VALUES ('01', 4, 'N')")
        TestDb.Exec("INSERT INTO strmedmast (src_slno, srd_depauth) VALUES ('R1', 'Y')")
        TestDb.Exec("INSERT INTO strmeddetl (src_slno, srn_order, it_code, srn_qty, srd_depauth) VALUES ('R1', 1, 'M1', 30, 'R'), ('R1', 2, 'M2', 10, 'Y')")
        Dim decision As New ApprovalRequisitionDto With {.SrcSlno = "R1", .SrcAprType = "G", .Remarks = ""}
        ' The general decision rejects only M2, which leaves every line rejected at one level or
        ' the other.
        decision.ApprovalRequisition.Add(New ApprovalRequisitionItem With {.SrcItemCode = "M2", .SrnQty = 10, .SrcStatus = "R"})

        Assert.Equal(True, New IndentBLL().SaveApproveDetails(decision))

        ' The master's srd_genauth becomes 'R', and no INTENTAUTH row is written.
        Assert.Equal("R", TestDb.Rows("SELECT srd_genauth FROM strmedmast").Rows(0)(0))
        Assert.Equal(0, TestDb.Rows("SELECT * FROM intentauth").Rows.Count)
    End Sub

    <Fact>
    Public Sub ReorderLevelItemsOfAPharmacyOrStoreAreListedForTheChosenCategory()
        TestDb.StartPage()
        System.Web.HttpContext.Current.Session("IndentOutletCode") = "O1"
        TestDb.Empty("hospital", "outlet", "medcategory", "tax", "uom", "meddesc", "pharmacy", "phameddetl", "medstore", "pstmeddetl")
        TestDb.Exec("INSERT INTO hospital (ho_code, hon_fmonth, hoc_centralhospital) VALUES ('01', 4, 'N')")
        TestDb.Exec("INSERT INTO outlet (ou_code, ouc_desc, ouc_zerostockitem) VALUES ('O1', 'WARD 1', 'N')")
        TestDb.Exec("INSERT INTO medcategory (mc_code, mcc_desc) VALUES ('C1', 'TABLETS'), ('C2', 'SYRUPS')")
        TestDb.Exec("INSERT INTO tax (tx_code) VALUES ('T1')")
        TestDb.Exec("INSERT INTO uom (un_code, unc_alias) VALUES ('U1', 'NOS')")
        TestDb.Exec("INSERT INTO meddesc (it_code, itc_desc, mc_code, tx_code, un_code, itc_status) VALUES ('M1', 'PARACETAMOL 500', 'C1', 'T1', 'U1', 'Y'), ('M2', 'COUGH SYRUP', 'C2', 'T1', 'U1', 'Y')")
        TestDb.Exec("INSERT INTO pharmacy (ph_code, ou_code) VALUES ('P1', 'O1')")
        ' Both items are below their reorder minimum of 20 at O1 (QOH 5) and are stocked at store
        ' S1, so only the category tells them apart.
        TestDb.Exec("INSERT INTO phameddetl (ou_code, it_code, itn_qoh, itn_reminlvl) VALUES ('O1', 'M1', 5, 20), ('O1', 'M2', 5, 20)")
        TestDb.Exec("INSERT INTO medstore (it_code, st_code) VALUES ('M1', 'S1'), ('M2', 'S1')")
        TestDb.Exec("INSERT INTO pstmeddetl (it_code, st_code, itn_qoh) VALUES ('M1', 'S1', 100), ('M2', 'S1', 100)")
        Dim indent As New IndentBLL

        ' The pharmacy source 'P' with category C1 must return only M1, and the store source 'S'
        ' with C2 only M2.
        Dim fromPharmacy = CType(indent.GetReorderLevelItem("P", "MIN", "O1", "P1", "01", "C1"), DataTable)
        Dim fromStore = CType(indent.GetReorderLevelItem("S", "MIN", "O1", "S1", "01", "C2"), DataTable)

        Assert.Equal("M1", fromPharmacy.Rows.Cast(Of DataRow).Single()("MEDCODE"))
        Assert.Equal("M2", fromStore.Rows.Cast(Of DataRow).Single()("MEDCODE"))
    End Sub

End Class
