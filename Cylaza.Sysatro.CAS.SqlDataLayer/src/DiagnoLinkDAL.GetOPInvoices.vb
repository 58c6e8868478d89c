' Builds one Oracle SQL query (Nvl, Decode and (+) outer joins) listing the item lines of a single
' bill serial, runs it over OleDb and returns the rows as a DataTable. BillMode chooses the
' tables: PBL, BIL and OPR each read one kind of bill, while OPC unions every source linked to one
' Opbillmast record. Each source row is split into Gross, Discount, a patient share (Ptpay) and a
' payer share (Claim). Return and refund rows are multiplied by -1 so that a GROUP BY nets them
' against their sales. The connection lives only for the call, and any exception is logged and
' yields Nothing.
Imports System.Data.OleDb
Imports System.Web

Partial Public Class DiagnoLinkDAL

#Region "GetOPInvoices"
    ''' <summary>
    ''' Returns the lines for the bill whose serial is ModuleNo. BillMode decides which column it is
    ''' matched against: Pbillmast.Bmc_Slno for PBL, Billmast.Bmc_Slno for BIL, Receiptmast.Rpc_Slno
    ''' for OPR and Opbillmast.Opc_Slno for OPC. BillMode is compared case-sensitively with those
    ''' four exact codes; any other value leaves the SQL empty, the command fails and the method
    ''' returns Nothing. The result's columns differ by mode, so callers must read them by name for
    ''' the mode they asked for.
    ''' </summary>
    Public Function GetOPInvoices(ByVal ModuleNo As String, ByVal BillMode As String) As DataTable
        ' Filled by dt.Load only after the query succeeds; on failure it is dropped and Nothing is
        ' returned instead.
        Dim dt As New DataTable
        ' Used twice: for the connection string before the query and for writing the error log in
        ' Catch.
        Dim objappset As New AppSettings
        ' The command and connection are created outside Try so that Finally can dispose both
        ' whether the open or the query fails or not.
        Dim oledbcmd As New OleDbCommand
        Dim oledbcon As New OleDbConnection
        ' Each mode block below assigns this afresh; if no block matches it stays empty.
        Dim strsql As String = ""

        Try
            ' Opening inside Try means a bad connection string or an unreachable server is logged
            ' and turns into Nothing rather than reaching the caller.
            oledbcon.ConnectionString = objappset.GetConnectionString()
            oledbcon.Open()
            ' The command carries no parameters; every value reaches the database as text pasted
            ' into strsql.
            oledbcmd.Connection = oledbcon

            ' Doubling each single quote keeps the value inside the quoted SQL literal it is
            ' pasted into: a serial typed as AB'1 becomes AB''1, which Oracle reads back as AB'1.
            Dim strModuleNo As String = Replace(ModuleNo, "'", "''")
            ' hoCode comes from the current web session, so this method needs HttpContext.Current;
            ' the same escaped value is pasted into every MH_CODE filter below, twice per filter.
            Dim strHoCode As String = Replace(CStr(HttpContext.Current.Session("hoCode")), "'", "''")

            ' The four If blocks are separate tests rather than ElseIf, which works because
            ' BillMode can equal only one code; each block starts strsql with = so nothing from
            ' another mode carries over.
            If BillMode = "PBL" Then
                ' PBL: the outer query sums the sale and return rows of the inner union per item.
                ' OPCEILING and op_no are computed inside but not selected here, so they do not
                ' appear in this mode's result.
                strsql = "Select Type, Slno, InvDate, "
                ' Copayper is summed rather than grouped, so two rows in one group add their
                ' percentages, and return rows add 0 to it.
                strsql &= " Cptcode, Itemdesc, InternalCode,  " & _
                " sum(Qty) Qty,  sum(Loose) Loose, sum(Gross) Gross, " & _
                " sum(Discount) Discount, sum(Deduct) Deduct, sum(Copayper) Copayper, " & _
                " sum(Ptpay) Ptpay, " & _
                " sum(Claim) Claim , sum(TopupAmt) TopupAmt, " & _
                " sum(Copayment) Copayment "
                ' Gross is Bdn_Amount plus Bmn_Disamt (90 and 10 give 100), while Ptpay and Claim
                ' split Bdn_Amount. When Bmc_Cacr is 'R' and Sc_Code is set, scheme 'N' puts the
                ' amount plus BDN_TOTTAXCH on Ptpay and only BDN_TOTTAXCR on Claim; another scheme
                ' gives Ptpay Rpn_Copayment plus BDN_TOTTAXCH and Claim the amount less copayment
                ' plus BDN_TOTTAXCR. A null Sc_Code gives Ptpay 0 and Claim the amount plus
                ' BDN_TOTTAXCR. Example: amount 200, copayment 40, scheme 'Y', taxes 2 and 8 give
                ' Ptpay 42 and Claim 168.
                strsql &= " , ACTIVITYID  " & _
                "from ( Select  'PBL' Type,Pbilldetl.bm_no op_no,Pbilldetl.Bmc_Slno Slno,Pbilldetl.Bmd_Date InvDate,0 OPCEILING, " & _
                "Meddesc.Itc_Drgcode Cptcode,Meddesc.Itc_Desc Itemdesc,Meddesc.Itc_Alias InternalCode,  " & _
                "Nvl(Bdn_Qty,0) Qty, Nvl(Bdn_Loose,0) Loose,Nvl(Pbilldetl.Bdn_Amount,0)+Nvl(Pbilldetl.Bmn_Disamt,0) Gross, " & _
                "Nvl(Pbilldetl.Bmn_Disamt,0) Discount,0 Deduct,Nvl(RPN_COPAYMENTPER,0) Copayper, " & _
                "Decode(Pbillmast.Bmc_Cacr,'R',(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',0,  " & _
                "Decode(Nvl(Pbilldetl.Rpc_Scheme,'N'),'N',  " & _
                "(Nvl(Pbilldetl.Bdn_Amount,0)),(Nvl(Pbilldetl.Rpn_Copayment,0))) + nvl(Pbilldetl.BDN_TOTTAXCH,0))),Decode(Nvl(Pbilldetl.Rpc_Scheme,'N'),'N',  (Nvl(Pbilldetl.Bdn_Amount,0)))) Ptpay, " & _
                "Decode(Pbillmast.Bmc_Cacr,'R',(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',Nvl(Pbilldetl.Bdn_Amount,0),  " & _
                "Decode(Nvl(Pbilldetl.Rpc_Scheme,'N'),'N',0,  " & _
                "(Nvl(Pbilldetl.Bdn_Amount,0))-(Nvl(Pbilldetl.Rpn_Copayment,0)))) + nvl(Pbilldetl.BDN_TOTTAXCR,0)),0) Claim ,Nvl(Pbillmast.bmn_copayded_credit,0) TopupAmt, " & _
                " Nvl(Pbilldetl.Rpn_Copayment,0) Copayment"
                ' When Bmc_Cacr is not 'R', Claim is 0 and Ptpay is Bdn_Amount for scheme 'N'; for
                ' any other scheme that Decode has no default and yields NULL, which SUM then
                ' skips. All joins are inner, so a line drops out when its item has no Meddesc row
                ' or its header's Do_Code has no Doctor row. Nvl(...,'N') = 'N' treats a null
                ' cancel flag as not cancelled, and both header and line must pass.
                strsql &= " ,Pbilldetl.BDC_ACTIVITYID ACTIVITYID  " & _
                " From Pbillmast,Pbilldetl,Meddesc,Doctor  " & _
                "Where Pbillmast.Bmc_Slno = Pbilldetl.Bmc_Slno  " & _
                "And Pbillmast.Do_Code = Doctor.Do_Code  " & _
                "And Pbilldetl.It_Code = Meddesc.It_Code  " & _
                "And Nvl(Pbillmast.Bmc_Cancel,'N') = 'N'  " & _
                "And Nvl(Pbilldetl.Bdc_Cancel,'N') = 'N'  "

                ' nvl(MH_CODE, hoCode) = hoCode keeps a row whose MH_CODE equals hoCode or is
                ' null: with hoCode H1, rows marked H1 or unmarked stay and rows marked H2 drop.
                ' In this sale branch the test is on Pbilldetl, the line table.
                strsql &= "And Pbillmast.Bmc_Slno = '" & strModuleNo & "' " & _
                " AND nvl(Pbilldetl.MH_CODE,'" & strHoCode & "') = '" & strHoCode & "'"

                ' Returns come from Mretdetl, matched to the sold line on Bmc_Slno, It_Code,
                ' Itc_Docno, Itc_Doctype and Itc_Slno. Quantities and amounts are multiplied by -1
                ' while Slno and InvDate come from the sale, so a return falls into its sale's
                ' group and nets against it: selling 3 and returning 1 gives Qty 2. Return Gross
                ' is Mrn_Amount alone, while Ptpay and Claim work on Mrn_Amount less Mrn_Disamt;
                ' 50 and 5 give Gross -50 and, for scheme 'N' with Sc_Code set and no tax, Ptpay
                ' -45.
                strsql &= "Union All  " & _
                "Select  'PBL' Type,Pbilldetl.bm_no Op_No, " & _
                "Pbillmast.Bmc_Slno Slno,Pbilldetl.Bmd_Date Invdate, NVL(Patinsurance.OP_MAXCEILING,0) OPCEILING, " & _
                "Meddesc.Itc_Drgcode Cptcode,Meddesc.Itc_Desc Itemdesc,Meddesc.Itc_Alias InternalCode,Nvl(Mretdetl.Mrn_Qty,0) * -1 Qty,Nvl(Mrn_Loose,0) * -1 Loose, " & _
                "Nvl(Mretdetl.Mrn_Amount,0) * -1 Gross,Nvl(Mrn_Disamt,0) * -1 Discount,0 Deduct,0 Copayper, " & _
                "Decode(Pbillmast.Bmc_Cacr,'R',  " & _
                "(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',0,Decode(Nvl(Mretdetl.Rpc_Scheme,'N'),'N',(Nvl(Mretdetl.Mrn_Amount,0)-Nvl(Mrn_Disamt,0)),  " & _
                "(Nvl(Mretdetl.Rpn_Rtcopayment,0))) +  nvl(Mretdetl.MRN_TOTTAXCH,0))),Decode(Nvl(Mretdetl.Rpc_Scheme,'N'),'N',(Nvl(Mretdetl.Mrn_Amount,0)-Nvl(Mrn_Disamt,0)))) * -1 Ptpay, " & _
                "Decode(Pbillmast.Bmc_Cacr,'R',  " & _
                "(Decode(Nvl(Pbillmast.Sc_Code,'-'),'-',Nvl(Mretdetl.Mrn_Amount,0)-  " & _
                "Nvl(Mrn_Disamt,0),Decode(Nvl(Mretdetl.Rpc_Scheme,'N'),'N',0,(Nvl(Mretdetl.Mrn_Amount,0)-Nvl(Mrn_Disamt,0))-  " & _
                "(Nvl(Mretdetl.Rpn_Rtcopayment,0)))) +  nvl(Mretdetl.MRN_TOTTAXCR,0)),0) * -1 Claim,0 TopupAmt,  " & _
                "Nvl(Mretdetl.Rpn_Rtcopayment,0) * -1 Copayment, " & _
                " Pbilldetl.BDC_ACTIVITYID ACTIVITYID  " & _
                "From Pbillmast,Pbilldetl,Mretdetl,Doctor,Meddesc,Patinsurance  " & _
                "Where  Pbilldetl.Bmc_Slno = Mretdetl.Bmc_Slno  " & _
                "And Pbilldetl.Bmc_Slno = Pbillmast.Bmc_Slno And Pbilldetl.It_Code = Mretdetl.It_Code  " & _
                "And Pbilldetl.Itc_Docno = Mretdetl.Itc_Docno And Pbilldetl.Itc_Doctype = Mretdetl.Itc_Doctype  " & _
                "And Pbilldetl.Itc_Slno = Mretdetl.Itc_Slno And Pbillmast.Do_Code = Doctor.Do_Code  " & _
                "And Mretdetl.It_Code = Meddesc.It_Code   " & _
                "And Nvl(Pbillmast.Bmc_Cancel,'N') = 'N'   " & _
                " And Nvl(Mretdetl.Mrc_Cancel,'N') = 'N'  "

                ' This branch tests Pbillmast.MH_CODE rather than Pbilldetl. The (+) marks make
                ' Patinsurance an outer join on PT_NO and INS_SLNO, so a bill with no matching
                ' insurance row is kept and its OPCEILING falls back to 0. The closing parenthesis
                ' ends the inner union, and the GROUP BY lists every column of the outer select
                ' that is not summed.
                strsql &= "And Pbillmast.Bmc_Slno =  '" & strModuleNo & "'" & _
                " AND nvl(Pbillmast.MH_CODE,'" & strHoCode & "') = '" & strHoCode & "' " & _
                "And Pbillmast.PT_NO = Patinsurance.PT_NO(+) " & _
                "And Pbillmast.INS_SLNO= Patinsurance.INS_SLNO(+)  " & _
                ") Group by Type, Slno, InvDate, " & _
                " Cptcode, Itemdesc, InternalCode,  " & _
                " ACTIVITYID  "

            End If

            ' BIL: unlike PBL, Copayper is a grouping key rather than a sum. Refund rows carry
            ' Copayper 0, so a refund lands in its own output row unless the sale line's Copayper
            ' is also 0: a sale at 10 and its refund give two rows, one positive and one negative.
            If BillMode = "BIL" Then
                strsql = "Select Type, Slno, InvDate, "
                strsql &= " Cptcode, Itemdesc, InternalCode,  " & _
                " sum(Qty) Qty, sum(Loose) Loose,sum( Gross) Gross, " & _
                "sum(Discount) Discount,sum(Deduct) Deduct, Copayper, " & _
                "sum(Copayment) Copayment,"
                ' op_no (Billdetl.bm_no) is also a grouping key, so lines of one bill serial with
                ' different bm_no values stay in separate rows.
                strsql &= "sum(Ptpay) Ptpay, " & _
                "sum(Claim) Claim, op_no, sum(TopupAmt) TopupAmt " & _
                " , ACTIVITYID  from ("
                ' Sale lines come from Billdetl with Loose fixed at 0. Gross is Bmn_Netamt plus
                ' BMN_DISAMT, the net amount with its discount added back: net 450 and discount 50
                ' give Gross 500.
                strsql &= " Select  'BIL' Type,Billdetl.Bmc_Slno Slno,Billdetl.Bmd_Date InvDate,0 OPCEILING, " & _
                "Prodescription.Cpt_Code Cptcode,Prodescription.PDC_DESC Itemdesc,Prodescription.pdc_Alias InternalCode,  " & _
                "Nvl(Pdn_Qty,0) Qty,0 Loose,Nvl(Billdetl.Bmn_Netamt,0)+ Nvl(Billdetl.BMN_DISAMT,0) Gross, " & _
                "Nvl(Billdetl.BMN_DISAMT,0) Discount,Nvl(Billdetl.Bmn_Deduct,0)Deduct,Nvl(RPN_COPAYMENTPER,0) Copayper, " & _
                "Nvl(Billdetl.Rpn_Copayment,0)  Copayment,"

                ' Same Decode split as PBL, but Bmn_Deduct sits on the patient side: when Bmc_Cacr
                ' is 'R', Sc_Code is set and the scheme is not 'N', Ptpay is Deduct plus Copayment
                ' plus BDN_TOTTAXCH and Claim is Netamt less both plus BDN_TOTTAXCR. Example:
                ' Netamt 500, Deduct 50, Copayment 45 and no tax give Ptpay 95 and Claim 405,
                ' which add back to 500.
                strsql &= "Decode(Billmast.Bmc_Cacr,'R',(Decode(Nvl(Billmast.Sc_Code,'-'),'-',0,Decode(Nvl(Billdetl.Rpc_Scheme,'N'),'N',  " & _
                "(Nvl(Billdetl.Bmn_Netamt,0)),(Nvl(Billdetl.Bmn_Deduct,0))+(Nvl(Billdetl.Rpn_Copayment,0)))+ nvl(Billdetl.BDN_TOTTAXCH,0))),Decode(Nvl(Billdetl.Rpc_Scheme,'N'),'N',(Nvl(Billdetl.Bmn_Netamt,0)))) Ptpay, " & _
                "Decode(Billmast.Bmc_Cacr,'R',(Decode(Nvl(Billmast.Sc_Code,'-'),'-',Nvl(Billdetl.Bmn_Netamt,0),Decode(Nvl(Billdetl.Rpc_Scheme,'N'),'N',0,  " & _
                "(Nvl(Billdetl.Bmn_Netamt,0))-(Nvl(Billdetl.Bmn_Deduct,0))-(Nvl(Billdetl.Rpn_Copayment,0))))+ nvl(Billdetl.BDN_TOTTAXCR,0)),0) Claim,billdetl.bm_no as op_no,0 TopupAmt " & _
                " ,Billdetl.BDC_ACTIVITYID ACTIVITYID  " & _
                "From Billmast,Billdetl,Prodescription,Doctor  " & _
                "Where Billmast.Bmc_Slno = Billdetl.Bmc_Slno  " & _
                "And Billdetl.Pd_Code = Prodescription.Pd_Code  " & _
                "And Decode(Nvl(Billmast.Pk_Code,'N'),'N',Billmast.Do_Code,Billdetl.Bmc_Do_Code) = Doctor.Do_Code  " & _
                "And Nvl(Billmast.Bmc_Cancel,'N') = 'N'  " & _
                "And Nvl(Billdetl.Bmc_Cancel,'N') = 'N'  "

                ' The doctor test just above uses Billdetl.Bmc_Do_Code when Billmast.Pk_Code is
                ' set and Billmast.Do_Code when it is null, so a line whose chosen doctor code has
                ' no Doctor row is dropped. The MH_CODE test is on Billdetl, as in the refund
                ' branch below.
                strsql &= "And Billmast.Bmc_Slno =  '" & strModuleNo & "'" & _
                " AND nvl(Billdetl.MH_CODE,'" & strHoCode & "') = '" & strHoCode & "' "

                ' Refunds come from Refundbilldetl linked to the billed line by Bmc_Slno and
                ' Bmc_Cnt, and to their header through Rfc_Slno. Quantities and amounts are
                ' negated while Slno, InvDate and op_no are the original bill's, so a refund
                ' groups with its sale when the other keys also match. Gross is Rfn_Netamt plus
                ' Rfn_Disamt, mirroring the sale branch.
                strsql &= " Union all " & _
                " Select  'BIL' Type,Billdetl.Bmc_Slno Slno,Billdetl.Bmd_Date InvDate,0 OPCEILING, " & _
                "Prodescription.Cpt_Code Cptcode,Prodescription.PDC_DESC Itemdesc,Prodescription.pdc_Alias InternalCode,  " & _
                "Nvl(RFN_QTY,0) * -1 Qty,0 Loose,(Nvl(Refundbilldetl.Rfn_Netamt,0) + Nvl(Refundbilldetl.Rfn_Disamt,0)) * -1 Gross, " & _
                "Nvl(Refundbilldetl.Rfn_Disamt,0) * -1 Discount,Nvl(Refundbilldetl.Rpn_Rtdeduct,0) * -1 Deduct,0 Copayper, " & _
                "Nvl(Refundbilldetl.Rpn_Rtcopayment,0) * -1 Copayment,"

                ' Rpn_Rtdeduct and Rpn_Rtcopayment take the places of Deduct and Copayment, and
                ' the whole result is multiplied by -1: refunding net 100 with deduct 10 and
                ' copayment 10, Bmc_Cacr 'R', Sc_Code set, a non-'N' scheme and no tax gives Ptpay
                ' -20 and Claim -80.
                strsql &= "Decode(Billmast.Bmc_Cacr,'R',  " & _
                "(Decode(Nvl(Billmast.Sc_Code,'-'),'-',0,  " & _
                "Decode(Nvl(Refundbilldetl.Rpc_Scheme,'N'),'N',(Nvl(Refundbilldetl.Rfn_Netamt,0)),(Nvl(Refundbilldetl.Rpn_Rtdeduct,0))+  " & _
                "(Nvl(Refundbilldetl.Rpn_Rtcopayment,0)))+ nvl(Refundbilldetl.RFN_TOTTAXCH,0))),Decode(Nvl(Refundbilldetl.Rpc_Scheme,'N'),'N',(Nvl(Refundbilldetl.Rfn_Netamt,0)))) * -1 Ptpay,  " & _
                "Decode(Billmast.Bmc_Cacr,'R',  " & _
                "(Decode(Nvl(Billmast.Sc_Code,'-'),'-',Nvl(Refundbilldetl.Rfn_Netamt,0),  " & _
                "Decode(Nvl(Refundbilldetl.Rpc_Scheme,'N'),'N',0,(Nvl(Refundbilldetl.Rfn_Netamt,0))-(Nvl(Refundbilldetl.Rpn_Rtdeduct,0))-  " & _
                "(Nvl(Refundbilldetl.Rpn_Rtcopayment,0))))+ nvl(Refundbilldetl.RFN_TOTTAXCR,0)),0) * -1 Claim,billdetl.bm_no as op_no,0 TopupAmt " & _
                " ,Billdetl.BDC_ACTIVITYID ACTIVITYID  " & _
                "From Billmast,Billdetl,Prodescription,Doctor,Refundbillmast,Refundbilldetl  " & _
                "Where Billmast.Bmc_Slno = Billdetl.Bmc_Slno  " & _
                "And Billdetl.Pd_Code = Prodescription.Pd_Code  " & _
                "And Decode(Nvl(Billmast.Pk_Code,'N'),'N',Billmast.Do_Code,Billdetl.Bmc_Do_Code) = Doctor.Do_Code  " & _
                "And Nvl(Billmast.Bmc_Cancel,'N') = 'N'  " & _
                "And Nvl(Billdetl.Bmc_Cancel,'N') = 'N'  " & _
                "And Refundbilldetl.Bmc_Cnt = Billdetl.Bmc_Cnt  " & _
                "And Refundbillmast.Rfc_Slno = Refundbilldetl.Rfc_Slno "
                ' A cancelled refund header removes the refund row, and the refund line's own
                ' Pd_Code must also match the Prodescription row joined to the billed line.
                strsql &= "And Refundbilldetl.Pd_Code = Prodescription.Pd_Code  " & _
                "And Nvl(Refundbillmast.Rfc_Cancel,'N') = 'N' " & _
                "And Refundbilldetl.Bmc_Slno = Billdetl.Bmc_Slno And Refundbilldetl.Bmc_Cnt = Billdetl.Bmc_Cnt "

                ' Same serial and MH_CODE tests as the sale branch; each half of the union needs
                ' its own copy because they share no WHERE clause.
                strsql &= "And Billmast.Bmc_Slno =  '" & strModuleNo & "'" & _
                " AND nvl(Billdetl.MH_CODE,'" & strHoCode & "') = '" & strHoCode & "' "

                ' Closes the inner union; Copayper and op_no join the item columns as grouping
                ' keys.
                strsql &= " ) Group by Type, Slno, InvDate, " & _
                " Cptcode, Itemdesc, InternalCode,Copayper,  " & _
                " op_no, ACTIVITYID "

            End If

            ' OPR: one plain select with no inner union and no GROUP BY, so each Receiptdetl line
            ' is its own row with Qty fixed at 1 and Loose at 0. Its columns differ from the other
            ' modes: it has OPCEILING (always 0) and op_no, has no Copayment column, and lists
            ' Ptpay before Claim.
            If BillMode = "OPR" Then
                ' Gross is Rpn_Netamt plus Rpn_Disamt. When Rpc_Cacr is 'R', Sc_Code is set and
                ' the scheme is not 'N', Ptpay is Rpn_Copayment plus Rpn_Deduct plus RPN_TOTTAXCH
                ' and Claim is Netamt less that pair; Netamt 300, copayment 30, deduct 20 and no
                ' tax give Ptpay 50 and Claim 250.
                strsql = " Select  'OPR' Type,Receiptdetl.Rpc_Slno Slno,Receiptdetl.Rpd_Date Invdate, 0 OPCEILING, " & _
                "Prodescription.Cpt_Code Cptcode,Prodescription.Pdc_Desc Itemdesc,Prodescription.pdc_Alias InternalCode, 1 Qty,0 Loose,  " & _
                "Nvl(Receiptdetl.Rpn_Netamt,0)+Nvl(Receiptdetl.Rpn_Disamt,0) Gross, Nvl(Receiptdetl.Rpn_Disamt,0) Discount, " & _
                "Nvl(Receiptdetl.Rpn_Deduct,0) Deduct,Nvl(RPN_COPAYMENTPER,0) Copayper, " & _
                "Decode(Receiptmast.Rpc_Cacr,'R',(Decode(Nvl(Receiptmast.Sc_Code,'-'),'-',0,  " & _
                "Decode(Nvl(Receiptdetl.Rpc_Scheme,'N'),'N',(Nvl(Receiptdetl.Rpn_Netamt,0)),  " & _
                "(Nvl(Receiptdetl.Rpn_Copayment,0) + Nvl(Receiptdetl.Rpn_Deduct,0)))+ nvl(RECEIPTDETL.RPN_TOTTAXCH,0))),Decode(Nvl(Receiptdetl.Rpc_Scheme,'N'),'N',(Nvl(Receiptdetl.Rpn_Netamt,0)))) Ptpay, " & _
                "Decode(Receiptmast.Rpc_Cacr,'R',(Decode(Nvl(Receiptmast.Sc_Code,'-'),'-',Nvl(Receiptdetl.Rpn_Netamt,0),  " & _
                "Decode(Nvl(Receiptdetl.Rpc_Scheme,'N'),'N',0, (Nvl(Receiptdetl.Rpn_Netamt,0) -  " & _
                "(Nvl(Receiptdetl.Rpn_Copayment,0) + Nvl(Receiptdetl.Rpn_Deduct,0))))+ nvl(RECEIPTDETL.RPN_TOTTAXCR,0))),0) Claim ,receiptdetl.rp_no as op_no,0 TopupAmt " & _
                " ,Receiptdetl.RPC_ACTIVITYID ACTIVITYID  " & _
                "From Receiptmast,Receiptdetl,Prodescription,Doctor  " & _
                "Where Receiptmast.Rpc_Slno = Receiptdetl.Rpc_Slno  " & _
                "And Receiptdetl.Do_Code = Doctor.Do_Code  " & _
                "And Receiptdetl.Pd_Code = Prodescription.Pd_Code  " & _
                "And Nvl(Receiptdetl.Rpc_Cancel,'N') = 'N'  " & _
                "And Nvl(Receiptmast.Rpc_Cancel,'N') = 'N'  "

                ' Only this mode matches the serial on Receiptmast.Rpc_Slno; the MH_CODE test is
                ' on Receiptdetl, and both the receipt header and the line must be uncancelled.
                strsql &= "And Receiptmast.Rpc_Slno =  '" & strModuleNo & "'" & _
                    " AND nvl(Receiptdetl.MH_CODE,'" & strHoCode & "') = '" & strHoCode & "' "
            End If

            ' OPC: ModuleNo is an Opbillmast.Opc_Slno, and the union collects each charge attached
            ' to that record: OTH extras, OPR receipts and their refunds, BIL bills and refunds,
            ' PBL sales and returns, one SUR row per surgery fee kind, and SURD detail lines. Type
            ' tags each row's source. Every branch repeats the Opc_Slno, MH_CODE and Patinsurance
            ' outer-join tests on Opbillmast.
            If BillMode = "OPC" Then
                ' This outer select keeps Op_No, Opd_Date and OPCEILING as grouping keys and sums
                ' Copayper. TopupAmt is the header's opn_copayded_credit repeated on each
                ' sale-side row, with refund and return rows giving 0, so a group holding several
                ' sale rows adds it once per row: a header value of 20 on two rows in one group
                ' shows 40.
                strsql = "SELECT Type, " & _
                        "  Op_No, " & _
                        "  Opd_Date, " & _
                        "  Slno, " & _
                        "  Invdate, " & _
                        "  OPCEILING, " & _
                        "  Cptcode, " & _
                        "  Itemdesc, " & _
                        "  InternalCode, " & _
                        "  SUM(Qty)qty, " & _
                        "  SUM(Loose)loose, " & _
                        "  SUM(Gross) gross, " & _
                        "  SUM(Discount)discount, " & _
                        "  SUM(Deduct)deduct, " & _
                        "  SUM(Copayper)copayper, " & _
                        "  SUM(Copayment)copayment, " & _
                        "  SUM(Ptpay)ptpay, " & _
                        "  SUM(Claim)claim, " & _
                        "  SUM(TopupAmt )topupamt, " & _
                        "  ACTIVITYID " & _
                        "FROM ("

                ' For these charges Pdn_Amount is already net of Srn_Discount, so Gross adds the
                ' discount back while Ptpay and Claim split Pdn_Amount as it is. For example, 100
                ' less 10 is stored as 90, which gives Gross 100 and leaves 90 to split.
                strsql &= " Select  'OTH' Type,Opbillmast.Op_No,Opbillmast.Opd_Date, " & _
                "Patsurother.Sr_Slno Slno,Patsurother.Srd_Date Invdate, NVL(Patinsurance.OP_MAXCEILING,0) OPCEILING, " & _
                "Prodescription.Cpt_Code Cptcode,Prodescription.Pdc_Desc Itemdesc, Prodescription.pdc_Alias InternalCode, 1 Qty,0 Loose,Nvl(Patsurother.Pdn_Amount,0)+Nvl(Patsurother.Srn_Discount,0) Gross, " & _
                "Nvl(Patsurother.Srn_Discount,0) Discount,0 Deduct,Nvl(Rpn_Copaymentper,0) Copayper, " & _
                "Nvl(Patsurother.Rpn_Copayment,0) Copayment,Decode(Opbillmast.Opc_Cacr,'R',  " & _
                "(Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',0,Decode(Nvl(Patsurother.Rpc_Scheme,'N'),'N',(Nvl(Patsurother.Pdn_Amount,0)" & _
                "),(Nvl(Patsurother.Rpn_Copayment,0))) + nvl(Patsurother.PSN_TOTTAXCH,0))),Decode(Nvl(Patsurother.Rpc_Scheme,'N'),'N',(Nvl(Patsurother.Pdn_Amount,0)))) Ptpay, " & _
                "Decode(Opbillmast.Opc_Cacr,'R',  " & _
                "(Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',Nvl(Patsurother.Pdn_Amount,0)" & _
                ",Decode(Nvl(Patsurother.Rpc_Scheme,'N'),'N',0,(Nvl(Patsurother.Pdn_Amount,0)" & _
                ")-(Nvl(Patsurother.Rpn_Copayment,0))))+ nvl(Patsurother.PSN_TOTTAXCR,0)),0) Claim,Nvl(Opbillmast.opn_copayded_credit,0) TopupAmt   " & _
                " ,Patsurother.SRC_ACTIVITYID ACTIVITYID  " & _
                "From Opbillmast,Patsurgery,Patsurother,Doctor,Prodescription,Patinsurance  " & _
                "Where Opbillmast.Opc_Slno = Patsurother.Opc_Slno And Patsurgery.Sr_Slno = Patsurother.Sr_Slno  " & _
                "And Patsurgery.Src_Chdocode = Doctor.Do_Code And Patsurother.Pd_Code = Prodescription.Pd_Code  " & _
                "And Nvl(Opbillmast.Opn_Cancel,'N') = 'N' And Nvl(Patsurgery.Src_Cancel,'N') = 'N'  " & _
                "And Nvl(Patsurother.Src_Cancel,'N') = 'N'  "

                ' The OTH rows above need the Opbillmast header and both the Patsurgery and
                ' Patsurother Src_Cancel flags to be null or 'N'.
                strsql &= "And Opbillmast.Opc_Slno =  '" & strModuleNo & "'" & _
                " AND nvl(Opbillmast.MH_CODE,'" & strHoCode & "') = '" & strHoCode & "' "
                ' Finishes OTH with the Patinsurance outer join, then starts the OPR receipt
                ' branch, taking only receipts whose Receiptmast.Rpc_Cacr is 'O'. Here Gross is
                ' Rpn_Groamt as stored, and Ptpay and Claim split Rpn_Groamt less Rpn_Disamt:
                ' gross 120 and discount 20 leave 100 to split, with deduct and copayment on the
                ' patient side for a non-'N' scheme.
                strsql &= "And Opbillmast.PT_NO = Patinsurance.PT_NO(+) " & _
                "And Opbillmast.INS_SLNO = Patinsurance.INS_SLNO(+) " & _
                "Union All  " & _
                "Select  'OPR' Type,Opbillmast.Op_No,Opbillmast.Opd_Date, " & _
                "Receiptdetl.Rpc_Slno Slno,Receiptdetl.Rpd_Date Invdate,NVL(Patinsurance.OP_MAXCEILING,0) OPCEILING,  " & _
                "Prodescription.Cpt_Code Cptcode,Prodescription.Pdc_Desc Itemdesc, Prodescription.pdc_Alias InternalCode, 1 Qty,0 Loose, " & _
                "Nvl(Receiptdetl.Rpn_Groamt,0) Gross,Nvl(Receiptdetl.Rpn_Disamt,0) Discount, " & _
                "Nvl(Receiptdetl.Rpn_Deduct,0) Deduct,Nvl(Rpn_Copaymentper,0) Copayper, " & _
                "Nvl(Receiptdetl.Rpn_Copayment,0) Copayment,Decode(Opbillmast.Opc_Cacr,'R',  " & _
                "(Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',0,Decode(Nvl(Receiptdetl.Rpc_Scheme,'N'),'N',(Nvl(Receiptdetl.Rpn_Groamt,0) -  " & _
                "Nvl(Receiptdetl.Rpn_Disamt,0)),(Nvl(Receiptdetl.Rpn_Deduct,0))+(Nvl(Receiptdetl.Rpn_Copayment,0))) + nvl(RECEIPTDETL.RPN_TOTTAXCH,0))),Decode(Nvl(Receiptdetl.Rpc_Scheme,'N'),'N',(Nvl(Receiptdetl.Rpn_Groamt,0) -Nvl(Receiptdetl.Rpn_Disamt,0)))) Ptpay, " & _
                "Decode(Opbillmast.Opc_Cacr,'R',  " & _
                "(Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',Nvl(Receiptdetl.Rpn_Groamt,0) -  " & _
                "Nvl(Receiptdetl.Rpn_Disamt,0),Decode(Nvl(Receiptdetl.Rpc_Scheme,'N'),'N',0, (Nvl(Receiptdetl.Rpn_Groamt,0) -  " & _
                "Nvl(Receiptdetl.Rpn_Disamt,0))-(Nvl(Receiptdetl.Rpn_Deduct,0))-(Nvl(Receiptdetl.Rpn_Copayment,0)))) + nvl(RECEIPTDETL.RPN_TOTTAXCR,0)),0) Claim,Nvl(Opbillmast.opn_copayded_credit,0) TopupAmt  " & _
                " ,Receiptdetl.RPC_ACTIVITYID ACTIVITYID  " & _
                "From Opbillmast,Receiptdetl,Receiptmast,Doctor,Prodescription,Patinsurance  " & _
                "Where Opbillmast.Opc_Slno = Receiptdetl.Opc_Slno And Receiptmast.Rpc_Slno = Receiptdetl.Rpc_Slno  " & _
                "And Receiptdetl.Do_Code = Doctor.Do_Code And Receiptdetl.Pd_Code = Prodescription.Pd_Code  " & _
                "And Nvl(Opbillmast.Opn_Cancel,'N') = 'N' And Nvl(Receiptmast.Rpc_Cancel,'N') = 'N'  " & _
                "And Receiptmast.Rpc_Cacr in ('O')  "
                ' Same bill and MH_CODE tests as every OPC branch; each union part carries its own
                ' copy because they share no WHERE clause.
                strsql &= "And Opbillmast.Opc_Slno =  '" & strModuleNo & "'" & _
                " AND nvl(Opbillmast.MH_CODE,'" & strHoCode & "') = '" & strHoCode & "' "
                ' OPR refunds: Refundreceiptdetl rows matched to the receipt line by Rpc_Slno and
                ' Rpc_Cnt, with refund headers whose Rfc_Cacr is 'R'. Amounts are negated but Qty
                ' stays 1, and Slno, Invdate and ACTIVITYID come from the receipt line, so a fully
                ' refunded line with the same product sums to Gross 0 and Qty 2. Select distinct
                ' merges identical rows inside this branch before Union All, so two refund rows
                ' with equal values count once. The bill's Do_Code must also equal the receipt
                ' line's.
                strsql &= "And Opbillmast.PT_NO = Patinsurance.PT_NO(+) " & _
                "And Opbillmast.INS_SLNO = Patinsurance.INS_SLNO(+) " & _
                "Union All  " & _
                "Select distinct 'OPR' Type,Opbillmast.Op_No,Opbillmast.Opd_Date, " & _
                "Receiptdetl.Rpc_Slno Slno,Receiptdetl.Rpd_Date Invdate,NVL(Patinsurance.OP_MAXCEILING,0) OPCEILING, " & _
                "Prodescription.Cpt_Code Cptcode,Prodescription.Pdc_Desc Itemdesc,Prodescription.pdc_Alias InternalCode, 1 Qty,0 Loose, " & _
                "Nvl(Refundreceiptdetl.Rpn_Groamt,0) * -1 Gross,Nvl(Refundreceiptdetl.Rpn_Disamt,0) * -1 Discount, " & _
                "Nvl(Refundreceiptdetl.Rpn_Rtdeduct,0) * -1 Deduct,0 Copayper,Nvl(Refundreceiptdetl.Rpn_Rtcopayment,0) * -1 Copayment, " & _
                "Decode(Opbillmast.Opc_Cacr,'R',  " & _
                "(Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',0,Decode(Nvl(Refundreceiptdetl.Rpc_Scheme,'N'),'N',(Nvl(Refundreceiptdetl.Rpn_Groamt,0) -  " & _
                "Nvl(Refundreceiptdetl.Rpn_Disamt,0)),(Nvl(Refundreceiptdetl.Rpn_Rtdeduct,0))+(Nvl(Refundreceiptdetl.Rpn_Rtcopayment,0))) + nvl(Refundreceiptdetl.RFN_TOTTAXCH,0))),Decode(Nvl(Refundreceiptdetl.Rpc_Scheme,'N'),'N',(Nvl(Refundreceiptdetl.Rpn_Groamt,0) -Nvl(Refundreceiptdetl.Rpn_Disamt,0)))) * -1 Ptpay, " & _
                "Decode(Opbillmast.Opc_Cacr,'R',  " & _
                "(Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',Nvl(Refundreceiptdetl.Rpn_Groamt,0) -  " & _
                "Nvl(Refundreceiptdetl.Rpn_Disamt,0),Decode(Nvl(Refundreceiptdetl.Rpc_Scheme,'N'),'N',0,(Nvl(Refundreceiptdetl.Rpn_Groamt,0) -  " & _
                "Nvl(Refundreceiptdetl.Rpn_Disamt,0))-(Nvl(Refundreceiptdetl.Rpn_Rtdeduct,0))-(Nvl(Refundreceiptdetl.Rpn_Rtcopayment,0))))  + nvl(Refundreceiptdetl.RFN_TOTTAXCR,0)),0) * -1 Claim,0 TopupAmt " & _
                " ,Receiptdetl.RPC_ACTIVITYID ACTIVITYID  " & _
                "From Opbillmast,Receiptmast,Receiptdetl,Refundreceiptdetl,Refundreceiptmast,Doctor,Prodescription,Patinsurance  " & _
                "Where Opbillmast.Opc_Slno = Receiptdetl.Opc_Slno And Refundreceiptdetl.Rpc_Slno = Receiptdetl.Rpc_Slno  " & _
                "And Receiptmast.Rpc_Slno = Receiptdetl.Rpc_Slno  " & _
                "And Refundreceiptdetl.Rpc_Cnt = Receiptdetl.Rpc_Cnt And Refundreceiptmast.Rfc_Slno = Refundreceiptdetl.Rfc_Slno  " & _
                "And Opbillmast.Do_Code = Receiptdetl.Do_Code AND Receiptdetl.Do_Code             = Doctor.Do_Code And Refundreceiptdetl.Pd_Code = Prodescription.Pd_Code  " & _
                "And Nvl(Opbillmast.Opn_Cancel,'N') = 'N' And Nvl(Refundreceiptmast.Rfc_Cancel,'N') = 'N'  " & _
                "And Receiptmast.Rpc_Cacr in ('O') And Refundreceiptmast.Rfc_Cacr in ('R') "
                ' Bill and MH_CODE tests for the OPR refund branch.
                strsql &= "And Opbillmast.Opc_Slno =  '" & strModuleNo & "'" & _
                " AND nvl(Opbillmast.MH_CODE,'" & strHoCode & "') = '" & strHoCode & "' "
                ' BIL lines under OPC are linked by Billdetl.Opc_Slno and need Billmast.Bmc_Cacr
                ' 'O'. Gross here is Pdn_Qty times Pdn_Rate instead of a stored net plus discount,
                ' and the split works on that product less Bmn_Disamt: 2 at 150 with discount 30
                ' gives Gross 300 and 270 to split.
                strsql &= "And Opbillmast.PT_NO = Patinsurance.PT_NO(+) " & _
                "And Opbillmast.INS_SLNO = Patinsurance.INS_SLNO(+) " & _
                "Union All  " & _
                "Select  'BIL' Type,Opbillmast.Op_No,Opbillmast.Opd_Date, " & _
                "Billdetl.Bmc_Slno Slno,Billdetl.Bmd_Date Invdate,NVL(Patinsurance.OP_MAXCEILING,0) OPCEILING, " & _
                "Prodescription.Cpt_Code Cptcode,Prodescription.Pdc_Desc Itemdesc,Prodescription.pdc_Alias InternalCode, Nvl(Billdetl.Pdn_Qty,0) Qty,0 Loose, " & _
                "(Nvl(Billdetl.Pdn_Qty,0) * Nvl(Billdetl.Pdn_Rate,0)) Gross,Nvl(Billdetl.Bmn_Disamt,0) Discount, " & _
                "Nvl(Billdetl.Bmn_Deduct,0) Deduct,Nvl(Rpn_Copaymentper,0) Copayper, " & _
                "Nvl(Billdetl.Rpn_Copayment,0) Copayment, "
                ' Same Decode split as BIL mode, keyed on Opbillmast's Opc_Cacr and Sc_Code
                ' instead of the Billmast ones; with a non-'N' scheme the patient side is
                ' Bmn_Deduct plus Rpn_Copayment plus BDN_TOTTAXCH.
                strsql &= "Decode(Opbillmast.Opc_Cacr,'R',  " & _
                "(Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',0, Decode(Nvl(Billdetl.Rpc_Scheme,'N'),'N',((Nvl(Billdetl.Pdn_Qty,0) *  " & _
                "Nvl(Billdetl.Pdn_Rate,0)) - Nvl(Billdetl.Bmn_Disamt,0)),(Nvl(Billdetl.Bmn_Deduct,0))+(Nvl(Billdetl.Rpn_Copayment,0)))+ nvl(Billdetl.BDN_TOTTAXCH,0))), Decode(Nvl(Billdetl.Rpc_Scheme,'N'),'N',((Nvl(Billdetl.Pdn_Qty,0) * Nvl(Billdetl.Pdn_Rate,0)) - Nvl(Billdetl.Bmn_Disamt,0)))) Ptpay, " & _
                "Decode(Opbillmast.Opc_Cacr,'R',  " & _
                "(Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',(Nvl(Billdetl.Pdn_Qty,0) * Nvl(Billdetl.Pdn_Rate,0)) -  " & _
                "Nvl(Billdetl.Bmn_Disamt,0), Decode(Nvl(Billdetl.Rpc_Scheme,'N'),'N',0,((Nvl(Billdetl.Pdn_Qty,0) *  " & _
                "Nvl(Billdetl.Pdn_Rate,0)) - Nvl(Billdetl.Bmn_Disamt,0))-(Nvl(Billdetl.Bmn_Deduct,0))-(Nvl(Billdetl.Rpn_Copayment,0))))+ nvl(Billdetl.BDN_TOTTAXCR,0)),0) Claim,Nvl(Opbillmast.opn_copayded_credit,0) TopupAmt " & _
                " ,Billdetl.BDC_ACTIVITYID ACTIVITYID  " & _
                "From Opbillmast,Billmast,Billdetl,Doctor,Prodescription,Patinsurance  " & _
                "Where Opbillmast.Opc_Slno = Billdetl.Opc_Slno And Billmast.Bmc_Slno = Billdetl.Bmc_Slno  " & _
                "And Billdetl.Pd_Code = Prodescription.Pd_Code  " & _
                "And Nvl(Opbillmast.Opn_Cancel,'N') = 'N' And Nvl(Billmast.Bmc_Cancel,'N') = 'N'  " & _
                "And Billmast.Bmc_Cacr in ('O') And Decode(Nvl(Billmast.Pk_Code,'N'),'N',Billmast.Do_Code,Billdetl.Bmc_Do_Code) = Doctor.Do_Code  "
                ' Bill and MH_CODE tests for the BIL branch.
                strsql &= "And Opbillmast.Opc_Slno =  '" & strModuleNo & "'" & _
                " AND nvl(Opbillmast.MH_CODE,'" & strHoCode & "') = '" & strHoCode & "' "
                ' BIL refunds under OPC are negated like the BIL mode refund branch, but Qty is 0
                ' instead of the negated quantity, so refunds leave the summed Qty unchanged.
                ' Refund headers need Rfc_Cacr 'R' and must not be cancelled.
                strsql &= "And Opbillmast.PT_NO = Patinsurance.PT_NO(+) " & _
                "And Opbillmast.INS_SLNO = Patinsurance.INS_SLNO(+) " & _
                "Union All  " & _
                "Select  'BIL' Type,Opbillmast.Op_No,Opbillmast.Opd_Date, " & _
                "Billdetl.Bmc_Slno Slno,Billdetl.Bmd_Date Invdate,NVL(Patinsurance.OP_MAXCEILING,0) OPCEILING, " & _
                "Prodescription.Cpt_Code Cptcode,Prodescription.Pdc_Desc Itemdesc,Prodescription.pdc_Alias InternalCode, 0 Qty, 0 Loose, " & _
                "(Nvl(Refundbilldetl.Rfn_Netamt,0) + Nvl(Refundbilldetl.Rfn_Disamt,0)) * -1 Gross, " & _
                "Nvl(Refundbilldetl.Rfn_Disamt,0) * -1 Discount,Nvl(Refundbilldetl.Rpn_Rtdeduct,0) * -1 Deduct, " & _
                "0 Copayper,Nvl(Refundbilldetl.Rpn_Rtcopayment,0) * -1 Copayment, " & _
                "Decode(Opbillmast.Opc_Cacr,'R',  " & _
                "(Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',0,  " & _
                "Decode(Nvl(Refundbilldetl.Rpc_Scheme,'N'),'N',(Nvl(Refundbilldetl.Rfn_Netamt,0)),(Nvl(Refundbilldetl.Rpn_Rtdeduct,0))+  " & _
                "(Nvl(Refundbilldetl.Rpn_Rtcopayment,0))) + nvl(Refundbilldetl.RFN_TOTTAXCH,0))),Decode(Nvl(Refundbilldetl.Rpc_Scheme,'N'),'N',(Nvl(Refundbilldetl.Rfn_Netamt,0)))) * -1 Ptpay,  " & _
                "Decode(Opbillmast.Opc_Cacr,'R',  " & _
                "(Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',Nvl(Refundbilldetl.Rfn_Netamt,0),  " & _
                "Decode(Nvl(Refundbilldetl.Rpc_Scheme,'N'),'N',0,(Nvl(Refundbilldetl.Rfn_Netamt,0))-(Nvl(Refundbilldetl.Rpn_Rtdeduct,0))-  " & _
                "(Nvl(Refundbilldetl.Rpn_Rtcopayment,0))))+ nvl(Refundbilldetl.RFN_TOTTAXCR,0)),0) * -1 Claim,0 TopupAmt " & _
                " ,Billdetl.BDC_ACTIVITYID ACTIVITYID  " & _
                "From Opbillmast,Billdetl,Billmast,Refundbillmast,Refundbilldetl,Doctor,Prodescription,Patinsurance  " & _
                "Where Opbillmast.Opc_Slno = Billdetl.Opc_Slno And Billmast.Bmc_Slno = Billdetl.Bmc_Slno  " & _
                "And Refundbilldetl.Bmc_Slno = Billdetl.Bmc_Slno And Refundbilldetl.Bmc_Cnt = Billdetl.Bmc_Cnt  " & _
                "And Refundbillmast.Rfc_Slno = Refundbilldetl.Rfc_Slno And Refundbilldetl.Pd_Code = Prodescription.Pd_Code  " & _
                "And Nvl(Opbillmast.Opn_Cancel,'N') = 'N' And Nvl(Billmast.Bmc_Cancel,'N') = 'N'  " & _
                "And Nvl(Refundbillmast.Rfc_Cancel,'N') = 'N' And Billmast.Bmc_Cacr in ('O') And Refundbillmast.Rfc_Cacr in ('R')  " & _
                "And Decode(Nvl(Billmast.Pk_Code,'N'),'N',Billmast.Do_Code,Billdetl.Bmc_Do_Code) = Doctor.Do_Code  "
                ' Bill and MH_CODE tests for the BIL refund branch.
                strsql &= "And Opbillmast.Opc_Slno =  '" & strModuleNo & "'" & _
                " AND nvl(Opbillmast.MH_CODE,'" & strHoCode & "') = '" & strHoCode & "' "
                ' PBL sales under OPC, linked by Pbilldetl.Opc_Slno with Pbillmast.Bmc_Cacr 'O';
                ' the columns and split match the PBL mode sale branch, with Deduct fixed at 0 and
                ' the Decode keyed on Opbillmast's Opc_Cacr and Sc_Code.
                strsql &= "And Opbillmast.PT_NO = Patinsurance.PT_NO(+) " & _
                "And Opbillmast.INS_SLNO = Patinsurance.INS_SLNO(+) " & _
                "Union All  " & _
                "Select  'PBL' Type,Opbillmast.Op_No,Opbillmast.Opd_Date, " & _
                "Pbillmast.Bmc_Slno Slno,Pbilldetl.Bmd_Date Invdate,NVL(Patinsurance.OP_MAXCEILING,0) OPCEILING, " & _
                "Meddesc.Itc_Drgcode Cptcode,Meddesc.Itc_Desc Itemdesc,Meddesc.Itc_Alias InternalCode, Nvl(Pbilldetl.Bdn_Qty,0) Qty,Nvl(Bdn_Loose,0) Loose, " & _
                "Nvl(Pbilldetl.Bdn_Amount,0) + Nvl(Pbilldetl.Bmn_Disamt,0) Gross,Nvl(Pbilldetl.Bmn_Disamt,0) Discount, " & _
                "0 Deduct,Nvl(Rpn_Copaymentper,0) Copayper,Nvl(Pbilldetl.Rpn_Copayment,0) Copayment, " & _
                "Decode(Opbillmast.Opc_Cacr,'R',  " & _
                "(Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',0,Decode(Nvl(Pbilldetl.Rpc_Scheme,'N'),'N', " & _
                "(Nvl(Pbilldetl.Bdn_Amount,0)),(Nvl(Pbilldetl.Rpn_Copayment,0)))+ nvl(Pbilldetl.BDN_TOTTAXCH,0))),Decode(Nvl(Pbilldetl.Rpc_Scheme,'N'),'N',(Nvl(Pbilldetl.Bdn_Amount,0)))) Ptpay, " & _
                "Decode(Opbillmast.Opc_Cacr,'R',  " & _
                "(Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',Nvl(Pbilldetl.Bdn_Amount,0),Decode(Nvl(Pbilldetl.Rpc_Scheme,'N'),'N',0,  " & _
                "(Nvl(Pbilldetl.Bdn_Amount,0))-(Nvl(Pbilldetl.Rpn_Copayment,0))))+ nvl(Pbilldetl.BDN_TOTTAXCR,0)),0) Claim,Nvl(Opbillmast.opn_copayded_credit,0) TopupAmt  " & _
                " ,Pbilldetl.BDC_ACTIVITYID ACTIVITYID  " & _
                "From Opbillmast,Pbillmast,Pbilldetl,Doctor,Meddesc,Patinsurance  " & _
                "Where Opbillmast.Opc_Slno = Pbilldetl.Opc_Slno And Pbillmast.Bmc_Slno = Pbilldetl.Bmc_Slno  " & _
                "And Pbillmast.Do_Code = Doctor.Do_Code And Pbilldetl.It_Code = Meddesc.It_Code  " & _
                "And Nvl(Opbillmast.Opn_Cancel,'N') = 'N' And Nvl(Pbillmast.Bmc_Cancel,'N') = 'N'  " & _
                "And Pbillmast.Bmc_Cacr in ('O')  "
                ' Bill and MH_CODE tests for the PBL branch.
                strsql &= "And Opbillmast.Opc_Slno =  '" & strModuleNo & "'" & _
                "  AND nvl(Opbillmast.MH_CODE,'" & strHoCode & "') = '" & strHoCode & "' "
                ' PBL returns under OPC follow the PBL mode return branch, limited to Mretdetl
                ' rows whose Mrc_Cacr is 'R' on sales whose Bmc_Cacr is 'O'. The negated values
                ' keep the sale's Slno and Invdate, so they net in the outer GROUP BY.
                strsql &= "And Opbillmast.PT_NO = Patinsurance.PT_NO(+) " & _
                "And Opbillmast.INS_SLNO = Patinsurance.INS_SLNO(+) " & _
                "Union All  " & _
                "Select  'PBL' Type,Opbillmast.Op_No,Opbillmast.Opd_Date, " & _
                "Pbillmast.Bmc_Slno Slno,Pbilldetl.Bmd_Date Invdate,NVL(Patinsurance.OP_MAXCEILING,0) OPCEILING, " & _
                "Meddesc.Itc_Drgcode Cptcode,Meddesc.Itc_Desc Itemdesc,Meddesc.Itc_Alias InternalCode,Nvl(Mretdetl.Mrn_Qty,0) * -1 Qty,Nvl(Mrn_Loose,0) * -1 Loose, " & _
                "Nvl(Mretdetl.Mrn_Amount,0) * -1 Gross,Nvl(Mrn_Disamt,0) * -1 Discount,0 Deduct,0 Copayper, " & _
                "Nvl(Mretdetl.Rpn_Rtcopayment,0) * -1 Copayment, " & _
                "Decode(Opbillmast.Opc_Cacr,'R',  " & _
                "(Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',0,Decode(Nvl(Mretdetl.Rpc_Scheme,'N'),'N',(Nvl(Mretdetl.Mrn_Amount,0)-Nvl(Mrn_Disamt,0)),  " & _
                "(Nvl(Mretdetl.Rpn_Rtcopayment,0)))+  nvl(Mretdetl.MRN_TOTTAXCH,0))),Decode(Nvl(Mretdetl.Rpc_Scheme,'N'),'N',(Nvl(Mretdetl.Mrn_Amount,0)-Nvl(Mrn_Disamt,0)))) * -1 Ptpay, " & _
                "Decode(Opbillmast.Opc_Cacr,'R',  " & _
                "(Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',Nvl(Mretdetl.Mrn_Amount,0)-  " & _
                "Nvl(Mrn_Disamt,0),Decode(Nvl(Mretdetl.Rpc_Scheme,'N'),'N',0,(Nvl(Mretdetl.Mrn_Amount,0)-Nvl(Mrn_Disamt,0))-  " & _
                "(Nvl(Mretdetl.Rpn_Rtcopayment,0))))+  nvl(Mretdetl.MRN_TOTTAXCR,0)),0) * -1 Claim,0 TopupAmt  " & _
                " ,Pbilldetl.BDC_ACTIVITYID ACTIVITYID  " & _
                "From Opbillmast,Pbillmast,Pbilldetl,Mretdetl,Doctor,Meddesc,Patinsurance  " & _
                "Where Opbillmast.Opc_Slno = Pbilldetl.Opc_Slno And Pbilldetl.Bmc_Slno = Mretdetl.Bmc_Slno  " & _
                "And Pbilldetl.Bmc_Slno = Pbillmast.Bmc_Slno And Pbilldetl.It_Code = Mretdetl.It_Code  " & _
                "And Pbilldetl.Itc_Docno = Mretdetl.Itc_Docno And Pbilldetl.Itc_Doctype = Mretdetl.Itc_Doctype  " & _
                "And Pbilldetl.Itc_Slno = Mretdetl.Itc_Slno And Pbillmast.Do_Code = Doctor.Do_Code  " & _
                "And Mretdetl.It_Code = Meddesc.It_Code And Nvl(Opbillmast.Opn_Cancel,'N') = 'N'  " & _
                "And Nvl(Pbillmast.Bmc_Cancel,'N') = 'N' And Pbillmast.Bmc_Cacr in ('O')  " & _
                "And Pbillmast.Bmc_Cacr in ('O') And Mretdetl.Mrc_Cacr in ('R') And Nvl(Mretdetl.Mrc_Cancel,'N') = 'N'  "
                ' Bill and MH_CODE tests for the PBL return branch.
                strsql &= "And Opbillmast.Opc_Slno =  '" & strModuleNo & "'" & _
                " AND nvl(Opbillmast.MH_CODE,'" & strHoCode & "') = '" & strHoCode & "' "
                ' Each SUR branch reads one fee of a Patsurgery row, tied to a bill by that fee's
                ' own column (Operation_Opslno here, then Theater_Opslno, Chief_Opslno and so on),
                ' so fees of one surgery can sit on different bills. The SUR and SURD branches
                ' need Opbillmast.Opc_Cacr 'R', so their Ptpay and Claim only ever take the 'R'
                ' path. This is the operation fee, named from Surmast.Src_Desc, with Srn_Operdis
                ' as discount and both tax terms added.
                strsql &= "And Opbillmast.PT_NO = Patinsurance.PT_NO(+) " & _
                "And Opbillmast.INS_SLNO= Patinsurance.INS_SLNO(+)  " & _
                "Union All  " & _
                "Select  'SUR' Type,Opbillmast.Op_No,Opbillmast.Opd_Date, " & _
                "Sr_Slno Slno,Srd_Date Invdate,NVL(Patinsurance.OP_MAXCEILING,0) OPCEILING,Surmast.Src_Eclaimcode Cptcode,  " & _
                "Surmast.Src_Desc Itemdesc,Surmast.Src_Alias InternalCode,1 Qty,0 Loose,Nvl(Srn_Operation,0) Gross, " & _
                "Nvl(Patsurgery.Srn_Operdis,0) Discount,0 Deduct,Nvl(Srn_Opercopayper,0) Copayper, " & _
                "Nvl(Patsurgery.Srn_Opercopayamt,0) Copayment, " & _
                "Decode(Opbillmast.Opc_Cacr,'R',(Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',0,  " & _
                "Decode(Nvl(Patsurgery.Srn_Operscheme,'N'),'N',(Nvl(Srn_Operation,0))-Nvl(Patsurgery.Srn_Operdis,0),Nvl(Patsurgery.Srn_Opercopayamt,0))+ nvl(Patsurgery.SRN_OPERTOTTAXCH,0))),Decode(Nvl(Patsurgery.Srn_Operscheme,'N'),'N',(Nvl(Srn_Operation,0))-Nvl(Patsurgery.Srn_Operdis,0))) Ptpay, " & _
                "Decode(Opbillmast.Opc_Cacr,'R',(Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',Nvl(Srn_Operation,0)-Nvl(Patsurgery.Srn_Operdis,0),  " & _
                "Decode(Nvl(Patsurgery.Srn_Operscheme,'N'),'N',0,(Nvl(Srn_Operation,0))-Nvl(Patsurgery.Srn_Operdis,0)-Nvl(Patsurgery.Srn_Opercopayamt,0))) + nvl(Patsurgery.SRN_OPERTOTTAXCR,0)),0) Claim,Nvl(Opbillmast.opn_copayded_credit,0) TopupAmt  " & _
                " ,Patsurgery.SRC_ACTIVITYID ACTIVITYID  " & _
                "From Patsurgery,Opbillmast,Doctor,Surmast,Patinsurance  " & _
                "Where Opbillmast.Opc_Slno = Patsurgery.Operation_Opslno And Doctor.Do_Code = Patsurgery.Src_Chdocode  " & _
                "And Patsurgery.Sr_Code = Surmast.Sr_Code  " & _
                "And Nvl(Patsurgery.Src_Cancel,'N') = 'N' And Nvl(Opbillmast.Opn_Cancel,'N') = 'N'  " & _
                "And Opbillmast.Opc_Cacr = 'R'  "
                ' Every SUR row of one surgery shares Cptcode from Surmast.Src_Eclaimcode, so the
                ' Itemdesc values are what keep the fee kinds in separate groups.
                strsql &= "And Opbillmast.Opc_Slno =  '" & strModuleNo & "'" & _
                " AND nvl(Opbillmast.MH_CODE,'" & strHoCode & "') = '" & strHoCode & "' "
                ' Theatre fee: Srn_Theater less Srn_Theardis is split, with SRN_THEATTOTTAXCH and
                ' SRN_THEATTOTTAXCR added and Srn_Therscheme as the scheme flag. With Sc_Code set,
                ' theatre 800, discount 100, scheme 'N' and no tax give Ptpay 700 and Claim 0.
                strsql &= "And Opbillmast.PT_NO = Patinsurance.PT_NO(+) " & _
                "And Opbillmast.INS_SLNO = Patinsurance.INS_SLNO(+) " & _
                "Union All  " & _
                "Select  'SUR' Type,Opbillmast.Op_No,Opbillmast.Opd_Date, " & _
                "Sr_Slno Slno,Srd_Date Invdate,NVL(Patinsurance.OP_MAXCEILING,0) OPCEILING,Surmast.Src_Eclaimcode Cptcode,  " & _
                "'THEATRE CHARGES' Itemdesc,Surmast.Src_Alias InternalCode,1 Qty,0 Loose,Nvl(Srn_Theater,0) Gross,Nvl(Patsurgery.Srn_Theardis,0) Discount, " & _
                "0 Deduct,Nvl(Srn_Thercopayper,0) Copayper,Nvl(Patsurgery.Srn_Thercopayamt,0) Copayment, " & _
                "Decode(Opbillmast.Opc_Cacr,'R',(Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',0,  " & _
                "Decode(Nvl(Patsurgery.Srn_Therscheme,'N'),'N',(Nvl(Srn_Theater,0))-Nvl(Patsurgery.Srn_Theardis,0),Nvl(Patsurgery.Srn_Thercopayamt,0))+ nvl(Patsurgery.SRN_THEATTOTTAXCH,0))),Decode(Nvl(Patsurgery.Srn_Therscheme,'N'),'N',(Nvl(Srn_Theater,0))-Nvl(Patsurgery.Srn_Theardis,0))) Ptpay, " & _
                "Decode(Opbillmast.Opc_Cacr,'R',(Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',Nvl(Srn_Theater,0)-Nvl(Patsurgery.Srn_Theardis,0),  " & _
                "Decode(Nvl(Patsurgery.Srn_Therscheme,'N'),'N',0,(Nvl(Srn_Theater,0))-Nvl(Patsurgery.Srn_Theardis,0)-Nvl(Patsurgery.Srn_Thercopayamt,0))) +  nvl(Patsurgery.SRN_THEATTOTTAXCR,0)),0) Claim,Nvl(Opbillmast.opn_copayded_credit,0) TopupAmt  " & _
                " ,Patsurgery.SRC_ACTIVITYID ACTIVITYID  " & _
                "From Patsurgery,Opbillmast,Doctor,Surmast,Patinsurance  " & _
                "Where Opbillmast.Opc_Slno = Patsurgery.Theater_Opslno And Doctor.Do_Code = Patsurgery.Src_Chdocode  " & _
                "And Patsurgery.Sr_Code = Surmast.Sr_Code  " & _
                "And Nvl(Patsurgery.Src_Cancel,'N') = 'N' And Nvl(Opbillmast.Opn_Cancel,'N') = 'N'  " & _
                "And Opbillmast.Opc_Cacr = 'R'  "
                ' Bill and MH_CODE tests for the theatre branch.
                strsql &= "And Opbillmast.Opc_Slno =  '" & strModuleNo & "'" & _
                " AND nvl(Opbillmast.MH_CODE,'" & strHoCode & "') = '" & strHoCode & "' "
                ' Chief doctor fee: no discount and no tax terms, so the fee itself is split. With
                ' Sc_Code set, scheme 'N' puts it all on Ptpay and another scheme gives Ptpay
                ' Srn_Chiefcopayamt and Claim the rest: fee 1000 with copay 100 gives 100 and 900.
                ' With Sc_Code null, Ptpay is 0 and Claim is the whole fee. The doctor comes from
                ' Src_Chdocode.
                strsql &= "And Opbillmast.PT_NO = Patinsurance.PT_NO(+) " & _
                "And Opbillmast.INS_SLNO = Patinsurance.INS_SLNO(+) " & _
                "Union All  " & _
                "Select  'SUR' Type,Opbillmast.Op_No,Opbillmast.Opd_Date, " & _
                "Sr_Slno Slno,Srd_Date Invdate,NVL(Patinsurance.OP_MAXCEILING,0) OPCEILING,Surmast.Src_Eclaimcode Cptcode,  " & _
                "'Cheif Doctor Fee' Itemdesc,Surmast.Src_Alias InternalCode,1 Qty,0 Loose,Nvl(Patsurgery.Srn_Chief,0) Gross,0 Discount, " & _
                "0 Deduct,Nvl(Srn_Chiefcopayper,0) Copayper,Nvl(Patsurgery.Srn_Chiefcopayamt,0) Copayment, " & _
                "Decode(Opbillmast.Opc_Cacr,'R',(Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',0,  " & _
                "Decode(Nvl(Patsurgery.Srn_Chiefscheme,'N'),'N',Nvl(Patsurgery.Srn_Chief,0),Nvl(Patsurgery.Srn_Chiefcopayamt,0)))),Decode(Nvl(Patsurgery.Srn_Chiefscheme,'N'),'N',Nvl(Patsurgery.Srn_Chief,0))) Ptpay, " & _
                "Decode(Opbillmast.Opc_Cacr,'R',(Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',Nvl(Patsurgery.Srn_Chief,0),  " & _
                "Decode(Nvl(Patsurgery.Srn_Chiefscheme,'N'),'N',0,Nvl(Patsurgery.Srn_Chief,0)-Nvl(Patsurgery.Srn_Chiefcopayamt,0)))),0) Claim,Nvl(Opbillmast.opn_copayded_credit,0) TopupAmt  " & _
                " ,Patsurgery.SRC_ACTIVITYID ACTIVITYID  " & _
                "From Patsurgery,Opbillmast,Doctor,Surmast,Patinsurance  " & _
                "Where Opbillmast.Opc_Slno = Patsurgery.Chief_Opslno And Doctor.Do_Code = Patsurgery.Src_Chdocode  " & _
                "And Patsurgery.Sr_Code = Surmast.Sr_Code  " & _
                "And Nvl(Patsurgery.Src_Cancel,'N') = 'N' And Nvl(Opbillmast.Opn_Cancel,'N') = 'N'  " & _
                "And Opbillmast.Opc_Cacr = 'R'  "
                ' Bill and MH_CODE tests for the chief fee branch.
                strsql &= "And Opbillmast.Opc_Slno =  '" & strModuleNo & "'" & _
                " AND nvl(Opbillmast.MH_CODE,'" & strHoCode & "') = '" & strHoCode & "' "
                ' First assistant fee, same form as the chief fee: no discount or tax, its own
                ' scheme and copay columns, bill link D1Stasst_Opslno and doctor from
                ' Src_1Sdocode.
                strsql &= "And Opbillmast.PT_NO = Patinsurance.PT_NO(+) " & _
                "And Opbillmast.INS_SLNO = Patinsurance.INS_SLNO(+) " & _
                "Union All  " & _
                "Select  'SUR' Type,Opbillmast.Op_No,Opbillmast.Opd_Date, " & _
                "Sr_Slno Slno,Srd_Date Invdate,NVL(Patinsurance.OP_MAXCEILING,0) OPCEILING,Surmast.Src_Eclaimcode Cptcode,  " & _
                "'Ist Asst Fee' Itemdesc,Surmast.Src_Alias InternalCode,1 Qty,0 Loose,Nvl(Patsurgery.Srn_1Stasst,0) Gross, " & _
                "0 Discount,0 Deduct,Nvl(Srn_1Stacopayper,0) Copayper,Nvl(Patsurgery.Srn_1Stacopayamt,0) Copayment, " & _
                "Decode(Opbillmast.Opc_Cacr,'R',(Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',0,  " & _
                "Decode(Nvl(Patsurgery.Srn_1Stascheme,'N'),'N',Nvl(Patsurgery.Srn_1Stasst,0),Nvl(Patsurgery.Srn_1Stacopayamt,0)))),Decode(Nvl(Patsurgery.Srn_1Stascheme,'N'),'N',Nvl(Patsurgery.Srn_1Stasst,0))) Ptpay, " & _
                "Decode(Opbillmast.Opc_Cacr,'R',(Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',Nvl(Patsurgery.Srn_1Stasst,0),  " & _
                "Decode(Nvl(Patsurgery.Srn_1Stascheme,'N'),'N',0,Nvl(Patsurgery.Srn_1Stasst,0)-Nvl(Patsurgery.Srn_1Stacopayamt,0)))),0) Claim,Nvl(Opbillmast.opn_copayded_credit,0) TopupAmt  " & _
                " ,Patsurgery.SRC_ACTIVITYID ACTIVITYID  " & _
                "From Patsurgery,Opbillmast,Doctor,Surmast,Patinsurance  " & _
                "Where Opbillmast.Opc_Slno = Patsurgery.D1Stasst_Opslno And Doctor.Do_Code = Patsurgery.Src_1Sdocode  " & _
                "And Patsurgery.Sr_Code = Surmast.Sr_Code  " & _
                "And Nvl(Patsurgery.Src_Cancel,'N') = 'N' And Nvl(Opbillmast.Opn_Cancel,'N') = 'N'  " & _
                "And Opbillmast.Opc_Cacr = 'R'  "
                ' Bill and MH_CODE tests for the first assistant branch.
                strsql &= "And Opbillmast.Opc_Slno =  '" & strModuleNo & "'" & _
                " AND nvl(Opbillmast.MH_CODE,'" & strHoCode & "') = '" & strHoCode & "' "
                ' Second assistant fee, same form, linked by D2Ndasst_Opslno with the doctor from
                ' Src_2Ndocode.
                strsql &= "And Opbillmast.PT_NO = Patinsurance.PT_NO(+) " & _
                "And Opbillmast.INS_SLNO = Patinsurance.INS_SLNO(+) " & _
                "Union All  " & _
                "Select  'SUR' Type,Opbillmast.Op_No,Opbillmast.Opd_Date, " & _
                "Sr_Slno Slno,Srd_Date Invdate,NVL(Patinsurance.OP_MAXCEILING,0) OPCEILING,Surmast.Src_Eclaimcode Cptcode, " & _
                "'2nd Asst Fee' Itemdesc,Surmast.Src_Alias InternalCode,1 Qty,0 Loose,Nvl(Patsurgery.Srn_2Ndasst,0) Gross, " & _
                "0 Discount,0 Deduct,Nvl(Srn_2Ndacopayper,0) Copayper,Nvl(Patsurgery.Srn_2Ndacopayamt,0) Copayment, " & _
                "Decode(Opbillmast.Opc_Cacr,'R',(Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',0,  " & _
                "Decode(Nvl(Patsurgery.Srn_2Ndascheme,'N'),'N',Nvl(Patsurgery.Srn_2Ndasst,0),Nvl(Patsurgery.Srn_2Ndacopayamt,0)))),Decode(Nvl(Patsurgery.Srn_2Ndascheme,'N'),'N',Nvl(Patsurgery.Srn_2Ndasst,0))) Ptpay, " & _
                "Decode(Opbillmast.Opc_Cacr,'R',(Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',Nvl(Patsurgery.Srn_2Ndasst,0),  " & _
                "Decode(Nvl(Patsurgery.Srn_2Ndascheme,'N'),'N',0,Nvl(Patsurgery.Srn_2Ndasst,0)-Nvl(Patsurgery.Srn_2Ndacopayamt,0)))),0) Claim,Nvl(Opbillmast.opn_copayded_credit,0) TopupAmt  " & _
                " ,Patsurgery.SRC_ACTIVITYID ACTIVITYID  " & _
                "From Patsurgery,Opbillmast,Doctor,Surmast,Patinsurance  " & _
                "Where Opbillmast.Opc_Slno = Patsurgery.D2Ndasst_Opslno And Doctor.Do_Code = Patsurgery.Src_2Ndocode  " & _
                "And Patsurgery.Sr_Code = Surmast.Sr_Code  " & _
                "And Nvl(Patsurgery.Src_Cancel,'N') = 'N' And Nvl(Opbillmast.Opn_Cancel,'N') = 'N'  " & _
                "And Opbillmast.Opc_Cacr = 'R'  "
                ' Bill and MH_CODE tests for the second assistant branch.
                strsql &= "And Opbillmast.Opc_Slno =  '" & strModuleNo & "'" & _
                " AND nvl(Opbillmast.MH_CODE,'" & strHoCode & "') = '" & strHoCode & "' "
                ' Third assistant fee, same form; its copay amount column is Srn_3Rdaopayamt, used
                ' both for Copayment and in the split.
                strsql &= "And Opbillmast.PT_NO = Patinsurance.PT_NO(+) " & _
                "And Opbillmast.INS_SLNO = Patinsurance.INS_SLNO(+) " & _
                "Union All  " & _
                "Select  'SUR' Type,Opbillmast.Op_No,Opbillmast.Opd_Date, " & _
                "Sr_Slno Slno,Srd_Date Invdate,NVL(Patinsurance.OP_MAXCEILING,0) OPCEILING,Surmast.Src_Eclaimcode Cptcode,  " & _
                "'3rd Asst Fee' Itemdesc,Surmast.Src_Alias InternalCode,1 Qty,0 Loose,Nvl(Patsurgery.Srn_3Rdasst,0) Gross, " & _
                "0 Discount,0 Deduct,Nvl(Srn_3Rdacopayper,0) Copayper,Nvl(Patsurgery.Srn_3Rdaopayamt,0) Copayment, " & _
                "Decode(Opbillmast.Opc_Cacr,'R',(Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',0,  " & _
                "Decode(Nvl(Patsurgery.Srn_3Rdascheme,'N'),'N',Nvl(Patsurgery.Srn_3Rdasst,0),Nvl(Patsurgery.Srn_3Rdaopayamt,0)))),Decode(Nvl(Patsurgery.Srn_3Rdascheme,'N'),'N',Nvl(Patsurgery.Srn_3Rdasst,0))) Ptpay, " & _
                "Decode(Opbillmast.Opc_Cacr,'R',(Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',Nvl(Patsurgery.Srn_3Rdasst,0),  " & _
                "Decode(Nvl(Patsurgery.Srn_3Rdascheme,'N'),'N',0,Nvl(Patsurgery.Srn_3Rdasst,0)-Nvl(Patsurgery.Srn_3Rdaopayamt,0)))),0) Claim,Nvl(Opbillmast.opn_copayded_credit,0) TopupAmt  " & _
                " ,Patsurgery.SRC_ACTIVITYID ACTIVITYID  " & _
                "From Patsurgery,Opbillmast,Doctor,Surmast,Patinsurance  " & _
                "Where Opbillmast.Opc_Slno = Patsurgery.D3Rdasst_Opslno And Doctor.Do_Code = Patsurgery.Src_3Rdocode  " & _
                "And Patsurgery.Sr_Code = Surmast.Sr_Code  " & _
                "And Nvl(Patsurgery.Src_Cancel,'N') = 'N' And Nvl(Opbillmast.Opn_Cancel,'N') = 'N'  " & _
                "And Opbillmast.Opc_Cacr = 'R'  "
                ' Bill and MH_CODE tests for the third assistant branch.
                strsql &= "And Opbillmast.Opc_Slno =  '" & strModuleNo & "'" & _
                " AND nvl(Opbillmast.MH_CODE,'" & strHoCode & "') = '" & strHoCode & "' "
                ' Guest doctor fee, same form, linked by Guest_Opslno with the doctor from
                ' Src_Gudocode and copay amount Srn_Guestopayamt.
                strsql &= "And Opbillmast.PT_NO = Patinsurance.PT_NO(+) " & _
                "And Opbillmast.INS_SLNO = Patinsurance.INS_SLNO(+) " & _
                "Union All  " & _
                "Select  'SUR' Type,Opbillmast.Op_No,Opbillmast.Opd_Date, " & _
                "Sr_Slno Slno,Srd_Date Invdate,NVL(Patinsurance.OP_MAXCEILING,0) OPCEILING,Surmast.Src_Eclaimcode Cptcode, " & _
                "'Guest Doctor Fee' Itemdesc,Surmast.Src_Alias InternalCode,1 Qty,0 Loose,Nvl(Patsurgery.Srn_Guest,0) Gross,0 Discount, " & _
                "0 Deduct,Nvl(Srn_Guestcopayper,0) Copayper,Nvl(Patsurgery.Srn_Guestopayamt,0) Copayment, " & _
                "Decode(Opbillmast.Opc_Cacr,'R',(Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',0,  " & _
                "Decode(Nvl(Patsurgery.Srn_Guestscheme,'N'),'N',Nvl(Patsurgery.Srn_Guest,0),Nvl(Patsurgery.Srn_Guestopayamt,0)))),Decode(Nvl(Patsurgery.Srn_Guestscheme,'N'),'N',Nvl(Patsurgery.Srn_Guest,0))) Ptpay, " & _
                "Decode(Opbillmast.Opc_Cacr,'R',(Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',Nvl(Patsurgery.Srn_Guest,0),  " & _
                "Decode(Nvl(Patsurgery.Srn_Guestscheme,'N'),'N',0,Nvl(Patsurgery.Srn_Guest,0)-Nvl(Patsurgery.Srn_Guestopayamt,0)))),0) Claim,Nvl(Opbillmast.opn_copayded_credit,0) TopupAmt " & _
                " ,Patsurgery.SRC_ACTIVITYID ACTIVITYID  " & _
                "From Patsurgery,Opbillmast,Doctor,Surmast,Patinsurance  " & _
                "Where Opbillmast.Opc_Slno = Patsurgery.Guest_Opslno And Doctor.Do_Code = Patsurgery.Src_Gudocode  " & _
                "And Patsurgery.Sr_Code = Surmast.Sr_Code  " & _
                "And Nvl(Patsurgery.Src_Cancel,'N') = 'N' And Nvl(Opbillmast.Opn_Cancel,'N') = 'N'  " & _
                "And Opbillmast.Opc_Cacr = 'R'  "
                ' Bill and MH_CODE tests for the guest fee branch.
                strsql &= "And Opbillmast.Opc_Slno =  '" & strModuleNo & "'" & _
                " AND nvl(Opbillmast.MH_CODE,'" & strHoCode & "') = '" & strHoCode & "' "
                ' The 'Ist Antest Fee' row differs from the assistant fees by taking a discount,
                ' Srn_Antdis, so the amount split is Srn_Antest less Srn_Antdis, still without tax
                ' terms: 600 less 60 with scheme 'N' and Sc_Code set gives Ptpay 540 and Claim 0.
                strsql &= "And Opbillmast.PT_NO = Patinsurance.PT_NO(+) " & _
                "And Opbillmast.INS_SLNO = Patinsurance.INS_SLNO(+) " & _
                "Union All  " & _
                "Select  'SUR' Type,Opbillmast.Op_No,Opbillmast.Opd_Date, " & _
                "Sr_Slno Slno,Srd_Date Invdate,NVL(Patinsurance.OP_MAXCEILING,0) OPCEILING,Surmast.Src_Eclaimcode Cptcode, " & _
                "'Ist Antest Fee' Itemdesc,Surmast.Src_Alias InternalCode,1 Qty,0 Loose,Nvl(Patsurgery.Srn_Antest,0) Gross,Nvl(Patsurgery.Srn_Antdis,0) Discount, " & _
                "0 Deduct,Nvl(Srn_Ant1Copayper,0) Copayper,Nvl(Patsurgery.Srn_Ant1Opayamt,0) Copayment, " & _
                "Decode(Opbillmast.Opc_Cacr,'R',(Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',0,  " & _
                "Decode(Nvl(Patsurgery.Srn_Ant1Scheme,'N'),'N',(Nvl(Patsurgery.Srn_Antest,0)-Nvl(Patsurgery.Srn_Antdis,0)) ,  " & _
                "Nvl(Patsurgery.Srn_Ant1Opayamt,0)))),Decode(Nvl(Patsurgery.Srn_Ant1Scheme,'N'),'N',(Nvl(Patsurgery.Srn_Antest,0)-Nvl(Patsurgery.Srn_Antdis,0)))) Ptpay, " & _
                "Decode(Opbillmast.Opc_Cacr,'R',(Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',(Nvl(Patsurgery.Srn_Antest,0)-Nvl(Patsurgery.Srn_Antdis,0)),  " & _
                "Decode(Nvl(Patsurgery.Srn_Ant1Scheme,'N'),'N',0,(Nvl(Patsurgery.Srn_Antest,0)-Nvl(Patsurgery.Srn_Antdis,0)) -  " & _
                "Nvl(Patsurgery.Srn_Ant1Opayamt,0)))),0) Claim,Nvl(Opbillmast.opn_copayded_credit,0) TopupAmt  " & _
                " ,Patsurgery.SRC_ACTIVITYID ACTIVITYID  " & _
                "From Patsurgery,Opbillmast,Doctor,Surmast,Patinsurance  " & _
                "Where Opbillmast.Opc_Slno = Patsurgery.Antest_Opslno And Doctor.Do_Code = Patsurgery.Src_Andocode  " & _
                "And Patsurgery.Sr_Code = Surmast.Sr_Code  " & _
                "And Nvl(Patsurgery.Src_Cancel,'N') = 'N' And Nvl(Opbillmast.Opn_Cancel,'N') = 'N'  " & _
                "And Opbillmast.Opc_Cacr = 'R'  "
                ' Bill and MH_CODE tests for the first Antest branch.
                strsql &= "And Opbillmast.Opc_Slno =  '" & strModuleNo & "'" & _
                " AND nvl(Opbillmast.MH_CODE,'" & strHoCode & "') = '" & strHoCode & "' "
                ' The '2nd Antest Fee' row has no discount and no tax, linked by Antest2_Opslno
                ' with the doctor from Src_Andocode2.
                strsql &= "And Opbillmast.PT_NO = Patinsurance.PT_NO(+) " & _
                "And Opbillmast.INS_SLNO = Patinsurance.INS_SLNO(+) " & _
                "Union All  " & _
                "Select  'SUR' Type,Opbillmast.Op_No,Opbillmast.Opd_Date, " & _
                "Sr_Slno Slno,Srd_Date Invdate,NVL(Patinsurance.OP_MAXCEILING,0) OPCEILING,Surmast.Src_Eclaimcode Cptcode, " & _
                "'2nd Antest Fee' Itemdesc,Surmast.Src_Alias InternalCode,1 Qty,0 Loose,Nvl(Patsurgery.Srn_Antest2,0) Gross, " & _
                "0 Discount,0 Deduct,Nvl(Srn_Ant2Copayper,0) Copayper,Nvl(Patsurgery.Srn_Ant2Opayamt,0) Copayment, " & _
                "Decode(Opbillmast.Opc_Cacr,'R',(Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',0,  " & _
                "Decode(Nvl(Patsurgery.Srn_Ant2Scheme,'N'),'N',Nvl(Patsurgery.Srn_Antest2,0),Nvl(Patsurgery.Srn_Ant2Opayamt,0)))),Decode(Nvl(Patsurgery.Srn_Ant2Scheme,'N'),'N',Nvl(Patsurgery.Srn_Antest2,0))) Ptpay, " & _
                "Decode(Opbillmast.Opc_Cacr,'R',(Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',Nvl(Patsurgery.Srn_Antest2,0),  " & _
                "Decode(Nvl(Patsurgery.Srn_Ant2Scheme,'N'),'N',0,Nvl(Patsurgery.Srn_Antest2,0)-Nvl(Patsurgery.Srn_Ant2Opayamt,0)))),0) Claim,Nvl(Opbillmast.opn_copayded_credit,0) TopupAmt  " & _
                " ,Patsurgery.SRC_ACTIVITYID ACTIVITYID  " & _
                "From Patsurgery,Opbillmast,Doctor,Surmast,Patinsurance  " & _
                "Where Opbillmast.Opc_Slno = Patsurgery.Antest2_Opslno And Doctor.Do_Code = Patsurgery.Src_Andocode2  " & _
                "And Patsurgery.Sr_Code = Surmast.Sr_Code  " & _
                "And Nvl(Patsurgery.Src_Cancel,'N') = 'N' And Nvl(Opbillmast.Opn_Cancel,'N') = 'N'  " & _
                "And Opbillmast.Opc_Cacr = 'R'  "

                ' Bill and MH_CODE tests for the second Antest branch.
                strsql &= "And Opbillmast.Opc_Slno =  '" & strModuleNo & "'" & _
                " AND nvl(Opbillmast.MH_CODE,'" & strHoCode & "') = '" & strHoCode & "' "
                ' SURD: one row per Patsurdetl line linked by its own Opc_Slno and named by its
                ' Procategory, with Cptcode the Initcap form of Pcc_Desc and Itemdesc the raw
                ' Pcc_Desc. Gross is Srn_Amount, and the split uses Srn_Amount less Srn_Discount
                ' plus PSN_TOTTAXCH or PSN_TOTTAXCR, whereas OTH adds its discount back to the
                ' stored amount for Gross.
                strsql &= "And Opbillmast.PT_NO= Patinsurance.PT_NO(+) " & _
                "And Opbillmast.INS_SLNO = Patinsurance.INS_SLNO(+) " & _
                "Union All  " & _
                "Select  'SURD' Type,Opbillmast.Op_No,Opbillmast.Opd_Date, " & _
                "Patsurgery.Sr_Slno Slno,Patsurgery.Srd_Date Invdate,NVL(Patinsurance.OP_MAXCEILING,0) OPCEILING,Initcap(Procategory.Pcc_Desc) Cptcode, " & _
                "Procategory.Pcc_Desc Itemdesc,Procategory.Pcc_Alias InternalCode,1 Qty,0 Loose,Nvl(Patsurdetl.Srn_Amount,0) Gross,Nvl(Patsurdetl.Srn_Discount,0) Discount, " & _
                "0 Deduct,Nvl(Rpn_Copaymentper,0) Copayper,Nvl(Patsurdetl.Rpn_Copayment,0) Copayment, " & _
                "Decode(Opbillmast.Opc_Cacr,'R',(Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',0,  " & _
                "Decode(Nvl(Patsurdetl.Rpc_Scheme,'N'),'N',(Nvl(Patsurdetl.Srn_Amount,0)  - Nvl(Patsurdetl.Srn_Discount,0)),(Nvl(Patsurdetl.Rpn_Copayment,0)))+ nvl(Patsurdetl.PSN_TOTTAXCH,0))),Decode(Nvl(Patsurdetl.Rpc_Scheme,'N'),'N',(Nvl(Patsurdetl.Srn_Amount,0)  - Nvl(Patsurdetl.Srn_Discount,0)))) Ptpay, " & _
                "Decode(Opbillmast.Opc_Cacr,'R',(Decode(Nvl(Opbillmast.Sc_Code,'-'),'-',Nvl(Patsurdetl.Srn_Amount,0)  - Nvl(Patsurdetl.Srn_Discount,0),  " & _
                "Decode(Nvl(Patsurdetl.Rpc_Scheme,'N'),'N',0,(Nvl(Patsurdetl.Srn_Amount,0)  - Nvl(Patsurdetl.Srn_Discount,0))-(Nvl(Patsurdetl.Rpn_Copayment,0))))+ nvl(Patsurdetl.PSN_TOTTAXCR,0)),0) Claim,Nvl(Opbillmast.opn_copayded_credit,0) TopupAmt  " & _
                " ,Patsurdetl.SRC_ACTIVITYID ACTIVITYID  " & _
                "From Opbillmast,Patsurgery,Patsurdetl,Procategory,Doctor,Patinsurance  " & _
                "Where Opbillmast.Opc_Slno = Patsurdetl.Opc_Slno And Patsurgery.Sr_Slno = Patsurdetl.Sr_Slno  " & _
                "And Patsurdetl.Pc_Code = Procategory.Pc_Code And Doctor.Do_Code = Patsurgery.Src_Chdocode  " & _
                "And Nvl(Opbillmast.Opn_Cancel,'N') = 'N' And Nvl(Patsurgery.Src_Cancel,'N') = 'N'  " & _
                "And Nvl(Patsurdetl.Src_Cancel,'N') = 'N' And Opbillmast.Opc_Cacr = 'R'  "

                ' Bill and MH_CODE tests for the SURD branch.
                strsql &= "And Opbillmast.Opc_Slno =  '" & strModuleNo & "'" & _
                " AND nvl(Opbillmast.MH_CODE,'" & strHoCode & "') = '" & strHoCode & "' "
                ' Closes the union. Because Op_No, Opd_Date and OPCEILING are grouping keys, rows
                ' merge only within one bill header and insurance ceiling; every other column is
                ' summed.
                strsql &= "And Opbillmast.PT_NO = Patinsurance.PT_NO(+) " & _
                "And Opbillmast.INS_SLNO = Patinsurance.INS_SLNO(+) " & _
                "  ) " & _
                        "GROUP BY Type, " & _
                        "  Op_No, " & _
                        "  Opd_Date, " & _
                        "  Slno, " & _
                        "  Invdate, " & _
                        "  OPCEILING, " & _
                        "  Cptcode, " & _
                        "  Itemdesc, " & _
                        "  InternalCode, " & _
                        "  ACTIVITYID"

            End If

            ' When no BillMode matched, CommandText is empty and ExecuteReader throws, which the
            ' Catch turns into Nothing.
            oledbcmd.CommandText = strsql
            ' Using closes the reader before Finally disposes the command and connection.
            Using oledbreader As OleDbDataReader = oledbcmd.ExecuteReader()
                ' Load builds the columns from the reader's schema, so the column names are the
                ' aliases of the chosen mode's outermost select.
                dt.Load(oledbreader)
            End Using
            ' Assigning to the function name sets the return value; Finally still runs afterwards.
            GetOPInvoices = dt
        Catch ex As Exception
            ' The log line records the declaring class and method names, the exception message and
            ' the request's RawUrl, and passes the exception itself to SaveTextToFile.
            objappset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' After any failure callers get Nothing rather than an empty table and must test for
            ' it.
            GetOPInvoices = Nothing

        Finally
            ' Runs on success and on failure; disposing the connection also closes it.
            oledbcmd.Dispose()
            oledbcon.Dispose()
        End Try

    End Function

#End Region

End Class
