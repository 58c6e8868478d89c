' Reads refund-related amounts for one vsc_slno as a DataTable, merging three sources: refund
' receipt lines tied to receipts, refund bill lines tied to bills, and mretdetl lines tied to
' pbilldetl/pbillmast. A single UNION ALL query sums each source's amounts per source line, and an
' outer SELECT re-lists the shared columns. The same vsc_slno is bound once per branch, so the
' three positional parameters must stay in the same order as their placeholders. On any exception
' the error is logged and Nothing is returned instead of a table.
Imports System.Data.OleDb

Imports Cylaza.Sysatro.CAS.Core.Entity
Imports Cylaza.Sysatro.CAS.Core.ValueObjects
Imports System.Web

Partial Public Class OPBillDAL

    ''' <summary>
    ''' Returns one row per matching detail line, with columns Btype, rpn_rtdeduct, rpn_rtcopayment,
    ''' rfn_tottaxch, rfn_tottaxcr, four tax-split columns and rf_cess. It returns Nothing after
    ''' logging if the connection or query fails.
    ''' </summary>
    Public Function GetRefundBillDetail(ByVal vsc_slno As String) As DataTable
        Dim objApp As New AppSettings()
        Dim cmd As New OleDbCommand()
        Dim dbcon As New OleDbConnection()
        Dim strSql As String = ""
        Dim dt As New DataTable()

        Try
            ' The connection string comes from AppSettings. The connection and command are
            ' released in the Finally block on both the success and failure paths.
            dbcon.ConnectionString = objApp.GetConnectionString()
            dbcon.Open()
            cmd.Connection = dbcon

            ' UNION ALL takes its result column names from the first branch. Each later branch is
            ' matched by position, not by alias, so the column order must be identical in all
            ' three branches.
            strSql = "  SELECT "
            strSql += " Btype,"
            strSql += " rpn_rtdeduct,"
            strSql += " rpn_rtcopayment,"
            strSql += " rfn_tottaxch,"
            strSql += " rfn_tottaxcr,"
            strSql += " rfn_taxsplit1,"
            strSql += " rfn_taxsplit2,"
            strSql += " rfn_taxsplit1ch,"
            strSql += " rfn_taxsplit2ch,"
            strSql += " rfn_taxsplit1cr,"
            strSql += " rfn_taxsplit2cr,"
            strSql += " rf_cess "
            strSql += " from "
            strSql += " ("
            strSql += " SELECT"
            strSql += " 1 Btype,"
            ' nvl turns a null amount into 0 before summing. For example, line amounts of 10 and
            ' null give a sum of 10 rather than null.
            strSql += " SUM(nvl(a.rpn_rtdeduct,0) ) rpn_rtdeduct,"
            strSql += " SUM(nvl(a.rpn_rtcopayment,0) ) rpn_rtcopayment,"
            strSql += " SUM(nvl(a.rfn_tottaxch,0) ) rfn_tottaxch,"
            strSql += " SUM(nvl(a.rfn_tottaxcr,0) ) rfn_tottaxcr,"
            strSql += " SUM(nvl(a.rfn_taxsplit1,0) ) rfn_taxsplit1,"
            strSql += " SUM(nvl(a.rfn_taxsplit2,0) ) rfn_taxsplit2,"
            strSql += " SUM(nvl(a.rfn_taxsplit1ch,0) ) rfn_taxsplit1ch,"
            strSql += " SUM(nvl(a.rfn_taxsplit2ch,0) ) rfn_taxsplit2ch,"
            strSql += " SUM(nvl(a.rfn_taxsplit1cr,0) ) rfn_taxsplit1cr,"
            strSql += " SUM(nvl(a.rfn_taxsplit2cr,0) ) rfn_taxsplit2cr,"
            ' Receipt refunds contribute no cess, so 0 fills the rf_cess position for this branch.
            strSql += " 0 rf_cess"

            strSql += " FROM "
            strSql += " refundreceiptdetl a,"
            strSql += " refundreceiptmast b,"
            strSql += " receiptdetl,"
            strSql += " receiptmast"
            strSql += " WHERE"
            strSql += " a.rfc_slno = b.rfc_slno"
            strSql += " AND   receiptdetl.rpc_slno = a.rpc_slno"
            ' Only rows with rfc_cacr 'O' are included. The master must have no roc_slno, and the
            ' detail must have no rfc_cancel.
            strSql += " AND   b.rfc_cacr = 'O'"
            strSql += " AND   b.roc_slno IS NULL"
            strSql += " AND   a.rpc_slno = receiptdetl.rpc_slno"
            strSql += " AND   a.pd_code = receiptdetl.pd_code"
            strSql += " AND   a.rpc_cnt = receiptdetl.rpc_cnt"
            strSql += " AND   a.rfc_cancel IS NULL"
            strSql += " AND   receiptmast.rpc_slno = receiptdetl.rpc_slno"
            strSql = strSql & " AND   receiptmast.vsc_slno = ?"
            ' OleDb binds "?" placeholders strictly by position. A null vsc_slno is bound as an
            ' empty string rather than DBNull.
            cmd.Parameters.AddWithValue("?", If(vsc_slno, ""))
            strSql += " GROUP BY"
            ' Grouping by the full receiptdetl key yields one summed row per receipt line.
            strSql += " receiptdetl.rpc_slno,"
            strSql += " receiptdetl.pd_code,"
            strSql += " receiptdetl.rpc_cnt"

            strSql += " UNION ALL"

            strSql += " SELECT 1 Btype,"
            strSql += " SUM(nvl(a.rpn_rtdeduct,0) ) rpn_rtdeduct,"
            strSql += " SUM(nvl(a.rpn_rtcopayment,0) ) rpn_rtcopayment,"
            strSql += " SUM(nvl(a.rfn_tottaxch,0) ) rfn_tottaxch,"
            strSql += " SUM(nvl(a.rfn_tottaxcr,0) ) rfn_tottaxcr,"
            strSql += " SUM(nvl(a.rfn_taxsplit1,0) ) rfn_taxsplit1,"
            strSql += " SUM(nvl(a.rfn_taxsplit2,0) ) rfn_taxsplit2,"
            strSql += " SUM(nvl(a.rfn_taxsplit1ch,0) ) rfn_taxsplit1ch,"
            strSql += " SUM(nvl(a.rfn_taxsplit2ch,0) ) rfn_taxsplit2ch,"
            strSql += " SUM(nvl(a.rfn_taxsplit1cr,0) ) rfn_taxsplit1cr,"
            strSql += " SUM(nvl(a.rfn_taxsplit2cr,0) ) rfn_taxsplit2cr,"
            strSql += " SUM(nvl(a.rfn_totcess,0) ) rf_cess"
            strSql += " FROM "
            strSql += " refundbilldetl a,"
            strSql += " refundbillmast b,"
            strSql += " billdetl,"
            strSql += " billmast "
            strSql += " WHERE "
            strSql += " a.rfc_slno = b.rfc_slno"
            strSql += " AND   b.roc_slno IS NULL"
            strSql += " AND   b.rfc_cacr = 'O'"
            strSql += " AND   a.bmc_slno = billdetl.bmc_slno"
            strSql += " AND   a.pd_code = billdetl.pd_code"
            strSql += " AND   a.bmc_cnt = billdetl.bmc_cnt"
            strSql += " AND   a.rfc_cancel IS NULL"
            strSql += "  AND   billmast.bmc_slno = billdetl.bmc_slno"
            strSql = strSql & " AND   billmast.vsc_slno = ?"
            ' This is the second positional parameter, matching the billmast.vsc_slno placeholder.
            cmd.Parameters.AddWithValue("?", If(vsc_slno, ""))
            strSql += "  GROUP BY"
            ' Grouping by the full billdetl key yields one summed row per bill line.
            strSql += " billdetl.bmc_slno,"
            strSql += " billdetl.pd_code,"
            strSql += " billdetl.bmc_cnt"

            strSql += " UNION ALL"

            strSql += " SELECT 1 Btype,   "
            ' This branch has no deduct amount, so 0 fills that position. The mrn_* aliases below
            ' are ignored, and the values appear under the first branch's names. For example,
            ' mrn_cgstamt lands in rfn_taxsplit1 and mrn_sgstamt in rfn_taxsplit2.
            strSql += " 0 rpn_rtdeduct,"
            strSql += " SUM(nvl(a.rpn_rtcopayment,0) ) rpn_rtcopayment,"
            strSql += " SUM(nvl(a.mrn_tottaxch,0) ) mrn_tottaxch,"
            strSql += " SUM(nvl(a.mrn_tottaxcr,0) ) mrn_tottaxcr,"
            strSql += " SUM(nvl(a.mrn_cgstamt,0) ) mrn_cgstamt,"
            strSql += " SUM(nvl(a.mrn_sgstamt,0) ) mrn_sgstamt,"
            strSql += " SUM(nvl(a.mrn_taxsplit1ch,0) ) mrn_taxsplit1ch,"
            strSql += " SUM(nvl(a.mrn_taxsplit2ch,0) ) mrn_taxsplit2ch,"
            strSql += " SUM(nvl(a.mrn_taxsplit1cr,0) ) mrn_taxsplit1cr,"
            strSql += " SUM(nvl(a.mrn_taxsplit2cr,0) ) mrn_taxsplit2cr,"
            strSql += " SUM(nvl(a.mrn_cess,0) ) rf_cess"
            strSql += " FROM "
            strSql += " mretdetl a,"
            strSql += " pbilldetl, pbillmast "
            strSql += " WHERE "
            strSql += " pbilldetl.bmc_slno = a.bmc_slno"
            strSql += " AND   pbilldetl.it_code = a.it_code"
            strSql += " AND   pbilldetl.itc_docno = a.itc_docno"
            strSql += " AND   pbilldetl.itc_doctype = a.itc_doctype"
            strSql += " AND   pbilldetl.itc_slno = a.itc_slno"
            strSql += " AND   a.mrc_cacr = 'O'"
            ' A null mrc_cancel counts as 'N', so lines with a null cancel flag are still
            ' included.
            strSql += " AND   nvl(a.mrc_cancel,'N') = 'N'"
            strSql += " AND pbillmast.bmc_slno = pbilldetl.bmc_slno"
            strSql = strSql & " AND   pbillmast.vsc_slno = ?"
            ' This is the third positional parameter, for pbillmast.vsc_slno.
            cmd.Parameters.AddWithValue("?", If(vsc_slno, ""))
            strSql += " GROUP BY"
            strSql += " pbilldetl.bmc_slno,"
            strSql += " pbilldetl.it_code,"
            strSql += " pbilldetl.itc_docno,"
            strSql += " pbilldetl.itc_doctype,"
            strSql += " pbilldetl.itc_slno) "
            ' Every branch sets Btype to 1.
            strSql += " ORDER BY Btype "
            cmd.CommandText = strSql

            Using dtrRd As OleDbDataReader = cmd.ExecuteReader()
                ' Load reads all rows into the table before the Using block disposes the reader.
                dt.Load(dtrRd)
            End Using

            Return dt

        Catch ex As Exception
            objApp.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers must handle a Nothing result, not only an empty table.
            Return Nothing
        Finally
            ' Finally runs after both Return statements, so disposal always happens.
            cmd.Dispose()
            dbcon.Dispose()
        End Try
    End Function

End Class
