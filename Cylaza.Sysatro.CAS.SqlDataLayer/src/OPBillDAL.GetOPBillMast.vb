' Fetches the outpatient receipt headers for one patient and one visit, nets out any refunds
' against them, and returns the rows as a DataTable. GetOPBillMast builds a single Oracle-style
' SQL statement with two named subqueries: Receipts picks the receipt headers and Refund totals
' the live refunds per receipt. The final SELECT outer-joins the two and subtracts the refund
' totals. Every value goes in through positional "?" placeholders on an OleDb command. Parameters
' must be added in the same order as their placeholders appear in the text. AddInListParameters
' splits a comma-separated code list into one placeholder per value.
Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.Web
Imports System.io
Imports System.Reflection
Imports System.Data.OracleClient
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.SqlClient
Imports System.Collections.Generic

Partial Public Class OPBillDAL

    ''' <summary>
    ''' Mode "S" selects receipts by the doctor codes in docode that are not yet linked to an
    ''' opcslno. Any other mode selects receipts linked to opcslno and ignores docode. Null
    ''' arguments are bound as empty strings. Returns Nothing after logging if anything fails.
    ''' </summary>
    Public Function GetOPBillMast(ByVal vscslno As String, ByVal ptno As String, ByVal docode As String, ByVal opcslno As String, ByVal mode As String) As DataTable
        Dim ocn As OleDbConnection
        Dim ocmd As New OleDbCommand
        ' The same AppSettings instance supplies the connection string and also writes the error
        ' log in the Catch block.
        Dim objAppSettings As AppSettings = New AppSettings()
        Dim sSql As String = ""
        Dim _dtTable = New DataTable()
        Dim wherecond As String = ""
        Dim condition As String = ""

        ocn = New OleDbConnection()
        Try
            ocn.ConnectionString = objAppSettings.GetConnectionString()
            ocn.Open()
            ocmd.Connection = ocn
            sSql = " With Receipts as ( "

            ' In mode "S" there are two halves joined by UNION ALL. Receipts whose RPC_ENT is not
            ' 'B' are matched on the doctor code of their detail lines. Receipts with RPC_ENT 'B'
            ' are matched on the doctor code of the header.
            If mode = "S" Then
                sSql &= "        SELECT RECEIPTMAST.BL_CODE,receiptmast.rpc_type,RECEIPTMAST.PT_NO,receiptmast.sa_code,RECEIPTMAST.PTC_NAME,RECEIPTMAST.RPC_CACR, "
                sSql &= "        RECEIPTMAST.CU_CODE,RECEIPTMAST.DO_CODE,RECEIPTMAST.RPN_NETAMT RPN_NETAMT,RECEIPTMAST.RPD_DATE,RECEIPTMAST.RP_NO, "
                sSql &= "        RECEIPTMAST.RPC_ENT,RECEIPTMAST.CN_CODE,RECEIPTMAST.RPC_SLNO,RECEIPTMAST.RPN_GROAMT,RECEIPTMAST.RPN_DISAMT,RECEIPTMAST.RPN_REFUND, "
                sSql &= "        RECEIPTMAST.RPN_COLLECTED,RECEIPTMAST.RPN_ADJPAID,RECEIPTMAST.RPN_ADJRECV,RECEIPTMAST.RPN_BALANCE,RECEIPTMAST.RPN_OUTSTAND, "
                sSql &= "        RECEIPTMAST.RPC_CANCEL,RECEIPTMAST.US_CODE,RECEIPTMAST.RPC_PATIENT,RECEIPTMAST.rpc_finyear,RECEIPTMAST.rpc_westbill,RECEIPTMAST.RPC_COLLPRINT, "
                sSql &= "        RECEIPTMAST.RPC_CASHTYPE,RECEIPTMAST.RPC_NAME,RECEIPTMAST.RPC_ACCNO,RECEIPTMAST.RPD_CHQDATE,RECEIPTMAST.RPC_NO,RECEIPTMAST.VSC_SLNO, "
                sSql &= "               RPN_REFUNDOP, "
                sSql &= "       NVL (RPN_totDEDUCT, 0) RPN_totDEDUCT, "
                sSql &= "       NVL (RPN_totcopayment, 0)  RPN_totcopayment, "
                sSql &= "       NVL (RPN_Ptpayable, 0) RPN_Ptpayable, "
                sSql &= "       RPN_CARD, "
                sSql &= "       NVL (RPN_CREDIT, 0) RPN_CREDIT, "
                sSql &= "       INS_SLNO, "
                sSql &= "       RPD_EDDATE, "
                sSql &= "       sc_code, "
                sSql &= "       RPN_ROUND, "
                sSql &= "       NVL (RPN_TOTTAXCH, 0) TAXCH, "
                sSql &= "       NVL (RPN_TOTTAXCR, 0) TAXCR, "
                sSql &= "       NVL (RPN_TAXSPLIT1, 0) RPN_TAXSPLIT1, "
                sSql &= "       NVL (RPN_TAXSPLIT2, 0) RPN_TAXSPLIT2, "
                sSql &= "       NVL (RPN_TAXSPLIT1CH, 0) RPN_TAXSPLIT1CH, "
                sSql &= "       NVL (RPN_TAXSPLIT2CH, 0) RPN_TAXSPLIT2CH, "
                sSql &= "       NVL (RPN_TAXSPLIT1CR, 0) RPN_TAXSPLIT1CR, "
                sSql &= "       NVL (RPN_TAXSPLIT2CR, 0) RPN_TAXSPLIT2CR "
                sSql &= "  FROM RECEIPTMAST "
                sSql &= " WHERE RECEIPTMAST.RPC_SLNO IN "
                sSql &= "          (SELECT DISTINCT RPC_SLNO "
                sSql &= "             FROM receiptdetl "
                ' The always-true predicate lets every following condition begin with AND.
                sSql &= "            WHERE     'I' = 'I' "
                ' The list helper is called at the exact point its placeholders enter the text.
                ' Its parameters are therefore added before vscslno and ptno, matching the order
                ' of the "?" marks.
                sSql &= "                  AND do_code IN  (" & AddInListParameters(ocmd, "docode", docode) & ")  "
                ' A detail line counts only if its opc_slno is null or 'N'. This picks receipts
                ' not yet tied to an opcslno.
                sSql &= "                  AND NVL (opc_slno, 'N') = 'N' "
                sSql &= "                  AND receiptdetl.RPC_SLNO = RECEIPTMAST.RPC_SLNO) "
                ' Every header must have RPC_CACR 'O', the given visit and patient, and a cancel
                ' flag that is null or 'N'.
                sSql &= "       AND RECEIPTMAST.RPC_CACR = 'O' "
                sSql &= "       AND RECEIPTMAST.VSC_SLNO = ? "
                ' OleDb binds "?" by position, not by name. Each AddWithValue must follow the
                ' placeholder it fills.
                ocmd.Parameters.AddWithValue("vscslno", If(vscslno, String.Empty))
                sSql &= "       AND NVL (rpc_cancel, 'N') = 'N' "
                sSql &= "       AND pt_no = ? "
                ocmd.Parameters.AddWithValue("ptno", If(ptno, String.Empty))
                ' The two halves split on RPC_ENT <> 'B' and RPC_ENT = 'B', so no receipt appears
                ' in both. A null RPC_ENT satisfies neither comparison, so such a receipt is left
                ' out of mode "S".
                sSql &= "       AND RPC_ENT <> 'B' "

                sSql &= "UNION ALL "

                sSql &= "SELECT RECEIPTMAST.BL_CODE,receiptmast.rpc_type,RECEIPTMAST.PT_NO,receiptmast.sa_code,RECEIPTMAST.PTC_NAME,RECEIPTMAST.RPC_CACR, "
                sSql &= "        RECEIPTMAST.CU_CODE,RECEIPTMAST.DO_CODE,RECEIPTMAST.RPN_NETAMT RPN_NETAMT,RECEIPTMAST.RPD_DATE,RECEIPTMAST.RP_NO, "
                sSql &= "        RECEIPTMAST.RPC_ENT,RECEIPTMAST.CN_CODE,RECEIPTMAST.RPC_SLNO,RECEIPTMAST.RPN_GROAMT,RECEIPTMAST.RPN_DISAMT,RECEIPTMAST.RPN_REFUND, "
                sSql &= "        RECEIPTMAST.RPN_COLLECTED,RECEIPTMAST.RPN_ADJPAID,RECEIPTMAST.RPN_ADJRECV,RECEIPTMAST.RPN_BALANCE,RECEIPTMAST.RPN_OUTSTAND, "
                sSql &= "        RECEIPTMAST.RPC_CANCEL,RECEIPTMAST.US_CODE,RECEIPTMAST.RPC_PATIENT,RECEIPTMAST.rpc_finyear,RECEIPTMAST.rpc_westbill,RECEIPTMAST.RPC_COLLPRINT, "
                sSql &= "        RECEIPTMAST.RPC_CASHTYPE,RECEIPTMAST.RPC_NAME,RECEIPTMAST.RPC_ACCNO,RECEIPTMAST.RPD_CHQDATE,RECEIPTMAST.RPC_NO,RECEIPTMAST.VSC_SLNO, "
                sSql &= "       RPN_REFUNDOP, "
                sSql &= "         NVL (RPN_totDEDUCT, 0) RPN_totDEDUCT, "
                sSql &= "       NVL (RPN_totcopayment, 0)  RPN_totcopayment, "
                sSql &= "       NVL (RPN_Ptpayable, 0) RPN_Ptpayable, "
                sSql &= "       RPN_CARD, "
                sSql &= "       NVL (RPN_CREDIT, 0) RPN_CREDIT, "
                sSql &= "       INS_SLNO, "
                sSql &= "       RPD_EDDATE, "
                sSql &= "       sc_code, "
                sSql &= "       RPN_ROUND, "
                sSql &= "       NVL (RPN_TOTTAXCH, 0) TAXCH, "
                sSql &= "       NVL (RPN_TOTTAXCR, 0) TAXCR, "
                sSql &= "       NVL (RPN_TAXSPLIT1, 0) RPN_TAXSPLIT1, "
                sSql &= "       NVL (RPN_TAXSPLIT2, 0) RPN_TAXSPLIT2, "
                sSql &= "       NVL (RPN_TAXSPLIT1CH, 0) RPN_TAXSPLIT1CH, "
                sSql &= "       NVL (RPN_TAXSPLIT2CH, 0) RPN_TAXSPLIT2CH, "
                sSql &= "       NVL (RPN_TAXSPLIT1CR, 0) RPN_TAXSPLIT1CR, "
                sSql &= "       NVL (RPN_TAXSPLIT2CR, 0) RPN_TAXSPLIT2CR "
                sSql &= "  FROM RECEIPTMAST "
                sSql &= " WHERE RECEIPTMAST.RPC_SLNO IN "
                sSql &= "          (SELECT DISTINCT RPC_SLNO "
                sSql &= "             FROM receiptdetl "
                sSql &= "            WHERE     'I' = 'I' "
                ' This half has no doctor filter on the detail lines. It only requires at least
                ' one detail line with no opc_slno.
                sSql &= "                  AND NVL (opc_slno, 'N') = 'N' "
                sSql &= "                  AND receiptdetl.RPC_SLNO = RECEIPTMAST.RPC_SLNO) "
                sSql &= "       AND RECEIPTMAST.RPC_CACR = 'O' "
                sSql &= "       AND RECEIPTMAST.VSC_SLNO = ? "
                ' Distinct names are used for the second set of values. Binding still depends only
                ' on position: vscslno2, then ptno2, then the docode2_ list.
                ocmd.Parameters.AddWithValue("vscslno2", If(vscslno, String.Empty))
                sSql &= "       AND NVL (rpc_cancel, 'N') = 'N' "
                sSql &= "       AND pt_no = ?"
                ocmd.Parameters.AddWithValue("ptno2", If(ptno, String.Empty))
                sSql &= "       AND RPC_ENT = 'B' "
                ' The doctor filter for 'B' receipts applies to the header DO_CODE. Its
                ' placeholders come last in the text, so their parameters are added last.
                sSql &= "       AND do_code IN  (" & AddInListParameters(ocmd, "docode2_", docode) & ")  "
            Else
                ' In this branch a receipt is chosen when any detail line carries the given
                ' opcslno. The parameter order is opcslno, vscslno, then ptno, following the text.
                sSql &= "SELECT RECEIPTMAST.BL_CODE,receiptmast.rpc_type,RECEIPTMAST.PT_NO,receiptmast.sa_code,RECEIPTMAST.PTC_NAME,RECEIPTMAST.RPC_CACR, "
                sSql &= "        RECEIPTMAST.CU_CODE,RECEIPTMAST.DO_CODE,RECEIPTMAST.RPN_NETAMT RPN_NETAMT,RECEIPTMAST.RPD_DATE,RECEIPTMAST.RP_NO, "
                sSql &= "        RECEIPTMAST.RPC_ENT,RECEIPTMAST.CN_CODE,RECEIPTMAST.RPC_SLNO,RECEIPTMAST.RPN_GROAMT,RECEIPTMAST.RPN_DISAMT,RECEIPTMAST.RPN_REFUND, "
                sSql &= "        RECEIPTMAST.RPN_COLLECTED,RECEIPTMAST.RPN_ADJPAID,RECEIPTMAST.RPN_ADJRECV,RECEIPTMAST.RPN_BALANCE,RECEIPTMAST.RPN_OUTSTAND, "
                sSql &= "        RECEIPTMAST.RPC_CANCEL,RECEIPTMAST.US_CODE,RECEIPTMAST.RPC_PATIENT,RECEIPTMAST.rpc_finyear,RECEIPTMAST.rpc_westbill,RECEIPTMAST.RPC_COLLPRINT, "
                sSql &= "        RECEIPTMAST.RPC_CASHTYPE,RECEIPTMAST.RPC_NAME,RECEIPTMAST.RPC_ACCNO,RECEIPTMAST.RPD_CHQDATE,RECEIPTMAST.RPC_NO,RECEIPTMAST.VSC_SLNO, "
                sSql &= "       RPN_REFUNDOP, "
                sSql &= "        NVL (RPN_totDEDUCT, 0) RPN_totDEDUCT, "
                sSql &= "       NVL (RPN_totcopayment, 0)  RPN_totcopayment, "
                sSql &= "       NVL (RPN_Ptpayable, 0) RPN_Ptpayable, "
                sSql &= "       RPN_CARD, "
                sSql &= "       NVL (RPN_CREDIT, 0) RPN_CREDIT, "
                sSql &= "       INS_SLNO, "
                sSql &= "       RPD_EDDATE, "
                sSql &= "       sc_code, "
                sSql &= "       RPN_ROUND, "
                sSql &= "       NVL (RPN_TOTTAXCH, 0) TAXCH, "
                sSql &= "       NVL (RPN_TOTTAXCR, 0) TAXCR, "
                sSql &= "       NVL (RPN_TAXSPLIT1, 0) RPN_TAXSPLIT1, "
                sSql &= "       NVL (RPN_TAXSPLIT2, 0) RPN_TAXSPLIT2, "
                sSql &= "       NVL (RPN_TAXSPLIT1CH, 0) RPN_TAXSPLIT1CH, "
                sSql &= "       NVL (RPN_TAXSPLIT2CH, 0) RPN_TAXSPLIT2CH, "
                sSql &= "       NVL (RPN_TAXSPLIT1CR, 0) RPN_TAXSPLIT1CR, "
                sSql &= "       NVL (RPN_TAXSPLIT2CR, 0) RPN_TAXSPLIT2CR "
                sSql &= "  FROM RECEIPTMAST "
                sSql &= " WHERE RECEIPTMAST.RPC_SLNO IN "
                sSql &= "          (SELECT DISTINCT RPC_SLNO "
                sSql &= "             FROM receiptdetl "
                sSql &= "            WHERE     opc_slno = ? "
                ocmd.Parameters.AddWithValue("opcslno", If(opcslno, String.Empty))
                sSql &= "                  AND receiptdetl.RPC_SLNO = RECEIPTMAST.RPC_SLNO) "
                sSql &= "       AND RECEIPTMAST.RPC_CACR = 'O' "
                sSql &= "       AND NVL (rpc_cancel, 'N') = 'N' "
                sSql &= "       AND RECEIPTMAST.VSC_SLNO = ? "
                ocmd.Parameters.AddWithValue("vscslno", If(vscslno, String.Empty))
                sSql &= "       AND pt_no = ? "
                ocmd.Parameters.AddWithValue("ptno", If(ptno, String.Empty))
            End If
            sSql &= "), "
            ' Refund totals every refund amount per receipt, treating null amounts as 0. It counts
            ' only refund rows with RFC_CACR 'O', no cancel mark and no ROC_SLNO. Joining to
            ' Receipts limits the totals to the receipts chosen above.
            sSql &= "Refund as ( "
            sSql &= " SELECT a.RPC_SLNO, "
            sSql &= "  SUM (NVL (a.RFN_GROAMT, 0)) RFN_GROAMT, "
            sSql &= "   SUM (NVL (a.RFN_DISAMT, 0)) RFN_DISAMT, "
            sSql &= "   SUM (NVL (a.RFN_NETAMT, 0)) RFN_NETAMT, "
            sSql &= "  SUM (NVL (a.RPN_RTTOTDEDUCT, 0)) RPN_RTTOTDEDUCT, "
            sSql &= "     SUM (NVL (a.RPN_RTTOTCOPAYMENT, 0)) RPN_RTTOTCOPAYMENT, "
            sSql &= "     SUM (NVL (a.RPN_RTPTPAYABLE, 0)) RPN_RTPTPAYABLE, "
            sSql &= "      SUM (NVL (a.RPN_RTCREDIT, 0)) RPN_RTCREDIT, "
            sSql &= "      SUM (NVL (a.RFN_TOTTAXCH, 0)) RFN_TOTTAXCH, "
            sSql &= "       SUM (NVL (a.RFN_TOTTAXCR, 0)) RFN_TOTTAXCR, "
            sSql &= "       SUM (NVL (a.RFN_TAXSPLIT1, 0)) RFN_TAXSPLIT1, "
            sSql &= "      SUM ( NVL (a.RFN_TAXSPLIT2, 0)) RFN_TAXSPLIT2, "
            sSql &= "      SUM ( NVL (a.RFN_TAXSPLIT1CH, 0)) RFN_TAXSPLIT1CH, "
            sSql &= "       SUM (NVL (a.RFN_TAXSPLIT2CH, 0)) RFN_TAXSPLIT2CH, "
            sSql &= "       SUM (NVL (a.RFN_TAXSPLIT1CR, 0)) RFN_TAXSPLIT1CR, "
            sSql &= "      SUM ( NVL (a.RFN_TAXSPLIT2CR, 0)) RFN_TAXSPLIT2CR "
            sSql &= "               FROM refundreceiptmast a,Receipts "
            sSql &= "              WHERE     a.RPC_SLNO = Receipts.RPC_SLNO "
            sSql &= "                    AND a.RFC_CACR = 'O'   AND a.RFC_CANCEL IS NULL "
            sSql &= "                    AND a.ROC_SLNO IS NULL group by a.RPC_SLNO "
            sSql &= ") "

            ' The outer SELECT returns one row per Receipts row. Most amount columns are reduced
            ' by the matching refund totals.
            sSql &= "SELECT receipts.BL_CODE,receipts.rpc_type,receipts.PT_NO,receipts.sa_code,receipts.PTC_NAME,receipts.RPC_CACR, "
            sSql &= "receipts.CU_CODE,receipts.DO_CODE,receipts.RPD_DATE,receipts.RP_NO, "
            sSql &= "receipts.RPC_ENT,receipts.CN_CODE,receipts.RPC_SLNO, "
            sSql &= "receipts.RPN_COLLECTED,receipts.RPN_ADJPAID,receipts.RPN_ADJRECV,receipts.RPN_BALANCE,receipts.RPN_OUTSTAND, "
            sSql &= "receipts.RPC_CANCEL,receipts.US_CODE,receipts.RPC_PATIENT,receipts.rpc_finyear,receipts.rpc_westbill,receipts.RPC_COLLPRINT, "
            sSql &= "receipts.RPC_CASHTYPE,receipts.RPC_NAME,receipts.RPC_ACCNO,receipts.RPD_CHQDATE,receipts.RPC_NO,receipts.VSC_SLNO, "
            sSql &= "       receipts.RPN_REFUNDOP,       "
            sSql &= "       receipts.RPN_CARD,   "
            sSql &= "       receipts.INS_SLNO, "
            sSql &= "       receipts.RPD_EDDATE, "
            sSql &= "       receipts.sc_code, "
            sSql &= "       receipts.RPN_ROUND, "
            ' Gross amount, discount and RPN_REFUND are passed through without subtracting
            ' refunds.
            sSql &= "       receipts.RPN_GROAMT RPN_GROAMT, "
            ' Net amount is reduced by the receipt's own RPN_REFUNDOP, not by the Refund totals.
            ' For example, 1000 net with 150 refunded gives 800-style results: 1000 minus 150 is
            ' 850.
            sSql &= "       receipts.RPN_NETAMT- nvl(receipts.RPN_REFUNDOP,0) RPN_NETAMT, "
            sSql &= "       nvl(receipts.RPN_DISAMT,0) RPN_DISAMT, "
            ' Each refund total is subtracted from its receipt value. For example, a deduction of
            ' 500 with refunds of 120 and 80 (summed to 200) gives 300. With no refund row, NVL
            ' turns the missing total into 0 and the value is unchanged.
            sSql &= "        NVL (receipts.RPN_totDEDUCT, 0)- NVL (refund.RPN_RTTOTDEDUCT, 0) RPN_totDEDUCT, "
            sSql &= "       NVL (receipts.RPN_totcopayment, 0)-  NVL (refund.RPN_RTtotcopayment, 0)  RPN_totcopayment, "
            sSql &= "       NVL (receipts.RPN_Ptpayable, 0) - NVL (refund.RPN_RTPTPAYABLE, 0) RPN_Ptpayable, "
            sSql &= "         NVL (receipts.RPN_CREDIT, 0)- NVL (refund.RPN_RTCREDIT, 0) RPN_CREDIT, "
            sSql &= "       receipts.RPN_REFUND, "
            sSql &= "       NVL (receipts.TAXCH, 0) - NVL (refund.RFN_TOTTAXCH, 0) TAXCH, "
            sSql &= "       NVL (receipts.TAXCR, 0) -NVL (refund.RFN_TOTTAXCR, 0) TAXCR, "
            sSql &= "       NVL (receipts.RPN_TAXSPLIT1, 0)- NVL (refund.RFN_TAXSPLIT1, 0)  RPN_TAXSPLIT1, "
            sSql &= "       NVL (receipts.RPN_TAXSPLIT2, 0) - NVL (refund.RFN_TAXSPLIT2, 0) RPN_TAXSPLIT2, "
            sSql &= "       NVL (receipts.RPN_TAXSPLIT1CH, 0)- NVL (refund.RFN_TAXSPLIT1CH, 0) RPN_TAXSPLIT1CH, "
            sSql &= "       NVL (receipts.RPN_TAXSPLIT2CH, 0) - NVL (refund.RFN_TAXSPLIT2CH, 0)  RPN_TAXSPLIT2CH, "
            sSql &= "       NVL (receipts.RPN_TAXSPLIT1CR, 0)- NVL (refund.RFN_TAXSPLIT1CR, 0) RPN_TAXSPLIT1CR, "
            sSql &= "       NVL (receipts.RPN_TAXSPLIT2CR, 0) - NVL (refund.RFN_TAXSPLIT2CR, 0) RPN_TAXSPLIT2CR "
            sSql &= "        from receipts,refund where  "
            ' The Oracle (+) marker makes this a left outer join. Receipts without any counted
            ' refund are still returned, with null refund columns.
            sSql &= "receipts.RPC_SLNO=refund.RPC_SLNO(+) "
            ' Rows come back by receipt date, then receipt number.
            sSql &= "ORDER BY receipts.Rpd_Date, receipts.Rp_No ASC "
            ocmd.CommandText = sSql
            ' The reader is consumed fully into the table and then disposed before the connection
            ' closes in Finally.
            Using dr As OleDbDataReader = ocmd.ExecuteReader()
                _dtTable.Load(dr)
            End Using
            GetOPBillMast = _dtTable

        Catch ex As Exception
            ' The error is logged with the class name, method name and the current request URL.
            ' Callers get Nothing instead of an exception, so they must check for it.
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' The Finally block runs on success and on failure, releasing the command and closing
            ' the connection opened above.
            ocmd.Dispose()
            ocn.Close()
        End Try
    End Function

    ''' <summary>
    ''' Splits list on commas into separate values and adds one parameter per value to cmd, named
    ''' name followed by its index. It returns "?" marks joined by commas for use inside IN ( ).
    ''' Because it adds parameters as a side effect, it must be called exactly where its
    ''' placeholders are appended to the SQL text.
    ''' </summary>
    Private Shared Function AddInListParameters(ByVal cmd As OleDbCommand, ByVal name As String, ByVal list As String) As String
        Dim values As New List(Of String)()
        Dim sb As New System.Text.StringBuilder()
        ' Text between single quotes is taken literally, so commas inside quotes do not split a
        ' value. The quote marks themselves are not kept.
        Dim inQuote As Boolean = False
        Dim text As String = If(list, String.Empty)
        Dim i As Integer = 0
        While i < text.Length
            Dim c As Char = text(i)
            If inQuote Then
                If c = "'"c Then
                    ' Inside quotes, a doubled quote stands for one literal quote. The extra
                    ' increment skips its second character.
                    If i + 1 < text.Length AndAlso text(i + 1) = "'"c Then
                        sb.Append("'"c)
                        i += 1
                    Else
                        inQuote = False
                    End If
                Else
                    sb.Append(c)
                End If
            ElseIf c = "'"c Then
                inQuote = True
            ElseIf c = ","c Then
                values.Add(sb.ToString().Trim())
                sb.Length = 0
            Else
                sb.Append(c)
            End If
            i += 1
        End While
        ' The last value is always added, even when list is empty or null. The IN list therefore
        ' always gets at least one "?", bound to an empty string in that case. An unclosed quote
        ' makes the rest of the text one value.
        values.Add(sb.ToString().Trim())

        Dim placeholders As New List(Of String)()
        ' For example, "'D1', 'O''B', D3" gives D1, O'B and D3. They are added as name0, name1 and
        ' name2, and the function returns "?,?,?".
        For idx As Integer = 0 To values.Count - 1
            cmd.Parameters.AddWithValue(name & idx.ToString(), values(idx))
            placeholders.Add("?")
        Next
        Return String.Join(",", placeholders.ToArray())
    End Function


End Class
