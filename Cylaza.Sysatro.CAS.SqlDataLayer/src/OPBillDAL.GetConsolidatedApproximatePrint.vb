' Gathers the billable line items for one vsc_slno value and one or more doctor codes into a
' single DataTable. It does this with one query made of eight UNION ALL branches: receipt lines,
' non-package bill lines, pbilldetl item lines, package bill lines, surgery operation and theater
' charges, and two kinds of surgery detail lines. GetConsolidatedApproximatePrint first passes the
' comma-separated doctor codes through SplitDoctorCodes and builds one '?' placeholder per code,
' then pastes that list into every branch. It binds the vsc_slno value and the codes once per
' branch, in the same order the placeholders appear in the text. Finally it loads the reader into
' the table, or logs the failure and returns Nothing.
Option Strict Off
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.CoreLayer
Imports Cylaza.Sysatro.CAS.CoreLayer.Services


Partial Public Class OPBillDAL

    ''' <summary>
    ''' The first branch defines 39 column names, and the later branches line up with them by
    ''' position. The outer SELECT keeps 33 of those columns and sorts the rows. On success the
    ''' caller gets a filled table, which may have no rows. On any exception it gets Nothing, so
    ''' callers must test for Nothing before reading Rows.
    ''' </summary>
    Public Function GetConsolidatedApproximatePrint(ByVal vscslno As String, ByVal doCode As String) As DataTable
        Dim _TheAppSettings As New AppSettings
        Dim oOPBill As DataTable
        Dim _Command As OleDbCommand = New OleDbCommand
        Dim _Connection As OleDbConnection = New OleDbConnection
        Dim strquery As String = ""
        ' At least one element always comes back, even for Nothing or empty input, so the IN lists
        ' below are never empty. An empty code simply binds as an empty string.
        Dim _DoctorCodes As String() = SplitDoctorCodes(doCode)
        ' Builds one placeholder per code: three codes give "?,?,?". The same text is pasted into
        ' all eight branches.
        Dim _DoctorList As String = "?"
        For _CodeIndex As Integer = 1 To _DoctorCodes.Length - 1
            _DoctorList = _DoctorList & ",?"
        Next


        ' Created before the Try, but on failure the method returns Nothing rather than this
        ' table.
        oOPBill = New DataTable

        Try
            ' The connection string comes from AppSettings. Finally disposes this connection
            ' whether the query succeeds or fails.
            _Connection.ConnectionString = _TheAppSettings.GetConnectionString
            _Connection.Open()

            _Command.Connection = _Connection

            ' The outer SELECT names 33 columns from the inline view; the six taxsplit columns
            ' each branch computes are not among them. A UNION ALL takes its column names from its
            ' first branch, so these names must match the receipt branch's aliases. Later branches
            ' only need the right position and type.
            strquery = "Select Billtype,Slno,Rpd_Date,Rp_No,Pc_Code,Pcc_Desc,Pd_Code,Pdc_Desc,Cpt_Code, "
            strquery = strquery & "Pdc_Alias,Rpn_Qty,Rpn_Rate,Groamt,Rpn_Disamt,Rpn_Netamt,Adv,Rpn_Refund,Rpn_Deduct, "
            strquery = strquery & "Rpn_Copayment,Rpc_Scheme,Pcn_Oporder,Disper,Rpn_Copaymentper,Rpn_Ptpayable,Paypay,Cramt, "
            strquery = strquery & "Taxper,Taxch,Taxcr,Tottax,Cessch,Cesscr,Totcess From("

            'Begin: Receipt details OP
            strquery = strquery & " SELECT 1 billtype, "
            ' Receipt branch: one billtype 1 row per receiptdetl line, carrying the receipt
            ' serial, date and number.
            strquery = strquery & " receiptdetl.rpc_slno slno,receiptdetl.rpd_date, receiptdetl.rp_no, "
            strquery = strquery & " procategory.pc_code, procategory.pcc_desc, receiptdetl.pd_code, "
            ' Quantity defaults to 1 when null here, whereas the bill branches default it to 0.
            ' initcap capitalises the first letter of each word of the description.
            strquery = strquery & " initcap(pdc_desc) pdc_desc, cpt_code, pdc_alias,nvl(receiptdetl.rpn_qty,1) rpn_qty, "
            strquery = strquery & " nvl(receiptdetl.rpn_rate,0) rpn_rate, nvl(receiptdetl.rpn_groamt,0) groamt, "
            strquery = strquery & " nvl(receiptdetl.rpn_disamt,0) rpn_disamt,  nvl(receiptdetl.rpn_netamt,0) rpn_netamt, 0 AS adv,"
            strquery = strquery & " nvl(receiptdetl.rpn_oprefund,0) rpn_refund,nvl(receiptdetl.rpn_deduct,0)rpn_deduct,"
            strquery = strquery & " nvl(receiptdetl.rpn_copayment,0) rpn_copayment,nvl(receiptdetl.rpc_scheme,'N') rpc_scheme, "
            strquery = strquery & " nvl(pcn_oporder,0) pcn_oporder, nvl(receiptdetl.rpn_disper,0) disper,"
            strquery = strquery & " nvl(receiptdetl.rpn_copaymentper,0) rpn_copaymentper,nvl(RECEIPTMAST.rpn_ptpayable,0) rpn_ptpayable,"
            ' Splits a header's net amount by rpc_cacr. 'C' puts all of it in paypay and 'M' gives
            ' 0. For 'R', a null sc_code is mapped to '-', and that '-' arm gives 0. With a code
            ' and line scheme 'N', paypay is the full net; otherwise it is deduct plus copayment.
            ' Example, 'R' with a code and scheme 'Y': net 1000, deduct 100, copayment 50 gives
            ' paypay 150.
            strquery = strquery & " DECODE(RECEIPTMAST.rpc_cacr,'C',RECEIPTMAST.rpn_netamt,'M',0,'R',DECODE(nvl(RECEIPTMAST.sc_code,'-'),'-',0,DECODE(nvl(receiptdetl.rpc_scheme,'N'),'N',nvl(RECEIPTMAST.rpn_netamt,0"
            strquery = strquery & "),nvl(receiptdetl.rpn_deduct,0) + nvl(receiptdetl.rpn_copayment,0) ) ) ) paypay,"
            ' Mirrors paypay. For 'R' with no code, cramt takes the whole net. With a code and a
            ' scheme other than 'N', it takes net minus deduct and copayment, so the example above
            ' gives 1000 - 150 = 850 and the two columns sum to the net. 'C' and 'M' give 0.
            strquery = strquery & " DECODE(RECEIPTMAST.rpc_cacr,'C',0,'M',0,'R',DECODE(nvl(RECEIPTMAST.sc_code,'-'),'-',nvl(RECEIPTMAST.rpn_netamt,0),DECODE(nvl(receiptdetl.rpc_scheme,'N'),'N',0,nvl(RECEIPTMAST.rpn_netamt"
            strquery = strquery & ",0) - (nvl(receiptdetl.rpn_deduct,0) + nvl(receiptdetl.rpn_copayment,0) ) ) ) ) cramt,"
            strquery = strquery & " nvl(receiptdetl.rpn_taxper,0) taxper,nvl(receiptdetl.rpn_tottaxch,0) taxch,nvl(receiptdetl.rpn_tottaxcr,0) taxcr,"
            strquery = strquery & " nvl(receiptdetl.rpn_tottax,0) tottax,nvl(receiptdetl.rpn_taxsplit1,0) taxsplit1, nvl(receiptdetl.rpn_taxsplit2,0) taxsplit2,"
            strquery = strquery & " nvl(receiptdetl.rpn_taxsplit1ch,0) taxsplit1ch,nvl(receiptdetl.rpn_taxsplit2ch,0) taxsplit2ch,nvl(receiptdetl.rpn_taxsplit1cr,0) taxsplit1cr,"
            strquery = strquery & " nvl(receiptdetl.rpn_taxsplit2cr,0) taxsplit2cr,0 cessch,0 cesscr,0 totcess"
            ' Comma joins. The conditions below tie each line to its header, to the product view
            ' by pd_code and the header's mh_code, and then through group to category.
            strquery = strquery & " FROM receiptdetl,vw_prodescription, progroup,procategory,RECEIPTMAST, doctor "
            strquery = strquery & " WHERE RECEIPTMAST.rpc_slno = receiptdetl.rpc_slno"
            strquery = strquery & " AND   RECEIPTMAST.mh_code = vw_prodescription.mh_code"
            strquery = strquery & " AND   receiptdetl.pd_code = vw_prodescription.pd_code"
            strquery = strquery & " AND   vw_prodescription.pg_code = progroup.pg_code"
            strquery = strquery & " AND   progroup.pc_code = procategory.pc_code"
            ' Lines with no gross amount are dropped unless flagged zero-rate, so lines marked 'Y'
            ' still appear at zero.
            strquery = strquery & " AND   ( nvl(receiptdetl.rpn_groamt,0) > 0 OR    nvl(receiptdetl.rpc_zerorate,'N') = 'Y')"
            ' doctor is joined only to require that the line's do_code exists there; no doctor
            ' column is selected.
            strquery = strquery & " AND   receiptdetl.do_code = doctor.do_code "
            ' Only headers whose rpc_cacr is 'O' are included in this branch.
            strquery = strquery & " AND   receiptmast.rpc_cacr = 'O' "
            ' First placeholder of the branch, the vsc_slno value. The binding loop depends on
            ' every branch putting this placeholder before its doctor list.
            strquery = strquery & " AND   RECEIPTMAST.vsc_slno = ?"
            ' The list text is concatenated in, but it holds only '?' marks, so the code values
            ' themselves travel as parameters.
            strquery = strquery & " AND   receiptdetl.do_code in (" & _DoctorList & ")"
            ' UNION ALL keeps duplicate rows across branches instead of merging identical lines.
            strquery = strquery & "  UNION ALL "
            'End:Receipt detail OP

            'Begin: pharmacy detail
            strquery = strquery & " SELECT "
            ' Bill branch for lines outside any package (pk_code IS NULL below). The package
            ' branch requires pk_code IS NOT NULL, so each billdetl line can appear in at most one
            ' of the two.
            strquery = strquery & " 1 billtype,"
            strquery = strquery & " billdetl.bmc_slno slno,"
            strquery = strquery & " billdetl.bmd_date rpd_date,"
            strquery = strquery & " billdetl.bm_no rp_no,"
            strquery = strquery & " procategory.pc_code,"
            strquery = strquery & " procategory.pcc_desc,"
            strquery = strquery & " billdetl.pd_code,"
            strquery = strquery & "initcap(pdc_desc) pdc_desc,"
            strquery = strquery & "cpt_code,"
            strquery = strquery & "pdc_alias,"
            strquery = strquery & "nvl(pdn_qty,0) rpn_qty,"
            strquery = strquery & "nvl(billdetl.pdn_rate,0) rpn_rate,"
            ' Gross is recomputed as quantity times rate rather than read from a column: qty 3 at
            ' rate 40 gives 120.
            strquery = strquery & "nvl(pdn_qty,0) * nvl(billdetl.pdn_rate,0) groamt,"
            strquery = strquery & "nvl(billdetl.bmn_disamt,0) rpn_disamt,"
            strquery = strquery & "nvl(billdetl.bmn_netamt,0) rpn_netamt,"
            strquery = strquery & "0 adv,"
            strquery = strquery & "nvl(billdetl.bdn_refundop,0) rpn_refund,"
            strquery = strquery & "nvl(billdetl.bmn_deduct,0) rpn_deduct,"
            strquery = strquery & "nvl(billdetl.rpn_copayment,0) rpn_copayment,"
            strquery = strquery & "nvl(billdetl.rpc_scheme,'N') rpc_scheme,"
            strquery = strquery & "nvl(pcn_oporder,0) pcn_oporder,"
            strquery = strquery & "nvl(bmn_disper,0) disper,"
            strquery = strquery & "nvl(rpn_copaymentper,0) rpn_copaymentper,"
            strquery = strquery & "nvl(billmast.rpn_ptpayable,0) rpn_ptpayable,"
            ' Same paypay split as the receipt branch, using billmast's bmc_cacr and sc_code with
            ' billdetl's line amounts.
            strquery = strquery & "DECODE(billmast.bmc_cacr,'C',nvl(billmast.bmn_netamt,0),'M',0,'R',DECODE(nvl(billmast.sc_code,'-'),'-',0,DECODE(nvl(billdetl.rpc_scheme,'N'),'N',nvl(billdetl.bmn_netamt"
            strquery = strquery & ",0),nvl(billdetl.bmn_deduct,0) + nvl(billdetl.rpn_copayment,0) ) ) ) paypay,"
            ' Same cramt complement as the receipt branch, built from billdetl's net, deduct and
            ' copayment.
            strquery = strquery & "DECODE(billmast.bmc_cacr,'C',0,'M',0,'R',DECODE(nvl(billmast.sc_code,'-'),'-',nvl(billmast.bmn_netamt,0),DECODE(nvl(billdetl.rpc_scheme,'N'),'N',0,nvl(billdetl.bmn_netamt"
            strquery = strquery & ",0) - (nvl(billdetl.bmn_deduct,0) + nvl(billdetl.rpn_copayment,0) ) ) ) ) cramt,"
            strquery = strquery & "nvl(billdetl.bdn_taxper,0) taxper,"
            strquery = strquery & "nvl(billdetl.bdn_tottaxch,0) taxch,"
            strquery = strquery & "nvl(billdetl.bdn_tottaxcr,0) taxcr,"
            strquery = strquery & "nvl(billdetl.bdn_tottax,0) tottax,"
            strquery = strquery & "nvl(billdetl.bdn_taxsplit1,0) taxsplit1,"
            strquery = strquery & "nvl(billdetl.bdn_taxsplit2,0) taxsplit2,"
            strquery = strquery & "nvl(billdetl.bdn_taxsplit1ch,0) taxsplit1ch,"
            strquery = strquery & "nvl(billdetl.bdn_taxsplit2ch,0) taxsplit2ch,"
            strquery = strquery & "nvl(billdetl.bdn_taxsplit1cr,0) taxsplit1cr,"
            strquery = strquery & "nvl(billdetl.bdn_taxsplit2cr,0) taxsplit2cr,"
            ' Cess comes from the line here; the receipt and surgery branches fill the cess
            ' columns with 0.
            strquery = strquery & "nvl(bdn_totcessch,0) cessch,"
            strquery = strquery & "nvl(bdn_totcesscr,0) cesscr,"
            strquery = strquery & "nvl(billdetl.bdn_totcess,0) totcess"
            strquery = strquery & " FROM billdetl,"
            strquery = strquery & " vw_prodescription,"
            strquery = strquery & " billcounter,"
            strquery = strquery & " procategory,"
            strquery = strquery & " progroup,"
            strquery = strquery & " billmast"
            strquery = strquery & " WHERE billmast.bmc_slno = billdetl.bmc_slno"
            strquery = strquery & " AND   billdetl.pd_code = vw_prodescription.pd_code"
            strquery = strquery & " AND   billmast.mh_code = vw_prodescription.mh_code"
            ' billcounter is joined on ou_code and contributes no columns, so a line whose ou_code
            ' has no billcounter row is dropped.
            strquery = strquery & " AND   billcounter.ou_code = billdetl.ou_code"
            strquery = strquery & " AND   billdetl.pk_code IS NULL"
            strquery = strquery & " AND   vw_prodescription.pg_code = progroup.pg_code"
            strquery = strquery & " AND   progroup.pc_code = procategory.pc_code"
            strquery = strquery & " AND   ("
            ' Same gross-or-zero-rate rule as receipts, applied to the recomputed gross.
            strquery = strquery & " (nvl(pdn_qty, 0) * nvl(billdetl.pdn_rate, 0)) > 0 "
            strquery = strquery & " OR nvl(billdetl.bdc_zerorate,'N') = 'Y'"
            strquery = strquery & " )"
            strquery = strquery & " AND  billmast.bmc_cacr = 'O'"
            strquery = strquery & " AND   billmast.vsc_slno = ? "
            ' The doctor filter uses the bill header's do_code, not a line column.
            strquery = strquery & " AND   billmast.do_code in (" & _DoctorList & ")"
            ' End: pharmacy detiall

            ' Begin : loose item part
            strquery = strquery & " Union All "
            ' pbilldetl branch: items priced from MRP, with whole quantity and loose units priced
            ' separately.
            strquery = strquery & " SELECT 1 billtype,pbilldetl.bmc_slno slno,pbilldetl.bmd_date rpd_date,"
            strquery = strquery & " pbilldetl.bm_no rp_no,procategory.pc_code,procategory.pcc_desc,pbilldetl.it_code pd_code,"
            strquery = strquery & " initcap(meddesc.itc_desc) pdc_desc,itc_drgcode cpt_code,meddesc.itc_alias pdc_alias,"
            ' Unit rate depends on itc_mrptype. 'N' uses itn_mrp as is, 'B' divides it by itn_pack
            ' and then itn_strip, and any other value divides by itn_strip only. Example, another
            ' type: MRP 100 with strip 10 gives rate 10. rpn_qty adds the whole and loose counts:
            ' 3 + 5 = 8.
            strquery = strquery & " nvl(bdn_qty,0) + nvl(bdn_loose,0) rpn_qty,DECODE(pbilldetl.itc_mrptype,'N',pbilldetl.itn_mrp,'B',nvl(pbilldetl.itn_mrp,0) / nvl(pbilldetl.itn_pack,0) / nvl(pbilldetl.itn_strip"
            strquery = strquery & " ,0),nvl(pbilldetl.itn_mrp,0) / nvl(pbilldetl.itn_strip,0) ) rpn_rate,"
            ' Gross is rate times bdn_qty, plus the loose part, where each loose unit is priced at
            ' the rate further divided by meddesc.itn_breakqty. Continuing the example with
            ' breakqty 10: 10 × 3 = 30, plus 100 / 10 / 10 × 5 = 5, so groamt is 35. Either part
            ' is 0 when its count is 0.
            strquery = strquery & " DECODE(nvl(bdn_qty,0),0,0,DECODE(pbilldetl.itc_mrptype,'N',nvl(pbilldetl.itn_mrp,0),'B',nvl(pbilldetl.itn_mrp,0) / nvl(pbilldetl.itn_pack"
            strquery = strquery & " ,0) / nvl(pbilldetl.itn_strip,0),nvl(pbilldetl.itn_mrp,0) / nvl(pbilldetl.itn_strip,0) ) * (pbilldetl.bdn_qty) ) + DECODE(nvl(bdn_loose,0),"
            strquery = strquery & " 0,0,DECODE(pbilldetl.itc_mrptype,'N',nvl(pbilldetl.itn_mrp,0) / nvl(meddesc.itn_breakqty,0),'B',nvl(pbilldetl.itn_mrp,0) / nvl(meddesc"
            strquery = strquery & ".itn_breakqty,0) / nvl(pbilldetl.itn_pack,0) / nvl(pbilldetl.itn_strip,0),nvl(pbilldetl.itn_mrp,0) / nvl(pbilldetl.itn_strip,0) / nvl(meddesc"
            ' Net comes from bdn_amount, and deduct is fixed at 0 in this branch.
            strquery = strquery & " .itn_breakqty,0) ) * nvl(pbilldetl.bdn_loose,0) ) groamt,nvl(pbilldetl.bmn_disamt,0) rpn_disamt,nvl(bdn_amount,0) rpn_netamt,0 adv,"
            strquery = strquery & " nvl(pbilldetl.bdn_refundop,0) rpn_refund,0 rpn_deduct,nvl(pbilldetl.rpn_copayment,0) rpn_copayment,pbilldetl.rpc_scheme,"
            ' The result column is still named rpn_copaymentper despite the alias here, because
            ' the first branch supplies the union's names.
            strquery = strquery & " nvl(pcn_oporder,0) pcn_oporder,nvl(pbilldetl.bmn_disper,0) disper,nvl(pbilldetl.rpn_copaymentper,0) rpn_copaymentpe,"
            ' paypay works on bdn_amount with no deduct. For 'R' with a scheme code and a line
            ' scheme other than 'N', paypay is the copayment alone. Example: amount 500 and
            ' copayment 60 give paypay 60, and cramt below gets 500 - 60 = 440.
            strquery = strquery & " nvl(pbillmast.rpn_ptpayable,0) rpn_ptpayable,DECODE(pbillmast.bmc_cacr,'C',pbilldetl.bdn_amount,'M',0,'R',DECODE(nvl(pbillmast.sc_code,'-'),'-',0,DECODE(nvl(pbilldetl.rpc_scheme"
            strquery = strquery & " ,'N'),'N',pbilldetl.bdn_amount,nvl(pbilldetl.rpn_copayment,0) ) ) ) paypay,"
            strquery = strquery & " DECODE(pbillmast.bmc_cacr,'C',0,'M',0,'R',DECODE(nvl(pbillmast.sc_code,'-'),'-',pbilldetl.bdn_amount,DECODE(nvl(pbilldetl.rpc_scheme"
            strquery = strquery & " ,'N'),'N',0,pbilldetl.bdn_amount - nvl(pbilldetl.rpn_copayment,0) ) ) ) cramt,nvl(txn_salper,0) taxper,nvl(bdn_tottaxch,0) taxch,"
            strquery = strquery & " nvl(bdn_tottaxcr,0) taxcr,nvl(bmn_saletax,0) tottax,nvl(pbilldetl.bdn_sgstamt,0) taxsplit1,nvl(pbilldetl.bdn_cgstamt,0) taxsplit2,"
            strquery = strquery & " nvl(pbilldetl.bdn_taxsplit1ch,0) taxsplit1ch, nvl(pbilldetl.bdn_taxsplit2ch,0) taxsplit2ch,nvl(pbilldetl.bdn_taxsplit1cr,0) taxsplit1cr,"
            strquery = strquery & " nvl(pbilldetl.bdn_taxsplit2cr,0) taxsplit2cr,"
            ' Cess goes wholly to cessch when pbillmast has no sc_code or the line scheme is 'N';
            ' otherwise it goes wholly to cesscr. Example: cess 12 with a code and scheme 'Y'
            ' gives cessch 0 and cesscr 12. totcess is 12 either way.
            strquery = strquery & " DECODE(nvl(pbillmast.sc_code,'-'),'-',nvl(pbilldetl.bmn_cess,0),DECODE(nvl(pbilldetl.rpc_scheme,'N'),'N',nvl(pbilldetl.bmn_cess,0"
            strquery = strquery & " ),0) ) cessch,"
            strquery = strquery & " DECODE(nvl(pbillmast.sc_code,'-'),'-',0,DECODE(nvl(pbilldetl.rpc_scheme,'N'),'N',0,nvl(pbilldetl.bmn_cess,0) ) ) cesscr,"
            strquery = strquery & " nvl(pbilldetl.bmn_cess,0) totcess"
            ' pharmacy is joined only on ou_code and contributes no columns, so it acts as an
            ' existence check on the line's ou_code.
            strquery = strquery & " FROM pbilldetl,meddesc,pharmacy,vw_opparam,procategory,pbillmast"
            strquery = strquery & " WHERE"
            strquery = strquery & " pbillmast.bmc_slno = pbilldetl.bmc_slno "
            strquery = strquery & " AND   pbilldetl.it_code = meddesc.it_code"
            strquery = strquery & " AND   pbilldetl.ou_code = pharmacy.ou_code"
            ' There is no per-item category lookup: every row in this branch gets the single
            ' category named by vw_opparam.opc_medccode for the header's mh_code.
            strquery = strquery & " AND   vw_opparam.opc_medccode = procategory.pc_code"
            strquery = strquery & " AND   pbillmast.vsc_slno = ?"
            strquery = strquery & " AND   pbillmast.mh_code = vw_opparam.mh_code"
            strquery = strquery & " AND    pbillmast.bmc_cacr = 'O'"
            strquery = strquery & " AND   pbillmast.do_code in (" & _DoctorList & ")"

            ' End: Loose Item 

            'Begin: Package
            strquery = strquery & "  Union all "
            strquery = strquery & " SELECT"
            ' Package branch: billdetl lines that carry a pk_code, billtype 1.
            strquery = strquery & " 1 billtype,"
            strquery = strquery & " billdetl.bmc_slno slno,"
            strquery = strquery & " billdetl.bmd_date rpd_date,"
            strquery = strquery & " billdetl.bm_no rp_no,"
            ' pc_code carries the package code and pcc_desc is the literal 'Package', so package
            ' lines sort together under that description. pdc_alias carries the package's
            ' pkc_desc.
            strquery = strquery & " packagemaster.pk_code pc_code,"
            strquery = strquery & " 'Package' pcc_desc,"
            strquery = strquery & " billdetl.pd_code,"
            strquery = strquery & " initcap(pdc_desc) pdc_desc,"
            strquery = strquery & " cpt_code,"
            strquery = strquery & " pkc_desc pdc_alias,"
            strquery = strquery & " nvl(billdetl.pdn_qty,0) rpn_qty,"
            strquery = strquery & " nvl(billdetl.pdn_rate,0) rpn_rate,"
            strquery = strquery & " nvl(billdetl.pdn_qty,0) * nvl(billdetl.pdn_rate,0) groamt,"
            strquery = strquery & " nvl(billdetl.bmn_disamt,0) rpn_disamt,"
            strquery = strquery & " nvl(billdetl.bmn_netamt,0) rpn_netamt,"
            strquery = strquery & " 0 adv,"
            strquery = strquery & " nvl(bdn_refundop,0) rpn_refund,"
            strquery = strquery & " nvl(billdetl.bmn_deduct,0) rpn_deduct,"
            strquery = strquery & " nvl(rpn_copayment,0) rpn_copayment,"
            strquery = strquery & " nvl(rpc_scheme,'N') rpc_scheme,"
            strquery = strquery & " nvl(pcn_oporder,0) pcn_oporder,"
            strquery = strquery & " nvl(bmn_disper,0) disper,"
            strquery = strquery & " nvl(rpn_copaymentper,0) rpn_copaymentper,"
            strquery = strquery & " nvl(billmast.rpn_ptpayable,0) rpn_ptpayable,"
            ' Same paypay and cramt split as the bill branch, except bmc_cacr is read from
            ' billdetl while sc_code still comes from billmast.
            strquery = strquery & " DECODE(billdetl.bmc_cacr,'C',nvl(billdetl.bmn_netamt,0),'M',0,'R',DECODE(nvl(billmast.sc_code,'-'),'-',0,DECODE(nvl(rpc_scheme,'N'),'N',nvl(billdetl.bmn_netamt"
            strquery = strquery & " ,0),nvl(billdetl.bmn_deduct,0) + nvl(billdetl.rpn_copayment,0) ) ) ) paypay,"
            strquery = strquery & " DECODE(billdetl.bmc_cacr,'C',0,'M',0,'R',DECODE(nvl(billmast.sc_code,'-'),'-',nvl(billdetl.bmn_netamt,0),DECODE(nvl(rpc_scheme,'N'),'N',0,nvl(billdetl.bmn_netamt"
            strquery = strquery & " ,0) - (nvl(billdetl.bmn_deduct,0) + nvl(billdetl.rpn_copayment,0) ) ) ) ) cramt,"
            strquery = strquery & " nvl(billdetl.bdn_taxper,0) taxper,"
            strquery = strquery & " nvl(billdetl.bdn_tottaxch,0) taxch,"
            strquery = strquery & " nvl(billdetl.bdn_tottaxcr,0) taxcr,"
            strquery = strquery & " nvl(billdetl.bdn_tottax,0) tottax,"
            strquery = strquery & " nvl(billdetl.bdn_taxsplit1,0) taxsplit1,"
            strquery = strquery & " nvl(billdetl.bdn_taxsplit2,0) taxsplit2,"
            strquery = strquery & " nvl(billdetl.bdn_taxsplit1ch,0) taxsplit1ch,"
            strquery = strquery & " nvl(billdetl.bdn_taxsplit2ch,0) taxsplit2ch,"
            strquery = strquery & " nvl(billdetl.bdn_taxsplit1cr,0) taxsplit1cr,"
            strquery = strquery & " nvl(billdetl.bdn_taxsplit2cr,0) taxsplit2cr,"
            strquery = strquery & " nvl(billdetl.bdn_totcessch,0) cessch,"
            strquery = strquery & " nvl(billdetl.bdn_totcesscr,0) cesscr,"
            strquery = strquery & " nvl(billdetl.bdn_totcess,0) totcess"
            strquery = strquery & " FROM "
            strquery = strquery & " billdetl,"
            strquery = strquery & " vw_prodescription,"
            strquery = strquery & " billcounter,"
            strquery = strquery & " procategory,"
            strquery = strquery & " progroup,"
            strquery = strquery & " packagemaster,"
            strquery = strquery & " billmast"
            strquery = strquery & " WHERE "
            strquery = strquery & " billmast.bmc_slno = billdetl.bmc_slno "
            strquery = strquery & " AND   billdetl.pd_code = vw_prodescription.pd_code "
            strquery = strquery & " AND   billmast.mh_code = vw_prodescription.mh_code "
            ' packagemaster is matched by pk_code, so together with the IS NOT NULL test only
            ' lines with a known package appear.
            strquery = strquery & " AND   billdetl.pk_code = packagemaster.pk_code "
            strquery = strquery & " AND   billcounter.ou_code = billdetl.ou_code "
            strquery = strquery & " AND   vw_prodescription.pg_code = progroup.pg_code "
            strquery = strquery & " AND   progroup.pc_code = procategory.pc_code "
            strquery = strquery & " AND   billdetl.pk_code IS NOT NULL "
            strquery = strquery & " AND   billmast.vsc_slno = ? "
            strquery = strquery & " AND   billmast.do_code in (" & _DoctorList & ")"

            'End:Package

            ' Begin: Surgery OP
            strquery = strquery & "           Union All "
            strquery = strquery & " SELECT "
            ' Surgery branches use billtype 2, so the outer ORDER BY places them after every
            ' billtype 1 row. This branch emits one operation-charge row per qualifying patsurgery
            ' record.
            strquery = strquery & " 2 billtype,"
            strquery = strquery & " sr_slno slno,"
            strquery = strquery & " srd_date rpd_date,"
            ' Surgery rows carry no receipt number.
            strquery = strquery & " '' rp_no,"
            strquery = strquery & " surmast.sr_code pc_code,"
            strquery = strquery & " src_desc pcc_desc,"
            ' pd_code and the category both come from vw_opparam.opc_oper for the record's
            ' ptc_mhcode. The description falls back to 'Operation Charge' when the category has
            ' none.
            strquery = strquery & " opc_oper pd_code,"
            strquery = strquery & " initcap(nvl(pcc_desc,'Operation Charge') ) pdc_desc,"
            strquery = strquery & " pcc_eclaimcode cpt_code,"
            strquery = strquery & " pcc_alias pdc_alias,"
            strquery = strquery & " 1 rpn_qty,"
            ' Quantity is fixed at 1, so rate and gross both equal srn_operation.
            strquery = strquery & " nvl(patsurgery.srn_operation,0) rpn_rate,"
            strquery = strquery & " nvl(patsurgery.srn_operation,0) rpn_groamt,"
            strquery = strquery & " nvl(patsurgery.srn_operdis,0) rpn_disamt,"
            ' Net is charge minus discount, for example 5000 - 500 = 4500.
            strquery = strquery & " nvl(patsurgery.srn_operation,0) - nvl(patsurgery.srn_operdis,0) rpn_netamt,"
            strquery = strquery & " 0 adv,"
            strquery = strquery & " 0 rpn_refund,"
            strquery = strquery & " 0 rpn_deduct,"
            strquery = strquery & " nvl(srn_opercopayamt,0) rpn_copayment,"
            strquery = strquery & " nvl(srn_operscheme,'N') rpc_scheme,"
            strquery = strquery & " nvl(pcn_oporder,0) pcn_oporder,"
            strquery = strquery & " nvl(srn_operdisper,0) disper,"
            strquery = strquery & " nvl(srn_opercopayper,0) rpn_copaymentper,"
            strquery = strquery & " 0 rpn_ptpayable,"
            ' Surgery rows carry 0 in rpn_ptpayable, paypay and cramt; no split is computed for
            ' them.
            strquery = strquery & " 0 paypay,"
            strquery = strquery & " 0 cramt,"
            strquery = strquery & " nvl(srn_opertaxper,0) taxper,"
            strquery = strquery & " nvl(srn_opertottaxch,0) taxch,"
            strquery = strquery & " nvl(srn_opertottaxcr,0) taxcr,"
            strquery = strquery & " nvl(srn_opertottax,0) tottax,"
            strquery = strquery & " nvl(patsurgery.srn_opertaxsplit1,0) taxsplit1,"
            strquery = strquery & " nvl(patsurgery.srn_opertaxsplit2,0) taxsplit2,"
            strquery = strquery & " nvl(patsurgery.srn_opertaxsplit1ch,0) taxsplit1ch,"
            strquery = strquery & " nvl(patsurgery.srn_opertaxsplit2ch,0) taxsplit2ch,"
            strquery = strquery & " nvl(patsurgery.srn_opertaxsplit1cr,0) taxsplit1cr,"
            strquery = strquery & " nvl(patsurgery.srn_opertaxsplit2cr,0) taxsplit2cr,"
            strquery = strquery & " 0 cessch,"
            strquery = strquery & " 0 cesscr,"
            strquery = strquery & " 0 totcess "
            strquery = strquery & " FROM "
            strquery = strquery & " patsurgery, "
            strquery = strquery & " surmast, "
            strquery = strquery & " vw_opparam, "
            strquery = strquery & " procategory "
            strquery = strquery & " WHERE "
            strquery = strquery & " patsurgery.sr_code = surmast.sr_code "
            strquery = strquery & " AND   vw_opparam.opc_oper = procategory.pc_code "
            ' Keeps only records with a positive operation charge that are not cancelled; a null
            ' src_cancel counts as 'N'.
            strquery = strquery & " AND   patsurgery.srn_operation > 0 "
            strquery = strquery & " AND   nvl(patsurgery.src_cancel,'N') = 'N' "
            strquery = strquery & " AND   patsurgery.vsc_slno = ? "
            strquery = strquery & " AND   patsurgery.ptc_mhcode = vw_opparam.mh_code "
            ' Surgery branches filter the doctor codes on patsurgery.Src_Chdocode rather than on a
            ' do_code column.
            strquery = strquery & " AND   patsurgery.Src_Chdocode in (" & _DoctorList & ")"

            'Begin: theater charge
            strquery = strquery & "  Union All "
            strquery = strquery & " SELECT "
            ' Theater-charge row per patsurgery record. It is built like the operation row, but
            ' from the srn_theater columns and vw_opparam.opc_ther, with 'Theater Charge' as the
            ' fallback description.
            strquery = strquery & " 2 billtype,"
            strquery = strquery & "sr_slno slno,"
            strquery = strquery & "srd_date rpd_date,"
            strquery = strquery & "'' rp_no,"
            strquery = strquery & "surmast.sr_code pc_code,"
            strquery = strquery & "src_desc pcc_desc,"
            strquery = strquery & "opc_ther pd_code,"
            strquery = strquery & "initcap(nvl(pcc_desc,'Theater Charge') ) pdc_desc,"
            strquery = strquery & "pcc_eclaimcode cpt_code,"
            strquery = strquery & "pcc_alias pdc_alias,"
            strquery = strquery & "1 rpn_qty,"
            strquery = strquery & "nvl(patsurgery.srn_theater,0) rpn_rate,"
            strquery = strquery & "nvl(patsurgery.srn_theater,0) rpn_groamt,"
            strquery = strquery & "nvl(patsurgery.srn_theardis,0) rpn_disamt,"
            ' Aliased net here, but the value still lands in rpn_netamt because position decides
            ' the column.
            strquery = strquery & "nvl(patsurgery.srn_theater,0) - nvl(patsurgery.srn_theardis,0) net,"
            strquery = strquery & "0 adv,"
            strquery = strquery & "0 rpn_refund,"
            strquery = strquery & "0 rpn_deduct,"
            strquery = strquery & "nvl(srn_thercopayamt,0) rpn_copayment,"
            strquery = strquery & "nvl(srn_therscheme,'N') rpc_scheme,"
            strquery = strquery & "nvl(pcn_oporder,0) pcn_oporder,"
            strquery = strquery & " nvl(srn_operdisper,0) disper,"
            strquery = strquery & "nvl(srn_opercopayper,0) rpn_copaymentper,"
            strquery = strquery & "0 rpn_ptpayable,"
            strquery = strquery & "0 paypay,"
            strquery = strquery & "0 cramt,"
            strquery = strquery & "nvl(srn_theattaxper,0) taxper,"
            strquery = strquery & "nvl(srn_theattottaxch,0) taxch,"
            strquery = strquery & "nvl(srn_theattottaxcr,0) taxcr,"
            strquery = strquery & "nvl(srn_theattottax,0) tottax,"
            strquery = strquery & "nvl(patsurgery.srn_theattaxsplit1,0) taxsplit1,"
            strquery = strquery & "nvl(patsurgery.srn_theattaxsplit2,0) taxsplit2,"
            strquery = strquery & "nvl(patsurgery.srn_theattaxsplit1ch,0) taxsplit1ch,"
            strquery = strquery & "nvl(patsurgery.srn_theattaxsplit2ch,0) taxsplit2ch,"
            strquery = strquery & "nvl(patsurgery.srn_theattaxsplit1cr,0) taxsplit1cr,"
            strquery = strquery & "nvl(patsurgery.srn_theattaxsplit2cr,0) taxsplit2cr,"
            strquery = strquery & "0 cessch,"
            strquery = strquery & "0 cesscr,"
            strquery = strquery & "0 totcess "
            strquery = strquery & " FROM "
            strquery = strquery & "patsurgery,"
            strquery = strquery & "surmast,"
            strquery = strquery & "vw_opparam, "
            strquery = strquery & "procategory "
            strquery = strquery & " WHERE "
            strquery = strquery & " patsurgery.sr_code = surmast.sr_code "
            strquery = strquery & " AND   procategory.pc_code = vw_opparam.opc_ther "
            strquery = strquery & " AND   nvl(patsurgery.src_cancel,'N') = 'N' "
            ' Requires a positive theater charge, alongside the non-cancelled test above.
            strquery = strquery & " AND   nvl(patsurgery.srn_theater,0) > 0 "
            strquery = strquery & " AND   patsurgery.vsc_slno = ? "
            strquery = strquery & " AND   patsurgery.ptc_mhcode = vw_opparam.mh_code "
            strquery = strquery & " AND   patsurgery.Src_Chdocode in (" & _DoctorList & ")"
            'End : theater charge

            'Begin: Surgery detail
            strquery = strquery & " union all "
            strquery = strquery & " SELECT "
            ' patsurother branch: one row per item on a surgery, linked to patsurgery by sr_slno
            ' and priced as qty times rate.
            strquery = strquery & " 2 billtype,"
            strquery = strquery & "patsurother.sr_slno slno,"
            strquery = strquery & "patsurother.srd_date rpd_date,"
            strquery = strquery & "'' rp_no,"
            strquery = strquery & "surmast.sr_code pc_code,"
            strquery = strquery & "src_desc pcc_desc,"
            strquery = strquery & "patsurother.pd_code,"
            strquery = strquery & "initcap(pdc_desc) pdc_desc,"
            strquery = strquery & "cpt_code,"
            strquery = strquery & "pdc_alias,"
            strquery = strquery & "nvl(patsurother.srn_qty,0) rpn_qty,"
            strquery = strquery & "nvl(patsurother.srn_rate,0) rpn_rate,"
            strquery = strquery & "nvl(patsurother.srn_qty,0) * nvl(patsurother.srn_rate,0) rpn_groamt,"
            strquery = strquery & "nvl(patsurother.srn_discount,0) rpn_disamt,"
            strquery = strquery & "nvl(patsurother.pdn_amount,0) net,"
            strquery = strquery & "0 adv,"
            strquery = strquery & "0 rpn_refund,"
            strquery = strquery & "0 rpn_deduct,"
            strquery = strquery & "nvl(rpn_copayment,0) rpn_copayment,"
            strquery = strquery & "nvl(rpc_scheme,'N') rpc_scheme,"
            ' Unaliased, but it is still the 21st column and so becomes pcn_oporder.
            strquery = strquery & "nvl(pcn_oporder,0),"
            ' Discount percent is derived here. Example: qty 2 at 250 gives gross 500, and a
            ' discount of 50 gives 50 × 100 / 500 = 10. A zero gross yields 0 instead of a
            ' division, and the WHERE clause already keeps only positive gross.
            strquery = strquery & "DECODE(nvl( (nvl(patsurother.srn_qty,0) * nvl(patsurother.srn_rate,0) ),0),0,0, ( (nvl(patsurother.srn_discount,0) * 100) / (nvl(patsurother"
            strquery = strquery & ".srn_qty,0) * nvl(patsurother.srn_rate,0) ) ) ) disper,"
            strquery = strquery & "nvl(rpn_copaymentper,0) rpn_copaymentper,"
            strquery = strquery & "0 rpn_ptpayable,"
            strquery = strquery & "0 paypay,"
            strquery = strquery & "0 cramt,"
            strquery = strquery & "nvl(psn_taxper,0) taxper,"
            strquery = strquery & "nvl(psn_tottaxch,0) taxch,"
            strquery = strquery & "nvl(psn_tottaxcr,0) taxcr,"
            strquery = strquery & "nvl(psn_tottax,0) tottax,"
            strquery = strquery & "nvl(patsurother.psn_taxsplit1,0) taxsplit1,"
            strquery = strquery & "nvl(patsurother.psn_taxsplit2,0) taxsplit2,"
            strquery = strquery & "nvl(patsurother.psn_taxsplit1ch,0) taxsplit1ch,"
            strquery = strquery & "nvl(patsurother.psn_taxsplit2ch,0) taxsplit2ch,"
            strquery = strquery & "nvl(patsurother.psn_taxsplit1cr,0) taxsplit1cr,"
            strquery = strquery & "nvl(patsurother.psn_taxsplit2cr,0) taxsplit2cr,"
            strquery = strquery & "0 cessch,"
            strquery = strquery & "0 cesscr,"
            strquery = strquery & "0 totcess"
            strquery = strquery & " FROM "
            strquery = strquery & " patsurother,"
            ' This branch joins the base prodescription table rather than vw_prodescription, with
            ' no mh_code condition.
            strquery = strquery & " prodescription, "
            strquery = strquery & " patsurgery, "
            strquery = strquery & " surmast, "
            strquery = strquery & " progroup, "
            strquery = strquery & " procategory "
            strquery = strquery & " WHERE "
            strquery = strquery & " patsurother.pd_code = prodescription.pd_code "
            strquery = strquery & " AND   patsurgery.sr_code = surmast.sr_code "
            strquery = strquery & " AND   patsurother.sr_slno = patsurgery.sr_slno "
            strquery = strquery & " AND   prodescription.pg_code = progroup.pg_code "
            strquery = strquery & " AND   progroup.pc_code = procategory.pc_code "
            strquery = strquery & " AND   ( nvl(patsurother.srn_qty,0) * nvl(patsurother.srn_rate,0) ) > 0 "
            ' Both the vsc_slno and doctor filters go through the parent patsurgery row.
            strquery = strquery & " AND   patsurgery.vsc_slno = ?"
            strquery = strquery & " AND   patsurgery.Src_Chdocode in (" & _DoctorList & ")"
            'End: Surgery detail

            'Begin: Surgery Other
            strquery = strquery & " union all "
            strquery = strquery & " SELECT "
            ' patsurdetl branch: one row per category amount on a surgery. The category code goes
            ' into pd_code and the quantity is fixed at 1.
            strquery = strquery & " 2 billtype,"
            strquery = strquery & " patsurdetl.sr_slno slno,"
            strquery = strquery & "patsurdetl.srd_date rpd_date,"
            strquery = strquery & "'' rp_no,"
            strquery = strquery & "surmast.sr_code pc_code,"
            strquery = strquery & "src_desc pcc_desc,"
            strquery = strquery & "patsurdetl.pc_code pd_code,"
            strquery = strquery & "initcap(pcc_desc) pdc_desc,"
            strquery = strquery & "pcc_eclaimcode cpt_code,"
            strquery = strquery & "pcc_alias pdc_alias,"
            strquery = strquery & "1 qty,"
            strquery = strquery & "nvl(patsurdetl.srn_amount,0) rpn_rate,"
            strquery = strquery & "nvl(patsurdetl.srn_amount,0) groamt,"
            strquery = strquery & "nvl(patsurdetl.srn_discount,0) rpn_disamt,"
            strquery = strquery & "nvl(patsurdetl.srn_amount,0) - nvl(patsurdetl.srn_discount,0) rpn_netamt,"
            strquery = strquery & "0 adv,"
            strquery = strquery & "0 rpn_refund,"
            strquery = strquery & "0 rpn_deduct,"
            strquery = strquery & "nvl(rpn_copayment,0) rpn_copayment,"
            strquery = strquery & "nvl(rpc_scheme,'N') rpc_scheme,"
            strquery = strquery & "nvl(pcn_oporder,0) pcn_oporder,"
            ' Discount percent is taken from the amount: 1000 with a discount of 100 gives 10. A
            ' zero amount gives 0, though the WHERE clause keeps only positive amounts.
            strquery = strquery & "DECODE(nvl(patsurdetl.srn_amount,0),0,0, ( (nvl(patsurdetl.srn_discount,0) * 100) / nvl(patsurdetl.srn_amount,0) ) ) disper,"
            strquery = strquery & "nvl(rpn_copaymentper,0) rpn_copaymentper,"
            strquery = strquery & "0 rpn_ptpayable,"
            strquery = strquery & "0 paypay,"
            strquery = strquery & "0 cramt,"
            ' taxper is fixed at 0 in this branch, while the tax amounts are still read from
            ' patsurdetl.
            strquery = strquery & "0 taxper,"
            strquery = strquery & "nvl(psn_tottaxch,0) taxch,"
            strquery = strquery & "nvl(psn_tottaxcr,0) taxcr,"
            strquery = strquery & "nvl(psn_tottax,0) tottax,"
            strquery = strquery & "nvl(patsurdetl.psn_tottaxsplit1,0) taxsplit1,"
            strquery = strquery & "nvl(patsurdetl.psn_tottaxsplit2,0) taxsplit2,"
            strquery = strquery & "nvl(patsurdetl.psn_taxsplit1ch,0) taxsplit1ch,"
            strquery = strquery & "nvl(patsurdetl.psn_taxsplit2ch,0) taxsplit2ch,"
            strquery = strquery & "nvl(patsurdetl.psn_taxsplit1cr,0) taxsplit1cr,"
            strquery = strquery & "nvl(patsurdetl.psn_taxsplit2cr,0) taxsplit2cr,"
            strquery = strquery & "0 cessch,"
            strquery = strquery & "0 cesscr,"
            strquery = strquery & "0 totcess"
            strquery = strquery & " FROM "
            strquery = strquery & "  patsurdetl, "
            strquery = strquery & " procategory, "
            strquery = strquery & " patsurgery, "
            strquery = strquery & " surmast "
            strquery = strquery & " WHERE"
            strquery = strquery & "  patsurdetl.pc_code = procategory.pc_code "
            strquery = strquery & " AND   patsurgery.sr_code = surmast.sr_code "
            strquery = strquery & " AND   patsurdetl.sr_slno = patsurgery.sr_slno "
            strquery = strquery & " AND   nvl(patsurdetl.srn_amount,0) > 0 "
            strquery = strquery & " AND   patsurgery.vsc_slno = ? "
            strquery = strquery & " AND   patsurgery.Src_Chdocode in (" & _DoctorList & ")"
            ' Closes the inline view. Rows sort by billtype, then category description, receipt
            ' number and item description, all named by the outer columns.
            strquery = strquery & " ) ORDER By Billtype,Pcc_Desc,Rp_No,Pdc_Desc "
            'End: Surgery Other
            _Command.CommandText = strquery

            ' OleDb binds '?' markers by position, not by name, so these parameter names are only
            ' labels. Each of the eight passes adds the vsc_slno value and then every doctor code,
            ' matching the order of the placeholders across the eight branches. Adding or
            ' reordering a branch means changing the count 8 while keeping that order.
            For _Index As Integer = 1 To 8
                ' A Nothing vsc_slno binds as an empty string.
                _Command.Parameters.AddWithValue("vscslno" & _Index, If(vscslno, ""))
                ' Codes bind in array order. With two codes the command holds 8 × (1 + 2) = 24
                ' parameters, matching the 24 '?' marks in the text.
                For _CodeIndex As Integer = 0 To _DoctorCodes.Length - 1
                    _Command.Parameters.AddWithValue("docode" & _Index & "_" & _CodeIndex, _DoctorCodes(_CodeIndex))
                Next
            Next

            ' Load builds the table's columns from the reader's schema, and Using closes the
            ' reader before the return.
            Using _Reader As OleDbDataReader = _Command.ExecuteReader()
                oOPBill.Load(_Reader)
            End Using

            ' Returning inside Try still runs Finally, so the command and connection are disposed
            ' after the table is filled.
            Return oOPBill
        Catch ex As Exception
            ' Logs the declaring type, method name, message and the current request's raw URL
            ' through AppSettings. Reading HttpContext.Current.Request assumes a web request is in
            ' progress.
            _TheAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Any rows already loaded are discarded; callers see Nothing instead of a table.
            Return Nothing
        Finally
            ' Runs on both the success and failure paths, and disposing the connection also closes
            ' it.
            _Command.Dispose()
            _Connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Turns a comma-separated string of doctor codes, quoted or not, into an array of bare codes.
    ''' </summary>
    Private Shared Function SplitDoctorCodes(ByVal doCode As String) As String()
        ' Nothing becomes an empty string, and splitting that gives a one-element array holding an
        ' empty string, so callers always get at least one code.
        Dim _Codes As String() = If(doCode, "").Split(","c)
        For _Pos As Integer = 0 To _Codes.Length - 1
            ' Trims spaces, then the surrounding single quotes, then any spaces that were inside
            ' the quotes: " ' D01 ' " becomes "D01". Empty entries, as in "A,,B", stay as empty
            ' strings.
            _Codes(_Pos) = _Codes(_Pos).Trim().Trim("'"c).Trim()
        Next
        Return _Codes
    End Function
End Class
