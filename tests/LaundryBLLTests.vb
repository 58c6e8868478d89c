' Tests LaundryBLL's save and read methods against the test database. Each test calls
' TestDb.StartPage, empties the tables it touches, seeds rows with raw SQL, then calls LaundryBLL
' and checks the rows it writes or returns. Rows are flattened to joined strings such as
' "item:qty". Numbers pass through CDec so they print without database formatting. The order of
' rows is pinned either by ORDER BY or OrderBy, or, where neither is used, taken from the method's
' own ordering.
Imports System.Collections.Generic
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' LaundryBLL.SaveLLissueReceipt: linen issued to a department is written as an issue document
''' (LL_ISSUERECEIPTHDR/DTL, the next serial) and moved from the laundry's live stock to the
''' department's stock; GetHeaderSearchResult, GetDtlsSearchResult and GetLaundryDepartmentStock
''' read it back. SaveWashingRequest keeps a washing request under the next serial.
''' InsertAmendingItems writes each damaged item of an amendment under its own damage number.
''' </summary>
Public Class LaundryBLLTests

    ''' <summary>
    ''' An EDIT save gets one line already stored (IsSaved) and one new line. Exactly two detail
    ''' rows must remain, so the stored BEDSHEET line must not be inserted a second time.
    ''' </summary>
    <Fact>
    Public Sub EditedWashingRequestAddsANewItemOnceBesideTheUnchangedOnes()
        TestDb.StartPage()
        TestDb.Empty("ll_washingreqmast", "ll_washingreqdetl")
        TestDb.Exec("INSERT INTO ll_washingreqmast (wrc_slno, mh_code) VALUES ('W1', '01')")
        TestDb.Exec("INSERT INTO ll_washingreqdetl (wrc_slno, itemcode, wrn_qty, wrc_wash, wrc_iron) VALUES ('W1', 'BEDSHEET', 12, 'Y', 'N')")
        ' The TOWEL line carries no IsSaved flag, so it is the only one SaveWashingRequest is
        ' expected to insert; BEDSHEET matches the seeded row field for field.
        Dim request As New LLwashingRequestMasterDto With {.WashingSerial = "W1", .MhCode = "01", .User = "ADMN", .ItemList = New List(Of LLwashingRequestDetailDto) From {
            New LLwashingRequestDetailDto With {.Item = "TOWEL", .Qty = 4, .WashStatus = "Y", .IronStatus = "Y"},
            New LLwashingRequestDetailDto With {.Item = "BEDSHEET", .Qty = 12, .WashStatus = "Y", .IronStatus = "N", .IsSaved = True}}}

        Assert.True(New LaundryBLL().SaveWashingRequest(request, "EDIT"))

        ' Ordering by itemcode fixes the array order. A duplicated BEDSHEET row would show up as a
        ' third element and fail the comparison.
        Assert.Equal({"BEDSHEET:12", "TOWEL:4"}, TestDb.Rows("SELECT itemcode, wrn_qty FROM ll_washingreqdetl ORDER BY itemcode").Rows.Cast(Of DataRow).Select(Function(r) r(0) & ":" & CDec(r(1))).ToArray())
    End Sub

    ''' <summary>
    ''' Two requests in the same hospital come from different origins: W1 from outlet N1 (fromtype
    ''' 'O') and W2 from department D2 (fromtype 'D'). Approval must deduct each request's quantity
    ''' only from its own origin's row in ll_deptoutletstock.
    ''' </summary>
    <Fact>
    Public Sub ApprovedWashingItemsOfTwoRequestsLeaveTheStockOfEachRequestsOwnOrigin()
        TestDb.StartPage()
        TestDb.Empty("ll_washingreqmast", "ll_washingreqdetl", "ll_deptoutletstock", "ll_itemlivestock")
        TestDb.Exec("INSERT INTO ll_washingreqmast (wrc_slno, mh_code, wrc_fromtype, wrc_fromcode) VALUES ('W1', '01', 'O', 'N1'), ('W2', '01', 'D', 'D2')")
        TestDb.Exec("INSERT INTO ll_washingreqdetl (wrc_slno, itemcode, wrn_qty, wrc_wash, wrc_iron) VALUES ('W1', 'BEDSHEET', 5, 'Y', 'N'), ('W2', 'TOWEL', 3, 'Y', 'N')")
        ' TOWEL for D2 exists in hospital 01 (10) and hospital 02 (40). Both requests are in
        ' hospital 01, so the 02 row is the control that must stay at 40.
        TestDb.Exec("INSERT INTO ll_deptoutletstock (itemcode, mh_code, ou_code, dp_code, stockqty) VALUES ('BEDSHEET', '01', 'N1', NULL, 20), ('TOWEL', '01', NULL, 'D2', 10), ('TOWEL', '02', NULL, 'D2', 40)")

        ' The detail read for W2 must show the hospital 01 stock of its origin D2: 10, not 40 and
        ' not their sum of 50.
        Dim lines As DataTable = New LaundryBLL().GetWashingRequestDetailInfo("W2")
        Assert.Equal(10D, CDec(lines.Rows.Cast(Of DataRow).Single()("STOCK")))

        ' Both approvals go in one call, so each line must find its own request's origin rather
        ' than the first request's.
        Assert.True(CBool(New LaundryBLL().UpdateWashingRequestARstatus(New List(Of LLwashingApprovalRejectDto) From {
            New LLwashingApprovalRejectDto With {.WRCslno = "W1", .Item = "BEDSHEET", .ApproveStatus = "Y", .RejectStatus = "N", .Qty = 5, .User = "ADMN"},
            New LLwashingApprovalRejectDto With {.WRCslno = "W2", .Item = "TOWEL", .ApproveStatus = "Y", .RejectStatus = "N", .Qty = 3, .User = "ADMN"}})))

        ' Worked through: BEDSHEET at N1 is 20 - 5 = 15, TOWEL at D2 in 01 is 10 - 3 = 7, and
        ' TOWEL in 02 is unchanged at 40.
        Assert.Equal({"BEDSHEET:01:15", "TOWEL:01:7", "TOWEL:02:40"}, TestDb.Rows("SELECT itemcode, mh_code, stockqty FROM ll_deptoutletstock ORDER BY itemcode, mh_code").Rows.Cast(Of DataRow).Select(Function(r) r(0) & ":" & r(1) & ":" & CDec(r(2))).ToArray())
    End Sub

    <Fact>
    Public Sub EditedUniformRequestKeepsTheNewItemAndClearedRemarksAndReadsBack()
        TestDb.StartPage()
        TestDb.Empty("ll_uniformrequesthdr", "ll_uniformrequestdtl", "ll_uniform_issue", "ll_itemmaster", "employmast", "deptmast")
        TestDb.Exec("INSERT INTO ll_itemmaster (itemcode, itemname) VALUES ('SH', 'SCRUB SHIRT'), ('PT', 'SCRUB TROUSER')")
        TestDb.Exec("INSERT INTO employmast (em_code, emc_name, dp_code) VALUES ('E1', 'ANNIE', 'D1'), ('E2', 'BINDU', 'D1'), ('H1', 'HEAD NURSE', 'D1')")
        TestDb.Exec("INSERT INTO deptmast (dp_code, dpc_desc) VALUES ('D1', 'GENERAL WARD')")
        ' SaveLLuniformRequestHRHOD is expected to write the new serial back into
        ' request.SerialNo; the edit and the reads below depend on it.
        Dim request As New LLuniformRequestHRHODhdrDto With {.ReferenceDate = New Date(2026, 3, 4), .UserCode = "ADMN", .UsercodeHRorHOD = "H1", .WhetherHRorHOD = "HOD", .Remarks = "FOR NEW STAFF",
            .UnfrmRqstList = New List(Of LLuniformRequestHRHODdtlDto) From {
                New LLuniformRequestHRHODdtlDto With {.ListOrderSerial = 1, .DepartmentCode = "D1", .EmployeeCode = "E1", .ItemCode = "SH", .Qty = 2},
                New LLuniformRequestHRHODdtlDto With {.ListOrderSerial = 2, .DepartmentCode = "D1", .EmployeeCode = "E2", .ItemCode = "SH", .Qty = 1}}}
        Assert.True(CBool(New LaundryBLL().SaveLLuniformRequestHRHOD(request)))
        Dim edit As New LLuniformRequestHRHODhdrDto With {.SerialNo = request.SerialNo, .Remarks = "", .UnfrmRqstList = New List(Of LLuniformRequestHRHODdtlDto) From {
            New LLuniformRequestHRHODdtlDto With {.SerialNoFRMhdr = request.SerialNo, .ListOrderSerial = 1, .DepartmentCode = "D1", .EmployeeCode = "E1", .ItemCode = "PT", .Qty = 2, .EditMode = True}}}

        Assert.True(CBool(New LaundryBLL().SaveLLuniformRequestHRHOD(edit)))

        Assert.Equal({"1:PT:", "2:SH:"}, TestDb.Rows("SELECT d.urn_list_serial, d.urc_item_code, h.urc_remarks FROM ll_uniformrequestdtl d JOIN ll_uniformrequesthdr h ON h.urn_serial = d.urn_serial ORDER BY 1").Rows.Cast(Of DataRow).Select(Function(r) CDec(r(0)) & ":" & r(1) & ":" & r(2).ToString()).ToArray())
        ' One issue of 2 PT to employee E1 is recorded against the request serial, with an entry
        ' time inside the month window used below. No issue is recorded for E2.
        TestDb.Exec("INSERT INTO ll_uniform_issue (uin_serial, uic_em_code, uic_dp_code, uic_item_code, uin_issued_qty, uid_entdate) VALUES ($1, 'E1', 'D1', 'PT', 2, '2026-03-05 10:00')", CDec(request.SerialNo))
        Dim bll As New LaundryBLL()
        ' With serial and date window, both request lines come back. The expected order is trouser
        ' then shirt, which follows list serial 1 then 2 rather than alphabetical item name.
        Dim inMarch = bll.GetDtlsSearchResult(CInt(request.SerialNo), "uniformRequestHRHOD", New Date(2026, 3, 1), New Date(2026, 3, 31))
        Assert.Equal({"SCRUB TROUSER", "SCRUB SHIRT"}, inMarch.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("ItemName"))).ToArray())
        ' The department-alias reader with the same window returns only the line that has an issue
        ' in the window: E1's PT.
        Dim issuedInMarch = bll.GetDtlsSearchResult_withDepAlias(CInt(request.SerialNo), "uniformRequestHRHOD", New Date(2026, 3, 1), New Date(2026, 3, 31))
        Assert.Equal({"ANNIE:SCRUB TROUSER"}, issuedInMarch.Rows.Cast(Of DataRow).Select(Function(r) r("EmpName") & ":" & r("ItemName")).ToArray())
        ' Serial 0 with no dates returns both lines, and the unissued line shows IssuedQty 0.
        ' OrderBy on the joined strings removes any dependence on the method's row order.
        Dim all = bll.GetDtlsSearchResult_withDepAlias(0, "uniformRequestHRHOD")
        Assert.Equal({"ANNIE:PT:2", "BINDU:SH:0"}, all.Rows.Cast(Of DataRow).Select(Function(r) r("EmpName") & ":" & r("ItemCode") & ":" & CDec(r("IssuedQty"))).OrderBy(Function(s) s).ToArray())
    End Sub

    ''' <summary>
    ''' The eligible rate must pair each item's wash rate with its own issued quantity: SH 10 x 5 =
    ''' 50 plus PT 2 x 8 = 16 gives 66. Multiplying the rate sum by the quantity sum, (5 + 8) x (10
    ''' + 2), would give 156.
    ''' </summary>
    <Fact>
    Public Sub EligibleVendorRateAddsEachItemsRateTimesItsOwnQuantity()
        TestDb.StartPage()
        TestDb.Empty("ll_unifromirvendorhdr", "ll_unifromirvendordtl", "ll_vendormaster", "ll_vendorrates", "ll_itemmaster", "ll_washingreqdetl", "ll_washingreqmast")
        TestDb.Exec("INSERT INTO ll_vendormaster (vendorcode, vendorname, status, mh_code) VALUES ('V1', 'CLEAN WASH', 'Y', '01')")
        ' Both detail lines are wash only (uic_foriron 'N'). The pressing rates 2 and 3 therefore
        ' do not enter the expected 66.
        TestDb.Exec("INSERT INTO ll_vendorrates (vendorcode, itemcode, nrate, pressing_rate) VALUES ('V1', 'SH', 5, 2), ('V1', 'PT', 8, 3)")
        TestDb.Exec("INSERT INTO ll_unifromirvendorhdr (uirvn_serial, mh_code, uirvc_vendor_code, uirvd_refdate, uirvd_entdate) VALUES ('1', '01', 'V1', now(), now())")
        TestDb.Exec("INSERT INTO ll_unifromirvendordtl (uirvn_serial, uirvn_list_serial, uirvc_item_code, uirvc_vendor_code, uirvn_item_rqstd_qty, uirvn_item_issued_qty, uic_forwash, uic_foriron, uic_transtype, uin_washamount) VALUES " &
                    "('1', '1', 'SH', 'V1', 10, 10, 'Y', 'N', 'I', 50), ('1', '2', 'PT', 'V1', 2, 2, 'Y', 'N', 'I', 16)")

        ' The search text "clean" is lower case while the vendor name is upper case, so the name
        ' filter must match regardless of case for Single() to find the row.
        Dim doc = New LaundryBLL().GetSearchGridUnifromIRVendor(Nothing, Nothing, "clean", 0).Rows.Cast(Of DataRow).Single()

        ' The stored wash amounts 50 and 16 also add to 66, so the amount to be paid is expected
        ' to equal the eligible rate here.
        Assert.Equal({66D, 66D}, {CDec(doc("RateEligible")), CDec(doc("RateToBePaid"))})
    End Sub

    ''' <summary>
    ''' The item has live stock in two hospitals (01: 40, 02: 90) and the document belongs to
    ''' hospital 01. Each reader must return one line with stock 40. Joining on item alone would
    ''' give two rows, or the wrong stock of 90.
    ''' </summary>
    <Fact>
    Public Sub IssueDocumentShowsEachLineOnceWithItsOwnHospitalsStock()
        TestDb.StartPage()
        TestDb.Empty("ll_issuereceipthdr", "ll_issuereceiptdtl", "ll_itemlivestock", "ll_itemmaster", "deptmast", "empmaster")
        TestDb.Exec("INSERT INTO ll_itemmaster (itemcode, itemname) VALUES ('L1', 'BEDSHEET')")
        TestDb.Exec("INSERT INTO ll_itemlivestock (itemcode, mh_code, lln_stock) VALUES ('L1', '01', 40), ('L1', '02', 90)")
        TestDb.Exec("INSERT INTO deptmast (dp_code, dpc_desc) VALUES ('D1', 'GENERAL WARD')")
        TestDb.Exec("INSERT INTO ll_issuereceipthdr (irn_serial, irc_type, irc_dp_code, mh_code, ird_refdate) VALUES (7, 'D', 'D1', '01', now())")
        TestDb.Exec("INSERT INTO ll_issuereceiptdtl (irn_serial, irn_list_serial, irc_itemcode, irn_issued_qty, irc_transtype, mh_code) VALUES (7, 1, 'L1', 10, 'I', '01')")
        Dim bll As New LaundryBLL()

        ' The three detail readers are checked with identical expectations, so a change to one
        ' query's stock join must be matched in the others.
        Assert.Equal({"BEDSHEET:10:40"}, bll.GetIssueAndRecieptBySlNo("01", 7).Rows.Cast(Of DataRow).Select(Function(r) r("ItemName") & ":" & CDec(r("Quantity")) & ":" & CDec(r("STOCK"))).ToArray())
        Assert.Equal({"BEDSHEET:10:40"}, bll.GetDtlsSearchResult(7).Rows.Cast(Of DataRow).Select(Function(r) r("ItemName") & ":" & CDec(r("Quantity")) & ":" & CDec(r("STOCK"))).ToArray())
        Assert.Equal({"BEDSHEET:10:40"}, bll.GetDtlsSearchResult_withDepAlias(7).Rows.Cast(Of DataRow).Select(Function(r) r("ItemName") & ":" & CDec(r("Quantity")) & ":" & CDec(r("STOCK"))).ToArray())
    End Sub

    ''' <summary>
    ''' Documents 5 and 6 are live (ucwc_cancel NULL) and document 7 is cancelled with 'Y'. The
    ''' totals must keep to the requested document and drop the cancelled one when all are listed.
    ''' </summary>
    <Fact>
    Public Sub UniformTotalsKeepToTheAskedDocumentAndLeaveOutCancelledOnes()
        TestDb.StartPage()
        TestDb.Empty("ll_uniform_cw_hdr", "ll_uniform_cw_dtl")
        TestDb.Exec("INSERT INTO ll_uniform_cw_hdr (ucwn_serial, mh_code, ucwd_refdate, ucwd_entdate, ucwc_cancel) VALUES ('5', '01', now(), now(), NULL), ('6', '01', now(), now(), NULL), ('7', '01', now(), now(), 'Y')")
        TestDb.Exec("INSERT INTO ll_uniform_cw_dtl (ucwn_serial, ucwc_dp_code, ucwc_us_code, ucwc_item_code, ucwn_item_received_qty, ucwn_item_returned_qty) VALUES " &
                    "('5', 'D1', 'E1', 'U1', 3, 1), ('6', 'D1', 'E1', 'U1', 8, 8), ('7', 'D1', 'E1', 'U1', 9, 0)")
        Dim bll As New LaundryBLL()

        ' Asking for document 5 must return only its own totals: 3 received and 1 returned,
        ' without document 6's 8 and 8 or document 7's 9.
        Dim asked As DataTable = bll.NameWiseCollectionWashingReciveReturnSum(Nothing, Nothing, "", 5)
        ' A document number of 0 lists all documents. Only 5 and 6 are expected, so the cancelled
        ' document 7 is excluded.
        Dim all As DataTable = bll.NameWiseCollectionWashingReciveReturnSum(Nothing, Nothing, "", 0)

        Assert.Equal({"5:3:1"}, asked.Rows.Cast(Of DataRow).Select(Function(r) r("DocNo") & ":" & CDec(r("Uniform Recieved")) & ":" & CDec(r("Uniform Returned"))).ToArray())
        Assert.Equal({"5", "6"}, all.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("DocNo"))).OrderBy(Function(d) d).ToArray())
    End Sub

    ''' <summary>
    ''' W2's entry date is later than W1's, so the list for hospital 01 is expected newest first. No
    ''' LINQ sort is applied, so this checks the method's own ordering.
    ''' </summary>
    <Fact>
    Public Sub SavedWashingRequestsAreListedNewestDateFirst()
        TestDb.StartPage()
        TestDb.Empty("ll_washingreqmast", "ll_washingreqdetl")
        TestDb.Exec("INSERT INTO ll_washingreqmast (wrc_slno, mh_code, wrc_fromtype, wrd_eddate) VALUES ('W1', '01', 'O', '2026-01-10'), ('W2', '01', 'O', '2026-02-05')")
        TestDb.Exec("INSERT INTO ll_washingreqdetl (wrc_slno, itemcode, wrn_qty, wrc_wash, wrc_iron) VALUES ('W1', 'BEDSHEET', 2, 'Y', 'N'), ('W2', 'TOWEL', 3, 'Y', 'N')")

        Dim requests As DataTable = New LaundryBLL().GetSavedWahingListByCriteria("01")

        Assert.Equal({"W2", "W1"}, requests.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("WRC_SLNO"))).ToArray())
    End Sub

    <Fact>
    Public Sub IssueToADepartmentIsWrittenAndMovesTheStock()
        TestDb.StartPage()
        TestDb.Empty("ll_issuereceipthdr", "ll_issuereceiptdtl", "ll_itemlivestock", "ll_deptoutletstock", "ll_itemmaster", "department", "nurstation", "deptmast")
        ' A header with serial 6 is seeded so that the save must allocate the next serial, 7. The
        ' assertion on issue.SerialNo checks this.
        TestDb.Exec("INSERT INTO ll_issuereceipthdr (irn_serial) VALUES (6)")
        TestDb.Exec("INSERT INTO ll_itemmaster (itemcode, itemname) VALUES ('L1', 'BEDSHEET'), ('L2', 'TOWEL')")
        TestDb.Exec("INSERT INTO ll_itemlivestock (itemcode, mh_code, lln_stock) VALUES ('L1', '01', 50), ('L2', '01', 30)")
        TestDb.Exec("INSERT INTO deptmast (dp_code, dpc_desc) VALUES ('D1', 'GENERAL WARD')")
        ' TransType "I" marks an issue, and WhetherDEPTorNS "D" sends it to a department rather
        ' than a nursing station.
        Dim issue As New LLissueReceiptDto With {.WhetherDEPTorNS = "D", .DepartmentCode = "D1", .ReferenceDate = New Date(2026, 3, 4), .Remarks = "MORNING ISSUE", .UserCode = "ADMN", .TransType = "I"c,
                                                 .ItemList = New List(Of LLissueReceiptITEMdto) From {
                                                     New LLissueReceiptITEMdto With {.ItemCode = "L1", .IssuedQty = 10},
                                                     New LLissueReceiptITEMdto With {.ItemCode = "L2", .IssuedQty = 5, .ItemRemarks = "NEW"}}}

        Assert.True(CBool(New LaundryBLL().SaveLLissueReceipt(issue)))

        ' SaveLLissueReceipt is expected to write the allocated serial back into the DTO.
        Assert.Equal(7D, CDec(issue.SerialNo))
        Dim header = New LaundryBLL().GetHeaderSearchResult(7).Rows.Cast(Of DataRow).Single()
        Assert.Equal("GENERAL WARD", header("DPC_DESC"))
        Assert.Equal("MORNING ISSUE", header("IRC_REMARKS"))
        Dim lines = New LaundryBLL().GetDtlsSearchResult(7).Rows.Cast(Of DataRow).ToArray()
        Assert.Equal({"BEDSHEET", "TOWEL"}, lines.Select(Function(r) CStr(r("ItemName"))).ToArray())
        Assert.Equal({10D, 5D}, lines.Select(Function(r) CDec(r("Quantity"))).ToArray())
        ' Live stock falls by each issued quantity: BEDSHEET 50 - 10 = 40 and TOWEL 30 - 5 = 25.
        Assert.Equal({40D, 25D}, lines.Select(Function(r) CDec(r("STOCK"))).ToArray())
        ' ll_deptoutletstock starts empty, so the department's stock rows must be created by the
        ' save with exactly the issued quantities 10 and 5.
        Dim ward = New LaundryBLL().GetLaundryDepartmentStock("D1").Rows.Cast(Of DataRow).OrderBy(Function(r) CStr(r("ITEMNAME"))).ToArray()
        Assert.Equal({10D, 5D}, ward.Select(Function(r) CDec(r("LLN_STOCK"))).ToArray())
    End Sub

    ''' <summary>
    ''' One issue of 10 shirts to a vendor and one return of 4 are saved as two documents. Both the
    ''' document list and the vendor's stock are checked, including opening stock carried to the
    ''' next day.
    ''' </summary>
    <Fact>
    Public Sub UniformsIssuedToAVendorAndReturnedMakeItsStock()
        TestDb.StartPage()
        TestDb.Empty("ll_unifromirvendorhdr", "ll_unifromirvendordtl", "ll_vendormaster", "ll_vendorrates", "ll_itemmaster", "ll_washingreqdetl", "ll_washingreqmast")
        TestDb.Exec("INSERT INTO ll_vendormaster (vendorcode, vendorname, status, mh_code) VALUES ('V1', 'CLEAN WASH', 'Y', '01')")
        TestDb.Exec("INSERT INTO ll_itemmaster (itemcode, itemname) VALUES ('SH', 'SCRUB SHIRT')")
        TestDb.Exec("INSERT INTO ll_vendorrates (vendorcode, itemcode, nrate, pressing_rate) VALUES ('V1', 'SH', 5, 2)")
        Dim issue As New LLuniformIssueReturnVendorDtoHDR With {.Vendor = "V1", .ReferenceDate = Date.Today, .User = "ADMN", .Remarks = "WEEKLY WASH", .ItemList = New List(Of LLuniformIssueReturnVendorDtoDTL) From {
            New LLuniformIssueReturnVendorDtoDTL With {.Item = "SH", .IssuedQty = 10, .ForWash = "Y", .ForIron = "N", .WashRate = 5, .WashAmount = 50, .TotalAmount = 50, .TransType = "I"}}}
        Dim back As New LLuniformIssueReturnVendorDtoHDR With {.Vendor = "V1", .ReferenceDate = Date.Today, .User = "ADMN", .ItemList = New List(Of LLuniformIssueReturnVendorDtoDTL) From {
            New LLuniformIssueReturnVendorDtoDTL With {.Item = "SH", .ReturnedQty = 4, .ForWash = "Y", .ForIron = "N", .TransType = "R"}}}

        ' The order matters: the issue is saved first, so it takes serial 1 and the return takes
        ' serial 2 in the emptied header table.
        Assert.True(New LaundryBLL().SaveLLuniformIssueReturnVendor(issue))
        Assert.True(New LaundryBLL().SaveLLuniformIssueReturnVendor(back))

        Assert.Equal({1D, 2D}, {CDec(issue.SerialNo), CDec(back.SerialNo)})
        Dim docs = New LaundryBLL().GetSearchGridUnifromIRVendor(Nothing, Nothing, "clean", 0).Rows.Cast(Of DataRow).OrderBy(Function(r) CStr(r("DocNo"))).ToArray()
        ' The issue pays 10 x 5 = 50. The return line has no wash amount, so it pays 0. TransType
        ' reads back as the words Issue and Return rather than the I/R codes.
        Assert.Equal({"1:Issue:10:50", "2:Return:4:0"}, docs.Select(Function(r) r("DocNo") & ":" & r("TransType") & ":" & CDec(r("Quantity")) & ":" & CDec(r("RateToBePaid"))).ToArray())
        Dim line = New LaundryBLL().GetDtlsSearchResult(1, "UniformIssueReturnVendorHDR").Rows.Cast(Of DataRow).Single()
        ' TOTALMOUNT is the column name the reader returns and must be used exactly as spelled.
        Assert.Equal({"SCRUB SHIRT", "Y", "50"}, {CStr(line("ItemName")), CStr(line("FORWASH")), CStr(CDec(line("TOTALMOUNT")))})
        ' For today the vendor has no earlier moves, so opening stock is 0 and closing stock is 0
        ' + 10 - 4 = 6.
        Dim stock = New LaundryBLL().GetVenderStock("V1", Date.Today, Date.Today).Rows.Cast(Of DataRow).Single()
        Assert.Equal({0D, 10D, 4D, 6D}, {"OPENSTOCK", "ISSUEDQTY", "RETURNEDQTY", "CLOSINGSTOCK"}.Select(Function(c) CDec(stock(c))).ToArray())
        ' Tomorrow's opening stock must equal today's closing stock of 6.
        Assert.Equal(6D, CDec(New LaundryBLL().GetVenderOpenStock("V1", Date.Today.AddDays(1)).Rows(0)("OPENSTOCK")))
    End Sub

    <Fact>
    Public Sub UniformsCollectedForWashingAreSavedAndListed()
        TestDb.StartPage()
        TestDb.Empty("ll_uniform_cw_hdr", "ll_uniform_cw_dtl")
        ' Two employees of one department hand in two uniform types. Received totals 3 + 2 = 5 and
        ' returned totals 0 + 1 = 1, where the first line's ReturnedQty is left at its default.
        Dim collection As New LLuniformCollectionWashingDtoMain With {.ReferenceDate = Date.Today, .User = "ADMN", .Remarks = "WARD 3 UNIFORMS", .ItemList = New List(Of LLuniformCollectionWashingDtoDTL) From {
            New LLuniformCollectionWashingDtoDTL With {.Department = "D1", .Employee = "E1", .Item = "SH", .Received_QTY = 3},
            New LLuniformCollectionWashingDtoDTL With {.Department = "D1", .Employee = "E2", .Item = "PT", .Received_QTY = 2, .Returned_QTY = 1}}}

        Assert.True(New LaundryBLL().SaveLLuniformCollectionWashing(collection))

        ' "ward" is lower case and matches the upper-case remark, so the remark filter must ignore
        ' case. Number 0 means no document filter.
        Dim doc = New LaundryBLL().GetSearchGridUniformCollectionWashing(Nothing, Nothing, "ward", 0).Rows.Cast(Of DataRow).Single()
        ' CStr(CObj(...)) compares numeric and text columns alike as strings. DocNo 1 is the first
        ' serial in the emptied tables.
        Assert.Equal({"1", "1", "2", "2", "5", "1", "WARD 3 UNIFORMS"}, {"DocNo", "NoDepartments", "NoEmployees", "NoUniformTypes", "ReceivedUniforms", "ReturnedUniforms", "Remarks"}.Select(Function(c) CStr(CObj(doc(c)))).ToArray())
    End Sub

    <Fact>
    Public Sub DressMakingRequestToATailorIsSavedAndListedAtItsRate()
        TestDb.StartPage()
        TestDb.Empty("ll_dressmakingrequesthdr", "ll_dressmakingrequestdtl", "ll_tailormaster", "ll_tailorrates", "ll_itemmaster")
        TestDb.Exec("INSERT INTO ll_tailormaster (tailorcode, tailorname, status, mh_code) VALUES ('T1', 'RAMAN TAILORS', 'Y', '01')")
        TestDb.Exec("INSERT INTO ll_tailorrates (tailorcode, itemcode, nrate) VALUES ('T1', 'CT', 40)")
        ' RequestedQty is a string here. The per-item requirement of 2 gives a total requirement
        ' of 10.
        Dim request As New LLdressMakingTailorRequestDtoHDR With {.Tailor = "T1", .ReferenceDate = Date.Today, .User = "ADMN", .Remarks = "STAFF COATS", .ItemList = New List(Of LLdressMakingTailorRequestDtoDTL) From {
            New LLdressMakingTailorRequestDtoDTL With {.Item = "CT", .RequestedQty = "5", .DRN_REQPERITEM = 2, .DRN_TOTREQUIREMENT = 10}}}

        Assert.True(New LaundryBLL().SaveLLdressMakingRequestTailor(request))

        ' Rate is expected to be the tailor rate times the requested quantity: 40 x 5 = 200. Using
        ' the total requirement of 10 would give 400 instead.
        Dim doc = New LaundryBLL().GetSearchGridDressMakingRequestTailor("raman", 0).Rows.Cast(Of DataRow).Single()
        Assert.Equal({"1", "RAMAN TAILORS", "1", "5", "200"}, {"DocNo", "TAILORNAME", "NoOFitems", "RequestedQty", "Rate"}.Select(Function(c) CStr(CObj(doc(c)))).ToArray())
        ' The second grid finds the same document through its remarks, again with a lower-case
        ' fragment.
        Dim listed = New LaundryBLL().GetSearchGridTailorRequest(Nothing, Nothing, "coats", 0).Rows.Cast(Of DataRow).Single()
        Assert.Equal({"1", "1", "5", "STAFF COATS"}, {"DocNo", "NoOFitems", "RequestedQty", "Remarks"}.Select(Function(c) CStr(CObj(listed(c)))).ToArray())
    End Sub

    ''' <summary>
    ''' Opening stock is saved twice for L1, first 100 and then 80. The live stock, which starts at
    ''' 5, must move by each change rather than be replaced.
    ''' </summary>
    <Fact>
    Public Sub OpeningStockIsKeptPerItemAndMovesTheLiveStockByItsChange()
        TestDb.StartPage()
        TestDb.Empty("ll_itemmaster", "ll_openingstock", "ll_itemlivestock")
        TestDb.Exec("INSERT INTO ll_itemmaster (itemcode, itemname, status) VALUES ('L1', 'BEDSHEET', 'Y'), ('L2', 'TOWEL', 'Y'), ('L3', 'OLD CURTAIN', 'N')")
        TestDb.Exec("INSERT INTO ll_itemlivestock (itemcode, mh_code, lln_stock) VALUES ('L1', '01', 5)")

        Assert.True(CBool(New LaundryBLL().SaveLLOpeningStock(New List(Of LLOpeningstockDto) From {New LLOpeningstockDto With {.ItemCode = "L1", .LlnQty = 100, .UserCode = "ADMN"}})))
        ' Worked through: 5 + 100 = 105 after the first save, then the change 80 - 100 = -20
        ' brings it to 85. The stored opening quantity becomes 80.
        Assert.True(CBool(New LaundryBLL().SaveLLOpeningStock(New List(Of LLOpeningstockDto) From {New LLOpeningstockDto With {.ItemCode = "L1", .LlnQty = 80, .UserCode = "ADMN"}})))

        ' Active items without stock rows still appear, with 0 and 0 (TOWEL). The inactive L3
        ' (status 'N') is expected to be absent.
        Dim items = New LaundryBLL().GetAllItemsForOpeningstock("01").Rows.Cast(Of DataRow).ToArray()
        Assert.Equal({"BEDSHEET:80:85", "TOWEL:0:0"}, items.Select(Function(r) r("ITEMNAME") & ":" & CDec(r("LLN_QTY")) & ":" & CDec(r("LLN_STOCK"))).ToArray())
    End Sub

    <Fact>
    Public Sub DepartmentsAndOutletsMappedToTheLaundryAreSavedAndRead()
        TestDb.StartPage()
        TestDb.Empty("ll_deptoutletmapping", "deptmast", "outlet", "multihospital")
        TestDb.Exec("INSERT INTO deptmast (dp_code, dpc_desc) VALUES ('D1', 'GENERAL WARD')")
        TestDb.Exec("INSERT INTO outlet (ou_code, ouc_desc, ouc_status, ouc_mhcode, ouc_type) VALUES ('LD', 'LAUNDRY', 'Y', '01', 'L'), ('N1', 'NURSING STATION ONE', 'Y', '01', 'N'), ('X1', 'LAUNDRY ANNEX', 'Y', '02', 'L')")
        TestDb.Exec("INSERT INTO multihospital (mh_code) VALUES ('01')")
        TestDb.Exec("INSERT INTO ll_deptoutletmapping (dp_code, ou_code, doc_type, mh_code) VALUES ('D9', NULL, 'D', '01')")
        ' D1 is a new department mapping, and D9 was saved earlier but is now flagged Removed. N1
        ' is added as a nursing-station outlet.
        Dim mapping As New LaundryOutletMappingDTO
        mapping.LstDeptDto.Add(New LaundryOutletMappingDTO With {.DpCode = "D1"})
        mapping.LstDeptDto.Add(New LaundryOutletMappingDTO With {.DpCode = "D9", .Saved = True, .Removed = True})
        mapping.LstNsDto.Add(New LaundryOutletMappingDTO With {.OuCode = "N1"})

        Assert.True(CBool(New LaundryBLL().SaveOutletMapping(mapping, "LD")))

        ' The removed D9 must be gone, leaving one department (type D) and one nursing station
        ' (type N) under hospital 01.
        Dim saved = New LaundryBLL().GetSavedOutlets("01").Rows.Cast(Of DataRow).ToArray()
        Assert.Equal({"D:GENERAL WARD", "N:NURSING STATION ONE"}, saved.Select(Function(r) r("DOC_TYPE") & ":" & r("DEPNAME")).ToArray())
        ' Saving the mapping with "LD" is expected to store LD as the hospital's default laundry
        ' outlet in multihospital.
        Assert.Equal("LD", TestDb.Rows("SELECT mhc_defldoucode FROM multihospital").Rows(0)(0))
        ' X1 also matches "laundry" and is of type L, but it belongs to hospital 02. The expected
        ' list holds only LD, and N1 (type N) is excluded as well.
        Assert.Equal({"LD"}, New LaundryBLL().GetOutlets("", "laundry").Rows.Cast(Of DataRow).Select(Function(r) CStr(r("OU_CODE"))).ToArray())
    End Sub

    <Fact>
    Public Sub WashingRequestIsSavedUnderTheNextSerialAndReadBack()
        TestDb.StartPage()
        TestDb.Empty("ll_washingreqmast", "ll_washingreqdetl")
        ' A serial ending in 000002 under the current year is seeded, so the ADD save must produce
        ' the same prefix with the counter raised by one.
        TestDb.Exec("INSERT INTO ll_washingreqmast (wrc_slno, mh_code) VALUES ($1, '01')", Date.Now.Year & "01000002")
        Dim request As New LLwashingRequestMasterDto With {.MhCode = "01", .DEPTorOUName = "W1", .DEPTorOUstatus = "O", .RequestedBy = "SISTER ANNIE", .User = "ADMN",
            .RequestDate = Date.Today, .ItemList = New List(Of LLwashingRequestDetailDto) From {New LLwashingRequestDetailDto With {.Item = "BEDSHEET", .Qty = 12, .WashStatus = "y", .IronStatus = "n"}}}

        ' The wash and iron flags are passed in lower case. The read-back below expects WASH as
        ' "Y", so they are stored in upper case.
        Assert.True(New LaundryBLL().SaveWashingRequest(request, "ADD"))

        Assert.Equal(Date.Now.Year & "01000003", request.WashingSerial)
        Dim lines As DataTable = New LaundryBLL().GetWashingRequestDetailInfo(request.WashingSerial)
        Assert.Equal({"BEDSHEET", "12", "Y"}, {CStr(lines.Rows(0)("ITEMCODE")), CStr(CDec(lines.Rows(0)("QUANTITY"))), CStr(lines.Rows(0)("WASH"))})
    End Sub

    ''' <summary>
    ''' The damage table already holds number 4. Each damaged item of the amendment must take its
    ''' own next number, 5 and then 6, rather than sharing one.
    ''' </summary>
    <Fact>
    Public Sub AmendmentGivesEachDamagedItemItsOwnDamageNumber()
        TestDb.StartPage()
        TestDb.Empty("ll_itemamendment", "ll_issuereceipthdr", "ll_issuereceiptdtl", "ll_damage")
        TestDb.Exec("INSERT INTO ll_damage (ldn_slno, itemcode, ldc_cancel) VALUES (4, 'L1', 'N')")
        Dim damaged As New LLDamageEntryDto With {.ItemList = New List(Of LLDamageEntrylist) From {
            New LLDamageEntrylist With {.Itemcode = "L1", .Qty = 2, .LDCCancel = "N"}, New LLDamageEntrylist With {.Itemcode = "L2", .Qty = 1, .LDCCancel = "N"}}}
        ' The receipt carries an empty item list, so only the damage entries are written.
        Dim receipt As New LLissueReceiptDto With {.ItemList = New List(Of LLissueReceiptITEMdto)}

        Assert.True(New LaundryBLL().InsertAmendingItems(damaged, receipt, New LLAmendment With {.US_CODE = "ADMN", .MH_CODE = "01"}))

        ' Only rows with ian_slno set are counted, which leaves out the seeded number 4.
        ' string_agg ordered by ldn_slno makes the expected "L1:5 L2:6" fixed.
        Assert.Equal("L1:5 L2:6", TestDb.Rows("SELECT string_agg(itemcode || ':' || ldn_slno, ' ' ORDER BY ldn_slno) FROM ll_damage WHERE ian_slno IS NOT NULL").Rows(0)(0))
    End Sub

End Class
