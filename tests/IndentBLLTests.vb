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
''' GetRequestedItemList read it back.
''' </summary>
Public Class IndentBLLTests

    <Fact>
    Public Sub StoreRequisitionIsWrittenAndReadBack()
        TestDb.StartPage()
        TestDb.Empty("hospital", "strmedmast", "strmeddetl", "outlet", "outletstoreapproval", "pstparam", "pharmacy", "pstmeddetl", "phameddetl", "meddesc", "uom", "medcategory")
        TestDb.Exec("INSERT INTO hospital (ho_code, hoc_name, hon_fmonth, hoc_centralhospital) VALUES ('01', 'GENERAL HOSPITAL', 4, 'N')")
        TestDb.Exec("INSERT INTO outlet (ou_code, ouc_desc) VALUES ('O1', 'WARD 1')")
        TestDb.Exec("INSERT INTO outletstoreapproval (ou_code, st_code, ouc_approval) VALUES ('O1', 'S1', 'G')")
        TestDb.Exec("INSERT INTO pstparam (st_code, psc_desc) VALUES ('S1', 'MAIN STORE')")
        TestDb.Exec("INSERT INTO pstmeddetl (st_code, it_code, itn_qoh) VALUES ('S1', 'M1', 120)")
        TestDb.Exec("INSERT INTO medcategory (mc_code, mcc_desc) VALUES ('C1', 'TABLETS')")
        TestDb.Exec("INSERT INTO uom (un_code, unc_alias) VALUES ('U1', 'NOS')")
        TestDb.Exec("INSERT INTO meddesc (it_code, itc_desc, mc_code, un_code) VALUES ('M1', 'PARACETAMOL 500', 'C1', 'U1'), ('M2', 'AMOXICILLIN 250', 'C1', 'U1')")
        Dim request As New StoreNewRequisitionDto With {
            .outletCode = "O1", .StoreRqsType = "N", .StoreRqtBy = "O", .StoreRqtTo = "S", .StoreCode = "S1", .PharmCode = "P9",
            .ReqDate = Date.Today, .StoreReqPriority = "H", .UserCode = "ADMN"}
        request.ReqStoreItem.Add(New StoreNewRequisItem With {.Item_Code = "M1", .Srn_Qty = 30, .Srn_Qoh = "4", .SrItem_Order = "9", .StoreReqRemarks = "URGENT"})
        request.ReqStoreItem.Add(New StoreNewRequisItem With {.Item_Code = "M2", .Srn_Qty = 10, .Srn_Qoh = "0", .SrItem_Order = "9"})

        Dim saved = New IndentBLL().InsertRequisitionRequest(request)

        Dim finYear = If(Date.Today.Month >= 4, Date.Today.ToString("yy") & Date.Today.AddYears(1).ToString("yy"), Date.Today.AddYears(-1).ToString("yy") & Date.Today.ToString("yy"))
        Dim slno = Date.Now.Year.ToString() & "000001"
        Assert.Equal(slno, saved.StoreReqSlno)
        Dim master = TestDb.Rows("SELECT st_code, src_phacode, sr_no, src_finyear, src_mhcode FROM strmedmast").Rows.Cast(Of DataRow).Single()
        Assert.Equal({"S1", "", slno, finYear, "01"}, master.ItemArray.Select(Function(v) If(IsDBNull(v), "", CStr(v))).ToArray())

        Dim found As DataTable = New IndentBLL().GetStoreRequestsList(New StoreNewRequisitionDto With {
            .StoreRqtTo = "S", .StoreCode = "S1", .outletCode = "O1", .StoreReqFromDate = Date.Today, .StoreReqToDate = Date.Today})
        Assert.Equal(slno, found.Rows.Cast(Of DataRow).Single()("StoreReqSlno"))
        Assert.Equal("WARD 1", found.Rows(0)("OutletName"))
        Assert.Equal("MAIN STORE", found.Rows(0)("StoreDesc"))
        Assert.Equal("H", found.Rows(0)("ReqPriprity"))

        Dim items As DataTable = New IndentBLL().GetRequestedItemList(New StoreNewRequisitionDto With {.StoreRqtTo = "S", .StoreReqSlno = slno})
        Assert.Equal({"M2", "M1"}, items.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("ItemCode"))).ToArray())
        Assert.Equal({2D, 1D}, items.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("OrderNo"))).ToArray())
        Assert.Equal(30D, CDec(items.Rows(1)("ItemQty")))
        Assert.Equal(120D, CDec(items.Rows(1)("QOH")))
        Assert.Equal("URGENT", items.Rows(1)("SRN_REMARK"))
        Assert.Equal("G", items.Rows(1)("APPROVE"))
        Assert.Equal("Y", items.Rows(1)("SRD_DEPAUTH"))
        Assert.Equal("N", items.Rows(1)("SRD_GENAUTH"))
    End Sub

End Class
