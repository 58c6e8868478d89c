' Builds and runs one Oracle query over OLE DB that lists rows of INS_REIMBURSMENTMAST together
' with the bills they point to, for five bill types tagged RPC, BIL, OPC, IPC and PBL. An inner
' UNION ALL view has two branches per type. One reads an amount from the bill table. The other
' reads an amount from a related table and negates it. The outer query groups these rows so each
' bill shows one net credit, optionally split per checklist item. Optional filters add positional
' ? placeholders, and their parameters are added to the command in the same order as the text is
' built. The session value CentralHospital can limit rows to the session's HoCode, and the method
' returns a DataTable, or Nothing after logging any failure.
Imports System.Data.OleDb
Imports System.Web.HttpContext
Imports Cylaza.Sysatro.CAS.CoreBusinessObjects

Partial Public Class InsuranceDAL

    ''' <summary>
    ''' Returns one row per bill group whose date falls from Fdte to Tdte, with both whole days
    ''' included. Mode "Y" tests the claim date IR.RID_DATE. Any other value, including the default
    ''' "All", tests each branch's own bill or refund date. DtlChkdisplay "D" splits each bill into
    ''' one row per checklist item, with its four flags. bill_type and dis_mode filter bltype and
    ''' reimb_status unless they equal "SEL". bill_no, pt_no and pt_name each filter only when they
    ''' are not empty.
    ''' </summary>
    Function GetBillDetailsIndmode(ByVal Fdte As Date, ByVal Tdte As Date, Optional ByVal pt_no As String = "", Optional ByVal pt_name As String = "", Optional ByVal bill_no As String = "", Optional ByVal bill_type As String = "", Optional ByVal dis_mode As String = "", Optional ByVal DtlChkdisplay As String = "", Optional ByVal ProcessType As String = "REQ", Optional ByVal Mode As String = "All") As DataTable

        ' AppSettings supplies both the connection string and the SaveTextToFile logger used in
        ' the Catch block.
        Dim objAppSettings As New AppSettings
        Dim objCommand As New System.Data.OleDb.OleDbCommand
        ' The connection is opened before the query text is built and closed after the rows are
        ' loaded. Dispose in Finally also releases it when an exception skips the Close call.
        Dim objDBConnector As New OleDbConnection
        Dim objDataSet As New DataSet
        Dim objDatatable As New DataTable
        Try

            objDBConnector.ConnectionString = objAppSettings.GetConnectionString

            ' Opening comes first, so a connection failure goes straight to the Catch block and
            ' the method returns Nothing without building any SQL.
            objDBConnector.Open()
            objCommand.Connection = objDBConnector


            ' CentralHospital stays an Object as read from the session. When it equals "Y", every
            ' branch gets an extra mh_code test against the session value HoCode, which confines
            ' all ten branches to that one code.
            Dim CentralHospital As Object, CentralHospitalNew As String

            ' This read, the HoCode reads and the logging in Catch all go through
            ' HttpContext.Current, so the method needs a web request with a session.
            CentralHospital = System.Web.HttpContext.Current.Session("CentralHospital")
            ' Set to "Y" here, so every branch below joins INS_REIMBURSMENTDETL to
            ' INS_CHECKLISTMAST and yields the five checklist columns. The outer query always
            ' names INSCL_ITEMCODE in its count. The branches with sl 2 to 11 list
            ' INS_CHECKLISTMAST in FROM whatever this flag holds. Any other value would leave that
            ' table with no join test in those branches, multiplying their rows, and would take
            ' away the column the outer count reads.
            CentralHospitalNew = "Y"
            Dim strSqlQuery As String


            ' The outer SELECT reads the UNION ALL view that closes further down. initcap gives
            ' names a leading capital on each word, so "ABC CLINIC" shows as "Abc Clinic". Every
            ' non-aggregated expression here must reappear in the GROUP BY at the end.
            strSqlQuery = "SELECT initcap(cuc_name)cuc_name,ric_slno,ri_no, "
            strSqlQuery += "  cu_code , "
            strSqlQuery += "  pt_no, "
            strSqlQuery += "   initcap(ptc_ptname)ptc_ptname, "
            strSqlQuery += "  billslno, "
            strSqlQuery += "  billno, "
            ' billdate leaves the view as a date and is shown here as dd/MM/yyyy text. Because it
            ' is text, it cannot be used for sorting.
            strSqlQuery += "  TO_CHAR(billdate,'dd/MM/yyyy')billdate, "
            ' bldate keeps the day as a real date for ORDER BY. Sorting the dd/MM/yyyy text
            ' instead would put 02/03 ahead of 15/01.
            strSqlQuery += "  trunc(billdate) bldate, "
            strSqlQuery += "  bltype, "
            ' A bill row and its refund rows carry the bill's number and date, so they collapse
            ' into one group and their amounts add up: a bill of 500 with a refund row of -100
            ' shows 400. Each inner row repeats once per checklist item, so the sum is divided
            ' by the number of items in the group.
            strSqlQuery += "  sum(nvl(Amt,0))/count(distinct INSCL_ITEMCODE)credit, "
            strSqlQuery += "  initcap(doc_name)doc_name, "
            strSqlQuery += "     TO_CHAR(admitdate,'dd/MM/yyyy') admitdate,"
            strSqlQuery += " TO_CHAR(dischargedate,'dd/MM/yyyy') dischargedate,"
            ' reimb_status is IR.ric_status passed through the view. The dis_mode filter after the
            ' view compares against this column.
            strSqlQuery += " initcap(admitdoctor)admitdoctor,reimb_status "
            ' The due and received dates are turned into dd/MM/yyyy text. The GROUP BY repeats the
            ' very same TO_CHAR expressions, because Oracle wants each non-aggregated select
            ' expression listed there.
            strSqlQuery += " ,ric_Remarks ,ric_checkremarks,ric_ackremarks,ric_returnremarks,TO_CHAR(RID_DUEDATE,'dd/MM/yyyy') RID_DUEDATE ,TO_CHAR(RID_RECVDDATE,'dd/MM/yyyy') RID_RECVDDATE "
            ' With "D", the item code, the item name and the four flags join the select list, and
            ' the GROUP BY adds the same columns. Each group then holds a single item, so the
            ' count in credit is 1 and credit is the plain net sum for that item. For example, a
            ' 500 bill row and a -100 refund row give 400 on each item's line.
            If DtlChkdisplay = "D" Then
                strSqlQuery += " ,INSCL_ITEMCODE,INSCL_ITEMNAME "
                strSqlQuery += " ,recv "
                strSqlQuery += " ,chk "
                strSqlQuery += " ,ack "
                strSqlQuery += ", ret "
            End If
            ' Each branch of the view must give the same number of columns, in the same order,
            ' with matching types. The checklist columns are appended to all branches under the
            ' same flag so that the counts stay equal.
            strSqlQuery += "FROM "
            ' Branch 1 reads receipts from receiptmast whose claim has type RPC, with the amount
            ' rpn_netamt. DISTINCT matters because the d view returns one row per receiptdetl
            ' line, so a receipt with two lines for the same doctor would otherwise enter the sum
            ' twice. sl is a constant tag per branch. The outer query does not group by it, so
            ' this branch and the refund branch tagged 2 meet in one group.
            strSqlQuery += "  ( SELECT DISTINCT 1 sl,IR.ric_slno,IR.ri_no, "
            strSqlQuery += "    c.cuc_name , "
            strSqlQuery += "    c.cu_code, "
            strSqlQuery += "    p.pt_no, "
            strSqlQuery += "    p.ptc_ptname, "
            strSqlQuery += "    r.rpc_slno billslno, "
            strSqlQuery += "    r.rp_no billno, "
            strSqlQuery += "    rpd_date billdate, "
            strSqlQuery += "    'RPC' bltype, "
            ' Bill branches carry positive amounts and refund branches carry negated ones, so the
            ' outer sum nets them.
            strSqlQuery += "    NVL(rpn_netamt,0) Amt, "
            strSqlQuery += "    d.doc_name, "
            ' Only the IPC branches (sl 7 and 9) fill admission date, discharge date and admitting
            ' doctor. Every other branch puts placeholder values in those positions so that the
            ' columns of the UNION ALL line up.
            strSqlQuery += " null admitdate,"
            strSqlQuery += " null dischargedate,"
            strSqlQuery += "  '' admitdoctor,IR.ric_status reimb_status"
            strSqlQuery += " ,ric_Remarks ,ric_checkremarks,ric_ackremarks,ric_returnremarks ,RID_DUEDATE,RID_RECVDDATE "
            ' NVL turns a missing flag into 'N', so recv, chk, ack and ret are never null in the
            ' result.
            If CentralHospitalNew = "Y" Then

                strSqlQuery += "   ,IRD.INSCL_ITEMCODE,INS_CHECKLISTMAST.INSCL_ITEMNAME, "
                strSqlQuery += "  NVL(ric_RECVD,'N')recv,"
                strSqlQuery += "  NVL(ric_CHECKED,'N')chk,"
                strSqlQuery += "   NVL(ric_ACKD,'N')ack,"
                strSqlQuery += "  NVL(ric_RETURNED,'N')ret"

            End If
            ' Tables are joined in the old comma style, so every join condition sits in the WHERE
            ' clause. Dropping one of them turns that join into a cross product.
            strSqlQuery += "  FROM receiptmast r, "
            strSqlQuery += "    patient p, "
            strSqlQuery += "    customer c,INS_REIMBURSMENTMAST IR, "
            ' The d view pairs each receipt serial with the doctor names from its receiptdetl
            ' lines. This is how a receipt gets a doc_name at all.
            strSqlQuery += "    (SELECT doc_name, "
            strSqlQuery += "      rpc_slno "
            strSqlQuery += "    FROM doctor, "
            strSqlQuery += "      receiptdetl "
            strSqlQuery += "    WHERE doctor.do_code=receiptdetl.do_code "
            strSqlQuery += "    )d "
            If CentralHospitalNew = "Y" Then
                strSqlQuery += " , INS_REIMBURSMENTDETL IRD, INS_CHECKLISTMAST "
            End If
            ' Only rows whose rpc_cacr is C or R are read. Each branch makes the same test on its
            ' own bill or refund table.
            strSqlQuery += "  WHERE r.rpc_cacr         IN('C','R') "
            ' (+) is Oracle's outer-join marker: a receipt with no customer row still appears,
            ' with cuc_name and cu_code null.
            strSqlQuery += "  AND c.cu_code(+)          = r.cu_code "
            ' A claim belongs to a bill when RIC_moduleslno equals the bill's serial. The
            ' RIC_BILLTYPE test added further down keeps a claim made for one bill table from
            ' matching a bill in another table that has the same serial.
            strSqlQuery += " AND IR.RIC_moduleslno= r.rpc_slno "
            If CentralHospitalNew = "Y" Then
                strSqlQuery += " AND IR.ric_slno = IRD.ric_slno "
                strSqlQuery += " AND IRD.INSCL_ITEMCODE= INS_CHECKLISTMAST.INSCL_ITEMCODE "
            End If

            ' Dates are written into the text as literals, not as parameters. They therefore add
            ' no ? placeholders and do not shift parameter positions. The range 00:00:00 to
            ' 23:59:59 covers whole days: when Fdte and Tdte are the same day, everything dated
            ' that day is selected.
            If Mode = "Y" Then
                strSqlQuery += " AND IR.RIC_moduleslno= r.rpc_slno "
                strSqlQuery += "  AND IR.RID_DATE             >= To_Date('" & Format(Fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                strSqlQuery += "  AND IR.RID_DATE           <= To_Date('" & Format(Tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            Else
                strSqlQuery += "  AND rpd_date             >= To_Date('" & Format(Fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                strSqlQuery += "  AND rpd_date             <= To_Date('" & Format(Tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            End If

            ' bill_no is matched against the serial rpc_slno, not against the printed number
            ' rp_no. OLE DB fills each ? by position, so each AddWithValue must run right where
            ' its placeholder is appended. Every branch repeats this order: bill_no, then pt_no,
            ' then pt_name.
            If bill_no <> "" Then
                strSqlQuery += "  and r.rpc_slno = ? "
                objCommand.Parameters.AddWithValue("?", bill_no)
            End If

            If pt_no <> "" Then
                strSqlQuery += " and  p.pt_no = ? "
                objCommand.Parameters.AddWithValue("?", pt_no)
            End If

            If pt_name <> "" Then
           
                ' A contains match on the stored patient name, with the pattern built on the next
                ' line.
                strSqlQuery += " and  p.ptc_ptname LIKE ? "
                ' The input is trimmed, upper-cased and stripped of apostrophes, then wrapped in %
                ' signs. For example, " o'ne " becomes "%ONE%".
                objCommand.Parameters.AddWithValue("?", "%" & pt_name.Trim().ToUpper.Replace("'", "") & "%")
         
            End If

            ' NVL lets a null cancel flag count as not cancelled, so only rows whose flag is 'N'
            ' or null pass.
            strSqlQuery += "  AND NVL(R.RPC_CANCEL ,'N')='N' "
            strSqlQuery += "  AND R.pt_no               = p.pt_no "
            ' This inner join drops a receipt that has no detail line with a doctor, because d
            ' only holds receipt serials that matched a doctor code.
            strSqlQuery += "  AND R.rpc_slno            = d.rpc_slno "
            strSqlQuery += "  AND IR.RIC_BILLTYPE            = 'RPC' "

            ' The HoCode value is placed between quotes inside the IN list. If HoCode is missing
            ' from the session, ToString throws and the Catch block returns Nothing.
            If CentralHospital = "Y" Then
                strSqlQuery += " and r.mh_code in ('" & System.Web.HttpContext.Current.Session("HoCode").ToString.Trim() & "') "
            End If

            ' UNION ALL keeps every row of every branch, including rows that repeat across
            ' branches, so a bill row and its refund rows all reach the outer sum.
            strSqlQuery += "  UNION ALL "
            ' Branch 2 reads refunds of receipts from refundreceiptmast and negates RFN_NETAMT.
            ' billdate is still the receipt's rpd_date, and billslno is still its serial, so these
            ' rows fall into the same group as branch 1.
            strSqlQuery += "  SELECT DISTINCT 2 sl,IR.ric_slno,IR.ri_no, "
            strSqlQuery += "    c.cuc_name , "
            strSqlQuery += "    c.cu_code, "
            strSqlQuery += "    p.pt_no, "
            strSqlQuery += "    p.ptc_ptname, "
            strSqlQuery += "    r.rpc_slno billslno, "
            strSqlQuery += "    r.rp_no billno, "
            strSqlQuery += "    rpd_date billdate, "
            strSqlQuery += "    'RPC' bltype, "
            strSqlQuery += "    (NVL(RFN_NETAMT,0))*-1 Amt, "
            strSqlQuery += "    d.doc_name, "
            strSqlQuery += " null admitdate,"
            strSqlQuery += " null dischargedate,"
            strSqlQuery += "  '' admitdoctor,IR.ric_status reimb_status"
            strSqlQuery += " ,ric_Remarks ,ric_checkremarks,ric_ackremarks,ric_returnremarks ,RID_DUEDATE,RID_RECVDDATE "
            If CentralHospitalNew = "Y" Then

                strSqlQuery += "   ,IRD.INSCL_ITEMCODE,INS_CHECKLISTMAST.INSCL_ITEMNAME, "
                strSqlQuery += "  NVL(ric_RECVD,'N')recv,"
                strSqlQuery += "  NVL(ric_CHECKED,'N')chk,"
                strSqlQuery += "   NVL(ric_ACKD,'N')ack,"
                strSqlQuery += "  NVL(ric_RETURNED,'N')ret"

            End If
            strSqlQuery += "  FROM patient p, "
            strSqlQuery += "    receiptmast r, "
            strSqlQuery += "    refundreceiptmast f, "
            strSqlQuery += "    customer c,INS_REIMBURSMENTMAST IR, INS_CHECKLISTMAST,  "
            strSqlQuery += "    (SELECT doc_name, "
            strSqlQuery += "      rpc_slno "
            strSqlQuery += "    FROM doctor, "
            strSqlQuery += "      receiptdetl "
            strSqlQuery += "    WHERE doctor.do_code=receiptdetl.do_code "
            strSqlQuery += "    )d "
            If CentralHospitalNew = "Y" Then
                strSqlQuery += " , INS_REIMBURSMENTDETL IRD"
            End If
            strSqlQuery += "  WHERE f.rfc_cacr         IN('C','R') "
            ' The customer is still looked up through the receipt's cu_code, not the refund's.
            strSqlQuery += "  AND c.cu_code(+)          = r.cu_code "
            strSqlQuery += " AND IR.RIC_moduleslno= r.rpc_slno "
            strSqlQuery += "  AND IR.RIC_BILLTYPE            = 'RPC' "
            If CentralHospitalNew = "Y" Then
                strSqlQuery += " AND IR.ric_slno = IRD.ric_slno "
                strSqlQuery += " AND IRD.INSCL_ITEMCODE= INS_CHECKLISTMAST.INSCL_ITEMCODE "
            End If
            If Mode = "Y" Then
                strSqlQuery += " AND IR.RIC_moduleslno= r.rpc_slno "
                strSqlQuery += "  AND IR.RID_DATE             >= To_Date('" & Format(Fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                strSqlQuery += "  AND IR.RID_DATE           <= To_Date('" & Format(Tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            Else
                ' When Mode is not "Y", the refund date rfd_date decides. A refund dated inside
                ' the range therefore appears even when its receipt is dated outside it, and the
                ' group then holds only the negated amount, for example -100.
                strSqlQuery += "  AND rfd_date             >= To_Date('" & Format(Fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                strSqlQuery += "  AND rfd_date             <= To_Date('" & Format(Tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            End If

            ' The same three filters repeat in every branch. A pt_no search alone therefore adds
            ' one parameter per branch, ten in all across the view.
            If bill_no <> "" Then
                strSqlQuery += "  and r.rpc_slno = ? "
                objCommand.Parameters.AddWithValue("?", bill_no)
            End If

            If pt_no <> "" Then
                strSqlQuery += " and  p.pt_no = ? "
                objCommand.Parameters.AddWithValue("?", pt_no)
            End If

            If pt_name <> "" Then

                strSqlQuery += " and  p.ptc_ptname LIKE ? "
                objCommand.Parameters.AddWithValue("?", "%" & pt_name.Trim().ToUpper.Replace("'", "") & "%")

            End If

            ' Each refund row is tied to its receipt through rpc_slno. A receipt with two refunds
            ' gives two negative rows here.
            strSqlQuery += "  AND r.rpc_slno            =f.rpc_slno "
            strSqlQuery += "  AND R.pt_no               = p.pt_no "
            strSqlQuery += "  AND R.rpc_slno            = d.rpc_slno "
            strSqlQuery += "  AND NVL(R.RPC_CANCEL ,'N')='N' "
            ' Both the receipt and the refund must be uncancelled for the negative amount to
            ' count.
            strSqlQuery += "  AND NVL(F.rfc_cancel ,'N')='N' "

            If CentralHospital = "Y" Then
                strSqlQuery += " and f.mh_code in ('" & System.Web.HttpContext.Current.Session("HoCode").ToString.Trim() & "') "
            End If
            strSqlQuery += "  UNION ALL "
            ' Branch 3 reads bills from billmast whose claim has type BIL, with the amount
            ' bmn_netamt and the doctor taken straight from b.do_code. Unlike branches 1 and 2, it
            ' has no DISTINCT, so every joined row passes on to the sum.
            strSqlQuery += "  SELECT 3 sl,IR.ric_slno,IR.ri_no, "
            strSqlQuery += "    c.cuc_name , "
            strSqlQuery += "    c.cu_code, "
            strSqlQuery += "    p.pt_no, "
            strSqlQuery += "    p.ptc_ptname, "
            strSqlQuery += "    b.bmc_slno billslno, "
            strSqlQuery += "    b.bm_no billno, "
            ' A UNION ALL takes its column names from its first branch, so the aliases bildlate
            ' and amt here have no effect. Only the position and type of each column count.
            strSqlQuery += "    b.bmd_date bildlate, "
            strSqlQuery += "    'BIL' bltype, "
            strSqlQuery += "    (NVL(bmn_netamt,0)) amt, "
            strSqlQuery += "    d.doc_name, "
            strSqlQuery += " null admitdate,"
            strSqlQuery += " null dischargedate,"
            strSqlQuery += "  '' admitdoctor,IR.ric_status reimb_status"
            strSqlQuery += " ,ric_Remarks ,ric_checkremarks,ric_ackremarks,ric_returnremarks,RID_DUEDATE ,RID_RECVDDATE "
            If CentralHospitalNew = "Y" Then

                strSqlQuery += "   ,IRD.INSCL_ITEMCODE,INS_CHECKLISTMAST.INSCL_ITEMNAME, "
                strSqlQuery += "  NVL(ric_RECVD,'N')recv,"
                strSqlQuery += "  NVL(ric_CHECKED,'N')chk,"
                strSqlQuery += "   NVL(ric_ACKD,'N')ack,"
                strSqlQuery += "  NVL(ric_RETURNED,'N')ret"

            End If
            strSqlQuery += "  FROM patient p, "
            strSqlQuery += "    billmast b, "
            strSqlQuery += "    doctor d, "
            strSqlQuery += "    customer c,INS_REIMBURSMENTMAST IR,INS_CHECKLISTMAST "
            If CentralHospitalNew = "Y" Then
                strSqlQuery += " , INS_REIMBURSMENTDETL IRD"
            End If
            strSqlQuery += "  WHERE b.bmc_cacr         IN('C','R') "
            If CentralHospitalNew = "Y" Then
                strSqlQuery += " AND IR.ric_slno = IRD.ric_slno "
                strSqlQuery += " AND IRD.INSCL_ITEMCODE= INS_CHECKLISTMAST.INSCL_ITEMCODE "
            End If
            If Mode = "Y" Then
                strSqlQuery += " AND IR.RIC_moduleslno= b.bmc_slno "
                strSqlQuery += "  AND IR.RID_DATE             >= To_Date('" & Format(Fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                strSqlQuery += "  AND IR.RID_DATE           <= To_Date('" & Format(Tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            Else
                strSqlQuery += "  AND bmd_date             >= To_Date('" & Format(Fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                strSqlQuery += "  AND bmd_date             <= To_Date('" & Format(Tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            End If

            If bill_no <> "" Then
                ' For BIL the bill_no filter matches the serial bmc_slno, not the printed number
                ' bm_no.
                strSqlQuery += "  and b.bmc_slno = ? "
                objCommand.Parameters.AddWithValue("?", bill_no)
            End If


            If pt_no <> "" Then
                strSqlQuery += " and  p.pt_no = ? "
                objCommand.Parameters.AddWithValue("?", pt_no)
            End If

            If pt_name <> "" Then

                strSqlQuery += " and  p.ptc_ptname LIKE ? "
                objCommand.Parameters.AddWithValue("?", "%" & pt_name.Trim().ToUpper.Replace("'", "") & "%")

            End If

            strSqlQuery += "  AND NVL(B.BMC_CANCEL ,'N')='N' "
            ' An outer join on customer, so a bill with no customer still appears.
            strSqlQuery += "  AND c.cu_code(+)          = b.cu_code "
            strSqlQuery += "  AND b.pt_no               = p.pt_no "
            strSqlQuery += " AND IR.RIC_moduleslno= b.bmc_slno "
            ' An inner join on doctor: a bill whose do_code has no doctor row drops out of this
            ' branch.
            strSqlQuery += "  AND d.do_code             = b.do_code "
            strSqlQuery += "  AND IR.RIC_BILLTYPE            = 'BIL' "

            If CentralHospital = "Y" Then
                strSqlQuery += " and b.mh_code in ('" & System.Web.HttpContext.Current.Session("HoCode").ToString.Trim() & "') "
            End If

            strSqlQuery += "  UNION ALL "
            ' Branch 4 reads billmast bills that have rows in refundbillmast and negates
            ' RFN_NETAMT. The bill's serial and date are kept, so these rows group with branch 3.
            strSqlQuery += "  SELECT 4 sl,IR.ric_slno,IR.ri_no, "
            strSqlQuery += "    c.cuc_name , "
            strSqlQuery += "    c.cu_code, "
            strSqlQuery += "    p.pt_no, "
            strSqlQuery += "    p.ptc_ptname, "
            strSqlQuery += "    b.bmc_slno billslno, "
            strSqlQuery += "    b.bm_no billno, "
            strSqlQuery += "    b.bmd_date bildlate, "
            strSqlQuery += "    'BIL' bltype, "
            strSqlQuery += "    (NVL(RFN_NETAMT,0))*-1 amt, "
            strSqlQuery += "    d.doc_name, "
            strSqlQuery += " null admitdate,"
            strSqlQuery += " null dischargedate,"
            strSqlQuery += "  '' admitdoctor,IR.ric_status reimb_status"
            strSqlQuery += " ,ric_Remarks ,ric_checkremarks,ric_ackremarks,ric_returnremarks,RID_DUEDATE,RID_RECVDDATE "
            If CentralHospitalNew = "Y" Then

                strSqlQuery += "   ,IRD.INSCL_ITEMCODE,INS_CHECKLISTMAST.INSCL_ITEMNAME,"
                strSqlQuery += "  NVL(ric_RECVD,'N')recv,"
                strSqlQuery += "  NVL(ric_CHECKED,'N')chk,"
                strSqlQuery += "   NVL(ric_ACKD,'N')ack,"
                strSqlQuery += "  NVL(ric_RETURNED,'N')ret"

            End If
            ' The tables are listed in a different order from branch 3. With comma joins the order
            ' does not change the result.
            strSqlQuery += "  FROM customer c, "
            strSqlQuery += "    billmast b, "
            strSqlQuery += "    refundbillmast f, "
            strSqlQuery += "    doctor d,INS_REIMBURSMENTMAST IR,INS_CHECKLISTMAST,  "
            strSqlQuery += "    patient p "
            If CentralHospitalNew = "Y" Then
                strSqlQuery += " , INS_REIMBURSMENTDETL IRD"
            End If
            strSqlQuery += "  WHERE f.rfc_cacr         IN('C','R') "
            If CentralHospitalNew = "Y" Then
                strSqlQuery += " AND IR.ric_slno = IRD.ric_slno "
                strSqlQuery += " AND IRD.INSCL_ITEMCODE= INS_CHECKLISTMAST.INSCL_ITEMCODE "
            End If
            If Mode = "Y" Then
                strSqlQuery += " AND IR.RIC_moduleslno= b.bmc_slno "
                strSqlQuery += "  AND IR.RID_DATE             >= To_Date('" & Format(Fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                strSqlQuery += "  AND IR.RID_DATE           <= To_Date('" & Format(Tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            Else
                ' Outside Mode "Y", the refund date rfd_date of refundbillmast decides, not the
                ' bill date.
                strSqlQuery += "  AND rfd_date             >= To_Date('" & Format(Fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                strSqlQuery += "  AND rfd_date             <= To_Date('" & Format(Tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            End If

            If bill_no <> "" Then
                strSqlQuery += "  and b.bmc_slno = ? "
                objCommand.Parameters.AddWithValue("?", bill_no)
            End If


            If pt_no <> "" Then
                strSqlQuery += " and  p.pt_no = ? "
                objCommand.Parameters.AddWithValue("?", pt_no)
            End If

            If pt_name <> "" Then

                strSqlQuery += " and  p.ptc_ptname LIKE ? "
                objCommand.Parameters.AddWithValue("?", "%" & pt_name.Trim().ToUpper.Replace("'", "") & "%")

            End If

            strSqlQuery += "  AND IR.RIC_BILLTYPE            = 'BIL' "
            ' Each refund row joins its bill by bmc_slno, and both cancel flags must read 'N' or
            ' null.
            strSqlQuery += "  AND b.bmc_slno            =f.bmc_slno "
            strSqlQuery += "  AND NVL(B.BMC_CANCEL ,'N')='N' "
            strSqlQuery += "  AND NVL(f.rfc_cancel,'N' )='N' "
            strSqlQuery += "  AND c.cu_code(+)          = b.cu_code "
            strSqlQuery += "  AND b.pt_no               = p.pt_no "
            strSqlQuery += " AND IR.RIC_moduleslno= b.bmc_slno "
            strSqlQuery += "  AND d.do_code             = b.do_code "

            If CentralHospital = "Y" Then
                strSqlQuery += " and b.mh_code in ('" & System.Web.HttpContext.Current.Session("HoCode").ToString.Trim() & "') "
            End If

            strSqlQuery += "  UNION ALL "
            ' Branch 5 reads opbillmast bills whose claim has type OPC, with the amount
            ' opn_netamt.
            strSqlQuery += "  SELECT 5 sl,IR.ric_slno,IR.ri_no, "
            strSqlQuery += "    c.cuc_name , "
            strSqlQuery += "    c.cu_code, "
            strSqlQuery += "    p.pt_no, "
            strSqlQuery += "    p.ptc_ptname, "
            strSqlQuery += "    o.opc_slno billslno, "
            strSqlQuery += "    o.op_no billno, "
            strSqlQuery += "    o.opd_date bildlate, "
            strSqlQuery += "    'OPC' bltype, "
            strSqlQuery += "    (NVL(opn_netamt,0)) amt, "
            strSqlQuery += "    d.doc_name, "
            strSqlQuery += " null admitdate,"
            strSqlQuery += " null dischargedate,"
            strSqlQuery += "  '' admitdoctor,IR.ric_status reimb_status"
            strSqlQuery += " ,ric_Remarks ,ric_checkremarks,ric_ackremarks,ric_returnremarks,RID_DUEDATE,RID_RECVDDATE "
            If CentralHospitalNew = "Y" Then
                strSqlQuery += "   ,IRD.INSCL_ITEMCODE,INS_CHECKLISTMAST.INSCL_ITEMNAME, "
                strSqlQuery += "  NVL(ric_RECVD,'N')recv,"
                strSqlQuery += "  NVL(ric_CHECKED,'N')chk,"
                strSqlQuery += "   NVL(ric_ACKD,'N')ack,"
                strSqlQuery += "  NVL(ric_RETURNED,'N')ret"

            End If
            strSqlQuery += "  FROM customer c, "
            strSqlQuery += "    opbillmast o, "
            strSqlQuery += "    doctor d, "
            strSqlQuery += "    patient p,INS_REIMBURSMENTMAST IR,INS_CHECKLISTMAST  "
            If CentralHospitalNew = "Y" Then
                strSqlQuery += " , INS_REIMBURSMENTDETL IRD"
            End If
            ' An outer join on customer through o.cu_code, so a bill with no customer is kept.
            strSqlQuery += "  WHERE c.cu_code(+)        =o.cu_code "
            strSqlQuery += "  AND o.opc_cacr           IN('C','R') "
            If CentralHospitalNew = "Y" Then
                strSqlQuery += " AND IR.ric_slno = IRD.ric_slno "
                strSqlQuery += " AND IRD.INSCL_ITEMCODE= INS_CHECKLISTMAST.INSCL_ITEMCODE "
            End If
            If Mode = "Y" Then
                strSqlQuery += " AND IR.RIC_moduleslno= o.opc_slno "
                strSqlQuery += "  AND IR.RID_DATE             >= To_Date('" & Format(Fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                strSqlQuery += "  AND IR.RID_DATE           <= To_Date('" & Format(Tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            Else
                strSqlQuery += "  AND opd_date             >= To_Date('" & Format(Fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                strSqlQuery += "  AND opd_date             <= To_Date('" & Format(Tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            End If

            If bill_no <> "" Then
                strSqlQuery += "  and o.opc_slno = ? "
                objCommand.Parameters.AddWithValue("?", bill_no)
            End If
            If pt_no <> "" Then
                strSqlQuery += " and  p.pt_no = ? "
                objCommand.Parameters.AddWithValue("?", pt_no)
            End If

            If pt_name <> "" Then

                strSqlQuery += " and  p.ptc_ptname LIKE ? "
                objCommand.Parameters.AddWithValue("?", "%" & pt_name.Trim().ToUpper.Replace("'", "") & "%")

            End If

            strSqlQuery += "  AND IR.RIC_BILLTYPE            = 'OPC' "
            ' This table marks cancellation in OPN_CANCEL. Each bill table uses its own column
            ' name for this.
            strSqlQuery += "  AND NVL(O.OPN_CANCEL ,'N')='N' "
            strSqlQuery += "  AND o.pt_no               = p.pt_no "
            strSqlQuery += "  AND d.do_code             = o.do_code "
            strSqlQuery += " AND IR.RIC_moduleslno= o.opc_slno "

            If CentralHospital = "Y" Then
                strSqlQuery += " and o.mh_code in ('" & System.Web.HttpContext.Current.Session("HoCode").ToString.Trim() & "') "
            End If

            strSqlQuery += "  UNION ALL "
            ' Branch 6 reads rows of opbillrefundmast for opbillmast bills and negates ron_credit.
            ' The bill's serial and date are kept, so these rows group with branch 5.
            strSqlQuery += "  SELECT 6 sl,IR.ric_slno,IR.ri_no, "
            strSqlQuery += "    c.cuc_name , "
            strSqlQuery += "    c.cu_code, "
            strSqlQuery += "    p.pt_no, "
            strSqlQuery += "    p.ptc_ptname, "
            strSqlQuery += "    o.opc_slno billslno, "
            strSqlQuery += "    o.op_no billno, "
            strSqlQuery += "    o.opd_date bildlate, "
            strSqlQuery += "    'OPC' bltype, "
            strSqlQuery += "    (NVL(ron_credit,0))*-1 amt, "
            strSqlQuery += "    d.doc_name, "
            strSqlQuery += " null admitdate,"
            strSqlQuery += " null dischargedate,"
            strSqlQuery += "  '' admitdoctor,IR.ric_status reimb_status"
            strSqlQuery += " ,ric_Remarks ,ric_checkremarks,ric_ackremarks,ric_returnremarks,RID_DUEDATE,RID_RECVDDATE "
            If CentralHospitalNew = "Y" Then

                strSqlQuery += "   ,IRD.INSCL_ITEMCODE,INS_CHECKLISTMAST.INSCL_ITEMNAME, "
                strSqlQuery += "  NVL(ric_RECVD,'N')recv,"
                strSqlQuery += "  NVL(ric_CHECKED,'N')chk,"
                strSqlQuery += "   NVL(ric_ACKD,'N')ack,"
                strSqlQuery += "  NVL(ric_RETURNED,'N')ret"

            End If
            strSqlQuery += "  FROM customer c, "
            strSqlQuery += "    opbillrefundmast f, "
            strSqlQuery += "    opbillmast o, "
            strSqlQuery += "    doctor d, "
            strSqlQuery += "    patient p ,INS_REIMBURSMENTMAST IR,INS_CHECKLISTMAST "
            If CentralHospitalNew = "Y" Then
                strSqlQuery += " , INS_REIMBURSMENTDETL IRD"
            End If
            strSqlQuery += "  WHERE c.cu_code(+)        =o.cu_code "
            If CentralHospitalNew = "Y" Then
                strSqlQuery += " AND IR.ric_slno = IRD.ric_slno "
                strSqlQuery += " AND IRD.INSCL_ITEMCODE= INS_CHECKLISTMAST.INSCL_ITEMCODE "
            End If
            ' The C or R test is applied to the refund row's roc_cacr here, not to the bill.
            strSqlQuery += "  AND f.roc_cacr           IN('C','R') "
            If Mode = "Y" Then
                strSqlQuery += " AND IR.RIC_moduleslno= o.opc_slno "
                strSqlQuery += "  AND IR.RID_DATE             >= To_Date('" & Format(Fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                strSqlQuery += "  AND IR.RID_DATE           <= To_Date('" & Format(Tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            Else
                ' Outside Mode "Y", the refund date rod_date decides.
                strSqlQuery += "  AND rod_date             >= To_Date('" & Format(Fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                strSqlQuery += "  AND rod_date             <= To_Date('" & Format(Tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            End If

            If bill_no <> "" Then
                strSqlQuery += "  and o.opc_slno = ? "
                objCommand.Parameters.AddWithValue("?", bill_no)
            End If


            If pt_no <> "" Then
                strSqlQuery += " and  p.pt_no = ? "
                objCommand.Parameters.AddWithValue("?", pt_no)
            End If

            If pt_name <> "" Then

                strSqlQuery += " and  p.ptc_ptname LIKE ? "
                objCommand.Parameters.AddWithValue("?", "%" & pt_name.Trim().ToUpper.Replace("'", "") & "%")

            End If

            strSqlQuery += "  AND IR.RIC_BILLTYPE            = 'OPC' "
            ' The refund joins its bill by opc_slno, and both the bill and the refund must be
            ' uncancelled.
            strSqlQuery += "  AND f.opc_slno            =o.opc_slno "
            strSqlQuery += "  AND NVL(O.OPN_CANCEL ,'N')='N' "
            strSqlQuery += "  AND NVL(f.roc_cancel,'N') ='N' "
            strSqlQuery += "  AND o.pt_no               = p.pt_no "
            strSqlQuery += " AND IR.RIC_moduleslno= o.opc_slno "
            strSqlQuery += "  AND d.do_code             = o.do_code "

            If CentralHospital = "Y" Then
                strSqlQuery += " and o.mh_code in ('" & System.Web.HttpContext.Current.Session("HoCode").ToString.Trim() & "') "
            End If

            strSqlQuery += "  UNION ALL "
            ' Branch 7 reads disbillmast bills whose claim has type IPC, with the amount
            ' dmn_netamt. Two doctor aliases are used: dd is the bill's doctor and ddd is the
            ' admitting doctor found through ipadmiss. This branch and branch 9 are the only ones
            ' that fill the admission columns.
            strSqlQuery += "  SELECT 7 sl,IR.ric_slno,IR.ri_no, "
            strSqlQuery += "    c.cuc_name , "
            strSqlQuery += "    c.cu_code, "
            strSqlQuery += "    p.pt_no, "
            strSqlQuery += "    p.ptc_ptname , "
            strSqlQuery += "    d.dmc_slno billslno, "
            strSqlQuery += "    d.dm_no billno, "
            strSqlQuery += "    d.dmd_date bildlate, "
            strSqlQuery += "    'IPC' bltype, "
            strSqlQuery += "    (NVL(dmn_netamt,0)) amt, "
            strSqlQuery += "    dd.doc_name, "
            ' ipd_date and IPD_DISC come from the admission row. The outer TO_CHAR formats them
            ' and turns null into null for the other types.
            strSqlQuery += " i.ipd_date admitdate,"
            strSqlQuery += " i.IPD_DISC dischargedate,"
            strSqlQuery += "    ddd.doc_name admitdoctor,IR.ric_status reimb_status"
            strSqlQuery += " ,ric_Remarks ,ric_checkremarks,ric_ackremarks,ric_returnremarks,RID_DUEDATE,RID_RECVDDATE "
            If CentralHospitalNew = "Y" Then

                strSqlQuery += "   ,IRD.INSCL_ITEMCODE,INS_CHECKLISTMAST.INSCL_ITEMNAME, "
                strSqlQuery += "  NVL(ric_RECVD,'N')recv,"
                strSqlQuery += "  NVL(ric_CHECKED,'N')chk,"
                strSqlQuery += "   NVL(ric_ACKD,'N')ack,"
                strSqlQuery += "  NVL(ric_RETURNED,'N')ret"

            End If
            strSqlQuery += "  FROM customer c, "
            strSqlQuery += "    disbillmast d, "
            strSqlQuery += "    doctor dd, "
            strSqlQuery += "     doctor ddd,"
            ' ipadmiss is joined on ip_no with an inner join, so a bill without an admission row,
            ' or whose admitting doctor code has no doctor row, drops out.
            strSqlQuery += " ipadmiss i, "
            strSqlQuery += "    patient p,INS_REIMBURSMENTMAST IR,INS_CHECKLISTMAST  "
            If CentralHospitalNew = "Y" Then
                strSqlQuery += " , INS_REIMBURSMENTDETL IRD"
            End If
            strSqlQuery += "  WHERE c.cu_code(+)        =d.cu_code "
            If CentralHospitalNew = "Y" Then
                strSqlQuery += " AND IR.ric_slno = IRD.ric_slno "
                strSqlQuery += " AND IRD.INSCL_ITEMCODE= INS_CHECKLISTMAST.INSCL_ITEMCODE "
            End If
            strSqlQuery += "  AND d.dmc_cacr           IN('C','R') "
            If Mode = "Y" Then
                strSqlQuery += " AND IR.RIC_moduleslno= d.dmc_slno "
                strSqlQuery += "  AND IR.RID_DATE             >= To_Date('" & Format(Fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                strSqlQuery += "  AND IR.RID_DATE           <= To_Date('" & Format(Tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "

            Else
                strSqlQuery += "  AND d.dmd_date             >= To_Date('" & Format(Fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                strSqlQuery += "  AND d.dmd_date             <= To_Date('" & Format(Tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            End If

            If bill_no <> "" Then
                ' For IPC the bill_no filter matches the serial dmc_slno.
                strSqlQuery += "  and d.dmc_slno = ? "
                objCommand.Parameters.AddWithValue("?", bill_no)
            End If


            If pt_no <> "" Then
                strSqlQuery += " and  p.pt_no = ? "
                objCommand.Parameters.AddWithValue("?", pt_no)
            End If

            If pt_name <> "" Then

                strSqlQuery += " and  p.ptc_ptname LIKE ? "
                objCommand.Parameters.AddWithValue("?", "%" & pt_name.Trim().ToUpper.Replace("'", "") & "%")

            End If

            strSqlQuery += "  AND IR.RIC_BILLTYPE            = 'IPC' "
            strSqlQuery += "  AND NVL(D.DMC_CANCEL ,'N')='N' "
            strSqlQuery += "  AND d.pt_no               = p.pt_no "
            strSqlQuery += "  AND dd.do_code            = d.do_code "
            strSqlQuery += " AND IR.RIC_moduleslno=  d.dmc_slno "
            strSqlQuery += "   and ddd.do_code = i. IPC_ADMITDOCODE "
            strSqlQuery += "  and i.ip_no=d.ip_no "

            If CentralHospital = "Y" Then
                strSqlQuery += " and d.mh_code in ('" & System.Web.HttpContext.Current.Session("HoCode").ToString.Trim() & "') "
            End If

            strSqlQuery += "  UNION ALL "
            ' Branch 9 reads iprefundmast rows for disbillmast bills and negates rin_credit. It
            ' keeps the bill's serial, date and admission data, so it groups with branch 7.
            strSqlQuery += "  SELECT 9 sl,IR.ric_slno,IR.ri_no, "
            strSqlQuery += "    c.cuc_name , "
            strSqlQuery += "    c.cu_code, "
            strSqlQuery += "    p.pt_no, "
            strSqlQuery += "    p.ptc_ptname , "
            strSqlQuery += "    d.dmc_slno billslno, "
            strSqlQuery += "    d.dm_no billno, "
            strSqlQuery += "    d.dmd_date bildlate, "
            strSqlQuery += "    'IPC' bltype, "
            strSqlQuery += "    (NVL(rin_credit,0))*-1 amt, "
            strSqlQuery += "    dd.doc_name, "
            strSqlQuery += "    i.ipd_date admitdate, "
            strSqlQuery += "   i.IPD_DISC dischargedate, "
            strSqlQuery += "       ddd.doc_name admitdoctor ,IR.ric_status reimb_status"
            strSqlQuery += " ,IR.ric_Remarks ,ric_checkremarks,ric_ackremarks,ric_returnremarks,RID_DUEDATE,RID_RECVDDATE "
            If CentralHospitalNew = "Y" Then

                strSqlQuery += "   ,IRD.INSCL_ITEMCODE,INS_CHECKLISTMAST.INSCL_ITEMNAME,  "
                strSqlQuery += "  NVL(ric_RECVD,'N')recv,"
                strSqlQuery += "  NVL(ric_CHECKED,'N')chk,"
                strSqlQuery += "   NVL(ric_ACKD,'N')ack,"
                strSqlQuery += "  NVL(ric_RETURNED,'N')ret"

            End If
            strSqlQuery += "  FROM customer c, "
            strSqlQuery += "    disbillmast d, "
            strSqlQuery += "    iprefundmast f, "
            strSqlQuery += "    doctor dd, "
            strSqlQuery += "    ipadmiss i, "
            strSqlQuery += "     doctor ddd,"
            strSqlQuery += "    patient p,INS_REIMBURSMENTMAST IR,INS_CHECKLISTMAST  "
            If CentralHospitalNew = "Y" Then
                strSqlQuery += " , INS_REIMBURSMENTDETL IRD"
            End If
            ' Here the customer is taken from the refund row f, not from the bill.
            strSqlQuery += "  WHERE c.cu_code(+)        =f.cu_code "
            If CentralHospitalNew = "Y" Then
                strSqlQuery += " AND IR.ric_slno = IRD.ric_slno "
                strSqlQuery += " AND IRD.INSCL_ITEMCODE= INS_CHECKLISTMAST.INSCL_ITEMCODE "
            End If
            strSqlQuery += "  AND d.dmc_cacr           IN('C','R') "
            If Mode = "Y" Then
                strSqlQuery += " AND IR.RIC_moduleslno= d.dmc_slno "
                strSqlQuery += "  AND IR.RID_DATE             >= To_Date('" & Format(Fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                strSqlQuery += "  AND IR.RID_DATE           <= To_Date('" & Format(Tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            Else
                ' Outside Mode "Y", the refund table's own rid_date decides. It is a different
                ' column from IR.RID_DATE.
                strSqlQuery += "  AND f.rid_date             >= To_Date('" & Format(Fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                strSqlQuery += "  AND f.rid_date             <= To_Date('" & Format(Tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            End If

            If bill_no <> "" Then
                strSqlQuery += "  and d.dmc_slno = ? "
                objCommand.Parameters.AddWithValue("?", bill_no)
            End If


            If pt_no <> "" Then
                strSqlQuery += " and  p.pt_no = ? "
                objCommand.Parameters.AddWithValue("?", pt_no)
            End If

            If pt_name <> "" Then

                strSqlQuery += " and  p.ptc_ptname LIKE ? "
                objCommand.Parameters.AddWithValue("?", "%" & pt_name.Trim().ToUpper.Replace("'", "") & "%")

            End If

            strSqlQuery += "  AND IR.RIC_BILLTYPE            = 'IPC' "
            ' The refund joins its bill by dmc_slno. The refund's cancel flag sits in RIC_CANCEL
            ' on iprefundmast.
            strSqlQuery += "  AND f.dmc_slno            =d.dmc_slno "
            strSqlQuery += "  AND NVL(D.DMC_CANCEL ,'N')='N' "
            strSqlQuery += "  AND NVL(F.RIC_CANCEL ,'N')='N' "
            strSqlQuery += "  AND d.pt_no               = p.pt_no "
            strSqlQuery += "  AND dd.do_code            = d.do_code "
            strSqlQuery += " AND IR.RIC_moduleslno=  d.dmc_slno "
            strSqlQuery += "   and ddd.do_code = i. IPC_ADMITDOCODE "
            strSqlQuery += "  and i.ip_no=d.ip_no "

            If CentralHospital = "Y" Then
                strSqlQuery += " and d.mh_code in ('" & System.Web.HttpContext.Current.Session("HoCode").ToString.Trim() & "') "
            End If

            strSqlQuery += "  UNION ALL "
            ' Branch 10 reads pbillmast bills whose claim has type PBL. Here alias p is pbillmast
            ' and the patient table is pt. The amount is bmn_credit, taken as positive.
            strSqlQuery += "  SELECT 10 sl,IR.ric_slno,IR.ri_no, "
            strSqlQuery += "    c.cuc_name , "
            strSqlQuery += "    c.cu_code, "
            strSqlQuery += "    pt.pt_no, "
            strSqlQuery += "    pt.ptc_ptname , "
            strSqlQuery += "    p.bmc_slno billslno, "
            strSqlQuery += "    p.bm_no billno, "
            strSqlQuery += "    p.bmd_date bildlate, "
            strSqlQuery += "    'PBL' bltype, "
            strSqlQuery += "    (NVL(bmn_credit,0)) amt, "
            strSqlQuery += "    d.doc_name, "
            strSqlQuery += " null admitdate,"
            strSqlQuery += " null dischargedate,"
            strSqlQuery += "  '' admitdoctor,IR.ric_status reimb_status"
            strSqlQuery += " ,ric_Remarks ,ric_checkremarks,ric_ackremarks,ric_returnremarks,RID_DUEDATE,RID_RECVDDATE "
            If CentralHospitalNew = "Y" Then
                strSqlQuery += "   ,IRD.INSCL_ITEMCODE,INS_CHECKLISTMAST.INSCL_ITEMNAME, "
                strSqlQuery += "  NVL(ric_RECVD,'N')recv,"
                strSqlQuery += "  NVL(ric_CHECKED,'N')chk,"
                strSqlQuery += "   NVL(ric_ACKD,'N')ack,"
                strSqlQuery += "  NVL(ric_RETURNED,'N')ret"

            End If
            strSqlQuery += "  FROM customer c, "
            strSqlQuery += "    pbillmast p, "
            strSqlQuery += "    doctor d, "
            strSqlQuery += "    patient pt,INS_REIMBURSMENTMAST IR,INS_CHECKLISTMAST  "
            If CentralHospitalNew = "Y" Then
                strSqlQuery += " , INS_REIMBURSMENTDETL IRD"
            End If
            strSqlQuery += "  WHERE c.cu_code(+)        =p.cu_code "
            strSqlQuery += "  AND p.bmc_cacr           IN('C','R') "
            If CentralHospitalNew = "Y" Then
                strSqlQuery += " AND IR.ric_slno = IRD.ric_slno "
                strSqlQuery += " AND IRD.INSCL_ITEMCODE= INS_CHECKLISTMAST.INSCL_ITEMCODE "
            End If
            If Mode = "Y" Then
                strSqlQuery += " AND IR.RIC_moduleslno= p.bmc_slno "
                strSqlQuery += "  AND IR.RID_DATE             >= To_Date('" & Format(Fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                strSqlQuery += "  AND IR.RID_DATE           <= To_Date('" & Format(Tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "

            Else
                strSqlQuery += "  AND p.bmd_date             >= To_Date('" & Format(Fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                strSqlQuery += "  AND p.bmd_date             <= To_Date('" & Format(Tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            End If

            If bill_no <> "" Then
                strSqlQuery += "  and p.bmc_slno = ? "
                objCommand.Parameters.AddWithValue("?", bill_no)
            End If

            If pt_no <> "" Then
                ' Because p is pbillmast in this branch, the pt_no filter tests the bill's own
                ' pt_no, not the patient table.
                strSqlQuery += " and  p.pt_no = ? "
                objCommand.Parameters.AddWithValue("?", pt_no)
            End If

            If pt_name <> "" Then

                ' The name filter uses pt, the patient table, as the other branches do through p.
                strSqlQuery += " and pt.ptc_ptname LIKE ? "
                objCommand.Parameters.AddWithValue("?", "%" & pt_name.Trim().ToUpper.Replace("'", "") & "%")

            End If

            strSqlQuery += "  AND IR.RIC_BILLTYPE            = 'PBL' "
            strSqlQuery += "  AND NVL(p.BMC_CANCEL ,'N')='N' "
            ' An outer join on patient keeps a bill with no patient row, with null patient
            ' columns. A name search still removes such bills, because a null name fails LIKE.
            strSqlQuery += "  AND pt.pt_no(+)           = p.pt_no "
            strSqlQuery += " AND IR.RIC_moduleslno=   p.bmc_slno "
            ' An inner join on doctor, so a bill whose do_code has no doctor row drops out.
            strSqlQuery += "  AND p.do_code             = d.do_code "


            If CentralHospital = "Y" Then
                strSqlQuery += " and p.mh_code in ('" & System.Web.HttpContext.Current.Session("HoCode").ToString.Trim() & "') "
            End If

            strSqlQuery += "  UNION ALL "
            ' Branch 11 reads mretmast rows tied to pbillmast bills through mretdetl and negates
            ' mrn_netamt. The bill's serial and date are kept, so these rows group with branch 10.
            strSqlQuery += "  SELECT 11 sl,IR.ric_slno,IR.ri_no, "
            strSqlQuery += "    c.cuc_name, "
            strSqlQuery += "    c.cu_code , "
            strSqlQuery += "    pt.pt_no, "
            strSqlQuery += "    pt.ptc_ptname , "
            strSqlQuery += "    p.bmc_slno billslno, "
            strSqlQuery += "    p.bm_no billno, "
            strSqlQuery += "    p.bmd_date bildlate, "
            strSqlQuery += "    'PBL' bltype, "
            strSqlQuery += "    (NVL(mrn_netamt,0))*-1 amt, "
            strSqlQuery += "    d.doc_name, "
            strSqlQuery += " null admitdate,"
            strSqlQuery += " null dischargedate,"
            strSqlQuery += "  '' admitdoctor,IR.ric_status reimb_status"
            strSqlQuery += " ,ric_Remarks ,ric_checkremarks,ric_ackremarks,ric_returnremarks,RID_DUEDATE,RID_RECVDDATE "
            If CentralHospitalNew = "Y" Then

                strSqlQuery += "   ,IRD.INSCL_ITEMCODE,INS_CHECKLISTMAST.INSCL_ITEMNAME, "
                strSqlQuery += "  NVL(ric_RECVD,'N')recv,"
                strSqlQuery += "  NVL(ric_CHECKED,'N')chk,"
                strSqlQuery += "   NVL(ric_ACKD,'N')ack,"
                strSqlQuery += "  NVL(ric_RETURNED,'N')ret"
            End If
            strSqlQuery += "  FROM customer c, "
            strSqlQuery += "    pbillmast p, "
            strSqlQuery += "    mretmast m, "
            strSqlQuery += "    doctor d, "
            strSqlQuery += "    patient pt,INS_REIMBURSMENTMAST IR,INS_CHECKLISTMAST "
            If CentralHospitalNew = "Y" Then
                strSqlQuery += " , INS_REIMBURSMENTDETL IRD"
            End If
            ' The customer comes from the mretmast row m.
            strSqlQuery += "  WHERE c.cu_code(+) =m.cu_code "
            If CentralHospitalNew = "Y" Then
                strSqlQuery += " AND IR.ric_slno = IRD.ric_slno "
                strSqlQuery += " AND IRD.INSCL_ITEMCODE= INS_CHECKLISTMAST.INSCL_ITEMCODE "
            End If
            strSqlQuery += "  AND m.mrc_cacr    IN('C','R') "

            If Mode = "Y" Then
                strSqlQuery += " AND IR.RIC_moduleslno= p.bmc_slno "
                strSqlQuery += "  AND IR.RID_DATE             >= To_Date('" & Format(Fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                strSqlQuery += "  AND IR.RID_DATE           <= To_Date('" & Format(Tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            Else
                ' Outside Mode "Y", the mretmast date mrd_date decides.
                strSqlQuery += "  AND mrd_date             >= To_Date('" & Format(Fdte, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                strSqlQuery += "  AND mrd_date             <= To_Date('" & Format(Tdte, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            End If

            If bill_no <> "" Then
                strSqlQuery += "  and p.bmc_slno = ? "
                objCommand.Parameters.AddWithValue("?", bill_no)
            End If

            If pt_no <> "" Then
                strSqlQuery += " and  p.pt_no = ? "
                objCommand.Parameters.AddWithValue("?", pt_no)
            End If

            If pt_name <> "" Then

                strSqlQuery += " and pt.ptc_ptname LIKE ? "
                objCommand.Parameters.AddWithValue("?", "%" & pt_name.Trim().ToUpper.Replace("'", "") & "%")

            End If

            strSqlQuery += "  AND IR.RIC_BILLTYPE            = 'PBL' "
            ' m is linked to the bill only through this correlated subquery on mretdetl. The claim
            ' test and the bill's cancel test inside it touch only outer tables. When either
            ' fails, the subquery is empty and IN rejects the row, which has the same effect as
            ' placing them in the main WHERE clause.
            strSqlQuery += "  AND m.mrc_slno    IN "
            strSqlQuery += "    (SELECT mrc_slno "
            strSqlQuery += "    FROM mretdetl "
            strSqlQuery += "    WHERE bmc_slno            =p.bmc_slno "
            strSqlQuery += " AND IR.RIC_moduleslno=   p.bmc_slno "
            strSqlQuery += "    AND NVL(p.BMC_CANCEL ,'N')='N' "
            strSqlQuery += "    ) "
            ' A cancelled mretmast row is skipped even when its bill is valid.
            strSqlQuery += "  AND NVL(M.MRC_CANCEL ,'N')='N' "
            strSqlQuery += "  AND pt.pt_no(+)           = p.pt_no "
            strSqlQuery += "  AND p.do_code             = d.do_code "

            If CentralHospital = "Y" Then
                strSqlQuery += " and p.mh_code in ('" & System.Web.HttpContext.Current.Session("HoCode").ToString.Trim() & "') "
            End If

            ' This closes the inline view. Everything after it filters, groups and sorts the
            ' view's rows.
            strSqlQuery += "  ) "

            ' These placeholders come after all the branch placeholders in the text, so their
            ' parameters are added last. For example, pt_no set, bill_no and pt_name empty,
            ' bill_type "BIL" and dis_mode "SEL" give ten pt_no parameters and then one for
            ' bltype: eleven in all, in text order. "SEL" in either argument drops its test, and
            ' "SEL" in both adds no WHERE clause.
            If bill_type <> "SEL" And dis_mode <> "SEL" Then
                strSqlQuery += " where bltype = ? "
                objCommand.Parameters.AddWithValue("?", bill_type)
                strSqlQuery += " and reimb_status = ? "
                objCommand.Parameters.AddWithValue("?", dis_mode)
            ElseIf bill_type <> "SEL" And dis_mode = "SEL" Then
                strSqlQuery += " where bltype = ? "
                objCommand.Parameters.AddWithValue("?", bill_type)
            ElseIf bill_type = "SEL" And dis_mode <> "SEL" Then
                strSqlQuery += " where reimb_status = ? "
                objCommand.Parameters.AddWithValue("?", dis_mode)
            End If

            ' The grouping takes every shown column except the amount. Rows that differ only in
            ' Amt or sl therefore merge, which nets each bill with its refunds. A column added to
            ' the outer select must be added here as well.
            strSqlQuery += "GROUP BY cuc_name,ric_slno,ri_no, "
            strSqlQuery += "  cu_code ,trunc(billdate), "
            strSqlQuery += "  pt_no, "
            strSqlQuery += "  ptc_ptname, "
            strSqlQuery += "  billslno, "
            strSqlQuery += "  billno, "
            strSqlQuery += "  TO_CHAR(billdate,'dd/MM/yyyy'), "
            strSqlQuery += "  bltype, "
            strSqlQuery += "  doc_name, "
            strSqlQuery += "  TO_CHAR(admitdate,'dd/MM/yyyy'),"
            strSqlQuery += " TO_CHAR(dischargedate,'dd/MM/yyyy'),"
            strSqlQuery += "   admitdoctor,reimb_status,ric_Remarks ,ric_checkremarks,ric_ackremarks,ric_returnremarks,TO_CHAR(RID_DUEDATE,'dd/MM/yyyy'),TO_CHAR(RID_RECVDDATE,'dd/MM/yyyy')  "
            ' The detail columns repeat here so that "D" groups each bill per checklist item. They
            ' must match the select list added under the same test above.
            If DtlChkdisplay = "D" Then
                strSqlQuery += " ,INSCL_ITEMCODE,INSCL_ITEMNAME "
                strSqlQuery += " ,recv "
                strSqlQuery += " ,chk "
                strSqlQuery += " ,ack "
                strSqlQuery += ", ret "
            End If
            ' bldate is the alias of trunc(billdate), which Oracle allows in ORDER BY. Rows sort
            ' by day and then by bill type within the day.
            strSqlQuery += "ORDER BY bldate, "
            strSqlQuery += "  bltype"


            ' The text is assigned only once it is complete. By then the parameter collection
            ' holds one entry per ? in the same order.
            objCommand.CommandText = strSqlQuery

            ' Load reads every row and builds the table's columns from the reader's schema, using
            ' the names of the outer select such as credit and bldate. Using closes the reader
            ' before the connection.
            Using objDBReader As OleDbDataReader = objCommand.ExecuteReader()
                objDatatable.Load(objDBReader)
            End Using
            objDBConnector.Close()


            Return objDatatable

        Catch ex As Exception
            ' The log line holds the class and method names, the exception message and the
            ' request's RawUrl. The exception object itself is passed along to SaveTextToFile.
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers can tell the two outcomes apart: Nothing means the query failed, while an
            ' empty DataTable means no rows matched.
            Return Nothing
        Finally
            ' Finally runs on both the return path and the error path, so the command and the
            ' connection are released either way.
            objCommand.Dispose()
            objDBConnector.Dispose()
        End Try
    End Function

  
End Class
