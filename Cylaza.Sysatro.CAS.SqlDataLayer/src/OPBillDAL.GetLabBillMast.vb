' Loads a patient's open, uncancelled bills for one visit from an Oracle database through OleDb,
' with each bill's totals net of its uncancelled refunds and with insured and co-payment amounts
' rolled up from its detail lines. GetLabBillMast builds one SQL statement from three named
' subqueries (Bill, BillDtl and refund) and joins them. Every value is bound through positional
' "?" markers, so parameters must be added in exactly the order their markers appear in the text.
' AddDoctorCodeParameters supplies the markers and values for a doctor-code list and adds them to
' the same command while the text is being built.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Core.Constants

Partial Public Class OPBillDAL

    ''' <summary>
    ''' Mode "S" selects bills whose detail lines have no Opc_Slno and limits them to the given
    ''' doctor codes. Any other mode, including Nothing (compared as ""), selects bills whose detail
    ''' lines carry opcslno and applies no doctor filter. Returns one row per bill ordered by bill
    ''' date and number, or Nothing if any step throws.
    ''' </summary>
    Public Function GetLabBillMast(ByVal vscslno As String, ByVal ptno As String, ByVal docode As String, ByVal opcslno As String, ByVal mode As String) As DataTable

        Dim App As New AppSettings
        Dim cmd As New OleDbCommand
        Dim con As New OleDbConnection
        Dim sql As String = ""
        Dim dt As New DataTable
        Dim concat As String = ""
        Dim Condition As String = ""
        Try
            ' The connection and command are created before the Try so the Finally block can
            ' dispose them even when opening fails.
            con.ConnectionString = App.GetConnectionString()
            con.Open()
            cmd.Connection = con

            ' Bill, BillDtl and refund are named subqueries that the final SELECT joins on
            ' Bmc_Slno.
            sql = " With Bill as  "
            sql &= "( "
            ' Both branches select the same columns, wrapping nullable amounts in NVL(...,0) so
            ' the later subtractions never see a null bill-side value.
            If mode = "S" Then
                sql &= "SELECT /*+ INLINE */ Billmast.Bmc_Cacr,Billmast.Pt_No,Billmast.Sa_Code,Billmast.Ptc_Name,Billmast.Bmn_Disamt,Billmast.Ou_Code,Billmast.Cn_Code,Billmast.Bmd_Date,Billmast.Bm_No, "
                sql &= "Billmast.Bmc_Slno,Billmast.Bmn_Groamt,NVL(Billmast.Bmn_Netamt,0)Bmn_Netamt,Billmast.Bmc_Cancel,Billmast.Us_Code,Billmast.Ip_No,Billmast.Bmc_Finyear,Billmast.Bmd_Candate, "
                sql &= "Billmast.Dmc_Slno,Billmast.Bmc_Cashtype,Billmast.Bmc_Name,Billmast.Bmc_Accno,Billmast.Bmd_Chqdate,Billmast.Bmc_No,Bmn_Advamount,Vsc_Slno,Bcc_Desc,nvl(Bmn_Refundop,0) Bmn_Refundop, "
                sql &= "NVL(Rpn_Totcopayment,0)Rpn_Totcopayment,NVL(Bmn_Totdeduct,0)Bmn_Totdeduct,NVL(Rpn_Ptpayable,0)Rpn_Ptpayable,Ins_Slno,Sc_Code,Bmn_Round,Bmn_Collected, "
                sql &= "NVL(Sc_Applicable,'N')Sc_Applicable,Bmd_Eddate,NVL(Bmn_Credit,0)Bmn_Credit,Pk_Code,Billmast.Do_Code,NVL(Bmn_Tottaxch,0)Taxch,NVL(Bmn_Tottaxcr,0)Taxcr, "
                sql &= "NVL(Bmn_Taxsplit1,0)Bmn_Taxsplit1,NVL(Bmn_Taxsplit2,0)Bmn_Taxsplit2,NVL(Bmn_Taxsplit1ch,0)Bmn_Taxsplit1ch,NVL(Bmn_Taxsplit2ch,0)Bmn_Taxsplit2ch, "
                sql &= "NVL(Bmn_Taxsplit1cr,0)Bmn_Taxsplit1cr,NVL(Bmn_Taxsplit2cr,0)Bmn_Taxsplit2cr,Nvl(Bmn_Totcessch,0) Cessch,Nvl(Bmn_Totcesscr,0) Cesscr "
                sql &= "  FROM Billmast, Billcounter "
                sql &= " WHERE     Billmast.Bmc_Cacr = 'O' "
                sql &= "       AND NVL (Bmc_Cancel, 'N') = 'N' "
                sql &= "       AND Billmast.Ou_Code = Billcounter.Ou_Code "
                ' Called while the text is built, so the doctor-code values are added before the
                ' four parameters below, matching their marker order. For example, a two-code list
                ' yields "?,?" and adds two values here.
                sql &= "       AND Do_Code IN (" & AddDoctorCodeParameters(cmd, docode) & ") "
                ' Keeps only bills that have at least one detail line with no Opc_Slno for this
                ' visit and patient. The same visit and patient filter is then repeated on the
                ' outer Billmast.
                sql &= "       AND Bmc_Slno IN "
                sql &= "              (SELECT DISTINCT A.Bmc_Slno "
                sql &= "                 FROM Billdetl A, Billmast B "
                sql &= "                WHERE     A.Bmc_Slno = B.Bmc_Slno "
                sql &= "                      AND A.Opc_Slno is null "
                sql &= "                      AND B.Vsc_Slno = ? "
                ' Nothing is passed as String.Empty so AddWithValue never receives a null
                ' reference. The same substitution is used for every parameter below.
                cmd.Parameters.AddWithValue("?", If(vscslno, String.Empty))
                sql &= "                      AND B.Pt_No = ?) "
                cmd.Parameters.AddWithValue("?", If(ptno, String.Empty))
                sql &= "       AND Billmast.Vsc_Slno = ? "
                cmd.Parameters.AddWithValue("?", If(vscslno, String.Empty))
                sql &= "       AND Pt_No = ? "
                cmd.Parameters.AddWithValue("?", If(ptno, String.Empty))
            Else
                sql &= "SELECT /*+ INLINE */ Billmast.Bmc_Cacr,Billmast.Pt_No,Billmast.Sa_Code,Billmast.Ptc_Name,Billmast.Bmn_Disamt,Billmast.Ou_Code,Billmast.Cn_Code,Billmast.Bmd_Date,Billmast.Bm_No, "
                sql &= "Billmast.Bmc_Slno,Billmast.Bmn_Groamt,NVL(Billmast.Bmn_Netamt,0)Bmn_Netamt,Billmast.Bmc_Cancel,Billmast.Us_Code,Billmast.Ip_No,Billmast.Bmc_Finyear,Billmast.Bmd_Candate, "
                sql &= "Billmast.Dmc_Slno,Billmast.Bmc_Cashtype,Billmast.Bmc_Name,Billmast.Bmc_Accno,Billmast.Bmd_Chqdate,Billmast.Bmc_No,Bmn_Advamount,Vsc_Slno,Bcc_Desc,nvl(Bmn_Refundop,0) Bmn_Refundop, "
                sql &= "NVL(Rpn_Totcopayment,0)Rpn_Totcopayment,NVL(Bmn_Totdeduct,0)Bmn_Totdeduct,NVL(Rpn_Ptpayable,0)Rpn_Ptpayable,Ins_Slno,Sc_Code,Bmn_Round,Bmn_Collected, "
                sql &= "NVL(Sc_Applicable,'N')Sc_Applicable,Bmd_Eddate,NVL(Bmn_Credit,0)Bmn_Credit,Pk_Code,Billmast.Do_Code,NVL(Bmn_Tottaxch,0)Taxch,NVL(Bmn_Tottaxcr,0)Taxcr, "
                sql &= "NVL(Bmn_Taxsplit1,0)Bmn_Taxsplit1,NVL(Bmn_Taxsplit2,0)Bmn_Taxsplit2,NVL(Bmn_Taxsplit1ch,0)Bmn_Taxsplit1ch,NVL(Bmn_Taxsplit2ch,0)Bmn_Taxsplit2ch, "
                sql &= "NVL(Bmn_Taxsplit1cr,0)Bmn_Taxsplit1cr,NVL(Bmn_Taxsplit2cr,0)Bmn_Taxsplit2cr,Nvl(Bmn_Totcessch,0) Cessch,Nvl(Bmn_Totcesscr,0) Cesscr "
                sql &= "  FROM Billmast, Billcounter "
                sql &= " WHERE     Billmast.Bmc_Cacr = 'O' "
                sql &= "       AND NVL (Bmc_Cancel, 'N') = 'N' "
                sql &= "       AND Billmast.Ou_Code = Billcounter.Ou_Code "
                sql &= "       AND Bmc_Slno IN "
                sql &= "              (SELECT DISTINCT A.Bmc_Slno "
                sql &= "                 FROM Billdetl A, Billmast B "
                sql &= "                WHERE     A.Bmc_Slno = B.Bmc_Slno "
                ' In this branch the marker order is opcslno, vscslno, ptno, vscslno, ptno, which
                ' gives five parameters before BillDtl adds its own.
                sql &= "                      AND A.Opc_Slno = ? "
                cmd.Parameters.AddWithValue("?", If(opcslno, String.Empty))
                sql &= "                      AND B.Vsc_Slno = ? "
                cmd.Parameters.AddWithValue("?", If(vscslno, String.Empty))
                sql &= "                      AND B.Pt_No = ?) "
                cmd.Parameters.AddWithValue("?", If(ptno, String.Empty))
                sql &= "       AND Billmast.Vsc_Slno = ? "
                cmd.Parameters.AddWithValue("?", If(vscslno, String.Empty))
                sql &= "       AND Pt_No = ? "
                cmd.Parameters.AddWithValue("?", If(ptno, String.Empty))
            End If
            sql &= "), "
            sql &= "BillDtl as( "
            ' NonInsured sums net minus refunded amount over lines whose Rpc_Scheme is null or
            ' 'N'; scheme lines add 0.
            sql &= "  Select  /*+ INLINE */ billdetl.bmc_slno,SUM (NVL (DECODE (NVL (billdetl.Rpc_Scheme, 'N'),'N', billdetl.Bmn_Netamt - NVL (billdetl.Bdn_Refundop, 0), 0), 0)) NonInsured, "
            ' CoPayment uses Rpn_Copayment when the line has no refund. A refunded line adds 0 if
            ' it has no scheme or a zero percentage; otherwise it adds the remaining net times the
            ' percentage. For example, net 200, refund 50 and 10% give 150 × 0.10 = 15.
            sql &= "  SUM (      NVL ( DECODE ( NVL (billdetl.Bdn_Refundop, 0),0, NVL (billdetl.Rpn_Copayment, 0), "
            sql &= "                        DECODE ( NVL (billdetl.Rpc_Scheme, 'N'), 'N', 0, "
            sql &= "                           DECODE ( NVL (billdetl.Rpn_Copaymentper, 0),0, 0, (billdetl.Bmn_Netamt - NVL (billdetl.Bdn_Refundop, 0))* (billdetl.Rpn_Copaymentper / 100)))),0)) CoPayment "
            ' Only detail lines with a null Bmc_Cancel are summed, and only for bills already
            ' chosen in Bill.
            sql &= "  from billdetl,bill where billdetl.bmc_slno=bill.bmc_slno and billdetl.bmc_cancel is null "
            sql &= "  and billdetl.bmc_slno in  (SELECT  A.Bmc_Slno FROM Billdetl A, Billmast B "
            sql &= "  WHERE A.Bmc_Slno = B.Bmc_Slno "
            ' Mirrors the Opc_Slno rule of the chosen mode, so the parameter count here is two in
            ' mode "S" and three otherwise.
            If mode = "S" Then
                sql &= "  AND A.Opc_Slno IS NULL"
            Else
                sql &= " AND A.Opc_Slno = ? "
                cmd.Parameters.AddWithValue("?", If(opcslno, String.Empty))
            End If
            sql &= "  AND B.Vsc_Slno = ? "
            cmd.Parameters.AddWithValue("?", If(vscslno, String.Empty))
            sql &= "  AND B.Pt_No = ?) group by  billdetl.bmc_slno "
            cmd.Parameters.AddWithValue("?", If(ptno, String.Empty))
            sql &= "), "
            ' Totals, per bill, refunds marked 'O' that are not cancelled and have no Roc_Slno. It
            ' binds no parameters because it is restricted through the join to Bill.
            sql &= "refund as  "
            sql &= " ( SELECT /*+ INLINE */ a.Bmc_Slno,  "
            sql &= "                 SUM (NVL (a.RFN_GROAMT, 0)) RFN_GROAMT, "
            sql &= "                  SUM (NVL (a.RFN_DISAMT, 0)) RFN_DISAMT, "
            sql &= "                  SUM (NVL (a.RFN_NETAMT, 0)) RFN_NETAMT, "
            sql &= "                  SUM (NVL (a.RPN_RTTOTDEDUCT, 0)) RPN_RTTOTDEDUCT,  "
            sql &= "                  SUM (NVL (a.RPN_RTTOTCOPAYMENT, 0)) RPN_RTTOTCOPAYMENT,                 "
            sql &= "                  SUM (NVL (a.RPN_RTPTPAYABLE, 0)) RPN_RTPTPAYABLE, "
            sql &= "                  SUM (NVL (a.BMN_RTCREDIT, 0)) RPN_RTCREDIT, "
            sql &= "                  SUM (NVL (a.RFN_TOTTAXCH, 0)) RFN_TOTTAXCH, "
            sql &= "                  SUM (NVL (a.RFN_TOTTAXCR, 0)) RFN_TOTTAXCR, "
            sql &= "                  SUM (NVL (a.RFN_TAXSPLIT1, 0)) RFN_TAXSPLIT1, "
            sql &= "                  SUM (NVL (a.RFN_TAXSPLIT2, 0)) RFN_TAXSPLIT2, "
            sql &= "                  SUM (NVL (a.RFN_TAXSPLIT1CH, 0)) RFN_TAXSPLIT1CH, "
            sql &= "                  SUM (NVL (a.RFN_TAXSPLIT2CH, 0)) RFN_TAXSPLIT2CH, "
            sql &= "                  SUM (NVL (a.RFN_TAXSPLIT1CR, 0)) RFN_TAXSPLIT1CR, "
            sql &= "                  SUM (NVL (a.RFN_TAXSPLIT2CR, 0)) RFN_TAXSPLIT2CR, "
            sql &= "                  Sum(Nvl(Rfn_Totcessch,0)) Cessch,Sum(Nvl(Rfn_Totcesscr,0)) Cesscr "
            sql &= "                FROM Refundbillmast a,bill "
            sql &= "               WHERE     a.Bmc_Slno = bill.Bmc_Slno "
            sql &= "                     AND a.Rfc_Cacr = 'O' "
            sql &= "                     AND NVL (a.Rfc_Cancel, 'N') = 'N' "
            sql &= "                     AND a.Roc_Slno IS NULL "
            sql &= "                     group by a.Bmc_Slno "
            sql &= ") "
            ' Each amount is reported net of refunds: the bill value minus the refund total, with
            ' NVL turning a missing refund row into 0.
            sql &= "Select Bill.Bmc_Cacr,Bill.Pt_No,Bill.Sa_Code,Bill.Ptc_Name,Bill.Ou_Code,Bill.Cn_Code,Bill.Bmd_Date,Bill.Bm_No,Bill.Bmc_Slno,Bill.Bmc_Cancel,Bill.Us_Code,Bill.Ip_No, "
            sql &= "Bill.Bmc_Finyear,Bill.Bmd_Candate,Bill.Dmc_Slno,Bill.Bmc_Cashtype,Bill.Bmc_Name,Bill.Bmc_Accno,Bill.Bmd_Chqdate,Bill.Bmc_No,Bill.Vsc_Slno,Bill.Bcc_Desc, "
            sql &= "Bill.Ins_Slno,Bill.Sc_Code,Bill.Bmn_Collected,Bill.Sc_Applicable,Bill.Bmd_Eddate,Bill.Pk_Code,Bill.Do_Code, "
            ' Bmn_Netamt and Bmn_Refundop were both NVL-wrapped in Bill, so this difference is
            ' never null; for example, 500 net with 100 refunded gives 400.
            sql &= "Bill.Bmn_Groamt,Bill.Bmn_Disamt,Bill.Bmn_Netamt-Bill.Bmn_Refundop Bmn_Netamt, "
            sql &= "Bill.Bmn_Refundop, "
            sql &= "Bill.Rpn_Totcopayment - nvl(Refund.RPN_RTTOTCOPAYMENT,0) Rpn_Totcopayment, "
            sql &= "Bill.Bmn_Totdeduct -  nvl(Refund.RPN_RTTOTDEDUCT,0) Bmn_Totdeduct, "
            sql &= "Bill.Rpn_Ptpayable -  nvl(Refund.RPN_RTPTPAYABLE,0) RPN_PTPAYABLE, "
            sql &= "Bill.Bmn_Advamount, "
            sql &= "Bill.Bmn_Round, "
            sql &= "Bill.Bmn_Credit -  nvl(Refund.RPN_RTCREDIT,0) Bmn_Credit, "
            sql &= "Bill.Taxch -  nvl(Refund.RFN_TOTTAXCH,0) TaxCh, "
            sql &= "Bill.Taxcr -  nvl(Refund.RFN_TOTTAXCR,0) TaxCr, "
            sql &= "Bill.Bmn_Taxsplit1 -  nvl(refund.RFN_TAXSPLIT1,0) Bmn_Taxsplit1, "
            sql &= "Bill.Bmn_Taxsplit2 -  nvl(refund.RFN_TAXSPLIT2,0) Bmn_Taxsplit2, "
            sql &= "Bill.Bmn_Taxsplit1ch -  nvl(refund.RFN_TAXSPLIT1CH,0) Bmn_Taxsplit1ch, "
            sql &= "Bill.Bmn_Taxsplit2ch -  nvl(refund.RFN_TAXSPLIT2CH,0) Bmn_Taxsplit2ch, "
            sql &= "Bill.Bmn_Taxsplit1cr -  nvl(refund.RFN_TAXSPLIT1CR,0) Bmn_Taxsplit1cr, "
            sql &= "Bill.Bmn_Taxsplit2cr -  nvl(Refund.RFN_TAXSPLIT2CR,0) Bmn_Taxsplit2cr, "
            sql &= "Bill.Cessch -  Nvl(Refund.Cessch,0) Cessch, "
            sql &= "Bill.Cesscr -  Nvl(Refund.Cesscr,0) Cesscr, "
            sql &= "billDtl.NonInsured, "
            sql &= "billDtl.CoPayment "
            ' This is an inner join to billDtl, so a bill with no uncancelled detail lines is
            ' dropped from the result.
            sql &= "from bill,billDtl,refund where bill.BMC_SLNO=billDtl.BMC_SLNO "
            ' The Oracle (+) outer join keeps bills that have no matching refund rows.
            sql &= "and  bill.BMC_SLNO=refund.BMC_SLNO(+) "
            sql &= "ORDER BY bill.Bmd_Date, bill.Bm_No ASC "
            cmd.CommandText = sql
            ' The reader is disposed as soon as the DataTable has loaded all rows, before the
            ' connection is closed in Finally.
            Using dr As OleDbDataReader = cmd.ExecuteReader()

                dt.Load(dr)

            End Using
            Return dt

        Catch ex As Exception
            ' Logs the method name, the message and the current request's raw URL through
            ' AppSettings. This depends on an active HttpContext.
            App.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers must treat Nothing as failure, as distinct from an empty table, which means
            ' no matching bills.
            Return Nothing
        Finally
            ' Runs on success and on failure, after the Return value has been chosen.
            cmd.Dispose()
            con.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Turns a comma-separated list of doctor codes into one "?" per item and adds each code to cmd
    ''' as a parameter. It strips surrounding single quotes, so input that was once pasted as SQL
    ''' literals still binds as plain values.
    ''' </summary>
    Private Shared Function AddDoctorCodeParameters(ByVal cmd As OleDbCommand, ByVal codes As String) As String
        Dim placeholders As String = ""
        ' A null or empty list still splits into one empty item, so the result is a single "?"
        ' bound to "". A comma inside a quoted code is also treated as a separator.
        For Each item As String In If(codes, String.Empty).Split(","c)
            Dim code As String = item.Trim()
            ' A code wrapped in single quotes loses them and has doubled quotes collapsed; for
            ' example, 'O''B' becomes O'B. Unwrapped codes are only trimmed.
            If code.Length >= 2 AndAlso code.StartsWith("'") AndAlso code.EndsWith("'") Then
                code = code.Substring(1, code.Length - 2).Replace("''", "'")
            End If
            If placeholders.Length > 0 Then placeholders &= ","
            placeholders &= "?"
            ' Values are appended in list order, which is also the left-to-right order of the
            ' returned markers.
            cmd.Parameters.AddWithValue("?", code)
        Next
        ' Returns text such as "?,?,?" for the caller to place inside IN (...).
        Return placeholders
    End Function
End Class
