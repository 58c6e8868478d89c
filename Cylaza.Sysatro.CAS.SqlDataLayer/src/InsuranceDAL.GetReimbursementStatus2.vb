' Builds one Oracle query that lists each bill linked to an active insurance reimbursement
' acknowledged within a date range, together with that bill's refunds or returns, and loads the
' result into a DataTable. The inner query is a UNION ALL of branches, one per kind of bill and
' one per kind of refund or return. Every branch reads the same reimbursement columns and emits
' the same column shape; bills contribute their amount as a positive value and refunds as a
' negative one. The outer query groups those rows per reimbursement and bill and sums the amounts
' into credit. When the session marks a central hospital, each branch also gets one positional
' parameter, so the order of the text and the order of the parameters must stay in step.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.SqlDataLayer.DbQueries
Partial Public Class InsuranceDAL

    ''' <summary>
    ''' To retrive the reimbursement status details
    ''' </summary>
    ''' <returns>Result in datatable</returns>
    Public Function GetReimbursementStatus2(ByVal fdte As Date, ByVal tdte As Date)

        ' Supplies the connection string and the log writer used in the Catch block.
        Dim objAppSettings As New AppSettings
        Dim myConnection As New OleDbConnection
        Dim mycommand As New OleDbCommand
        ' Declared without a type, as is the function's return value; it holds the DataTable on
        ' success or Nothing after a logged failure.
        Dim SqlResult As Object
        Dim strSql As String = ""
        Dim filterStr As String = ""
        ' Filled from the reader and handed back as the function's result.
        Dim Dt As New DataTable
        Dim MyEmployee As New IndentHospitalSettingsDto

        Try

            'Open Connection 
            myConnection.ConnectionString = objAppSettings.GetConnectionString()
            myConnection.Open()

            'To Execute the query we need to define Command Object 
            mycommand.Connection = myConnection
            ' Read once and tested before each branch; the hospital filter is added only when this
            ' equals "Y". The code reads HttpContext.Current directly, so it needs a live request
            ' with session state.
            Dim CentralHospital = HttpContext.Current.Session("CentralHospital")
            ' The outer SELECT turns every date into dd/MM/yyyy text and applies initcap to names,
            ' so callers get display strings rather than Date values. Each expression here that is
            ' not an aggregate must appear in the same form in the GROUP BY built near the end, or
            ' Oracle rejects the query.
            strSql = "SELECT initcap(cuc_name)cuc_name,  '' ric_slno,RIC_SLNO, RI_NO,TO_CHAR(RID_DATE,'dd/MM/yyyy') RID_DATE, " & _
"  TO_CHAR(RID_RECVDDATE,'dd/MM/yyyy') RID_RECVDDATE, TO_CHAR(RID_DUEDATE,'dd/MM/yyyy') RID_DUEDATE, " & _
" cu_code , " & _
" pt_no, " & _
" initcap(ptc_ptname)ptc_ptname, " & _
" billslno, "
            strSql = strSql + "    billno, " & _
" TO_CHAR(billdate,'dd/MM/yyyy')billdate, " & _
" bltype, " & _
" SUM(Amt)credit, " & _
" initcap(doc_name)doc_name, "
            strSql = strSql + "    TO_CHAR(admitdate,'dd/MM/yyyy') admitdate, " & _
" TO_CHAR(dischargedate,'dd/MM/yyyy') dischargedate, " & _
" initcap(admitdoctor)admitdoctor "
            strSql = strSql + "              FROM"
            ' Branch sl 1 covers receipts in receiptmast that are tied to the reimbursement
            ' through RIC_MODULESLNO, tagged RPC, with their net amount as a positive Amt.
            ' DISTINCT collapses identical rows, so if the doctor view yields the same name twice
            ' for one receipt, its amount is still counted once in the sum.
            strSql = strSql + "    ( SELECT DISTINCT 1 sl,INS_REIMBURSMENTMAST.RIC_SLNO, INS_REIMBURSMENTMAST.RI_NO RI_NO,  " & _
"  INS_REIMBURSMENTMAST.RID_ACKDATE RID_DATE,  " & _
"  INS_REIMBURSMENTMAST.RID_RECVDDATE RID_RECVDDATE,  " & _
"  INS_REIMBURSMENTMAST.RID_DUEDATE RID_DUEDATE, " & _
"  c.cuc_name , " & _
"   c.cu_code, " & _
"   p.pt_no, " & _
"   p.ptc_ptname, " & _
"   r.rpc_slno billslno, " & _
"   r.rp_no billno, "
            ' NVL turns a missing net amount into 0, so a bill with no amount sums to 0 rather
            ' than null.
            strSql = strSql + "      rpd_date billdate,  " & _
