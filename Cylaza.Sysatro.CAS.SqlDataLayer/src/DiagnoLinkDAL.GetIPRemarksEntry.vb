' Builds one Oracle query and returns its rows as a DataTable. The query has twelve UNION ALL
' branches, tagged SVR, RMR, OTH, BIL (twice), PBL (twice), VST, NUR, SUR, SURD and CAN. Each
' branch reads a different charge table joined to Disbillmast and Ipadmiss and yields the same 30
' columns, including a computed Claim and an ApprovalCode. Every branch gets the same bill filter:
' a single Disbillmast.Dmc_Slno when ModuleNo is given, otherwise a Disbillmast.dmd_date range,
' plus a session-driven hoCode filter when the CentralHospital session value is "Y". The outer
' query may drop rows whose Claim is not above zero, then groups on every other column and sums
' Claim, so a negated refund or return row that matches its bill line on all other columns nets
' against it. On any exception the error is logged through AppSettings and Nothing is returned.
Imports System.Data.OleDb
Imports System.Web

Partial Public Class DiagnoLinkDAL

    ''' <summary>
    ''' ModuleNo, when not empty, restricts every branch to that one Disbillmast.Dmc_Slno and the
    ''' dates are ignored. FromDate and ToDate default to Nothing, which for a Date is midnight of 1
    ''' January of year 1, so a call with neither ModuleNo nor dates queries only that day.
    ''' excludezeroclaim adds the Claim filter only when it equals "Y".
    ''' </summary>
    Function GetIPRemarksEntry(ByVal ModuleNo As String, Optional ByVal FromDate As Date = Nothing, Optional ByVal ToDate As Date = Nothing, Optional ByVal excludezeroclaim As String = "") As DataTable
        Dim dtModule As New DataTable
        ' AppSettings supplies the connection string and also the SaveTextToFile logger used in
        ' the Catch block.
        Dim appSettings As New AppSettings
        ' The command and connection are created before the Try so the Finally block can dispose
        ' them even when opening the connection fails.
        Dim objOleDb As New OleDb.OleDbCommand
        Dim DBConnection As New OleDb.OleDbConnection

        ' Accumulates the whole SQL text; most fragments end with a space so keywords and
        ' identifiers from consecutive appends stay separated.
        Dim str As String = ""
        Try
            ' The connection is opened before the SQL is built, so a bad connection string or
            ' unreachable database goes straight to the Catch block.
            DBConnection.ConnectionString = appSettings.GetConnectionString()
            DBConnection.Open()

            objOleDb.Connection = DBConnection

            ' Read as Object and compared with "Y" by late binding in each branch; only that value
            ' adds the per-branch hoCode filters.
            Dim hologin As Object = HttpContext.Current.Session("CentralHospital")
            ' Single quotes are doubled so the session code stays inside the quoted SQL literals
            ' it is pasted into below; an apostrophe becomes two, which Oracle reads back as one.
            Dim hoCode As String = Replace(CStr(HttpContext.Current.Session("hoCode")), "'", "''")


            ' The outer SELECT lists the 30 columns that every branch produces, in the same order.
            ' UNION ALL matches branch columns by position, so a new column must go into this
            ' list, into all twelve branches at the same position and into the GROUP BY.
            str = "SELECT Type, "
            str += "  Slno, "
            str += "  InvDate, "
            str += "  ItemCode, "
            str += "  ProcType, "
            str += "  LabResult, "
            str += "  RadioResult, "
            str += "  LabSampleGen, "
            str += "  BM_NO, "
            str += "  lab, "
            str += "  Cptcode, "
            str += "  Itemdesc, "
            str += "  InternalCodeIP, "
            str += "  Remarks, "
            str += "  Modifier, "
            str += "  ActivityID, "
            ' SUM(Claim) is the only aggregate; every other column is grouped below, so Claim is
            ' the value that merges when rows otherwise coincide.
            str += "  SUM(Claim) Claim, "
            str += "  ApprovalCode, "
            str += "  bmc_cnt, "
            str += "  tsc_pdcodesub, "
            str += "  pdc_reptype, "
            str += "  pg_code , "
            str += "  Toothno, "
            str += "  DrgProc, "
            str += "  encounter, "
            str += "  Dmc_Slno, "
            str += "  appreq, "
            str += "  reqdoctor, "
            str += "  reqdocode, "
            str += "  docode "
            str += "FROM "
            ' SVR branch, one row per Patservice line. The '' placeholders are NULL in Oracle, so
            ' those columns arrive as DBNull in the DataTable; they exist only to keep this branch
            ' in the 30-column shape.
            str += "  (  Select  'SVR' Type,Patservice.Sv_Slno Slno,Patservice.Svd_Date InvDate,'' ItemCode,'' ProcType,'N' LabResult,'N' RadioResult,'' LabSampleGen,'' BM_NO,'' lab, "
            ' Cptcode comes from Prodescription.Cpt_Code unless PDC_DRGPROC is set to something
            ' other than 'N', in which case the line's own SVC_CPTCODE is used.
            str += "decode(nvl(PDC_DRGPROC,'N'),'N',Prodescription.Cpt_Code,Patservice.SVC_CPTCODE) Cptcode,Prodescription.Pdc_Desc Itemdesc, Prodescription.Pdc_Alias InternalCodeIP,  "
            str += "SVC_REMARKS Remarks,SVC_MODIFIER Modifier,Patservice.SVC_ACTIVITYID ActivityID, "
            ' Claim is 0 unless Dmc_Cacr is 'R'. If Ipadmiss.Sc_Code is NULL it is qty × rate −
            ' discount. Otherwise it is 0 when Rpc_Scheme is NULL or 'N', and qty × rate −
            ' discount − Ip_Copayment for any other value. Example: qty 2, rate 50, discount 10
            ' gives 90 with no Sc_Code, and 75 with a copayment of 15 under a scheme.
            str += "Decode(Disbillmast.Dmc_Cacr,'R',  "
            str += "(Decode( Nvl(Ipadmiss.Sc_Code,'-'),'-',(Nvl(Patservice.Svn_Qty,0)* Nvl(Patservice.Svn_Rate,0))-  "
            str += "Nvl(Patservice.Svn_Disamt,0),Decode(Nvl(Patservice.Rpc_Scheme,'N'),'N',0,  "
            str += "(Nvl(Patservice.Svn_Qty,0) * Nvl(Patservice.Svn_Rate,0))- Nvl(Patservice.Svn_Disamt,0) -  "
            ' Oracle DECODE treats two NULLs as equal, so a NULL line-level approval code falls
            ' back to the admission's Ipc_Inspprovalcode. The same pattern fills ApprovalCode in
            ' every branch.
            str += "Nvl(Patservice.Ip_Copayment,0)))),0) Claim,decode(Patservice.SVC_INSAPPROVALCODE,null,ipadmiss.Ipc_Inspprovalcode,Patservice.SVC_INSAPPROVALCODE) ApprovalCode, "
            str += "'' bmc_cnt,'' tsc_pdcodesub,'' pdc_reptype,'' pg_code "
            ' encounter comes from ECC_DRGREQ through the outer join to encountertype below, and
            ' defaults to 'N' when no encounter type matches.
            str += ", '' Toothno,nvl(PDC_DRGPROC,'N')DrgProc,nvl(ECC_DRGREQ,'N')encounter,Disbillmast.Dmc_Slno Dmc_Slno,'N' appreq,'' reqdoctor,'' reqdocode,nvl(Patservice.do_code,'')docode "
            str += "From Patservice,Disbillmast,Ipadmiss,Prodescription,encountertype "
            ' Lines are tied to their discharge bill and admission; a NULL cancel flag counts as
            ' not cancelled on both Patservice and Disbillmast.
            str += "Where Patservice.Dmc_Slno = Disbillmast.Dmc_Slno And Disbillmast.Ip_No = Ipadmiss.Ip_No  "
            str += "And Patservice.Pd_Code = Prodescription.Pd_Code  "
            str += "And Nvl(Patservice.Svc_Cancel,'N') = 'N' And Nvl(Disbillmast.Dmc_Cancel,'N') = 'N'  "
            ' Either a single discharge bill or a date range, never both. The same block is
            ' repeated in every branch, so a change to the filter must be made twelve times.
            If ModuleNo <> "" Then
                str += "And Disbillmast.Dmc_Slno = '" & Replace(Trim(ModuleNo), "'", "''") & "' "
            Else
                ' InvariantCulture keeps the "/" separators literal whatever the thread culture
                ' is, so the text always matches the 'dd/MM/yyyy' mask. The range runs from
                ' FromDate 00:00:00 through ToDate 23:59:59, so with both set to day D the whole
                ' of D is included.
                str += " AND Disbillmast.dmd_date BETWEEN TO_DATE('" & FromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') and  "
                str += " TO_DATE('" & ToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            End If
            ' Oracle's (+) marks an outer join, so admissions whose IPC_ECCODE has no
            ' encountertype row still produce SVR rows.
            str += "And encountertype.ec_code(+)=ipadmiss.IPC_ECCODE "
            If hologin = "Y" Then
                ' nvl(column, hoCode) = hoCode passes rows whose column equals the session code
                ' and also rows where the column is NULL.
                str += " AND nvl(Patservice.SVC_MHCODE,'" & hoCode & "') = '" & hoCode & "' "
            End If

            str += "union All "
            ' RMR branch from Disrmrentdetl. Claim is the constant 0, so when excludezeroclaim is
            ' "Y" every RMR row is filtered out.
            str += "SELECT  'RMR' TYPE,RM_SLNO,Disbillmast.Dmd_Date InvDate,'' ItemCode,'' ProcType,'N' LabResult,'N' RadioResult,'' LabSampleGen,'' BM_NO,'' lab, "
            str += "Procategory.Pcc_Eclaimcode Cptcode,Procategory.Pcc_Desc Itemdesc,Procategory.Pcc_Alias InternalCodeIP, "
            str += "RDC_REMARKS Remarks,RDC_MODIFIER Modifier,Disrmrentdetl.RDC_ACTIVITYID ActivityID, "
            str += "0 Claim,decode(Disrmrentdetl.RDC_INSAPPROVALCODE,null,ipadmiss.Ipc_Inspprovalcode,Disrmrentdetl.RDC_INSAPPROVALCODE) ApprovalCode, "
            str += "'' bmc_cnt,'' tsc_pdcodesub,'' pdc_reptype,'' pg_code "
            str += ", '' Toothno,'N' DrgProc, 'N' encounter,Disbillmast.Dmc_Slno Dmc_Slno,'N' appreq,'' reqdoctor,'' reqdocode,nvl(Disbilldetl.do_code,'')docode "
            ' Disbilldetl is joined on bill and Pc_Code and supplies only docode here. Several
            ' matching Disbilldetl rows give several RMR rows, and identical ones merge in the
            ' GROUP BY.
            str += "FROM Disbillmast,Disrmrentdetl,Procategory,Ipadmiss,Disbilldetl "
            str += "Where Disbillmast.Dmc_Slno = Disrmrentdetl.Dmc_Slno "
            str += "AND Disrmrentdetl.Pc_Code = Procategory.Pc_Code "
            str += "AND Disbillmast.Ip_No = Ipadmiss.Ip_No "
            str += "AND NVL (Disbillmast.Dmc_Cancel, 'N') = 'N' "
            str += "AND Disbilldetl.Dmc_Slno = Disbillmast.Dmc_Slno "
            str += "AND Disbilldetl.Pc_Code = Disrmrentdetl.Pc_Code "

            If ModuleNo <> "" Then
                str += "And Disbillmast.Dmc_Slno = '" & Replace(Trim(ModuleNo), "'", "''") & "' "
            Else
                str += " AND Disbillmast.dmd_date BETWEEN TO_DATE('" & FromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') and  "
                str += " TO_DATE('" & ToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            End If
            ' For RMR the hoCode filter is applied to Disrmrentdetl.RDC_MHCODE.
            If hologin = "Y" Then
                str += " AND nvl(Disrmrentdetl.RDC_MHCODE,'" & hoCode & "') = '" & hoCode & "' "
            End If


            str += "Union All "
            ' OTH branch: Patsurother items reached through their Patsurgery header on the same
            ' discharge bill.
            str += "Select  'OTH' Type,Patsurother.Sr_Slno Slno,Patsurother.Srd_Date InvDate,'' ItemCode,'' ProcType,'N' LabResult,'N' RadioResult,'' LabSampleGen,'' BM_NO,'' lab, "
            str += "Prodescription.Cpt_Code Cptcode,Prodescription.Pdc_Desc Itemdesc,Prodescription.Pdc_Alias InternalCodeIP, "
            str += "Patsurother.PSC_REMARKS Remarks,Patsurother.PSC_MODIFIER Modifier,Patsurother.SRC_ACTIVITYID ActivityID, "
            str += "Decode(Disbillmast.Dmc_Cacr,'R',  "
            ' Claim uses Pdn_Amount directly, with no quantity or discount term. Under a scheme,
            ' Rpn_Copayment is subtracted when Rpc_Scheme is not 'N'; the other cases follow the
            ' SVR rule.
            str += "(Decode(Nvl(Ipadmiss.Sc_Code,'-'),'-',Nvl(Patsurother.Pdn_Amount,0)"
            str += ",Decode(Nvl(Patsurother.Rpc_Scheme,'N'),'N',0,(Nvl(Patsurother.Pdn_Amount,0)"
            str += ")-(Nvl(Patsurother.Rpn_Copayment,0))))),0) Claim,"
            str += "decode(Patsurother.PSC_INSAPPROVALCODE,null,ipadmiss.Ipc_Inspprovalcode,Patsurother.PSC_INSAPPROVALCODE) ApprovalCode, "
            str += "'' bmc_cnt,'' tsc_pdcodesub,'' pdc_reptype,'' pg_code "
            ' appreq takes the unqualified SC_APPROVALREQ column, defaulting to 'N'.
            str += ", '' Toothno,'N' DrgProc, 'N' encounter,Disbillmast.Dmc_Slno Dmc_Slno,nvl(SC_APPROVALREQ,'N') appreq,'' reqdoctor,'' reqdocode,'' docode "
            str += "From Patsurother,Patsurgery,Disbillmast,Ipadmiss,Prodescription,schemeip  "
            str += "Where Disbillmast.Dmc_Slno = Patsurgery.Dmc_Slno And Patsurgery.Sr_Slno = Patsurother.Sr_Slno  "
            str += "And Disbillmast.Ip_No = Ipadmiss.Ip_No "
            str += "And Patsurother.Pd_Code = Prodescription.Pd_Code And Nvl(Disbillmast.Dmc_Cancel,'N') = 'N'  "
            ' These are inner joins on both item and Ipadmiss.sc_Code, so an item appears only
            ' when schemeip has a row for that item and the admission's code.
            str += "And Patsurother.Pd_Code = schemeip.Pd_Code  "
            str += "And Ipadmiss.sc_Code = schemeip.sc_Code  "
            ' Both the surgery header and the item line must be uncancelled.
            str += "And Nvl(Patsurgery.Src_Cancel,'N') = 'N' And Nvl(Patsurother.Src_Cancel,'N') = 'N'  "
            If ModuleNo <> "" Then
                str += "And Disbillmast.Dmc_Slno = '" & Replace(Trim(ModuleNo), "'", "''") & "' "
            Else
                str += " AND Disbillmast.dmd_date BETWEEN TO_DATE('" & FromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') and  "
                str += " TO_DATE('" & ToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            End If
            If hologin = "Y" Then
                str += " AND nvl(Patsurother.POC_MHCODE,'" & hoCode & "') = '" & hoCode & "' "
            End If
            str += "Union All  "
            ' BIL branch: Billdetl lines of Billmast bills that belong to the discharge bill,
            ' restricted further down to Bmc_Cacr 'I'.
            str += "Select  'BIL' Type,Billdetl.Bmc_Slno Slno,Billdetl.Bmd_Date InvDate,Prodescription.Pd_Code ItemCode,Prodescription.clinicalproccode ProcType, "
            ' The count subquery is 'Y' when at least one testresult row for the same bill and
            ' pd_code has tsc_checked 'Y', and 'N' when the count is 0. It correlates on pd_code,
            ' while the outer join below uses TSC_pdcodesub and BMC_cnt.
            str += "DECODE((SELECT COUNT(pd_code) FROM testresult t WHERE NVL(tsc_checked,'N')='Y' AND t.bmc_slno  =Billdetl.Bmc_Slno  AND t.pd_code =Billdetl.pd_code ),0,'N','Y') LabResult,"
            ' Same rule for scanresult using scan_checked.
            str += "DECODE((SELECT COUNT(pd_code) FROM scanresult s WHERE NVL(scan_checked,'N')='Y' AND s.bmc_slno  =Billdetl.Bmc_Slno AND s.pd_code  =Billdetl.pd_code ),0,'N','Y') RadioResult,"
            ' LabSampleGen is chosen in this order: TSC_CHECKED 'Y' gives 'C'; else TSC_entered
            ' 'Y' gives 'CNC'; else a non-NULL SMC_SLNO gives 'SC'; else a NULL billdetl.bmc_slno
            ' gives 'BP'; else bmc_cancel 'C' gives 'BC' and anything else 'BG'. With no matching
            ' testresult row all its columns are NULL, and because bmc_slno is joined to Billmast
            ' the result is 'BC' or 'BG'.
            str += "     DECODE ( "
            str += "          testresult.TSC_CHECKED, "
            str += "          'Y', 'C', "
            str += "          DECODE ( "
            str += "             testresult.TSC_entered, "
            str += "             'Y', 'CNC', "
            str += "             DECODE ( "
            str += "                NVL (testresult.SMC_SLNO, 'N'), "
            str += "                'N', DECODE (NVL (billdetl.bmc_slno, 'N'), "
            str += "                             'N', 'BP', decode(nvl(billdetl.bmc_cancel,'N'),'C', 'BC', "
            str += "                             'BG')), "
            str += "                'SC'))) LabSampleGen,"
            str += "Billdetl.BM_NO BM_NO, "
            ' lab is PDC_RESULTREQ_ECLAIM from Prodescription, defaulting to 'N'.
            str += "nvl(PRODESCRIPTION.PDC_RESULTREQ_ECLAIM,'N')  lab,"
            str += "Prodescription.Cpt_Code Cptcode,Prodescription.Pdc_Desc Itemdesc,Prodescription.Pdc_Alias InternalCodeIP, "
            str += "BDC_REMARKS Remarks,BDC_MODIFIER Modifier,Billdetl.BDC_ACTIVITYID ActivityID, "
            ' Claim follows the SVR rule with Pdn_Qty × Pdn_Rate − Bmn_Disamt, and subtracts
            ' Rpn_Copayment under a scheme. Example: 3 × 40 − 20 gives 100 without Sc_Code, or 80
            ' with a copayment of 20.
            str += "Decode(Disbillmast.Dmc_Cacr,'R',  "
            str += "(Decode(Nvl(Ipadmiss.Sc_Code,'-'),'-',(Nvl(Billdetl.Pdn_Qty,0) * Nvl(Billdetl.Pdn_Rate,0)) -  "
            str += "Nvl(Billdetl.Bmn_Disamt,0),Decode(Nvl(Billdetl.Rpc_Scheme,'N'),'N',0,((Nvl(Billdetl.Pdn_Qty,0) *  "
            str += "Nvl(Billdetl.Pdn_Rate,0)) - Nvl(Billdetl.Bmn_Disamt,0))-(Nvl(Billdetl.Rpn_Copayment,0))))),0) Claim,decode(Billdetl.Ins_Approvalcode,null,ipadmiss.Ipc_Inspprovalcode,Billdetl.Ins_Approvalcode) ApprovalCode, "
            str += "Billdetl.bmc_cnt bmc_cnt,'' tsc_pdcodesub,Prodescription.pdc_reptype pdc_reptype,Prodescription.pg_code pg_code "
            ' reqdoctor is doc_name in initcap form from the outer-joined doctor row; it is NULL
            ' when bdc_reqdocode has no doctor match.
            str += ", nvl(BDC_TOOTHNO,'')Toothno,'N' DrgProc, 'N' encounter,Disbillmast.Dmc_Slno Dmc_Slno,nvl(SC_APPROVALREQ,'N') appreq,initcap(doc_name) reqdoctor,nvl(bdc_reqdocode,'') reqdocode,nvl(billdetl.BMC_DO_CODE,'')docode  "
            str += "From Billdetl,Billmast,Disbillmast,Ipadmiss,Prodescription,Testresult,schemeip,doctor  "
            str += "Where Disbillmast.Dmc_Slno = Billmast.Dmc_Slno And Billmast.Bmc_Slno = Billdetl.Bmc_Slno  "
            ' Outer join on bill, item and count keeps bill lines with no test result. A line with
            ' several matching testresult rows appears once per row, and rows then differ only if
            ' LabSampleGen differs.
            str += " AND billdetl.bmc_slno = testresult.bmc_slno(+) "
            str += " AND Billdetl.pd_code = testresult.TSC_pdcodesub(+) "
            str += " AND billdetl.BMC_cnt = testresult.BMC_cnt(+) "
            str += "And Disbillmast.Ip_No = Ipadmiss.Ip_No  "
            str += "And Billdetl.Pd_Code = Prodescription.Pd_Code And Nvl(Disbillmast.Dmc_Cancel,'N') = 'N'  "
            ' Same schemeip inner join as OTH, here keyed on the Billdetl item.
            str += "And Billdetl.Pd_Code = schemeip.Pd_Code  "
            str += "And Ipadmiss.sc_Code = schemeip.sc_Code  "
            str += "And Nvl(Billmast.Bmc_Cancel,'N') = 'N' And Billmast.Bmc_Cacr = 'I'  "
            str += " And billdetl.bdc_reqdocode=doctor.do_code(+) "
            ' Only lines with something left after refunds are listed. Net 100 with refund 100
            ' gives 0 and is excluded; refund 40 gives 60 and is kept.
            str += "AND (nvl(billdetl.BMN_NETAMT,0)-nvl(billdetl.BDN_REFUND,0)) > 0 "

            If ModuleNo <> "" Then
                str += "And Disbillmast.Dmc_Slno = '" & Replace(Trim(ModuleNo), "'", "''") & "' "
            Else
                str += " AND Disbillmast.dmd_date BETWEEN TO_DATE('" & FromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') and  "
                str += " TO_DATE('" & ToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            End If
            If hologin = "Y" Then
                str += " AND nvl(Billdetl.MH_CODE,'" & hoCode & "') = '" & hoCode & "' "
            End If

            str += "Union All  "
            ' BIL refund branch. Every column except Claim is taken from the same Billdetl,
            ' Prodescription, testresult and doctor rows as the previous branch, so a refund row
            ' groups with the bill line it reverses.
            str += "Select  'BIL' Type,Billdetl.Bmc_Slno Slno,Billdetl.Bmd_Date InvDate,Prodescription.Pd_Code ItemCode,Prodescription.clinicalproccode ProcType, "
            str += "DECODE((SELECT COUNT(pd_code) FROM testresult t WHERE NVL(tsc_checked,'N')='Y' AND t.bmc_slno  =Billdetl.Bmc_Slno  AND t.pd_code =Billdetl.pd_code ),0,'N','Y') LabResult,"
            str += "DECODE((SELECT COUNT(pd_code) FROM scanresult s WHERE NVL(scan_checked,'N')='Y' AND s.bmc_slno  =Billdetl.Bmc_Slno AND s.pd_code  =Billdetl.pd_code ),0,'N','Y') RadioResult,"
            str += "     DECODE ( "
            str += "          testresult.TSC_CHECKED, "
            str += "          'Y', 'C', "
            str += "          DECODE ( "
            str += "             testresult.TSC_entered, "
            str += "             'Y', 'CNC', "
            str += "             DECODE ( "
            str += "                NVL (testresult.SMC_SLNO, 'N'), "
            str += "                'N', DECODE (NVL (billdetl.bmc_slno, 'N'), "
            str += "                             'N', 'BP', decode(nvl(billdetl.bmc_cancel,'N'),'C', 'BC', "
            str += "                             'BG')), "
            str += "                'SC'))) LabSampleGen,"
            str += "Billdetl.BM_NO BM_NO, "
            str += "nvl(PRODESCRIPTION.PDC_RESULTREQ_ECLAIM,'N')  lab,"
            str += "Prodescription.Cpt_Code Cptcode,Prodescription.Pdc_Desc Itemdesc,Prodescription.Pdc_Alias InternalCodeIP, "
            str += "BDC_REMARKS Remarks,BDC_MODIFIER Modifier,Billdetl.BDC_ACTIVITYID ActivityID, "
            str += "Decode(Disbillmast.Dmc_Cacr,'R',  "
            ' Claim is computed from Refundbilldetl quantities, rate, discount and
            ' RPN_RTCOPAYMENT, then multiplied by −1. Example: refund 1 × 40 gives −40; grouped
            ' with the bill line's 100, Claim becomes 60.
            str += "(Decode(Nvl(Ipadmiss.Sc_Code,'-'),'-',(Nvl(Refundbilldetl.RFN_QTY,0) * Nvl(Refundbilldetl.Pdn_Rate,0)) -  "
            str += "Nvl(Refundbilldetl.RFN_DISAMT,0),Decode(Nvl(Refundbilldetl.Rpc_Scheme,'N'),'N',0,((Nvl(Refundbilldetl.RFN_QTY,0) *  "
            str += "Nvl(Refundbilldetl.Pdn_Rate,0)) - Nvl(Refundbilldetl.RFN_DISAMT,0))-(Nvl(Refundbilldetl.RPN_RTCOPAYMENT,0))))),0) * -1 Claim,decode(Billdetl.Ins_Approvalcode,null,ipadmiss.Ipc_Inspprovalcode,Billdetl.Ins_Approvalcode) ApprovalCode, "
            str += "Billdetl.bmc_cnt bmc_cnt,'' tsc_pdcodesub,Prodescription.pdc_reptype pdc_reptype,Prodescription.pg_code pg_code "
            str += ", nvl(BDC_TOOTHNO,'')Toothno,'N' DrgProc, 'N' encounter,Disbillmast.Dmc_Slno Dmc_Slno,nvl(SC_APPROVALREQ,'N') appreq,initcap(doc_name) reqdoctor,nvl(bdc_reqdocode,'') reqdocode,nvl(billdetl.BMC_DO_CODE,'')docode  "
            str += "From Billdetl,Billmast,Disbillmast,Ipadmiss,Prodescription,Testresult,schemeip,doctor,Refundbilldetl,Refundbillmast  "
            ' Refunds are matched through Refundbillmast and Refundbilldetl on the same bill,
            ' refund serial, item and BMC_cnt as the Billdetl line.
            str += "Where Disbillmast.Dmc_Slno = Billmast.Dmc_Slno And Billmast.Bmc_Slno = Billdetl.Bmc_Slno And Billmast.Bmc_Slno = Refundbillmast.Bmc_Slno  "
            str += " AND Refundbilldetl.Bmc_slno=Billdetl.Bmc_slno And Refundbillmast.Rfc_Slno = Refundbilldetl.Rfc_Slno "
            str += " AND Refundbilldetl.Pd_Code = Billdetl.Pd_Code And Refundbilldetl.BMC_cnt = Billdetl.BMC_cnt "
            ' These testresult outer-join keys equal the Billdetl ones through the joins above, so
            ' LabSampleGen comes out the same as for the original line.
            str += " AND Refundbilldetl.bmc_slno = testresult.bmc_slno(+) "
            str += " AND Refundbilldetl.pd_code = testresult.TSC_pdcodesub(+) "
            str += " AND Refundbilldetl.BMC_cnt = testresult.BMC_cnt(+) "
            str += "And Disbillmast.Ip_No = Ipadmiss.Ip_No  "
            str += "And Refundbilldetl.Pd_Code = Prodescription.Pd_Code "
            str += " And Nvl(Disbillmast.Dmc_Cancel,'N') = 'N'  "
            ' Only uncancelled refund details on refund masters with Rfc_Cacr 'I' are counted.
            str += " And Nvl(Refundbilldetl.RFC_CANCEL,'N') = 'N'  "
            str += "And Refundbilldetl.Pd_Code = schemeip.Pd_Code  "
            str += "And Ipadmiss.sc_Code = schemeip.sc_Code  "
            str += "And Nvl(Billmast.Bmc_Cancel,'N') = 'N' And Billmast.Bmc_Cacr = 'I' And Refundbillmast.Rfc_Cacr = 'I'  "
            str += " And billdetl.bdc_reqdocode=doctor.do_code(+) "
            ' The same remaining-amount condition as the bill branch, so refunds appear only for
            ' lines that are still listed there.
            str += "AND (nvl(billdetl.BMN_NETAMT,0)-nvl(billdetl.BDN_REFUND,0)) > 0 "

            If ModuleNo <> "" Then
                str += "And Disbillmast.Dmc_Slno = '" & Replace(Trim(ModuleNo), "'", "''") & "' "
            Else
                str += " AND Disbillmast.dmd_date BETWEEN TO_DATE('" & FromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') and  "
                str += " TO_DATE('" & ToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            End If
            If hologin = "Y" Then
                ' Both the bill line and the refund line must pass the hoCode filter.
                str += " AND nvl(Billdetl.MH_CODE,'" & hoCode & "') = '" & hoCode & "' "
                str += " AND nvl(Refundbilldetl.MH_CODE,'" & hoCode & "') = '" & hoCode & "' "
            End If


            str += "Union All  "
            ' PBL branch: Pbilldetl lines of uncancelled Pbillmast bills with Bmc_Cacr 'I',
            ' described through Meddesc.
            str += "Select  'PBL' Type,Pbillmast.Bmc_Slno Slno,Pbillmast.Bmd_Date InvDate,Pbilldetl.It_Code ItemCode,'' ProcType,'N' LabResult,'N' RadioResult,'' LabSampleGen,'' BM_NO,'' lab, "
            str += "Meddesc.Itc_Drgcode Cptcode,Meddesc.Itc_Desc Itemdesc,Meddesc.Itc_Alias InternalCodeIP,  "
            str += "PBC_REMARKS Remarks,PBC_MODIFIER Modifier,BDC_ACTIVITYID ActivityID, "
            ' Claim follows the SVR rule using Bdn_Amount − Bmn_Disamt, with no quantity factor,
            ' and subtracts Rpn_copayment under a scheme.
            str += "Decode(Disbillmast.Dmc_Cacr,'R',  "
            str += "(Decode(Nvl(Ipadmiss.Sc_Code,'-'),'-',Nvl(Pbilldetl.Bdn_Amount,0)-  "
            str += "Nvl(Pbilldetl.Bmn_Disamt,0),Decode(Nvl(Pbilldetl.Rpc_Scheme,'N'),'N',0,(Nvl(Pbilldetl.Bdn_Amount,0)-Nvl(Pbilldetl.Bmn_Disamt,0))-  "
            str += "(Nvl(Pbilldetl.Rpn_copayment,0))))),0)  Claim,decode(pbilldetl.INS_PHDTLAPPROVALCODE,null,ipadmiss.Ipc_Inspprovalcode,pbilldetl.INS_PHDTLAPPROVALCODE) ApprovalCode, "
            str += "'' bmc_cnt,'' tsc_pdcodesub,'' pdc_reptype,'' pg_code "
            str += ", '' Toothno,'N' DrgProc, 'N' encounter,Disbillmast.Dmc_Slno Dmc_Slno,'N' appreq,'' reqdoctor,'' reqdocode,nvl(Pbillmast.do_code,'')docode "
            str += "From Disbillmast,Pbillmast,Pbilldetl,Ipadmiss,Meddesc "
            str += "Where Disbillmast.Dmc_Slno = Pbillmast.Dmc_Slno And Pbillmast.Bmc_Slno = Pbilldetl.Bmc_Slno  "
            str += "And Disbillmast.Ip_No = Ipadmiss.Ip_No "
            str += "And Pbillmast.Bmc_Slno = Pbilldetl.Bmc_Slno "
            str += "And Pbilldetl.It_Code = Meddesc.It_Code "
            str += "And Nvl(Pbilldetl.Bdc_Cancel,'N') = 'N' "
            str += "And Nvl(Disbillmast.Dmc_Cancel,'N') = 'N'  "
            str += "And Nvl(Pbillmast.Bmc_Cancel,'N') = 'N' And Pbillmast.Bmc_Cacr = 'I'  "
            ' Lines whose quantity is fully returned, or whose amount is not positive, are left
            ' out.
            str += " AND NVL(Pbilldetl.BDN_QTY,0)-NVL(Pbilldetl.BDN_RETQTY,0) > 0 "
            str += "AND pbilldetl.bdn_amount > 0 "

            If ModuleNo <> "" Then
                str += "And Disbillmast.Dmc_Slno = '" & Replace(Trim(ModuleNo), "'", "''") & "' "
            Else
                str += " AND Disbillmast.dmd_date BETWEEN TO_DATE('" & FromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') and  "
                str += " TO_DATE('" & ToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            End If
            If hologin = "Y" Then
                str += " AND nvl(Pbillmast.MH_CODE,'" & hoCode & "') = '" & hoCode & "'"
            End If

            str += "Union All  "
            ' PBL return branch: Mretdetl rows on the same pharmacy bill. Because both
            ' Mretdetl.It_Code and Pbilldetl.It_Code must equal Meddesc.It_Code, a return row
            ' pairs only with bill lines of the same item.
            str += "Select  'PBL' Type,Pbillmast.Bmc_Slno Slno,Pbillmast.Bmd_Date InvDate,Pbilldetl.It_code ItemCode,'' ProcType,'N' LabResult,'N' RadioResult,'' LabSampleGen,'' BM_NO,'' lab, "
            str += "Meddesc.Itc_Drgcode Cptcode,Meddesc.Itc_Desc Itemdesc,Meddesc.Itc_Alias InternalCodeIP,  "
            str += "PBC_REMARKS Remarks,PBC_MODIFIER Modifier,BDC_ACTIVITYID ActivityID, "
            str += "Decode(Disbillmast.Dmc_Cacr,'R',  "
            ' Claim is Mrn_Amount − Mrn_Disamt, less Rpn_Rtcopayment under a scheme, and negated.
            ' Example: amount 30, discount 5 gives −25, which offsets the matching PBL bill row
            ' when the grouped columns coincide.
            str += "(Decode(Nvl(Ipadmiss.Sc_Code,'-'),'-',Nvl(Mretdetl.Mrn_Amount,0)-  "
            str += "Nvl(Mrn_Disamt,0),Decode(Nvl(Mretdetl.Rpc_Scheme,'N'),'N',0,(Nvl(Mretdetl.Mrn_Amount,0)-Nvl(Mrn_Disamt,0))-  "
            str += "(Nvl(Mretdetl.Rpn_Rtcopayment,0))))),0) * - 1 Claim,decode(pbilldetl.INS_PHDTLAPPROVALCODE,null,ipadmiss.Ipc_Inspprovalcode,pbilldetl.INS_PHDTLAPPROVALCODE) ApprovalCode, "
            str += "'' bmc_cnt,'' tsc_pdcodesub,'' pdc_reptype,'' pg_code "
            str += ", '' Toothno,'N' DrgProc, 'N' encounter,Disbillmast.Dmc_Slno Dmc_Slno,'N' appreq,'' reqdoctor,'' reqdocode,nvl(Pbillmast.do_code,'')docode "
            str += "From Disbillmast,Pbillmast,Pbilldetl,Ipadmiss,Meddesc,Mretdetl "
            str += "Where Disbillmast.Dmc_Slno = Pbillmast.Dmc_Slno And Pbillmast.Bmc_Slno = Pbilldetl.Bmc_Slno  "
            str += "And Disbillmast.Ip_No = Ipadmiss.Ip_No "
            str += "And Pbillmast.Bmc_Slno = Mretdetl.Bmc_Slno "
            str += "And Mretdetl.It_Code = Meddesc.It_Code "
            ' Cancelled returns are ignored.
            str += "And Nvl(Mretdetl.Mrc_Cancel,'N') = 'N' "
            str += "And Pbilldetl.It_Code = Meddesc.It_Code And Nvl(Disbillmast.Dmc_Cancel,'N') = 'N'  "
            str += "And Nvl(Pbillmast.Bmc_Cancel,'N') = 'N' And Pbillmast.Bmc_Cacr = 'I'  "
            ' The same remaining-quantity and positive-amount conditions as the bill branch, so
            ' returns are listed only beside bill lines that still appear.
            str += " AND NVL(Pbilldetl.BDN_QTY,0)-NVL(Pbilldetl.BDN_RETQTY,0) > 0 "
            str += "AND pbilldetl.bdn_amount > 0 "

            If ModuleNo <> "" Then
                str += "And Disbillmast.Dmc_Slno = '" & Replace(Trim(ModuleNo), "'", "''") & "' "
            Else
                str += " AND Disbillmast.dmd_date BETWEEN TO_DATE('" & FromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') and  "
                str += " TO_DATE('" & ToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            End If
            If hologin = "Y" Then
                str += " AND nvl(Pbillmast.MH_CODE,'" & hoCode & "') = '" & hoCode & "'"
            End If
            str += "Union All  "
            ' VST branch: Patvisit rows. The Procategory used for the codes is the one named by
            ' Ipparam.Ipc_Vscode for the admission's IPC_MHCODE.
            str += "Select  'VST' Type,Patvisit.Vs_Slno Slno,Vsd_Date Invdate,'' ItemCode,'' ProcType,'N' LabResult,'N' RadioResult,'' LabSampleGen,'' BM_NO,'' lab, "
            str += "Procategory.Pcc_Eclaimcode Cptcode,Procategory.PCC_DESC Itemdesc,Procategory.Pcc_Alias InternalCodeIP,  "
            str += "VSC_REMARKS Remarks,VSC_MODIFIER Modifier,VSC_ACTIVITYID ActivityID,  "
            ' Claim is Vsn_Rate − Vsn_Disamt with no quantity, and subtracts Vsn_Copayment under a
            ' scheme.
            str += "Decode(Disbillmast.Dmc_Cacr,'R',((Decode(Nvl(Ipadmiss.Sc_Code,'-'),'-',  "
            str += "(Nvl(Patvisit.Vsn_Rate,0) - Nvl(Patvisit.Vsn_Disamt,0)) ,Decode(Nvl(Patvisit.Rpc_Scheme,'N'),'N',0,  "
            str += "(Nvl(Patvisit.Vsn_Rate,0)) - Nvl(Patvisit.Vsn_Disamt,0) - Nvl(Patvisit.Vsn_Copayment,0))))),0) Claim, "
            str += "decode(Patvisit.VSC_INSAPPROVALCODE,null,ipadmiss.Ipc_Inspprovalcode,Patvisit.VSC_INSAPPROVALCODE) ApprovalCode, "
            str += "'' bmc_cnt,'' tsc_pdcodesub,'' pdc_reptype,'' pg_code "
            str += ", '' Toothno,'N' DrgProc, 'N' encounter,Disbillmast.Dmc_Slno Dmc_Slno,'N' appreq,'' reqdoctor,'' reqdocode,nvl(Patvisit.do_code,'')docode "
            str += "From Patvisit,Disbillmast,Procategory,Ipparam,Ipadmiss  "
            str += "Where Patvisit.Dmc_Slno = Disbillmast.Dmc_Slno And Ipparam.Ipc_Vscode = Procategory.Pc_Code  "
            str += "And Ipadmiss.Ip_No = Disbillmast.Ip_No  "
            str += "And Ipadmiss.IPC_MHCODE=Ipparam.MH_CODE "
            str += "And Nvl(Disbillmast.Dmc_Cancel,'N') = 'N'  "
            ' Because Dmc_Cacr = 'R' is required here, the outer DECODE in Claim always takes its
            ' computed branch for VST rows.
            str += "And Nvl(Patvisit.Vsc_Cancel,'N') =  'N' And Disbillmast.Dmc_Cacr = 'R' "

            If ModuleNo <> "" Then
                str += "And Disbillmast.Dmc_Slno = '" & Replace(Trim(ModuleNo), "'", "''") & "' "
            Else
                str += " AND Disbillmast.dmd_date BETWEEN TO_DATE('" & FromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') and  "
                str += " TO_DATE('" & ToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            End If
            If hologin = "Y" Then
                str += " AND nvl(Patvisit.IVC_MHCODE,'" & hoCode & "') = '" & hoCode & "' "
            End If

            str += "Union All  "
            ' NUR branch: one row per Disroomdetl row of the discharge bill.
            str += "Select  'NUR' Type,Rm_Slno Slno,Disbillmast.Dmd_Date InvDate,'' ItemCode,'' ProcType,'N' LabResult,'N' RadioResult,'' LabSampleGen,'' BM_NO,'' lab, "
            str += "Procategory.Pcc_Eclaimcode Cptcode,Procategory.Pcc_Desc Itemdesc,Procategory.Pcc_Alias InternalCodeIP, "
            str += "DRC_REMARKS Remarks,DRC_MODIFIER Modifier,DRC_ACTIVITYID ActivityID,  "
            ' Claim is Drn_Nuramt × Drn_Days only when the admission has no Sc_Code, otherwise 0.
            ' Example: 200 × 3 gives 600.
            str += "Decode(Disbillmast.Dmc_Cacr,'R',(Decode(Nvl(Ipadmiss.Sc_Code,'-'),'-',  "
            str += "Nvl(Disroomdetl.Drn_Nuramt,0) * Nvl(Disroomdetl.Drn_Days,0),0)),0) Claim, "
            str += "decode(Disroomdetl.DRC_INSAPPROVALCODE,null,ipadmiss.Ipc_Inspprovalcode,Disroomdetl.DRC_INSAPPROVALCODE) ApprovalCode, "
            str += "'' bmc_cnt,'' tsc_pdcodesub,'' pdc_reptype,'' pg_code "
            str += ", '' Toothno ,'N' DrgProc, 'N' encounter,Disbillmast.Dmc_Slno Dmc_Slno,'N' appreq,'' reqdoctor,'' reqdocode,'' docode "
            str += "From Disroomdetl,Disbillmast,Ipadmiss,Procategory,Ipparam "
            str += "Where Disroomdetl.Dmc_Slno = Disbillmast.Dmc_Slno And Ipadmiss.Ip_No = Disbillmast.Ip_No  "
            ' The category codes come from Procategory through Ipparam.Ipc_Nucode, chosen per
            ' admission IPC_MHCODE.
            str += "And Ipparam.Ipc_Nucode = Procategory.Pc_Code  "
            str += "And Ipadmiss.IPC_MHCODE=Ipparam.MH_CODE "
            str += "And Nvl(Disbillmast.Dmc_Cancel,'N') = 'N'  "

            If ModuleNo <> "" Then
                str += "And Disbillmast.Dmc_Slno = '" & Replace(Trim(ModuleNo), "'", "''") & "' "
            Else
                str += " AND Disbillmast.dmd_date BETWEEN TO_DATE('" & FromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') and  "
                str += " TO_DATE('" & ToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            End If
            If hologin = "Y" Then
                ' For NUR, and likewise SUR, SURD and CAN, the hoCode filter uses
                ' Disbillmast.MH_CODE rather than a line-level column.
                str += " AND nvl(Disbillmast.MH_CODE,'" & hoCode & "') = '" & hoCode & "' "
            End If


            str += "Union All  "
            ' SUR branch: Patsurgery headers, with codes and description from Surmast.
            str += "Select  'SUR' Type,Sr_Slno Slno,Srd_Date Invdate,'' ItemCode,'' ProcType,'N' LabResult,'N' RadioResult,'' LabSampleGen,'' BM_NO,'' lab, "
            str += "Surmast.Src_Eclaimcode Cptcode,Surmast.Src_Desc Itemdesc,Surmast.Src_Alias InternalCodeIP, "
            str += "PSC_REMARKS Remarks,PSC_MODIFIER Modifier,src_activityid ActivityID,  "
            ' Claim is Srn_Operation − Srn_Operdis; under a scheme it is 0 when Srn_Operscheme is
            ' NULL or 'N', and otherwise also subtracts Srn_Opercopayamt.
            str += "Decode(Disbillmast.Dmc_Cacr,'R',(Decode(Nvl(Ipadmiss.Sc_Code,'-'),'-',  "
            str += "Nvl(Srn_Operation,0)-Nvl(Patsurgery.Srn_Operdis,0),Decode(Nvl(Patsurgery.Srn_Operscheme,'N'),'N',0,  "
            str += "(Nvl(Srn_Operation,0))-Nvl(Patsurgery.Srn_Operdis,0)-Nvl(Patsurgery.Srn_Opercopayamt,0)))),0) Claim, "
            str += "decode(Patsurgery.SRC_INSAPPROVALCODE,null,ipadmiss.Ipc_Inspprovalcode,Patsurgery.SRC_INSAPPROVALCODE) ApprovalCode, "
            str += "'' bmc_cnt,'' tsc_pdcodesub,'' pdc_reptype,'' pg_code "
            str += ", '' Toothno,'N' DrgProc, 'N' encounter,Disbillmast.Dmc_Slno Dmc_Slno,'N' appreq,'' reqdoctor,'' reqdocode,'' docode "
            str += "From Patsurgery,Disbillmast,Ipadmiss,Surmast  "
            str += "Where Disbillmast.Dmc_Slno = Patsurgery.Dmc_Slno "
            str += "And Disbillmast.Ip_No = Ipadmiss.Ip_No And Patsurgery.Sr_Code = Surmast.Sr_Code  "
            str += "And Nvl(Patsurgery.Src_Cancel,'N') = 'N' And Nvl(Disbillmast.Dmc_Cancel,'N') = 'N'  "
            ' Only 'R' discharge bills, so Claim always takes its computed branch.
            str += "And  Disbillmast.Dmc_Cacr = 'R'  "

            If ModuleNo <> "" Then
                str += "And Disbillmast.Dmc_Slno = '" & Replace(Trim(ModuleNo), "'", "''") & "' "
            Else
                str += " AND Disbillmast.dmd_date BETWEEN TO_DATE('" & FromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') and  "
                str += " TO_DATE('" & ToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            End If
            If hologin = "Y" Then
                str += " AND nvl(Disbillmast.MH_CODE,'" & hoCode & "') = '" & hoCode & "' "
            End If

            str += "Union All  "
            ' SURD branch: Patsurdetl lines under their Patsurgery header, each described by its
            ' own Procategory.
            str += "Select  'SURD' Type,Patsurgery.Sr_Slno Slno,Patsurgery.Srd_Date Invdate,'' ItemCode,'' ProcType,'N' LabResult,'N' RadioResult,'' LabSampleGen,'' BM_NO,'' lab, "
            str += "Procategory.Pcc_Eclaimcode Cptcode,Procategory.Pcc_Desc Itemdesc,Procategory.Pcc_Alias InternalCodeIP, "
            str += "Patsurdetl.PSC_REMARKS Remarks,Patsurdetl.PSC_MODIFIER Modifier,Patsurdetl.src_activityid ActivityID, "
            ' Claim is Srn_Amount − Srn_Discount, less Rpn_Copayment under a scheme.
            str += "Decode(Disbillmast.Dmc_Cacr,'R',(Decode(Nvl(Ipadmiss.Sc_Code,'-'),'-',Nvl(Patsurdetl.Srn_Amount,0)  -  "
            str += "Nvl(Patsurdetl.Srn_Discount,0),Decode(Nvl(Patsurdetl.Rpc_Scheme,'N'),'N',0,(Nvl(Patsurdetl.Srn_Amount,0)  -  "
            str += "Nvl(Patsurdetl.Srn_Discount,0))-(Nvl(Patsurdetl.Rpn_Copayment,0))))),0) Claim, "
            str += "decode(Patsurdetl.PSC_INSAPPROVALCODE,null,ipadmiss.Ipc_Inspprovalcode,Patsurdetl.PSC_INSAPPROVALCODE) ApprovalCode, "
            str += "'' bmc_cnt,'' tsc_pdcodesub,'' pdc_reptype,'' pg_code "
            str += ", '' Toothno,'N' DrgProc, 'N' encounter,Disbillmast.Dmc_Slno Dmc_Slno,'N' appreq,'' reqdoctor,'' reqdocode,'' docode "
            str += "From Disbillmast,Patsurgery,Patsurdetl,Ipadmiss,Procategory "
            str += "Where Disbillmast.Dmc_Slno = Patsurgery.Dmc_Slno And Patsurgery.Sr_Slno = Patsurdetl.Sr_Slno  "
            str += "And Disbillmast.Ip_No = Ipadmiss.Ip_No And Patsurdetl.Pc_Code = Procategory.Pc_Code  "
            str += "And Nvl(Disbillmast.Dmc_Cancel,'N') = 'N' And Nvl(Patsurgery.Src_Cancel,'N') = 'N'  "
            ' The header and the detail line must both be uncancelled, on 'R' discharge bills
            ' only.
            str += "And Nvl(Patsurdetl.Src_Cancel,'N') = 'N' And  Disbillmast.Dmc_Cacr = 'R'  "
            If ModuleNo <> "" Then
                str += "And Disbillmast.Dmc_Slno = '" & Replace(Trim(ModuleNo), "'", "''") & "' "
            Else
                str += " AND Disbillmast.dmd_date BETWEEN TO_DATE('" & FromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') and  "
                str += " TO_DATE('" & ToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            End If
            If hologin = "Y" Then
                str += " AND nvl(Disbillmast.MH_CODE,'" & hoCode & "') = '" & hoCode & "' "
            End If


            str += "Union All  "
            ' CAN branch: Canbillmast rows with Cmc_Cacr 'I'. Codes come from the Procategory
            ' named by Ipparam.Ipc_Canteen for the admission's IPC_MHCODE.
            str += "Select  'CAN' Type,Cmc_Slno Slno,Cmd_Date Invdate,'' ItemCode,'' ProcType,'N' LabResult,'N' RadioResult,'' LabSampleGen,'' BM_NO,'' lab, "
            str += "Procategory.Pcc_Eclaimcode Cptcode,Procategory.Pcc_Desc Itemdesc,Procategory.Pcc_Alias InternalCodeIP, "
            str += "CMC_REMARKS Remarks,CMC_MODIFIER Modifier,CMC_ACTIVITYID ActivityID, "
            ' Claim is Cmn_Netamt − Cmn_Outcoll only when the admission has no Sc_Code, otherwise
            ' 0. Example: net 120 with 20 collected gives 100.
            str += "Decode(Disbillmast.Dmc_Cacr,'R',(Decode(Nvl(Ipadmiss.Sc_Code,'-'),'-',  "
            str += "Nvl(Canbillmast.Cmn_Netamt,0)-Nvl(Canbillmast.Cmn_Outcoll,0),0)),0) Claim, "
            str += "decode(Canbillmast.CMC_INSAPPROVALCODE,null,ipadmiss.Ipc_Inspprovalcode,Canbillmast.CMC_INSAPPROVALCODE) ApprovalCode, "
            str += "'' bmc_cnt,'' tsc_pdcodesub,'' pdc_reptype,'' pg_code "
            str += ", '' Toothno,'N' DrgProc, 'N' encounter,Disbillmast.Dmc_Slno Dmc_Slno,'N' appreq,'' reqdoctor,'' reqdocode,'' docode "
            str += "From Canbillmast,Disbillmast,Ipadmiss,Ipparam,Procategory  "
            str += "Where Disbillmast.Dmc_Slno = Canbillmast.Dmc_Slno And Disbillmast.Ip_No = Ipadmiss.Ip_No  "
            str += "And Ipparam.Ipc_Canteen = Procategory.Pc_Code  "
            str += "And Ipadmiss.IPC_MHCODE=Ipparam.MH_CODE "
            str += "And Nvl(Canbillmast.Cmc_Cancel,'N') = 'N' And Nvl(Disbillmast.Dmc_Cancel,'N') = 'N'  "
            str += "And Disbillmast.Dmc_Cacr = 'R' And Canbillmast.Cmc_Cacr = 'I'  "

            If ModuleNo <> "" Then
                str += "And Disbillmast.Dmc_Slno = '" & Replace(Trim(ModuleNo), "'", "''") & "' "
            Else
                str += " AND Disbillmast.dmd_date BETWEEN TO_DATE('" & FromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') and  "
                str += " TO_DATE('" & ToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            End If
            If hologin = "Y" Then
                str += " AND nvl(Disbillmast.MH_CODE,'" & hoCode & "') = '" & hoCode & "'"
            End If
            ' Closes the derived table that the outer SELECT reads from.
            str += "  ) "

            ' This WHERE acts on each inner row before grouping, so negative refund and return
            ' rows are removed too. With "Y", a bill line of 100 with a refund of −40 shows 100
            ' rather than 60.
            If excludezeroclaim = "Y" Then
                str += " where claim >0 "
            End If
            ' Groups on every column except Claim, so rows identical apart from Claim collapse
            ' into one with Claim summed. Oracle groups NULLs together, so the NULL placeholders
            ' do not split groups. No ORDER BY is given, so row order is not fixed.
            str += "GROUP BY Type, "
            str += "  Slno, "
            str += "  InvDate, "
            str += "  ItemCode, "
            str += "  ProcType, "
            str += "  LabResult, "
            str += "  RadioResult, "
            str += "  LabSampleGen, "
            str += "  BM_NO, "
            str += "  lab, "
            str += "  Cptcode, "
            str += "  Itemdesc, "
            str += "  InternalCodeIP, "
            str += "  Remarks, "
            str += "  Modifier, "
            str += "  ActivityID, "
            str += "  ApprovalCode, "
            str += "  bmc_cnt, "
            str += "  tsc_pdcodesub, "
            str += "  pdc_reptype, "
            str += "  pg_code , "
            str += "  Toothno, "
            str += "  DrgProc, "
            str += "  encounter, "
            str += "  Dmc_Slno, "
            str += "  appreq, "
            str += "  reqdoctor, "
            str += "  reqdocode, "
            str += "  docode"

            ' The finished text runs as a single command with no parameters.
            objOleDb.CommandText = str
            ' DataTable.Load builds the columns from the reader's schema and reads every row. The
            ' Using block closes the reader before Finally disposes the connection.
            Using servicerows As OleDbDataReader = objOleDb.ExecuteReader()
                dtModule.Load(servicerows)
            End Using

            ' Returning inside Try still runs the Finally block, so the connection is released
            ' after the table is filled.
            Return dtModule
        Catch ex As Exception
            ' Logs the class and method name, the exception message and the current request's
            ' RawUrl, so this path needs an active HttpContext.
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers receive Nothing rather than an empty DataTable on failure and must check for
            ' it.
            Return Nothing
        Finally
            ' Runs on success and on failure; disposing the connection also closes it.
            objOleDb.Dispose()
            DBConnection.Dispose()
        End Try
    End Function

End Class
