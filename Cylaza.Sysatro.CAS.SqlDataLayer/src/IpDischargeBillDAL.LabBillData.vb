' Builds and runs one Oracle-style SQL query, through OleDb, that totals an inpatient's charged
' bills and their refunds, grouped by product category and package code. An inner UNION ALL yields
' per-product rows: bill lines with positive amounts, and refund lines with amounts negated. The
' outer SUM then nets refunds against charges. Each amount is also split into insured and
' non-insured shares using the scheme flag. Placeholder values are added to the command while the
' SQL text grows, because OleDb binds `?` markers by position.
Option Explicit On
Option Strict On

Imports System.Data
Imports System.Data.OleDb
Imports System.Reflection.MethodBase

Partial Public Class IpDischargeBillDAL

#Region "Fecth All IP Net Amount(Only patient Payable)"
    ''' <summary>
    ''' Returns one row per category and package, with gross, discount, net, patient-payable,
    ''' copayment and tax totals. An empty dmcSlno keeps only bills that have no Dmc_Slno. On any
    ''' exception it logs the error and returns Nothing, so callers must check for Nothing before
    ''' using the table.
    ''' </summary>
    Public Function GET_LABBILLDATA(ByVal ipno As String, Optional ByVal dmcSlno As String = "") As DataTable
        Dim strSQL As String = ""
        Dim oConSetng As New AppSettings
        Dim oCn As OleDbConnection = New OleDbConnection
        Dim oCmd As OleDbCommand = New OleDbCommand
        Dim oDt As DataTable = New DataTable

        Try
            ' The connection string comes from AppSettings. The same AppSettings instance is later
            ' used for error logging in the Catch block.
            oCn.ConnectionString = oConSetng.GetConnectionString()
            oCn.Open()
            oCmd.Connection = oCn
            strSQL += "SELECT Pc_COde PC_CODE, "
            strSQL += "  Pcc_Desc pccdesc, "
            strSQL += "  SUM(NVL(Gross,0))Gross, "
            strSQL += "  SUM(NVL(Discount,0))Discount, "
            strSQL += "  SUM(NVL(Refund,0))Refund, "
            strSQL += "  SUM(NVL(Netamount,0))Netamount, "
            strSQL += "  SUM(NVL(Ptpay,0))Ptpay, "
            strSQL += "  SUM(NVL(Noninsurd,0))Noninsurd, "
            strSQL += "  SUM(NVL(copayment,0))copayment, "
            strSQL += "  SUM(NVL(refundptpay,0))refundptpay, "
            strSQL += "  SUM(NVL(Taxinsch,0)) Taxinsch,"
            strSQL += "  SUM(NVL(Taxinscr,0)) Taxinscr,"
            strSQL += "  SUM(NVL(Taxnoninsch,0)) Taxnoninsch, "
            strSQL += "  SUM(NVL(Taxnoninscr,0)) Taxnoninscr, "
            strSQL += "  SUM(NVL(Split1ch,0)) Split1ch,"
            strSQL += "  SUM(NVL(Split2ch,0)) Split2ch, "
            strSQL += "  SUM(NVL(Split1cr,0)) Split1cr,"
            strSQL += "  SUM(NVL(Split2cr,0)) Split2cr, "
            strSQL += "  SUM(NVL(Taxch,0)) Taxch,"
            strSQL += "  SUM(NVL(Taxcr,0)) Taxcr, "
            ' Tottax adds charged-side and credited-side tax per group. Pk_Code is carried from
            ' the inner rows so that package and non-package lines stay separate.
            strSQL += "  SUM(NVL(Taxch,0) + NVL(Taxcr,0)) Tottax,Pk_Code "
            strSQL += "FROM "
            ' First branch of the union covers charged bill lines, summed per product code,
            ' category and derived package code.
            strSQL += "  (SELECT billdetl.Pd_Code, "
            strSQL += "    Procategory.Pc_Code PC_CODE, "
            strSQL += "    Procategory.Pcc_Desc, "
            strSQL += "    SUM(NVL(Billdetl.Pdn_Rate,0) * NVL(Billdetl.Pdn_Qty,0)) Gross, "
            strSQL += "    SUM(NVL(Billdetl.Bmn_Disamt,0)) Discount, "
            strSQL += "    0 Refund, "
            ' Net per line is rate times quantity minus discount. For example, rate 100, qty 2 and
            ' discount 20 give 180.
            strSQL += "    SUM(((NVL(Billdetl.Pdn_Rate,0)                         * NVL(Billdetl.Pdn_Qty,0)) - NVL(Billdetl.Bmn_Disamt,0))) NetAMount, "
            ' Lines with no scheme flag, or flag 'N', count their full net toward patient pay.
            ' Scheme lines count only copayment plus deductible. With the example above, a
            ' non-scheme line adds 180, while a scheme line with copayment 30 and deduct 10 adds
            ' 40.
            strSQL += "    SUM(DECODE(NVL(Rpc_Scheme,'N'),'N',((NVL(Billdetl.Pdn_Rate,0) * NVL(Billdetl.Pdn_Qty,0)) - NVL(Billdetl.Bmn_Disamt,0)),NVL(Billdetl.Rpn_Copayment,0)+Nvl(Billdetl.Bmn_Deduct,0))) Ptpay, "
            ' This DECODE has no default, so scheme lines give NULL here. SUM skips those NULLs,
            ' and the outer NVL turns an all-NULL group into 0.
            strSQL += "    SUM(DECODE(NVL(RPC_SCHEME,'N'),'N',((NVL(Billdetl.Pdn_Rate,0) * NVL(Billdetl.Pdn_Qty,0)) - NVL(Billdetl.Bmn_Disamt,0)))) Noninsurd, "
            strSQL += "    SUM(DECODE(NVL(RPC_SCHEME,'N'),'Y',NVL(Billdetl.Rpn_Copayment,0) + Nvl(Billdetl.Bmn_Deduct,0),0)) Copayment,0 Refundptpay, "
            strSQL += "    SUM(DECODE(NVL(RPC_SCHEME,'N'),'Y',NVL(Billdetl.Bdn_Tottaxch,0),0)) Taxinsch, "
            strSQL += "    SUM(DECODE(NVL(RPC_SCHEME,'N'),'Y',NVL(Billdetl.Bdn_Tottaxcr,0),0)) Taxinscr, "
            strSQL += "    SUM(DECODE(NVL(RPC_SCHEME,'N'),'N',NVL(Billdetl.Bdn_Tottaxch,0),0)) Taxnoninsch, "
            strSQL += "    SUM(DECODE(NVL(RPC_SCHEME,'N'),'N',NVL(Billdetl.Bdn_Tottaxcr,0),0)) Taxnoninscr, "
            strSQL += "    SUM(NVL(Billdetl.Bdn_Taxsplit1ch,0)) Split1ch,SUM(NVL(Billdetl.Bdn_Taxsplit2ch,0)) Split2ch,"
            strSQL += "    SUM(NVL(Billdetl.Bdn_Taxsplit1cr,0)) Split1cr,SUM(NVL(Billdetl.Bdn_Taxsplit2cr,0)) Split2cr, "
            ' The package code is taken from the bill line only when the bill master's Pk_Code is
            ' NULL or 'N'; otherwise it is NULL. The same expression is repeated in GROUP BY so
            ' the grouping matches.
            strSQL += "    SUM(NVL(Bdn_Tottaxch,0)) Taxch,SUM(NVL(Bdn_Tottaxcr,0)) Taxcr,Decode(Nvl(Billmast.Pk_Code,'N'),'N',Billdetl.Pk_Code,Null) Pk_Code "
            strSQL += "  FROM Billdetl, "
            strSQL += "    Billmast, "
            strSQL += "    Procategory, "
            strSQL += "    Prodescription, "
            strSQL += "    Progroup "
            strSQL += "  WHERE Billmast.Bmc_Slno          = Billdetl.Bmc_Slno "
            strSQL += "  AND Billmast.Ip_No               = ? "
            ' A Nothing ipno is sent as DBNull. Comparing with NULL matches no rows, so the result
            ' would then be an empty table.
            oCmd.Parameters.AddWithValue("ipno1", If(CObj(ipno), DBNull.Value))
            strSQL += "  AND Billmast.Bmc_Cacr            = 'I' "
            strSQL += "  AND NVL(Billmast.Bmc_Cancel,'N') = 'N' "
            strSQL += "  AND Billdetl.Pd_Code             = Prodescription.Pd_Code "
            strSQL += "  AND Progroup.Pg_Code             = Prodescription.Pg_Code "
            strSQL += "  AND Procategory.Pc_Code          = Progroup.Pc_Code "
            If dmcSlno <> "" Then
                ' Both placeholders receive dmcSlno, so bills whose Dmc_Slno is NULL or equals
                ' dmcSlno are kept. For example, with "D5", bills marked D5 or unmarked match, and
                ' bills marked D4 are dropped.
                strSQL += "  AND NVL(Billmast.Dmc_Slno, ?) = ? "
                oCmd.Parameters.AddWithValue("dmcSlno1", dmcSlno)
                oCmd.Parameters.AddWithValue("dmcSlno2", dmcSlno)
            Else
                ' Without a dmcSlno, only bills whose Dmc_Slno is NULL or a single space are
                ' included.
                strSQL += "  AND NVL(Billmast.Dmc_Slno, ' ') = ' ' "
            End If
            strSQL += "  GROUP BY billdetl.Pd_Code, "
            strSQL += "    Procategory.Pc_Code, "
            strSQL += "    Procategory.Pcc_Desc,Decode(Nvl(Billmast.Pk_Code,'N'),'N',Billdetl.Pk_Code,Null) "
            ' UNION ALL keeps duplicate rows, so a refund row identical to a bill row is not lost
            ' before the outer sums.
            strSQL += "  UNION ALL "
            strSQL += "  SELECT Refundbilldetl.Pd_Code, "
            strSQL += "    Procategory.Pc_Code, "
            strSQL += "    Procategory.Pcc_Desc, "
            ' Refund amounts are negated so the outer SUM subtracts them. For example, bill net
            ' 180 and refund net 60 give an outer Netamount of 120.
            strSQL += "    SUM(Nvl(Refundbilldetl.Rfn_Qty,0) * Nvl(Refundbilldetl.Pdn_Rate,0)) * -1 Gross, "
            strSQL += "    SUM(Nvl(Refundbilldetl.Rfn_Disamt,0)) * -1 Discount, "
            ' Refund stays positive and is reported separately. Bill rows contribute 0 to it.
            strSQL += "    SUM(NVL(RFN_NETAMT,0)) Refund, "
            strSQL += "    SUM(NVL(RFN_NETAMT,0)) * -1 Netamount, "
            strSQL += "    0 Ptpay, "
            strSQL += "    SUM(DECODE(NVL(Refundbilldetl.Rpc_Scheme,'N'),'N',NVL(RFN_NETAMT,0),0))      *-1 Noninsurd, "
            strSQL += "    SUM(DECODE(NVL(Refundbilldetl.Rpc_Scheme,'N'),'N',0,NVL(Rpn_Rtcopayment,0)+Nvl(Rpn_Rtdeduct,0))) *-1 Copayment, "
            ' Refundptpay is positive: the full refund net for non-scheme lines, or the returned
            ' copayment plus deductible for scheme lines. Bill rows contribute 0 to it.
            strSQL += "    SUM(DECODE(NVL(Refundbilldetl.Rpc_Scheme,'N'),'N',NVL(RFN_NETAMT,0),NVL(Rpn_Rtcopayment,0) + Nvl(Rpn_Rtdeduct,0))) Refundptpay, "
            strSQL += "    SUM(DECODE(NVL(Refundbilldetl.Rpc_Scheme,'N'),'Y',NVL(Refundbilldetl.Rfn_Tottaxch,0),0)) * -1 Taxinsch, "
            strSQL += "    SUM(DECODE(NVL(Refundbilldetl.Rpc_Scheme,'N'),'Y',NVL(Refundbilldetl.Rfn_Tottaxcr,0),0)) * -1 Taxinscr, "
            strSQL += "    SUM(DECODE(NVL(Refundbilldetl.Rpc_Scheme,'N'),'N',NVL(Refundbilldetl.Rfn_Tottaxch,0),0)) * -1 Taxnoninsch, "
            strSQL += "    SUM(DECODE(NVL(Refundbilldetl.Rpc_Scheme,'N'),'N',NVL(Refundbilldetl.Rfn_Tottaxcr,0),0)) * -1 Taxnoninscr, "
            strSQL += "    SUM(NVL(Refundbilldetl.Rfn_Taxsplit1ch,0)) * -1 Split1ch,SUM(NVL(Refundbilldetl.Rfn_Taxsplit2ch,0)) * -1 Split2ch,"
            strSQL += "    SUM(NVL(Refundbilldetl.Rfn_Taxsplit1cr,0)) * -1 Split1cr,SUM(NVL(Refundbilldetl.Rfn_Taxsplit2cr,0)) * -1 Split2cr, "
            strSQL += "    SUM(NVL(Rfn_Tottaxch,0)) * -1 Taxch,SUM(NVL(Rfn_Tottaxcr,0)) * -1 Taxcr,Decode(Nvl(Billmast.Pk_Code,'N'),'N',Billdetl.Pk_Code,Null) Pk_Code "
            strSQL += "  FROM Refundbilldetl, "
            strSQL += "    Billdetl, "
            strSQL += "    Billmast, "
            strSQL += "    Procategory, "
            strSQL += "    Prodescription, "
            strSQL += "    Progroup "
            ' Each refund line is tied to its original bill line by serial, product code and
            ' Bmc_Cnt. This lets the bill master filters and package code apply to refunds as
            ' well.
            strSQL += "  WHERE Refundbilldetl.Bmc_Slno          = Billdetl.Bmc_Slno "
            strSQL += "  AND Refundbilldetl.Pd_Code             = Billdetl.Pd_Code "
            strSQL += "  AND Billdetl.Bmc_Cnt                   = Refundbilldetl.Bmc_Cnt "
            strSQL += "  AND NVL(Refundbilldetl.Rfc_Cancel,'N') = 'N' "
            strSQL += "  AND Billmast.Bmc_Slno                  = Billdetl.Bmc_Slno "
            strSQL += "  AND Billmast.Ip_No                     = ? "
            ' Added here because this is the next `?` in the text. Moving any AddWithValue call
            ' would shift every later positional binding.
            oCmd.Parameters.AddWithValue("ipno2", If(CObj(ipno), DBNull.Value))
            strSQL += "  AND Billmast.Bmc_Cacr                  = 'I' "
            strSQL += "  AND NVL(Billmast.Bmc_Cancel,'N')       = 'N' "
            strSQL += "  AND Billdetl.Pd_Code                   = Prodescription.Pd_Code "
            strSQL += "  AND Progroup.Pg_Code                   = Prodescription.Pg_Code "
            strSQL += "  AND Procategory.Pc_Code                = Progroup.Pc_Code "
            ' The same Dmc_Slno filter as the bill branch, so charges and refunds cover the same
            ' set of bills.
            If dmcSlno <> "" Then
                strSQL += "  AND NVL(Billmast.Dmc_Slno, ?) = ? "
                oCmd.Parameters.AddWithValue("dmcSlno3", dmcSlno)
                oCmd.Parameters.AddWithValue("dmcSlno4", dmcSlno)
            Else
                strSQL += "  AND NVL(Billmast.Dmc_Slno, ' ') = ' ' "
            End If
            strSQL += "  GROUP BY Refundbilldetl.Pd_Code, "
            strSQL += "    Procategory.Pc_Code, "
            strSQL += "    Procategory.Pcc_Desc,Decode(Nvl(Billmast.Pk_Code,'N'),'N',Billdetl.Pk_Code,Null) "
            strSQL += "  ) "
            ' The outer grouping drops Pd_Code, folding all products of a category and package
            ' into one row.
            strSQL += "GROUP BY PC_Code, "
            strSQL += "  Pcc_Desc,Pk_Code"

            oCmd.CommandText = strSQL
            ' DataTable.Load reads every row before the reader is disposed, so the returned table
            ' does not depend on the open connection.
            Using oDr As OleDbDataReader = oCmd.ExecuteReader()
                oDt.Load(oDr)
            End Using
            oCn.Close()
            Return oDt

        Catch ex As Exception
            ' The log message holds the class and method names, the exception message, and the raw
            ' URL of the current web request, along with the exception itself.
            oConSetng.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Runs on both the success and failure paths, releasing the command and connection
            ' after the early Return.
            oCmd.Dispose()
            oCn.Dispose()
        End Try

    End Function
#End Region

End Class
