' Produces a per-category bill summary as a DataTable. For each procedure category it totals
' gross, discount, refund, net, deduction, copayment, tax and cess amounts across receipt, lab,
' pharmacy and surgery documents, along with their refunds and returns. GetConsolidatedBill builds
' one SQL text of ten UNION ALL branches inside an outer grouping query, and runs it through
' OleDb. BindInList turns each document list into "?" markers and adds the matching parameters to
' the same command while that text is built. Any failure is logged and yields Nothing.
#Region "Imports"


Imports System.Data
Imports System.Data.OleDb
Imports System.Collections.Generic

Imports Cylaza.Sysatro.CAS.CoreLayer
#End Region

Partial Public Class OPBillDAL

#Region "Public Functions"

    ''' <summary>
    ''' Each of the four list arguments is a comma-separated list of document numbers, and items may
    ''' be single-quoted. insSlno picks the row used for ExcludeLimit. opcSlno keeps only rows whose
    ''' Opc_Slno, or surgery Opslno, is null or equal to it. The result has one row per category,
    ''' scheme flag and zero-rate flag, ordered by Pcc_Desc.
    ''' </summary>
    Public Function GetConsolidatedBill(ByVal receiptslno As String, ByVal labslno As String, ByVal pharmslno As String, ByVal surgslno As String, Optional ByVal insSlno As String = "", Optional ByVal opcSlno As String = "") As DataTable
        ' Supplies both the connection string and the file logger used in the Catch block.
        Dim _AppSettings As New AppSettings

        Dim oCom As New OleDbCommand
        Dim oconnection As New OleDbConnection

        ' Assigned only after the reader has loaded. The Catch sets it to Nothing, so callers must
        ' check for Nothing rather than for an empty table.
        Dim ReturnValue As DataTable
        Dim strSql As String = ""
        Dim oDataTable As New DataTable

        Try
            oconnection.ConnectionString = _AppSettings.GetConnectionString
            oconnection.Open()
            oCom.Connection = oconnection

            ' These two values are placed inside quoted SQL literals rather than bound as
            ' parameters, so embedded single quotes are doubled first.
            insSlno = Replace(insSlno, "'", "''")
            opcSlno = Replace(opcSlno, "'", "''")
            ' Needs a live web request whose session holds HoCode. Through VW_OPPARAM, this value
            ' picks the single category under which all pharmacy and medicine-return rows are
            ' booked.
            Dim hoCode As String = Replace(CStr(Web.HttpContext.Current.Session("HoCode")), "'", "''")

            ' The outer query regroups the branch rows by category, scheme and zero-rate flag, so
            ' a category found in several branches collapses into one row. Net is computed as
            ' Gross minus discount and refund: for example, gross 500, discount 50 and refund 100
            ' give 350. ExcludeLimit is looked up per category for insSlno through alias A and
            ' falls back to 'N' when no row matches. The first branch sums receipt detail lines.
            strSql = "Select Pc_Code,Pcc_Desc,Sum(Opreceipt) OpReciept,Sum(Lab) Lab,Sum(Pharm) Pharm,Sum(Surgery) Surgery, " & _
                       "Sum(Gross) Gross,Sum(Disamt) Disamt,Sum(Refund) Refund,Sum(Gross - (Disamt + Refund)) Net,Sum(Deduct) Deduct, " & _
                       "Sum(Copayment) Copayment,Scheme,Nvl((Select Inc_Excludelimit From Ins_Categwisecopay Where Ins_Slno = '" & insSlno & "' And Ins_Categwisecopay.Pc_Code = A.Pc_Code),'N') ExcludeLimit, " & _
                       "Sum(Taxch) Taxch,Sum(Taxcr) Taxcr,Sum(Taxsplit1ch) Taxsplit1ch,Sum(Taxsplit2ch) Taxsplit2ch, " & _
                       "Sum(Taxsplit1cr) Taxsplit1cr,Sum(Taxsplit2cr) Taxsplit2cr,Zerorate,Sum(Cessch) Cessch,Sum(Cesscr) Cesscr From ( " & _
                       "Select Procategory.Pc_Code,Procategory.Pcc_Desc,Sum(Nvl(Receiptdetl.Rpn_Groamt,0)) Opreceipt,Sum(0) Lab, " & _
                       "Sum(0) Pharm,Sum(0) Surgery,Sum(Nvl(Receiptdetl.Rpn_Groamt,0)) Gross,Sum(Nvl(Receiptdetl.Rpn_Disamt,0)) Disamt,Sum(0) Refund, " & _
                       "Sum(Nvl(Receiptdetl.Rpn_Deduct,0)) Deduct, Sum (Nvl(Receiptdetl.Rpn_Copayment,0)) Copayment, Nvl(Receiptdetl.Rpc_Scheme,'N') Scheme, " & _
                       "Sum(Nvl(Receiptdetl.Rpn_Tottaxch,0)) Taxch,Sum(Nvl(Receiptdetl.Rpn_Tottaxcr,0)) Taxcr, " & _
                       "Sum(Nvl(Receiptdetl.Rpn_Taxsplit1,0)) Taxsplit1,Sum(Nvl(Receiptdetl.Rpn_Taxsplit2,0)) Taxsplit2, " & _
                       "Sum(Nvl(Receiptdetl.Rpn_Taxsplit1ch,0)) Taxsplit1ch,Sum(Nvl(Receiptdetl.Rpn_Taxsplit2ch,0)) Taxsplit2ch, " & _
                       "Sum(Nvl(Receiptdetl.Rpn_Taxsplit1cr,0)) Taxsplit1cr,Sum(Nvl(Receiptdetl.Rpn_Taxsplit2cr,0)) Taxsplit2cr, " & _
                       "Nvl(Receiptdetl.Rpc_Zerorate,'N') ZeroRate,0 Cessch,0 Cesscr " & _
                       "From Receiptdetl,Receiptmast,Procategory,Progroup,Prodescription " & _
                       "Where Receiptmast.Rpc_Slno = Receiptdetl.Rpc_Slno " & _
                       "And Receiptdetl.Pd_Code = Prodescription.Pd_Code " & _
                       "And Prodescription.Pg_Code = Progroup.Pg_Code " & _
                       "And Progroup.Pc_Code = Procategory.Pc_Code " & _
                       "And Receiptdetl.Rpc_Slno In (" & BindInList(oCom, receiptslno) & ") " & _
                       "And (Receiptdetl.Opc_Slno Is Null Or Receiptdetl.Opc_Slno = '" & opcSlno & "') " & _
                       "Group By Procategory.Pcc_Desc,Procategory.Pc_Code,Nvl(Receiptdetl.Rpc_Scheme,'N'),Nvl(Receiptdetl.Rpc_Zerorate,'N') "

            ' Receipt refunds are matched to the original receipt line by Rpc_Slno, Pd_Code and
            ' Rpc_Cnt. Only uncancelled refunds with Rfc_Cacr 'O' and no Roc_Slno count. Refund
            ' stays positive because the outer Net subtracts it. Deduction, copayment and tax sums
            ' are negated so that they offset the receipt totals. Scheme and zero-rate come from
            ' the receipt line, and receiptslno is bound a second time here.
            strSql += "Union All " & _
                      "Select Procategory.Pc_Code,Procategory.Pcc_Desc,Sum(0) Opreceipt,Sum(0) Lab, " & _
                      "Sum(0) Pharm,Sum(0) Surgery,Sum(0) Gross,Sum(0) Disamt,Sum(Nvl(Refundreceiptdetl.Rpn_Netamt,0)) Refund, " & _
                      "Sum(Nvl(Refundreceiptdetl.Rpn_Rtdeduct,0)) *-1 Deduct, Sum(Nvl(Refundreceiptdetl.Rpn_Rtcopayment,0)) * -1 Copayment, Nvl(Receiptdetl.Rpc_Scheme,'N') Scheme, " & _
                      "Sum(Nvl(Refundreceiptdetl.Rfn_Tottaxch,0)) * -1 Taxch,Sum(Nvl(Refundreceiptdetl.Rfn_Tottaxcr,0)) * -1 Taxcr, " & _
                      "Sum(Nvl(Refundreceiptdetl.Rfn_Taxsplit1,0)) * -1 Taxsplit1,Sum(Nvl(Refundreceiptdetl.Rfn_Taxsplit2,0)) * -1 Taxsplit2, " & _
                      "Sum(Nvl(Refundreceiptdetl.Rfn_Taxsplit1ch,0)) * -1 Taxsplit1ch,Sum(Nvl(Refundreceiptdetl.Rfn_Taxsplit2ch,0)) * -1 Taxsplit2ch, " & _
                      "Sum(Nvl(Refundreceiptdetl.Rfn_Taxsplit1cr,0)) * -1 Taxsplit1cr,Sum(Nvl(Refundreceiptdetl.Rfn_Taxsplit2cr,0)) * -1 Taxsplit2cr, " & _
                      "Nvl(Receiptdetl.Rpc_Zerorate,'N') ZeroRate,0 Cessch,0 Cesscr " & _
                      "From Receiptdetl,Refundreceiptdetl,Refundreceiptmast,Procategory,Progroup,Prodescription " & _
                      "Where Refundreceiptmast.Rfc_Slno = Refundreceiptdetl.Rfc_Slno And Receiptdetl.Rpc_Slno = Refundreceiptdetl.Rpc_Slno " & _
                      "And Receiptdetl.Pd_Code = Refundreceiptdetl.Pd_Code And Receiptdetl.Rpc_Cnt = Refundreceiptdetl.Rpc_Cnt " & _
                      "And Refundreceiptdetl.Pd_Code = Prodescription.Pd_Code And Prodescription.Pg_Code = Progroup.Pg_Code " & _
                      "And Refundreceiptmast.Rfc_Cacr = 'O' " & _
                      "And Nvl(Refundreceiptmast.Rfc_Cancel,'N') = 'N' " & _
                      "And Refundreceiptmast.Roc_Slno Is Null " & _
                      "And Progroup.Pc_Code = Procategory.Pc_Code And Receiptdetl.Rpc_Slno In (" & BindInList(oCom, receiptslno) & ") " & _
                      "And (Receiptdetl.Opc_Slno Is Null Or Receiptdetl.Opc_Slno = '" & opcSlno & "') " & _
                      "Group By Procategory.Pcc_Desc,Procategory.Pc_Code,Nvl(Receiptdetl.Rpc_Scheme,'N'),Nvl(Receiptdetl.Rpc_Zerorate,'N') "


            ' Lab bills: gross is rate times quantity, so rate 150 with quantity 2 gives 300,
            ' which also fills Lab. UNION ALL takes its column names from the first branch and
            ' matches columns only by position. Alias spellings such as Opreciept or Pharmacy
            ' therefore don't matter, but every branch must keep the same column count and order.
            strSql += "Union All " & _
                      "Select Procategory.Pc_Code,Procategory.Pcc_Desc,Sum(0) Opreciept,Sum(Nvl(Billdetl.Pdn_Rate,0) * Nvl(Billdetl.Pdn_Qty,0)) Lab, " & _
                      "Sum(0) Pharm,Sum(0) Surgery,Sum(Nvl(Billdetl.Pdn_Rate,0) * Nvl(Billdetl.Pdn_Qty,0)) Gross,Sum(Nvl(Billdetl.Bmn_Disamt,0)) Disamt, " & _
                      "Sum(0) Refund,Sum(Nvl(Billdetl.Bmn_Deduct,0)) Deduct,Sum(Nvl(Billdetl.Rpn_Copayment,0)) Copayment, Nvl(Billdetl.Rpc_Scheme,'N') Scheme, " & _
                      "Sum(Nvl(Billdetl.Bdn_Tottaxch,0)) Taxch,Sum(Nvl(Billdetl.Bdn_Tottaxcr,0)) Taxcr, " & _
                      "Sum(Nvl(Billdetl.Bdn_Taxsplit1,0)) Taxsplit1,Sum(Nvl(Billdetl.Bdn_Taxsplit2,0)) Taxsplit2, " & _
                      "Sum(Nvl(Billdetl.Bdn_Taxsplit1ch,0)) Taxsplit1ch,Sum(Nvl(Billdetl.Bdn_Taxsplit2ch,0)) Taxsplit2ch, " & _
                      "Sum(Nvl(Billdetl.Bdn_Taxsplit1cr,0)) Taxsplit1cr,Sum(Nvl(Billdetl.Bdn_Taxsplit2cr,0)) Taxsplit2cr, " & _
                      "Nvl(Billdetl.Bdc_Zerorate,'N') ZeroRate,Sum(Nvl(Bdn_Totcessch,0)) Cessch,Sum(Nvl(Bdn_Totcesscr,0)) Cesscr " & _
                      "From Billdetl,Prodescription,Progroup,Procategory,Billmast " & _
                      "Where Billmast.Bmc_Slno =Billdetl.Bmc_Slno " & _
                      "And Billdetl.Pd_Code = Prodescription.Pd_Code " & _
                      "And Prodescription.Pg_Code = Progroup.Pg_Code " & _
                      "And Progroup.Pc_Code = Procategory.Pc_Code " & _
                      "And Billdetl.Bmc_Slno In (" & BindInList(oCom, labslno) & ") " & _
                      "And (Billdetl.Opc_Slno Is Null Or Billdetl.Opc_Slno = '" & opcSlno & "') " & _
                      "Group By Procategory.Pcc_Desc,Procategory.Pc_Code,Nvl(Billdetl.Rpc_Scheme,'N'),Nvl(Billdetl.Bdc_Zerorate,'N') "

            ' Lab refunds follow the receipt-refund pattern. They are matched by Bmc_Slno, Pd_Code
            ' and Bmc_Cnt under the same master filters. Refund is positive, while deduction,
            ' copayment, tax and cess are negated. labslno is bound a second time here.
            strSql += "Union All " & _
                      "Select Procategory.Pc_Code,Procategory.Pcc_Desc,Sum(0) Opreciept,Sum(0) Lab, " & _
                       "Sum(0) Pharm,Sum(0) Surgery,Sum(0) Gross,Sum(0) Disamt,Sum(Nvl(Refundbilldetl.Rfn_Netamt,0)) Refund, " & _
                      "Sum(Nvl(Refundbilldetl.Rpn_Rtdeduct,0)) * -1 Deduct,Sum(Nvl(Refundbilldetl.Rpn_Rtcopayment,0)) * -1 Copayment, Nvl(Billdetl.Rpc_Scheme,'N') Scheme, " & _
                      "Sum(Nvl(Refundbilldetl.Rfn_Tottaxch,0)) * -1 Taxch,Sum(Nvl(Refundbilldetl.Rfn_Tottaxcr,0)) * -1 Taxcr, " & _
                      "Sum(Nvl(Refundbilldetl.Rfn_Taxsplit1,0)) * -1 Taxsplit1,Sum(Nvl(Refundbilldetl.Rfn_Taxsplit2,0)) * -1 Taxsplit2, " & _
                      "Sum(Nvl(Refundbilldetl.Rfn_Taxsplit1ch,0)) * -1 Taxsplit1ch,Sum(Nvl(Refundbilldetl.Rfn_Taxsplit2ch,0)) * -1 Taxsplit2ch, " & _
                      "Sum(Nvl(Refundbilldetl.Rfn_Taxsplit1cr,0)) * -1 Taxsplit1cr,Sum(Nvl(Refundbilldetl.Rfn_Taxsplit2cr,0)) * -1 Taxsplit2cr, " & _
                      "Nvl(Billdetl.Bdc_Zerorate,'N') ZeroRate,Sum(Nvl(Refundbilldetl.Rfn_Totcessch,0)) * -1 Cessch, " & _
                      "Sum(Nvl(Refundbilldetl.Rfn_Totcesscr,0)) * -1 Cesscr " & _
                      "From Billdetl,Prodescription,Progroup,Procategory,Refundbillmast,Refundbilldetl " & _
                      "Where Refundbillmast.Rfc_Slno = Refundbilldetl.Rfc_Slno " & _
                      "And Refundbilldetl.Bmc_Slno = Billdetl.Bmc_Slno " & _
                      "And Billdetl.Pd_Code = Refundbilldetl.Pd_Code " & _
                      "And Billdetl.Bmc_Cnt = Refundbilldetl.Bmc_Cnt " & _
                      "And Billdetl.Pd_Code = Prodescription.Pd_Code " & _
                      "And Prodescription.Pg_Code = Progroup.Pg_Code " & _
                      "And Refundbillmast.Rfc_Cacr = 'O' " & _
                      "And Nvl(Refundbillmast.Rfc_Cancel,'N') = 'N' " & _
                      "And Refundbillmast.Roc_Slno Is Null " & _
                      "And Progroup.Pc_Code = Procategory.Pc_Code And Billdetl.Bmc_Slno In (" & BindInList(oCom, labslno) & ") " & _
                      "And (Billdetl.Opc_Slno Is Null Or Billdetl.Opc_Slno = '" & opcSlno & "') " & _
                      "Group By Procategory.Pcc_Desc,Procategory.Pc_Code,Nvl(Billdetl.Rpc_Scheme,'N'),Nvl(Billdetl.Bdc_Zerorate,'N') "



            ' Pharmacy amounts are derived from Itn_Mrp. The full-unit price depends on
            ' Itc_Purtype: 'N' uses Mrp, 'B' divides by pack and strip, and any other value
            ' divides by strip. A loose unit costs that price divided by Itn_Breakqty, and a zero
            ' or null divisor counts as 1. With 'B', Mrp 120, pack 2, strip 10 and breakqty 2,
            ' three units at 6 plus four loose at 3 give 30. Cess goes to Cessch when the master
            ' has no Sc_Code or the scheme is 'N'; otherwise it goes to Cesscr.
            strSql += "Union All " & _
                      "Select Procategory.Pc_Code Pc_Code,Procategory.Pcc_Desc Pcc_Desc,Sum (0) Opreciept,Sum (0) Lab, " & _
            "Sum(Decode(Nvl(Pbilldetl.Bdn_Qty,0) ,0,0,Decode(Pbilldetl.Itc_Purtype,'N',Pbilldetl.Itn_Mrp,'B',Pbilldetl.Itn_Mrp/ " & _
            "(Decode(Pbilldetl.Itn_Pack,0,1,Nvl(Pbilldetl.Itn_Pack,1))) / " & _
            "(Decode(Pbilldetl.Itn_Strip,0,1,Nvl(Pbilldetl.Itn_Strip,1))),  Pbilldetl.Itn_Mrp / " & _
            "(Decode(Pbilldetl.Itn_Strip,0,1,Nvl(Pbilldetl.Itn_Strip,1))) ) * (Pbilldetl.Bdn_Qty)) + " & _
            "Decode(Nvl(Pbilldetl.Bdn_Loose,0),0,0,Decode(Pbilldetl.Itc_Purtype, 'N',Pbilldetl.Itn_Mrp / " & _
            "(Decode(Meddesc.Itn_Breakqty ,0,1,Nvl(Meddesc.Itn_Breakqty ,1))) , 'B',Pbilldetl.Itn_Mrp / " & _
            "(Decode(Meddesc.Itn_Breakqty ,0,1,Nvl(Meddesc.Itn_Breakqty ,1))) / " & _
            "(Decode(Pbilldetl.Itn_Pack,0,1,Nvl(Pbilldetl.Itn_Pack,1))) / " & _
            "(Decode(Pbilldetl.Itn_Strip,0,1,Nvl(Pbilldetl.Itn_Strip,1))),Pbilldetl.Itn_Mrp / " & _
            "(Decode(Pbilldetl.Itn_Strip,0,1,Nvl(Pbilldetl.Itn_Strip,1)))/ " & _
            "(Decode(Meddesc.Itn_Breakqty ,0,1,Nvl(Meddesc.Itn_Breakqty ,1))))* Nvl(Pbilldetl.Bdn_Loose,0))) Pharm,Sum(0) Surgery, " & _
            "Sum(Decode(Nvl(Pbilldetl.Bdn_Qty,0) ,0,0,Decode(Pbilldetl.Itc_Purtype,'N',Pbilldetl.Itn_Mrp,'B',Pbilldetl.Itn_Mrp/ " & _
            "(Decode(Pbilldetl.Itn_Pack,0,1,Nvl(Pbilldetl.Itn_Pack,1))) / " & _
            "(Decode(Pbilldetl.Itn_Strip,0,1,Nvl(Pbilldetl.Itn_Strip,1))),  Pbilldetl.Itn_Mrp / " & _
            "(Decode(Pbilldetl.Itn_Strip,0,1,Nvl(Pbilldetl.Itn_Strip,1))) ) * (Pbilldetl.Bdn_Qty)) + " & _
            "Decode(Nvl(Pbilldetl.Bdn_Loose,0),0,0,Decode(Pbilldetl.Itc_Purtype, 'N',Pbilldetl.Itn_Mrp / " & _
            "(Decode(Meddesc.Itn_Breakqty ,0,1,Nvl(Meddesc.Itn_Breakqty ,1))) , 'B',Pbilldetl.Itn_Mrp / " & _
            "(Decode(Meddesc.Itn_Breakqty ,0,1,Nvl(Meddesc.Itn_Breakqty ,1))) / " & _
            "(Decode(Pbilldetl.Itn_Pack,0,1,Nvl(Pbilldetl.Itn_Pack,1))) / " & _
            "(Decode(Pbilldetl.Itn_Strip,0,1,Nvl(Pbilldetl.Itn_Strip,1))),Pbilldetl.Itn_Mrp / " & _
            "(Decode(Pbilldetl.Itn_Strip,0,1,Nvl(Pbilldetl.Itn_Strip,1)))/ " & _
            "(Decode(Meddesc.Itn_Breakqty ,0,1,Nvl(Meddesc.Itn_Breakqty ,1))))* Nvl(Pbilldetl.Bdn_Loose,0))) Gross, " & _
            "Sum(Nvl(Pbilldetl.Bmn_Disamt,0)) Disamt, Sum(0) Refund, " & _
            "Sum(0) Deduct,Sum(Nvl(Pbilldetl.Rpn_Copayment,0)) Copayment,Nvl(Pbilldetl.Rpc_Scheme,'N') Scheme, " & _
            "Sum(Nvl(Pbilldetl.Bdn_Tottaxch,0)) Taxch,Sum(Nvl(Pbilldetl.Bdn_Tottaxcr,0)) Taxcr, " & _
            "Sum(Nvl(Pbilldetl.Bdn_Sgstamt,0)) Taxsplit1,Sum(Nvl(Pbilldetl.Bdn_Cgstamt,0)) Taxsplit2, " & _
            "Sum(Nvl(Pbilldetl.Bdn_Taxsplit1ch,0)) Taxsplit1ch,Sum(Nvl(Pbilldetl.Bdn_Taxsplit2ch,0)) Taxsplit2ch, " & _
            "Sum(Nvl(Pbilldetl.Bdn_Taxsplit1cr,0)) Taxsplit1cr,Sum(Nvl(Pbilldetl.Bdn_Taxsplit2cr,0)) Taxsplit2cr, " & _
            "'N' ZeroRate, " & _
            "Sum(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',Nvl(Pbilldetl.Bmn_Cess,0),Decode(Nvl(Pbilldetl.Rpc_Scheme,'N'),'N', Nvl(Pbilldetl.Bmn_Cess,0),0))) Cessch, " & _
            "Sum(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',0,Decode(Nvl(Pbilldetl.Rpc_Scheme,'N'),'N',0, Nvl(Pbilldetl.Bmn_Cess,0)))) Cesscr " & _
            "From Pbilldetl,Meddesc,Procategory,Pbillmast " & _
            "Where Pbilldetl.It_Code = Meddesc.It_Code And Procategory.Pc_Code = (Select Opc_Medccode From VW_OPPARAM where MH_CODE='" & hoCode & "') " & _
            "And Pbillmast.Bmc_Slno = Pbilldetl.Bmc_Slno " & _
            "And Pbilldetl.Bmc_Slno In (" & BindInList(oCom, pharmslno) & ") And (Pbilldetl.Opc_Slno Is Null Or Pbilldetl.Opc_Slno = '" & opcSlno & "') " & _
            "Group By Procategory.Pcc_Desc, Procategory.Pc_Code,Nvl (Pbilldetl.Rpc_Scheme, 'N') "

            ' Medicine returns are tied to the bill line by bill, item, Itc_Docno, Itc_Doctype and
            ' Itc_Slno. Only uncancelled returns with Mrc_Cacr 'O' count. Refund is the amount
            ' less the discount, kept positive, while copayment, tax and cess are negated. The
            ' cess split reads the return line's Rpc_Scheme, but grouping uses the bill line's
            ' scheme. pharmslno is bound a second time here.
            strSql += "Union All " & _
                    "Select Procategory.Pc_Code Pc_Code,Procategory.Pcc_Desc Pcc_Desc,Sum (0) Opreciept,Sum (0) Lab, " & _
                        "Sum(0) Pharm,Sum(0) Surgery,Sum(0) Gross,Sum(0) Disamt,Sum(Nvl(Mretdetl.Mrn_Amount,0)-(Nvl(Mretdetl.Mrn_Disamt,0)))  Refund, " & _
                        "Sum(0) Deduct,Sum(Nvl(Mretdetl.Rpn_Rtcopayment,0)) *-1 Copayment,Nvl(Pbilldetl.Rpc_Scheme,'N') Scheme, " & _
                    "Sum(Nvl(Mretdetl.Mrn_Tottaxch,0)) * -1 Taxch,Sum(Nvl(Mretdetl.Mrn_Tottaxcr,0)) * -1 Taxcr, " & _
                    "Sum(Nvl(Mretdetl.Mrn_Sgstamt,0)) * -1 Taxsplit1,Sum(Nvl(Mretdetl.Mrn_Cgstamt,0)) * -1 Taxsplit2, " & _
                    "Sum(Nvl(Mretdetl.Mrn_Taxsplit1ch,0)) * -1 Taxsplit1ch,Sum(Nvl(Mretdetl.Mrn_Taxsplit2ch,0)) * -1 Taxsplit2ch, " & _
                    "Sum(Nvl(Mretdetl.Mrn_Taxsplit1cr,0)) * -1 Taxsplit1cr,Sum(Nvl(Mretdetl.Mrn_Taxsplit2cr,0)) * -1 Taxsplit2cr, " & _
                    "'N' ZeroRate, " & _
                    "Sum(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',Nvl(Mretdetl.Mrn_Cess,0),Decode(Nvl(Mretdetl.Rpc_Scheme,'N'),'N', Nvl(Mretdetl.Mrn_Cess,0),0))) * -1 Cessch, " & _
                    "Sum(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',0,Decode(Nvl(Mretdetl.Rpc_Scheme,'N'),'N',0, Nvl(Mretdetl.Mrn_Cess,0)))) * -1 Cesscr " & _
                    "From Pbilldetl,Procategory,Mretdetl,Mretmast,Pbillmast " & _
                    "Where Pbilldetl.Bmc_Slno = Mretdetl.Bmc_Slno And Pbilldetl.It_Code = Mretdetl.It_Code " & _
                    "And Pbilldetl.Itc_Docno = Mretdetl.Itc_Docno And Pbilldetl.Itc_Doctype = Mretdetl.Itc_Doctype " & _
                    "And Pbilldetl.Itc_Slno = Mretdetl.Itc_Slno And Mretdetl.Mrc_Slno = Mretmast.Mrc_Slno " & _
                    "And Pbillmast.Bmc_Slno = Pbilldetl.Bmc_Slno And Mretmast.Mrc_Cacr = 'O' And Nvl(Mretmast.Mrc_Cancel,'N') = 'N' " & _
                    "And Procategory.Pc_Code = (Select Opc_Medccode From VW_OPPARAM where MH_CODE='" & hoCode & "') " & _
                    "And Pbilldetl.Bmc_Slno In (" & BindInList(oCom, pharmslno) & ") And (Pbilldetl.Opc_Slno Is Null Or Pbilldetl.Opc_Slno = '" & opcSlno & "') " & _
                    "Group By Procategory.Pcc_Desc, Procategory.Pc_Code,Nvl (Pbilldetl.Rpc_Scheme, 'N') "

            ' Operation charges take their category from vw_Opparam.Opc_Oper, using the view row
            ' whose mh_code equals the surgery's PTC_MHCODE. Cancelled surgeries are skipped, and
            ' opcSlno is compared against Operation_Opslno.
            strSql += "Union All " & _
                      "Select Procategory.Pc_Code,Procategory.Pcc_Desc,Sum(0) Opreceipt,Sum(0) Lab,Sum(0) Pharmacy, " & _
                      "Sum(Nvl(Srn_Operation,0)) Surgery, Sum(Nvl(Srn_Operation,0)) Gross,Sum(Nvl(Patsurgery.Srn_Operdis,0)) Disamt, " & _
                      "Sum(0) Refund,Sum(0) Deduct,Sum(Nvl(Srn_Opercopayamt,0)) Copayment,Nvl(Srn_Operscheme,'N') Scheme, " & _
                      "Sum(Nvl(Srn_Opertottaxch,0)) Taxch,Sum(Nvl(Srn_Opertottaxcr,0)) Taxcr, " & _
                      "Sum(Nvl(Patsurgery.Srn_Opertaxsplit1,0)) Taxsplit1,Sum(Nvl(Patsurgery.Srn_Opertaxsplit2,0)) Taxsplit2, " & _
                      "Sum(Nvl(Patsurgery.Srn_Opertaxsplit1ch,0)) Taxsplit1ch,Sum(Nvl(Patsurgery.Srn_Opertaxsplit2ch,0)) Taxsplit2ch, " & _
                      "Sum(Nvl(Patsurgery.Srn_Opertaxsplit1cr,0)) Taxsplit1cr,Sum(Nvl(Patsurgery.Srn_Opertaxsplit2cr,0)) Taxsplit2cr, " & _
                      "'N' ZeroRate,0 Cessch,0 Cesscr From Patsurgery,Procategory,vw_Opparam " & _
                      "Where vw_Opparam.Opc_Oper = Procategory.Pc_Code And Nvl(Patsurgery.Src_Cancel,'N') = 'N' And Sr_Slno In (" & BindInList(oCom, surgslno) & ") " & _
                       "And (Patsurgery.Operation_Opslno Is Null Or Patsurgery.Operation_Opslno = '" & opcSlno & "')  And Patsurgery.PTC_MHCODE=vw_opparam.mh_code" & _
                      " Group By Procategory.Pcc_Desc,Procategory.Pc_Code,Nvl(Srn_Operscheme,'N') "

            ' Theater charges read the same Patsurgery rows but use the Srn_Theater amounts,
            ' Opc_Ther and Theater_Opslno. One surgery therefore adds to two categories, or to one
            ' merged row when Opc_Oper equals Opc_Ther.
            strSql += "Union All " & _
                      "Select Procategory.Pc_Code,Procategory.Pcc_Desc,Sum(0) Opreceipt,Sum(0) Lab,Sum(0) Pharmacy, " & _
                      "Sum(Nvl(Srn_Theater,0)) Surgery, Sum(Nvl(Srn_Theater,0)) Gross,Sum(Nvl(Patsurgery.Srn_Theardis,0)) Disamt, " & _
                      "Sum(0) Refund,Sum(0) Deduct,Sum(Nvl(Srn_Thercopayamt,0)) Copayment,Nvl(Srn_Therscheme,'N') Scheme, " & _
                      "Sum(Nvl(Srn_Theattottaxch,0)) Taxch,Sum(Nvl(Srn_Theattottaxcr,0)) Taxcr, " & _
                      "Sum(Nvl(Patsurgery.Srn_Theattaxsplit1,0)) Taxsplit1,Sum(Nvl(Patsurgery.Srn_Theattaxsplit2,0)) Taxsplit2, " & _
                      "Sum(Nvl(Patsurgery.Srn_Theattaxsplit1ch,0)) Taxsplit1ch,Sum(Nvl(Patsurgery.Srn_Theattaxsplit2ch,0)) Taxsplit2ch, " & _
                      "Sum(Nvl(Patsurgery.Srn_Theattaxsplit1cr,0)) Taxsplit1cr,Sum(Nvl(Patsurgery.Srn_Theattaxsplit2cr,0)) Taxsplit2cr, " & _
                      "'N' ZeroRate,0 Cessch,0 Cesscr From Patsurgery,Procategory,vw_Opparam " & _
                      "Where vw_Opparam.Opc_Ther = Procategory.Pc_Code And Nvl(Patsurgery.Src_Cancel,'N') = 'N' And Sr_Slno In (" & BindInList(oCom, surgslno) & ") " & _
                       "And (Patsurgery.Theater_Opslno Is Null Or Patsurgery.Theater_Opslno = '" & opcSlno & "')  And Patsurgery.PTC_MHCODE=vw_opparam.mh_code" & _
                      " Group By Procategory.Pcc_Desc,Procategory.Pc_Code,Nvl(Srn_Therscheme,'N') "


            ' Surgery detail lines carry their own Pc_Code, so no product lookup is needed here.
            strSql += "Union All " & _
                      "Select Procategory.Pc_Code,Procategory.Pcc_Desc,Sum(0) Opreceipt,Sum(0) Lab,Sum(0) Pharmacy, " & _
                      "Sum(Nvl(Srn_Amount,0)) Surgery, Sum(Nvl(Srn_Amount,0)) Gross,Sum(Nvl(Patsurdetl.Srn_Discount,0)) Disamt, " & _
                      "Sum(0) Refund,Sum(0) Deduct,Sum(Nvl(Rpn_Copayment,0)) Copayment,Nvl(Rpc_Scheme,'N') Scheme, " & _
                      "Sum(Nvl(Patsurdetl.Psn_Tottaxch,0)) Taxch,Sum(Nvl(Patsurdetl.Psn_Tottaxcr,0)) Taxcr, " & _
                      "Sum(Nvl(Patsurdetl.Psn_Tottaxsplit1,0)) Taxsplit1,Sum(Nvl(Patsurdetl.Psn_Tottaxsplit2,0)) Taxsplit2, " & _
                      "Sum(Nvl(Patsurdetl.Psn_Taxsplit1ch,0)) Taxsplit1ch,Sum(Nvl(Patsurdetl.Psn_Taxsplit2ch,0)) Taxsplit2ch, " & _
                      "Sum(Nvl(Patsurdetl.Psn_Taxsplit1cr,0)) Taxsplit1cr,Sum(Nvl(Patsurdetl.Psn_Taxsplit2cr,0)) Taxsplit2cr, " & _
                      "'N' ZeroRate,0 Cessch,0 Cesscr From Patsurdetl,Procategory " & _
                      "Where Patsurdetl.Pc_Code = Procategory.Pc_Code And Nvl(Patsurdetl.Src_Cancel,'N') = 'N' And Sr_Slno In (" & BindInList(oCom, surgslno) & ") " & _
                      "And (Patsurdetl.Opc_Slno Is Null Or Patsurdetl.Opc_Slno = '" & opcSlno & "') " & _
                      "Group By Procategory.Pcc_Desc,Procategory.Pc_Code,Nvl(Rpc_Scheme,'N') "

            ' Other surgery items reach a category through Prodescription and Progroup. Gross adds
            ' the discount back onto Pdn_Amount, so an amount of 900 with a discount of 100 gives
            ' gross 1000 and net 900. The closing HAVING drops any group whose gross sum is not
            ' positive, such as a refund-only category, unless its zero-rate flag is 'Y'.
            strSql += "Union All " & _
                      "Select Procategory.Pc_Code,Procategory.Pcc_Desc,Sum(0) Opreceipt,Sum(0) Lab,Sum(0) Pharmacy, " & _
                      "Sum(Nvl(Patsurother.Pdn_Amount,0) + Nvl(Patsurother.Srn_Discount,0)) Surgery, Sum(Nvl(Patsurother.Pdn_Amount,0) + Nvl(Patsurother.Srn_Discount,0)) Gross,Sum(Nvl(Patsurother.Srn_Discount,0)) Disamt, " & _
                      "Sum(0) Refund,Sum(0) Deduct,Sum(Nvl(Rpn_Copayment,0)) Copayment,Nvl(Rpc_Scheme,'N') Scheme, " & _
                      "Sum(Nvl(Patsurother.Psn_Tottaxch,0)) Taxch,Sum(Nvl(Patsurother.Psn_Tottaxcr,0)) Taxcr, " & _
                      "Sum(Nvl(Patsurother.Psn_Taxsplit1,0)) Taxsplit1,Sum(Nvl(Patsurother.Psn_Taxsplit2,0)) Taxsplit2, " & _
                      "Sum(Nvl(Patsurother.Psn_Taxsplit1ch,0)) Taxsplit1ch,Sum(Nvl(Patsurother.Psn_Taxsplit2ch,0)) Taxsplit2ch, " & _
                      "Sum(Nvl(Patsurother.Psn_Taxsplit1cr,0)) Taxsplit1cr,Sum(Nvl(Patsurother.Psn_Taxsplit2cr,0)) Taxsplit2cr, " & _
                      "'N' ZeroRate,0 Cessch,0 Cesscr From Patsurother,Procategory,Prodescription,Progroup " & _
                      "Where Patsurother.Pd_Code = Prodescription.Pd_Code And Prodescription.Pg_Code = Progroup.Pg_Code " & _
                      "And Progroup.Pc_Code = Procategory.Pc_Code And Nvl(Patsurother.Src_Cancel,'N') = 'N' And Sr_Slno In (" & BindInList(oCom, surgslno) & ") " & _
                      "And (Patsurother.Opc_Slno Is Null Or Patsurother.Opc_Slno = '" & opcSlno & "') " & _
                      "Group By Procategory.Pcc_Desc,Procategory.Pc_Code,Nvl(Rpc_Scheme,'N') " & _
                      ") A " & _
                      "Group By Pc_Code,Pcc_Desc,Scheme,Zerorate Having Sum(Gross) > 0 Or Zerorate = 'Y' Order By Pcc_Desc"

            ' OleDb binds "?" markers by position. The SQL was concatenated left to right, so
            ' BindInList added the parameters in the same order as their markers.
            oCom.CommandText = strSql
            ' Using closes the reader right after Load, before the Finally disposes the command
            ' and connection.
            Using oDR As System.Data.OleDb.OleDbDataReader = oCom.ExecuteReader
                oDataTable.Load(oDR)
            End Using
            ReturnValue = oDataTable

        Catch ex As Exception
            ' Logs the class and method names, the exception message and the request RawUrl. The
            ' exception is not rethrown, so the caller sees only Nothing.
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ReturnValue = Nothing
        Finally
            ' Runs on success and on failure, so the opened connection is released even when the
            ' query throws.
            oCom.Dispose()
            oconnection.Dispose()
        End Try

        Return ReturnValue
    End Function

    ''' <summary>
    ''' Adds one parameter per list item to cmd, naming it p plus the current parameter count so
    ''' names stay distinct across repeated calls. Quoted items are unwrapped and doubled quotes
    ''' collapsed, so lists already formatted for an IN clause also work. For example, "'A1',
    ''' 'B''2',C3" on an empty command adds p0=A1, p1=B'2 and p2=C3, and returns "?,?,?".
    ''' </summary>
    Private Shared Function BindInList(ByVal cmd As OleDbCommand, ByVal list As String) As String
        ' A null, empty or blank list adds no parameters and returns an empty string.
        If list Is Nothing OrElse list.Trim().Length = 0 Then Return ""
        Dim marks As New List(Of String)
        ' Splits on commas only, so a comma inside a quoted item still divides it. An empty entry
        ' becomes an empty-string parameter, and duplicate values are each bound separately.
        For Each item As String In list.Split(","c)
            Dim value As String = item.Trim()
            ' The length check stops a lone quote from counting as both the opening and the
            ' closing quote.
            If value.Length >= 2 AndAlso value.StartsWith("'") AndAlso value.EndsWith("'") Then
                value = value.Substring(1, value.Length - 2).Replace("''", "'")
            End If
            ' With lists bound 2, 2, 2 and 4 times, two receipts plus one lab, pharmacy and
            ' surgery document give 12 parameters, p0 to p11.
            cmd.Parameters.AddWithValue("p" & cmd.Parameters.Count.ToString(), value)
            marks.Add("?")
        Next
        ' The markers are comma-joined so they fit directly between the IN parentheses.
        Return String.Join(",", marks.ToArray())
    End Function

#End Region


End Class