"  'RPC' bltype,  " & _
"  NVL(rpn_netamt,0) Amt, "
            strSql = strSql + "      d.doc_name,  " & _
"  NULL admitdate,  " & _
"  NULL dischargedate,  " & _
"  '' admitdoctor " & _
" FROM receiptmast r, "
            strSql = strSql + "      patient p,  " & _
"  customer c,  " & _
"  INS_REIMBURSMENTMAST, "
            ' This inline view gives a doctor name per receipt through its detail rows. A receipt
            ' whose details name several different doctors gives one row per name, and these stay
            ' separate lines because doc_name is a grouping column.
            strSql = strSql + "      (SELECT doc_name, " & _
"     rpc_slno  " & _
"  FROM doctor," & _
"      receiptdetl  " & _
"  WHERE doctor.do_code=receiptdetl.do_code  "
            strSql = strSql + "  )d "
            ' The (+) makes customer the optional side of an Oracle outer join, so a receipt with
            ' no matching customer row is kept, with null cuc_name and cu_code. Only receipts
            ' whose flag is C or R are included.
            strSql = strSql + "    WHERE r.rpc_cacr                       IN('C','R') " & _
"    AND c.cu_code(+)                        = r.cu_code AND INS_REIMBURSMENTMAST.pt_no = p.pt_no "
            ' Both ends of the range are written into the SQL as literals: the start day from
            ' midnight and the end day up to 23:59:59. For example, passing the same date as fdte
            ' and tdte selects every acknowledgement on that one day. Format writes the current
            ' culture's date separator where the pattern has '/', and the To_Date mask expects a
            ' slash, so the two must agree.
            strSql = strSql + "    AND INS_REIMBURSMENTMAST.RID_ACKDATE      >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') " & _
"    AND INS_REIMBURSMENTMAST.RID_ACKDATE      <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
            ' RIC_STATUS 'A' plus a cancel flag of N or null keeps only active, uncancelled
            ' reimbursements; NVL makes a null flag count as not cancelled. Every branch repeats
            ' these two conditions.
            strSql = strSql + "    AND INS_REIMBURSMENTMAST.RIC_MODULESLNO = r.rpc_slno " & _
"    AND INS_REIMBURSMENTMAST.RIC_STATUS     ='A'  AND NVL(INS_REIMBURSMENTMAST.RIC_CANCEL ,'N')='N' "
            strSql = strSql + "    AND NVL(R.RPC_CANCEL ,'N')  " & _
"            ='N' "
            ' Joining to d is an inner join, so a receipt with no detail row that names a doctor
            ' is left out.
            strSql = strSql + "    AND R.pt_no                             = p.pt_no " & _
"    AND R.rpc_slno                          = d.rpc_slno "
            ' OleDb binds ? markers by position, not by name, so each AddWithValue must run in the
            ' same order as its ? appears in the text. Each branch adds exactly one marker and one
            ' parameter, and every parameter carries the trimmed HoCode session value.
            If CentralHospital = "Y" Then
                strSql = strSql + "   AND r.mh_code =? "
                ' If HoCode is absent from the session, ToString throws; the Catch then logs the
                ' error and the function returns Nothing.
                mycommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
            End If
            ' UNION ALL keeps duplicate rows across branches, which the outer SUM needs so that it
            ' sees each bill row and each refund row separately.
            strSql = strSql + "              UNION ALL"
            ' Branch sl 2 covers refunds in refundreceiptmast for those receipts, with the amount
            ' negated. Here the C/R flag and the hospital filter are read from the refund row f
            ' rather than from the receipt.
            strSql = strSql + "    SELECT 2 sl,INS_REIMBURSMENTMAST.RIC_SLNO,INS_REIMBURSMENTMAST.RI_NO RI_NO, " & _
"   INS_REIMBURSMENTMAST.RID_ACKDATE RID_DATE,  " & _
"  INS_REIMBURSMENTMAST.RID_RECVDDATE RID_RECVDDATE, " & _
"   INS_REIMBURSMENTMAST.RID_DUEDATE RID_DUEDATE, " & _
"   c.cuc_name , " & _
"   c.cu_code, " & _
"   p.pt_no, " & _
"   p.ptc_ptname, " & _
"   r.rpc_slno billslno, " & _
"   r.rp_no billno,"
            ' Multiplying by -1 makes the refund a negative Amt. For example, a receipt of 500
            ' with a refund of 100 gives rows of +500 and -100; when all their grouping columns
            ' match, they sum to a credit of 400.
            strSql = strSql + "      rpd_date billdate,  " & _
