' Builds and runs one Oracle query that lists credit bills, receipts and their refunds or returns
' for a date range, one row per bill, with customer, patient, doctor and admission details. The
' SQL text is built by concatenation as a derived table of UNION ALL branches. Each branch covers
' one billing source: a document table or its refund or return table. An outer SELECT groups the
' branch rows per bill and keeps the largest amount. Mode decides which date column bounds the
' range and whether bills already in INS_REIMBURSMENTMAST are excluded or required. The optional
' filters and the session's central-hospital setting add the same conditions to every branch; the
' result is loaded into a DataTable, and any failure is logged and returns Nothing.
Imports System.Reflection
Imports System.Data.OleDb
Imports Cylaza.CAS.Core
Imports System.Data.OracleClient
Imports System.Web
Partial Public Class InsuranceDAL
    
#Region "All Bill Pending For IND"

    
    ''' <summary>
    ''' Fdte and Tdte bound whole days inclusively. With Mode "Y" they apply to the reimbursement
    ''' date RID_DATE; otherwise they apply to each branch's own document, refund or return date.
    ''' Mode "All" drops bills already in INS_REIMBURSMENTMAST with the same type, "Y" keeps only
    ''' bills present there, and any other value applies neither. Empty pt_no, pt_name, bill_no and
    ''' bill_serilno add no condition. bill_type "SEL" adds no type filter; any other value, the
    ''' empty default included, is compared with each row's type code.
    ''' </summary>
    Public Function GetBillDetailsInd(ByVal Fdte As Date, ByVal Tdte As Date, Optional ByVal pt_no As String = "", Optional ByVal pt_name As String = "", Optional ByVal bill_no As String = "", Optional ByVal bill_serilno As String = "", Optional ByVal bill_type As String = "", Optional ByVal Mode As String = "All") As System.Data.DataTable
        ' Supplies the connection string and the error-log writer used in the Catch block.
        Dim objAppSettings As New AppSettings
        ' Connection and command are created before the Try so the Finally block can dispose them
        ' on every path, including when Open throws.
        Dim oledbcon As New OleDb.OleDbConnection
        Dim oledbcmd As New OleDb.OleDbCommand

        ' Filled straight from the reader: an empty table means the query ran and matched nothing,
        ' while Nothing is returned only on failure.
        Dim dt As New DataTable
        Dim ds As New DataSet
        Try
            oledbcon.ConnectionString = objAppSettings.GetConnectionString

            ' The connection stays open only for the single ExecuteReader call below.
            oledbcon.Open()
            oledbcmd.Connection = oledbcon
            Dim strdt As String
            ' Read once as an Object. When it equals "Y", every branch is limited to the code in
            ' Session("HoCode"). A missing session value is Nothing, which VB compares as unequal
            ' to "Y", so no hospital filter is added.
            Dim cnx = HttpContext.Current.Session("CentralHospital")

            ' Each single quote is doubled so the value stays inside the quoted SQL literal it is
            ' pasted into; a bill number A'1 becomes A''1 in the text and Oracle reads it back as
            ' A'1.
            pt_no = Replace(pt_no, "'", "''")
            bill_no = Replace(bill_no, "'", "''")
            bill_serilno = Replace(bill_serilno, "'", "''")
            ' bill_type is escaped as well because it is embedded in the outer DECODE literal;
            ' pt_name is not escaped here but has its quotes removed where it is used.
            bill_type = Replace(bill_type, "'", "''")

            ' ric_slno is an empty literal, which Oracle treats as NULL, so the result has this
            ' column but it carries no value.
            strdt = "SELECT initcap(cuc_name)cuc_name,'' ric_slno, "
            strdt = strdt & "  cu_code ,   "

            ' The derived table gets the alias INN only when Mode is "All", where the union is
            ' closed. The prefixes chosen here, in GROUP BY and in ORDER BY must follow the same
            ' Mode test; an INN prefix without the alias fails in Oracle as an invalid identifier.
            If Mode = "All" Then
                strdt = strdt & "  INN.pt_no, "
                strdt = strdt & "  INN.bltype, "
                strdt = strdt & "  INN.billslno, "
            Else
                strdt = strdt & "  pt_no, "
                ' Listing billslno before bltype here only changes the column order of the result,
                ' which dt.Load takes as given.
                strdt = strdt & "  billslno, "
                strdt = strdt & "  bltype, "

            End If

            ' initcap only changes letter case for display; grouping below uses the raw
            ' ptc_ptname, so two spellings that differ only in case stay separate rows.
            strdt = strdt & "   initcap(ptc_ptname)ptc_ptname, "
            strdt = strdt & "  billno, "
            ' billdate is returned as dd/MM/yyyy text, and bldate keeps the truncated date so that
            ' sorting is chronological. Sorting the text would put 02/01 of a later year before
            ' 10/12 of an earlier one.
            strdt = strdt & "  TO_CHAR(billdate,'dd/MM/yyyy')billdate, "
            strdt = strdt & "  trunc(billdate) bldate, "
            ' Every column except Amt is grouped, so all branch rows of one bill collapse into one
            ' row and credit is the largest of their amounts. For a receipt with net 500 and a
            ' refund of 200, branch 1 gives 500 and branch 2 gives -200; credit is then 500, not
            ' 300.
            strdt = strdt & "  max(Amt)credit, "
            strdt = strdt & "  initcap(doc_name)doc_name, "
            ' Only the IPC branches fill admission date, discharge date and admitting doctor. The
            ' other branches put NULL or an empty literal in these positions so that every branch
            ' has the same column list.
            strdt = strdt & "     TO_CHAR(admitdate,'dd/MM/yyyy') admitdate,"
            strdt = strdt & " TO_CHAR(dischargedate,'dd/MM/yyyy') dischargedate,"
            strdt = strdt & " initcap(admitdoctor)admitdoctor ,SAC_ALIAS "
            strdt = strdt & "FROM "
            ' Each branch tags its rows with an sl number, but the outer query neither selects nor
            ' groups sl, so it does not keep branches apart. UNION ALL keeps duplicates between
            ' branches, and the outer GROUP BY merges them. This first branch lists receipts,
            ' typed RPC, with their net amount.
            strdt = strdt & "  ( SELECT DISTINCT 1 sl, "
            strdt = strdt & "    c.cuc_name , "
            strdt = strdt & "    c.cu_code, "
            strdt = strdt & "    p.pt_no, "
            strdt = strdt & "    p.ptc_ptname, "
            strdt = strdt & "    r.rpc_slno billslno, "
            strdt = strdt & "    r.rp_no billno, "
            ' The receipt date becomes billdate; the refund branch below reuses the same date, so
            ' both rows of one receipt fall in the same group.
            strdt = strdt & "    rpd_date billdate, "
            strdt = strdt & "    'RPC' bltype, "
            strdt = strdt & "    NVL(rpn_netamt,0) Amt, "
            strdt = strdt & "    d.doc_name, "
            strdt = strdt & " null admitdate,"
            strdt = strdt & " null dischargedate,"
            strdt = strdt & "  '' admitdoctor,  G.SAC_ALIAS"
            strdt = strdt & "  FROM receiptmast r, salutation G, "
            strdt = strdt & "    patient p, "
            strdt = strdt & "    customer c, "
            ' Inline view that pairs every receipt detail line with its doctor's name. A receipt
            ' whose lines name two doctors yields two rows with different doc_name, which stay
            ' separate after grouping. DISTINCT removes repeats when several lines share a doctor.
            strdt = strdt & "    (SELECT doc_name, "
            strdt = strdt & "      rpc_slno "
            strdt = strdt & "    FROM doctor, "
            strdt = strdt & "      receiptdetl "
            strdt = strdt & "    WHERE doctor.do_code=receiptdetl.do_code "
            strdt = strdt & "    )d "

            ' In Mode "Y" the reimbursement table joins through the WHERE conditions below.
            ' Several reimbursement rows for one bill multiply the branch rows; DISTINCT or the
            ' outer grouping merges them because no IR column is selected.
            If Mode = "Y" Then
                strdt = strdt & "   , INS_REIMBURSMENTMAST IR "
            End If

            ' Only receipts whose rpc_cacr flag is C or R are taken; every branch applies the same
            ' flag test to its own driving table.
            strdt = strdt & "  WHERE r.rpc_cacr         IN('C','R') "
            ' Oracle (+) outer join: a receipt without a matching customer is still listed, with
            ' cuc_name and cu_code NULL.
            strdt = strdt & "  AND c.cu_code(+)          = r.cu_code "
            strdt = strdt & "  AND p.SA_CODE=G.SA_CODE "
            If Mode = "Y" Then
                strdt = strdt & " AND IR.RIC_moduleslno= r.rpc_slno "
                ' The range runs from 00:00:00 of Fdte to 23:59:59 of Tdte, so both end days are
                ' included whole; with Fdte equal to Tdte the query covers that one day. Any time
                ' part of the Date arguments is dropped by the dd/MM/yyyy format.
                strdt = strdt & "  AND IR.RID_DATE             >= To_Date('" & Format(Fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                strdt = strdt & "  AND IR.RID_DATE           <= To_Date('" & Format(Tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                strdt = strdt & "  AND IR.RIC_BILLTYPE            = 'RPC' "
            Else
                ' Outside Mode "Y" the receipt date itself must lie in the range.
                strdt = strdt & "  AND rpd_date             >= To_Date('" & Format(Fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                strdt = strdt & "  AND rpd_date             <= To_Date('" & Format(Tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            End If
            ' Each optional filter is repeated in every branch on that branch's own columns,
            ' because the tables are only visible inside their branch. A filter is skipped when
            ' its argument is empty.
            If bill_no <> "" Then
                strdt = strdt & "  and r.rp_no = '" & bill_no & "' "
            End If
            If bill_serilno <> "" Then
                strdt = strdt & "  and r.rpc_slno = '" & bill_serilno & "' "
            End If
            If pt_no <> "" Then
                strdt = strdt & " and  p.pt_no = '" & pt_no & "' "
            End If
            If pt_name <> "" Then
                ' The name is trimmed, upper-cased and stripped of quotes, then matched as a
                ' substring, so "ab'c " searches for %ABC%. Oracle LIKE compares case-sensitively,
                ' so only names stored in capitals match.
                strdt = strdt & " and  p.ptc_ptname LIKE '%" & pt_name.Trim.ToUpper.Replace("'", "") & "%' "
            End If
            ' A NULL cancel flag counts as not cancelled; only rows whose flag holds a value other
            ' than N are dropped.
            strdt = strdt & "  AND NVL(R.RPC_CANCEL ,'N')='N' "
            strdt = strdt & "  AND R.pt_no               = p.pt_no "
            strdt = strdt & "  AND R.rpc_slno            = d.rpc_slno "
            ' The hospital code from the session is trimmed and placed in a one-element IN list.
            If cnx = "Y" Then
                strdt = strdt & " and r.mh_code in ('" & HttpContext.Current.Session("HoCode").ToString().Trim() & "') "
            End If

            ' This branch lists refunds against receipts, typed RPC, with the refund amount
            ' negated. Bill number, serial and billdate come from the original receipt, so a
            ' refund made in the range appears under the receipt's own date.
            strdt = strdt & "  UNION ALL "
            strdt = strdt & "  SELECT DISTINCT 2 sl, "
            strdt = strdt & "    c.cuc_name , "
            strdt = strdt & "    c.cu_code, "
            strdt = strdt & "    p.pt_no, "
            strdt = strdt & "    p.ptc_ptname, "
            strdt = strdt & "    r.rpc_slno billslno, "
            strdt = strdt & "    r.rp_no billno, "
            strdt = strdt & "    rpd_date billdate, "
            strdt = strdt & "    'RPC' bltype, "
            ' Negated so that, when the receipt row of the same bill is also present, the outer
            ' max keeps the receipt amount.
            strdt = strdt & "    (NVL(RFN_NETAMT,0))*-1 Amt, "
            strdt = strdt & "    d.doc_name, "
            strdt = strdt & " null admitdate,"
            strdt = strdt & " null dischargedate,"
            strdt = strdt & "  '' admitdoctor,  G.SAC_ALIAS"
            strdt = strdt & "  FROM patient p,salutation G ,"
            strdt = strdt & "    receiptmast r, "
            strdt = strdt & "    refundreceiptmast f, "
            strdt = strdt & "    customer c, "
            strdt = strdt & "    (SELECT doc_name, "
            strdt = strdt & "      rpc_slno "
            strdt = strdt & "    FROM doctor, "
            strdt = strdt & "      receiptdetl "
            strdt = strdt & "    WHERE doctor.do_code=receiptdetl.do_code "
            strdt = strdt & "    )d "

            If Mode = "Y" Then
                strdt = strdt & "   , INS_REIMBURSMENTMAST IR "
            End If

            ' The flag and date tests use the refund row f, while the bill number, serial and
            ' patient filters stay on the receipt r.
            strdt = strdt & "  WHERE f.rfc_cacr         IN('C','R') "
            strdt = strdt & "  AND c.cu_code(+)          = r.cu_code "
            strdt = strdt & "  AND p.SA_CODE=G.SA_CODE "

            If Mode = "Y" Then
                strdt = strdt & " AND IR.RIC_moduleslno= r.rpc_slno "
                strdt = strdt & "  AND IR.RID_DATE             >= To_Date('" & Format(Fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                strdt = strdt & "  AND IR.RID_DATE           <= To_Date('" & Format(Tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                strdt = strdt & "  AND IR.RIC_BILLTYPE            = 'RPC' "
            Else
                ' Outside Mode "Y" the refund date, not the receipt date, must lie in the range,
                ' so an older receipt refunded within the range is listed.
                strdt = strdt & "  AND f.rfd_date             >= To_Date('" & Format(Fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                strdt = strdt & "  AND f.rfd_date             <= To_Date('" & Format(Tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            End If
            If bill_no <> "" Then
                strdt = strdt & "  and r.rp_no = '" & bill_no & "' "
            End If
            If bill_serilno <> "" Then
                strdt = strdt & "  and r.rpc_slno = '" & bill_serilno & "' "
            End If
            If pt_no <> "" Then
                strdt = strdt & " and  p.pt_no = '" & pt_no & "' "
            End If
            If pt_name <> "" Then
                strdt = strdt & " and  p.ptc_ptname LIKE '%" & pt_name.Trim.ToUpper.Replace("'", "") & "%' "
            End If
            ' The refund is tied to its receipt by serial, and both must be uncancelled for the
            ' row to appear.
            strdt = strdt & "  AND r.rpc_slno            =f.rpc_slno "
            strdt = strdt & "  AND R.pt_no               = p.pt_no "
            strdt = strdt & "  AND R.rpc_slno            = d.rpc_slno "
            strdt = strdt & "  AND NVL(R.RPC_CANCEL ,'N')='N' "
            strdt = strdt & "  AND NVL(F.rfc_cancel ,'N')='N' "
            If cnx = "Y" Then
                ' In this branch the hospital test uses the refund's mh_code rather than the
                ' receipt's.
                strdt = strdt & " and f.mh_code in ('" & HttpContext.Current.Session("HoCode").ToString().Trim() & "') "
            End If

            ' This branch lists bills from billmast, typed BIL, with their net amount. The bill's
            ' doctor is joined directly rather than through detail lines.
            strdt = strdt & "  UNION ALL "
            strdt = strdt & "  SELECT 3 sl, "
            strdt = strdt & "    c.cuc_name , "
            strdt = strdt & "    c.cu_code,  "
            strdt = strdt & "    p.pt_no, "
            strdt = strdt & "    p.ptc_ptname, "
            strdt = strdt & "    b.bmc_slno billslno, "
            strdt = strdt & "    b.bm_no billno, "
            ' The alias differs from billdate, but UNION ALL takes its column names from the first
            ' branch, so the outer query still sees this value as billdate; the same holds for
            ' every later branch.
            strdt = strdt & "    b.bmd_date bildlate, "
            strdt = strdt & "    'BIL' bltype, "
            strdt = strdt & "    (NVL(bmn_netamt,0)) amt, "
            strdt = strdt & "    d.doc_name, "
            strdt = strdt & " null admitdate,"
            strdt = strdt & " null dischargedate,"
            strdt = strdt & "  '' admitdoctor,  G.SAC_ALIAS"
            strdt = strdt & "  FROM patient p,salutation G, "
            strdt = strdt & "    billmast b, "
            strdt = strdt & "    doctor d, "
            strdt = strdt & "    customer c "
            If Mode = "Y" Then
                strdt = strdt & "   , INS_REIMBURSMENTMAST IR "
            End If
            strdt = strdt & "  WHERE b.bmc_cacr         IN('C','R') "


            If Mode = "Y" Then
                ' The reimbursement row is matched on both serial and type, so a BIL serial equal
                ' to an RPC serial does not pick up the other bill's reimbursement.
                strdt = strdt & " AND IR.RIC_moduleslno= b.bmc_slno "
                strdt = strdt & "  AND IR.RIC_BILLTYPE            = 'BIL' "
                strdt = strdt & "  AND IR.RID_DATE             >= To_Date('" & Format(Fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                strdt = strdt & "  AND IR.RID_DATE           <= To_Date('" & Format(Tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "

            Else
                strdt = strdt & "  AND bmd_date             >= To_Date('" & Format(Fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                strdt = strdt & "  AND bmd_date             <= To_Date('" & Format(Tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            End If
            If bill_no <> "" Then
                strdt = strdt & "  and b.bm_no = '" & bill_no & "' "
            End If
            If bill_serilno <> "" Then
                strdt = strdt & "  and b.bmc_slno = '" & bill_serilno & "' "
            End If
            If pt_no <> "" Then
                strdt = strdt & " and  p.pt_no = '" & pt_no & "' "
            End If
            If pt_name <> "" Then
                strdt = strdt & " and  p.ptc_ptname LIKE '%" & pt_name.Trim.ToUpper.Replace("'", "") & "%' "
            End If
            strdt = strdt & "  AND NVL(B.BMC_CANCEL ,'N')='N' "
            strdt = strdt & "  AND c.cu_code(+)          = b.cu_code "
            strdt = strdt & "  AND b.pt_no               = p.pt_no "
            strdt = strdt & "  AND p.SA_CODE=G.SA_CODE "
            strdt = strdt & "  AND d.do_code             = b.do_code "
            If cnx = "Y" Then
                strdt = strdt & " and b.mh_code in ('" & HttpContext.Current.Session("HoCode").ToString().Trim() & "') "
            End If

            ' This branch lists refunds against bills, typed BIL, with the refund amount negated.
            ' Rows carry the bill's serial and date and are filtered by the refund date rfd_date.
            strdt = strdt & "  UNION ALL "
            strdt = strdt & "  SELECT 4 sl, "
            strdt = strdt & "    c.cuc_name , "
            strdt = strdt & "    c.cu_code, "
            strdt = strdt & "    p.pt_no, "
            strdt = strdt & "    p.ptc_ptname, "
            strdt = strdt & "    b.bmc_slno billslno, "
            strdt = strdt & "    b.bm_no billno, "
            strdt = strdt & "    b.bmd_date bildlate, "
            strdt = strdt & "    'BIL' bltype, "
            strdt = strdt & "    (NVL(RFN_NETAMT,0))*-1 amt, "
            strdt = strdt & "    d.doc_name, "
            strdt = strdt & " null admitdate,"
            strdt = strdt & " null dischargedate,"
            strdt = strdt & "  '' admitdoctor,  G.SAC_ALIAS"
            strdt = strdt & "  FROM customer c, "
            strdt = strdt & "    billmast b, "
            strdt = strdt & "    refundbillmast f, "
            strdt = strdt & "    doctor d, salutation G,  "
            strdt = strdt & "    patient p "

            If Mode = "Y" Then
                strdt = strdt & "   , INS_REIMBURSMENTMAST IR "
            End If

            strdt = strdt & "  WHERE f.rfc_cacr         IN('C','R') "
            If Mode = "Y" Then
                strdt = strdt & " AND IR.RIC_moduleslno= b.bmc_slno "
                strdt = strdt & "  AND IR.RIC_BILLTYPE            = 'BIL' "
                strdt = strdt & "  AND IR.RID_DATE             >= To_Date('" & Format(Fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                strdt = strdt & "  AND IR.RID_DATE           <= To_Date('" & Format(Tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            Else
                strdt = strdt & "  AND rfd_date             >= To_Date('" & Format(Fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                strdt = strdt & "  AND rfd_date             <= To_Date('" & Format(Tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            End If
            If bill_no <> "" Then
                strdt = strdt & "  and b.bm_no = '" & bill_no & "' "
            End If
            If bill_serilno <> "" Then
                strdt = strdt & "  and b.bmc_slno = '" & bill_serilno & "' "
            End If
            If pt_no <> "" Then
                strdt = strdt & " and  p.pt_no = '" & pt_no & "' "
            End If
            If pt_name <> "" Then
                strdt = strdt & " and  p.ptc_ptname LIKE '%" & pt_name.Trim.ToUpper.Replace("'", "") & "%' "
            End If
            ' The refund is tied to the bill by bill serial, and both must be uncancelled.
            strdt = strdt & "  AND b.bmc_slno            =f.bmc_slno "
            strdt = strdt & "  AND NVL(B.BMC_CANCEL ,'N')='N' "
            strdt = strdt & "  AND NVL(f.rfc_cancel,'N' )='N' "
            strdt = strdt & "  AND c.cu_code(+)          = b.cu_code "
            strdt = strdt & "  AND p.SA_CODE=G.SA_CODE "
            strdt = strdt & "  AND b.pt_no               = p.pt_no "
            strdt = strdt & "  AND d.do_code             = b.do_code "
            If cnx = "Y" Then
                strdt = strdt & " and b.mh_code in ('" & HttpContext.Current.Session("HoCode").ToString().Trim() & "') "
            End If

            ' This branch lists outpatient bills from opbillmast, typed OPC, with their net
            ' amount.
            strdt = strdt & "  UNION ALL "
            strdt = strdt & "  SELECT 5 sl, "
            strdt = strdt & "    c.cuc_name , "
            strdt = strdt & "    c.cu_code,  "
            strdt = strdt & "    p.pt_no, "
            strdt = strdt & "    p.ptc_ptname, "
            strdt = strdt & "    o.opc_slno billslno, "
            strdt = strdt & "    o.op_no billno, "
            strdt = strdt & "    o.opd_date bildlate, "
            strdt = strdt & "    'OPC' bltype, "
            strdt = strdt & "    (NVL(opn_netamt,0)) amt, "
            strdt = strdt & "    d.doc_name, "
            strdt = strdt & " null admitdate,"
            strdt = strdt & " null dischargedate,"
            strdt = strdt & "  '' admitdoctor,  G.SAC_ALIAS"
            strdt = strdt & "  FROM customer c,salutation G, "
            strdt = strdt & "    opbillmast o, "
            strdt = strdt & "    doctor d, "
            strdt = strdt & "    patient p "

            If Mode = "Y" Then
                strdt = strdt & "   , INS_REIMBURSMENTMAST IR "
            End If

            strdt = strdt & "  WHERE c.cu_code(+)        =o.cu_code "
            strdt = strdt & "  AND p.SA_CODE= G.SA_CODE"
            strdt = strdt & "  AND o.opc_cacr           IN('C','R') "
            If Mode = "Y" Then
                strdt = strdt & " AND IR.RIC_moduleslno= o.opc_slno "
                strdt = strdt & "  AND IR.RIC_BILLTYPE            = 'OPC' "
                strdt = strdt & "  AND IR.RID_DATE             >= To_Date('" & Format(Fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                strdt = strdt & "  AND IR.RID_DATE           <= To_Date('" & Format(Tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            Else
                strdt = strdt & "  AND opd_date             >= To_Date('" & Format(Fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                strdt = strdt & "  AND opd_date             <= To_Date('" & Format(Tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            End If
            If bill_no <> "" Then
                strdt = strdt & "  and o.op_no = '" & bill_no & "' "
            End If
            If bill_serilno <> "" Then
                strdt = strdt & "  and o.opc_slno = '" & bill_serilno & "' "
            End If
            If pt_no <> "" Then
                strdt = strdt & " and  p.pt_no = '" & pt_no & "' "
            End If
            If pt_name <> "" Then
                strdt = strdt & " and  p.ptc_ptname LIKE '%" & pt_name.Trim.ToUpper.Replace("'", "") & "%' "
            End If
            strdt = strdt & "  AND NVL(O.OPN_CANCEL ,'N')='N' "
            strdt = strdt & "  AND o.pt_no               = p.pt_no "
            strdt = strdt & "  AND d.do_code             = o.do_code "
            If cnx = "Y" Then
                strdt = strdt & " and o.mh_code in ('" & HttpContext.Current.Session("HoCode").ToString().Trim() & "') "
            End If

            ' This branch lists outpatient bill refunds, typed OPC. ron_credit is taken as it
            ' stands, without negation, so in the outer max it competes with the bill's net amount
            ' as a positive value.
            strdt = strdt & "  UNION ALL "
            strdt = strdt & "  SELECT 6 sl, "
            strdt = strdt & "    c.cuc_name , "
            strdt = strdt & "    c.cu_code, "
            strdt = strdt & "    p.pt_no, "
            strdt = strdt & "    p.ptc_ptname, "
            strdt = strdt & "    o.opc_slno billslno, "
            strdt = strdt & "    o.op_no billno, "
            strdt = strdt & "    o.opd_date bildlate, "
            strdt = strdt & "    'OPC' bltype, "
            strdt = strdt & "    (NVL(ron_credit,0)) amt, "
            strdt = strdt & "    d.doc_name, "
            strdt = strdt & " null admitdate,"
            strdt = strdt & " null dischargedate,"
            strdt = strdt & "  '' admitdoctor,  G.SAC_ALIAS"
            strdt = strdt & "  FROM customer c, "
            strdt = strdt & "    opbillrefundmast f, "
            strdt = strdt & "    opbillmast o, "
            strdt = strdt & "    doctor d,salutation G, "
            strdt = strdt & "    patient p "
            If Mode = "Y" Then
                strdt = strdt & "   , INS_REIMBURSMENTMAST IR "
            End If
            strdt = strdt & "  WHERE c.cu_code(+)        =o.cu_code "
            strdt = strdt & "  AND f.roc_cacr           IN('C','R') "
            strdt = strdt & "  AND p.SA_CODE= G.SA_CODE"
            If Mode = "Y" Then
                strdt = strdt & " AND IR.RIC_moduleslno= o.opc_slno "
                strdt = strdt & "  AND IR.RIC_BILLTYPE            = 'OPC' "
                strdt = strdt & "  AND IR.RID_DATE             >= To_Date('" & Format(Fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                strdt = strdt & "  AND IR.RID_DATE           <= To_Date('" & Format(Tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            Else
                ' Outside Mode "Y" the refund date rod_date bounds the range, while the row shows
                ' the bill's number and date.
                strdt = strdt & "  AND rod_date             >= To_Date('" & Format(Fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                strdt = strdt & "  AND rod_date             <= To_Date('" & Format(Tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            End If
            If bill_no <> "" Then
                strdt = strdt & "  and o.op_no = '" & bill_no & "' "
            End If
            If bill_serilno <> "" Then
                strdt = strdt & "  and o.opc_slno = '" & bill_serilno & "' "
            End If
            If pt_no <> "" Then
                strdt = strdt & " and  p.pt_no = '" & pt_no & "' "
            End If
            If pt_name <> "" Then
                strdt = strdt & " and  p.ptc_ptname LIKE '%" & pt_name.Trim.ToUpper.Replace("'", "") & "%' "
            End If
            ' A bill with several uncancelled refunds in the range yields one row per refund;
            ' grouping merges them and keeps the largest amount.
            strdt = strdt & "  AND f.opc_slno            =o.opc_slno "
            strdt = strdt & "  AND NVL(O.OPN_CANCEL ,'N')='N' "
            strdt = strdt & "  AND NVL(f.roc_cancel,'N') ='N' "
            strdt = strdt & "  AND o.pt_no               = p.pt_no "
            strdt = strdt & "  AND d.do_code             = o.do_code "
            If cnx = "Y" Then
                strdt = strdt & " and o.mh_code in ('" & HttpContext.Current.Session("HoCode").ToString().Trim() & "') "
            End If

            ' This branch lists discharge bills from disbillmast, typed IPC; it and branch 9 are
            ' the only ones that fill the admission details. doctor is joined twice: dd gives the
            ' bill's doctor and ddd the admitting doctor of the ipadmiss row.
            strdt = strdt & "  UNION ALL "
            strdt = strdt & "  SELECT 7 sl, "
            strdt = strdt & "    c.cuc_name , "
            strdt = strdt & "    c.cu_code, "
            strdt = strdt & "    p.pt_no, "
            strdt = strdt & "    p.ptc_ptname , "
            strdt = strdt & "    d.dmc_slno billslno, "
            strdt = strdt & "    d.dm_no billno, "
            strdt = strdt & "    d.dmd_date bildlate, "
            strdt = strdt & "    'IPC' bltype, "
            strdt = strdt & "    (NVL(dmn_netamt,0)) amt, "
            strdt = strdt & "    dd.doc_name, "
            strdt = strdt & " i.ipd_date admitdate,"
            strdt = strdt & " i.IPD_DISC dischargedate,"
            strdt = strdt & "    ddd.doc_name admitdoctor,  G.SAC_ALIAS"
            strdt = strdt & "  FROM customer c, "
            strdt = strdt & "    disbillmast d, "
            strdt = strdt & "    doctor dd, "
            strdt = strdt & "     doctor ddd,"
            strdt = strdt & " ipadmiss i,salutation G, "
            strdt = strdt & "    patient p "
            If Mode = "Y" Then
                strdt = strdt & "   , INS_REIMBURSMENTMAST IR "
            End If
            strdt = strdt & "  WHERE c.cu_code(+)        =d.cu_code "
            ' The flag test is on the discharge bill itself; the admission row adds no flag or
            ' cancel condition.
            strdt = strdt & "  AND d.dmc_cacr           IN('C','R') "
            strdt = strdt & "  AND p.SA_CODE=G.SA_CODE "
            If Mode = "Y" Then
                strdt = strdt & " AND IR.RIC_moduleslno= d.dmc_slno "
                strdt = strdt & "  AND IR.RIC_BILLTYPE            = 'IPC' "
                strdt = strdt & "  AND IR.RID_DATE             >= To_Date('" & Format(Fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                strdt = strdt & "  AND IR.RID_DATE           <= To_Date('" & Format(Tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            Else
                strdt = strdt & "  AND d.dmd_date             >= To_Date('" & Format(Fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                strdt = strdt & "  AND d.dmd_date             <= To_Date('" & Format(Tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            End If
            If bill_no <> "" Then
                strdt = strdt & "  and d.dm_no = '" & bill_no & "' "
            End If
            If bill_serilno <> "" Then
                strdt = strdt & "  and d.dmc_slno = '" & bill_serilno & "' "
            End If
            If pt_no <> "" Then
                strdt = strdt & " and  p.pt_no = '" & pt_no & "' "
            End If
            If pt_name <> "" Then
                strdt = strdt & " and  p.ptc_ptname LIKE '%" & pt_name.Trim.ToUpper.Replace("'", "") & "%' "
            End If
            strdt = strdt & "  AND NVL(D.DMC_CANCEL ,'N')='N' "
            strdt = strdt & "  AND d.pt_no               = p.pt_no "
            strdt = strdt & "  AND dd.do_code            = d.do_code "
            ' The admission row and the admitting doctor are inner joins, so a discharge bill
            ' whose ip_no has no ipadmiss row, or whose admitting doctor code has no doctor row,
            ' is not listed.
            strdt = strdt & "   and ddd.do_code = i. IPC_ADMITDOCODE "
            strdt = strdt & "  and i.ip_no=d.ip_no "
            If cnx = "Y" Then
                strdt = strdt & " and d.mh_code in ('" & HttpContext.Current.Session("HoCode").ToString().Trim() & "') "
            End If

            ' This branch lists refunds against discharge bills from iprefundmast, typed IPC, with
            ' rin_credit taken as it stands.
            strdt = strdt & "  UNION ALL "
            strdt = strdt & "  SELECT 9 sl, "
            strdt = strdt & "    c.cuc_name , "
            strdt = strdt & "    c.cu_code,  "
            strdt = strdt & "    p.pt_no, "
            strdt = strdt & "    p.ptc_ptname , "
            strdt = strdt & "    d.dmc_slno billslno, "
            strdt = strdt & "    d.dm_no billno, "
            strdt = strdt & "    d.dmd_date bildlate, "
            strdt = strdt & "    'IPC' bltype, "
            strdt = strdt & "    (NVL(rin_credit,0)) amt, "
            strdt = strdt & "    dd.doc_name, "
            strdt = strdt & "    i.ipd_date admitdate, "
            strdt = strdt & "   i.IPD_DISC dischargedate, "
            strdt = strdt & "       ddd.doc_name admitdoctor,  G.SAC_ALIAS "
            strdt = strdt & "  FROM customer c, "
            strdt = strdt & "    disbillmast d, "
            strdt = strdt & "    iprefundmast f, "
            strdt = strdt & "    doctor dd, "
            strdt = strdt & "    ipadmiss i,salutation G, "
            strdt = strdt & "     doctor ddd,"
            strdt = strdt & "    patient p "
            If Mode = "Y" Then
                strdt = strdt & "   , INS_REIMBURSMENTMAST IR "
            End If
            ' The customer is matched through the refund's cu_code rather than the bill's.
            strdt = strdt & "  WHERE c.cu_code(+)        =f.cu_code "
            strdt = strdt & "  AND d.dmc_cacr           IN('C','R') "
            strdt = strdt & "  AND p.SA_CODE= G.SA_CODE "
            If Mode = "Y" Then
                strdt = strdt & " AND IR.RIC_moduleslno= d.dmc_slno "
                strdt = strdt & "  AND IR.RIC_BILLTYPE            = 'IPC' "
                strdt = strdt & "  AND IR.RID_DATE             >= To_Date('" & Format(Fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                strdt = strdt & "  AND IR.RID_DATE           <= To_Date('" & Format(Tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            Else
                ' Outside Mode "Y" the refund date rid_date bounds the range.
                strdt = strdt & "  AND f.rid_date             >= To_Date('" & Format(Fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                strdt = strdt & "  AND f.rid_date             <= To_Date('" & Format(Tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            End If
            If bill_no <> "" Then
                strdt = strdt & "  and d.dm_no = '" & bill_no & "' "
            End If
            If bill_serilno <> "" Then
                strdt = strdt & "  and d.dmc_slno = '" & bill_serilno & "' "
            End If
            If pt_no <> "" Then
                strdt = strdt & " and  p.pt_no = '" & pt_no & "' "
            End If
            If pt_name <> "" Then
                strdt = strdt & " and  p.ptc_ptname LIKE '%" & pt_name.Trim.ToUpper.Replace("'", "") & "%' "
            End If
            strdt = strdt & "  AND f.dmc_slno            =d.dmc_slno "
            strdt = strdt & "  AND NVL(D.DMC_CANCEL ,'N')='N' "
            strdt = strdt & "  AND NVL(F.RIC_CANCEL ,'N')='N' "
            strdt = strdt & "  AND d.pt_no               = p.pt_no "
            strdt = strdt & "  AND dd.do_code            = d.do_code "
            strdt = strdt & "   and ddd.do_code = i. IPC_ADMITDOCODE "
            strdt = strdt & "  and i.ip_no=d.ip_no "
            If cnx = "Y" Then
                strdt = strdt & " and d.mh_code in ('" & HttpContext.Current.Session("HoCode").ToString().Trim() & "') "
            End If

            ' This branch lists bills from pbillmast, typed PBL, with the amount from bmn_credit.
            ' The patient table is aliased pt here because p already names the bill.
            strdt = strdt & "  UNION ALL "
            strdt = strdt & "  SELECT 10 sl, "
            strdt = strdt & "    c.cuc_name , "
            strdt = strdt & "    c.cu_code,  "
            strdt = strdt & "    pt.pt_no, "
            strdt = strdt & "    pt.ptc_ptname , "
            strdt = strdt & "    p.bmc_slno billslno, "
            strdt = strdt & "    p.bm_no billno, "
            strdt = strdt & "    p.bmd_date bildlate, "
            strdt = strdt & "    'PBL' bltype, "
            strdt = strdt & "    (NVL(bmn_credit,0)) amt, "
            strdt = strdt & "    d.doc_name, "
            strdt = strdt & " null admitdate,"
            strdt = strdt & " null dischargedate,"
            strdt = strdt & "  '' admitdoctor,  G.SAC_ALIAS"
            strdt = strdt & "  FROM customer c,salutation G, "
            strdt = strdt & "    pbillmast p, "
            strdt = strdt & "    doctor d, "
            strdt = strdt & "    patient pt "
            If Mode = "Y" Then
                strdt = strdt & "   , INS_REIMBURSMENTMAST IR "
            End If
            strdt = strdt & "  WHERE c.cu_code(+)        =p.cu_code "
            strdt = strdt & "  AND p.bmc_cacr           IN('C','R') "
            strdt = strdt & "  AND pt.SA_CODE=G.SA_CODE "
            If Mode = "Y" Then
                ' In Mode "Y" this PBL branch and the next one both match reimbursement rows
                ' recorded under type PBL for the bill's serial.
                strdt = strdt & " AND IR.RIC_moduleslno= p.bmc_slno "
                strdt = strdt & "  AND IR.RIC_BILLTYPE            = 'PBL' "
                strdt = strdt & "  AND IR.RID_DATE             >= To_Date('" & Format(Fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                strdt = strdt & "  AND IR.RID_DATE           <= To_Date('" & Format(Tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            Else
                strdt = strdt & "  AND bmd_date             >= To_Date('" & Format(Fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                strdt = strdt & "  AND bmd_date             <= To_Date('" & Format(Tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            End If
            If bill_no <> "" Then
                strdt = strdt & "  and p.bm_no = '" & bill_no & "' "
            End If
            If bill_serilno <> "" Then
                strdt = strdt & "  and p.bmc_slno = '" & bill_serilno & "' "
            End If
            If pt_no <> "" Then
                ' The patient-number filter is applied to the bill's own pt_no column, which is
                ' tied to the patient further down.
                strdt = strdt & " and  p.pt_no = '" & pt_no & "' "
            End If
            If pt_name <> "" Then
                strdt = strdt & " and pt.ptc_ptname LIKE '%" & pt_name.Trim.ToUpper.Replace("'", "") & "%' "
            End If
            strdt = strdt & "  AND NVL(p.BMC_CANCEL ,'N')='N' "
            strdt = strdt & "  AND pt.pt_no(+)           = p.pt_no "
            strdt = strdt & "  AND p.do_code             = d.do_code "
            If cnx = "Y" Then
                strdt = strdt & " and p.mh_code in ('" & HttpContext.Current.Session("HoCode").ToString().Trim() & "') "
            End If

            ' This branch lists returns against PBL bills from mretmast, typed PBL, using the
            ' return's net amount under the bill's serial and date. The customer comes from the
            ' return row.
            strdt = strdt & "  UNION ALL "
            strdt = strdt & "  SELECT 11 sl, "
            strdt = strdt & "    c.cuc_name, "
            strdt = strdt & "    c.cu_code ,"
            strdt = strdt & "    pt.pt_no, "
            strdt = strdt & "    pt.ptc_ptname , "
            strdt = strdt & "    p.bmc_slno billslno, "
            strdt = strdt & "    p.bm_no billno, "
            strdt = strdt & "    p.bmd_date bildlate, "
            strdt = strdt & "    'PBL' bltype, "
            strdt = strdt & "    (NVL(mrn_netamt,0)) amt, "
            strdt = strdt & "    d.doc_name, "
            strdt = strdt & " null admitdate,"
            strdt = strdt & " null dischargedate,"
            strdt = strdt & "  '' admitdoctor,G.SAC_ALIAS "
            strdt = strdt & "  FROM customer c,salutation G, "
            strdt = strdt & "    pbillmast p, "
            strdt = strdt & "    mretmast m, "
            strdt = strdt & "    doctor d, "
            strdt = strdt & "    patient pt "
            If Mode = "Y" Then
                strdt = strdt & "   , INS_REIMBURSMENTMAST IR "
            End If
            strdt = strdt & "  WHERE c.cu_code(+) =m.cu_code "
            strdt = strdt & "  AND m.mrc_cacr    IN('C','R') "
            strdt = strdt & "  AND pt.SA_CODE=G.SA_CODE "
            If Mode = "Y" Then
                strdt = strdt & " AND IR.RIC_moduleslno= p.bmc_slno "
                strdt = strdt & "  AND IR.RIC_BILLTYPE            = 'PBL' "
                strdt = strdt & "  AND IR.RID_DATE             >= To_Date('" & Format(Fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                strdt = strdt & "  AND IR.RID_DATE           <= To_Date('" & Format(Tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            Else
                ' Outside Mode "Y" the return date mrd_date bounds the range.
                strdt = strdt & "  AND mrd_date             >= To_Date('" & Format(Fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                strdt = strdt & "  AND mrd_date             <= To_Date('" & Format(Tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            End If
            If bill_no <> "" Then
                strdt = strdt & "  and p.bm_no = '" & bill_no & "' "
            End If
            If bill_serilno <> "" Then
                strdt = strdt & "  and p.bmc_slno = '" & bill_serilno & "' "
            End If
            If pt_no <> "" Then
                strdt = strdt & " and  p.pt_no = '" & pt_no & "' "
            End If
            If pt_name <> "" Then
                strdt = strdt & " and pt.ptc_ptname LIKE '%" & pt_name.Trim.ToUpper.Replace("'", "") & "%' "
            End If
            ' A return belongs to a bill when any of its mretdetl lines carries that bill's
            ' serial, and the bill's cancel test is inside this subquery. Every pair of bill and
            ' linked return that passes the filters yields one row.
            strdt = strdt & "  AND m.mrc_slno    IN "
            strdt = strdt & "    (SELECT mrc_slno "
            strdt = strdt & "    FROM mretdetl "
            strdt = strdt & "    WHERE bmc_slno            =p.bmc_slno "
            strdt = strdt & "    AND NVL(p.BMC_CANCEL ,'N')='N' "
            strdt = strdt & "    ) "
            strdt = strdt & "  AND NVL(M.MRC_CANCEL ,'N')='N' "
            strdt = strdt & "  AND pt.pt_no(+)           = p.pt_no "
            strdt = strdt & "  AND p.do_code             = d.do_code "
            If cnx = "Y" Then
                strdt = strdt & " and p.mh_code in ('" & HttpContext.Current.Session("HoCode").ToString().Trim() & "') "
            End If
            ' Closes the derived table. With Mode "All" it is aliased INN and a WHERE is always
            ' written, because the reimbursement exclusion is always added. The optional type test
            ' therefore ends in AND so that it can precede the exclusion.
            If Mode = "All" Then
                strdt = strdt & " )INN where  "
                If bill_type <> "SEL" Then
                    ' bltype in every branch is a fixed literal, never NULL or SEL, so NVL and
                    ' DECODE fall through to bill_type and the test becomes bltype equal to
                    ' bill_type; "OPC" keeps only the two OPC branches. An empty bill_type becomes
                    ' '' and Oracle reads it as NULL, so no row matches.
                    strdt = strdt & "  INN.bltype=DECODE(NVL(bltype,'TEMP'),'SEL',NULL,'" & bill_type & "') AND "
                End If
                ' Drops bills already recorded in INS_REIMBURSMENTMAST. The subquery is correlated
                ' on serial and type, so a recorded RPC serial does not hide a BIL bill that
                ' shares the same number.
                strdt = strdt & "   INN.billslno NOT IN "
                strdt = strdt & "   ("
                strdt = strdt & "  SELECT INS_REIMBURSMENTMAST.RIC_MODULESLNO FROM INS_REIMBURSMENTMAST "
                strdt = strdt & "  WHERE INS_REIMBURSMENTMAST.RIC_MODULESLNO = INN.billslno  "
                strdt = strdt & "  AND INS_REIMBURSMENTMAST.RIC_BILLTYPE=INN.bltypE  "
                strdt = strdt & "  )"
            Else
                ' Without the INN alias the derived table is anonymous. When bill_type is SEL no
                ' WHERE is written and the text goes straight to GROUP BY.
                strdt = strdt & " ) "
                If bill_type <> "SEL" Then
                    strdt = strdt & " where bltype=DECODE(NVL(bltype,'TEMP'),'SEL',NULL,'" & bill_type & "')  "
                End If
            End If
            ' The grouping list must repeat every non-aggregated expression of the outer SELECT,
            ' with the TO_CHAR and trunc forms exactly as selected; otherwise Oracle rejects the
            ' query as not a GROUP BY expression.
            strdt = strdt & "  GROUP BY cuc_name, "
            strdt = strdt & "  cu_code , "
            If Mode = "All" Then
                strdt = strdt & "  INN.pt_no, "
                strdt = strdt & "  INN.billslno, "
                strdt = strdt & "  INN.bltype, "
            Else
                strdt = strdt & "  pt_no, "
                strdt = strdt & "  billslno, "
                strdt = strdt & "  bltype, "
            End If
            strdt = strdt & "  ptc_ptname, "
            strdt = strdt & "  billno, "
            strdt = strdt & "  SAC_ALIAS, "
            strdt = strdt & "  TO_CHAR(billdate,'dd/MM/yyyy'), "
            strdt = strdt & "  doc_name, "
            strdt = strdt & "  TO_CHAR(admitdate,'dd/MM/yyyy'),"
            strdt = strdt & " TO_CHAR(dischargedate,'dd/MM/yyyy'),"
            strdt = strdt & "   admitdoctor,trunc(billdate) "
            ' Rows sort by bill day and then by type code, so on one day BIL rows come before IPC,
            ' OPC, PBL and RPC; the order within the same day and type is not fixed.
            strdt = strdt & " ORDER BY bldate, "
            If Mode = "All" Then
                strdt = strdt & " INN.bltype"
            Else
                strdt = strdt & "  bltype"
            End If

            oledbcmd.CommandText = strdt
            ' Using disposes the reader before the connection is closed. dt.Load builds the
            ' table's columns from the reader schema, named by the outer SELECT aliases.
            Using dr As OleDbDataReader = oledbcmd.ExecuteReader
                dt.Load(dr)
            End Using

            oledbcon.Close()

            Return dt
        Catch ex As Exception
            ' Failures in connecting, in the SQL text or in execution are logged with the class
            ' name, method name and current request URL. Nothing is then returned, so callers must
            ' test for Nothing before using the table.
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Runs after the Return in either the Try or the Catch, so the command and connection
            ' are released on success and on error.
            oledbcmd.Dispose()
            oledbcon.Dispose()
        End Try
    End Function

#End Region


End Class
