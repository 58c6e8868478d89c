' Seeds five requisitions, checks which ones PendingRequestFetch lists for store ST1 in March,
' then cancels one and lists again. The Requisitions helper reduces a result to its SRC_SLNO
' values in row order.
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' PendingRequestBLL.PendingRequestFetch: a store's pending requisitions from the outlets of this
''' hospital (STRMEDMAST with items still to supply in STRMEDDETL), newest first, counting only items
''' approved as the outlet's approval setting asks; canceldata cancels a requisition's balance.
''' </summary>
Public Class PendingRequestBLLTests

    Private Sub PutRequisitions()
        TestDb.Empty("strmedmast", "strmeddetl", "outlet", "outletstoreapproval", "store", "multihospital", "intentauth", "applog")
        TestDb.Exec("INSERT INTO outlet (ou_code, ouc_desc) VALUES ('OU1', 'WARD PHARMACY'), ('OU2', 'ICU')")
        TestDb.Exec("INSERT INTO outletstoreapproval (ou_code, st_code, ouc_approval) VALUES ('OU2', 'ST1', 'B')")
        TestDb.Exec("INSERT INTO store (st_code, stc_desc) VALUES ('ST1', 'MAIN STORE'), ('ST2', 'SURGICAL STORE')")
        TestDb.Exec("INSERT INTO multihospital (mh_code, mhc_desc) VALUES ('01', 'GENERAL HOSPITAL')")
        ' Each array holds the serial, outlet, store, day of March, quantity, supplied quantity
        ' and two approval flags. R1 has 6 left, and outlet OU1 has no approval setting. R2 is
        ' fully supplied. R3 and R4 come from OU2, whose setting for ST1 is B, and only R4, with
        ' both flags Y, passes. R5 is for ST2. That leaves R4 (4 March) then R1 (1 March).
        For Each r In {New Object() {"R1", "OU1", "ST1", 1, 10, 4, "N", "N"}, New Object() {"R2", "OU1", "ST1", 2, 5, 5, "N", "N"},
                       New Object() {"R3", "OU2", "ST1", 3, 8, 0, "Y", "N"}, New Object() {"R4", "OU2", "ST1", 4, 8, 0, "Y", "Y"},
                       New Object() {"R5", "OU1", "ST2", 5, 8, 0, "N", "N"}}
            Dim day = New Date(2024, 3, CInt(r(3)), 10, 0, 0)
            ' src_slno and sr_no take the same value, $1.
            TestDb.Exec("INSERT INTO strmedmast (src_slno, sr_no, ou_code, st_code, srd_date, src_reqto, src_mhcode, us_code) VALUES ($1, $1, $2, $3, $4, 'S', '01', 'NURSE1')", r(0), r(1), r(2), day)
            TestDb.Exec("INSERT INTO strmeddetl (src_slno, sr_no, it_code, srd_date, srn_qty, srn_supqty, srd_depauth, srd_genauth) VALUES ($1, $1, 'IT01', $2, $3, $4, $5, $6)",
                        r(0), day, r(4), r(5), r(6), r(7))
        Next
    End Sub

    Private Shared Function Requisitions(ByVal table As DataTable) As String()
        Return table.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("SRC_SLNO"))).ToArray()
    End Function

    <Fact>
    Public Sub ListsTheStoresApprovedRequisitionsWithABalance()
        TestDb.StartPage()
        PutRequisitions()

        Dim pending As DataTable = New PendingRequestBLL().PendingRequestFetch("ST1", New Date(2024, 3, 1), New Date(2024, 3, 31))

        Assert.Equal({"R4", "R1"}, Requisitions(pending))
        ' Outlet, store and hospital descriptions come back in title case.
        Assert.Equal("Icu", pending.Rows(0)("OUC_DESC"))
        Assert.Equal("Main Store", pending.Rows(0)("STC_DESC"))
        Assert.Equal("General Hospital", pending.Rows(0)("MHC_DESC"))
    End Sub

    <Fact>
    Public Sub CancellingARequisitionCancelsItsBalance()
        TestDb.StartPage()
        PutRequisitions()

        Dim result = New PendingRequestBLL().canceldata("R1", "ADMN", "NOT NEEDED")

        Assert.Equal("success", result)
        ' The cancelled quantity is the balance, 10 ordered less 4 supplied. Once cancelled, R1
        ' has nothing left to supply and drops off the list.
        Assert.Equal(6D, CDec(TestDb.Rows("SELECT srn_canqty FROM strmeddetl WHERE src_slno = 'R1'").Rows(0)(0)))
        Assert.Equal({"R4"}, Requisitions(New PendingRequestBLL().PendingRequestFetch("ST1", New Date(2024, 3, 1), New Date(2024, 3, 31))))
        Assert.Equal("CANCELLED BALANCE REQUISITION OF R1", TestDb.Rows("SELECT apc_after FROM applog WHERE apc_docno = 'R1'").Rows(0)(0))
    End Sub

End Class