"  'RPC' bltype,  " & _
"  (NVL(RFN_NETAMT,0))*-1 Amt, " & _
"   d.doc_name,"
            strSql = strSql + "      NULL admitdate,  " & _
"  NULL dischargedate,  " & _
"  '' admitdoctor " & _
" FROM patient p,"
            strSql = strSql + "      receiptmast r, " & _
"   INS_REIMBURSMENTMAST, " & _
"   refundreceiptmast f, " & _
"   customer c, " & _
"   (SELECT DISTINCT doc_name,"
            strSql = strSql + "        rpc_slno " & _
"   FROM doctor," & _
"      receiptdetl " & _
"   WHERE doctor.do_code=receiptdetl.do_code  " & _
"  )d"
            strSql = strSql + "    WHERE f.rfc_cacr                       IN('C','R')" & _
"    AND c.cu_code(+)                        = r.cu_code " & _
" AND NVL(INS_REIMBURSMENTMAST.RIC_CANCEL ,'N')='N' "
            strSql = strSql + "    AND INS_REIMBURSMENTMAST.RIC_MODULESLNO = r.rpc_slno" & _
"    AND INS_REIMBURSMENTMAST.RIC_STATUS     ='A' AND INS_REIMBURSMENTMAST.pt_no = p.pt_no "
            strSql = strSql + "    AND INS_REIMBURSMENTMAST.RID_ACKDATE      >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') " & _
"    AND INS_REIMBURSMENTMAST.RID_ACKDATE      <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
            strSql = strSql + "    AND r.rpc_slno                          =f.rpc_slno" & _
"    AND R.pt_no                             = p.pt_no" & _
"    AND R.rpc_slno                          = d.rpc_slno"
            strSql = strSql + "    AND NVL(R.RPC_CANCEL ,'N')              ='N'" & _
"    AND NVL(F.rfc_cancel ,'N')              ='N'"
            If CentralHospital = "Y" Then
                strSql = strSql + "   AND f.mh_code  =? "
                mycommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
            End If
            strSql = strSql + "    UNION ALL"
            ' Branch sl 3 covers bills in billmast, linked directly by bmc_slno. The doctor is
            ' looked up from the bill's own do_code, and because that is an inner join, a bill
            ' whose do_code has no doctor row is dropped.
            strSql = strSql + "    SELECT 3 sl,INS_REIMBURSMENTMAST.RIC_SLNO,INS_REIMBURSMENTMAST.RI_NO RI_NO, " & _
"   INS_REIMBURSMENTMAST.RID_ACKDATE RID_DATE,  " & _
"  INS_REIMBURSMENTMAST.RID_RECVDDATE RID_RECVDDATE, " & _
"   INS_REIMBURSMENTMAST.RID_DUEDATE RID_DUEDATE, " & _
"   c.cuc_name , " & _
"   c.cu_code, " & _
"   p.pt_no, " & _
"   p.ptc_ptname, " & _
"   b.bmc_slno billslno, " & _
"   b.bm_no billno, " & _
"   b.bmd_date bildlate,"
            strSql = strSql + "                      'BIL' bltype, " & _
"   (NVL(bmn_netamt,0)) amt," & _
"    d.doc_name, " & _
"   NULL admitdate, " & _
"   NULL dischargedate,"
            strSql = strSql + "                      '' admitdoctor " & _
" FROM patient p, " & _
"   billmast b, " & _
"   doctor d, " & _
"   customer c, " & _
"   INS_REIMBURSMENTMAST"
            strSql = strSql + "    WHERE b.bmc_cacr                   IN('C','R')  AND NVL(INS_REIMBURSMENTMAST.RIC_CANCEL ,'N')='N' " & _
"    AND b.bmc_slno                      = INS_REIMBURSMENTMAST.RIC_MODULESLNO"
            strSql = strSql + "    AND INS_REIMBURSMENTMAST.RIC_STATUS ='A' AND INS_REIMBURSMENTMAST.pt_no = p.pt_no " & _
"    AND INS_REIMBURSMENTMAST.RID_ACKDATE      >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') " & _
"    AND INS_REIMBURSMENTMAST.RID_ACKDATE      <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
            strSql = strSql + "    AND NVL(B.BMC_CANCEL ,'N')          ='N'" & _
