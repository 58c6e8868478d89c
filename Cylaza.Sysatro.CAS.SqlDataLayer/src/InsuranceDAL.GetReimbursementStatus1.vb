' Builds and runs one Oracle-style report query listing insurance reimbursement records with
' status 'C' whose check date lies between two days, each paired with the bill it points to and
' the net credit on that bill. Ten UNION ALL branches each join INS_REIMBURSMENTMAST to one kind
' of bill or refund table through RIC_MODULESLNO. Bill branches give positive amounts and refund
' or return branches give negated ones. The outer query groups by reimbursement, customer, patient
' and bill and sums, so refunds net against their bill. When the session's CentralHospital is "Y",
' every branch also gets an mh_code filter bound to the session's HoCode. The rows load into a
' DataTable; on any exception the error is logged and Nothing is returned.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.SqlClient
Imports System.Web

Imports System.Data.OleDb

Partial Public Class InsuranceDAL

    ''' <summary>
    ''' fdte and tdte are whole-day bounds: only their date parts are used, so fdte is widened to
    ''' 00:00:00 and tdte to 23:59:59. The function has no declared return type, so callers receive
    ''' an Object that is either the loaded DataTable or Nothing after a failure.
    ''' </summary>
    Public Function GetReimbursementStatus1(ByVal fdte As Date, ByVal tdte As Date)
        Dim objAppSettings As New AppSettings
        Dim con As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim dtbl As DataTable
        Dim dto As IndentHospitalSettingsDto
        Dim strSQL = "", strWhere As String = ""

        dtbl = New DataTable
        dto = New IndentHospitalSettingsDto
        Try
            ' The connection is opened before any SQL is built, so a bad connection string fails
            ' at once and goes to the Catch block.
            con.ConnectionString = objAppSettings.GetConnectionString
            con.Open()
            cmd.Connection = con
            ' Read once and tested before each branch's filter. This keeps every "?" placeholder
            ' and its parameter in step: either all ten branches get one, or none do.
            Dim CentralHospital = HttpContext.Current.Session("CentralHospital")
            ' Outer select over the union "rs". Dates are turned into dd/MM/yyyy text and names
            ' are passed through initcap. The result columns take these aliases, not the inner
            ' ones.
            strSQL = "SELECT initcap(cuc_name)cuc_name,  '' ric_slno,RIC_SLNO, RI_NO,TO_CHAR(RID_DATE,'dd/MM/yyyy') RID_DATE,   TO_CHAR(RID_RECVDDATE,'dd/MM/yyyy') RID_RECVDDATE,"
            strSQL += " TO_CHAR(RID_DUEDATE,'dd/MM/yyyy') RID_DUEDATE, " & _
                        " cu_code ,  pt_no,  initcap(ptc_ptname)ptc_ptname,  billslno, "
            ' SUM(Amt) adds each bill's positive amount to its negated refunds. Example: a receipt
            ' of 1000 (branch 1) and a refund of 200 on it (branch 2) share the same grouping
            ' values, so they collapse into one row with credit 800.
            strSQL += "    billno,  TO_CHAR(billdate,'dd/MM/yyyy')billdate,  bltype,  SUM(Amt)credit,  initcap(doc_name)doc_name, "
            strSQL += "    TO_CHAR(admitdate,'dd/MM/yyyy') admitdate,  TO_CHAR(dischargedate,'dd/MM/yyyy') dischargedate,  initcap(admitdoctor)admitdoctor "
            strSQL += "              FROM"
            ' Branch 1: receipts from receiptmast. The "sl" number tells branches apart inside the
            ' union, but it is not grouped on, so rows from different branches can merge in the
            ' outer SUM.
            strSQL += "    ( SELECT DISTINCT 1 sl,INS_REIMBURSMENTMAST.RIC_SLNO, INS_REIMBURSMENTMAST.RI_NO RI_NO,"
            strSQL += "    INS_REIMBURSMENTMAST.RID_CHECKDATE RID_DATE,"
            strSQL += "    INS_REIMBURSMENTMAST.RID_RECVDDATE RID_RECVDDATE,"
            strSQL += "    INS_REIMBURSMENTMAST.RID_DUEDATE RID_DUEDATE," & _
                       "   c.cuc_name ,    c.cu_code,"
            strSQL += "    p.pt_no,"
            strSQL += "    p.ptc_ptname,"
            strSQL += "    r.rpc_slno billslno,"
            strSQL += "    r.rp_no billno, "
            strSQL += "      rpd_date billdate,"
            strSQL += "    'RPC' bltype,"
            ' NVL makes a null net amount count as 0, so it cannot turn the whole group's SUM into
            ' null.
            strSQL += "    NVL(rpn_netamt,0) Amt, "
            strSQL += "      d.doc_name,"
            ' Only the inpatient branches (7 and 9) fill admission data. Every other branch sends
            ' NULLs here, and these stay NULL through the outer TO_CHAR.
            strSQL += "    NULL admitdate,"
            strSQL += "    NULL dischargedate,"
            strSQL += "    '' admitdoctor  FROM receiptmast r, "
            strSQL += "      patient p,"
            strSQL += "    customer c,"
            strSQL += "    INS_REIMBURSMENTMAST, "
            ' Inline view pairing each receipt serial number with the doctor names on its detail
            ' lines. A receipt whose detail lines name several doctors yields one row per doctor,
            ' and the doctor name is part of the outer grouping.
            strSQL += "      (SELECT doc_name,"
            strSQL += "      rpc_slno"
            strSQL += "    FROM doctor,"
            strSQL += "      receiptdetl"
            strSQL += "    WHERE doctor.do_code=receiptdetl.do_code"
            strSQL += "    )d "
            ' Only receipts with a cacr code of 'C' or 'R' are taken. The same rule is applied to
            ' the driving bill or refund table in every branch.
            strSQL += "    WHERE r.rpc_cacr                       IN('C','R') "
            ' The (+) marks an Oracle outer join on customer. A receipt with no matching customer
            ' still appears, with null customer name and code.
            strSQL += "    AND c.cu_code(+)                        = r.cu_code AND INS_REIMBURSMENTMAST.pt_no = p.pt_no "
            ' Format gives dd/MM/yyyy text, which To_Date reads back with the same mask. The fixed
            ' 00:00:00 and 23:59:59 times make both ends of the range inclusive over whole days.
            ' The same bound pair is repeated in every branch.
            strSQL += "    AND INS_REIMBURSMENTMAST.RID_CHECKDATE      >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
            strSQL += "    AND INS_REIMBURSMENTMAST.RID_CHECKDATE      <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
            ' RIC_MODULESLNO is the link from a reimbursement record to the serial number of its
            ' bill. Each branch matches it against a different bill table.
            strSQL += "    AND INS_REIMBURSMENTMAST.RIC_MODULESLNO = r.rpc_slno "
            strSQL += "    AND INS_REIMBURSMENTMAST.RIC_STATUS     ='C' "
            ' NVL(...,'N')='N' treats a null cancel flag as not cancelled. Any other value,
            ' including 'Y', excludes the row.
            strSQL += "    AND NVL(R.RPC_CANCEL ,'N')              ='N'  AND NVL(INS_REIMBURSMENTMAST.RIC_CANCEL ,'N')='N' "
            strSQL += "    AND R.pt_no                             = p.pt_no "
            strSQL += "    AND R.rpc_slno                          = d.rpc_slno "

            ' OleDb placeholders are positional. The filter text and its AddWithValue call are
            ' added together so the nth "?" in the final SQL matches the nth parameter.
            If CentralHospital = "Y" Then
                strSQL += "   AND r.mh_code =? "
                ' If HoCode is missing from the session, calling ToString on Nothing throws. The
                ' Catch block then logs the error and returns Nothing.
                cmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
            End If

            strSQL += "              UNION ALL"
            ' Branch 2: refunds against receipts, from refundreceiptmast joined on rpc_slno.
            ' RFN_NETAMT is negated so the outer SUM takes it off the receipt's credit. The bill
            ' columns come from the receipt, so the refund groups with branch 1's row.
            strSQL += "    SELECT 2 sl,INS_REIMBURSMENTMAST.RIC_SLNO,INS_REIMBURSMENTMAST.RI_NO RI_NO,"
            strSQL += "    INS_REIMBURSMENTMAST.RID_CHECKDATE RID_DATE,"
            strSQL += "    INS_REIMBURSMENTMAST.RID_RECVDDATE RID_RECVDDATE,"
            strSQL += "    INS_REIMBURSMENTMAST.RID_DUEDATE RID_DUEDATE,"
            strSQL += "    c.cuc_name ,"
            strSQL += "    c.cu_code,"
            strSQL += "    p.pt_no,"
            strSQL += "    p.ptc_ptname,"
            strSQL += "    r.rpc_slno billslno,"
            strSQL += "    r.rp_no billno,"
            strSQL += "      rpd_date billdate,"
            strSQL += "    'RPC' bltype,"
            strSQL += "    (NVL(RFN_NETAMT,0))*-1 Amt,"
            strSQL += "    d.doc_name,"
            strSQL += "      NULL admitdate,"
            strSQL += "    NULL dischargedate,"
            strSQL += "    '' admitdoctor  FROM patient p,"
            strSQL += "      receiptmast r,"
            strSQL += "    INS_REIMBURSMENTMAST,"
            strSQL += "    refundreceiptmast f,"
            strSQL += "    customer c,"
            strSQL += "    (SELECT DISTINCT doc_name,"
            strSQL += "        rpc_slno"
            strSQL += "    FROM doctor,"
            strSQL += "      receiptdetl"
            strSQL += "    WHERE doctor.do_code=receiptdetl.do_code"
            strSQL += "    )d"
            ' Here the cacr and cancel tests apply to the refund row f, while the receipt itself
            ' only has to be uncancelled.
            strSQL += "    WHERE f.rfc_cacr                       IN('C','R')"
            strSQL += "    AND c.cu_code(+)                        = r.cu_code"
            strSQL += "    AND INS_REIMBURSMENTMAST.RIC_MODULESLNO = r.rpc_slno"
            strSQL += "    AND INS_REIMBURSMENTMAST.RIC_STATUS     ='C' AND INS_REIMBURSMENTMAST.pt_no = p.pt_no "
            strSQL += "    AND INS_REIMBURSMENTMAST.RID_CHECKDATE      >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
            strSQL += "    AND INS_REIMBURSMENTMAST.RID_CHECKDATE      <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
            strSQL += "    AND r.rpc_slno                          =f.rpc_slno"
            strSQL += "    AND R.pt_no                             = p.pt_no"
            strSQL += "    AND R.rpc_slno                          = d.rpc_slno"
            strSQL += "    AND NVL(R.RPC_CANCEL ,'N')              ='N'  AND NVL(INS_REIMBURSMENTMAST.RIC_CANCEL ,'N')='N' "
            strSQL += "    AND NVL(F.rfc_cancel ,'N')              ='N'"

            If CentralHospital = "Y" Then
                ' The hospital filter is on the refund's own mh_code, not the receipt's.
                strSQL += "   AND f.mh_code  =? "
                cmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
            End If

            strSQL += "    UNION ALL"
            ' Branch 3: bills from billmast, tagged 'BIL'. The doctor table is joined directly
            ' through b.do_code, so each bill yields one doctor.
            strSQL += "    SELECT 3 sl,INS_REIMBURSMENTMAST.RIC_SLNO,INS_REIMBURSMENTMAST.RI_NO RI_NO,"
            strSQL += "    INS_REIMBURSMENTMAST.RID_CHECKDATE RID_DATE,"
            strSQL += "    INS_REIMBURSMENTMAST.RID_RECVDDATE RID_RECVDDATE,"
            strSQL += "    INS_REIMBURSMENTMAST.RID_DUEDATE RID_DUEDATE,"
            strSQL += "    c.cuc_name ,"
            strSQL += "    c.cu_code,"
            strSQL += "    p.pt_no,"
            strSQL += "    p.ptc_ptname,"
            strSQL += "    b.bmc_slno billslno,"
            strSQL += "    b.bm_no billno,"
            ' In a UNION ALL the column names come from the first branch. This alias, and the same
            ' one in later branches, does not change the output column, which is still billdate.
            strSQL += "    b.bmd_date bildlate,"
            strSQL += "                      'BIL' bltype,"
            strSQL += "    (NVL(bmn_netamt,0)) amt,"
            strSQL += "    d.doc_name,"
            strSQL += "    NULL admitdate,"
            strSQL += "    NULL dischargedate,"
            strSQL += "                      '' admitdoctor  FROM patient p,"
            strSQL += "    billmast b,"
            strSQL += "    doctor d,"
            strSQL += "    customer c,"
            strSQL += "    INS_REIMBURSMENTMAST"
            ' A billmast row counts only if its cacr code is 'C' or 'R'. Its reimbursement record
            ' must also have status 'C' and fall inside the date range.
            strSQL += "    WHERE b.bmc_cacr                   IN('C','R')"
            strSQL += "    AND b.bmc_slno                      = INS_REIMBURSMENTMAST.RIC_MODULESLNO"
            strSQL += "    AND INS_REIMBURSMENTMAST.RIC_STATUS ='C' AND INS_REIMBURSMENTMAST.pt_no = p.pt_no "
            strSQL += "    AND INS_REIMBURSMENTMAST.RID_CHECKDATE      >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
            strSQL += "    AND INS_REIMBURSMENTMAST.RID_CHECKDATE      <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
            strSQL += "    AND NVL(B.BMC_CANCEL ,'N')          ='N'  AND NVL(INS_REIMBURSMENTMAST.RIC_CANCEL ,'N')='N' "
            strSQL += "    AND c.cu_code(+)                    = b.cu_code"
            strSQL += "    AND b.pt_no                         = p.pt_no"
            strSQL += "    AND d.do_code                       = b.do_code"

            If CentralHospital = "Y" Then
                strSQL += "   AND b.mh_code    =? "
                cmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
            End If

            strSQL += "    UNION ALL"
            ' Branch 4: refunds on bills from refundbillmast, joined on bmc_slno and negated. The
            ' bill columns come from billmast, so the refund nets into branch 3's group for the
            ' same bill.
            strSQL += "    SELECT 4 sl,INS_REIMBURSMENTMAST.RIC_SLNO,  INS_REIMBURSMENTMAST.RI_NO RI_NO,"
            strSQL += "    INS_REIMBURSMENTMAST.RID_CHECKDATE RID_DATE,"
            strSQL += "    INS_REIMBURSMENTMAST.RID_RECVDDATE RID_RECVDDATE,"
            strSQL += "    INS_REIMBURSMENTMAST.RID_DUEDATE RID_DUEDATE," & _
               "  c.cuc_name ,"
            strSQL += "    c.cu_code,"
            strSQL += "    p.pt_no,"
            strSQL += "    p.ptc_ptname,"
            strSQL += "      b.bmc_slno billslno,"
            strSQL += "    b.bm_no billno,"
            strSQL += "    b.bmd_date bildlate,"
            strSQL += "    'BIL' bltype,"
            strSQL += "      (NVL(RFN_NETAMT,0))*-1 amt,"
            strSQL += "    d.doc_name,"
            strSQL += "    NULL admitdate,"
            strSQL += "    NULL dischargedate,"
            strSQL += "    '' admitdoctor"
            strSQL += "    FROM customer c,"
            strSQL += "    billmast b,"
            strSQL += "    refundbillmast f,"
            strSQL += "    doctor d,"
            strSQL += "    patient p,"
            strSQL += "      INS_REIMBURSMENTMAST"
            strSQL += "    WHERE f.rfc_cacr                   IN('C','R')"
            strSQL += "    AND b.bmc_slno                      = INS_REIMBURSMENTMAST.RIC_MODULESLNO "
            strSQL += "    AND INS_REIMBURSMENTMAST.RIC_STATUS ='C' AND INS_REIMBURSMENTMAST.pt_no = p.pt_no "
            strSQL += "    AND INS_REIMBURSMENTMAST.RID_CHECKDATE      >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
            strSQL += "    AND INS_REIMBURSMENTMAST.RID_CHECKDATE      <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
            strSQL += "    AND b.bmc_slno                      =f.bmc_slno"
            strSQL += "    AND NVL(B.BMC_CANCEL ,'N')          ='N'  AND NVL(INS_REIMBURSMENTMAST.RIC_CANCEL ,'N')='N' "
            ' Both the refund row and the bill must be uncancelled, and the reimbursement record
            ' too.
            strSQL += "    AND NVL(f.rfc_cancel,'N' )          ='N'"
            strSQL += "    AND c.cu_code(+)                    = b.cu_code"
            strSQL += "    AND b.pt_no                         = p.pt_no"
            strSQL += "    AND d.do_code                       = b.do_code"

            If CentralHospital = "Y" Then
                strSQL += "   AND b.mh_code    =? "
                cmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
            End If

            strSQL += "    UNION ALL "
            ' Branch 5: bills from opbillmast, tagged 'OPC', with the positive net amount. Branch
            ' 6 negates its refunds into the same group.
            strSQL += "    SELECT 5 sl,INS_REIMBURSMENTMAST.RIC_SLNO, INS_REIMBURSMENTMAST.RI_NO RI_NO,"
            strSQL += "    INS_REIMBURSMENTMAST.RID_CHECKDATE RID_DATE,"
            strSQL += "    INS_REIMBURSMENTMAST.RID_RECVDDATE RID_RECVDDATE,"
            strSQL += "    INS_REIMBURSMENTMAST.RID_DUEDATE RID_DUEDATE,"
            strSQL += "   c.cuc_name ,"
            strSQL += "    c.cu_code,"
            strSQL += "    p.pt_no,"
            strSQL += "    p.ptc_ptname,"
            strSQL += "    o.opc_slno billslno,"
            strSQL += "    o.op_no billno,"
            strSQL += "    o.opd_date bildlate,"
            strSQL += "                              'OPC' bltype,"
            strSQL += "    (NVL(opn_netamt,0)) amt,"
            strSQL += "    d.doc_name,"
            strSQL += "    NULL admitdate,"
            strSQL += "    NULL dischargedate,"
            strSQL += "    '' admitdoctor "
            strSQL += "    FROM customer c,"
            strSQL += "    opbillmast o,"
            strSQL += "    doctor d,"
            strSQL += "    patient p,"
            strSQL += "    INS_REIMBURSMENTMAST "
            ' Customer is outer joined on the bill's cu_code, so a bill with no customer row is
            ' still reported.
            strSQL += "    WHERE c.cu_code(+)                  =o.cu_code "
            strSQL += "    AND o.opc_cacr                     IN('C','R') "
            ' Unlike most branches, this one applies the reimbursement cancel test here instead of
            ' beside the bill's own cancel flag. Both are still required.
            strSQL += "    AND INS_REIMBURSMENTMAST.RIC_STATUS ='C' AND INS_REIMBURSMENTMAST.pt_no = p.pt_no  AND NVL(INS_REIMBURSMENTMAST.RIC_CANCEL ,'N')='N' "
            strSQL += "    AND o.opc_slno                      = INS_REIMBURSMENTMAST.RIC_MODULESLNO "
            strSQL += "    AND INS_REIMBURSMENTMAST.RID_CHECKDATE      >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
            strSQL += "    AND INS_REIMBURSMENTMAST.RID_CHECKDATE      <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
            strSQL += "    AND NVL(O.OPN_CANCEL ,'N')          ='N' "
            strSQL += "    AND o.pt_no                         = p.pt_no "
            strSQL += "    AND d.do_code                       = o.do_code "

            If CentralHospital = "Y" Then
                strSQL += "   AND o.mh_code    =? "
                cmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
            End If

            strSQL += "    UNION ALL "
            ' Branch 6 covers outpatient refunds joined on opc_slno. ron_credit is negated, so the
            ' outer SUM takes the refund off the bill's credit.
            strSQL += "    SELECT 6 sl,INS_REIMBURSMENTMAST.RIC_SLNO, INS_REIMBURSMENTMAST.RI_NO RI_NO,"
            strSQL += "    INS_REIMBURSMENTMAST.RID_CHECKDATE RID_DATE,"
            strSQL += "    INS_REIMBURSMENTMAST.RID_RECVDDATE RID_RECVDDATE,"
            strSQL += "    INS_REIMBURSMENTMAST.RID_DUEDATE RID_DUEDATE,"
            strSQL += "   c.cuc_name ,"
            strSQL += "    c.cu_code,"
            strSQL += "    p.pt_no,"
            strSQL += "    p.ptc_ptname,"
            strSQL += "    o.opc_slno billslno,"
            strSQL += "    o.op_no billno,"
            strSQL += "      o.opd_date bildlate,"
            strSQL += "    'OPC' bltype,"
            strSQL += "    (NVL(ron_credit,0))*-1 amt,"
            strSQL += "    d.doc_name,"
            strSQL += "    NULL admitdate,"
            strSQL += "    NULL dischargedate,"
            strSQL += "    '' admitdoctor "
            strSQL += "    FROM customer c,"
            ' Refund rows in opbillrefundmast are matched to their bill by opc_slno. The cacr and
            ' cancel tests below are applied to the refund row.
            strSQL += "    opbillrefundmast f,"
            strSQL += "    opbillmast o,"
            strSQL += "    doctor d,"
            strSQL += "    patient p,"
            strSQL += "    INS_REIMBURSMENTMAST "
            strSQL += "    WHERE c.cu_code(+)                  =o.cu_code  AND NVL(INS_REIMBURSMENTMAST.RIC_CANCEL ,'N')='N' "
            strSQL += "    AND INS_REIMBURSMENTMAST.RIC_STATUS ='C' AND INS_REIMBURSMENTMAST.pt_no = p.pt_no"
            strSQL += "    AND f.roc_cacr                     IN('C','R') "
            strSQL += "    AND o.opc_slno                      = INS_REIMBURSMENTMAST.RIC_MODULESLNO "
            strSQL += "    AND INS_REIMBURSMENTMAST.RID_CHECKDATE      >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
            strSQL += "    AND INS_REIMBURSMENTMAST.RID_CHECKDATE      <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
            strSQL += "    AND f.opc_slno                      =o.opc_slno "
            strSQL += "    AND NVL(O.OPN_CANCEL ,'N')          ='N' "
            strSQL += "    AND NVL(f.roc_cancel,'N')           ='N' "
            strSQL += "    AND o.pt_no                         = p.pt_no "
            strSQL += "    AND d.do_code                       = o.do_code "

            If CentralHospital = "Y" Then
                strSQL += "   AND o.mh_code    =? "
                cmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
            End If

            strSQL += "    UNION ALL "
            ' Branch 7: bills from disbillmast, tagged 'IPC'. This branch and branch 9 are the
            ' only ones that fill admission date, discharge date and admitting doctor, all from
            ' ipadmiss.
            strSQL += "    SELECT 7 sl,INS_REIMBURSMENTMAST.RIC_SLNO, INS_REIMBURSMENTMAST.RI_NO RI_NO,"
            strSQL += "    INS_REIMBURSMENTMAST.RID_CHECKDATE RID_DATE,"
            strSQL += "    INS_REIMBURSMENTMAST.RID_RECVDDATE RID_RECVDDATE,"
            strSQL += "    INS_REIMBURSMENTMAST.RID_DUEDATE RID_DUEDATE,"
            strSQL += "   c.cuc_name ,"
            strSQL += "    c.cu_code,"
            strSQL += "    p.pt_no,"
            strSQL += "    p.ptc_ptname ,"
            strSQL += "    d.dmc_slno billslno,"
            strSQL += "      d.dm_no billno,"
            strSQL += "    d.dmd_date bildlate, "
            strSQL += "                                      'IPC' bltype, "
            strSQL += "      (NVL(dmn_netamt,0)) amt,"
            strSQL += "    dd.doc_name,"
            ' The admission dates come from ipadmiss through the bill's ip_no. A bill without a
            ' matching admission row is left out, because this join is not an outer join.
            strSQL += "    i.ipd_date admitdate,"
            strSQL += "    i.IPD_DISC dischargedate, "
            strSQL += "      ddd.doc_name admitdoctor  FROM customer c,"
            strSQL += "    disbillmast d,"
            strSQL += "    doctor dd,"
            ' The doctor table appears twice: dd is the bill's doctor and ddd is the admitting
            ' doctor found through IPC_ADMITDOCODE. Both are inner joins, so a missing doctor on
            ' either side drops the row.
            strSQL += "    doctor ddd,"
            strSQL += "    ipadmiss i, "
            strSQL += "      patient p,"
            strSQL += "    INS_REIMBURSMENTMAST "
            strSQL += "    WHERE c.cu_code(+)                  =d.cu_code "
            strSQL += "    AND d.dmc_cacr                     IN('C','R') "
            strSQL += "    AND INS_REIMBURSMENTMAST.RIC_STATUS ='C' AND INS_REIMBURSMENTMAST.pt_no = p.pt_no"
            strSQL += "    AND d.DMC_SLNO                      = INS_REIMBURSMENTMAST.RIC_MODULESLNO "
            strSQL += "    AND INS_REIMBURSMENTMAST.RID_CHECKDATE      >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
            strSQL += "    AND INS_REIMBURSMENTMAST.RID_CHECKDATE      <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
            strSQL += "    AND NVL(D.DMC_CANCEL ,'N')          ='N'  AND NVL(INS_REIMBURSMENTMAST.RIC_CANCEL ,'N')='N' "
            strSQL += "    AND d.pt_no                         = p.pt_no "
            strSQL += "    AND dd.do_code                      = d.do_code "
            strSQL += "    AND ddd.do_code                     = i. IPC_ADMITDOCODE "
            strSQL += "    AND i.ip_no                         =d.ip_no "

            If CentralHospital = "Y" Then
                strSQL += "   AND d.mh_code    =? "
                cmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
            End If

            strSQL += "    UNION ALL "
            ' Branch 9: refunds from iprefundmast matched on dmc_slno, with rin_credit negated.
            ' The bill and admission columns repeat branch 7's, so each refund nets into that
            ' bill's group.
            strSQL += "    SELECT 9 sl,INS_REIMBURSMENTMAST.RIC_SLNO,INS_REIMBURSMENTMAST.RI_NO RI_NO,"
            strSQL += "    INS_REIMBURSMENTMAST.RID_CHECKDATE RID_DATE,"
            strSQL += "    INS_REIMBURSMENTMAST.RID_RECVDDATE RID_RECVDDATE,"
            strSQL += "    INS_REIMBURSMENTMAST.RID_DUEDATE RID_DUEDATE,"
            strSQL += "    c.cuc_name ,"
            strSQL += "    c.cu_code,"
            strSQL += "    p.pt_no,"
            strSQL += "      p.ptc_ptname ,"
            strSQL += "    d.dmc_slno billslno,"
            strSQL += "    d.dm_no billno,"
            strSQL += "    d.dmd_date bildlate, "
            strSQL += "                                          'IPC' bltype,"
            strSQL += "    (NVL(rin_credit,0))*-1 amt,"
            strSQL += "    dd.doc_name, "
            strSQL += "      i.ipd_date admitdate,"
            strSQL += "    i.IPD_DISC dischargedate,"
            strSQL += "    ddd.doc_name admitdoctor "
            strSQL += "    FROM customer c,"
            strSQL += "    disbillmast d,"
            strSQL += "    iprefundmast f,"
            strSQL += "    doctor dd, "
            strSQL += "      ipadmiss i,"
            strSQL += "    doctor ddd,"
            strSQL += "    patient p,"
            strSQL += "    INS_REIMBURSMENTMAST "
            ' In this branch the customer is outer joined on the refund's cu_code rather than the
            ' bill's. The customer columns in the grouping then come from the refund row.
            strSQL += "    WHERE c.cu_code(+)                  =f.cu_code AND INS_REIMBURSMENTMAST.pt_no = p.pt_no"
            strSQL += "    AND d.dmc_cacr                     IN('C','R') "
            strSQL += "    AND INS_REIMBURSMENTMAST.RIC_STATUS ='C' "
            strSQL += "    AND d.dmc_slno                      = INS_REIMBURSMENTMAST.RIC_MODULESLNO "
            strSQL += "    AND INS_REIMBURSMENTMAST.RID_CHECKDATE      >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
            strSQL += "    AND INS_REIMBURSMENTMAST.RID_CHECKDATE      <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
            strSQL += "    AND f.dmc_slno                      =d.dmc_slno "
            strSQL += "    AND NVL(D.DMC_CANCEL ,'N')          ='N'  AND NVL(INS_REIMBURSMENTMAST.RIC_CANCEL ,'N')='N' "
            ' The cancel flag checked on the refund row here is its RIC_CANCEL column, together
            ' with the bill's DMC_CANCEL and the reimbursement's own flag.
            strSQL += "    AND NVL(F.RIC_CANCEL ,'N')          ='N' "
            strSQL += "    AND d.pt_no                         = p.pt_no "
            strSQL += "    AND dd.do_code                      = d.do_code "
            strSQL += "    AND ddd.do_code                     = i. IPC_ADMITDOCODE "
            strSQL += "    AND i.ip_no                         =d.ip_no "

            If CentralHospital = "Y" Then
                strSQL += "   AND d.mh_code    =? "
                cmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
            End If

            strSQL += "    UNION ALL "
            ' Branch 10: bills from pbillmast, tagged 'PBL'. The amount comes from bmn_credit, not
            ' from a net-amount column as in the other bill branches.
            strSQL += "    SELECT 10 sl,INS_REIMBURSMENTMAST.RIC_SLNO, INS_REIMBURSMENTMAST.RI_NO RI_NO,"
            strSQL += "    INS_REIMBURSMENTMAST.RID_CHECKDATE RID_DATE,"
            strSQL += "    INS_REIMBURSMENTMAST.RID_RECVDDATE RID_RECVDDATE,"
            strSQL += "    INS_REIMBURSMENTMAST.RID_DUEDATE RID_DUEDATE,"
            strSQL += "   c.cuc_name ,"
            strSQL += "    c.cu_code,"
            strSQL += "    pt.pt_no,"
            strSQL += "      pt.ptc_ptname ,"
            strSQL += "    p.bmc_slno billslno,"
            strSQL += "    p.bm_no billno,"
            strSQL += "    p.bmd_date bildlate,"
            strSQL += "    'PBL' bltype, "
            strSQL += "      (NVL(bmn_credit,0)) amt,"
            strSQL += "    d.doc_name,"
            strSQL += "    NULL admitdate,  "
            strSQL += "      NULL dischargedate,"
            strSQL += "    '' admitdoctor "
            strSQL += "    FROM customer c,"
            strSQL += "    pbillmast p,"
            strSQL += "    doctor d,"
            strSQL += "    patient pt,"
            strSQL += "    INS_REIMBURSMENTMAST "
            strSQL += "    WHERE c.cu_code(+)                  =p.cu_code "
            ' Reimbursements are matched to the bill's pt_no here. The patient table itself is
            ' outer joined below, so the patient name can be null while the row is still kept.
            strSQL += "    AND p.bmc_cacr                     IN('C','R') AND INS_REIMBURSMENTMAST.pt_no = p.pt_no "
            strSQL += "    AND p.bmc_slno                      = INS_REIMBURSMENTMAST.RIC_MODULESLNO "
            strSQL += "    AND INS_REIMBURSMENTMAST.RIC_STATUS ='C'  AND NVL(INS_REIMBURSMENTMAST.RIC_CANCEL ,'N')='N' "
            strSQL += "    AND INS_REIMBURSMENTMAST.RID_CHECKDATE      >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
            strSQL += "    AND INS_REIMBURSMENTMAST.RID_CHECKDATE      <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
            strSQL += "    AND NVL(p.BMC_CANCEL ,'N')          ='N' "
            strSQL += "    AND pt.pt_no(+)                     = p.pt_no "
            strSQL += "    AND p.do_code                       = d.do_code "

            If CentralHospital = "Y" Then
                strSQL += "   AND p.mh_code    =? "
                cmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
            End If

            strSQL += "    UNION ALL "
            ' Branch 11: returns against pbillmast bills, from mretmast, with mrn_netamt negated.
            ' The bill columns are taken from pbillmast so the return nets into branch 10's group.
            strSQL += "    SELECT 11 sl,INS_REIMBURSMENTMAST.RIC_SLNO,INS_REIMBURSMENTMAST.RI_NO RI_NO,"
            strSQL += "    INS_REIMBURSMENTMAST.RID_CHECKDATE RID_DATE,"
            strSQL += "    INS_REIMBURSMENTMAST.RID_RECVDDATE RID_RECVDDATE,"
            strSQL += "    INS_REIMBURSMENTMAST.RID_DUEDATE RID_DUEDATE,"
            strSQL += "    c.cuc_name,"
            strSQL += "    c.cu_code ,"
            strSQL += "    pt.pt_no,"
            strSQL += "    pt.ptc_ptname ,"
            strSQL += "    p.bmc_slno billslno,"
            strSQL += "    p.bm_no billno,"
            strSQL += "    p.bmd_date bildlate,"
            strSQL += "                                                  'PBL' bltype,"
            strSQL += "    (NVL(mrn_netamt,0))*-1 amt,"
            strSQL += "    d.doc_name,"
            strSQL += "    NULL admitdate,"
            strSQL += "    NULL dischargedate,"
            strSQL += "    '' admitdoctor  FROM customer c,"
            strSQL += "    pbillmast p,"
            strSQL += "    mretmast m,  "
            strSQL += "      doctor d,"
            strSQL += "    patient pt,"
            strSQL += "    INS_REIMBURSMENTMAST "
            ' The customer is outer joined on the return's cu_code.
            strSQL += "    WHERE c.cu_code(+)                  =m.cu_code "
            strSQL += "    AND m.mrc_cacr                     IN('C','R') "
            strSQL += "    AND p.bmc_slno                      = INS_REIMBURSMENTMAST.RIC_MODULESLNO "
            strSQL += "    AND INS_REIMBURSMENTMAST.RIC_STATUS ='C' AND INS_REIMBURSMENTMAST.pt_no = p.pt_no"
            strSQL += "    AND INS_REIMBURSMENTMAST.RID_CHECKDATE      >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
            strSQL += "    AND INS_REIMBURSMENTMAST.RID_CHECKDATE      <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
            ' A return is linked to a bill only through mretdetl lines that carry the bill's
            ' bmc_slno. Because the bill's cancel test sits inside this subquery, a cancelled bill
            ' gives an empty list and no return rows.
            strSQL += "    AND m.mrc_slno                     IN"
            strSQL += "    (SELECT mrc_slno"
            strSQL += "    FROM mretdetl"
            strSQL += "    WHERE bmc_slno      =p.bmc_slno"
            strSQL += "    AND NVL(p.BMC_CANCEL ,'N')='N') "
            strSQL += "    AND NVL(M.MRC_CANCEL ,'N')='N'  AND NVL(INS_REIMBURSMENTMAST.RIC_CANCEL ,'N')='N' "
            strSQL += "    AND pt.pt_no(+)           = p.pt_no "
            strSQL += "    AND p.do_code             = d.do_code "

            If CentralHospital = "Y" Then
                strSQL += "   AND p.mh_code    =? "
                cmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
            End If

            ' Closes the union. Every branch must keep the same column count and order, because
            ' UNION ALL matches columns by position.
            strSQL += "    ) rs "
            ' The grouping repeats the outer select's TO_CHAR expressions exactly, which Oracle
            ' requires for non-aggregated select items. Dates are grouped by day text, so times on
            ' the same day fall into one group.
            strSQL += "  GROUP BY cuc_name, RIC_SLNO, cu_code ,"
            strSQL += "  pt_no,"
            strSQL += "  ptc_ptname,"
            strSQL += "  billslno,"
            strSQL += "  billno,"
            strSQL += "  TO_CHAR(billdate,'dd/MM/yyyy'),"
            strSQL += "  bltype,"
            strSQL += "  doc_name,"
            strSQL += "  TO_CHAR(admitdate,'dd/MM/yyyy'),"
            strSQL += "    TO_CHAR(dischargedate,'dd/MM/yyyy'),"
            strSQL += "  admitdoctor, "
            strSQL += "  RI_NO, "
            strSQL += "  TO_CHAR(RID_DATE,'dd/MM/yyyy') ,"
            strSQL += "  TO_CHAR(RID_RECVDDATE,'dd/MM/yyyy') ,"
            strSQL += "  TO_CHAR(RID_DUEDATE,'dd/MM/yyyy')"
            ' Sorting on MIN of the raw date rather than its dd/MM/yyyy text keeps the order
            ' chronological. Text order would sort by day of month first. bltype breaks ties.
            strSQL += "  ORDER BY MIN(rs.billdate), "
            strSQL += " bltype "

            cmd.CommandText = strSQL
            ' The Using block disposes the reader after Load has read every row into the table.
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dtbl.Load(dr)
            End Using
            con.Close()

            Return dtbl
        Catch ex As Exception
            ' Logs the class and method name, the exception message and the current request's raw
            ' URL. The exception itself is not rethrown.
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers must check for Nothing, because every failure, from opening the connection
            ' to loading rows, ends here.
            Return Nothing
        Finally
            ' Runs on both the success and failure paths. Disposing the connection also closes it
            ' when the Catch path skipped the Close call.
            cmd.Dispose()
            con.Dispose()
        End Try

    End Function

End Class
