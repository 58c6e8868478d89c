' Builds and runs one large Oracle UNION ALL query that lists every non-cancelled charge line tied
' to a single Disbillmast bill. Each branch draws on one source of charges: services, room rent,
' Patsurother items, Billmast lines and their refunds, Pbillmast lines and Mretdetl returns,
' visits, nursing room charges, surgery fee parts, surgery detail lines and Canbillmast bills.
' Every branch maps its source onto the same column layout of gross, discount, net, patient-pay
' and claim amounts. LoadIPInvoices concatenates the SQL and binds the bill serial and the
' session's hoCode by position, three values per branch. It then loads the reader into a DataTable
' and logs any failure through AppSettings.
Imports System.Data.SqlClient
Imports Cylaza.Sysatro.CAS.SqlDataLayer.AppSettings
Imports System.Web
Imports System.Web.HttpContext
Imports System.xml

Partial Public Class DiagnoLinkDAL

#Region "CreditBillInsurance"
    ''' <summary>
    ''' Returns the charge lines of the Disbillmast row whose Dmc_Slno equals ModuleNo. In most
    ''' branches the admission's IPC_MHCODE must equal the session hoCode or be null. Rows come back
    ''' in branch order because the query has no ORDER BY, so callers cannot rely on date or serial
    ''' order. If anything throws, the Catch logs it and has no Return, so the function then yields
    ''' Nothing instead of a table.
    ''' </summary>
    Function LoadIPInvoices(ByVal ModuleNo As String) As DataTable
        ' Only this table is handed back to the caller; the command and connection are released in
        ' Finally.
        Dim dt As New DataTable
        ' AppSettings supplies both the connection string and the SaveTextToFile logger used in
        ' the Catch block.
        Dim os As New AppSettings
        ' Cmd and Con are declared before Try so that the Finally block can reach them and dispose
        ' them however the Try ends.
        Dim Cmd As New OleDb.OleDbCommand
        Dim Con As New OleDb.OleDbConnection
        Try
            Dim QueryString As String = ""
            ' The SQL below uses DECODE, NVL and the (+) outer-join marker, all Oracle syntax, so
            ' the connection string must point at an Oracle database.
            Con.ConnectionString = os.GetConnectionString()
            Con.Open()
            Cmd.Connection = Con
            ' First branch: Patservice lines typed 'SVR'. A UNION ALL takes its column names from
            ' its first query, so these aliases name every column of the result. Each later branch
            ' must supply the same number of columns in the same order with compatible types;
            ' whatever aliases a later branch uses do not rename anything.
            QueryString = " Select  'SVR' Type,Patservice.Sv_Slno Slno,Patservice.Svd_Date InvDate, "
            ' Net keeps an amount only when Dmc_Cacr is 'R', otherwise 0. With no Sc_Code (NVL
            ' turns null into '-') it is the whole line, qty*rate-discount. With an Sc_Code and
            ' Rpc_Scheme 'N' or null it is 0, and with any other scheme it is the line minus
            ' Ip_Copayment. Example: qty 2, rate 50, discount 10, copayment 15 gives 90, 0 or 75
            ' for those three cases.
            QueryString &= " DECODE ( Disbillmast.Dmc_Cacr, 'R', (DECODE ( NVL (Ipadmiss.Sc_Code, '-'),  '-', (NVL (Patservice.Svn_Qty, 0) * NVL (Patservice.Svn_Rate, 0)) - NVL (Patservice.Svn_Disamt, 0), DECODE (  NVL (Patservice.Rpc_Scheme, 'N'), 'N', 0,  (NVL (Patservice.Svn_Qty, 0) * NVL (Patservice.Svn_Rate, 0)) - NVL (Patservice.Svn_Disamt, 0) - NVL (Patservice.Ip_Copayment, 0)))), 0)  Net,"
            QueryString &= "Prodescription.Cpt_Code Cptcode,Prodescription.Pdc_Desc Itemdesc, Prodescription.Pdc_Alias InternalCodeIP, Nvl(Svn_Qty,0) Qty,  "
            ' Gross is qty*rate before discount and Discount is Svn_Disamt, so Gross - Discount is
            ' the line amount that Net, Ptpay and Claim divide up (100 - 10 = 90 in the example
            ' above). Loose and Deduct are fixed at 0 in this branch.
            QueryString &= "0 Loose,(Nvl(Patservice.Svn_Qty,0) * Nvl(Patservice.Svn_Rate,0)) Gross,Nvl(Patservice.Svn_Disamt,0) Discount, "
            ' Ptpay complements Net on 'R' bills. With no Sc_Code it is 0, with scheme 'N' it is
            ' the whole line, and otherwise it is Ip_Copayment. In the example that gives 0, 90 or
            ' 15, so Net + Ptpay is 90 in each case. On other bills the inner DECODE has no
            ' default, so Ptpay is the line amount when the scheme is 'N' and NULL otherwise.
            QueryString &= "0 Deduct,Nvl(IP_COPAYMENTPER,0) Copayper,Decode(Disbillmast.Dmc_Cacr,'R',  "
            QueryString &= "(Decode( Nvl(Ipadmiss.Sc_Code,'-'),'-',0,Decode(Nvl(Patservice.Rpc_Scheme,'N'),'N',  "
            QueryString &= "(Nvl(Patservice.Svn_Qty,0) * Nvl(Patservice.Svn_Rate,0))- Nvl(Patservice.Svn_Disamt,0),  "
            QueryString &= "Nvl(Patservice.Ip_Copayment,0)))),Decode(Nvl(Patservice.Rpc_Scheme,'N'),'N',  "
            QueryString &= "(Nvl(Patservice.Svn_Qty,0) * Nvl(Patservice.Svn_Rate,0))- Nvl(Patservice.Svn_Disamt,0))) Ptpay,Decode(Disbillmast.Dmc_Cacr,'R',  "
            ' Claim uses the same expression as Net, so the two columns only stay equal while they
            ' are edited together in every branch.
            QueryString &= "(Decode( Nvl(Ipadmiss.Sc_Code,'-'),'-',(Nvl(Patservice.Svn_Qty,0)* Nvl(Patservice.Svn_Rate,0))-  "
            QueryString &= "Nvl(Patservice.Svn_Disamt,0),Decode(Nvl(Patservice.Rpc_Scheme,'N'),'N',0,  "
            QueryString &= "(Nvl(Patservice.Svn_Qty,0) * Nvl(Patservice.Svn_Rate,0))- Nvl(Patservice.Svn_Disamt,0) -  "
            ' Refund is blank here; only the refund branch sets 'REF'. topupamt repeats the
            ' bill-level DMN_COPAYDED_CREDIT on every row of this branch, so summing the column
            ' over rows counts it once per row.
            QueryString &= "Nvl(Patservice.Ip_Copayment,0)))),0) Claim,'' Refund,nvl(disbillmast.DMN_COPAYDED_CREDIT,0)topupamt, "
            ' DrgProc, Drg_code, Romcode and Activityid carry data only in this branch. Every
            ' later branch fills them with '' (NULL in Oracle) or 0 to keep the layout. encounter
            ' is the encounter type's ECC_DRGREQ, defaulting to 'N'.
            QueryString &= "Nvl(Prodescription.PDC_DRGPROC,'N') DrgProc,Patservice.SVC_CPTCODE Drg_code,Ipadmiss.IPN_RMCODE Romcode,nvl(ECC_DRGREQ,'N')encounter,nvl(Patservice.SVC_ACTIVITYID,'')Activityid "
            ' The joins are written in the WHERE clause. Doctor is joined but none of its columns
            ' are selected, so it only filters: a line whose Do_Code has no Doctor row produces no
            ' output.
            QueryString &= "From Patservice,Disbillmast,Ipadmiss,Prodescription,Doctor,encountertype  "
            QueryString &= "Where Patservice.Dmc_Slno = Disbillmast.Dmc_Slno And Disbillmast.Ip_No = Ipadmiss.Ip_No  "
            QueryString &= "And Patservice.Do_Code = Doctor.Do_Code And Patservice.Pd_Code = Prodescription.Pd_Code  "
            ' This branch filters on Svc_Cancel and, like the other branches, on
            ' Disbillmast.Dmc_Cancel.
            QueryString &= "And Nvl(Patservice.Svc_Cancel,'N') = 'N' And Nvl(Disbillmast.Dmc_Cancel,'N') = 'N'  "
            ' (+) makes encountertype the optional side of the join. An admission with no matching
            ' encounter type still yields rows, and its null ECC_DRGREQ shows as encounter 'N'.
            ' Every branch repeats this join.
            QueryString &= "And encountertype.ec_code(+)=ipadmiss.IPC_ECCODE "
            ' Every branch ends with these three markers: bill serial, then hoCode, then hoCode
            ' again. NVL(IPC_MHCODE, hoCode) = hoCode accepts admissions whose IPC_MHCODE equals
            ' hoCode, and also those where it is null, because the null is replaced by the value
            ' it is compared with.
            QueryString &= "And Disbillmast.Dmc_Slno = ? AND nvl(Ipadmiss.IPC_MHCODE,?) = ? "
            ' UNION ALL keeps duplicate rows, so identical lines from different sources stay
            ' separate, as do the several surgery-fee rows of one Sr_Slno further down.
            QueryString &= "union All "

            ' Room-rent rows ('RMR') are built in two stages. The inline view totals Disrmrentdetl
            ' per category and rent record, and this outer select turns each total into a row with
            ' Qty 1 and Gross = Netamt + Discount. Its Net, Ptpay and Claim depend only on Sc_Code
            ' and Rpc_Scheme, not on Dmc_Cacr, and topupamt is 0.
            QueryString &= "Select  'RMR' Type,Dmc_Slno Slno,Dmd_Date InvDate,"
            ' Example: rent rows of 200 x 3 days less 50 and 100 x 2 days less 0 give Netamt 750
            ' and Discount 50, so Gross is 800. With an Sc_Code, a scheme other than 'N' and Copay
            ' 100, Net and Claim are 650 and Ptpay is 100. With no Sc_Code, Net is 750 and Ptpay
            ' is 0.
            QueryString &= "DECODE (  NVL (Sc_Code, '-'), '-', Netamt,   DECODE (NVL (Rpc_Scheme, 'N'), 'N', 0, (Netamt) - (Copay)))  Net,"
            QueryString &= "Cptcode,Itemdesc,InternalCodeIP,1 Qty,0 Loose,Netamt+Discount Gross,Discount, "
            QueryString &= "0 Deduct,Copayper,Decode(Nvl(Sc_Code,'-'),'-',0,Decode(Nvl(Rpc_Scheme,'N'),'N',(Netamt),(Copay))) Ptpay, "
            QueryString &= "Decode(Nvl(Sc_Code,'-'),'-',Netamt,Decode(Nvl(Rpc_Scheme,'N'),'N',0,(Netamt)-(Copay))) Claim,'' Refund,0 topupamt,'' DrgProc,'' Drg_code,0 Romcode,encounter,'' Activityid "
            QueryString &= "From (  "
            ' Slno and InvDate here are the bill's own Dmc_Slno and Dmd_Date, so every room-rent
            ' row of a bill shares them.
            QueryString &= "Select Disbillmast.Dmc_Slno,Disbillmast.Dmd_Date,Procategory.Pcc_Eclaimcode Cptcode,Procategory.Pcc_Desc Itemdesc,Procategory.Pcc_Alias InternalCodeIP,  "
            ' Netamt sums amount * days - discount over the grouped Disrmrentdetl rows, and NVL
            ' treats any missing factor as 0.
            QueryString &= "Sum(Nvl(Disrmrentdetl.Rdn_Disamt,0)) Discount,Sum((Nvl(Disrmrentdetl.Rdn_Amount,0) * Nvl(Disrmrentdetl.Rdn_Days,0)) - Nvl(Disrmrentdetl.Rdn_Disamt,0)) Netamt,  "
            ' Copay is a correlated subquery that totals Disbilldetl.Rpn_Copayment for this bill
            ' and category. When no such rows exist the SUM is NULL rather than 0, and Netamt -
            ' Copay in the outer select is then NULL too.
            QueryString &= "0 Deduct,(Select Sum(Nvl(Disbilldetl.Rpn_Copayment,0)) From Disbilldetl Where Dmc_Slno = Disbillmast.Dmc_Slno  "
            ' Copayper totals Rdn_Coper over the Rmrentdetl rows that match Rm_Slno, Ip_No,
            ' Pc_Code, Rt_Code and Rmc_Occupby. Those columns are listed in GROUP BY so that the
            ' correlated subquery can refer to them.
            QueryString &= "And Pc_Code = Disrmrentdetl.Pc_Code)  Copay,(Select Sum(Nvl(Rmrentdetl.Rdn_Coper,0)) From Rmrentdetl Where Rmrentdetl.Rm_Slno = Disrmrentdetl.Rm_Slno  "
            QueryString &= "And Rmrentdetl.Ip_No = Disrmrentdetl.Ip_No "
            QueryString &= "And Rmrentdetl.Pc_Code = Disrmrentdetl.Pc_Code "
            QueryString &= "And Rmrentdetl.Rt_Code = Disrmrentdetl.Rt_Code "
            QueryString &= "And Rmrentdetl.Rmc_Occupby = Disrmrentdetl.Rmc_Occupby) Copayper, "
            QueryString &= "Doctor.Doc_Regno Doc_Moh,Ipadmiss.Sc_Code,Disrmrentdetl.Rpc_Scheme,  "
            QueryString &= "Nvl(Pcc_Eclaimtype,3) Eclaimtype  "
            QueryString &= ",'' DrgProc,'' Drg_code,0 Romcode,nvl(ECC_DRGREQ,'N')encounter,'' Activityid "
            QueryString &= "From Disbillmast,Disrmrentdetl,Doctor,Procategory,Ipadmiss,encountertype  "
            QueryString &= "Where Disbillmast.Dmc_Slno = Disrmrentdetl.Dmc_Slno And Disbillmast.Do_Code = Doctor.Do_Code  "
            QueryString &= "And Disrmrentdetl.Pc_Code = Procategory.Pc_Code And Disbillmast.Ip_No = Ipadmiss.Ip_No  "
            QueryString &= "And Nvl(Disbillmast.Dmc_Cancel,'N') = 'N'   "
            QueryString &= "And encountertype.ec_code(+)=ipadmiss.IPC_ECCODE "
            QueryString &= "And Disbillmast.Dmc_Slno =  ? AND nvl(Ipadmiss.IPC_MHCODE,?) = ? "
            ' Grouping on Rm_Slno, Rt_Code and Rmc_Occupby as well as the category means one
            ' category can yield several RMR rows, one per distinct combination of those values.
            QueryString &= "Group By Disbillmast.Dmc_Slno,Disbillmast.Dmd_Date,Procategory.Pcc_Eclaimcode,Procategory.Pcc_Desc,Procategory.Pcc_Alias, Disrmrentdetl.Pc_Code, "
            QueryString &= "Doctor.Doc_Regno,Ipadmiss.Sc_Code,Disrmrentdetl.Rpc_Scheme,Nvl(Pcc_Eclaimtype,3),Disrmrentdetl.Rm_Slno,Disrmrentdetl.Ip_No, "
            QueryString &= "Disrmrentdetl.Pc_Code,Disrmrentdetl.Rt_Code,Disrmrentdetl.Rmc_Occupby,encountertype.ECC_DRGREQ   "
            ' HAVING removes groups whose net rent totals exactly zero, for example 100 x 2 days
            ' fully discounted by 200. Such groups produce no row at all.
            QueryString &= "Having Sum((Nvl(Disrmrentdetl.Rdn_Amount,0) * Nvl(Disrmrentdetl.Rdn_Days,0)) - Nvl(Disrmrentdetl.Rdn_Disamt,0))  <> 0  "
            QueryString &= ")   "
            QueryString &= "Union All "


            ' 'OTH' rows are Patsurother items under a surgery of this bill, and Disbillmast,
            ' Patsurgery and Patsurother must all be uncancelled. Pdn_Amount is treated as already
            ' discounted: Gross adds Srn_Discount back, and Net, Claim and Ptpay divide Pdn_Amount
            ' itself. Example: 180 with discount 20 and copayment 30 under a scheme gives Gross
            ' 200, Net 150 and Ptpay 30.
            QueryString &= "Select  'OTH' Type,Patsurother.Sr_Slno Slno,Patsurother.Srd_Date InvDate, "
            QueryString &= "DECODE ( Disbillmast.Dmc_Cacr, 'R', (DECODE ( NVL (Ipadmiss.Sc_Code, '-'), '-', NVL (Patsurother.Pdn_Amount, 0), DECODE ( NVL (Patsurother.Rpc_Scheme, 'N'), 'N', 0, (NVL (Patsurother.Pdn_Amount, 0))  - (NVL (Patsurother.Rpn_Copayment, 0))))), 0)  Net,"
            QueryString &= "Prodescription.Cpt_Code Cptcode,Prodescription.Pdc_Desc Itemdesc,Prodescription.Pdc_Alias InternalCodeIP, Nvl(Srn_Qty,0) Qty,0 Loose, "
            QueryString &= "Nvl(Patsurother.Pdn_Amount,0)+Nvl(Patsurother.Srn_Discount,0) Gross,Nvl(Patsurother.Srn_Discount,0) Discount, "
            QueryString &= "0 Deduct,Nvl(Rpn_Copaymentper,0) Copayper,Decode(Disbillmast.Dmc_Cacr,'R',  "
            QueryString &= "(Decode(Nvl(Ipadmiss.Sc_Code,'-'),'-',0,Decode(Nvl(Patsurother.Rpc_Scheme,'N'),'N',(Nvl(Patsurother.Pdn_Amount,0)"
            QueryString &= "),(Nvl(Patsurother.Rpn_Copayment,0))))),Decode(Nvl(Patsurother.Rpc_Scheme,'N'),'N',(Nvl(Patsurother.Pdn_Amount,0)"
            QueryString &= "))) Ptpay,  "
            QueryString &= "Decode(Disbillmast.Dmc_Cacr,'R',  "
            QueryString &= "(Decode(Nvl(Ipadmiss.Sc_Code,'-'),'-',Nvl(Patsurother.Pdn_Amount,0)"
            QueryString &= ",Decode(Nvl(Patsurother.Rpc_Scheme,'N'),'N',0,(Nvl(Patsurother.Pdn_Amount,0)"
            QueryString &= ")-(Nvl(Patsurother.Rpn_Copayment,0))))),0) Claim,'' Refund,nvl(disbillmast.DMN_COPAYDED_CREDIT,0)topupamt "
            QueryString &= ",'' DrgProc,'' Drg_code,0 Romcode,nvl(ECC_DRGREQ,'N')encounter,'' Activityid "
            QueryString &= "From Patsurother,Patsurgery,Disbillmast,Ipadmiss,Doctor,Prodescription,encountertype  "
            QueryString &= "Where Disbillmast.Dmc_Slno = Patsurgery.Dmc_Slno And Patsurgery.Sr_Slno = Patsurother.Sr_Slno  "
            QueryString &= "And Disbillmast.Ip_No = Ipadmiss.Ip_No And Patsurgery.Src_Chdocode = Doctor.Do_Code  "
            QueryString &= "And Patsurother.Pd_Code = Prodescription.Pd_Code And Nvl(Disbillmast.Dmc_Cancel,'N') = 'N'  "
            QueryString &= "And Nvl(Patsurgery.Src_Cancel,'N') = 'N' And Nvl(Patsurother.Src_Cancel,'N') = 'N'  "
            QueryString &= "And encountertype.ec_code(+)=ipadmiss.IPC_ECCODE "
            QueryString &= "And Disbillmast.Dmc_Slno =  ? AND nvl(Ipadmiss.IPC_MHCODE,?) = ? "
            QueryString &= "Union All  "

            ' 'BIL' rows are Billdetl lines of Billmast bills linked to this bill through
            ' Billmast.Dmc_Slno. Only uncancelled Billmast rows with Bmc_Cacr 'I' count. The line
            ' amount is Pdn_Qty * Pdn_Rate - Bmn_Disamt, split with Rpn_Copayment in the same way
            ' as the SVR branch.
            QueryString &= "Select  'BIL' Type,Billdetl.Bmc_Slno Slno,Billdetl.Bmd_Date InvDate, "
            QueryString &= " DECODE ( Disbillmast.Dmc_Cacr, 'R', (DECODE ( NVL (Ipadmiss.Sc_Code, '-'), '-', (NVL (Billdetl.Pdn_Qty, 0) * NVL (Billdetl.Pdn_Rate, 0)) - NVL (Billdetl.Bmn_Disamt, 0), DECODE ( NVL (Billdetl.Rpc_Scheme, 'N'), 'N', 0, ( (NVL (Billdetl.Pdn_Qty, 0) * NVL (Billdetl.Pdn_Rate, 0))  - NVL (Billdetl.Bmn_Disamt, 0))  - (NVL (Billdetl.Rpn_Copayment, 0))))),  0)  Net,"
            QueryString &= "Prodescription.Cpt_Code Cptcode,Prodescription.Pdc_Desc Itemdesc,Prodescription.Pdc_Alias InternalCodeIP, "
            QueryString &= "Nvl(Billdetl.Pdn_Qty,0) Qty,0 Loose,Nvl(Billdetl.Pdn_Qty,0) * Nvl(Billdetl.Pdn_Rate,0) Gross, "
            QueryString &= "Nvl(Billdetl.Bmn_Disamt,0) Dscount,0 Deduct,Nvl(Rpn_Copaymentper,0) Copayper, "
            QueryString &= "Decode(Disbillmast.Dmc_Cacr,'R',  "
            QueryString &= "(Decode(Nvl(Ipadmiss.Sc_Code,'-'),'-',0,Decode(Nvl(Billdetl.Rpc_Scheme,'N'),'N',((Nvl(Billdetl.Pdn_Qty,0) *  "
            QueryString &= "Nvl(Billdetl.Pdn_Rate,0)) - Nvl(Billdetl.Bmn_Disamt,0)),(Nvl(Billdetl.Rpn_Copayment,0))))),Decode(Nvl(Billdetl.Rpc_Scheme,'N'),'N',((Nvl(Billdetl.Pdn_Qty,0) *  "
            QueryString &= "Nvl(Billdetl.Pdn_Rate,0)) - Nvl(Billdetl.Bmn_Disamt,0)))) Ptpay, "
            QueryString &= "Decode(Disbillmast.Dmc_Cacr,'R',  "
            QueryString &= "(Decode(Nvl(Ipadmiss.Sc_Code,'-'),'-',(Nvl(Billdetl.Pdn_Qty,0) * Nvl(Billdetl.Pdn_Rate,0)) -  "
            QueryString &= "Nvl(Billdetl.Bmn_Disamt,0),Decode(Nvl(Billdetl.Rpc_Scheme,'N'),'N',0,((Nvl(Billdetl.Pdn_Qty,0) *  "
            QueryString &= "Nvl(Billdetl.Pdn_Rate,0)) - Nvl(Billdetl.Bmn_Disamt,0))-(Nvl(Billdetl.Rpn_Copayment,0))))),0) Claim,'' Refund,nvl(disbillmast.DMN_COPAYDED_CREDIT,0)topupamt "
            QueryString &= ",'' DrgProc,'' Drg_code,0 Romcode,nvl(ECC_DRGREQ,'N')encounter,'' Activityid "
            QueryString &= "From Billdetl,Billmast,Disbillmast,Ipadmiss,Doctor,Prodescription,encountertype  "
            QueryString &= "Where Disbillmast.Dmc_Slno = Billmast.Dmc_Slno And Billmast.Bmc_Slno = Billdetl.Bmc_Slno  "
            QueryString &= "And Disbillmast.Ip_No = Ipadmiss.Ip_No  "
            ' The doctor is chosen per line. When Billmast.Pk_Code is null or 'N' the bill's
            ' Do_Code is used, otherwise the line's Bmc_Do_Code; the row is kept only if that code
            ' exists in Doctor.
            QueryString &= "And Decode(Nvl(Billmast.Pk_Code,'N'),'N',Billmast.Do_Code,Billdetl.Bmc_Do_Code) = Doctor.Do_Code  "
            QueryString &= "And Billdetl.Pd_Code = Prodescription.Pd_Code And Nvl(Disbillmast.Dmc_Cancel,'N') = 'N'  "
            QueryString &= "And Nvl(Billmast.Bmc_Cancel,'N') = 'N' And Billmast.Bmc_Cacr = 'I'  "
            QueryString &= "And encountertype.ec_code(+)=ipadmiss.IPC_ECCODE "
            QueryString &= "And Disbillmast.Dmc_Slno = ? AND nvl(Ipadmiss.IPC_MHCODE,?) = ? "
            QueryString &= "Union All  "

            ' Refund rows reuse Type 'BIL' and take Slno and InvDate from the original Billmast,
            ' so only Refund = 'REF' separates them from sale rows. Every amount is multiplied by
            ' -1 so that refund rows offset the sales when summed. Qty, Copayper and topupamt are
            ' 0, so a refund neither changes quantities nor repeats the top-up.
            QueryString &= "Select  'BIL' Type,Billmast.Bmc_Slno Slno,Billmast.Bmd_Date InvDate, "
            ' Example on an 'R' bill with an Sc_Code and a non-'N' scheme: Rfn_Netamt 60,
            ' Rfn_Disamt 5 and Rpn_Rtcopayment 10 give Net -50, Gross -65, Discount -5 and Ptpay
            ' -10.
            QueryString &= " DECODE (  Disbillmast.Dmc_Cacr,  'R', (DECODE (  NVL (Ipadmiss.Sc_Code, '-'), '-', NVL (Refundbilldetl.Rfn_Netamt, 0), DECODE ( NVL (Refundbilldetl.Rpc_Scheme, 'N'), 'N', 0, (NVL (Refundbilldetl.Rfn_Netamt, 0)) - (NVL (Refundbilldetl.Rpn_Rtcopayment, 0))))),  0)  * -1    Net,"
            QueryString &= "Prodescription.Cpt_Code Cptcode,Prodescription.Pdc_Desc Itemdesc,Prodescription.Pdc_Alias InternalCodeIP,  "
            QueryString &= "0 Qty,0 Loose,(Nvl(Refundbilldetl.Rfn_Netamt,0) + Nvl(Refundbilldetl.Rfn_Disamt,0)) * -1 Gross, "
            QueryString &= "Nvl(Refundbilldetl.Rfn_Disamt,0) * -1 Discount,0 Deduct,0 Copayper,Decode(Disbillmast.Dmc_Cacr,'R',  "
            QueryString &= "(Decode(Nvl(Ipadmiss.Sc_Code,'-'),'-',0,  "
            QueryString &= "Decode(Nvl(Refundbilldetl.Rpc_Scheme,'N'),'N',(Nvl(Refundbilldetl.Rfn_Netamt,0)),  "
            QueryString &= "(Nvl(Refundbilldetl.Rpn_Rtcopayment,0))))),Decode(Nvl(Refundbilldetl.Rpc_Scheme,'N'),'N',(Nvl(Refundbilldetl.Rfn_Netamt,0)))) * -1 Ptpay, "
            QueryString &= "Decode(Disbillmast.Dmc_Cacr,'R',  "
            QueryString &= "(Decode(Nvl(Ipadmiss.Sc_Code,'-'),'-',Nvl(Refundbilldetl.Rfn_Netamt,0),  "
            QueryString &= "Decode(Nvl(Refundbilldetl.Rpc_Scheme,'N'),'N',0,(Nvl(Refundbilldetl.Rfn_Netamt,0))-  "
            QueryString &= "(Nvl(Refundbilldetl.Rpn_Rtcopayment,0))))),0) * -1 Net,'REF' Refund,0 topupamt "
            QueryString &= ",'' DrgProc,'' Drg_code,0 Romcode,nvl(ECC_DRGREQ,'N')encounter,'' Activityid "
            QueryString &= "From Disbillmast,Billmast,Billdetl,Refundbillmast,Refundbilldetl,Ipadmiss,Doctor,Prodescription,encountertype  "
            ' Each refund detail is tied to its original bill line through Bmc_Slno and Bmc_Cnt.
            ' Refundbillmast must also be uncancelled and carry Rfc_Cacr 'I'.
            QueryString &= "Where Disbillmast.Dmc_Slno = Billmast.Dmc_Slno And Billmast.Bmc_Slno = Refundbillmast.Bmc_Slno  "
            QueryString &= "And Billmast.Bmc_Slno = Billdetl.Bmc_Slno And Billdetl.Bmc_Slno = Refundbilldetl.Bmc_Slno  "
            QueryString &= "And Refundbilldetl.Bmc_Cnt = Billdetl.Bmc_Cnt And Refundbillmast.Rfc_Slno = Refundbilldetl.Rfc_Slno  "
            QueryString &= "And Disbillmast.Ip_No = Ipadmiss.Ip_No  "
            QueryString &= "And Decode(Nvl(Billmast.Pk_Code,'N'),'N',Billmast.Do_Code,Billdetl.Bmc_Do_Code) = Doctor.Do_Code  "
            QueryString &= "And Refundbilldetl.Pd_Code = Prodescription.Pd_Code And Nvl(Disbillmast.Dmc_Cancel,'N') = 'N'  "
            QueryString &= "And Nvl(Billmast.Bmc_Cancel,'N') = 'N' And Nvl(Refundbillmast.Rfc_Cancel,'N') = 'N'  "
            QueryString &= "And Billmast.Bmc_Cacr = 'I' And Refundbillmast.Rfc_Cacr = 'I'  "
            QueryString &= "And encountertype.ec_code(+)=ipadmiss.IPC_ECCODE "
            QueryString &= "And Disbillmast.Dmc_Slno = ? AND nvl(Ipadmiss.IPC_MHCODE,?) = ? "
            QueryString &= "Union All  "

            ' 'PBL' rows are Pbilldetl lines of uncancelled Pbillmast bills with Bmc_Cacr 'I',
            ' described by Meddesc, whose Itc_Drgcode fills Cptcode. As in OTH, Bdn_Amount is
            ' already net of Bmn_Disamt, so Gross adds that discount back.
            QueryString &= "Select  'PBL' Type,Pbillmast.Bmc_Slno Slno,Pbillmast.Bmd_Date InvDate, "
            QueryString &= "DECODE ( Disbillmast.Dmc_Cacr,  'R', (DECODE ( NVL (Ipadmiss.Sc_Code, '-'), '-', NVL (Pbilldetl.Bdn_Amount, 0), DECODE ( NVL (Pbilldetl.Rpc_Scheme, 'N'),  'N', 0, (NVL (Pbilldetl.Bdn_Amount, 0))- (NVL (Pbilldetl.Rpn_Copayment, 0))))), 0)  Net,"
            QueryString &= "Meddesc.Itc_Drgcode Cptcode,Meddesc.Itc_Desc Itemdesc,Meddesc.Itc_Alias InternalCodeIP, Nvl(Pbilldetl.Bdn_Qty,0) Qty,  "
            QueryString &= "0 Loose,Nvl(Pbilldetl.Bdn_Amount,0) + Nvl(Pbilldetl.Bmn_Disamt,0) Gross,Nvl(Pbilldetl.Bmn_Disamt,0) Discount, "
            QueryString &= "0 Deduct,Nvl(Rpn_Copaymentper,0) Copayper,Decode(Disbillmast.Dmc_Cacr,'R',  "
            QueryString &= "(Decode(Nvl(Ipadmiss.Sc_Code,'-'),'-',0,  "
            QueryString &= "Decode(Nvl(Pbilldetl.Rpc_Scheme,'N'),'N',(Nvl(Pbilldetl.Bdn_Amount,0)),(Nvl(Pbilldetl.Rpn_Copayment,0))))),Decode(Nvl(Pbilldetl.Rpc_Scheme,'N'),'N',(Nvl(Pbilldetl.Bdn_Amount,0)))) Ptpay, "
            QueryString &= "Decode(Disbillmast.Dmc_Cacr,'R',  "
            QueryString &= "(Decode(Nvl(Ipadmiss.Sc_Code,'-'),'-',Nvl(Pbilldetl.Bdn_Amount,0),  "
            QueryString &= "Decode(Nvl(Pbilldetl.Rpc_Scheme,'N'),'N',0,(Nvl(Pbilldetl.Bdn_Amount,0))-(Nvl(Pbilldetl.Rpn_Copayment,0))))),0) Net,'' Refund,nvl(disbillmast.DMN_COPAYDED_CREDIT,0)topupamt "
            QueryString &= ",'' DrgProc,'' Drg_code,0 Romcode,nvl(ECC_DRGREQ,'N')encounter,'' Activityid "
            QueryString &= "From Disbillmast,Pbillmast,Pbilldetl,Ipadmiss,Doctor,Meddesc,encountertype  "
            QueryString &= "Where Disbillmast.Dmc_Slno = Pbillmast.Dmc_Slno And Pbillmast.Bmc_Slno = Pbilldetl.Bmc_Slno  "
            ' Here the Doctor filter uses the bill-level Pbillmast.Do_Code, not a per-line code.
            QueryString &= "And Disbillmast.Ip_No = Ipadmiss.Ip_No And Pbillmast.Do_Code = Doctor.Do_Code  "
            QueryString &= "And Pbilldetl.It_Code = Meddesc.It_Code And Nvl(Disbillmast.Dmc_Cancel,'N') = 'N'  "
            QueryString &= "And Nvl(Pbillmast.Bmc_Cancel,'N') = 'N' And Pbillmast.Bmc_Cacr = 'I'  "
            QueryString &= "And encountertype.ec_code(+)=ipadmiss.IPC_ECCODE "
            QueryString &= "And Disbillmast.Dmc_Slno = ? AND nvl(Ipadmiss.IPC_MHCODE,?) = ? "
            QueryString &= "Union All  "

            ' Mretdetl returns appear as negative 'PBL' rows: Qty, Loose and every amount are
            ' multiplied by -1. Loose is non-zero only in this branch. Mrn_Amount counts as gross
            ' and Mrn_Disamt is subtracted from it. Example on an 'R' bill with an Sc_Code and a
            ' scheme: amount 40, discount 4 and return copay 6 give Gross -40, Net -30 and Ptpay
            ' -6.
            QueryString &= "Select  'PBL' Type,Pbillmast.Bmc_Slno Slno,Pbillmast.Bmd_Date InvDate, "
            QueryString &= " DECODE ( Disbillmast.Dmc_Cacr, 'R', (DECODE ( NVL (Ipadmiss.Sc_Code, '-'), '-', NVL (Mretdetl.Mrn_Amount, 0)- NVL (Mrn_Disamt, 0), DECODE (  NVL (Mretdetl.Rpc_Scheme, 'N'), 'N', 0, (NVL (Mretdetl.Mrn_Amount, 0) - NVL (Mrn_Disamt, 0)) - (NVL (Mretdetl.Rpn_Rtcopayment, 0))))), 0) * -1   Net,"
            QueryString &= "Meddesc.Itc_Drgcode Cptcode,Meddesc.Itc_Desc Itemdesc,Meddesc.Itc_Alias InternalCodeIP, Nvl(Mretdetl.Mrn_Qty,0) * -1 Qty, "
            QueryString &= "Nvl(Mrn_Loose,0) * -1 Loose,Nvl(Mretdetl.Mrn_Amount,0) * -1 Gross,Nvl(Mrn_Disamt,0) * -1 Discount, "
            QueryString &= "0 Deduct,0 Copayper,Decode(Disbillmast.Dmc_Cacr,'R',  "
            QueryString &= "(Decode(Nvl(Ipadmiss.Sc_Code,'-'),'-',0,Decode(Nvl(Mretdetl.Rpc_Scheme,'N'),'N',(Nvl(Mretdetl.Mrn_Amount,0)-Nvl(Mrn_Disamt,0)),  "
            QueryString &= "(Nvl(Mretdetl.Rpn_Rtcopayment,0))))),Decode(Nvl(Mretdetl.Rpc_Scheme,'N'),'N',(Nvl(Mretdetl.Mrn_Amount,0)-Nvl(Mrn_Disamt,0)))) * - 1 Ptpay,Decode(Disbillmast.Dmc_Cacr,'R',  "
            QueryString &= "(Decode(Nvl(Ipadmiss.Sc_Code,'-'),'-',Nvl(Mretdetl.Mrn_Amount,0)-  "
            QueryString &= "Nvl(Mrn_Disamt,0),Decode(Nvl(Mretdetl.Rpc_Scheme,'N'),'N',0,(Nvl(Mretdetl.Mrn_Amount,0)-Nvl(Mrn_Disamt,0))-  "
            QueryString &= "(Nvl(Mretdetl.Rpn_Rtcopayment,0))))),0) * - 1 Claim ,'' Refund,0 topupamt "
            QueryString &= ",'' DrgProc,'' Drg_code,0 Romcode,nvl(ECC_DRGREQ,'N')encounter,'' Activityid "
            QueryString &= "From Disbillmast,Pbillmast,Mretdetl,Ipadmiss,Doctor,Meddesc,encountertype  "
            QueryString &= "Where Disbillmast.Dmc_Slno = Pbillmast.Dmc_Slno And Pbillmast.Bmc_Slno = Mretdetl.Bmc_Slno  "
            QueryString &= "And Disbillmast.Ip_No = Ipadmiss.Ip_No And Pbillmast.Do_Code = Doctor.Do_Code  "
            QueryString &= "And Mretdetl.It_Code = Meddesc.It_Code And Nvl(Disbillmast.Dmc_Cancel,'N') = 'N'  "
            QueryString &= "And Nvl(Pbillmast.Bmc_Cancel,'N') = 'N' And Nvl(Mretdetl.Mrc_Cancel,'N') = 'N'  "
            ' Both the Pbillmast bill and the return line must carry 'I' in their Cacr columns,
            ' and the return line must be uncancelled.
            QueryString &= "And Pbillmast.Bmc_Cacr = 'I' And Mretdetl.Mrc_Cacr = 'I'  "
            QueryString &= "And encountertype.ec_code(+)=ipadmiss.IPC_ECCODE "
            QueryString &= "And Disbillmast.Dmc_Slno = ? AND nvl(Ipadmiss.IPC_MHCODE,?) = ? "
            QueryString &= "Union All  "

            ' 'VST' rows come from Patvisit. Their codes and description come from the Procategory
            ' that Ipparam.Ipc_Vscode names for the admission's IPC_MHCODE. Because of the
            ' Dmc_Cacr = 'R' filter, the Dmc_Cacr DECODE here takes its 'R' path. The Ipparam join
            ' also drops admissions whose IPC_MHCODE is null, even though the final NVL test would
            ' let them through.
            QueryString &= "Select  'VST' Type,Patvisit.Vs_Slno Slno,Vsd_Date Invdate, "
            QueryString &= " DECODE ( Disbillmast.Dmc_Cacr, 'R', ( (DECODE ( NVL (Ipadmiss.Sc_Code, '-'), '-', (NVL (Patvisit.Vsn_Rate, 0) - NVL (Patvisit.Vsn_Disamt, 0)),  DECODE ( NVL (Patvisit.Rpc_Scheme, 'N'), 'N', 0, (NVL (Patvisit.Vsn_Rate, 0))  - NVL (Patvisit.Vsn_Disamt, 0)  - NVL (Patvisit.Vsn_Copayment, 0))))), 0)  Net,"
            QueryString &= "Procategory.Pcc_Eclaimcode Cptcode,Procategory.PCC_DESC Itemdesc,Procategory.Pcc_Alias InternalCodeIP,  "
            ' Each visit counts as Qty 1 with Gross equal to Vsn_Rate. The line amount is the rate
            ' minus Vsn_Disamt, and Vsn_Copayment is the patient share under a scheme.
            QueryString &= "1 Qty,0 Loose,Nvl(Patvisit.Vsn_Rate,0) Gross,Nvl(Patvisit.Vsn_Disamt,0) Discount, "
            QueryString &= "0 Deduct,Nvl(Vsn_Copaymentper,0) Copayper,Decode(Disbillmast.Dmc_Cacr,'R',((Decode(Nvl(Ipadmiss.Sc_Code,'-'),'-',  "
            QueryString &= "0 ,Decode(Nvl(Patvisit.Rpc_Scheme,'N'),'N',(Nvl(Patvisit.Vsn_Rate,0)) - Nvl(Patvisit.Vsn_Disamt,0),Nvl(Patvisit.Vsn_Copayment,0))))),Decode(Nvl(Patvisit.Rpc_Scheme,'N'),'N',(Nvl(Patvisit.Vsn_Rate,0)) - Nvl(Patvisit.Vsn_Disamt,0))) Ptpay, "
            QueryString &= "Decode(Disbillmast.Dmc_Cacr,'R',((Decode(Nvl(Ipadmiss.Sc_Code,'-'),'-',  "
            QueryString &= "(Nvl(Patvisit.Vsn_Rate,0) - Nvl(Patvisit.Vsn_Disamt,0)) ,Decode(Nvl(Patvisit.Rpc_Scheme,'N'),'N',0,  "
            QueryString &= "(Nvl(Patvisit.Vsn_Rate,0)) - Nvl(Patvisit.Vsn_Disamt,0) - Nvl(Patvisit.Vsn_Copayment,0))))),0) Claim,'' Refund,nvl(disbillmast.DMN_COPAYDED_CREDIT,0)topupamt "
            QueryString &= ",'' DrgProc,'' Drg_code,0 Romcode,nvl(ECC_DRGREQ,'N')encounter,'' Activityid "
            QueryString &= "From Patvisit,Disbillmast,Doctor,Procategory,Ipparam,Ipadmiss,encountertype  "
            QueryString &= "Where Patvisit.Dmc_Slno = Disbillmast.Dmc_Slno And Ipparam.Ipc_Vscode = Procategory.Pc_Code  "
            QueryString &= "And Patvisit.Do_Code = Doctor.Do_Code And Ipadmiss.Ip_No = Disbillmast.Ip_No  "
            QueryString &= "And Nvl(Disbillmast.Dmc_Cancel,'N') = 'N'  "
            QueryString &= "And Nvl(Patvisit.Vsc_Cancel,'N') =  'N' And Disbillmast.Dmc_Cacr = 'R'  "
            QueryString &= "And encountertype.ec_code(+)=ipadmiss.IPC_ECCODE "
            QueryString &= "And Ipadmiss.IPC_MHCODE=Ipparam.MH_CODE "
            QueryString &= "And Disbillmast.Dmc_Slno = ? AND nvl(Ipadmiss.IPC_MHCODE,?) = ? "
            QueryString &= "Union All  "

            ' 'NUR' rows come from Disroomdetl, with Slno from Rm_Slno and the bill date as
            ' InvDate. Nothing is split by scheme or copayment. On an 'R' bill with no Sc_Code,
            ' the whole Drn_Nuramt * Drn_Days goes to Net and Claim. Otherwise the whole amount
            ' goes to Ptpay. For example, 300 x 4 days is 1200 either way.
            QueryString &= "Select  'NUR' Type,Rm_Slno Slno,Disbillmast.Dmd_Date InvDate, "
            QueryString &= " DECODE ( Disbillmast.Dmc_Cacr, 'R', (DECODE (NVL (Ipadmiss.Sc_Code, '-'), '-', NVL (Disroomdetl.Drn_Nuramt, 0)  * NVL (Disroomdetl.Drn_Days, 0),  0)),   0)  Net,"
            QueryString &= "Procategory.Pcc_Eclaimcode Cptcode,Procategory.Pcc_Desc Itemdesc,Procategory.Pcc_Alias InternalCodeIP,  "
            QueryString &= "1 Qty,0 Loose,Nvl(Disroomdetl.Drn_Nuramt,0) * Nvl(Disroomdetl.Drn_Days,0) Gross, "
            QueryString &= "0 Discount,0 Deduct,0 Copayper,Decode(Disbillmast.Dmc_Cacr,'R',(Decode(Nvl(Ipadmiss.Sc_Code,'-'),'-',0,  "
            QueryString &= "Nvl(Disroomdetl.Drn_Nuramt,0) * Nvl(Disroomdetl.Drn_Days,0))),Nvl(Disroomdetl.Drn_Nuramt,0) * Nvl(Disroomdetl.Drn_Days,0)) Ptpay, "
            QueryString &= "Decode(Disbillmast.Dmc_Cacr,'R',(Decode(Nvl(Ipadmiss.Sc_Code,'-'),'-',  "
            QueryString &= "Nvl(Disroomdetl.Drn_Nuramt,0) * Nvl(Disroomdetl.Drn_Days,0),0)),0) Net,'' Refund,nvl(disbillmast.DMN_COPAYDED_CREDIT,0)topupamt "
            QueryString &= ",'' DrgProc,'' Drg_code,0 Romcode,nvl(ECC_DRGREQ,'N')encounter,'' Activityid "
            QueryString &= "From Disroomdetl,Disbillmast,Ipadmiss,Doctor,Procategory,Ipparam,encountertype  "
            QueryString &= "Where Disroomdetl.Dmc_Slno = Disbillmast.Dmc_Slno And Ipadmiss.Ip_No = Disbillmast.Ip_No  "
            ' Procategory for nursing rows is the one named by Ipparam.Ipc_Nucode for the
            ' admission's IPC_MHCODE, so a null IPC_MHCODE finds no Ipparam row.
            QueryString &= "And Disbillmast.Do_Code = Doctor.Do_Code And Ipparam.Ipc_Nucode = Procategory.Pc_Code  "
            QueryString &= "And Nvl(Disbillmast.Dmc_Cancel,'N') = 'N'  "
            QueryString &= "And encountertype.ec_code(+)=ipadmiss.IPC_ECCODE "
            QueryString &= "And Ipadmiss.IPC_MHCODE=Ipparam.MH_CODE "
            QueryString &= "And Disbillmast.Dmc_Slno = ? AND nvl(Ipadmiss.IPC_MHCODE,?) = ? "
            QueryString &= "Union All  "

            ' Nine 'SUR' branches each read one fee from the same Patsurgery row: Srn_Operation,
            ' Srn_Theater, Srn_Chief, Srn_1Stasst, Srn_2Ndasst, Srn_3Rdasst, Srn_Guest, Srn_Antest
            ' and Srn_Antest2. One surgery can therefore yield up to nine rows sharing Sr_Slno,
            ' Srd_Date and the Surmast codes. Each fee has its own scheme and copay columns, and
            ' each branch requires Dmc_Cacr 'R'.
            QueryString &= "Select  'SUR' Type,Sr_Slno Slno,Srd_Date Invdate,"
            ' Only the Srn_Operation, Srn_Theater and Srn_Antest fees subtract a discount column;
            ' the others use the full fee. Example for this fee: 1000 less Srn_Operdis 100, with
            ' Srn_Opercopayamt 90 under a scheme, gives Gross 1000, Discount 100, Net and Claim
            ' 810, and Ptpay 90.
            QueryString &= "DECODE ( Disbillmast.Dmc_Cacr, 'R', (DECODE ( NVL (Ipadmiss.Sc_Code, '-'), '-', NVL (Srn_Operation, 0) - NVL (Patsurgery.Srn_Operdis, 0),  DECODE ( NVL (Patsurgery.Srn_Operscheme, 'N'), 'N', 0,  (NVL (Srn_Operation, 0)) - NVL (Patsurgery.Srn_Operdis, 0) - NVL (Patsurgery.Srn_Opercopayamt, 0)))),  0)  Net,"
            QueryString &= "Surmast.Src_Eclaimcode Cptcode, "
            QueryString &= "Surmast.Src_Desc Itemdesc,Surmast.Src_Alias InternalCodeIP,1 Qty,0 Loose,Nvl(Srn_Operation,0) Gross,Nvl(Patsurgery.Srn_Operdis,0) Discount, "
            QueryString &= "0 Deduct,Nvl(Srn_Opercopayper,0) Copayper,Decode(Disbillmast.Dmc_Cacr,'R',(Decode(Nvl(Ipadmiss.Sc_Code,'-'),'-',  "
            QueryString &= "0,Decode(Nvl(Patsurgery.Srn_Operscheme,'N'),'N',(Nvl(Srn_Operation,0))-Nvl(Patsurgery.Srn_Operdis,0), "
            QueryString &= "Nvl(Patsurgery.Srn_Opercopayamt,0)))),Decode(Nvl(Patsurgery.Srn_Operscheme,'N'),'N',(Nvl(Srn_Operation,0))-Nvl(Patsurgery.Srn_Operdis,0))) Ptpay, "
            QueryString &= "Decode(Disbillmast.Dmc_Cacr,'R',(Decode(Nvl(Ipadmiss.Sc_Code,'-'),'-',  "
            QueryString &= "Nvl(Srn_Operation,0)-Nvl(Patsurgery.Srn_Operdis,0),Decode(Nvl(Patsurgery.Srn_Operscheme,'N'),'N',0,  "
            QueryString &= "(Nvl(Srn_Operation,0))-Nvl(Patsurgery.Srn_Operdis,0)-Nvl(Patsurgery.Srn_Opercopayamt,0)))),0) Claim,'' Refund,nvl(disbillmast.DMN_COPAYDED_CREDIT,0)topupamt "
            QueryString &= ",'' DrgProc,'' Drg_code,0 Romcode,nvl(ECC_DRGREQ,'N')encounter,'' Activityid "
            QueryString &= "From Patsurgery,Disbillmast,Ipadmiss,Doctor,Surmast,encountertype  "
            ' The Srn_Operation, Srn_Theater and Srn_Chief branches filter Doctor on Src_Chdocode.
            ' Each of the other fee branches uses its own doctor column, so a fee is left out when
            ' its doctor column has no Doctor row.
            QueryString &= "Where Disbillmast.Dmc_Slno = Patsurgery.Dmc_Slno And Doctor.Do_Code = Patsurgery.Src_Chdocode  "
            QueryString &= "And Disbillmast.Ip_No = Ipadmiss.Ip_No And Patsurgery.Sr_Code = Surmast.Sr_Code  "
            QueryString &= "And Nvl(Patsurgery.Src_Cancel,'N') = 'N' And Nvl(Disbillmast.Dmc_Cancel,'N') = 'N'  "
            QueryString &= "And  Disbillmast.Dmc_Cacr = 'R'  "
            QueryString &= "And encountertype.ec_code(+)=ipadmiss.IPC_ECCODE "
            QueryString &= "And Disbillmast.Dmc_Slno = ? AND nvl(Ipadmiss.IPC_MHCODE,?) = ? "
            QueryString &= "Union All  "

            ' Srn_Theater fee: the same shape as the branch above, using Srn_Theardis as the
            ' discount, Srn_Therscheme as the scheme flag and Srn_Thercopayamt as the copay.
            QueryString &= "Select  'SUR' Type,Sr_Slno Slno,Srd_Date Invdate,"
            QueryString &= "DECODE ( Disbillmast.Dmc_Cacr, 'R', (DECODE ( NVL (Ipadmiss.Sc_Code, '-'), '-', NVL (Srn_Theater, 0) - NVL (Patsurgery.Srn_Theardis, 0),  DECODE ( NVL (Patsurgery.Srn_Therscheme, 'N'), 'N', 0,  (NVL (Srn_Theater, 0)) - NVL (Patsurgery.Srn_Theardis, 0)  - NVL (Patsurgery.Srn_Thercopayamt, 0)))),  0)  Net,"
            QueryString &= "Surmast.Src_Eclaimcode Cptcode,Surmast.Src_Desc Itemdesc,Surmast.Src_Alias InternalCodeIP, "
            QueryString &= "1 Qty,0 Loose,Nvl(Srn_Theater,0) Gross,Nvl(Patsurgery.Srn_Theardis,0) Discount,0 Deduct, "
            QueryString &= "Nvl(Srn_Thercopayper,0) Copayper, "
            QueryString &= "Decode(Disbillmast.Dmc_Cacr,'R',(Decode(Nvl(Ipadmiss.Sc_Code,'-'),'-',0, "
            QueryString &= "Decode(Nvl(Patsurgery.Srn_Therscheme,'N'),'N',(Nvl(Srn_Theater,0))-  "
            QueryString &= "Nvl(Patsurgery.Srn_Theardis,0),Nvl(Patsurgery.Srn_Thercopayamt,0)))),Decode(Nvl(Patsurgery.Srn_Therscheme,'N'),'N',(Nvl(Srn_Theater,0))-  "
            QueryString &= "Nvl(Patsurgery.Srn_Theardis,0))) Ptpay, "
            QueryString &= "Decode(Disbillmast.Dmc_Cacr,'R',(Decode(Nvl(Ipadmiss.Sc_Code,'-'),'-',Nvl(Srn_Theater,0)-  "
            QueryString &= "Nvl(Patsurgery.Srn_Theardis,0),Decode(Nvl(Patsurgery.Srn_Therscheme,'N'),'N',0,(Nvl(Srn_Theater,0))-  "
            QueryString &= "Nvl(Patsurgery.Srn_Theardis,0)-Nvl(Patsurgery.Srn_Thercopayamt,0)))),0) Claim,'' Refund,nvl(disbillmast.DMN_COPAYDED_CREDIT,0)topupamt "
            QueryString &= ",'' DrgProc,'' Drg_code,0 Romcode,nvl(ECC_DRGREQ,'N')encounter,'' Activityid "
            QueryString &= "From Patsurgery,Disbillmast,Ipadmiss,Doctor,Surmast,encountertype  "
            QueryString &= "Where Disbillmast.Dmc_Slno = Patsurgery.Dmc_Slno And Doctor.Do_Code = Patsurgery.Src_Chdocode  "
            QueryString &= "And Disbillmast.Ip_No = Ipadmiss.Ip_No And Patsurgery.Sr_Code = Surmast.Sr_Code  "
            QueryString &= "And Nvl(Patsurgery.Src_Cancel,'N') = 'N' And Nvl(Disbillmast.Dmc_Cancel,'N') = 'N'  "
            QueryString &= "And  Disbillmast.Dmc_Cacr = 'R'  "
            QueryString &= "And encountertype.ec_code(+)=ipadmiss.IPC_ECCODE "
            QueryString &= "And Disbillmast.Dmc_Slno = ? AND nvl(Ipadmiss.IPC_MHCODE,?) = ? "
            QueryString &= "Union All  "

            ' Srn_Chief fee: there is no discount column, so Discount is 0 and the full Srn_Chief
            ' is split by Srn_Chiefscheme and Srn_Chiefcopayamt.
            QueryString &= "Select  'SUR' Type,Sr_Slno Slno,Srd_Date Invdate,"
            QueryString &= " DECODE ( Disbillmast.Dmc_Cacr, 'R', (DECODE ( NVL (Ipadmiss.Sc_Code, '-'), '-', NVL (Patsurgery.Srn_Chief, 0), DECODE ( NVL (Patsurgery.Srn_Chiefscheme, 'N'), 'N', 0, NVL (Patsurgery.Srn_Chief, 0) - NVL (Patsurgery.Srn_Chiefcopayamt, 0)))), 0)  Net,"
            QueryString &= "Surmast.Src_Eclaimcode Cptcode,Surmast.Src_Desc Itemdesc,Surmast.Src_Alias InternalCodeIP, "
            QueryString &= "1 Qty,0 Loose,Nvl(Patsurgery.Srn_Chief,0) Gross,0 Discount,0 Deduct,Nvl(SRN_CHIEFCOPAYPER,0) Copayper, "
            QueryString &= "Decode(Disbillmast.Dmc_Cacr,'R',(Decode(Nvl(Ipadmiss.Sc_Code,'-'),'-',0,  "
            QueryString &= "Decode(Nvl(Patsurgery.Srn_Chiefscheme,'N'),'N',Nvl(Patsurgery.Srn_Chief,0),Nvl(Patsurgery.Srn_Chiefcopayamt,0)))),Decode(Nvl(Patsurgery.Srn_Chiefscheme,'N'),'N',Nvl(Patsurgery.Srn_Chief,0))) Ptpay, "
            QueryString &= "Decode(Disbillmast.Dmc_Cacr,'R',(Decode(Nvl(Ipadmiss.Sc_Code,'-'),'-',Nvl(Patsurgery.Srn_Chief,0),  "
            QueryString &= "Decode(Nvl(Patsurgery.Srn_Chiefscheme,'N'),'N',0,Nvl(Patsurgery.Srn_Chief,0)-Nvl(Patsurgery.Srn_Chiefcopayamt,0)))),0) Claim,'' Refund,nvl(disbillmast.DMN_COPAYDED_CREDIT,0)topupamt "
            QueryString &= ",'' DrgProc,'' Drg_code,0 Romcode,nvl(ECC_DRGREQ,'N')encounter,'' Activityid "
            QueryString &= "From Patsurgery,Disbillmast,Ipadmiss,Doctor,Surmast,encountertype  "
            QueryString &= "Where Disbillmast.Dmc_Slno = Patsurgery.Dmc_Slno And Doctor.Do_Code = Patsurgery.Src_Chdocode  "
            QueryString &= "And Disbillmast.Ip_No = Ipadmiss.Ip_No And Patsurgery.Sr_Code = Surmast.Sr_Code  "
            QueryString &= "And Nvl(Patsurgery.Src_Cancel,'N') = 'N' And Nvl(Disbillmast.Dmc_Cancel,'N') = 'N'  "
            QueryString &= "And  Disbillmast.Dmc_Cacr = 'R'  "
            QueryString &= "And encountertype.ec_code(+)=ipadmiss.IPC_ECCODE "
            QueryString &= "And Disbillmast.Dmc_Slno = ? AND nvl(Ipadmiss.IPC_MHCODE,?) = ? "
            QueryString &= "Union All  "

            ' Srn_1Stasst fee, without a discount, split by Srn_1Stascheme and Srn_1Stacopayamt;
            ' its Doctor row comes from Src_1Sdocode.
            QueryString &= "Select  'SUR' Type,Sr_Slno Slno,Srd_Date Invdate,"
            QueryString &= "DECODE ( Disbillmast.Dmc_Cacr, 'R', (DECODE ( NVL (Ipadmiss.Sc_Code, '-'), '-', NVL (Patsurgery.Srn_1Stasst, 0),    DECODE ( NVL (Patsurgery.Srn_1Stascheme, 'N'), 'N', 0, NVL (Patsurgery.Srn_1Stasst, 0)  - NVL (Patsurgery.Srn_1Stacopayamt, 0)))), 0)  Net,"
            QueryString &= "Surmast.Src_Eclaimcode Cptcode,Surmast.Src_Desc Itemdesc,Surmast.Src_Alias InternalCodeIP, "
            QueryString &= "1 Qty,0 Loose,Nvl(Patsurgery.Srn_1Stasst,0) Gross,0 Discount,0 Deduct,Nvl(Srn_1Stacopayper,0) Copayper, "
            QueryString &= "Decode(Disbillmast.Dmc_Cacr,'R',(Decode(Nvl(Ipadmiss.Sc_Code,'-'),'-',0,  "
            QueryString &= "Decode(Nvl(Patsurgery.Srn_1Stascheme,'N'),'N',Nvl(Patsurgery.Srn_1Stasst,0),Nvl(Patsurgery.Srn_1Stacopayamt,0)))),Decode(Nvl(Patsurgery.Srn_1Stascheme,'N'),'N',Nvl(Patsurgery.Srn_1Stasst,0))) Ptpay, "
            QueryString &= "Decode(Disbillmast.Dmc_Cacr,'R',(Decode(Nvl(Ipadmiss.Sc_Code,'-'),'-',Nvl(Patsurgery.Srn_1Stasst,0),  "
            QueryString &= "Decode(Nvl(Patsurgery.Srn_1Stascheme,'N'),'N',0,Nvl(Patsurgery.Srn_1Stasst,0)-Nvl(Patsurgery.Srn_1Stacopayamt,0)))),0) Claim,'' Refund,nvl(disbillmast.DMN_COPAYDED_CREDIT,0)topupamt "
            QueryString &= ",'' DrgProc,'' Drg_code,0 Romcode,nvl(ECC_DRGREQ,'N')encounter,'' Activityid "
            QueryString &= "From Patsurgery,Disbillmast,Ipadmiss,Doctor,Surmast,encountertype  "
            QueryString &= "Where Disbillmast.Dmc_Slno = Patsurgery.Dmc_Slno And Doctor.Do_Code = Patsurgery.Src_1Sdocode  "
            QueryString &= "And Disbillmast.Ip_No = Ipadmiss.Ip_No And Patsurgery.Sr_Code = Surmast.Sr_Code  "
            QueryString &= "And Nvl(Patsurgery.Src_Cancel,'N') = 'N' And Nvl(Disbillmast.Dmc_Cancel,'N') = 'N'  "
            QueryString &= "And  Disbillmast.Dmc_Cacr = 'R'  "
            QueryString &= "And encountertype.ec_code(+)=ipadmiss.IPC_ECCODE "
            QueryString &= "And Disbillmast.Dmc_Slno = ? AND nvl(Ipadmiss.IPC_MHCODE,?) = ? "
            QueryString &= "Union All  "

            ' Srn_2Ndasst fee, without a discount, split by Srn_2Ndascheme and Srn_2Ndacopayamt;
            ' its Doctor row comes from Src_2Ndocode.
            QueryString &= "Select  'SUR' Type,Sr_Slno Slno,Srd_Date Invdate,"
            QueryString &= " DECODE ( Disbillmast.Dmc_Cacr, 'R', (DECODE ( NVL (Ipadmiss.Sc_Code, '-'),'-', NVL (Patsurgery.Srn_2Ndasst, 0), DECODE ( NVL (Patsurgery.Srn_2Ndascheme, 'N'), 'N', 0,  NVL (Patsurgery.Srn_2Ndasst, 0) - NVL (Patsurgery.Srn_2Ndacopayamt, 0)))),  0)   Net,"
            QueryString &= "Surmast.Src_Eclaimcode Cptcode,Surmast.Src_Desc Itemdesc,Surmast.Src_Alias InternalCodeIP, "
            QueryString &= "1 Qty,0 Loose,Nvl(Patsurgery.Srn_2Ndasst,0) Gross,0 Discount,0 Deduct,Nvl(SRN_2NDACOPAYPER,0) Copayper, "
            QueryString &= "Decode(Disbillmast.Dmc_Cacr,'R',(Decode(Nvl(Ipadmiss.Sc_Code,'-'),'-',0,  "
            QueryString &= "Decode(Nvl(Patsurgery.Srn_2Ndascheme,'N'),'N',Nvl(Patsurgery.Srn_2Ndasst,0),Nvl(Patsurgery.Srn_2Ndacopayamt,0)))),Decode(Nvl(Patsurgery.Srn_2Ndascheme,'N'),'N',Nvl(Patsurgery.Srn_2Ndasst,0))) Ptpay, "
            QueryString &= "Decode(Disbillmast.Dmc_Cacr,'R',(Decode(Nvl(Ipadmiss.Sc_Code,'-'),'-',Nvl(Patsurgery.Srn_2Ndasst,0),  "
            QueryString &= "Decode(Nvl(Patsurgery.Srn_2Ndascheme,'N'),'N',0,Nvl(Patsurgery.Srn_2Ndasst,0)-Nvl(Patsurgery.Srn_2Ndacopayamt,0)))),0) Claim,'' Refund,nvl(disbillmast.DMN_COPAYDED_CREDIT,0)topupamt "
            QueryString &= ",'' DrgProc,'' Drg_code,0 Romcode,nvl(ECC_DRGREQ,'N')encounter,'' Activityid "
            QueryString &= "From Patsurgery,Disbillmast,Ipadmiss,Doctor,Surmast,encountertype  "
            QueryString &= "Where Disbillmast.Dmc_Slno = Patsurgery.Dmc_Slno And Doctor.Do_Code = Patsurgery.Src_2Ndocode  "
            QueryString &= "And Disbillmast.Ip_No = Ipadmiss.Ip_No And Patsurgery.Sr_Code = Surmast.Sr_Code  "
            QueryString &= "And Nvl(Patsurgery.Src_Cancel,'N') = 'N' And Nvl(Disbillmast.Dmc_Cancel,'N') = 'N'  "
            QueryString &= "And  Disbillmast.Dmc_Cacr = 'R'  "
            QueryString &= "And encountertype.ec_code(+)=ipadmiss.IPC_ECCODE "
            QueryString &= "And Disbillmast.Dmc_Slno= ? AND nvl(Ipadmiss.IPC_MHCODE,?) = ? "
            QueryString &= "Union All  "

            ' Srn_3Rdasst fee, without a discount, split by Srn_3Rdascheme and the copay column
            ' Srn_3Rdaopayamt; its Doctor row comes from Src_3Rdocode.
            QueryString &= "Select  'SUR' Type,Sr_Slno Slno,Srd_Date Invdate,"
            QueryString &= "DECODE ( Disbillmast.Dmc_Cacr, 'R', (DECODE ( NVL (Ipadmiss.Sc_Code, '-'), '-', NVL (Patsurgery.Srn_3Rdasst, 0),   DECODE ( NVL (Patsurgery.Srn_3Rdascheme, 'N'), 'N', 0, NVL (Patsurgery.Srn_3Rdasst, 0) - NVL (Patsurgery.Srn_3Rdaopayamt, 0)))), 0)  Net,"
            QueryString &= "Surmast.Src_Eclaimcode Cptcode,Surmast.Src_Desc Itemdesc,Surmast.Src_Alias InternalCodeIP, "
            QueryString &= "1 Qty,0 Loose,Nvl(Patsurgery.Srn_3Rdasst,0) Gross,0 Discount,0 Deduct,Nvl(SRN_3RDACOPAYPER,0) Copayper, "
            QueryString &= "Decode(Disbillmast.Dmc_Cacr,'R',(Decode(Nvl(Ipadmiss.Sc_Code,'-'),'-',0,  "
            QueryString &= "Decode(Nvl(Patsurgery.Srn_3Rdascheme,'N'),'N',Nvl(Patsurgery.Srn_3Rdasst,0),Nvl(Patsurgery.Srn_3Rdaopayamt,0)))),Decode(Nvl(Patsurgery.Srn_3Rdascheme,'N'),'N',Nvl(Patsurgery.Srn_3Rdasst,0))) Ptpay, "
            QueryString &= "Decode(Disbillmast.Dmc_Cacr,'R',(Decode(Nvl(Ipadmiss.Sc_Code,'-'),'-',Nvl(Patsurgery.Srn_3Rdasst,0),  "
            QueryString &= "Decode(Nvl(Patsurgery.Srn_3Rdascheme,'N'),'N',0,Nvl(Patsurgery.Srn_3Rdasst,0)-Nvl(Patsurgery.Srn_3Rdaopayamt,0)))),0) Claim,'' Refund,nvl(disbillmast.DMN_COPAYDED_CREDIT,0)topupamt "
            QueryString &= ",'' DrgProc,'' Drg_code,0 Romcode,nvl(ECC_DRGREQ,'N')encounter,'' Activityid "
            QueryString &= "From Patsurgery,Disbillmast,Ipadmiss,Doctor,Surmast,encountertype  "
            QueryString &= "Where Disbillmast.Dmc_Slno = Patsurgery.Dmc_Slno And Doctor.Do_Code = Patsurgery.Src_3Rdocode  "
            QueryString &= "And Disbillmast.Ip_No = Ipadmiss.Ip_No And Patsurgery.Sr_Code = Surmast.Sr_Code  "
            QueryString &= "And Nvl(Patsurgery.Src_Cancel,'N') = 'N' And Nvl(Disbillmast.Dmc_Cancel,'N') = 'N'  "
            QueryString &= "And  Disbillmast.Dmc_Cacr = 'R'  "
            QueryString &= "And encountertype.ec_code(+)=ipadmiss.IPC_ECCODE "
            QueryString &= "And Disbillmast.Dmc_Slno = ? AND nvl(Ipadmiss.IPC_MHCODE,?) = ? "
            QueryString &= "Union All  "

            ' Srn_Guest fee, without a discount, split by Srn_Guestscheme and Srn_Guestopayamt;
            ' its Doctor row comes from Src_Gudocode.
            QueryString &= "Select  'SUR' Type,Sr_Slno Slno,Srd_Date Invdate,"
            QueryString &= " DECODE (Disbillmast.Dmc_Cacr, 'R', (DECODE (NVL (Ipadmiss.Sc_Code, '-'),'-', NVL (Patsurgery.Srn_Guest, 0), DECODE ( NVL (Patsurgery.Srn_Guestscheme, 'N'), 'N', 0, NVL (Patsurgery.Srn_Guest, 0) - NVL (Patsurgery.Srn_Guestopayamt, 0)))),  0)   Net,"
            QueryString &= "Surmast.Src_Eclaimcode Cptcode,Surmast.Src_Desc Itemdesc,Surmast.Src_Alias InternalCodeIP, "
            QueryString &= "1 Qty,0 Loose,Nvl(Patsurgery.Srn_Guest,0) Gross,0 Discount,0 Deduct,Nvl(SRN_GUESTCOPAYPER,0) Copayper, "
            QueryString &= "Decode(Disbillmast.Dmc_Cacr,'R',(Decode(Nvl(Ipadmiss.Sc_Code,'-'),'-',0,  "
            QueryString &= "Decode(Nvl(Patsurgery.Srn_Guestscheme,'N'),'N',Nvl(Patsurgery.Srn_Guest,0),Nvl(Patsurgery.Srn_Guestopayamt,0)))),Decode(Nvl(Patsurgery.Srn_Guestscheme,'N'),'N',Nvl(Patsurgery.Srn_Guest,0))) Ptpay, "
            QueryString &= "Decode(Disbillmast.Dmc_Cacr,'R',(Decode(Nvl(Ipadmiss.Sc_Code,'-'),'-',Nvl(Patsurgery.Srn_Guest,0),  "
            QueryString &= "Decode(Nvl(Patsurgery.Srn_Guestscheme,'N'),'N',0,Nvl(Patsurgery.Srn_Guest,0)-Nvl(Patsurgery.Srn_Guestopayamt,0)))),0)  Claim,'' Refund,nvl(disbillmast.DMN_COPAYDED_CREDIT,0)topupamt "
            QueryString &= ",'' DrgProc,'' Drg_code,0 Romcode,nvl(ECC_DRGREQ,'N')encounter,'' Activityid "
            QueryString &= "From Patsurgery,Disbillmast,Ipadmiss,Doctor,Surmast,encountertype  "
            QueryString &= "Where Disbillmast.Dmc_Slno = Patsurgery.Dmc_Slno And Doctor.Do_Code = Patsurgery.Src_Gudocode  "
            QueryString &= "And Disbillmast.Ip_No = Ipadmiss.Ip_No And Patsurgery.Sr_Code = Surmast.Sr_Code  "
            QueryString &= "And Nvl(Patsurgery.Src_Cancel,'N') = 'N' And Nvl(Disbillmast.Dmc_Cancel,'N') = 'N'  "
            QueryString &= "And  Disbillmast.Dmc_Cacr = 'R'  "
            QueryString &= "And encountertype.ec_code(+)=ipadmiss.IPC_ECCODE "
            QueryString &= "And Disbillmast.Dmc_Slno = ? AND nvl(Ipadmiss.IPC_MHCODE,?) = ? "
            QueryString &= "Union All  "

            ' Srn_Antest fee: Srn_Antdis is subtracted before the split by Srn_Ant1Scheme and
            ' Srn_Ant1Opayamt, and its Doctor row comes from Src_Andocode.
            QueryString &= "Select  'SUR' Type,Sr_Slno Slno,Srd_Date Invdate,"
            QueryString &= " DECODE ( Disbillmast.Dmc_Cacr,  'R', (DECODE ( NVL (Ipadmiss.Sc_Code, '-'), '-', (NVL (Patsurgery.Srn_Antest, 0)  - NVL (Patsurgery.Srn_Antdis, 0)),  DECODE ( NVL (Patsurgery.Srn_Ant1Scheme, 'N'),  'N', 0,  (NVL (Patsurgery.Srn_Antest, 0)  - NVL (Patsurgery.Srn_Antdis, 0))  - NVL (Patsurgery.Srn_Ant1Opayamt, 0)))),0)  Net,"
            QueryString &= " Surmast.Src_Eclaimcode Cptcode, "
            QueryString &= "Surmast.Src_Desc Itemdesc,Surmast.Src_Alias InternalCodeIP,1 Qty,0 Loose,Nvl(Patsurgery.Srn_Antest,0) Gross,Nvl(Patsurgery.Srn_Antdis,0) Discount, "
            QueryString &= "0 Dedcuct,Nvl(SRN_ANT1COPAYPER,0) Copayper, "
            QueryString &= "Decode(Disbillmast.Dmc_Cacr,'R',(Decode(Nvl(Ipadmiss.Sc_Code,'-'),'-',0,  "
            QueryString &= "Decode(Nvl(Patsurgery.Srn_Ant1Scheme,'N'),'N',(Nvl(Patsurgery.Srn_Antest,0)-Nvl(Patsurgery.Srn_Antdis,0)),  "
            QueryString &= "Nvl(Patsurgery.Srn_Ant1Opayamt,0)))),Decode(Nvl(Patsurgery.Srn_Ant1Scheme,'N'),'N',(Nvl(Patsurgery.Srn_Antest,0)-Nvl(Patsurgery.Srn_Antdis,0)))) Ptpay, "
            QueryString &= "Decode(Disbillmast.Dmc_Cacr,'R',(Decode(Nvl(Ipadmiss.Sc_Code,'-'),'-',(Nvl(Patsurgery.Srn_Antest,0)-Nvl(Patsurgery.Srn_Antdis,0)),  "
            QueryString &= "Decode(Nvl(Patsurgery.Srn_Ant1Scheme,'N'),'N',0,(Nvl(Patsurgery.Srn_Antest,0)-Nvl(Patsurgery.Srn_Antdis,0)) -  "
            QueryString &= "Nvl(Patsurgery.Srn_Ant1Opayamt,0)))),0) Net,'' Refund,nvl(disbillmast.DMN_COPAYDED_CREDIT,0)topupamt "
            QueryString &= ",'' DrgProc,'' Drg_code,0 Romcode,nvl(ECC_DRGREQ,'N')encounter,'' Activityid "
            QueryString &= "From Patsurgery,Disbillmast,Ipadmiss,Doctor,Surmast,encountertype  "
            QueryString &= "Where Disbillmast.Dmc_Slno = Patsurgery.Dmc_Slno And Doctor.Do_Code = Patsurgery.Src_Andocode  "
            QueryString &= "And Disbillmast.Ip_No = Ipadmiss.Ip_No And Patsurgery.Sr_Code = Surmast.Sr_Code  "
            QueryString &= "And Nvl(Patsurgery.Src_Cancel,'N') = 'N' And Nvl(Disbillmast.Dmc_Cancel,'N') = 'N'  "
            QueryString &= "And  Disbillmast.Dmc_Cacr = 'R'  "
            QueryString &= "And encountertype.ec_code(+)=ipadmiss.IPC_ECCODE "
            QueryString &= "And Disbillmast.Dmc_Slno = ? AND nvl(Ipadmiss.IPC_MHCODE,?) = ? "
            QueryString &= "Union All  "

            ' Srn_Antest2 fee, without a discount, split by Srn_Ant2Scheme and Srn_Ant2Opayamt;
            ' its Doctor row comes from Src_Andocode2.
            QueryString &= "Select  'SUR' Type,Sr_Slno Slno,Srd_Date Invdate,"
            QueryString &= "DECODE ( Disbillmast.Dmc_Cacr, 'R', (DECODE ( NVL (Ipadmiss.Sc_Code, '-'), '-', NVL (Patsurgery.Srn_Antest2, 0),   DECODE ( NVL (Patsurgery.Srn_Ant2Scheme, 'N'),'N', 0, NVL (Patsurgery.Srn_Antest2, 0) - NVL (Patsurgery.Srn_Ant2Opayamt, 0)))), 0) Net,"
            QueryString &= "Surmast.Src_Eclaimcode Cptcode,Surmast.Src_Desc Itemdesc,Surmast.Src_Alias InternalCodeIP, "
            QueryString &= "1 Qty,0 Loose,Nvl(Patsurgery.Srn_Antest2,0) Gross,0 Discount,0 Deduct,Nvl(Srn_Ant2Copayper,0) Copayper, "
            QueryString &= "Decode(Disbillmast.Dmc_Cacr,'R',(Decode(Nvl(Ipadmiss.Sc_Code,'-'),'-',0,  "
            QueryString &= "Decode(Nvl(Patsurgery.Srn_Ant2Scheme,'N'),'N',Nvl(Patsurgery.Srn_Antest2,0),Nvl(Patsurgery.Srn_Ant2Opayamt,0)))),Decode(Nvl(Patsurgery.Srn_Ant2Scheme,'N'),'N',Nvl(Patsurgery.Srn_Antest2,0))) Ptpay, "
            QueryString &= "Decode(Disbillmast.Dmc_Cacr,'R',(Decode(Nvl(Ipadmiss.Sc_Code,'-'),'-',Nvl(Patsurgery.Srn_Antest2,0),  "
            QueryString &= "Decode(Nvl(Patsurgery.Srn_Ant2Scheme,'N'),'N',0,Nvl(Patsurgery.Srn_Antest2,0)-Nvl(Patsurgery.Srn_Ant2Opayamt,0)))),0) Claim,'' Refund,nvl(disbillmast.DMN_COPAYDED_CREDIT,0)topupamt "
            QueryString &= ",'' DrgProc,'' Drg_code,0 Romcode,nvl(ECC_DRGREQ,'N')encounter,'' Activityid "
            QueryString &= "From Patsurgery,Disbillmast,Ipadmiss,Doctor,Surmast,encountertype  "
            QueryString &= "Where Disbillmast.Dmc_Slno = Patsurgery.Dmc_Slno And Doctor.Do_Code = Patsurgery.Src_Andocode2  "
            QueryString &= "And Disbillmast.Ip_No = Ipadmiss.Ip_No And Patsurgery.Sr_Code = Surmast.Sr_Code  "
            QueryString &= "And Nvl(Patsurgery.Src_Cancel,'N') = 'N' And Nvl(Disbillmast.Dmc_Cancel,'N') = 'N'  "
            QueryString &= "And  Disbillmast.Dmc_Cacr = 'R'  "
            QueryString &= "And encountertype.ec_code(+)=ipadmiss.IPC_ECCODE "
            QueryString &= "And Disbillmast.Dmc_Slno = ? AND nvl(Ipadmiss.IPC_MHCODE,?) = ? "
            QueryString &= "Union All  "

            ' 'SURD' rows are the uncancelled Patsurdetl lines of each uncancelled surgery on an
            ' 'R' bill, described by Procategory. The line amount is Srn_Amount - Srn_Discount,
            ' split with Rpn_Copayment as in the SVR branch. The Doctor filter uses the surgery's
            ' Src_Chdocode.
            QueryString &= "Select  'SURD' Type,Patsurgery.Sr_Slno Slno,Patsurgery.Srd_Date Invdate,"
            QueryString &= "DECODE (  Disbillmast.Dmc_Cacr,  'R', (DECODE ( NVL (Ipadmiss.Sc_Code, '-'), '-', NVL (Patsurdetl.Srn_Amount, 0) - NVL (Patsurdetl.Srn_Discount, 0), DECODE ( NVL (Patsurdetl.Rpc_Scheme, 'N'),  'N', 0, (NVL (Patsurdetl.Srn_Amount, 0)  - NVL (Patsurdetl.Srn_Discount, 0)) - (NVL (Patsurdetl.Rpn_Copayment, 0))))),  0)  Net,"
            QueryString &= "Procategory.Pcc_Eclaimcode Cptcode, "
            QueryString &= "Procategory.Pcc_Desc Itemdesc,Procategory.Pcc_Alias InternalCodeIP, 1 Qty,0 Loose,Nvl(Patsurdetl.Srn_Amount,0) Gross,Nvl(Patsurdetl.Srn_Discount,0) Discount, "
            QueryString &= "0 Dedcut,Nvl(RPN_COPAYMENTPER,0) Copayper, "
            QueryString &= "Decode(Disbillmast.Dmc_Cacr,'R',(Decode(Nvl(Ipadmiss.Sc_Code,'-'),'-',0, "
            QueryString &= "Decode(Nvl(Patsurdetl.Rpc_Scheme,'N'),'N',(Nvl(Patsurdetl.Srn_Amount,0)  -  "
            QueryString &= "Nvl(Patsurdetl.Srn_Discount,0)),(Nvl(Patsurdetl.Rpn_Copayment,0))))),Decode(Nvl(Patsurdetl.Rpc_Scheme,'N'),'N',(Nvl(Patsurdetl.Srn_Amount,0)  -  "
            QueryString &= "Nvl(Patsurdetl.Srn_Discount,0)))) Ptpay, "
            QueryString &= "Decode(Disbillmast.Dmc_Cacr,'R',(Decode(Nvl(Ipadmiss.Sc_Code,'-'),'-',Nvl(Patsurdetl.Srn_Amount,0)  -  "
            QueryString &= "Nvl(Patsurdetl.Srn_Discount,0),Decode(Nvl(Patsurdetl.Rpc_Scheme,'N'),'N',0,(Nvl(Patsurdetl.Srn_Amount,0)  -  "
            QueryString &= "Nvl(Patsurdetl.Srn_Discount,0))-(Nvl(Patsurdetl.Rpn_Copayment,0))))),0) Claim,'' Refund,nvl(disbillmast.DMN_COPAYDED_CREDIT,0)topupamt "
            QueryString &= ",'' DrgProc,'' Drg_code,0 Romcode,nvl(ECC_DRGREQ,'N')encounter,'' Activityid "
            QueryString &= "From Disbillmast,Patsurgery,Patsurdetl,Ipadmiss,Procategory,Doctor,encountertype  "
            QueryString &= "Where Disbillmast.Dmc_Slno = Patsurgery.Dmc_Slno And Patsurgery.Sr_Slno = Patsurdetl.Sr_Slno  "
            QueryString &= "And Disbillmast.Ip_No = Ipadmiss.Ip_No And Patsurdetl.Pc_Code = Procategory.Pc_Code  "
            QueryString &= "And Doctor.Do_Code = Patsurgery.Src_Chdocode  "
            QueryString &= "And Nvl(Disbillmast.Dmc_Cancel,'N') = 'N' And Nvl(Patsurgery.Src_Cancel,'N') = 'N'  "
            QueryString &= "And Nvl(Patsurdetl.Src_Cancel,'N') = 'N' And  Disbillmast.Dmc_Cacr = 'R'  "
            QueryString &= "And encountertype.ec_code(+)=ipadmiss.IPC_ECCODE "
            QueryString &= "And Disbillmast.Dmc_Slno = ? AND nvl(Ipadmiss.IPC_MHCODE,?) = ? "
            QueryString &= "Union All  "

            ' 'CAN' rows are uncancelled Canbillmast bills with Cmc_Cacr 'I' on an 'R' bill,
            ' described by the Procategory that Ipparam.Ipc_Canteen names. The amount is
            ' Cmn_Netamt less Cmn_Outcoll, for example 120 - 20 = 100. With no Sc_Code the whole
            ' amount goes to Net and Claim, otherwise all of it goes to Ptpay.
            QueryString &= "Select  'CAN' Type,Cmc_Slno Slno,Cmd_Date Invdate,"
            QueryString &= "DECODE (  Disbillmast.Dmc_Cacr,  'R', (DECODE ( NVL (Ipadmiss.Sc_Code, '-'), '-', NVL (Canbillmast.Cmn_Netamt, 0) - NVL (Canbillmast.Cmn_Outcoll, 0), 0)), 0)  Net,"
            QueryString &= "Procategory.Pcc_Eclaimcode Cptcode, "
            QueryString &= "Procategory.Pcc_Desc Itemdesc,Procategory.Pcc_Alias InternalCodeIP, 1 Qty,0 Loose,Nvl(Canbillmast.Cmn_Netamt,0)-Nvl(Canbillmast.Cmn_Outcoll,0) Gross, "
            QueryString &= "0 Discount,0 Dedcut,0 Copayper, "
            QueryString &= "Decode(Disbillmast.Dmc_Cacr,'R',(Decode(Nvl(Ipadmiss.Sc_Code,'-'),'-',0,  "
            QueryString &= "Nvl(Canbillmast.Cmn_Netamt,0)-Nvl(Canbillmast.Cmn_Outcoll,0))),Nvl(Canbillmast.Cmn_Netamt,0)-Nvl(Canbillmast.Cmn_Outcoll,0)) Ptpay, "
            QueryString &= "Decode(Disbillmast.Dmc_Cacr,'R',(Decode(Nvl(Ipadmiss.Sc_Code,'-'),'-',  "
            QueryString &= "Nvl(Canbillmast.Cmn_Netamt,0)-Nvl(Canbillmast.Cmn_Outcoll,0),0)),0) Net,'' Refund,nvl(disbillmast.DMN_COPAYDED_CREDIT,0)topupamt "
            QueryString &= ",'' DrgProc,'' Drg_code,0 Romcode,nvl(ECC_DRGREQ,'N')encounter,'' Activityid "
            QueryString &= "From Canbillmast,Disbillmast,Ipadmiss,Doctor,Ipparam,Procategory,encountertype  "
            QueryString &= "Where Disbillmast.Dmc_Slno = Canbillmast.Dmc_Slno And Disbillmast.Ip_No = Ipadmiss.Ip_No  "
            QueryString &= "And Disbillmast.Do_Code = Doctor.Do_Code And Ipparam.Ipc_Canteen = Procategory.Pc_Code  "
            QueryString &= "And Nvl(Canbillmast.Cmc_Cancel,'N') = 'N' And Nvl(Disbillmast.Dmc_Cancel,'N') = 'N'  "
            QueryString &= "And Disbillmast.Dmc_Cacr = 'R' And Canbillmast.Cmc_Cacr = 'I'  "
            QueryString &= "And encountertype.ec_code(+)=ipadmiss.IPC_ECCODE "
            QueryString &= "And Ipadmiss.IPC_MHCODE=Ipparam.MH_CODE "
            ' The last branch has no trailing UNION ALL. A branch added after it needs one, plus
            ' its three values in the parameter loop below.
            QueryString &= "And Disbillmast.Dmc_Slno = ? AND nvl(Ipadmiss.IPC_MHCODE,?) = ? "

            ' hoCode is read from the ASP.NET session, so this method needs a current request with
            ' session state. The same value fills both markers of each branch's IPC_MHCODE test.
            Dim hoCode As String = CStr(HttpContext.Current.Session("hoCode")) & ""
            ' OLE DB binds ? markers by position, not by name, so each pass adds the three values
            ' of one branch in marker order: bill serial, hoCode, hoCode. The 20 passes must match
            ' the 20 SELECT branches above; adding or removing a branch means changing this count.
            For branch As Integer = 1 To 20
                ' The "?" name passed to AddWithValue plays no part in binding; only the order of
                ' addition matters. This first value is compared with Disbillmast.Dmc_Slno.
                Cmd.Parameters.AddWithValue("?", ModuleNo & "")
                Cmd.Parameters.AddWithValue("?", hoCode)
                Cmd.Parameters.AddWithValue("?", hoCode)
            Next

            ' The command text is set after the parameters are added; both are used together when
            ' ExecuteReader runs.
            Cmd.CommandText = QueryString
            ' Using closes the reader even if Load throws. DataTable.Load builds its columns from
            ' the reader's schema, so the result carries the first branch's column names.
            Using dr As OleDb.OleDbDataReader = Cmd.ExecuteReader
                dt.Load(dr)
            End Using
            ' Returning from inside Try still runs Finally, so the connection is disposed before
            ' the caller receives the table.
            Return dt
        Catch ex As Exception

            ' The log entry records the declaring class and method names, the exception message
            ' and the request's RawUrl, so logging itself needs a current HttpContext. Control
            ' then leaves the Catch without a Return, and a VB Function that ends this way returns
            ' Nothing.
            os.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

        Finally
            ' Finally runs on both success and failure. Disposing the connection also closes it,
            ' so no connection stays open after the call.
            Cmd.Dispose()
            Con.Dispose()
        End Try
    End Function
#End Region
End Class