"    AND c.cu_code(+)                    = b.cu_code" & _
"    AND b.pt_no                         = p.pt_no" & _
"    AND d.do_code                       = b.do_code"
            If CentralHospital = "Y" Then
                strSql = strSql + "   AND b.mh_code    =? "
                mycommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
            End If
            strSql = strSql + "    UNION ALL"
            ' Branch sl 4 covers refunds in refundbillmast, joined to their bill by bmc_slno and
            ' negated. These rows keep the bill's number, date, customer and doctor, so they fall
            ' into the same group as the sl 3 row for that bill.
            strSql = strSql + "    SELECT 4 sl,INS_REIMBURSMENTMAST.RIC_SLNO,  INS_REIMBURSMENTMAST.RI_NO RI_NO, " & _
"   INS_REIMBURSMENTMAST.RID_ACKDATE RID_DATE,  " & _
"  INS_REIMBURSMENTMAST.RID_RECVDDATE RID_RECVDDATE,  " & _
"  INS_REIMBURSMENTMAST.RID_DUEDATE RID_DUEDATE, " & _
" c.cuc_name , " & _
"   c.cu_code, " & _
"   p.pt_no, " & _
"   p.ptc_ptname,"
            strSql = strSql + "      b.bmc_slno billslno, " & _
"   b.bm_no billno, " & _
"   b.bmd_date bildlate, " & _
"   'BIL' bltype,"
            strSql = strSql + "      (NVL(RFN_NETAMT,0))*-1 amt,  " & _
"  d.doc_name,  " & _
"  NULL admitdate,  " & _
"  NULL dischargedate,  " & _
"  '' admitdoctor"
            strSql = strSql + "    FROM customer c," & _
"    billmast b,  " & _
"  refundbillmast f, " & _
"   doctor d, " & _
"   patient p,"
            strSql = strSql + "      INS_REIMBURSMENTMAST"
            ' The C/R flag is read from the refund row, while the hospital filter further down
            ' applies to the bill b.
            strSql = strSql + "    WHERE f.rfc_cacr                   IN('C','R')"
            strSql = strSql + "    AND b.bmc_slno                      = INS_REIMBURSMENTMAST.RIC_MODULESLNO   AND NVL(INS_REIMBURSMENTMAST.RIC_CANCEL ,'N')='N' " & _
"    AND INS_REIMBURSMENTMAST.RIC_STATUS ='A' AND INS_REIMBURSMENTMAST.pt_no = p.pt_no "
            strSql = strSql + "    AND INS_REIMBURSMENTMAST.RID_ACKDATE      >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') " & _
"    AND INS_REIMBURSMENTMAST.RID_ACKDATE      <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss')" & _
"    AND b.bmc_slno                      =f.bmc_slno" & _
"    AND NVL(B.BMC_CANCEL ,'N')          ='N'" & _
"    AND NVL(f.rfc_cancel,'N' )          ='N'"
            strSql = strSql + "    AND c.cu_code(+)                    = b.cu_code" & _
"    AND b.pt_no                         = p.pt_no" & _
"    AND d.do_code                       = b.do_code"
            If CentralHospital = "Y" Then
                strSql = strSql + "   AND b.mh_code    =? "
                mycommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
            End If
            strSql = strSql + "    UNION ALL "
            ' Branch sl 5 covers bills in opbillmast, tagged OPC, adding opn_netamt. Their cancel
            ' flag is OPN_CANCEL.
            strSql = strSql + "    SELECT 5 sl,INS_REIMBURSMENTMAST.RIC_SLNO, INS_REIMBURSMENTMAST.RI_NO RI_NO, " & _
"   INS_REIMBURSMENTMAST.RID_ACKDATE RID_DATE,  " & _
"  INS_REIMBURSMENTMAST.RID_RECVDDATE RID_RECVDDATE,  " & _
"  INS_REIMBURSMENTMAST.RID_DUEDATE RID_DUEDATE, " & _
"  c.cuc_name , " & _
"   c.cu_code, " & _
"   p.pt_no, " & _
"   p.ptc_ptname, " & _
"   o.opc_slno billslno, " & _
"   o.op_no billno, " & _
"   o.opd_date bildlate,"
            strSql = strSql + "                              'OPC' bltype, " & _
"   (NVL(opn_netamt,0)) amt, " & _
"   d.doc_name, " & _
"   NULL admitdate, " & _
"   NULL dischargedate, " & _
"   '' admitdoctor "
            strSql = strSql + "    FROM customer c, " & _
"   opbillmast o, " & _
"   doctor d, " & _
"   patient p, " & _
"   INS_REIMBURSMENTMAST "
            strSql = strSql + "    WHERE c.cu_code(+)                  =o.cu_code "
            strSql = strSql + "    AND o.opc_cacr                     IN('C','R')  AND NVL(INS_REIMBURSMENTMAST.RIC_CANCEL ,'N')='N' " & _
