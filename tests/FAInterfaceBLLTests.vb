Imports System.Collections.Generic
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' FAInterfaceBLL: mapping the hospital's credit customers to finance ledger accounts before the
''' Tally posting. SaveCustomerMapping updates the customer's CUSTOMERMARK row for the hospital or
''' adds it; GetCustomerMapping lists the mapped customers with their account, or (pending only)
''' the hospital's customers still without one.
''' </summary>
Public Class FAInterfaceBLLTests

    <Fact>
    Public Sub CustomersAreMappedToAccountsAndLeaveThePendingList()
        TestDb.StartPage()
        TestDb.Empty("customer", "customer_multi", "customermark", "acc_accounts")
        TestDb.Exec("INSERT INTO customer (cu_code, cuc_name) VALUES ('C1', 'AXA GULF'), ('C2', 'DAMAN'), ('C3', 'NEXTCARE')")
        TestDb.Exec("INSERT INTO customer_multi (cu_code, mh_code) VALUES ('C1', '01'), ('C2', '01'), ('C3', '02')")
        TestDb.Exec("INSERT INTO acc_accounts (nacc_code, cacc_desc) VALUES (4101, 'AXA RECEIVABLE'), (4102, 'DAMAN RECEIVABLE'), (4199, 'SUNDRY DEBTORS')")
        TestDb.Exec("INSERT INTO customermark (cu_code, mh_code, nacc_code) VALUES ('C1', '01', 4199)")

        Dim saved = New FAInterfaceBLL().SaveCustomerMapping(New List(Of FAAccountMapDto) From {
            New FAAccountMapDto With {.MainCode = "C1", .HospitalCode = "01", .AccountCode1 = "4101"},
            New FAAccountMapDto With {.MainCode = "C2", .HospitalCode = "01", .AccountCode1 = "4102"}})
        Dim mapped As DataTable = New FAInterfaceBLL().GetCustomerMapping("01", False)
        Dim pendingBefore As Long = TestDb.Rows("SELECT count(*) FROM customermark WHERE nacc_code IS NULL").Rows(0)(0)
        Call New FAInterfaceBLL().SaveCustomerMapping(New List(Of FAAccountMapDto) From {New FAAccountMapDto With {.MainCode = "C2", .HospitalCode = "01", .AccountCode1 = ""}})
        Dim pending As DataTable = New FAInterfaceBLL().GetCustomerMapping("01", True)

        Assert.True(saved)
        Assert.Equal({"AXA GULF", "DAMAN"}, mapped.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("CUC_NAME"))).ToArray())
        Assert.Equal("AXA RECEIVABLE", mapped.Rows(0)("CACC_DESC"))
        Assert.Equal(4102D, mapped.Rows(1)("NACC_CODE"))
        Assert.Equal(1L, TestDb.Rows("SELECT count(*) FROM customermark WHERE cu_code = 'C1'").Rows(0)(0))
        Assert.Equal(0L, pendingBefore)
        Assert.Equal({"C2"}, pending.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("CU_CODE"))).ToArray())
    End Sub

End Class
