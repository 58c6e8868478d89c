' Runs one pharmacy requisition through writing, reading back and cancelling. PutRequisition
' empties and seeds the tables, takes a fresh number from GetNewStoreRequisitionNo, and lists two
' items, M2 then M1. The insert writes its serial back to StoreReqSlno, and the item list and the
' cancel then use that same DTO or serial.
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' StoreRequisitionBLL.InsertRequisitionRequest: an outlet's requisition on a pharmacy is written
''' (STRMEDMAST + STRMEDDETL) under a GEN_STOREREQ serial, the next SR_NO and the financial year,
''' the store code blanked and the items numbered in list order; GetStoreRequestsList and
''' GetRequestedItemList read it back; a cancelled requisition leaves the list.
''' </summary>
Public Class StoreRequisitionBLLTests

    Private Function PutRequisition() As StoreRequisitionDto
        TestDb.Empty("hospital", "strmedmast", "strmeddetl", "outlet", "pstparam", "pharmacy", "meddesc")
        ' hon_fmonth 4 matches the April cut used to compute finYear below.
        TestDb.Exec("INSERT INTO hospital (ho_code, hoc_name, hon_fmonth, hoc_centralhospital) VALUES ('01', 'GENERAL HOSPITAL', 4, 'N')")
        TestDb.Exec("INSERT INTO outlet (ou_code, ouc_desc) VALUES ('O1', 'WARD 1')")
        TestDb.Exec("INSERT INTO pharmacy (ph_code, phc_name) VALUES ('P1', 'MAIN PHARMACY')")
        TestDb.Exec("INSERT INTO meddesc (it_code, itc_desc) VALUES ('M1', 'PARACETAMOL 500'), ('M2', 'AMOXICILLIN 250')")
        Dim request As New StoreRequisitionDto With {
            .outletCode = "O1", .StoreRqsType = "N", .StoreRqtBy = "O", .StoreRqtTo = "P", .StoreCode = "S1", .PharmCode = "P1",
            .SrCode = New StoreRequisitionBLL().GetNewStoreRequisitionNo().Trim(), .ReqDate = Date.Today, .StoreReqPriority = "H", .UserCode = "ADMN"}
        ' Both items give SrItem_Order "7". The stored order numbers come from list position
        ' instead: M2 is 1 and M1 is 2.
        request.ReqStoreItem.Add(New StoreRequisItem With {.Item_Code = "M2", .Srn_Qty = 10, .SrItem_Order = "7"})
        request.ReqStoreItem.Add(New StoreRequisItem With {.Item_Code = "M1", .Srn_Qty = 30, .SrItem_Order = "7"})
        Return request
    End Function

    <Fact>
    Public Sub RequisitionIsWrittenAndReadBack()
        TestDb.StartPage()
        Dim request = PutRequisition()

        Dim saved = New StoreRequisitionBLL().InsertRequisitionRequest(request)

        ' From April, the year is this year's yy followed by next year's; before April, last
        ' year's followed by this year's. For example, a run in May of a year ending 24 expects
        ' "2425".
        Dim finYear = If(Date.Today.Month >= 4, Date.Today.ToString("yy") & Date.Today.AddYears(1).ToString("yy"), Date.Today.AddYears(-1).ToString("yy") & Date.Today.ToString("yy"))
        Dim slno = Date.Now.Year.ToString() & "000001"
        Assert.True(saved)
        Assert.Equal(slno, request.StoreReqSlno)
        Dim master = TestDb.Rows("SELECT st_code, src_phacode, sr_no, src_finyear, us_code FROM strmedmast").Rows.Cast(Of DataRow).Single()
        ' StoreCode S1 is stored blank, and nulls are read as empty strings so the whole row
        ' compares as text.
        Assert.Equal({"", "P1", "000001", finYear, "ADMN"}, master.ItemArray.Select(Function(v) If(IsDBNull(v), "", CStr(v))).ToArray())

        Dim found As DataTable = New StoreRequisitionBLL().GetStoreRequestsList(New StoreRequisitionDto With {.outletCode = "O1"})
        Assert.Equal(slno, found.Rows.Cast(Of DataRow).Single()("StoreReqSlno"))
        Assert.Equal("WARD 1", found.Rows(0)("OutletName"))
        Assert.Equal("MAIN PHARMACY", found.Rows(0)("PharmDesc"))
        ' The listed date comes back as dd/MM/yyyy text.
        Assert.Equal(Date.Today.ToString("dd/MM/yyyy"), found.Rows(0)("ReqDate"))

        Dim items As DataTable = New StoreRequisitionBLL().GetRequestedItemList(New StoreRequisitionDto With {.StoreReqSlno = slno})
        ' Items come back M1 then M2, with order numbers 2 and 1, so this listing is not sorted by
        ' order number.
        Assert.Equal({"M1", "M2"}, items.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("ItemCode"))).ToArray())
        Assert.Equal({2D, 1D}, items.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("OrderNo"))).ToArray())
        Assert.Equal(30D, CDec(items.Rows(0)("ItemQty")))
        Assert.Equal("PARACETAMOL 500", items.Rows(0)("MedDesc"))
    End Sub

    <Fact>
    Public Sub CancelledRequisitionLeavesTheList()
        TestDb.StartPage()
        Dim request = PutRequisition()
        Call New StoreRequisitionBLL().InsertRequisitionRequest(request)

        Dim cancelled = New StoreRequisitionBLL().CancelRequisitionRequset(request)

        Assert.True(cancelled)
        ' Cancelling marks the master "C" rather than deleting it; the requisition then no longer
        ' appears in the outlet's list.
        Assert.Equal("C", TestDb.Rows("SELECT src_cancel FROM strmedmast").Rows(0)(0))
        Assert.Equal(0, New StoreRequisitionBLL().GetStoreRequestsList(New StoreRequisitionDto With {.outletCode = "O1"}).Rows.Count)
    End Sub

End Class