"    AND INS_REIMBURSMENTMAST.RIC_STATUS ='A' AND INS_REIMBURSMENTMAST.pt_no = p.pt_no"
            strSql = strSql + "    AND o.opc_slno                      = INS_REIMBURSMENTMAST.RIC_MODULESLNO "
            strSql = strSql + "    AND INS_REIMBURSMENTMAST.RID_ACKDATE      >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') " & _
"    AND INS_REIMBURSMENTMAST.RID_ACKDATE      <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
            strSql = strSql + "    AND NVL(O.OPN_CANCEL ,'N')          ='N' "
            strSql = strSql + "    AND o.pt_no                         = p.pt_no " & _
"    AND d.do_code                       = o.do_code "
            If CentralHospital = "Y" Then
                strSql = strSql + "   AND o.mh_code    =? "
                mycommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
            End If
            strSql = strSql + "    UNION ALL "
            ' Branch sl 6 covers refunds in opbillrefundmast, matched to the bill on opc_slno,
            ' which subtract ron_credit from that OPC bill's total.
            strSql = strSql + "    SELECT 6 sl,INS_REIMBURSMENTMAST.RIC_SLNO, INS_REIMBURSMENTMAST.RI_NO RI_NO, " & _
"   INS_REIMBURSMENTMAST.RID_ACKDATE RID_DATE,  " & _
"  INS_REIMBURSMENTMAST.RID_RECVDDATE RID_RECVDDATE,  " & _
"  INS_REIMBURSMENTMAST.RID_DUEDATE RID_DUEDATE, " & _
"  c.cuc_name , " & _
"   c.cu_code, " & _
"   p.pt_no, " & _
"   p.ptc_ptname, " & _
"   o.opc_slno billslno, " & _
"   o.op_no billno,"
            strSql = strSql + "      o.opd_date bildlate, " & _
"   'OPC' bltype, " & _
"   (NVL(ron_credit,0))*-1 amt, " & _
"   d.doc_name, " & _
"   NULL admitdate, " & _
"   NULL dischargedate, " & _
"   '' admitdoctor "
            strSql = strSql + "    FROM customer c, " & _
"   opbillrefundmast f, " & _
"   opbillmast o, " & _
"   doctor d, " & _
"   patient p, " & _
"   INS_REIMBURSMENTMAST "
            strSql = strSql + "    WHERE c.cu_code(+)                  =o.cu_code  AND NVL(INS_REIMBURSMENTMAST.RIC_CANCEL ,'N')='N' " & _
"    AND INS_REIMBURSMENTMAST.RIC_STATUS ='A' AND INS_REIMBURSMENTMAST.pt_no = p.pt_no"
            strSql = strSql + "    AND f.roc_cacr                     IN('C','R') "
            strSql = strSql + "    AND o.opc_slno                      = INS_REIMBURSMENTMAST.RIC_MODULESLNO "
            strSql = strSql + "    AND INS_REIMBURSMENTMAST.RID_ACKDATE      >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') " & _
"    AND INS_REIMBURSMENTMAST.RID_ACKDATE      <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
            strSql = strSql + "    AND f.opc_slno                      =o.opc_slno "
            strSql = strSql + "    AND NVL(O.OPN_CANCEL ,'N')          ='N' "
            strSql = strSql + "    AND NVL(f.roc_cancel,'N')           ='N' "
            strSql = strSql + "    AND o.pt_no                         = p.pt_no " & _
"    AND d.do_code                       = o.do_code "
            If CentralHospital = "Y" Then
                strSql = strSql + "   AND o.mh_code    =? "
                mycommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
            End If
            strSql = strSql + "    UNION ALL "
            ' Branch sl 7 covers bills in disbillmast, tagged IPC. Together with its refunds in sl
            ' 9, it is the only branch that fills admitdate, dischargedate and admitdoctor, taken
            ' from the ipadmiss row with the same ip_no. The doctor table is joined twice: dd for
            ' the bill's doctor and ddd for the admitting doctor named by IPC_ADMITDOCODE.
            strSql = strSql + "    SELECT 7 sl,INS_REIMBURSMENTMAST.RIC_SLNO, INS_REIMBURSMENTMAST.RI_NO RI_NO, " & _
"   INS_REIMBURSMENTMAST.RID_ACKDATE RID_DATE,  " & _
"  INS_REIMBURSMENTMAST.RID_RECVDDATE RID_RECVDDATE,  " & _
"  INS_REIMBURSMENTMAST.RID_DUEDATE RID_DUEDATE, " & _
"  c.cuc_name , " & _
"   c.cu_code, " & _
"   p.pt_no, " & _
"   p.ptc_ptname ,"
            strSql = strSql + "    d.dmc_slno billslno," & _
