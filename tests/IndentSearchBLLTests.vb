' Checks IndentSearchBLL's indent listing and line listing against seeded indentmast and
' indentdetl rows in one test. Each query result is compared as an array of one column, so row
' order is part of what is asserted.
Imports System.Data
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Domain
Imports Xunit

''' <summary>
''' IndentSearchBLL: INTwiseSearch lists a store's indents not yet marked (oldest first, or the one
''' numbered); INTwiseSearch2 lists an indent's lines, a line with no purchase order as Pending.
''' </summary>
Public Class IndentSearchBLLTests

    <Fact>
    Public Sub ListsOpenIndentsOfTheStoreAndTheirLines()
        TestDb.StartPage()
        TestDb.Empty("indentmast", "indentdetl", "outlet", "meddesc")
        TestDb.Exec("INSERT INTO outlet (ou_code, ouc_desc) VALUES ('O1', 'WARD 1')")
        ' I1 is dated a day before I2, I3 is already marked 'Y', and I4 reuses number 000001 in
        ' store S2. This lets one fixture check ordering, the mark filter and the store filter.
        TestDb.Exec("INSERT INTO indentmast (inc_slno, in_no, ind_date, ou_code, st_code, inc_type, inc_mark) VALUES " &
                    "('I2', '000002', $1, 'O1', 'S1', 'N', NULL), ('I1', '000001', $2, 'O1', 'S1', 'N', 'N'), " &
                    "('I3', '000003', $2, 'O1', 'S1', 'N', 'Y'), ('I4', '000001', $2, 'O1', 'S2', 'N', 'N')", Date.Today, Date.Today.AddDays(-1))
        TestDb.Exec("INSERT INTO meddesc (it_code, itc_desc) VALUES ('M1', 'PARACETAMOL 500'), ('M2', 'AMOXICILLIN 250')")
        TestDb.Exec("INSERT INTO indentdetl (inc_slno, it_code, inn_qty, inn_rate, po_no) VALUES ('I1', 'M1', 40, 2.5, NULL), ('I1', 'M2', 10, 4, 'PO/7')")

        ' An empty number lists every open indent of the store.
        Dim open As DataTable = New IndentSearchBLL().INTwiseSearch("", "S1")
        Dim one As DataTable = New IndentSearchBLL().INTwiseSearch("000002", "S1")
        Dim lines As DataTable = New IndentSearchBLL().INTwiseSearch2("I1")

        ' I1 precedes I2 because it is older. I3 drops out for its 'Y' mark and I4 for its store,
        ' while I2 with a NULL mark still counts as open.
        Assert.Equal({"I1", "I2"}, open.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("INC_SLNO"))).ToArray())
        Assert.Equal("WARD 1", open.Rows(0)("OUC_DESC"))
        ' I2's mark was stored NULL but is read as "N".
        Assert.Equal("N", open.Rows(1)("INC_MARK"))
        Assert.Equal({"I2"}, one.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("INC_SLNO"))).ToArray())
        Assert.Equal({"AMOXICILLIN 250", "PARACETAMOL 500"}, lines.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("ITC_DESC"))).ToArray())
        ' Lines are sorted by item description, so AMOXICILLIN comes first with its order number,
        ' and PARACETAMOL, with a NULL po_no, shows "Pending".
        Assert.Equal({"PO/7", "Pending"}, lines.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("po"))).ToArray())
        Assert.Equal(40D, CDec(lines.Rows(1)("INN_QTY")))
    End Sub

End Class
