' Builds and runs one Oracle query that lists insurance reimbursement claims from
' INS_REIMBURSMENTMAST together with the receiptmast, billmast, opbillmast, disbillmast and
' pbillmast rows they cover, plus the refunds and returns against those rows, for a printable
' report. The query is an inner UNION ALL of ten SELECTs, one per bill source and sign, each tied
' to its claim through RIC_moduleslno and RIC_BILLTYPE. An outer SELECT groups those rows per
' claim and bill, sums the signed amounts and, on request, splits them by checklist item. Bill and
' patient numbers bind as positional OleDb parameters in the order their placeholders appear,
' while dates, patient name and hospital code go into the text. The rows come back as a DataTable,
' or Nothing once the error is logged.
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Web

Partial Public Class InsuranceDAL

    ''' <summary>
    ''' Fdte and Tdte give an inclusive range of whole days. An empty pt_no, pt_name or bill_no adds
    ''' no filter. bill_type and dis_mode skip their filter only when they equal SEL. Mode Y tests
    ''' the range against the claim's RID_DATE. Any other Mode, including the default All, tests it
    ''' against each row's own bill, refund or return date. DtlChkdisplay D gives one output row per
    ''' checklist item instead of one per claim and bill.
    ''' </summary>
    Public Function GetBillDetailsIndmodePrint(ByVal Fdte As Date, ByVal Tdte As Date, Optional ByVal pt_no As String = "", Optional ByVal pt_name As String = "", Optional ByVal bill_no As String = "", Optional ByVal bill_type As String = "", Optional ByVal dis_mode As String = "", Optional ByVal DtlChkdisplay As String = "", Optional ByVal ProcessType As String = "REQ", Optional ByVal Mode As String = "All") As DataTable
        ' OAL supplies the connection string and also writes the error log in the Catch block.
        Dim OAL As New AppSettings
        Dim DS As DataSet
        Dim DT As DataTable
        Dim OCM As OleDbCommand
        ' The connection is created before the Try so that Finally can dispose it even when
        ' setting the connection string or opening fails.
        Dim OCN As OleDbConnection = New OleDbConnection
        Dim strSQL As String

        OCM = New OleDbCommand
        DT = New DataTable
        DS = New DataSet

        Try
            ' A failure to open lands in the Catch block, so the caller gets Nothing instead of an
            ' exception.
            OCN.ConnectionString = OAL.GetConnectionString
            OCN.Open()

            OCM.Connection = OCN
            ' The session value is read once and tested against Y in every branch. When it is Y,
            ' each branch is limited to the hospital code held in Session HoCode.
            Dim St_CenHosp As Object = HttpContext.Current.Session("CentralHospital")
            ' Nothing below reassigns this value, so every If DtlsDispChk = "Y" block runs. Each
            ' branch therefore always joins INS_REIMBURSMENTDETL and INS_CHECKLISTMAST and yields
            ' one row per checklist item of its claim. The count distinct divisor in the outer
            ' credit column depends on that.
            Dim DtlsDispChk As String = "Y"

            ' The outer SELECT turns dates into dd/MM/yyyy text and names into initcap form. Its
            ' aliases become the column names of the returned DataTable.
            strSQL = "SELECT initcap(cuc_name)cuc_name,TO_CHAR(rid_date,'dd/MM/yyyy') rid_date, TO_CHAR(RID_RECVDDATE,'dd/MM/yyyy') RID_RECVDDATE, TO_CHAR(RID_DUEDATE,'dd/MM/yyyy') RID_DUEDATE,ric_slno,ri_no,USC_NAME, "
            strSQL += "  cu_code , "
            strSQL += "  pt_no, "
            strSQL += "   initcap(ptc_ptname)ptc_ptname, "
            strSQL += "  billslno, "
            strSQL += "  billno, "
            strSQL += "  TO_CHAR(billdate,'dd/MM/yyyy')billdate, "
            strSQL += "  bltype, "
            ' When DtlChkdisplay is not "D", all checklist rows of a claim fall into one group,
            ' so the sum is divided by the number of checklist items in the group. Bill rows and
            ' refund rows share billslno, billno, billdate and bltype. When both belong to the
            ' same claim they land in one group and add up. For example, a bill of 500 and its
            ' refund shown as -200 give a credit of 300.
            strSQL += "  sum(Amt)/count(distinct INSCL_ITEMCODE)credit, "
            strSQL += "  initcap(doc_name)doc_name, "
            strSQL += "     TO_CHAR(admitdate,'dd/MM/yyyy') admitdate,"
            strSQL += " TO_CHAR(dischargedate,'dd/MM/yyyy') dischargedate,"
            strSQL += " initcap(admitdoctor)admitdoctor,reimb_status "
            strSQL += " ,ric_Remarks ,ric_checkremarks,ric_ackremarks,ric_returnremarks "
            ' In D mode INSCL_ITEMCODE is both selected and grouped, so every group holds a single
            ' item, count distinct is 1 and credit is that item's sum. For example, a bill of 500
            ' on a claim with three checklist items gives three rows of credit 500 in D mode. Any
            ' other value gives one row of 1500/3 = 500.
            If DtlChkdisplay = "D" Then
                strSQL += " ,INSCL_ITEMCODE,INSCL_ITEMNAME "
                strSQL += " ,recv "
                strSQL += " ,chk "
                strSQL += " ,ack "
                strSQL += ", ret "
            End If
            ' UNION ALL matches columns by position, so all ten branches must return the same
            ' number of columns in the same order as this first one.
            strSQL += "FROM "
            ' sl only labels the branch; the outer query neither selects nor groups it. DISTINCT
            ' drops identical rows that the doctor subquery repeats when a receipt has several
            ' receiptdetl lines for the same doctor.
            strSQL += "  ( SELECT DISTINCT 1 sl,IR.rid_date,IR.RID_RECVDDATE,IR.RID_DUEDATE,IR.ric_slno,IR.ri_no,users.USC_NAME, "
            strSQL += "    c.cuc_name , "
            strSQL += "    c.cu_code, "
            strSQL += "    p.pt_no, "
            strSQL += "    p.ptc_ptname, "
            strSQL += "    r.rpc_slno billslno, "
            strSQL += "    r.rp_no billno, "
            strSQL += "    rpd_date billdate, "
            strSQL += "    'RPC' bltype, "
            ' NVL turns a missing net amount into 0, so a group whose amounts are all null still
            ' sums to 0 and not to null.
            strSQL += "    NVL(rpn_netamt,0) Amt, "
            strSQL += "    d.doc_name, "
            ' Only the IPC branches 7 and 9 carry admission data. This and the other branches fill
            ' the admit and discharge dates with null and admitdoctor with an empty string to keep
            ' the column list aligned.
            strSQL += " null admitdate,"
            strSQL += " null dischargedate,"
            strSQL += "  '' admitdoctor,IR.ric_status reimb_status"
            strSQL += " ,ric_Remarks ,ric_checkremarks,ric_ackremarks,ric_returnremarks "
            If DtlsDispChk = "Y" Then
                ' Each checklist status flag defaults to N when unset, so the report shows N in
                ' place of an empty value.
                strSQL += "   ,IRD.INSCL_ITEMCODE,INS_CHECKLISTMAST.INSCL_ITEMNAME, "
                strSQL += "  NVL(ric_RECVD,'N')recv,"
                strSQL += "  NVL(ric_CHECKED,'N')chk,"
                strSQL += "   NVL(ric_ACKD,'N')ack,"
                strSQL += "  NVL(ric_RETURNED,'N')ret "
            End If
            strSQL += "  FROM receiptmast r,users, "
            strSQL += "    patient p, "
            strSQL += "    customer c,INS_REIMBURSMENTMAST IR, "
            ' This inline view maps receipt serials to doctor names through receiptdetl. A receipt
            ' whose details name two doctors yields two rows. Because doc_name is grouped later,
            ' those become two separate report rows.
            strSQL += "    (SELECT doc_name, "
            strSQL += "      rpc_slno "
            strSQL += "    FROM doctor, "
            strSQL += "      receiptdetl "
            strSQL += "    WHERE doctor.do_code=receiptdetl.do_code "
            strSQL += "    )d "
            If DtlsDispChk = "Y" Then
                strSQL += " , INS_REIMBURSMENTDETL IRD, INS_CHECKLISTMAST "
            End If
            ' Only receipts whose rpc_cacr is C or R take part. users is joined on the receiving
            ' user code to supply USC_NAME, so a claim whose receiving user has no users row drops
            ' out.
            strSQL += "  WHERE r.rpc_cacr         IN('C','R')   AND users.us_code =ir.ric_recvduscode AND users.us_code = ir.ric_recvduscode "
            ' The Oracle (+) marks customer as the optional side, so a receipt with no matching
            ' customer still appears, with null cuc_name and cu_code.
            strSQL += "  AND c.cu_code(+)          = r.cu_code "
            ' The claim is tied to the bill by serial and by RIC_BILLTYPE together. A serial that
            ' also exists in another bill table therefore does not match this branch.
            strSQL += " AND IR.RIC_moduleslno= r.rpc_slno "
            strSQL += "  AND IR.RIC_BILLTYPE            = 'RPC' "
            If DtlsDispChk = "Y" Then
                strSQL += " AND IR.ric_slno = IRD.ric_slno "
                strSQL += " AND IRD.INSCL_ITEMCODE= INS_CHECKLISTMAST.INSCL_ITEMCODE "
            End If

            ' For example, with Fdte 1 March and Tdte 31 March, Mode Y keeps a claim dated 5 March
            ' on a February receipt. Any other Mode drops that claim and keeps only receipts dated
            ' in March.
            If Mode = "Y" Then
                strSQL += " AND IR.RIC_moduleslno= r.rpc_slno "
                ' Format writes the date as dd/MM/yyyy text, and To_Date reads it back with the
                ' same mask. Adding 00:00:00 to the start and 23:59:59 to the end makes all of
                ' both end days count.
                strSQL += "  AND IR.RID_DATE             >= To_Date('" & Format(Fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                strSQL += "  AND IR.RID_DATE           <= To_Date('" & Format(Tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            Else
                strSQL += "  AND rpd_date             >= To_Date('" & Format(Fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                strSQL += "  AND rpd_date             <= To_Date('" & Format(Tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            End If

            ' OleDb placeholders are positional: the name given to AddWithValue is not matched,
            ' and values bind in the order they are added. Adding each value right after its
            ' placeholder keeps the two in step. Because this filter repeats in all ten branches,
            ' a non-empty bill_no is added ten times.
            If bill_no <> "" Then
                strSQL += "  and r.rpc_slno = ? "
                OCM.Parameters.AddWithValue("?", bill_no)
            End If
            If pt_no <> "" Then
                strSQL += " and  p.pt_no = ? "
                OCM.Parameters.AddWithValue("?", pt_no)
            End If
            If pt_name <> "" Then
                ' The name is trimmed, uppercased and stripped of single quotes, so it cannot end
                ' the SQL literal. It is then wrapped in % on both sides to match anywhere in
                ' ptc_ptname. Oracle LIKE is case-sensitive, so the match succeeds only where the
                ' stored name holds the text in uppercase.
                strSQL += " and  p.ptc_ptname LIKE '%" & pt_name.Trim.ToUpper.Replace("'", "") & "%' "
            End If
            ' A null cancel flag counts as N, so only rows whose flag holds another value are left
            ' out.
            strSQL += "  AND NVL(R.RPC_CANCEL ,'N')='N' "
            strSQL += "  AND R.pt_no               = p.pt_no "
            strSQL += "  AND R.rpc_slno            = d.rpc_slno "
            ' The hospital code is quoted into the text. If Session HoCode is missing, ToString
            ' throws and the method ends in the Catch block.
            If St_CenHosp = "Y" Then
                strSQL += " and r.mh_code in ('" & HttpContext.Current.Session("HoCode").ToString.Trim & "') "
            End If
            ' UNION ALL keeps every row from both sides, so receipt rows and their refund rows
            ' both reach the outer sum.
            strSQL += "  UNION ALL "
            ' Branch 2 lists refunds from refundreceiptmast. It reports the receipt's serial,
            ' number and date as billslno, billno and billdate, so each refund groups with the
            ' receipt it belongs to.
            strSQL += "  SELECT DISTINCT 2 sl,IR.rid_date,IR.RID_RECVDDATE,IR.RID_DUEDATE,IR.ric_slno,IR.ri_no,users.USC_NAME, "
            strSQL += "    c.cuc_name , "
            strSQL += "    c.cu_code, "
            strSQL += "    p.pt_no, "
            strSQL += "    p.ptc_ptname, "
            strSQL += "    r.rpc_slno billslno, "
            strSQL += "    r.rp_no billno, "
            strSQL += "    rpd_date billdate, "
            strSQL += "    'RPC' bltype, "
            ' Amounts in this branch are multiplied by -1, so a refund of 200 appears as -200, as
            ' are the refunds and returns of branches 4, 6, 9 and 11.
            strSQL += "    (NVL(RFN_NETAMT,0))*-1 Amt, "
            strSQL += "    d.doc_name, "
            strSQL += " null admitdate,"
            strSQL += " null dischargedate,"
            strSQL += "  '' admitdoctor,IR.ric_status reimb_status"
            strSQL += " ,ric_Remarks ,ric_checkremarks,ric_ackremarks,ric_returnremarks "
            If DtlsDispChk = "Y" Then
                strSQL += "   ,IRD.INSCL_ITEMCODE,INS_CHECKLISTMAST.INSCL_ITEMNAME, "
                strSQL += "  NVL(ric_RECVD,'N')recv,"
                strSQL += "  NVL(ric_CHECKED,'N')chk,"
                strSQL += "   NVL(ric_ACKD,'N')ack,"
                strSQL += "  NVL(ric_RETURNED,'N')ret"
            End If
            strSQL += "  FROM patient p,users, "
            strSQL += "    receiptmast r, "
            ' Each refund joins its receipt through rpc_slno further down.
            strSQL += "    refundreceiptmast f, "
            strSQL += "    customer c,INS_REIMBURSMENTMAST IR, INS_CHECKLISTMAST,  "
            strSQL += "    (SELECT doc_name, "
            strSQL += "      rpc_slno "
            strSQL += "    FROM doctor, "
            strSQL += "      receiptdetl "
            strSQL += "    WHERE doctor.do_code=receiptdetl.do_code "
            strSQL += "    )d "
            If DtlsDispChk = "Y" Then
                strSQL += " , INS_REIMBURSMENTDETL IRD"
            End If
            ' The C or R test here reads the refund's rfc_cacr, not the receipt's rpc_cacr.
            strSQL += "  WHERE f.rfc_cacr         IN('C','R')    AND users.us_code =ir.ric_recvduscode AND users.us_code = ir.ric_recvduscode "
            strSQL += "  AND c.cu_code(+)          = r.cu_code "
            strSQL += " AND IR.RIC_moduleslno= r.rpc_slno   "
            strSQL += "  AND IR.RIC_BILLTYPE            = 'RPC' "
            If DtlsDispChk = "Y" Then
                strSQL += " AND IR.ric_slno = IRD.ric_slno "
                strSQL += " AND IRD.INSCL_ITEMCODE= INS_CHECKLISTMAST.INSCL_ITEMCODE "
            End If
            If Mode = "Y" Then
                strSQL += " AND IR.RIC_moduleslno= r.rpc_slno "
                strSQL += "  AND IR.RID_DATE             >= To_Date('" & Format(Fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                strSQL += "  AND IR.RID_DATE           <= To_Date('" & Format(Tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            Else
                ' Outside Mode Y this branch filters on the refund date. A refund made in range
                ' therefore counts even when its receipt was dated earlier, and the row still
                ' shows the receipt's date.
                strSQL += "  AND rfd_date             >= To_Date('" & Format(Fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                strSQL += "  AND rfd_date             <= To_Date('" & Format(Tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            End If

            If bill_no <> "" Then
                strSQL += "  and r.rpc_slno = ? "
                OCM.Parameters.AddWithValue("?", bill_no)
            End If
            If pt_no <> "" Then
                strSQL += " and  p.pt_no = ? "
                OCM.Parameters.AddWithValue("?", pt_no)
            End If
            If pt_name <> "" Then
                strSQL += " and  p.ptc_ptname LIKE '%" & pt_name.Trim.ToUpper.Replace("'", "") & "%' "
            End If
            strSQL += "  AND r.rpc_slno            =f.rpc_slno "
            strSQL += "  AND R.pt_no               = p.pt_no "
            strSQL += "  AND R.rpc_slno            = d.rpc_slno "
            ' Both the receipt and the refund must be uncancelled for the row to count.
            strSQL += "  AND NVL(R.RPC_CANCEL ,'N')='N' "
            strSQL += "  AND NVL(F.rfc_cancel ,'N')='N' "
            If St_CenHosp = "Y" Then
                ' This branch limits by the refund's mh_code, where branch 1 uses the receipt's.
                strSQL += " and f.mh_code in ('" & HttpContext.Current.Session("HoCode").ToString.Trim & "') "
            End If
            strSQL += "  UNION ALL "
            ' Branch 3 lists billmast bills under type BIL. It has no DISTINCT and joins doctor
            ' directly on do_code.
            strSQL += "  SELECT 3 sl,IR.rid_date,IR.RID_RECVDDATE,IR.RID_DUEDATE,IR.ric_slno,IR.ri_no,users.USC_NAME, "
            strSQL += "    c.cuc_name , "
            strSQL += "    c.cu_code, "
            strSQL += "    p.pt_no, "
            strSQL += "    p.ptc_ptname, "
            strSQL += "    b.bmc_slno billslno, "
            strSQL += "    b.bm_no billno, "
            ' The alias bildlate differs from the first branch. UNION ALL takes its column names
            ' from the first branch, so the outer query still reads this column as billdate.
            strSQL += "    b.bmd_date bildlate, "
            strSQL += "    'BIL' bltype, "
            strSQL += "    (NVL(bmn_netamt,0)) amt, "
            strSQL += "    d.doc_name, "
            strSQL += " null admitdate,"
            strSQL += " null dischargedate,"
            strSQL += "  '' admitdoctor,IR.ric_status reimb_status"
            strSQL += " ,ric_Remarks ,ric_checkremarks,ric_ackremarks,ric_returnremarks "
            If DtlsDispChk = "Y" Then
                strSQL += "   ,IRD.INSCL_ITEMCODE,INS_CHECKLISTMAST.INSCL_ITEMNAME, "
                strSQL += "  NVL(ric_RECVD,'N')recv,"
                strSQL += "  NVL(ric_CHECKED,'N')chk,"
                strSQL += "   NVL(ric_ACKD,'N')ack,"
                strSQL += "  NVL(ric_RETURNED,'N')ret"
            End If
            strSQL += "  FROM patient p, "
            strSQL += "    billmast b, "
            strSQL += "    doctor d,users,  "
            strSQL += "    customer c,INS_REIMBURSMENTMAST IR,INS_CHECKLISTMAST "
            If DtlsDispChk = "Y" Then
                strSQL += " , INS_REIMBURSMENTDETL IRD"
            End If
            strSQL += "  WHERE b.bmc_cacr         IN('C','R')   AND users.us_code =ir.ric_recvduscode  AND users.us_code = ir.ric_recvduscode "
            strSQL += "  AND IR.RIC_BILLTYPE            = 'BIL' "
            If DtlsDispChk = "Y" Then
                strSQL += " AND IR.ric_slno = IRD.ric_slno "
                strSQL += " AND IRD.INSCL_ITEMCODE= INS_CHECKLISTMAST.INSCL_ITEMCODE "
            End If
            If Mode = "Y" Then
                strSQL += " AND IR.RIC_moduleslno= b.bmc_slno "
                strSQL += "  AND IR.RID_DATE             >= To_Date('" & Format(Fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                strSQL += "  AND IR.RID_DATE           <= To_Date('" & Format(Tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            Else
                strSQL += "  AND bmd_date             >= To_Date('" & Format(Fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                strSQL += "  AND bmd_date             <= To_Date('" & Format(Tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            End If

            If bill_no <> "" Then
                strSQL += "  and b.bmc_slno = ? "
                OCM.Parameters.AddWithValue("?", bill_no)
            End If
            If pt_no <> "" Then
                strSQL += " and  p.pt_no = ? "
                OCM.Parameters.AddWithValue("?", pt_no)
            End If
            If pt_name <> "" Then
                strSQL += " and  p.ptc_ptname LIKE '%" & pt_name.Trim.ToUpper.Replace("'", "") & "%' "
            End If
            ' A bill counts only while its cancel flag is null or N.
            strSQL += "  AND NVL(B.BMC_CANCEL ,'N')='N' "
            strSQL += "  AND c.cu_code(+)          = b.cu_code "
            strSQL += "  AND b.pt_no               = p.pt_no "
            strSQL += " AND IR.RIC_moduleslno= b.bmc_slno "
            strSQL += "  AND d.do_code             = b.do_code "
            If St_CenHosp = "Y" Then
                strSQL += " and b.mh_code in ('" & HttpContext.Current.Session("HoCode").ToString.Trim & "') "
            End If
            strSQL += "  UNION ALL "
            ' Branch 4 lists refundbillmast refunds against billmast bills. It shows the bill's
            ' serial, number and date and a negated refund amount, so the refund groups with its
            ' bill.
            strSQL += "  SELECT 4 sl,IR.rid_date,IR.RID_RECVDDATE,IR.RID_DUEDATE,IR.ric_slno,IR.ri_no,users.USC_NAME, "
            strSQL += "    c.cuc_name , "
            strSQL += "    c.cu_code, "
            strSQL += "    p.pt_no, "
            strSQL += "    p.ptc_ptname, "
            strSQL += "    b.bmc_slno billslno, "
            strSQL += "    b.bm_no billno, "
            strSQL += "    b.bmd_date bildlate, "
            strSQL += "    'BIL' bltype, "
            strSQL += "    (NVL(RFN_NETAMT,0))*-1 amt, "
            strSQL += "    d.doc_name, "
            strSQL += " null admitdate,"
            strSQL += " null dischargedate,"
            strSQL += "  '' admitdoctor,IR.ric_status reimb_status"
            strSQL += " ,ric_Remarks ,ric_checkremarks,ric_ackremarks,ric_returnremarks "
            If DtlsDispChk = "Y" Then
                strSQL += "   ,IRD.INSCL_ITEMCODE,INS_CHECKLISTMAST.INSCL_ITEMNAME,"
                strSQL += "  NVL(ric_RECVD,'N')recv,"
                strSQL += "  NVL(ric_CHECKED,'N')chk,"
                strSQL += "   NVL(ric_ACKD,'N')ack,"
                strSQL += "  NVL(ric_RETURNED,'N')ret"
            End If
            strSQL += "  FROM customer c,users,  "
            strSQL += "    billmast b, "
            strSQL += "    refundbillmast f, "
            strSQL += "    doctor d,INS_REIMBURSMENTMAST IR,INS_CHECKLISTMAST,  "
            strSQL += "    patient p "
            If DtlsDispChk = "Y" Then
                strSQL += " , INS_REIMBURSMENTDETL IRD"
            End If
            strSQL += "  WHERE f.rfc_cacr         IN('C','R')   AND users.us_code =ir.ric_recvduscode  AND users.us_code = ir.ric_recvduscode  "
            strSQL += "  AND IR.RIC_BILLTYPE            = 'BIL' "
            If DtlsDispChk = "Y" Then
                strSQL += " AND IR.ric_slno = IRD.ric_slno "
                strSQL += " AND IRD.INSCL_ITEMCODE= INS_CHECKLISTMAST.INSCL_ITEMCODE "
            End If
            If Mode = "Y" Then
                strSQL += " AND IR.RIC_moduleslno= b.bmc_slno "
                strSQL += "  AND IR.RID_DATE             >= To_Date('" & Format(Fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                strSQL += "  AND IR.RID_DATE           <= To_Date('" & Format(Tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            Else
                ' Outside Mode Y this branch filters on the refund date rfd_date, not on the bill
                ' date.
                strSQL += "  AND rfd_date             >= To_Date('" & Format(Fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                strSQL += "  AND rfd_date             <= To_Date('" & Format(Tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            End If

            If bill_no <> "" Then
                strSQL += "  and b.bmc_slno = ? "
                OCM.Parameters.AddWithValue("?", bill_no)
            End If
            If pt_no <> "" Then
                strSQL += " and  p.pt_no = ? "
                OCM.Parameters.AddWithValue("?", pt_no)
            End If
            If pt_name <> "" Then
                strSQL += " and  p.ptc_ptname LIKE '%" & pt_name.Trim.ToUpper.Replace("'", "") & "%' "
            End If
            ' Each refund is tied to its bill by bmc_slno, and both must be uncancelled.
            strSQL += "  AND b.bmc_slno            =f.bmc_slno "
            strSQL += "  AND NVL(B.BMC_CANCEL ,'N')='N' "
            strSQL += "  AND NVL(f.rfc_cancel,'N' )='N' "
            strSQL += "  AND c.cu_code(+)          = b.cu_code "
            strSQL += "  AND b.pt_no               = p.pt_no "
            strSQL += " AND IR.RIC_moduleslno= b.bmc_slno "
            strSQL += "  AND d.do_code             = b.do_code "
            If St_CenHosp = "Y" Then
                strSQL += " and b.mh_code in ('" & HttpContext.Current.Session("HoCode").ToString.Trim & "') "
            End If
            strSQL += "  UNION ALL "
            ' Branch 5 lists opbillmast bills under type OPC, with the net amount taken as
            ' positive.
            strSQL += "  SELECT 5 sl,IR.rid_date,IR.RID_RECVDDATE,IR.RID_DUEDATE,IR.ric_slno,IR.ri_no,users.USC_NAME, "
            strSQL += "    c.cuc_name , "
            strSQL += "    c.cu_code, "
            strSQL += "    p.pt_no, "
            strSQL += "    p.ptc_ptname, "
            strSQL += "    o.opc_slno billslno, "
            strSQL += "    o.op_no billno, "
            strSQL += "    o.opd_date bildlate, "
            strSQL += "    'OPC' bltype, "
            strSQL += "    (NVL(opn_netamt,0)) amt, "
            strSQL += "    d.doc_name, "
            strSQL += " null admitdate,"
            strSQL += " null dischargedate,"
            strSQL += "  '' admitdoctor,IR.ric_status reimb_status"
            strSQL += " ,ric_Remarks ,ric_checkremarks,ric_ackremarks,ric_returnremarks "
            If DtlsDispChk = "Y" Then
                strSQL += "   ,IRD.INSCL_ITEMCODE,INS_CHECKLISTMAST.INSCL_ITEMNAME, "
                strSQL += "  NVL(ric_RECVD,'N')recv,"
                strSQL += "  NVL(ric_CHECKED,'N')chk,"
                strSQL += "   NVL(ric_ACKD,'N')ack,"
                strSQL += "  NVL(ric_RETURNED,'N')ret"
            End If
            strSQL += "  FROM customer c, "
            strSQL += "    opbillmast o, "
            strSQL += "    doctor d,users, "
            strSQL += "    patient p,INS_REIMBURSMENTMAST IR,INS_CHECKLISTMAST "
            If DtlsDispChk = "Y" Then
                strSQL += " , INS_REIMBURSMENTDETL IRD"
            End If
            ' Here the customer outer join and the users join come first, but the filters are the
            ' same as in the other bill branches.
            strSQL += "  WHERE c.cu_code(+)        =o.cu_code AND users.us_code = ir.ric_recvduscode "
            strSQL += "  AND o.opc_cacr           IN('C','R')   "
            strSQL += "  AND IR.RIC_BILLTYPE            = 'OPC' "
            If DtlsDispChk = "Y" Then
                strSQL += " AND IR.ric_slno = IRD.ric_slno "
                strSQL += " AND IRD.INSCL_ITEMCODE= INS_CHECKLISTMAST.INSCL_ITEMCODE "
            End If
            If Mode = "Y" Then
                strSQL += " AND IR.RIC_moduleslno= o.opc_slno "
                strSQL += "  AND IR.RID_DATE             >= To_Date('" & Format(Fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                strSQL += "  AND IR.RID_DATE           <= To_Date('" & Format(Tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            Else
                strSQL += "  AND opd_date             >= To_Date('" & Format(Fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                strSQL += "  AND opd_date             <= To_Date('" & Format(Tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            End If

            If bill_no <> "" Then
                strSQL += "  and o.opc_slno = ? "
                OCM.Parameters.AddWithValue("?", bill_no)
            End If
            If pt_no <> "" Then
                strSQL += " and  p.pt_no = ? "
                OCM.Parameters.AddWithValue("?", pt_no)
            End If
            If pt_name <> "" Then
                strSQL += " and  p.ptc_ptname LIKE '%" & pt_name.Trim.ToUpper.Replace("'", "") & "%' "
            End If
            strSQL += "  AND NVL(O.OPN_CANCEL ,'N')='N' "
            strSQL += "  AND o.pt_no               = p.pt_no "
            strSQL += "  AND d.do_code             = o.do_code "
            strSQL += " AND IR.RIC_moduleslno= o.opc_slno "
            If St_CenHosp = "Y" Then
                strSQL += " and o.mh_code in ('" & HttpContext.Current.Session("HoCode").ToString.Trim & "') "
            End If
            strSQL += "  UNION ALL "
            ' Branch 6 lists opbillrefundmast refunds against outpatient bills. Their ron_credit
            ' is negated and shown under the bill's serial, number and date.
            strSQL += "  SELECT 6 sl,IR.rid_date,IR.RID_RECVDDATE,IR.RID_DUEDATE,IR.ric_slno,IR.ri_no,users.USC_NAME, "
            strSQL += "    c.cuc_name , "
            strSQL += "    c.cu_code, "
            strSQL += "    p.pt_no, "
            strSQL += "    p.ptc_ptname, "
            strSQL += "    o.opc_slno billslno, "
            strSQL += "    o.op_no billno, "
            strSQL += "    o.opd_date bildlate, "
            strSQL += "    'OPC' bltype, "
            strSQL += "    (NVL(ron_credit,0))*-1 amt, "
            strSQL += "    d.doc_name, "
            strSQL += " null admitdate,"
            strSQL += " null dischargedate,"
            strSQL += "  '' admitdoctor,IR.ric_status reimb_status"
            strSQL += " ,ric_Remarks ,ric_checkremarks,ric_ackremarks,ric_returnremarks "
            If DtlsDispChk = "Y" Then
                strSQL += "   ,IRD.INSCL_ITEMCODE,INS_CHECKLISTMAST.INSCL_ITEMNAME, "
                strSQL += "  NVL(ric_RECVD,'N')recv,"
                strSQL += "  NVL(ric_CHECKED,'N')chk,"
                strSQL += "   NVL(ric_ACKD,'N')ack,"
                strSQL += "  NVL(ric_RETURNED,'N')ret"
            End If
            strSQL += "  FROM customer c,users, "
            strSQL += "    opbillrefundmast f, "
            strSQL += "    opbillmast o, "
            strSQL += "    doctor d, "
            strSQL += "    patient p ,INS_REIMBURSMENTMAST IR,INS_CHECKLISTMAST "
            If DtlsDispChk = "Y" Then
                strSQL += " , INS_REIMBURSMENTDETL IRD"
            End If
            strSQL += "  WHERE c.cu_code(+)        =o.cu_code "
            strSQL += "  AND IR.RIC_BILLTYPE            = 'OPC' "
            If DtlsDispChk = "Y" Then
                strSQL += " AND IR.ric_slno = IRD.ric_slno "
                strSQL += " AND IRD.INSCL_ITEMCODE= INS_CHECKLISTMAST.INSCL_ITEMCODE "
            End If
            ' The C or R test here reads the refund's roc_cacr.
            strSQL += "  AND f.roc_cacr           IN('C','R')   AND users.us_code =ir.ric_recvduscode "
            If Mode = "Y" Then
                strSQL += " AND IR.RIC_moduleslno= o.opc_slno "
                strSQL += "  AND IR.RID_DATE             >= To_Date('" & Format(Fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                strSQL += "  AND IR.RID_DATE           <= To_Date('" & Format(Tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            Else
                ' Outside Mode Y the range applies to the refund's rod_date.
                strSQL += "  AND rod_date             >= To_Date('" & Format(Fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                strSQL += "  AND rod_date             <= To_Date('" & Format(Tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            End If

            If bill_no <> "" Then
                strSQL += "  and o.opc_slno = ? "
                OCM.Parameters.AddWithValue("?", bill_no)
            End If
            If pt_no <> "" Then
                strSQL += " and  p.pt_no = ? "
                OCM.Parameters.AddWithValue("?", pt_no)
            End If
            If pt_name <> "" Then
                strSQL += " and  p.ptc_ptname LIKE '%" & pt_name.Trim.ToUpper.Replace("'", "") & "%' "
            End If
            ' The refund joins its outpatient bill by opc_slno, and both must be uncancelled.
            strSQL += "  AND f.opc_slno            =o.opc_slno "
            strSQL += "  AND NVL(O.OPN_CANCEL ,'N')='N' "
            strSQL += "  AND NVL(f.roc_cancel,'N') ='N' "
            strSQL += "  AND o.pt_no               = p.pt_no "
            strSQL += " AND IR.RIC_moduleslno= o.opc_slno "
            strSQL += "  AND d.do_code             = o.do_code "
            If St_CenHosp = "Y" Then
                strSQL += " and o.mh_code in ('" & HttpContext.Current.Session("HoCode").ToString.Trim & "') "
            End If
            strSQL += "  UNION ALL "
            ' Branch 7 lists disbillmast bills under type IPC. It is the only positive branch that
            ' fills admission date, discharge date and admitting doctor, which it takes from
            ' ipadmiss.
            strSQL += "  SELECT 7 sl,IR.rid_date,IR.RID_RECVDDATE,IR.RID_DUEDATE,IR.ric_slno,IR.ri_no,users.USC_NAME, "
            strSQL += "    c.cuc_name , "
            strSQL += "    c.cu_code, "
            strSQL += "    p.pt_no, "
            strSQL += "    p.ptc_ptname , "
            strSQL += "    d.dmc_slno billslno, "
            strSQL += "    d.dm_no billno, "
            strSQL += "    d.dmd_date bildlate, "
            strSQL += "    'IPC' bltype, "
            strSQL += "    (NVL(dmn_netamt,0)) amt, "
            strSQL += "    dd.doc_name, "
            strSQL += " i.ipd_date admitdate,"
            strSQL += " i.IPD_DISC dischargedate,"
            strSQL += "    ddd.doc_name admitdoctor,IR.ric_status reimb_status"
            strSQL += " ,ric_Remarks ,ric_checkremarks,ric_ackremarks,ric_returnremarks "
            If DtlsDispChk = "Y" Then
                strSQL += "   ,IRD.INSCL_ITEMCODE,INS_CHECKLISTMAST.INSCL_ITEMNAME, "
                strSQL += "  NVL(ric_RECVD,'N')recv,"
                strSQL += "  NVL(ric_CHECKED,'N')chk,"
                strSQL += "   NVL(ric_ACKD,'N')ack,"
                strSQL += "  NVL(ric_RETURNED,'N')ret"
            End If
            strSQL += "  FROM customer c, users, "
            strSQL += "    disbillmast d, "
            strSQL += "    doctor dd, "
            ' doctor is joined twice: dd gives the bill's doctor and ddd the admitting doctor from
            ' ipadmiss.
            strSQL += "     doctor ddd,"
            strSQL += " ipadmiss i, "
            strSQL += "    patient p,INS_REIMBURSMENTMAST IR,INS_CHECKLISTMAST "
            If DtlsDispChk = "Y" Then
                strSQL += " , INS_REIMBURSMENTDETL IRD"
            End If
            strSQL += "  WHERE c.cu_code(+)        =d.cu_code   AND users.us_code =ir.ric_recvduscode "
            strSQL += "  AND IR.RIC_BILLTYPE            = 'IPC' "
            If DtlsDispChk = "Y" Then
                strSQL += " AND IR.ric_slno = IRD.ric_slno "
                strSQL += " AND IRD.INSCL_ITEMCODE= INS_CHECKLISTMAST.INSCL_ITEMCODE "
            End If
            strSQL += "  AND d.dmc_cacr           IN('C','R') "
            If Mode = "Y" Then
                strSQL += " AND IR.RIC_moduleslno= d.dmc_slno "
                strSQL += "  AND IR.RID_DATE             >= To_Date('" & Format(Fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                strSQL += "  AND IR.RID_DATE           <= To_Date('" & Format(Tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            Else
                strSQL += "  AND d.dmd_date             >= To_Date('" & Format(Fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                strSQL += "  AND d.dmd_date             <= To_Date('" & Format(Tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            End If

            If bill_no <> "" Then
                strSQL += "  and d.dmc_slno = ? "
                OCM.Parameters.AddWithValue("?", bill_no)
            End If
            If pt_no <> "" Then
                strSQL += " and  p.pt_no = ? "
                OCM.Parameters.AddWithValue("?", pt_no)
            End If
            If pt_name <> "" Then
                strSQL += " and  p.ptc_ptname LIKE '%" & pt_name.Trim.ToUpper.Replace("'", "") & "%' "
            End If
            strSQL += "  AND NVL(D.DMC_CANCEL ,'N')='N' "
            strSQL += "  AND d.pt_no               = p.pt_no "
            strSQL += "  AND dd.do_code            = d.do_code "
            strSQL += " AND IR.RIC_moduleslno=  d.dmc_slno "
            ' These are inner joins. A discharge bill with no ipadmiss row, or whose admitting
            ' doctor code has no doctor row, drops out of the report.
            strSQL += "   and ddd.do_code = i. IPC_ADMITDOCODE "
            strSQL += "  and i.ip_no=d.ip_no "
            If St_CenHosp = "Y" Then
                strSQL += " and d.mh_code in ('" & HttpContext.Current.Session("HoCode").ToString.Trim & "') "
            End If
            strSQL += "  UNION ALL "
            ' Branch 9 lists iprefundmast refunds against discharge bills, with rin_credit
            ' negated. It also carries the admission columns so its rows group with branch 7's.
            strSQL += "  SELECT 9 sl,IR.rid_date,IR.RID_RECVDDATE,IR.RID_DUEDATE,IR.ric_slno,IR.ri_no,users.USC_NAME, "
            strSQL += "    c.cuc_name , "
            strSQL += "    c.cu_code, "
            strSQL += "    p.pt_no, "
            strSQL += "    p.ptc_ptname , "
            strSQL += "    d.dmc_slno billslno, "
            strSQL += "    d.dm_no billno, "
            strSQL += "    d.dmd_date bildlate, "
            strSQL += "    'IPC' bltype, "
            strSQL += "    (NVL(rin_credit,0))*-1 amt, "
            strSQL += "    dd.doc_name, "
            strSQL += "    i.ipd_date admitdate, "
            strSQL += "   i.IPD_DISC dischargedate, "
            strSQL += "       ddd.doc_name admitdoctor ,IR.ric_status reimb_status"
            strSQL += " ,IR.ric_Remarks ,ric_checkremarks,ric_ackremarks,ric_returnremarks "
            If DtlsDispChk = "Y" Then
                strSQL += "   ,IRD.INSCL_ITEMCODE,INS_CHECKLISTMAST.INSCL_ITEMNAME,  "
                strSQL += "  NVL(ric_RECVD,'N')recv,"
                strSQL += "  NVL(ric_CHECKED,'N')chk,"
                strSQL += "   NVL(ric_ACKD,'N')ack,"
                strSQL += "  NVL(ric_RETURNED,'N')ret"
            End If
            strSQL += "  FROM customer c,users, "
            strSQL += "    disbillmast d, "
            strSQL += "    iprefundmast f, "
            strSQL += "    doctor dd, "
            strSQL += "    ipadmiss i, "
            strSQL += "     doctor ddd,"
            strSQL += "    patient p,INS_REIMBURSMENTMAST IR,INS_CHECKLISTMAST "
            If DtlsDispChk = "Y" Then
                strSQL += " , INS_REIMBURSMENTDETL IRD"
            End If
            ' The customer here comes from the refund's cu_code, not the bill's.
            strSQL += "  WHERE c.cu_code(+)        =f.cu_code   AND users.us_code =ir.ric_recvduscode "
            If DtlsDispChk = "Y" Then
                strSQL += " AND IR.ric_slno = IRD.ric_slno "
                strSQL += " AND IRD.INSCL_ITEMCODE= INS_CHECKLISTMAST.INSCL_ITEMCODE "
            End If
            strSQL += "  AND d.dmc_cacr           IN('C','R') "
            strSQL += "  AND IR.RIC_BILLTYPE            = 'IPC' "
            If Mode = "Y" Then
                strSQL += " AND IR.RIC_moduleslno= d.dmc_slno "
                strSQL += "  AND IR.RID_DATE             >= To_Date('" & Format(Fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                strSQL += "  AND IR.RID_DATE           <= To_Date('" & Format(Tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            Else
                ' Outside Mode Y the range applies to the refund's own rid_date column. The f
                ' prefix keeps it apart from the claim's IR.rid_date.
                strSQL += "  AND f.rid_date             >= To_Date('" & Format(Fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                strSQL += "  AND f.rid_date             <= To_Date('" & Format(Tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            End If

            If bill_no <> "" Then
                strSQL += "  and d.dmc_slno = ? "
                OCM.Parameters.AddWithValue("?", bill_no)
            End If
            If pt_no <> "" Then
                strSQL += " and  p.pt_no = ? "
                OCM.Parameters.AddWithValue("?", pt_no)
            End If
            If pt_name <> "" Then
                strSQL += " and  p.ptc_ptname LIKE '%" & pt_name.Trim.ToUpper.Replace("'", "") & "%' "
            End If

            ' The refund joins its discharge bill by dmc_slno, and both cancel flags must be null
            ' or N.
            strSQL += "  AND f.dmc_slno            =d.dmc_slno "
            strSQL += "  AND NVL(D.DMC_CANCEL ,'N')='N' "
            strSQL += "  AND NVL(F.RIC_CANCEL ,'N')='N' "
            strSQL += "  AND d.pt_no               = p.pt_no "
            strSQL += "  AND dd.do_code            = d.do_code "
            strSQL += " AND IR.RIC_moduleslno=  d.dmc_slno "
            strSQL += "   and ddd.do_code = i. IPC_ADMITDOCODE "
            strSQL += "  and i.ip_no=d.ip_no "
            If St_CenHosp = "Y" Then
                strSQL += " and d.mh_code in ('" & HttpContext.Current.Session("HoCode").ToString.Trim & "') "
            End If
            strSQL += "  UNION ALL "
            ' Branch 10 lists pbillmast bills under type PBL. The alias p names pbillmast here, so
            ' patient is aliased pt. The amount is bmn_credit, taken as positive.
            strSQL += "  SELECT 10 sl,IR.rid_date,IR.RID_RECVDDATE,IR.RID_DUEDATE,IR.ric_slno,IR.ri_no, users.USC_NAME, "
            strSQL += "    c.cuc_name , "
            strSQL += "    c.cu_code, "
            strSQL += "    pt.pt_no, "
            strSQL += "    pt.ptc_ptname , "
            strSQL += "    p.bmc_slno billslno, "
            strSQL += "    p.bm_no billno, "
            strSQL += "    p.bmd_date bildlate, "
            strSQL += "    'PBL' bltype, "
            strSQL += "    (NVL(bmn_credit,0)) amt, "
            strSQL += "    d.doc_name, "
            strSQL += " null admitdate,"
            strSQL += " null dischargedate,"
            strSQL += "  '' admitdoctor,IR.ric_status reimb_status"
            strSQL += " ,ric_Remarks ,ric_checkremarks,ric_ackremarks,ric_returnremarks "
            If DtlsDispChk = "Y" Then
                strSQL += "   ,IRD.INSCL_ITEMCODE,INS_CHECKLISTMAST.INSCL_ITEMNAME, "
                strSQL += "  NVL(ric_RECVD,'N')recv,"
                strSQL += "  NVL(ric_CHECKED,'N')chk,"
                strSQL += "   NVL(ric_ACKD,'N')ack,"
                strSQL += "  NVL(ric_RETURNED,'N')ret"
            End If
            strSQL += "  FROM customer c, users, "
            strSQL += "    pbillmast p, "
            strSQL += "    doctor d, "
            strSQL += "    patient pt,INS_REIMBURSMENTMAST IR,INS_CHECKLISTMAST  "
            If DtlsDispChk = "Y" Then
                strSQL += " , INS_REIMBURSMENTDETL IRD"
            End If
            strSQL += "  WHERE c.cu_code(+)        =p.cu_code   AND users.us_code =ir.ric_recvduscode "
            strSQL += "  AND p.bmc_cacr           IN('C','R') "
            strSQL += "  AND IR.RIC_BILLTYPE            = 'PBL' "
            If DtlsDispChk = "Y" Then
                strSQL += " AND IR.ric_slno = IRD.ric_slno "
                strSQL += " AND IRD.INSCL_ITEMCODE= INS_CHECKLISTMAST.INSCL_ITEMCODE "
            End If
            If Mode = "Y" Then
                strSQL += " AND IR.RIC_moduleslno= p.bmc_slno "
                strSQL += "  AND IR.RID_DATE             >= To_Date('" & Format(Fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                strSQL += "  AND IR.RID_DATE           <= To_Date('" & Format(Tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            Else
                strSQL += "  AND p.bmd_date             >= To_Date('" & Format(Fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                strSQL += "  AND p.bmd_date             <= To_Date('" & Format(Tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            End If

            If bill_no <> "" Then
                strSQL += "  and p.bmc_slno = ? "
                OCM.Parameters.AddWithValue("?", bill_no)
            End If
            If pt_no <> "" Then
                strSQL += " and  p.pt_no = ? "
                OCM.Parameters.AddWithValue("?", pt_no)
            End If
            If pt_name <> "" Then
                strSQL += " and pt.ptc_ptname LIKE '%" & pt_name.Trim.ToUpper.Replace("'", "") & "%' "
            End If
            strSQL += "  AND NVL(p.BMC_CANCEL ,'N')='N' "
            ' The patient side is outer-joined. A pbillmast bill with no patient row is kept, with
            ' null patient number and name.
            strSQL += "  AND pt.pt_no(+)           = p.pt_no "
            strSQL += " AND IR.RIC_moduleslno=   p.bmc_slno "
            strSQL += "  AND p.do_code             = d.do_code "
            If St_CenHosp = "Y" Then
                strSQL += " and p.mh_code in ('" & HttpContext.Current.Session("HoCode").ToString.Trim & "') "
            End If
            strSQL += "  UNION ALL "
            ' Branch 11 lists mretmast returns against pbillmast bills, with mrn_netamt negated.
            ' The return's customer supplies the customer columns.
            strSQL += "  SELECT 11 sl,IR.rid_date,IR.RID_RECVDDATE,IR.RID_DUEDATE,IR.ric_slno,IR.ri_no,users.USC_NAME , "
            strSQL += "    c.cuc_name, "
            strSQL += "    c.cu_code , "
            strSQL += "    pt.pt_no, "
            strSQL += "    pt.ptc_ptname , "
            strSQL += "    p.bmc_slno billslno, "
            strSQL += "    p.bm_no billno, "
            strSQL += "    p.bmd_date bildlate, "
            strSQL += "    'PBL' bltype, "
            strSQL += "    (NVL(mrn_netamt,0))*-1 amt, "
            strSQL += "    d.doc_name, "
            strSQL += " null admitdate,"
            strSQL += " null dischargedate,"
            strSQL += "  '' admitdoctor,IR.ric_status reimb_status"
            strSQL += " ,ric_Remarks ,ric_checkremarks,ric_ackremarks,ric_returnremarks "
            If DtlsDispChk = "Y" Then
                strSQL += "   ,IRD.INSCL_ITEMCODE,INS_CHECKLISTMAST.INSCL_ITEMNAME, "
                strSQL += "  NVL(ric_RECVD,'N')recv,"
                strSQL += "  NVL(ric_CHECKED,'N')chk,"
                strSQL += "   NVL(ric_ACKD,'N')ack,"
                strSQL += "  NVL(ric_RETURNED,'N')ret"
            End If
            strSQL += "  FROM customer c,users, "
            strSQL += "    pbillmast p, "
            strSQL += "    mretmast m, "
            strSQL += "    doctor d, "
            strSQL += "    patient pt,INS_REIMBURSMENTMAST IR,INS_CHECKLISTMAST "
            If DtlsDispChk = "Y" Then
                strSQL += " , INS_REIMBURSMENTDETL IRD"
            End If
            strSQL += "  WHERE c.cu_code(+) =m.cu_code   AND users.us_code =ir.ric_recvduscode "
            If DtlsDispChk = "Y" Then
                strSQL += " AND IR.ric_slno = IRD.ric_slno "
                strSQL += " AND IRD.INSCL_ITEMCODE= INS_CHECKLISTMAST.INSCL_ITEMCODE "
            End If
            strSQL += "  AND m.mrc_cacr    IN('C','R') "
            strSQL += "  AND IR.RIC_BILLTYPE            = 'PBL' "
            If Mode = "Y" Then
                strSQL += " AND IR.RIC_moduleslno= p.bmc_slno "
                strSQL += "  AND IR.RID_DATE             >= To_Date('" & Format(Fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                strSQL += "  AND IR.RID_DATE           <= To_Date('" & Format(Tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            Else
                ' Outside Mode Y the range applies to the return's mrd_date.
                strSQL += "  AND mrd_date             >= To_Date('" & Format(Fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                strSQL += "  AND mrd_date             <= To_Date('" & Format(Tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            End If

            If bill_no <> "" Then
                strSQL += "  and p.bmc_slno = ? "
                OCM.Parameters.AddWithValue("?", bill_no)
            End If
            If pt_no <> "" Then
                strSQL += " and  p.pt_no = ? "
                OCM.Parameters.AddWithValue("?", pt_no)
            End If
            If pt_name <> "" Then
                strSQL += " and pt.ptc_ptname LIKE '%" & pt_name.Trim.ToUpper.Replace("'", "") & "%' "
            End If
            ' This correlated subquery keeps a return when any of its mretdetl lines points at
            ' this pbillmast bill. A return whose lines cover two bills therefore appears under
            ' each of them. The claim link and the bill's cancel test inside it act on the outer
            ' row.
            strSQL += "  AND m.mrc_slno    IN "
            strSQL += "    (SELECT mrc_slno "
            strSQL += "    FROM mretdetl "
            strSQL += "    WHERE bmc_slno            =p.bmc_slno "
            strSQL += " AND IR.RIC_moduleslno=   p.bmc_slno "
            strSQL += "    AND NVL(p.BMC_CANCEL ,'N')='N' "
            strSQL += "    ) "
            strSQL += "  AND NVL(M.MRC_CANCEL ,'N')='N' "
            strSQL += "  AND pt.pt_no(+)           = p.pt_no "
            strSQL += "  AND p.do_code             = d.do_code "
            If St_CenHosp = "Y" Then
                strSQL += " and p.mh_code in ('" & HttpContext.Current.Session("HoCode").ToString.Trim & "') "
            End If
            ' This closes the inline view. The filters, grouping and ordering below apply to the
            ' rows of all ten branches at once.
            strSQL += "  ) "

            ' SEL in either argument skips that filter, and SEL in both adds no WHERE at all.
            ' These parameters are added last, matching their placeholders after the ten branches.
            ' For example, bill_type IPC with dis_mode SEL gives where bltype = ? bound to IPC.
            If bill_type <> "SEL" And dis_mode <> "SEL" Then
                strSQL += " where bltype = ? "
                OCM.Parameters.AddWithValue("?", bill_type)
                strSQL += " and reimb_status = ? "
                OCM.Parameters.AddWithValue("?", dis_mode)
            ElseIf bill_type <> "SEL" And dis_mode = "SEL" Then
                strSQL += " where bltype = ? "
                OCM.Parameters.AddWithValue("?", bill_type)
            ElseIf bill_type = "SEL" And dis_mode <> "SEL" Then
                strSQL += " where reimb_status = ? "
                OCM.Parameters.AddWithValue("?", dis_mode)
            End If

            ' Every outer column that is not summed is grouped. A bill row and a refund row merge
            ' only when all of these match, including doc_name and the four remark columns.
            ' billdate is grouped by the same TO_CHAR expression the SELECT uses.
            strSQL += "GROUP BY cuc_name,ric_slno,ri_no, "
            strSQL += "  cu_code , "
            strSQL += "  pt_no, "
            strSQL += "  ptc_ptname, "
            strSQL += "  billslno, "
            strSQL += "  billno, "
            strSQL += "  TO_CHAR(billdate,'dd/MM/yyyy'), "
            strSQL += "  bltype,rid_date,RID_RECVDDATE,RID_DUEDATE, "
            strSQL += "  doc_name, "
            strSQL += "  TO_CHAR(admitdate,'dd/MM/yyyy'),"
            strSQL += " TO_CHAR(dischargedate,'dd/MM/yyyy'),"
            strSQL += "   admitdoctor,reimb_status,ric_Remarks ,ric_checkremarks,ric_ackremarks,ric_returnremarks,USC_NAME "
            ' This D block must match the one in the SELECT. Otherwise the checklist columns would
            ' be selected without being grouped, or grouped without being shown.
            If DtlChkdisplay = "D" Then
                strSQL += " ,INSCL_ITEMCODE,INSCL_ITEMNAME "
                strSQL += " ,recv "
                strSQL += " ,chk "
                strSQL += " ,ack "
                strSQL += ", ret "
            End If


            ' Rows come out by bill date and then by bill type code. Within one date the order is
            ' BIL, IPC, OPC, PBL, RPC, as the codes sort alphabetically.
            strSQL += "ORDER BY TO_DATE(billdate,'dd/MM/yyyy'), "
            strSQL += "  bltype"

            OCM.CommandText = strSQL
            ' DT.Load reads every row into the table. The Using block closes the reader before the
            ' connection is closed.
            Using dr As OleDbDataReader = OCM.ExecuteReader
                DT.Load(dr)
            End Using

            OCN.Close()
            Return DT
        Catch ex As Exception
            ' The log entry records the class and method name, the exception message and the
            ' current request's RawUrl, so this path needs a live HttpContext.
            OAL.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            ' Callers must check for Nothing, since failures are not rethrown.
            Return Nothing
        Finally
            ' Finally runs on both the success and failure paths. Disposing the connection closes
            ' it if an exception left it open.
            OCM.Dispose()
            OCN.Dispose()
        End Try
    End Function

End Class