"      d.dm_no billno, " & _
"   d.dmd_date bildlate, "
            strSql = strSql + "                                      'IPC' bltype, "
            strSql = strSql + "      (NVL(dmn_netamt,0)) amt, " & _
"   dd.doc_name,"
            strSql = strSql + "    i.ipd_date admitdate, " & _
"   i.IPD_DISC dischargedate, "
            strSql = strSql + "      ddd.doc_name admitdoctor " & _
" FROM customer c, " & _
"   disbillmast d, " & _
"   doctor dd, " & _
"   doctor ddd, " & _
"   ipadmiss i, "
            strSql = strSql + "      patient p, " & _
"   INS_REIMBURSMENTMAST "
            strSql = strSql + "    WHERE c.cu_code(+)                  =d.cu_code "
            strSql = strSql + "    AND d.dmc_cacr                     IN('C','R')  AND NVL(INS_REIMBURSMENTMAST.RIC_CANCEL ,'N')='N' " & _
"    AND INS_REIMBURSMENTMAST.RIC_STATUS ='A' AND INS_REIMBURSMENTMAST.pt_no = p.pt_no"
            strSql = strSql + "    AND d.DMC_SLNO                      = INS_REIMBURSMENTMAST.RIC_MODULESLNO "
            strSql = strSql + "    AND INS_REIMBURSMENTMAST.RID_ACKDATE      >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') " & _
"    AND INS_REIMBURSMENTMAST.RID_ACKDATE      <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
            strSql = strSql + "    AND NVL(D.DMC_CANCEL ,'N')          ='N' "
            strSql = strSql + "    AND d.pt_no                         = p.pt_no "
            strSql = strSql + "    AND dd.do_code                      = d.do_code "
            strSql = strSql + "    AND ddd.do_code                     = i. IPC_ADMITDOCODE "
            strSql = strSql + "    AND i.ip_no                         =d.ip_no "
            If CentralHospital = "Y" Then
                strSql = strSql + "   AND d.mh_code    =? "
                mycommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
            End If
            strSql = strSql + "    UNION ALL "
            ' Branch sl 9 covers refunds in iprefundmast, matched on dmc_slno and subtracted as
            ' rin_credit.
            strSql = strSql + "    SELECT 9 sl,INS_REIMBURSMENTMAST.RIC_SLNO,INS_REIMBURSMENTMAST.RI_NO RI_NO, " & _
"   INS_REIMBURSMENTMAST.RID_ACKDATE RID_DATE,  " & _
"  INS_REIMBURSMENTMAST.RID_RECVDDATE RID_RECVDDATE,  " & _
"  INS_REIMBURSMENTMAST.RID_DUEDATE RID_DUEDATE, " & _
"   c.cuc_name , " & _
"   c.cu_code, " & _
"   p.pt_no,"
            strSql = strSql + "      p.ptc_ptname ," & _
"    d.dmc_slno billslno, " & _
"   d.dm_no billno, " & _
"   d.dmd_date bildlate, "
            strSql = strSql + "                                          'IPC' bltype, " & _
"   (NVL(rin_credit,0))*-1 amt, " & _
"   dd.doc_name, "
            strSql = strSql + "      i.ipd_date admitdate, " & _
"   i.IPD_DISC dischargedate, " & _
"   ddd.doc_name admitdoctor "
            strSql = strSql + "    FROM customer c, " & _
"   disbillmast d, " & _
"   iprefundmast f, " & _
"   doctor dd, "
            strSql = strSql + "      ipadmiss i, " & _
"   doctor ddd, " & _
"   patient p, " & _
"   INS_REIMBURSMENTMAST "
            ' The customer is outer-joined on the refund's cu_code rather than the bill's, so a
            ' refund row groups with its sl 7 bill only when both carry the same customer.
            strSql = strSql + "    WHERE c.cu_code(+)                  =f.cu_code AND INS_REIMBURSMENTMAST.pt_no = p.pt_no"
            strSql = strSql + "    AND d.dmc_cacr                     IN('C','R') "
            strSql = strSql + "    AND INS_REIMBURSMENTMAST.RIC_STATUS ='A'  AND NVL(INS_REIMBURSMENTMAST.RIC_CANCEL ,'N')='N' "
            strSql = strSql + "    AND d.dmc_slno                      = INS_REIMBURSMENTMAST.RIC_MODULESLNO "
            strSql = strSql + "    AND INS_REIMBURSMENTMAST.RID_ACKDATE      >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') " & _
