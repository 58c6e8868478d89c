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
''' read it back.
''' </summary>
Public Class LaundryBLLTests

    <Fact>
    Public Sub IssueToADepartmentIsWrittenAndMovesTheStock()
        TestDb.StartPage()
        TestDb.Empty("ll_issuereceipthdr", "ll_issuereceiptdtl", "ll_itemlivestock", "ll_deptoutletstock", "ll_itemmaster", "department", "nurstation", "deptmast")
        TestDb.Exec("INSERT INTO ll_issuereceipthdr (irn_serial) VALUES (6)")
        TestDb.Exec("INSERT INTO ll_itemmaster (itemcode, itemname) VALUES ('L1', 'BEDSHEET'), ('L2', 'TOWEL')")
        TestDb.Exec("INSERT INTO ll_itemlivestock (itemcode, mh_code, lln_stock) VALUES ('L1', '01', 50), ('L2', '01', 30)")
        TestDb.Exec("INSERT INTO deptmast (dp_code, dpc_desc) VALUES ('D1', 'GENERAL WARD')")
        Dim issue As New LLissueReceiptDto With {.WhetherDEPTorNS = "D", .DepartmentCode = "D1", .ReferenceDate = New Date(2026, 3, 4), .Remarks = "MORNING ISSUE", .UserCode = "ADMN", .TransType = "I"c,
                                                 .ItemList = New List(Of LLissueReceiptITEMdto) From {
                                                     New LLissueReceiptITEMdto With {.ItemCode = "L1", .IssuedQty = 10},
                                                     New LLissueReceiptITEMdto With {.ItemCode = "L2", .IssuedQty = 5, .ItemRemarks = "NEW"}}}

        Assert.True(CBool(New LaundryBLL().SaveLLissueReceipt(issue)))

        Assert.Equal(7D, CDec(issue.SerialNo))
        Dim header = New LaundryBLL().GetHeaderSearchResult(7).Rows.Cast(Of DataRow).Single()
        Assert.Equal("GENERAL WARD", header("DPC_DESC"))
        Assert.Equal("MORNING ISSUE", header("IRC_REMARKS"))
        Dim lines = New LaundryBLL().GetDtlsSearchResult(7).Rows.Cast(Of DataRow).ToArray()
        Assert.Equal({"BEDSHEET", "TOWEL"}, lines.Select(Function(r) CStr(r("ItemName"))).ToArray())
        Assert.Equal({10D, 5D}, lines.Select(Function(r) CDec(r("Quantity"))).ToArray())
        Assert.Equal({40D, 25D}, lines.Select(Function(r) CDec(r("STOCK"))).ToArray())
        Dim ward = New LaundryBLL().GetLaundryDepartmentStock("D1").Rows.Cast(Of DataRow).OrderBy(Function(r) CStr(r("ITEMNAME"))).ToArray()
        Assert.Equal({10D, 5D}, ward.Select(Function(r) CDec(r("LLN_STOCK"))).ToArray())
    End Sub

End Class
