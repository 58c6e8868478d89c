' Builds and runs one Oracle report query that lists insurance reimbursement entries received
' between two dates, each with the patient, customer, bill, doctor and a net amount. Ten UNION ALL
' branches each match reimbursement rows to one kind of bill or its refund: receipts, bills,
' outpatient bills, discharge bills and pharmacy bills. An outer GROUP BY sums those amounts per
' bill. A flag read from HOSPITAL decides whether every branch is also limited to the session's
' hospital code, and the parameters for that are bound in the same order as their placeholders.
' The caller gets a DataTable, or Nothing if anything fails.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Reflection
Imports System.Web

Partial Public Class InsuranceDAL

#Region "Insurance - 13 APR 2017"

    ''' <summary>
    ''' Declared without a return type, so it returns Object: a DataTable on success or Nothing
    ''' after a logged failure. fdte and tdte are treated as whole days, from the start of fdte to
    ''' the last second of tdte. The method needs a live HTTP request, because it reads the session
    ''' and the request URL.
    ''' </summary>
    Public Function GetReimbursementStatus(fdte As Date, tdte As Date)
        Dim strSQL As String = ""
        ' The same AppSettings instance supplies the connection string and writes the error log in
        ' the Catch block.
        Dim ErrMsg As New AppSettings
        Dim sqlcmd As New OleDbCommand
        Dim sqlcon As New OleDbConnection
        ' Set on both the success path and the failure path, and returned after Finally has
        ' disposed the command and the connection.
        Dim Status As Object
        Dim dt As New DataTable
        Dim dtDTO As New IndentHospitalSettingsDto
        Dim hocnt As String = ""

        Try
            ' The connection is opened before any SQL is built, because the flag query below has
            ' to run first to decide the shape of the main query.
            sqlcon.ConnectionString = ErrMsg.GetConnectionString()
            sqlcon.Open()
            sqlcmd.Connection = sqlcon
            ' This query runs on the command before any parameter is added, so it executes with
            ' none. Only the first column of the first row returned is used.
            hocnt = "SELECT HOC_CENTRALHOSPITAL FROM HOSPITAL "
            sqlcmd.CommandText = hocnt
            ' ExecuteScalar gives Nothing when HOSPITAL has no rows, and Convert.ToString turns
            ' that, or DBNull, into an empty string. Any value other than "Y" leaves every
            ' hospital-code filter below out of the query.
            Dim hkk As Object = Convert.ToString(sqlcmd.ExecuteScalar())


            ' The outer SELECT reads from the union aliased rs. It formats dates as dd/MM/yyyy
            ' text and reports SUM(Amt) as credit. Because refund branches add negative amounts,
            ' credit is the net figure for the bill. For example, a receipt of 1000 with a refund
            ' of 250 in the same group gives a credit of 750.
            strSQL = "SELECT initcap(cuc_name)cuc_name,  '' ric_slno,RIC_SLNO, RI_NO,TO_CHAR(RID_DATE,'dd/MM/yyyy') RID_DATE, " + _
                     "  TO_CHAR(RID_RECVDDATE,'dd/MM/yyyy') RID_RECVDDATE, TO_CHAR(RID_DUEDATE,'dd/MM/yyyy') RID_DUEDATE, " & _
                     " cu_code , " & _
                     " pt_no, " & _
                     " initcap(ptc_ptname)ptc_ptname, " & _
                     " billslno, "

            strSQL = strSQL + "    billno, " & _
            " TO_CHAR(billdate,'dd/MM/yyyy')billdate, " & _
            " bltype, " & _
            " SUM(Amt)credit, " & _
            " initcap(doc_name)doc_name, "

            strSQL = strSQL + "    TO_CHAR(admitdate,'dd/MM/yyyy') admitdate, " & _
            " TO_CHAR(dischargedate,'dd/MM/yyyy') dischargedate, " & _
            " initcap(admitdoctor)admitdoctor "

            ' Every branch of the union must list the same columns in the same order, because
            ' UNION ALL matches columns by position. Adding or moving a column in one branch means
            ' changing all ten branches.
            strSQL = strSQL + "              FROM"
            ' Branch 1 covers receipts tied to a reimbursement. DISTINCT only collapses identical
            ' rows inside this branch; UNION ALL keeps every row from the other branches. The sl
            ' number tags each branch but is not selected by the outer query.
            strSQL = strSQL + "    ( SELECT DISTINCT 1 sl,INS_REIMBURSMENTMAST.RIC_SLNO, INS_REIMBURSMENTMAST.RI_NO RI_NO, " & _
               "   INS_REIMBURSMENTMAST.RID_DATE RID_DATE, " & _
               "   INS_REIMBURSMENTMAST.RID_RECVDDATE RID_RECVDDATE, " & _
               "   INS_REIMBURSMENTMAST.RID_DUEDATE RID_DUEDATE, " & _
              "  c.cuc_name , " & _
              "   c.cu_code, " & _
              "   p.pt_no, " & _
              "   p.ptc_ptname, " & _
              "   r.rpc_slno billslno, " & _
              "   r.rp_no billno, "

            ' Receipts add their net amount as a positive value. NVL turns a missing amount into
            ' 0, so it cannot make the SUM null.
            strSQL = strSQL + "      rpd_date billdate, " & _
            "   'RPC' bltype, " & _
            "   NVL(rpn_netamt,0) Amt, "

            ' Only the inpatient discharge branches fill admission date, discharge date and
            ' admitting doctor. Every other branch supplies NULL or '' so the column count still
            ' lines up.
            strSQL = strSQL + "      d.doc_name, " & _
            "   NULL admitdate, " & _
            "   NULL dischargedate, " & _
            "   '' admitdoctor " & _
            " FROM receiptmast r, "

            strSQL = strSQL + "      patient p, " & _
            "   customer c, " & _
            "   INS_REIMBURSMENTMAST, "

            ' Derived table of receipt detail lines with their doctor names. Joining it on
            ' rpc_slno yields one row per matching detail line, so a receipt whose lines name
            ' different doctors appears once per doctor.
            strSQL = strSQL + "      (SELECT doc_name, " & _
            "     rpc_slno " & _
            "   FROM doctor, " & _
            "     receiptdetl " & _
            "   WHERE doctor.do_code=receiptdetl.do_code " & _
            "   )d "

            ' Only entries whose cacr flag is 'C' or 'R' are included.
            strSQL = strSQL + "    WHERE r.rpc_cacr                       IN('C','R') "
            ' The (+) marks Oracle's old outer join. A receipt with no matching customer is still
            ' listed, with null customer columns.
            strSQL = strSQL + "    AND c.cu_code(+)                        = r.cu_code AND INS_REIMBURSMENTMAST.pt_no = p.pt_no "

            ' Both date bounds are built as literal text in the form dd/MM/yyyy plus a time, then
            ' parsed by To_Date with a matching mask. With fdte of 1 March and tdte of 31 March,
            ' this keeps received dates from 1 March 00:00:00 through 31 March 23:59:59.
            strSQL = strSQL + "    AND INS_REIMBURSMENTMAST.RID_RECVDDATE      >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
            strSQL = strSQL + "    AND INS_REIMBURSMENTMAST.RID_RECVDDATE      <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"

            ' RIC_MODULESLNO is the link from a reimbursement to the serial number of its source
            ' document. Each branch compares it to a different document's serial number.
            strSQL = strSQL + "    AND INS_REIMBURSMENTMAST.RIC_MODULESLNO = r.rpc_slno "
            ' Only reimbursements with status 'R' count. NVL treats a null cancel flag as 'N', so
            ' rows with no cancel flag set are kept.
            strSQL = strSQL + "    AND INS_REIMBURSMENTMAST.RIC_STATUS     ='R'  AND NVL(INS_REIMBURSMENTMAST.RIC_CANCEL ,'N')='N' "
            strSQL = strSQL + "    AND NVL(R.RPC_CANCEL ,'N')              ='N' "
            strSQL = strSQL + "    AND R.pt_no                             = p.pt_no "
            strSQL = strSQL + "    AND R.rpc_slno                          = d.rpc_slno "

            ' OleDb binds ? placeholders by position and ignores the name passed to AddWithValue.
            ' Each placeholder must therefore be added here in the same order it appears in the
            ' text. When the flag is "Y", all ten branches add one placeholder each, all with the
            ' same value. If HoCode is missing from the session, ToString throws, and the method
            ' ends in the Catch block returning Nothing.
            If hkk = "Y" Then
                strSQL += "   AND r.mh_code =? "
                sqlcmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString().Trim())
            End If

            strSQL = strSQL + "              UNION ALL"
            ' Branch 2 covers refunds against those receipts. It has the same serial number and
            ' the same bltype 'RPC' as the receipt, so when the other grouped columns match, its
            ' negative amount is netted into the receipt's group.
            strSQL = strSQL + "    SELECT 2 sl,INS_REIMBURSMENTMAST.RIC_SLNO,INS_REIMBURSMENTMAST.RI_NO RI_NO, " & _
                "   INS_REIMBURSMENTMAST.RID_DATE RID_DATE, " & _
                "   INS_REIMBURSMENTMAST.RID_RECVDDATE RID_RECVDDATE, " & _
                "   INS_REIMBURSMENTMAST.RID_DUEDATE RID_DUEDATE, " & _
               "   c.cuc_name , " & _
               "   c.cu_code, " & _
               "   p.pt_no, " & _
               "   p.ptc_ptname, " & _
               "   r.rpc_slno billslno, " & _
               "   r.rp_no billno,"

            ' The refund amount is multiplied by -1, so the outer SUM subtracts it from the
            ' receipt it belongs to.
            strSQL = strSQL + "      rpd_date billdate, " & _
            "   'RPC' bltype, " & _
            "   (NVL(RFN_NETAMT,0))*-1 Amt, " & _
            "   d.doc_name,"

            strSQL = strSQL + "      NULL admitdate, " & _
            "   NULL dischargedate, " & _
            "   '' admitdoctor " & _
            " FROM patient p,"

            ' The refund receipt f is joined to the original receipt by rpc_slno. The customer,
            ' doctor and date columns still come from the original receipt r.
            strSQL = strSQL + "      receiptmast r, " & _
            "   INS_REIMBURSMENTMAST, " & _
            "   refundreceiptmast f, " & _
            "   customer c, " & _
            "   (SELECT DISTINCT doc_name,"

            strSQL = strSQL + "        rpc_slno " & _
            "   FROM doctor, " & _
            "     receiptdetl " & _
            "   WHERE doctor.do_code=receiptdetl.do_code " & _
            "   )d"

            ' Here the 'C'/'R' filter is applied to the refund's own flag, not to the receipt's.
            strSQL = strSQL + "    WHERE f.rfc_cacr                       IN('C','R')"

            strSQL = strSQL + "    AND c.cu_code(+)                        = r.cu_code"

            strSQL = strSQL + "    AND INS_REIMBURSMENTMAST.RIC_MODULESLNO = r.rpc_slno"

            strSQL = strSQL + "    AND INS_REIMBURSMENTMAST.RIC_STATUS     ='R' AND INS_REIMBURSMENTMAST.pt_no = p.pt_no "
            strSQL = strSQL + "    AND INS_REIMBURSMENTMAST.RID_RECVDDATE      >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
            strSQL = strSQL + "    AND INS_REIMBURSMENTMAST.RID_RECVDDATE      <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"

            strSQL = strSQL + "    AND r.rpc_slno                          =f.rpc_slno  AND NVL(INS_REIMBURSMENTMAST.RIC_CANCEL ,'N')='N' "
            strSQL = strSQL + "    AND R.pt_no                             = p.pt_no"

            strSQL = strSQL + "    AND R.rpc_slno                          = d.rpc_slno"

            strSQL = strSQL + "    AND NVL(R.RPC_CANCEL ,'N')              ='N'"

            strSQL = strSQL + "    AND NVL(F.rfc_cancel ,'N')              ='N'"

            ' This is the second hospital-code placeholder, filtered on the refund's mh_code
            ' rather than the receipt's.
            If hkk = "Y" Then
                strSQL += "   AND f.mh_code  =? "
                sqlcmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString().Trim())
            End If
            strSQL = strSQL + "    UNION ALL"

            ' Branch 3 covers bills with bltype 'BIL'. It aliases the date column as bildlate.
            ' Only the first branch's names become the union's column names, so the outer query
            ' still sees this value as billdate.
            strSQL = strSQL + "    SELECT 3 sl,INS_REIMBURSMENTMAST.RIC_SLNO,INS_REIMBURSMENTMAST.RI_NO RI_NO, " & _
                "   INS_REIMBURSMENTMAST.RID_DATE RID_DATE, " & _
                "   INS_REIMBURSMENTMAST.RID_RECVDDATE RID_RECVDDATE, " & _
                "   INS_REIMBURSMENTMAST.RID_DUEDATE RID_DUEDATE, " & _
                            "   c.cuc_name , " & _
                            "   c.cu_code, " & _
                            "   p.pt_no, " & _
                            "   p.ptc_ptname, " & _
                            "   b.bmc_slno billslno, " & _
                            "   b.bm_no billno, " & _
                            "   b.bmd_date bildlate,"

            ' The bill's net amount is added as a positive value. In this branch the doctor comes
            ' straight from the bill's do_code rather than from detail lines.
            strSQL = strSQL +
                            "                      'BIL' bltype, " & _
                            "   (NVL(bmn_netamt,0)) amt, " & _
                            "   d.doc_name, " & _
                            "   NULL admitdate, " & _
                            "   NULL dischargedate,"

            strSQL = strSQL +
                            "                      '' admitdoctor " & _
                            " FROM patient p, " & _
                            "   billmast b, " & _
                            "   doctor d, " & _
                            "   customer c, " & _
                            "   INS_REIMBURSMENTMAST"

            ' The 'C'/'R' filter uses the bill's own cacr flag.
            strSQL = strSQL +
                        "    WHERE b.bmc_cacr                   IN('C','R')"
            strSQL = strSQL +
                            "    AND b.bmc_slno                      = INS_REIMBURSMENTMAST.RIC_MODULESLNO"
            strSQL = strSQL +
                            "    AND INS_REIMBURSMENTMAST.RIC_STATUS ='R' AND INS_REIMBURSMENTMAST.pt_no = p.pt_no "
            strSQL = strSQL + "    AND INS_REIMBURSMENTMAST.RID_RECVDDATE      >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
            strSQL = strSQL + "    AND INS_REIMBURSMENTMAST.RID_RECVDDATE      <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"

            strSQL = strSQL +
                        "    AND NVL(B.BMC_CANCEL ,'N')          ='N'  AND NVL(INS_REIMBURSMENTMAST.RIC_CANCEL ,'N')='N' "
            ' The customer is joined as optional, but patient and doctor are inner joins, so a
            ' bill without a matching doctor row is dropped.
            strSQL = strSQL + "    AND c.cu_code(+)                    = b.cu_code"
            strSQL = strSQL + "    AND b.pt_no                         = p.pt_no"
            strSQL = strSQL + "    AND d.do_code                       = b.do_code"

            If hkk = "Y" Then
                strSQL += "   AND b.mh_code    =? "
                sqlcmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString().Trim())
            End If

            strSQL = strSQL + "    UNION ALL"

            ' Branch 4 covers bill refunds. They use the original bill's serial number, number and
            ' date, so they group with the bill in Branch 3.
            strSQL = strSQL + "    SELECT 4 sl,INS_REIMBURSMENTMAST.RIC_SLNO,  INS_REIMBURSMENTMAST.RI_NO RI_NO, " & _
                "   INS_REIMBURSMENTMAST.RID_DATE RID_DATE, " & _
                "   INS_REIMBURSMENTMAST.RID_RECVDDATE RID_RECVDDATE, " & _
                "   INS_REIMBURSMENTMAST.RID_DUEDATE RID_DUEDATE, " & _
                      " c.cuc_name , " & _
                         "   c.cu_code, " & _
                         "   p.pt_no, " & _
                         "   p.ptc_ptname,"
            strSQL = strSQL + "      b.bmc_slno billslno, " & _
               "   b.bm_no billno, " & _
               "   b.bmd_date bildlate, " & _
               "   'BIL' bltype,"

            ' The refund net amount is negated here and subtracted from the bill total by the
            ' outer SUM.
            strSQL = strSQL + "      (NVL(RFN_NETAMT,0))*-1 amt, " & _
            "   d.doc_name, " & _
            "   NULL admitdate, " & _
            "   NULL dischargedate, " & _
            "   '' admitdoctor"

            strSQL = strSQL + "    FROM customer c, " & _
            "   billmast b, " & _
            "   refundbillmast f, " & _
            "   doctor d, " & _
            "   patient p,"

            strSQL = strSQL + "      INS_REIMBURSMENTMAST"

            ' The 'C'/'R' filter here applies to the refund's flag. The refund is tied to its bill
            ' through bmc_slno below.
            strSQL = strSQL + "    WHERE f.rfc_cacr                   IN('C','R')"

            strSQL = strSQL + "    AND b.bmc_slno                      = INS_REIMBURSMENTMAST.RIC_MODULESLNO "
            strSQL = strSQL + "    AND INS_REIMBURSMENTMAST.RIC_STATUS ='R' AND INS_REIMBURSMENTMAST.pt_no = p.pt_no "

            strSQL = strSQL + "    AND INS_REIMBURSMENTMAST.RID_RECVDDATE      >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
            strSQL = strSQL + "    AND INS_REIMBURSMENTMAST.RID_RECVDDATE      <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"

            strSQL = strSQL + "    AND b.bmc_slno                      =f.bmc_slno"
            strSQL = strSQL + "    AND NVL(B.BMC_CANCEL ,'N')          ='N'"
            ' A row appears only if the bill, the refund and the reimbursement are all not
            ' cancelled, treating a null flag as 'N' in each case.
            strSQL = strSQL + "    AND NVL(f.rfc_cancel,'N' )          ='N'  AND NVL(INS_REIMBURSMENTMAST.RIC_CANCEL ,'N')='N' "
            strSQL = strSQL + "    AND c.cu_code(+)                    = b.cu_code"
            strSQL = strSQL + "    AND b.pt_no                         = p.pt_no"
            strSQL = strSQL + "    AND d.do_code                       = b.do_code"

            If hkk = "Y" Then
                strSQL += "   AND b.mh_code    =? "
                sqlcmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString().Trim())
            End If


            strSQL = strSQL + "    UNION ALL "

            ' Branch 5 covers outpatient bills with bltype 'OPC', matched to a reimbursement
            ' through opc_slno.
            strSQL = strSQL + "    SELECT 5 sl,INS_REIMBURSMENTMAST.RIC_SLNO, INS_REIMBURSMENTMAST.RI_NO RI_NO, " & _
                "   INS_REIMBURSMENTMAST.RID_DATE RID_DATE, " & _
                "   INS_REIMBURSMENTMAST.RID_RECVDDATE RID_RECVDDATE, " & _
                "   INS_REIMBURSMENTMAST.RID_DUEDATE RID_DUEDATE, " & _
                 "  c.cuc_name , " & _
                          "   c.cu_code, " & _
                          "   p.pt_no, " & _
                          "   p.ptc_ptname, " & _
                          "   o.opc_slno billslno, " & _
                          "   o.op_no billno, " & _
                          "   o.opd_date bildlate,"

            ' The outpatient bill's net amount is added as a positive value.
            strSQL = strSQL + "                              'OPC' bltype, " & _
            "   (NVL(opn_netamt,0)) amt, " & _
            "   d.doc_name, " & _
            "   NULL admitdate, " & _
            "   NULL dischargedate, " & _
            "   '' admitdoctor "

            strSQL = strSQL + "    FROM customer c, " & _
            "   opbillmast o, " & _
            "   doctor d, " & _
            "   patient p, " & _
            "   INS_REIMBURSMENTMAST "
            ' The optional customer join here is keyed on the outpatient bill's customer code.
            strSQL = strSQL + "    WHERE c.cu_code(+)                  =o.cu_code "
            strSQL = strSQL + "    AND o.opc_cacr                     IN('C','R') "
            strSQL = strSQL + "    AND INS_REIMBURSMENTMAST.RIC_STATUS ='R' AND INS_REIMBURSMENTMAST.pt_no = p.pt_no"
            strSQL = strSQL + "    AND o.opc_slno                      = INS_REIMBURSMENTMAST.RIC_MODULESLNO "


            strSQL = strSQL + "    AND INS_REIMBURSMENTMAST.RID_RECVDDATE      >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
            strSQL = strSQL + "    AND INS_REIMBURSMENTMAST.RID_RECVDDATE      <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"

            strSQL = strSQL + "    AND NVL(O.OPN_CANCEL ,'N')          ='N'  AND NVL(INS_REIMBURSMENTMAST.RIC_CANCEL ,'N')='N' "
            strSQL = strSQL + "    AND o.pt_no                         = p.pt_no "
            strSQL = strSQL + "    AND d.do_code                       = o.do_code "

            If hkk = "Y" Then
                strSQL += "   AND o.mh_code    =? "
                sqlcmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString().Trim())
            End If


            strSQL = strSQL + "    UNION ALL "
            ' Branch 6 covers outpatient bill refunds. They carry the original bill's serial
            ' number and 'OPC' type, so they can net against Branch 5 in the same group.
            strSQL = strSQL + "    SELECT 6 sl,INS_REIMBURSMENTMAST.RIC_SLNO, INS_REIMBURSMENTMAST.RI_NO RI_NO, " & _
                "   INS_REIMBURSMENTMAST.RID_DATE RID_DATE, " & _
                "   INS_REIMBURSMENTMAST.RID_RECVDDATE RID_RECVDDATE, " & _
                "   INS_REIMBURSMENTMAST.RID_DUEDATE RID_DUEDATE, " & _
                   "  c.cuc_name , " & _
                            "   c.cu_code, " & _
                            "   p.pt_no, " & _
                            "   p.ptc_ptname, " & _
                            "   o.opc_slno billslno, " & _
                            "   o.op_no billno,"

            ' The refund's ron_credit, with a missing value treated as 0, is negated so it reduces
            ' the outpatient bill total.
            strSQL = strSQL + "      o.opd_date bildlate, " & _
            "   'OPC' bltype, " & _
            "   (NVL(ron_credit,0))*-1 amt, " & _
            "   d.doc_name, " & _
            "   NULL admitdate, " & _
            "   NULL dischargedate, " & _
            "   '' admitdoctor "

            strSQL = strSQL + "    FROM customer c, " & _
            "   opbillrefundmast f, " & _
            "   opbillmast o, " & _
            "   doctor d, " & _
            "   patient p, " & _
            "   INS_REIMBURSMENTMAST "

            strSQL = strSQL + "    WHERE c.cu_code(+)                  =o.cu_code "
            strSQL = strSQL + "    AND INS_REIMBURSMENTMAST.RIC_STATUS ='R' AND INS_REIMBURSMENTMAST.pt_no = p.pt_no"

            ' The 'C'/'R' filter applies to the refund's own roc_cacr flag.
            strSQL = strSQL + "    AND f.roc_cacr                     IN('C','R') "

            strSQL = strSQL + "    AND o.opc_slno                      = INS_REIMBURSMENTMAST.RIC_MODULESLNO "


            strSQL = strSQL + "    AND INS_REIMBURSMENTMAST.RID_RECVDDATE      >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
            strSQL = strSQL + "    AND INS_REIMBURSMENTMAST.RID_RECVDDATE      <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"

            ' The refund is matched to its outpatient bill by opc_slno.
            strSQL = strSQL + "    AND f.opc_slno                      =o.opc_slno "

            strSQL = strSQL + "    AND NVL(O.OPN_CANCEL ,'N')          ='N' "
            strSQL = strSQL + "    AND NVL(f.roc_cancel,'N')           ='N'  AND NVL(INS_REIMBURSMENTMAST.RIC_CANCEL ,'N')='N' "
            strSQL = strSQL + "    AND o.pt_no                         = p.pt_no "
            strSQL = strSQL + "    AND d.do_code                       = o.do_code "

            If hkk = "Y" Then
                strSQL += "   AND o.mh_code    =? "
                sqlcmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString().Trim())
            End If


            strSQL = strSQL + "    UNION ALL "
            ' Branch 7 covers inpatient discharge bills with bltype 'IPC'. This branch and Branch
            ' 9 are the only ones that fill the admission columns.
            strSQL = strSQL + "    SELECT 7 sl,INS_REIMBURSMENTMAST.RIC_SLNO, INS_REIMBURSMENTMAST.RI_NO RI_NO, " & _
                "   INS_REIMBURSMENTMAST.RID_DATE RID_DATE, " & _
                "   INS_REIMBURSMENTMAST.RID_RECVDDATE RID_RECVDDATE, " & _
                "   INS_REIMBURSMENTMAST.RID_DUEDATE RID_DUEDATE, " & _
                   "  c.cuc_name , " & _
                            "   c.cu_code, " & _
                            "   p.pt_no, " & _
                            "   p.ptc_ptname , " & _
                            "   d.dmc_slno billslno,"

            strSQL = strSQL + "      d.dm_no billno, " & _
              "   d.dmd_date bildlate, "

            strSQL = strSQL + "                                      'IPC' bltype, "

            ' The doctor table is joined twice. The alias dd gives the billing doctor from the
            ' bill's do_code, and ddd gives the admitting doctor from the admission record.
            strSQL = strSQL + "      (NVL(dmn_netamt,0)) amt, " & _
            "   dd.doc_name, " & _
            "   i.ipd_date admitdate, " & _
            "   i.IPD_DISC dischargedate, "

            ' The admitting doctor is found through ipadmiss, which is joined to the discharge
            ' bill by ip_no.
            strSQL = strSQL + "      ddd.doc_name admitdoctor " & _
            " FROM customer c, " & _
            "   disbillmast d, " & _
            "   doctor dd, " & _
            "   doctor ddd, " & _
            "   ipadmiss i, "

            strSQL = strSQL + "      patient p,    INS_REIMBURSMENTMAST "
            ' The reimbursement cancel check sits in this first condition instead of next to the
            ' status check, but it has the same effect.
            strSQL = strSQL + "    WHERE c.cu_code(+)                  =d.cu_code " & _
               " AND NVL(INS_REIMBURSMENTMAST.RIC_CANCEL ,'N')='N' "
            strSQL = strSQL + "    AND d.dmc_cacr                     IN('C','R') "
            strSQL = strSQL + "    AND INS_REIMBURSMENTMAST.RIC_STATUS ='R' AND INS_REIMBURSMENTMAST.pt_no = p.pt_no"
            strSQL = strSQL + "    AND d.DMC_SLNO                      = INS_REIMBURSMENTMAST.RIC_MODULESLNO "

            strSQL = strSQL + "    AND INS_REIMBURSMENTMAST.RID_RECVDDATE      >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
            strSQL = strSQL + "    AND INS_REIMBURSMENTMAST.RID_RECVDDATE      <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"

            strSQL = strSQL + "    AND NVL(D.DMC_CANCEL ,'N')          ='N' "
            strSQL = strSQL + "    AND d.pt_no                         = p.pt_no "
            strSQL = strSQL + "    AND dd.do_code                      = d.do_code "
            ' Both doctor joins are inner joins, so a discharge bill is dropped if its billing
            ' doctor or its admitting doctor is not found.
            strSQL = strSQL + "    AND ddd.do_code                     = i. IPC_ADMITDOCODE "
            strSQL = strSQL + "    AND i.ip_no                         =d.ip_no "

            If hkk = "Y" Then
                strSQL += "   AND d.mh_code    =? "
                sqlcmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString().Trim())
            End If


            strSQL = strSQL + "    UNION ALL "
            ' Branch 9 covers refunds against discharge bills. It is numbered 9 in sl with no
            ' branch numbered 8, and it groups with Branch 7 through the same dmc_slno and 'IPC'
            ' type.
            strSQL = strSQL + "    SELECT 9 sl,INS_REIMBURSMENTMAST.RIC_SLNO,INS_REIMBURSMENTMAST.RI_NO RI_NO, " & _
                 "   INS_REIMBURSMENTMAST.RID_DATE RID_DATE, " & _
                 "   INS_REIMBURSMENTMAST.RID_RECVDDATE RID_RECVDDATE, " & _
                 "   INS_REIMBURSMENTMAST.RID_DUEDATE RID_DUEDATE, " & _
                    "   c.cuc_name , " & _
                             "   c.cu_code, " & _
                             "   p.pt_no,"

            strSQL = strSQL + "      p.ptc_ptname ,    d.dmc_slno billslno, " & _
                "   d.dm_no billno, " & _
                "   d.dmd_date bildlate, "

            ' The refund's rin_credit is negated so the outer SUM reduces the discharge bill
            ' total.
            strSQL = strSQL + "                                          'IPC' bltype, " & _
                "   (NVL(rin_credit,0))*-1 amt, " & _
                "   dd.doc_name, "

            strSQL = strSQL + "      i.ipd_date admitdate, " & _
                "   i.IPD_DISC dischargedate, " & _
                "   ddd.doc_name admitdoctor "

            strSQL = strSQL + "    FROM customer c, " & _
                    "   disbillmast d, " & _
                    "   iprefundmast f, " & _
                    "   doctor dd, "

            strSQL = strSQL + "      ipadmiss i, " & _
                        "   doctor ddd, " & _
                        "   patient p, " & _
                        "   INS_REIMBURSMENTMAST "

            ' Unlike Branch 7, the optional customer here is taken from the refund's cu_code, not
            ' from the bill's. The customer columns are part of the GROUP BY, so a different
            ' customer code places the refund in its own group instead of netting it against the
            ' bill.
            strSQL = strSQL + "    WHERE c.cu_code(+)                  =f.cu_code AND INS_REIMBURSMENTMAST.pt_no = p.pt_no"

            strSQL = strSQL + "    AND d.dmc_cacr                     IN('C','R') "
            strSQL = strSQL + "    AND INS_REIMBURSMENTMAST.RIC_STATUS ='R' "

            strSQL = strSQL + "    AND d.dmc_slno                      = INS_REIMBURSMENTMAST.RIC_MODULESLNO "


            strSQL = strSQL + "    AND INS_REIMBURSMENTMAST.RID_RECVDDATE      >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
            strSQL = strSQL + "    AND INS_REIMBURSMENTMAST.RID_RECVDDATE      <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"

            ' The refund is tied to the discharge bill by dmc_slno. It must be not cancelled, and
            ' so must the bill and the reimbursement.
            strSQL = strSQL + "    AND f.dmc_slno                      =d.dmc_slno "
            strSQL = strSQL + "    AND NVL(D.DMC_CANCEL ,'N')          ='N'  AND NVL(INS_REIMBURSMENTMAST.RIC_CANCEL ,'N')='N' "
            strSQL = strSQL + "    AND NVL(F.RIC_CANCEL ,'N')          ='N' "
            strSQL = strSQL + "    AND d.pt_no                         = p.pt_no "
            strSQL = strSQL + "    AND dd.do_code                      = d.do_code "
            strSQL = strSQL + "    AND ddd.do_code                     = i. IPC_ADMITDOCODE "
            strSQL = strSQL + "    AND i.ip_no                         =d.ip_no "

            If hkk = "Y" Then
                strSQL += "   AND d.mh_code    =? "
                sqlcmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString().Trim())
            End If


            strSQL = strSQL + "    UNION ALL "
            ' Branch 10 covers pharmacy bills with bltype 'PBL'. Here the alias p means the
            ' pharmacy bill and pt means the patient, the reverse of the other branches.
            strSQL = strSQL + "    SELECT 10 sl,INS_REIMBURSMENTMAST.RIC_SLNO, INS_REIMBURSMENTMAST.RI_NO RI_NO, " & _
                  "   INS_REIMBURSMENTMAST.RID_DATE RID_DATE, " & _
                  "   INS_REIMBURSMENTMAST.RID_RECVDDATE RID_RECVDDATE, " & _
                  "   INS_REIMBURSMENTMAST.RID_DUEDATE RID_DUEDATE, " & _
                     "  c.cuc_name , " & _
                              "   c.cu_code, " & _
                              "   pt.pt_no,"
            strSQL = strSQL + "      pt.ptc_ptname , " & _
                    "   p.bmc_slno billslno, " & _
                    "   p.bm_no billno, " & _
                    "   p.bmd_date bildlate, " & _
                    "   'PBL' bltype, "

            ' This branch adds the pharmacy bill's credit column, bmn_credit, rather than its net
            ' amount.
            strSQL = strSQL + "      (NVL(bmn_credit,0)) amt, " & _
                "   d.doc_name, " & _
                "   NULL admitdate,  "
            strSQL = strSQL + "      NULL dischargedate, " & _
                "   '' admitdoctor "


            strSQL = strSQL + "    FROM customer c, " & _
                "   pbillmast p, " & _
                "   doctor d, " & _
                "   patient pt, " & _
                "   INS_REIMBURSMENTMAST "
            ' The reimbursement is tied to the pharmacy bill's patient number, not to the patient
            ' table as in the other branches.
            strSQL = strSQL + "    WHERE c.cu_code(+)                  =p.cu_code "
            strSQL = strSQL + "    AND p.bmc_cacr                     IN('C','R') AND INS_REIMBURSMENTMAST.pt_no = p.pt_no "

            strSQL = strSQL + "    AND p.bmc_slno                      = INS_REIMBURSMENTMAST.RIC_MODULESLNO "
            strSQL = strSQL + "    AND INS_REIMBURSMENTMAST.RIC_STATUS ='R' "


            strSQL = strSQL + "    AND INS_REIMBURSMENTMAST.RID_RECVDDATE      >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
            strSQL = strSQL + "    AND INS_REIMBURSMENTMAST.RID_RECVDDATE      <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"

            strSQL = strSQL + "    AND NVL(p.BMC_CANCEL ,'N')          ='N'  AND NVL(INS_REIMBURSMENTMAST.RIC_CANCEL ,'N')='N' "

            ' The patient join is optional here, so a pharmacy bill with no patient row is still
            ' listed, with a null name. Its doctor join is still an inner join.
            strSQL = strSQL + "    AND pt.pt_no(+)                     = p.pt_no "
            strSQL = strSQL + "    AND p.do_code                       = d.do_code "

            If hkk = "Y" Then
                strSQL += "   AND p.mh_code    =? "
                sqlcmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString().Trim())
            End If


            strSQL = strSQL + "    UNION ALL "
            ' Branch 11 covers medicine returns against pharmacy bills. They carry the pharmacy
            ' bill's serial number and number, so they can net against Branch 10.
            strSQL = strSQL + "    SELECT 11 sl,INS_REIMBURSMENTMAST.RIC_SLNO,INS_REIMBURSMENTMAST.RI_NO RI_NO, " & _
                "   INS_REIMBURSMENTMAST.RID_DATE RID_DATE, " & _
                "   INS_REIMBURSMENTMAST.RID_RECVDDATE RID_RECVDDATE, " & _
                "   INS_REIMBURSMENTMAST.RID_DUEDATE RID_DUEDATE, " & _
                    "   c.cuc_name, " & _
                             "   c.cu_code , " & _
            "   pt.pt_no, " & _
                "   pt.ptc_ptname , " & _
            "   p.bmc_slno billslno, " & _
            "   p.bm_no billno, " & _
            "   p.bmd_date bildlate,"

            ' 'CBL' bltype' replace by  'PBL' ' 07-FEB-2012
            strSQL = strSQL + "                                                  'PBL' bltype, " & _
                "   (NVL(mrn_netamt,0))*-1 amt, " & _
                "   d.doc_name, " & _
                "   NULL admitdate, " & _
                  "   NULL dischargedate, " & _
                "   '' admitdoctor " & _
                " FROM customer c, " & _
                "   pbillmast p, " & _
                "   mretmast m,  "
            strSQL = strSQL + "      doctor d, " & _
                "   patient pt, " & _
                "   INS_REIMBURSMENTMAST "
            ' The optional customer here comes from the return, not from the bill.
            strSQL = strSQL + "    WHERE c.cu_code(+)                  =m.cu_code "
            strSQL = strSQL + "    AND m.mrc_cacr                     IN('C','R') "
            strSQL = strSQL + "    AND p.bmc_slno                      = INS_REIMBURSMENTMAST.RIC_MODULESLNO "

            strSQL = strSQL + "    AND INS_REIMBURSMENTMAST.RIC_STATUS ='R' AND INS_REIMBURSMENTMAST.pt_no = p.pt_no"
            strSQL = strSQL + "    AND INS_REIMBURSMENTMAST.RID_RECVDDATE      >= To_Date('" & Format(fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
            strSQL = strSQL + "    AND INS_REIMBURSMENTMAST.RID_RECVDDATE      <= To_Date('" & Format(tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"

            ' A return is matched to a pharmacy bill only through its detail lines. A return
            ' counts if any of its mretdetl rows points at the bill's bmc_slno and the bill is not
            ' cancelled.
            strSQL = strSQL + "    AND m.mrc_slno                     IN    (SELECT mrc_slno " & _
                    "   FROM mretdetl " & _
                    "   WHERE bmc_slno      =p.bmc_slno " & _
                    "   AND NVL(p.BMC_CANCEL ,'N')='N') "
            strSQL = strSQL + "    AND NVL(M.MRC_CANCEL ,'N')='N'  AND NVL(INS_REIMBURSMENTMAST.RIC_CANCEL ,'N')='N' "
            strSQL = strSQL + "    AND pt.pt_no(+)           = p.pt_no "
            strSQL = strSQL + "    AND p.do_code             = d.do_code "

            If hkk = "Y" Then
                strSQL += "   AND p.mh_code    =? "
                sqlcmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString().Trim())
            End If

            ' This closes the union and names it rs, which is the name the outer GROUP BY and
            ' ORDER BY refer to.
            strSQL = strSQL + "    ) rs "

            ' The date columns are grouped by their TO_CHAR text, so the formatted expressions in
            ' the outer SELECT match the grouping exactly. Rows from the same bill on the same day
            ' fall into one group even if their times differ.
            strSQL = strSQL +
                "  GROUP BY cuc_name, RIC_SLNO, cu_code , " & _
                       " pt_no, " & _
                       " ptc_ptname, " & _
                       " billslno, " & _
                       " billno, " & _
                       " TO_CHAR(billdate,'dd/MM/yyyy'), " & _
                       " bltype, " & _
                       " doc_name, " & _
                       " TO_CHAR(admitdate,'dd/MM/yyyy'),"

            strSQL = strSQL + "    TO_CHAR(dischargedate,'dd/MM/yyyy'), " & _
                " admitdoctor,  " & _
                " RI_NO,  " & _
                " TO_CHAR(RID_DATE,'dd/MM/yyyy') , " & _
                " TO_CHAR(RID_RECVDDATE,'dd/MM/yyyy') , " & _
                " TO_CHAR(RID_DUEDATE,'dd/MM/yyyy')"

            ' Sorting uses MIN of the raw billdate rather than the dd/MM/yyyy text, so groups come
            ' out in date order and not in text order. Rows on the same date are then ordered by
            ' bill type.
            strSQL = strSQL + "  ORDER BY MIN(rs.billdate), " & _
                " bltype "


            ' The command still holds the flag query's text at this point. The full SQL replaces
            ' it here, together with whatever positional parameters were added above.
            sqlcmd.CommandText = strSQL
            ' Load reads every row into the DataTable. The reader is disposed by Using before the
            ' connection is closed.
            Using sdr As OleDbDataReader = sqlcmd.ExecuteReader()
                dt.Load(sdr)
            End Using
            ' On this path the connection is closed explicitly. On the failure path it is closed
            ' by the Dispose call in Finally.
            sqlcon.Close()
            Status = dt
        Catch ex As Exception
            ' The log entry records the method and type names, the exception message and the
            ' request's RawUrl. This depends on HttpContext.Current being available, as the
            ' session lookup above does.
            ErrMsg.SaveTextToFile(String.Concat("Method : ", MethodBase.GetCurrentMethod().DeclaringType.Name, " : ", MethodBase.GetCurrentMethod().Name, " , Exception: ", ex.Message, " Exception Path : ", HttpContext.Current.Request.RawUrl, " - ", MethodBase.GetCurrentMethod().DeclaringType.Name), ex, "", "")
            ' Callers learn of a failure only by receiving Nothing instead of a DataTable.
            Status = Nothing
        Finally
            ' Runs whether or not the query succeeded, releasing the command and the connection.
            sqlcmd.Dispose()
            sqlcon.Dispose()
        End Try
        Return Status
    End Function

#End Region

End Class