"    AND INS_REIMBURSMENTMAST.RID_ACKDATE      <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
            strSql = strSql + "    AND f.dmc_slno                      =d.dmc_slno "
            strSql = strSql + "    AND NVL(D.DMC_CANCEL ,'N')          ='N' "
            strSql = strSql + "    AND NVL(F.RIC_CANCEL ,'N')          ='N' "
            strSql = strSql + "    AND d.pt_no                         = p.pt_no "
            strSql = strSql + "    AND dd.do_code                      = d.do_code "
            strSql = strSql + "    AND ddd.do_code                     = i. IPC_ADMITDOCODE "
            strSql = strSql + "    AND i.ip_no                         =d.ip_no "
            If CentralHospital = "Y" Then
                strSql = strSql + "   AND d.mh_code    =? "
                mycommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
            End If
            strSql = strSql + "    UNION ALL "
            ' Branch sl 10 covers bills in pbillmast, tagged PBL, adding bmn_credit rather than a
            ' net amount. Here the patient alias is pt, because p names the bill.
            strSql = strSql + "    SELECT 10 sl,INS_REIMBURSMENTMAST.RIC_SLNO, INS_REIMBURSMENTMAST.RI_NO RI_NO, " & _
"   INS_REIMBURSMENTMAST.RID_ACKDATE RID_DATE,  " & _
"  INS_REIMBURSMENTMAST.RID_RECVDDATE RID_RECVDDATE,  " & _
"  INS_REIMBURSMENTMAST.RID_DUEDATE RID_DUEDATE, " & _
"  c.cuc_name , " & _
"   c.cu_code, " & _
"   pt.pt_no,"
            strSql = strSql + "      pt.ptc_ptname ," & _
"    p.bmc_slno billslno, " & _
"   p.bm_no billno, " & _
"   p.bmd_date bildlate, " & _
"   'PBL' bltype, "
            strSql = strSql + "      (NVL(bmn_credit,0)) amt, " & _
"   d.doc_name, " & _
"   NULL admitdate,  "
            strSql = strSql + "      NULL dischargedate, " & _
"   '' admitdoctor "
            strSql = strSql + "    FROM customer c, " & _
"   pbillmast p, " & _
"   doctor d, " & _
"   patient pt, " & _
"   INS_REIMBURSMENTMAST "
            strSql = strSql + "    WHERE c.cu_code(+)                  =p.cu_code "
            ' The reimbursement's pt_no must equal the bill's pt_no; the outer join to pt further
            ' down only decides whether the patient name columns are filled.
            strSql = strSql + "    AND p.bmc_cacr                     IN('C','R') AND INS_REIMBURSMENTMAST.pt_no = p.pt_no "
            strSql = strSql + "    AND p.bmc_slno                      = INS_REIMBURSMENTMAST.RIC_MODULESLNO "
            strSql = strSql + "    AND INS_REIMBURSMENTMAST.RIC_STATUS ='A'   AND NVL(INS_REIMBURSMENTMAST.RIC_CANCEL ,'N')='N' "
            strSql = strSql + "    AND INS_REIMBURSMENTMAST.RID_ACKDATE      >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') " & _
"    AND INS_REIMBURSMENTMAST.RID_ACKDATE      <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
            strSql = strSql + "    AND NVL(p.BMC_CANCEL ,'N')          ='N' "
            strSql = strSql + "    AND pt.pt_no(+)                     = p.pt_no "
            strSql = strSql + "    AND p.do_code                       = d.do_code "
            If CentralHospital = "Y" Then
                strSql = strSql + "   AND p.mh_code    =? "
                mycommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
            End If
            strSql = strSql + "    UNION ALL "
            ' Branch sl 11 covers returns in mretmast that reduce a PBL bill, with mrn_netamt
            ' subtracted. The customer comes from the return's own cu_code.
            strSql = strSql + "    SELECT 11 sl,INS_REIMBURSMENTMAST.RIC_SLNO,INS_REIMBURSMENTMAST.RI_NO RI_NO, " & _
"   INS_REIMBURSMENTMAST.RID_ACKDATE RID_DATE,  " & _
"  INS_REIMBURSMENTMAST.RID_RECVDDATE RID_RECVDDATE,  " & _
"  INS_REIMBURSMENTMAST.RID_DUEDATE RID_DUEDATE, " & _
"   c.cuc_name, " & _
"   c.cu_code ,"
            strSql = strSql + "    pt.pt_no, " & _
"   pt.ptc_ptname , " & _
"   p.bmc_slno billslno, " & _
"   p.bm_no billno, " & _
"   p.bmd_date bildlate,"
            strSql = strSql + "                                                  'PBL' bltype, "
            strSql = strSql + "   (NVL(mrn_netamt,0))*-1 amt, " & _
