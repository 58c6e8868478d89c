' Builds one Oracle query that reports, for a date range, every active reimbursement entry
' together with the bill or receipt it points at and the amounts refunded against that bill, then
' returns the result as a DataTable. Ten UNION ALL branches each join INS_REIMBURSMENTMAST through
' RIC_MODULESLNO to one source table: receipts, bills, OP bills, discharge bills or pharmacy
' bills, each first as itself and then through its refund table. Refund amounts are negated, so
' the outer GROUP BY and SUM net each bill against its refunds. When the session marks a central
' hospital, every branch also gets a positional mh_code parameter, added in the same order as its
' placeholder.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class InsuranceDAL
#Region "Insurance Corporate Tagging"

#Region "Reimbursement"

    ''' <summary>
    ''' Declared without an As clause, so callers receive Object: a filled DataTable on success, or
    ''' Nothing after a logged failure. Both fdte and tdte are compared against RID_RETURNDATE only,
    ''' and both ends are inclusive.
    ''' </summary>
    Public Function GetReimbursementStatus3(ByVal fdte As Date, ByVal tdte As Date)

        ' The AppSettings instance supplies the connection string here and writes the error log in
        ' the Catch block.
        Dim _appSettings As New AppSettings
        Dim _dbConnection As New OleDbConnection
        Dim _dbCommand As New OleDbCommand

        Dim _dtbResult As New DataTable
        Dim isEnabled As String = ""
        Dim sQury As String = ""
        Dim _tariffSettngs As New Core.IndentHospitalSettingsDto
        Try
            ' The connection opens before any SQL is built, so a bad connection string fails into
            ' the Catch block without building the query.
            _dbConnection.ConnectionString = _appSettings.GetConnectionString
            _dbConnection.Open()
            _dbCommand.Connection = _dbConnection

            ' HttpContext.Current must exist, so this method only works inside a web request. The
            ' flag is read once and controls the same mh_code filter in all ten branches.
            Dim hocode As Object = Web.HttpContext.Current.Session("CentralHospital")

            ' The outer select formats every date as dd/MM/yyyy text and applies initcap to names.
            ' The inner column names come from the first branch, because a UNION takes its column
            ' names from its first SELECT.
            sQury = "SELECT initcap(cuc_name)cuc_name,  '' ric_slno,RIC_SLNO, RI_NO,TO_CHAR(RID_DATE,'dd/MM/yyyy') RID_DATE,   TO_CHAR(RID_RECVDDATE,'dd/MM/yyyy') RID_RECVDDATE, TO_CHAR(RID_DUEDATE,'dd/MM/yyyy') RID_DUEDATE,  cu_code ,  pt_no,  initcap(ptc_ptname)ptc_ptname,  billslno, "
            sQury += "    billno,  TO_CHAR(billdate,'dd/MM/yyyy')billdate,  bltype,  SUM(Amt)credit,  initcap(doc_name)doc_name, "
            sQury += "    TO_CHAR(admitdate,'dd/MM/yyyy') admitdate,  TO_CHAR(dischargedate,'dd/MM/yyyy') dischargedate,  initcap(admitdoctor)admitdoctor "
            sQury += "              FROM"
            ' Branch 1 holds receipts (bltype RPC) with a positive net amount. DISTINCT here
            ' removes repeated rows caused by the doctor subquery below.
            sQury += "    ( SELECT DISTINCT 1 sl,INS_REIMBURSMENTMAST.RIC_SLNO, INS_REIMBURSMENTMAST.RI_NO RI_NO,    INS_REIMBURSMENTMAST.RID_RETURNDATE RID_DATE,    INS_REIMBURSMENTMAST.RID_RECVDDATE RID_RECVDDATE,    INS_REIMBURSMENTMAST.RID_DUEDATE RID_DUEDATE,   c.cuc_name ,    c.cu_code,    p.pt_no,    p.ptc_ptname,    r.rpc_slno billslno,    r.rp_no billno, "
            sQury += "      rpd_date billdate,    'RPC' bltype,    NVL(rpn_netamt,0) Amt, "
            sQury += "      d.doc_name,    NULL admitdate,    NULL dischargedate,    '' admitdoctor  FROM receiptmast r, "
            sQury += "      patient p,    customer c,    INS_REIMBURSMENTMAST, "
            ' The subquery joins each receipt serial to the doctor names on its detail lines. A
            ' receipt whose lines name several doctors produces one row per doctor name, and these
            ' rows stay separate in the final grouping.
            sQury += "      (SELECT doc_name,      rpc_slno    FROM doctor,      receiptdetl    WHERE doctor.do_code=receiptdetl.do_code    )d "
            sQury += "    WHERE r.rpc_cacr                       IN('C','R') "
            sQury += "    AND c.cu_code(+)                        = r.cu_code AND INS_REIMBURSMENTMAST.pt_no = p.pt_no "
            ' The start date is pinned to 00:00:00 and the end date to 23:59:59. Passing the same
            ' day as fdte and tdte therefore selects that whole day. The Format mask dd/MM/yyyy
            ' matches the To_Date mask, so the literal is read back as the same date.
            sQury += "    AND INS_REIMBURSMENTMAST.RID_RETURNDATE      >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
            sQury += "    AND INS_REIMBURSMENTMAST.RID_RETURNDATE      <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
            sQury += "    AND INS_REIMBURSMENTMAST.RIC_MODULESLNO = r.rpc_slno  AND NVL(INS_REIMBURSMENTMAST.RIC_CANCEL ,'N')='N' "
            sQury += "    AND INS_REIMBURSMENTMAST.RIC_STATUS     ='Y' "
            sQury += "    AND NVL(R.RPC_CANCEL ,'N')              ='N' "
            sQury += "    AND R.pt_no                             = p.pt_no "
            sQury += "    AND R.rpc_slno                          = d.rpc_slno "
            ' OleDb binds ? placeholders by position, not by name. Appending the SQL fragment and
            ' calling AddWithValue together keeps the Nth placeholder matched to the Nth
            ' parameter. Reordering branches, or adding a placeholder without its parameter, would
            ' shift every later value. For any session value other than "Y", no filter and no
            ' parameter are added.
            If hocode = "Y" Then
                sQury += "   AND r.mh_code =? "
                _dbCommand.Parameters.AddWithValue("?", Web.HttpContext.Current.Session("HoCode").ToString().Trim())
            End If
            ' UNION ALL keeps duplicate rows across branches. This lets a bill row and its refund
            ' rows reach the outer SUM separately.
            sQury += "              UNION ALL"
            sQury += "    SELECT 2 sl,INS_REIMBURSMENTMAST.RIC_SLNO,INS_REIMBURSMENTMAST.RI_NO RI_NO,    INS_REIMBURSMENTMAST.RID_RETURNDATE RID_DATE,    INS_REIMBURSMENTMAST.RID_RECVDDATE RID_RECVDDATE,    INS_REIMBURSMENTMAST.RID_DUEDATE RID_DUEDATE,    c.cuc_name ,    c.cu_code,    p.pt_no,    p.ptc_ptname,    r.rpc_slno billslno,    r.rp_no billno,"
            ' Branch 2 holds receipt refunds. RFN_NETAMT is negated so that it subtracts in the
            ' outer SUM. For example, a receipt of 1000 with a refund of 200 groups under the same
            ' bill keys and shows a credit of 800.
            sQury += "      rpd_date billdate,    'RPC' bltype,    (NVL(RFN_NETAMT,0))*-1 Amt,    d.doc_name,"
            sQury += "      NULL admitdate,    NULL dischargedate,    '' admitdoctor  FROM patient p,"
            sQury += "      receiptmast r,    INS_REIMBURSMENTMAST,    refundreceiptmast f,    customer c,    (SELECT DISTINCT doc_name,"
            sQury += "        rpc_slno    FROM doctor,      receiptdetl    WHERE doctor.do_code=receiptdetl.do_code    )d"
            ' In the refund branches, the C/R check applies to the refund's own flag (f.rfc_cacr),
            ' not to the receipt's flag.
            sQury += "    WHERE f.rfc_cacr                       IN('C','R')"
            sQury += "    AND c.cu_code(+)                        = r.cu_code  AND NVL(INS_REIMBURSMENTMAST.RIC_CANCEL ,'N')='N' "
            sQury += "    AND INS_REIMBURSMENTMAST.RIC_MODULESLNO = r.rpc_slno"
            sQury += "    AND INS_REIMBURSMENTMAST.RIC_STATUS     ='Y' AND INS_REIMBURSMENTMAST.pt_no = p.pt_no "
            sQury += "    AND INS_REIMBURSMENTMAST.RID_RETURNDATE      >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
            sQury += "    AND INS_REIMBURSMENTMAST.RID_RETURNDATE      <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
            sQury += "    AND r.rpc_slno                          =f.rpc_slno"
            sQury += "    AND R.pt_no                             = p.pt_no"
            sQury += "    AND R.rpc_slno                          = d.rpc_slno"
            sQury += "    AND NVL(R.RPC_CANCEL ,'N')              ='N'"
            sQury += "    AND NVL(F.rfc_cancel ,'N')              ='N'"
            ' The mh_code filter here tests the refund row (f.mh_code), while branch 1 tests the
            ' receipt row.
            If hocode = "Y" Then
                sQury += "   AND f.mh_code  =? "
                _dbCommand.Parameters.AddWithValue("?", Web.HttpContext.Current.Session("HoCode").ToString().Trim())
            End If
            sQury += "    UNION ALL"
            ' Branch 3 holds bills (bltype BIL). The doctor comes directly from billmast.do_code,
            ' not from a detail subquery. The alias bildlate has no effect, because the column
            ' takes the name billdate from branch 1.
            sQury += "    SELECT 3 sl,INS_REIMBURSMENTMAST.RIC_SLNO,INS_REIMBURSMENTMAST.RI_NO RI_NO,    INS_REIMBURSMENTMAST.RID_RETURNDATE RID_DATE,    INS_REIMBURSMENTMAST.RID_RECVDDATE RID_RECVDDATE,    INS_REIMBURSMENTMAST.RID_DUEDATE RID_DUEDATE,    c.cuc_name ,    c.cu_code,    p.pt_no,    p.ptc_ptname,    b.bmc_slno billslno,    b.bm_no billno,    b.bmd_date bildlate,"
            ' The admit date, discharge date and admitting doctor stay empty here. Only the
            ' inpatient branches fill them. In Oracle, '' is NULL, so these columns group like the
            ' NULLs beside them.
            sQury += "                      'BIL' bltype,    (NVL(bmn_netamt,0)) amt,    d.doc_name,    NULL admitdate,    NULL dischargedate,"
            sQury += "                      '' admitdoctor  FROM patient p,    billmast b,    doctor d,    customer c,    INS_REIMBURSMENTMAST"
            sQury += "    WHERE b.bmc_cacr                   IN('C','R')"
            sQury += "    AND b.bmc_slno                      = INS_REIMBURSMENTMAST.RIC_MODULESLNO"
            sQury += "    AND INS_REIMBURSMENTMAST.RIC_STATUS ='Y' AND INS_REIMBURSMENTMAST.pt_no = p.pt_no "
            sQury += "    AND INS_REIMBURSMENTMAST.RID_RETURNDATE      >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
            sQury += "    AND INS_REIMBURSMENTMAST.RID_RETURNDATE      <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
            sQury += "    AND NVL(B.BMC_CANCEL ,'N')          ='N'  AND NVL(INS_REIMBURSMENTMAST.RIC_CANCEL ,'N')='N' "
            sQury += "    AND c.cu_code(+)                    = b.cu_code"
            sQury += "    AND b.pt_no                         = p.pt_no"
            sQury += "    AND d.do_code                       = b.do_code"
            If hocode = "Y" Then
                sQury += "   AND b.mh_code    =? "
                _dbCommand.Parameters.AddWithValue("?", Web.HttpContext.Current.Session("HoCode").ToString().Trim())
            End If
            sQury += "    UNION ALL"
            ' Branch 4 holds refunds against bills through refundbillmast. The amount is negated
            ' and the bill's key columns are carried over, so each refund nets against its bill
            ' from branch 3.
            sQury += "    SELECT 4 sl,INS_REIMBURSMENTMAST.RIC_SLNO,  INS_REIMBURSMENTMAST.RI_NO RI_NO,    INS_REIMBURSMENTMAST.RID_RETURNDATE RID_DATE,    INS_REIMBURSMENTMAST.RID_RECVDDATE RID_RECVDDATE,    INS_REIMBURSMENTMAST.RID_DUEDATE RID_DUEDATE,  c.cuc_name ,    c.cu_code,    p.pt_no,    p.ptc_ptname,"
            sQury += "      b.bmc_slno billslno,    b.bm_no billno,    b.bmd_date bildlate,    'BIL' bltype,"
            sQury += "      (NVL(RFN_NETAMT,0))*-1 amt,    d.doc_name,    NULL admitdate,    NULL dischargedate,    '' admitdoctor"
            sQury += "    FROM customer c,    billmast b,    refundbillmast f,    doctor d,    patient p,"
            sQury += "      INS_REIMBURSMENTMAST"
            sQury += "    WHERE f.rfc_cacr                   IN('C','R')  AND NVL(INS_REIMBURSMENTMAST.RIC_CANCEL ,'N')='N' "
            sQury += "    AND b.bmc_slno                      = INS_REIMBURSMENTMAST.RIC_MODULESLNO "
            sQury += "    AND INS_REIMBURSMENTMAST.RIC_STATUS ='Y' AND INS_REIMBURSMENTMAST.pt_no = p.pt_no "
            sQury += "    AND INS_REIMBURSMENTMAST.RID_RETURNDATE      >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
            sQury += "    AND INS_REIMBURSMENTMAST.RID_RETURNDATE      <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
            sQury += "    AND b.bmc_slno                      =f.bmc_slno"
            sQury += "    AND NVL(B.BMC_CANCEL ,'N')          ='N'"
            sQury += "    AND NVL(f.rfc_cancel,'N' )          ='N'"
            sQury += "    AND c.cu_code(+)                    = b.cu_code"
            sQury += "    AND b.pt_no                         = p.pt_no"
            sQury += "    AND d.do_code                       = b.do_code"
            If hocode = "Y" Then
                sQury += "   AND b.mh_code    =? "
                _dbCommand.Parameters.AddWithValue("?", Web.HttpContext.Current.Session("HoCode").ToString().Trim())
            End If
            sQury += "    UNION ALL "
            ' Branch 5 holds OP bills (bltype OPC) at their net amount. Unlike the receipt and
            ' bill branches, the OP bill has no cancel check on a refund table here.
            sQury += "    SELECT 5 sl,INS_REIMBURSMENTMAST.RIC_SLNO, INS_REIMBURSMENTMAST.RI_NO RI_NO,    INS_REIMBURSMENTMAST.RID_RETURNDATE RID_DATE,    INS_REIMBURSMENTMAST.RID_RECVDDATE RID_RECVDDATE,    INS_REIMBURSMENTMAST.RID_DUEDATE RID_DUEDATE,   c.cuc_name ,    c.cu_code,    p.pt_no,    p.ptc_ptname,    o.opc_slno billslno,    o.op_no billno,    o.opd_date bildlate,"
            sQury += "                              'OPC' bltype,    (NVL(opn_netamt,0)) amt,    d.doc_name,    NULL admitdate,    NULL dischargedate,    '' admitdoctor "
            sQury += "    FROM customer c,    opbillmast o,    doctor d,    patient p,    INS_REIMBURSMENTMAST "
            sQury += "    WHERE c.cu_code(+)                  =o.cu_code "
            sQury += "    AND o.opc_cacr                     IN('C','R')  AND NVL(INS_REIMBURSMENTMAST.RIC_CANCEL ,'N')='N' "
            sQury += "    AND INS_REIMBURSMENTMAST.RIC_STATUS ='Y' AND INS_REIMBURSMENTMAST.pt_no = p.pt_no"
            sQury += "    AND o.opc_slno                      = INS_REIMBURSMENTMAST.RIC_MODULESLNO "
            sQury += "    AND INS_REIMBURSMENTMAST.RID_RETURNDATE      >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
            sQury += "    AND INS_REIMBURSMENTMAST.RID_RETURNDATE      <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
            sQury += "    AND NVL(O.OPN_CANCEL ,'N')          ='N' "
            sQury += "    AND o.pt_no                         = p.pt_no "
            sQury += "    AND d.do_code                       = o.do_code "
            If hocode = "Y" Then
                sQury += "   AND o.mh_code    =? "
                _dbCommand.Parameters.AddWithValue("?", Web.HttpContext.Current.Session("HoCode").ToString().Trim())
            End If
            sQury += "    UNION ALL "
            ' Branch 6 holds OP bill refunds. ron_credit is negated and grouped under the OP
            ' bill's own serial, number and date, so it offsets the matching branch 5 row.
            sQury += "    SELECT 6 sl,INS_REIMBURSMENTMAST.RIC_SLNO, INS_REIMBURSMENTMAST.RI_NO RI_NO,    INS_REIMBURSMENTMAST.RID_RETURNDATE RID_DATE,    INS_REIMBURSMENTMAST.RID_RECVDDATE RID_RECVDDATE,    INS_REIMBURSMENTMAST.RID_DUEDATE RID_DUEDATE,   c.cuc_name ,    c.cu_code,    p.pt_no,    p.ptc_ptname,    o.opc_slno billslno,    o.op_no billno,"
            sQury += "      o.opd_date bildlate,    'OPC' bltype,    (NVL(ron_credit,0))*-1 amt,    d.doc_name,    NULL admitdate,    NULL dischargedate,    '' admitdoctor "
            sQury += "    FROM customer c,    opbillrefundmast f,    opbillmast o,    doctor d,    patient p,    INS_REIMBURSMENTMAST "
            sQury += "    WHERE c.cu_code(+)                  =o.cu_code "
            sQury += "    AND INS_REIMBURSMENTMAST.RIC_STATUS ='Y' AND INS_REIMBURSMENTMAST.pt_no = p.pt_no"
            sQury += "    AND f.roc_cacr                     IN('C','R') "
            sQury += "    AND o.opc_slno                      = INS_REIMBURSMENTMAST.RIC_MODULESLNO "
            sQury += "    AND INS_REIMBURSMENTMAST.RID_RETURNDATE      >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
            sQury += "    AND INS_REIMBURSMENTMAST.RID_RETURNDATE      <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
            sQury += "    AND f.opc_slno                      =o.opc_slno "
            sQury += "    AND NVL(O.OPN_CANCEL ,'N')          ='N'  AND NVL(INS_REIMBURSMENTMAST.RIC_CANCEL ,'N')='N' "
            sQury += "    AND NVL(f.roc_cancel,'N')           ='N' "
            sQury += "    AND o.pt_no                         = p.pt_no "
            sQury += "    AND d.do_code                       = o.do_code "
            If hocode = "Y" Then
                sQury += "   AND o.mh_code    =? "
                _dbCommand.Parameters.AddWithValue("?", Web.HttpContext.Current.Session("HoCode").ToString().Trim())
            End If
            sQury += "    UNION ALL "
            ' Branch 7 holds discharge bills (bltype IPC). It is the first branch that fills
            ' admitdate, dischargedate and admitdoctor, taken from ipadmiss through the bill's
            ' ip_no.
            sQury += "    SELECT 7 sl,INS_REIMBURSMENTMAST.RIC_SLNO, INS_REIMBURSMENTMAST.RI_NO RI_NO,    INS_REIMBURSMENTMAST.RID_RETURNDATE RID_DATE,    INS_REIMBURSMENTMAST.RID_RECVDDATE RID_RECVDDATE,    INS_REIMBURSMENTMAST.RID_DUEDATE RID_DUEDATE,   c.cuc_name ,    c.cu_code,    p.pt_no,    p.ptc_ptname ,    d.dmc_slno billslno,"
            sQury += "      d.dm_no billno,    d.dmd_date bildlate, "
            sQury += "                                      'IPC' bltype, "
            ' The doctor table is joined twice. Alias dd is the bill's doctor, and alias ddd is
            ' the admitting doctor. A bill whose admission has no matching admitting doctor is
            ' dropped, because both joins are inner joins.
            sQury += "      (NVL(dmn_netamt,0)) amt,    dd.doc_name,    i.ipd_date admitdate,    i.IPD_DISC dischargedate, "
            sQury += "      ddd.doc_name admitdoctor  FROM customer c,    disbillmast d,    doctor dd,    doctor ddd,    ipadmiss i, "
            sQury += "      patient p,    INS_REIMBURSMENTMAST "
            sQury += "    WHERE c.cu_code(+)                  =d.cu_code  AND NVL(INS_REIMBURSMENTMAST.RIC_CANCEL ,'N')='N' "
            sQury += "    AND d.dmc_cacr                     IN('C','R') "
            sQury += "    AND INS_REIMBURSMENTMAST.RIC_STATUS ='Y' AND INS_REIMBURSMENTMAST.pt_no = p.pt_no"
            sQury += "    AND d.DMC_SLNO                      = INS_REIMBURSMENTMAST.RIC_MODULESLNO "
            sQury += "    AND INS_REIMBURSMENTMAST.RID_RETURNDATE      >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
            sQury += "    AND INS_REIMBURSMENTMAST.RID_RETURNDATE      <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
            sQury += "    AND NVL(D.DMC_CANCEL ,'N')          ='N' "
            sQury += "    AND d.pt_no                         = p.pt_no "
            sQury += "    AND dd.do_code                      = d.do_code "
            ' The space in "i. IPC_ADMITDOCODE" is valid Oracle syntax and still refers to the
            ' ipadmiss column.
            sQury += "    AND ddd.do_code                     = i. IPC_ADMITDOCODE "
            sQury += "    AND i.ip_no                         =d.ip_no "
            If hocode = "Y" Then
                sQury += "   AND d.mh_code    =? "
                _dbCommand.Parameters.AddWithValue("?", Web.HttpContext.Current.Session("HoCode").ToString().Trim())
            End If
            sQury += "    UNION ALL "
            ' Branch 9 holds inpatient refunds from iprefundmast. rin_credit is negated and the
            ' row is keyed on the discharge bill, so it nets against branch 7.
            sQury += "    SELECT 9 sl,INS_REIMBURSMENTMAST.RIC_SLNO,INS_REIMBURSMENTMAST.RI_NO RI_NO,    INS_REIMBURSMENTMAST.RID_RETURNDATE RID_DATE,    INS_REIMBURSMENTMAST.RID_RECVDDATE RID_RECVDDATE,    INS_REIMBURSMENTMAST.RID_DUEDATE RID_DUEDATE,    c.cuc_name ,    c.cu_code,    p.pt_no,"
            sQury += "      p.ptc_ptname ,    d.dmc_slno billslno,    d.dm_no billno,    d.dmd_date bildlate, "
            sQury += "                                          'IPC' bltype,    (NVL(rin_credit,0))*-1 amt,    dd.doc_name, "
            sQury += "      i.ipd_date admitdate,    i.IPD_DISC dischargedate,    ddd.doc_name admitdoctor "
            sQury += "    FROM customer c,    disbillmast d,    iprefundmast f,    doctor dd, "
            sQury += "      ipadmiss i,    doctor ddd,    patient p,    INS_REIMBURSMENTMAST "
            ' The customer here is outer-joined on the refund row's cu_code, not the bill's. A row
            ' with no customer match still appears, with a NULL customer name.
            sQury += "    WHERE c.cu_code(+)                  =f.cu_code AND INS_REIMBURSMENTMAST.pt_no = p.pt_no"
            sQury += "    AND d.dmc_cacr                     IN('C','R') "
            sQury += "    AND INS_REIMBURSMENTMAST.RIC_STATUS ='Y' "
            sQury += "    AND d.dmc_slno                      = INS_REIMBURSMENTMAST.RIC_MODULESLNO "
            sQury += "    AND INS_REIMBURSMENTMAST.RID_RETURNDATE      >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
            sQury += "    AND INS_REIMBURSMENTMAST.RID_RETURNDATE      <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
            sQury += "    AND f.dmc_slno                      =d.dmc_slno "
            sQury += "    AND NVL(D.DMC_CANCEL ,'N')          ='N' "
            sQury += "    AND NVL(F.RIC_CANCEL ,'N')          ='N'  AND NVL(INS_REIMBURSMENTMAST.RIC_CANCEL ,'N')='N' "
            sQury += "    AND d.pt_no                         = p.pt_no "
            sQury += "    AND dd.do_code                      = d.do_code "
            sQury += "    AND ddd.do_code                     = i. IPC_ADMITDOCODE "
            sQury += "    AND i.ip_no                         =d.ip_no "
            If hocode = "Y" Then
                sQury += "   AND d.mh_code    =? "
                _dbCommand.Parameters.AddWithValue("?", Web.HttpContext.Current.Session("HoCode").ToString().Trim())
            End If
            sQury += "    UNION ALL "
            ' Branch 10 holds pharmacy bills (bltype PBL). Here alias p is pbillmast and pt is
            ' patient, the reverse of the other branches. The amount is bmn_credit, not a net
            ' amount.
            sQury += "    SELECT 10 sl,INS_REIMBURSMENTMAST.RIC_SLNO, INS_REIMBURSMENTMAST.RI_NO RI_NO,    INS_REIMBURSMENTMAST.RID_RETURNDATE RID_DATE,    INS_REIMBURSMENTMAST.RID_RECVDDATE RID_RECVDDATE,    INS_REIMBURSMENTMAST.RID_DUEDATE RID_DUEDATE,   c.cuc_name ,    c.cu_code,    pt.pt_no,"
            sQury += "      pt.ptc_ptname ,    p.bmc_slno billslno,    p.bm_no billno,    p.bmd_date bildlate,    'PBL' bltype, "
            sQury += "      (NVL(bmn_credit,0)) amt,    d.doc_name,    NULL admitdate,  "
            sQury += "      NULL dischargedate,    '' admitdoctor "
            sQury += "    FROM customer c,    pbillmast p,    doctor d,    patient pt,    INS_REIMBURSMENTMAST "
            sQury += "    WHERE c.cu_code(+)                  =p.cu_code "
            ' The reimbursement record is matched to the pharmacy bill's pt_no, so the bill and
            ' the reimbursement must be for the same patient.
            sQury += "    AND p.bmc_cacr                     IN('C','R') AND INS_REIMBURSMENTMAST.pt_no = p.pt_no "
            sQury += "    AND p.bmc_slno                      = INS_REIMBURSMENTMAST.RIC_MODULESLNO "
            sQury += "    AND INS_REIMBURSMENTMAST.RIC_STATUS ='Y'  AND NVL(INS_REIMBURSMENTMAST.RIC_CANCEL ,'N')='N'  "
            sQury += "    AND INS_REIMBURSMENTMAST.RID_RETURNDATE      >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
            sQury += "    AND INS_REIMBURSMENTMAST.RID_RETURNDATE      <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
            sQury += "    AND NVL(p.BMC_CANCEL ,'N')          ='N' "
            ' Oracle's (+) makes patient optional in this join. Because the reimbursement's pt_no
            ' is matched to p.pt_no instead, the patient columns can be NULL while the row
            ' remains.
            sQury += "    AND pt.pt_no(+)                     = p.pt_no "
            sQury += "    AND p.do_code                       = d.do_code "
            If hocode = "Y" Then
                sQury += "   AND p.mh_code    =? "
                _dbCommand.Parameters.AddWithValue("?", Web.HttpContext.Current.Session("HoCode").ToString().Trim())
            End If
            sQury += "    UNION ALL "
            ' Branch 11 holds pharmacy returns from mretmast. mrn_netamt is negated and grouped
            ' under the pharmacy bill it came from, so it nets against branch 10. The customer
            ' comes from the return row.
            sQury += "    SELECT 11 sl,INS_REIMBURSMENTMAST.RIC_SLNO,INS_REIMBURSMENTMAST.RI_NO RI_NO,    INS_REIMBURSMENTMAST.RID_RETURNDATE RID_DATE,    INS_REIMBURSMENTMAST.RID_RECVDDATE RID_RECVDDATE,    INS_REIMBURSMENTMAST.RID_DUEDATE RID_DUEDATE,    c.cuc_name,    c.cu_code ,    pt.pt_no,    pt.ptc_ptname ,    p.bmc_slno billslno,    p.bm_no billno,    p.bmd_date bildlate,"
            sQury += "                                                  'PBL' bltype,    (NVL(mrn_netamt,0))*-1 amt,    d.doc_name,    NULL admitdate,    NULL dischargedate,    '' admitdoctor  FROM customer c,    pbillmast p,    mretmast m,  "
            sQury += "      doctor d,    patient pt,    INS_REIMBURSMENTMAST "
            sQury += "    WHERE c.cu_code(+)                  =m.cu_code "
            sQury += "    AND m.mrc_cacr                     IN('C','R')  AND NVL(INS_REIMBURSMENTMAST.RIC_CANCEL ,'N')='N' "
            sQury += "    AND p.bmc_slno                      = INS_REIMBURSMENTMAST.RIC_MODULESLNO "
            sQury += "    AND INS_REIMBURSMENTMAST.RIC_STATUS ='Y' AND INS_REIMBURSMENTMAST.pt_no = p.pt_no"
            sQury += "    AND INS_REIMBURSMENTMAST.RID_RETURNDATE      >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
            sQury += "    AND INS_REIMBURSMENTMAST.RID_RETURNDATE      <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
            ' A return is linked to a bill only through mretdetl. The bill's cancel check sits
            ' inside this subquery, so a cancelled bill contributes no return serials.
            sQury += "    AND m.mrc_slno                     IN    (SELECT mrc_slno    FROM mretdetl    WHERE bmc_slno      =p.bmc_slno    AND NVL(p.BMC_CANCEL ,'N')='N') "
            sQury += "    AND NVL(M.MRC_CANCEL ,'N')='N' "
            sQury += "    AND pt.pt_no(+)           = p.pt_no "
            sQury += "    AND p.do_code             = d.do_code "
            If hocode = "Y" Then
                sQury += "   AND p.mh_code    =? "
                _dbCommand.Parameters.AddWithValue("?", Web.HttpContext.Current.Session("HoCode").ToString().Trim())
            End If
            ' The alias rs is needed so that the outer query can name rs.billdate in its ORDER BY.
            sQury += "    ) rs "
            ' Every non-summed column, including the formatted dates, is a grouping key. Rows
            ' differing in any one of them, such as doctor name, are summed separately. The sl
            ' branch number is not a key, so a bill and its refunds merge into one row.
            sQury += "  GROUP BY cuc_name, RIC_SLNO, cu_code ,  pt_no,  ptc_ptname,  billslno,  billno,  TO_CHAR(billdate,'dd/MM/yyyy'),  bltype,  doc_name,  TO_CHAR(admitdate,'dd/MM/yyyy'),"
            sQury += "    TO_CHAR(dischargedate,'dd/MM/yyyy'),  admitdoctor,   RI_NO,   TO_CHAR(RID_DATE,'dd/MM/yyyy') ,  TO_CHAR(RID_RECVDDATE,'dd/MM/yyyy') ,  TO_CHAR(RID_DUEDATE,'dd/MM/yyyy')"
            ' Ordering by MIN of the raw billdate sorts chronologically, while the grouped
            ' dd/MM/yyyy text would sort by day first. Rows with the same date are then ordered by
            ' bill type.
            sQury += "  ORDER BY MIN(rs.billdate),  bltype "

            _dbCommand.CommandText = sQury

            ' DataTable.Load reads all rows and builds the columns from the reader's schema, so
            ' the result's columns follow the outer select list.
            Using dr = _dbCommand.ExecuteReader
                _dtbResult.Load(dr)
            End Using
            ' The connection is closed before returning. The Finally block still disposes both
            ' objects on this path.
            _dbConnection.Close()
            Return _dtbResult

        Catch ex As Exception
            ' Failures are written through AppSettings, with the method, class, message and
            ' request URL. The exception is not rethrown, so callers only see that the result is
            ' Nothing.
            _appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            ' Callers must test for Nothing before using the result as a DataTable.
            Return Nothing
        Finally
            ' The Finally block disposes the command and connection on both the success and the
            ' failure path.
            _dbCommand.Dispose()
            _dbConnection.Dispose()
        End Try

    End Function
#End Region


#End Region


End Class