"   d.doc_name, " & _
"   NULL admitdate, "
            strSql = strSql + "   NULL dischargedate, " & _
"   '' admitdoctor "
            strSql = strSql + " FROM customer c, " & _
"   pbillmast p, " & _
"   mretmast m, " & _
" "
            strSql = strSql + "      doctor d, " & _
"   patient pt, " & _
"   INS_REIMBURSMENTMAST "
            strSql = strSql + "    WHERE c.cu_code(+)                  =m.cu_code "
            strSql = strSql + "    AND m.mrc_cacr                     IN('C','R') "
            strSql = strSql + "    AND p.bmc_slno                      = INS_REIMBURSMENTMAST.RIC_MODULESLNO "
            strSql = strSql + "    AND INS_REIMBURSMENTMAST.RIC_STATUS ='A' AND INS_REIMBURSMENTMAST.pt_no = p.pt_no"
            strSql = strSql + "    AND INS_REIMBURSMENTMAST.RID_ACKDATE      >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') " & _
"    AND INS_REIMBURSMENTMAST.RID_ACKDATE      <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
            ' This correlated subquery collects, for each bill p, the return numbers whose
            ' mretdetl rows point at that bill while the bill is uncancelled. A return with
            ' several detail rows for the same bill still matches only once, because IN tests
            ' membership.
            strSql = strSql + "    AND m.mrc_slno                     IN " & _
"   (SELECT mrc_slno " & _
"   FROM mretdetl " & _
"   WHERE bmc_slno      =p.bmc_slno " & _
"   AND NVL(p.BMC_CANCEL ,'N')='N') "
            strSql = strSql + "    AND NVL(M.MRC_CANCEL ,'N')='N'  AND NVL(INS_REIMBURSMENTMAST.RIC_CANCEL ,'N')='N' "
            strSql = strSql + "    AND pt.pt_no(+)           = p.pt_no "
            strSql = strSql + "    AND p.do_code             = d.do_code "
            If CentralHospital = "Y" Then
                strSql = strSql + "   AND p.mh_code    =? "
                mycommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
            End If
            ' This closes the inner UNION ALL as rs. For the union to be valid, every branch must
            ' keep the same number and order of columns as sl 1.
            strSql = strSql + "    ) rs "
            ' The query groups by every output column except credit, using the same TO_CHAR
            ' expressions as the SELECT. Rows for one reimbursement and one bill on the same day
            ' therefore collapse into one line whose credit is their net sum.
            strSql = strSql + "  GROUP BY cuc_name, RIC_SLNO, cu_code , " & _
" pt_no, " & _
" ptc_ptname, " & _
" billslno, " & _
" billno, " & _
" TO_CHAR(billdate,'dd/MM/yyyy'), " & _
" bltype, " & _
" doc_name, " & _
" TO_CHAR(admitdate,'dd/MM/yyyy'),"
            strSql = strSql + "    TO_CHAR(dischargedate,'dd/MM/yyyy'), " & _
" admitdoctor, "
            strSql = strSql + "  RI_NO,   TO_CHAR(RID_DATE,'dd/MM/yyyy') ,  TO_CHAR(RID_RECVDDATE,'dd/MM/yyyy') , " & _
" TO_CHAR(RID_DUEDATE,'dd/MM/yyyy')"
            ' Ordering by MIN of the raw billdate keeps chronological order. Sorting the
            ' dd/MM/yyyy text would not, because that text compares by day of month first. bltype
            ' breaks ties.
            strSql = strSql + "  ORDER BY MIN(rs.billdate),  bltype "

            ' The parameters are already attached in marker order, so only the finished text is
            ' assigned here.
            mycommand.CommandText = strSql

            'For Retriving the Records Define the OleDbDataReader object
            Using myDR As OleDbDataReader = mycommand.ExecuteReader()
                ' Load takes its columns from the reader, so their names and order follow the
                ' outer SELECT list.
                Dt.Load(myDR)
            End Using

            ''''-----------Close Connection Here--------''''''''
            myConnection.Close()
            SqlResult = Dt

        Catch ex As Exception
            ' Logs the declaring class, the method name, the message and the raw URL of the
            ' request. This also reads HttpContext.Current, so it relies on a current request just
            ' as the query building does.
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers receive Nothing instead of an exception and must check for it before using
            ' the table.
            SqlResult = Nothing
        Finally
            ' Runs on both the success and the failure path, releasing the command before the
            ' connection.
            mycommand.Dispose()
            myConnection.Dispose()
        End Try
        Return SqlResult

    End Function
End Class
