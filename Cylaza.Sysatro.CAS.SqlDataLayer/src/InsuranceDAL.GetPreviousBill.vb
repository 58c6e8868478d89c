' Builds a single Oracle query from sixteen SELECT branches joined by UNION ALL and loads its rows
' into a DataTable for a day-based date window. The branches cover the 'Consolidate OP', 'OP',
' 'Pharmacy', 'Billing' and 'IP' modules, and each includes its refund or return rows and its
' COPAYDED split rows. Every branch returns the same 29 columns in the same order. Refund amounts
' are negated, so adding up a column offsets bills against their refunds. Optional patient,
' customer and hospital filters are added to each branch as positional ? markers, with OleDb
' parameters added in the same order. Type switches whole module groups on or off, and a failure
' is logged and returned as Nothing.
Imports System.Data.SqlClient
Imports FentaVo.Sysatro.CAS.Core
Imports FentaVo.Sysatro.CAS.Core.CommonUtility
Partial Public Class InsuranceDAL

    Public Function GetPreviousBill(PtNo As String, Type As String, BillFrom As Date, BillTo As Date, Optional CuCode As String = "") As DataTable
        ' Created before the Try because the Catch block needs it to log. It also supplies the
        ' connection string and the clinical user.
        Dim _setings As New AppSettings
        Dim sWhere As String = ""
        ' Declared outside the Try so that the Finally block can close the connection even when
        ' opening or querying fails.
        Dim OleCon As New System.Data.OleDb.OleDbConnection
        ' This one command collects the parameters for all sixteen branches. Its Parameters
        ' collection grows as each branch's filters are added, and the final text is assigned only
        ' at the end.
        Dim OleCmd As New System.Data.OleDb.OleDbCommand
        ' Filled once by Load from the reader. If no branch matches, it still gets the 29 columns
        ' from the query and has zero rows.
        Dim dt As New DataTable
        ' Grows by concatenation into one statement. Each fragment ends with a space, so the next
        ' keyword does not run into the previous token.
        Dim sSql As String = ""

        Try
            ' The SQL below uses Oracle syntax: (+) outer joins, NVL, DECODE, INITCAP, TO_CHAR and
            ' TO_DATE. The connection from this setting must therefore reach an Oracle database
            ' through OLE DB.
            OleCon.ConnectionString = _setings.GetConnectionString
            ' Opened before any SQL is built. If opening fails, the Catch logs the error and the
            ' method returns Nothing without running anything.
            OleCon.Open()
            ' Copies the clinical-user setting into sClinicalUser, a member declared outside this
            ' method. Nothing in the query text depends on it.
            sClinicalUser = _setings.GetClinicalUser
            ' Binds the command to the open connection. ExecuteReader at the end needs an open
            ' connection attached to the command.
            OleCmd.Connection = OleCon
            ' In a UNION, the column names come from the first SELECT. So the aliases in this
            ' branch become the DataTable's column names, and every later branch must match them
            ' in position and type, not by name.
            sSql = "SELECT 'Consolidate OP' modules, "
            ' TYPE sets the row kind within a module. In 'Consolidate OP' and 'IP', '1' is the
            ' bill, '2' its refund, '3' the COPAYDED split of the bill and '4' the split refund.
            ' 'Pharmacy' and 'OP' use the labels differently, as noted at those branches.
            sSql += "  '1' TYPE, "
            sSql += "  customer.cuc_name, "
            ' The date is sent twice as text: opd_date as dd/Mon/yyyy here, and dte as dd/MM/yyyy
            ' at column 26. Neither comes back as a date type.
            sSql += "  TO_CHAR (opbillmast.opd_date, 'dd/Mon/yyyy') AS opd_date, "
            sSql += "  INITCAP (patient.ptc_ptname) ptc_ptname, "
            ' Blank placeholders keep the column count at 29. SoapNo is '' in every branch.
            ' billtype is filled only by 'Pharmacy' and 'Billing', and Dofadmi and Dofdischarg
            ' only by 'IP'.
            sSql += "  '' SoapNo, "
            sSql += "  opbillmast.pt_no, "
            sSql += "  opbillmast.op_no, "
            sSql += "  '' billtype, "
            sSql += "  '' Dofadmi, "
            sSql += "  '' Dofdischarg, "
            sSql += "  patinsurance.ins_policyno, "
            sSql += "  INITCAP(insurancemaster.INC_DESC)INC_DESC, "
            sSql += "  INITCAP(DOCTOR.DOC_NAME)DOC_NAME, "
            sSql += "  INITCAP(DEPARTMENT.DPC_DESC)DPC_DESC, "
            ' NVL turns NULL amounts into 0. The numeric columns can then be summed or subtracted
            ' without a single NULL making the result NULL.
            sSql += "  NVL (opbillmast.opn_gross, 0) opn_gross, "
            sSql += "  NVL (opbillmast.opn_discount, 0) opn_discount, "
            ' In this branch, credit is taken without NVL, so it can come back NULL. DUEAMT below
            ' wraps the same column in NVL, so it is still computed as 0 minus collections.
            sSql += "  (opbillmast.OPN_CREDIT) credit, "
            sSql += "  NVL (opbillmast.rpn_ptpayable, 0) rpn_ptpayable, "
            sSql += "  NVL(opbillmast.RPN_TOTDEDUCT,0) deduct, "
            sSql += "  NVL(opbillmast.RPN_TOTCOPAYMENT,0)copayment, "
            ' The claim number comes from the bill itself. The 'OP' and 'Billing' branches put ''
            ' in this position.
            sSql += "  opbillmast.Opc_Insclame Claimno, "
            sSql += "  patinsurance.INC_MEMBERID, "
            sSql += "  DOCTOR.DO_CODE , "
            ' slno is the bill's serial key. The collection subqueries match it against
            ' RECPCOLLECTIONDETL.MODULESLNO, so it must be the same key that collection rows are
            ' stored under.
            sSql += "  opbillmast.opc_slno slno, "
            sSql += "  TO_CHAR (opbillmast.opd_date, 'dd/MM/yyyy')dte, "
            sSql += "  customer.cu_code, "
            ' DUEAMT is credit minus all uncancelled collections for this bill under module code
            ' 'OPC'. Collections are amount + TDS + discount + disputed amount. For example,
            ' credit 1000 with collections 600 + 50 + 0 + 100 gives 1000 - 750 = 250.
            ' NVL(SUM(...),0) handles a bill with no collection rows: SUM returns NULL, NVL makes
            ' it 0, and DUEAMT equals the full credit.
            sSql += "  (NVL (OPN_CREDIT, 0) - (SELECT NVL(SUM(RCN_AMOUNT),0) + NVL(SUM(RSN_TDS),0) + NVL(SUM(RDN_DISCOUNT),0) + NVL(SUM(RCN_DISPUT),0)  FROM RECPCOLLECTIONDETL WHERE MODULESLNO=opbillmast.opc_slno AND MODULES='OPC' AND NVL(RCC_CANCEL,'N')='N')  ) DUEAMT,  "
            ' RECEIVE repeats the same correlated subquery on its own, so the two figures always
            ' add up to NVL(credit,0): 750 + 250 = 1000 in the example above. Collection rows
            ' whose RCC_CANCEL is NULL count as not cancelled.
            sSql += " (SELECT NVL(SUM(RCN_AMOUNT),0) + NVL(SUM(RSN_TDS),0) + NVL(SUM(RDN_DISCOUNT),0) + NVL(SUM(RCN_DISPUT),0)  FROM RECPCOLLECTIONDETL WHERE MODULESLNO=opbillmast.opc_slno AND MODULES='OPC' AND NVL(RCC_CANCEL,'N')='N')   RECEIVE "
            ' Tables are listed with commas and joined by conditions in the WHERE clause. A
            ' condition without (+) is an inner join, so a missing match removes the row.
            sSql += "FROM opbillmast, "
            sSql += "  patient, "
            sSql += "  customer, "
            sSql += "  patinsurance, "
            sSql += "  insurancemaster, "
            sSql += "  DOCTOR, "
            sSql += "  DEPARTMENT, "
            sSql += "  SPECIALITY, "
            sSql += "  users "
            ' Doctor, speciality and department are inner joined here. A bill whose doctor has no
            ' speciality row, or whose speciality has no department row, is left out of this
            ' branch. The next line repeats the same department equality the other way round.
            sSql += "WHERE SPECIALITY.SP_CODE           =DOCTOR.SP_CODE "
            sSql += "AND SPECIALITY.DP_CODE             =DEPARTMENT.DP_CODE "
            sSql += "AND DEPARTMENT.DP_CODE             =SPECIALITY.DP_CODE "
            sSql += "AND opbillmast.DO_CODE             =DOCTOR.DO_CODE "
            ' users is inner joined, so only bills whose us_code exists in users appear. No users
            ' column is selected.
            sSql += "AND opbillmast.us_code             = users.us_code "
            ' In Oracle, (+) marks the optional side of an outer join. The bill is kept when no
            ' customer or patient row matches, and cuc_name and ptc_ptname then come back NULL.
            sSql += "AND opbillmast.cu_code             = customer.cu_code(+) "
            sSql += "AND opbillmast.pt_no               = patient.pt_no(+) "
            ' The insurance chain is outer joined from bill to patinsurance to insurancemaster, so
            ' bills without a policy still appear, with NULL policy, member and insurer columns.
            sSql += "AND patinsurance.in_code           = insurancemaster.in_code(+) "
            sSql += "AND opbillmast.ins_slno            = patinsurance.ins_slno(+) "
            ' A NULL cancel flag is treated as 'N'. Only bills not marked cancelled pass.
            sSql += "AND NVL(Opbillmast.Opn_Cancel,'N') = 'N' "
            ' Only bills whose opc_cacr is 'R' are included. The other 'Consolidate OP' rows use
            ' the same kind of condition on their own tables.
            sSql += "AND opbillmast.opc_cacr            = 'R' "
            ' Format keeps only day, month and year, and the SQL adds 00:00:00 and 23:59:59. So
            ' the time parts of BillFrom and BillTo are ignored: any time on BillTo still covers
            ' that whole day. If BillFrom is later than BillTo, BETWEEN matches nothing.
            sSql += "AND opbillmast.opd_date between  to_date('" & Format(BillFrom, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') and to_date('" & Format(BillTo, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            ' OleDb binds ? markers by position and ignores the "@PtNo" name. Each marker added
            ' here must therefore be matched by a parameter added at the same moment. With PtNo,
            ' CuCode and central mode all active, the sixteen branches bind 48 parameters in the
            ' repeating order PtNo, CuCode, HoCode. This filter compares against the outer-joined
            ' patient.pt_no, so bills without a matching patient row drop out once PtNo is given.
            If Not IsNothing(PtNo) AndAlso PtNo.Length > 0 Then sSql += " AND patient.pt_no=?  " : OleCmd.Parameters.AddWithValue("@PtNo", PtNo)
            ' CuCode filters on the outer-joined customer.cu_code, so rows with no matching
            ' customer are excluded whenever a CuCode is supplied. With CuCode alone set, only 16
            ' parameters are bound, one per branch.
            If Not IsNothing(CuCode) AndAlso CuCode.Length > 0 Then sSql += " AND customer.cu_code=? " : OleCmd.Parameters.AddWithValue("@CuCode", CuCode)
            ' In central-hospital mode, rows are limited to the session's HoCode. This needs a
            ' current HttpContext with "HoCode" in the session. A missing session value makes
            ' ToString throw NullReferenceException, and the Catch then returns Nothing.
            If GetHospitalSettings.CentralHospital Then sSql += " AND opbillmast.mh_code=? " : OleCmd.Parameters.AddWithValue("@HoCode", Web.HttpContext.Current.Session("HoCode").ToString)
            ' "All" skips the module check. Any other value is tested with String.Contains, which
            ' is case-sensitive. "OP" keeps 'Consolidate OP', 'OP' and 'Pharmacy' and empties
            ' 'Billing' and 'IP'. "all" matches no capital letter and empties every branch. A
            ' Nothing Type compares unequal to "All", so Type.Contains throws, and the Catch
            ' returns Nothing.
            If Type <> "All" Then
                If Type.Contains("O") Then
                    ' "AND 1=1" leaves the branch unchanged, and "AND 1=2" makes it return no
                    ' rows. Either way the branch stays in the UNION, so the column layout and the
                    ' number of ? markers are the same for every Type value.
                    sSql += " AND 1=1 "
                Else
                    sSql += " AND 1=2 "
                End If
            End If
            ' UNION ALL keeps every row without removing duplicates. A bill and its refund, or two
            ' refunds with identical values, all stay as separate rows.
            sSql += "UNION ALL "
            sSql += "SELECT 'Consolidate OP' modules, "
            ' TYPE '2' rows are this module's refunds, one row per uncancelled refund of a listed
            ' bill.
            sSql += "  '2' TYPE, "
            sSql += "  customer.cuc_name, "
            sSql += "  TO_CHAR (opbillmast.opd_date, 'dd/Mon/yyyy') AS opd_date , "
            sSql += "  INITCAP (patient.ptc_ptname) ptc_ptname, "
            sSql += "  '' SoapNo, "
            sSql += "  opbillmast.pt_no, "
            sSql += "  opbillmast.op_no, "
            sSql += "  '' billtype , "
            sSql += "  '' Dofadmi, "
            sSql += "  '' Dofdischarg, "
            sSql += "  patinsurance.ins_policyno, "
            sSql += "  INITCAP(insurancemaster.INC_DESC)INC_DESC, "
            sSql += "  INITCAP(DOCTOR.DOC_NAME)DOC_NAME, "
            sSql += "  INITCAP(DEPARTMENT.DPC_DESC)DPC_DESC, "
            ' Refund amounts are multiplied by -1. A refund of 1500 against a bill with gross 1500
            ' shows as -1500, so adding the two rows gives 0.
            sSql += "  NVL (opbillrefundmast.ron_gross, 0)      * -1 opn_gross, "
            sSql += "  NVL (opbillrefundmast.ron_discount, 0)   * -1 opn_discount, "
            sSql += "  NVL (opbillrefundmast.ron_credit, 0)     * -1 credit, "
            sSql += "  NVL (opbillrefundmast.ron_ptpayable, 0)  * -1 rpn_ptpayable , "
            sSql += "  NVL(opbillrefundmast.RON_TOTDEDUCT,0)    *-1 deduct, "
            sSql += "  NVL(opbillrefundmast.RON_TOTCOPAYMENT,0) * -1 copayment, "
            ' Claim number, op_no, slno and dates come from the parent bill. Each refund row
            ' therefore sorts and lines up beside the bill it reverses.
            sSql += "  opbillmast.Opc_Insclame Claimno, "
            sSql += "  patinsurance.INC_MEMBERID, "
            sSql += "  DOCTOR.DO_CODE , "
            sSql += "  opbillmast.opc_slno slno, "
            sSql += "  TO_CHAR (opbillmast.opd_date, 'dd/MM/yyyy')dte, "
            ' Refund rows report 0 for DUEAMT and RECEIVE. Collections are counted only on the
            ' bill rows, so adding up the whole result counts them once.
            sSql += "  customer.cu_code,0 DUEAMT,0 RECEIVE "
            sSql += "FROM opbillrefundmast, "
            sSql += "  opbillmast, "
            sSql += "  patient, "
            sSql += "  customer, "
            sSql += "  patinsurance, "
            sSql += "  insurancemaster, "
            sSql += "  doctor, "
            sSql += "  department, "
            sSql += "  Speciality "
            ' Refunds are inner joined to their bill through opc_slno. A bill with no refund
            ' produces no row here, and a bill with two refunds produces two.
            sSql += "WHERE opbillmast.opc_slno                  = opbillrefundmast.opc_slno "
            sSql += "AND opbillmast.cu_code                     = customer.cu_code(+) "
            sSql += "AND opbillmast.pt_no                       = patient.pt_no(+) "
            sSql += "AND patinsurance.in_code                   = insurancemaster.in_code(+) "
            sSql += "AND opbillmast.ins_slno                    = patinsurance.ins_slno(+) "
            sSql += "AND opbillmast.DO_CODE                     =doctor.DO_CODE "
            sSql += "AND speciality.SP_CODE                     =doctor.SP_CODE "
            sSql += "AND department.DP_CODE                     =speciality.DP_CODE "
            ' The 'R' condition is checked on the refund's own roc_cacr. This branch does not
            ' filter on the bill's opc_cacr.
            sSql += "AND opbillrefundmast.roc_cacr              = 'R' "
            sSql += "AND NVL (opbillmast.opn_cancel, 'N')       = 'N' "
            ' Both the bill and the refund must be uncancelled. Cancelling either one removes the
            ' refund row.
            sSql += "AND NVL (opbillrefundmast.roc_cancel, 'N') = 'N' "
            ' The window is on the parent bill's opd_date. No refund-table date is tested, so a
            ' refund appears whenever its bill's date falls in the range.
            sSql += "AND opbillmast.opd_date  between  to_date('" & Format(BillFrom, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') and to_date('" & Format(BillTo, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            ' This second set of markers continues the positional count. With PtNo alone set, this
            ' is parameter 2, and the first branch's PtNo was parameter 1.
            If Not IsNothing(PtNo) AndAlso PtNo.Length > 0 Then sSql += " AND patient.pt_no=?  " : OleCmd.Parameters.AddWithValue("@PtNo", PtNo)
            If Not IsNothing(CuCode) AndAlso CuCode.Length > 0 Then sSql += " AND customer.cu_code=? " : OleCmd.Parameters.AddWithValue("@CuCode", CuCode)
            If GetHospitalSettings.CentralHospital Then sSql += " AND opbillmast.mh_code=? " : OleCmd.Parameters.AddWithValue("@HoCode", Web.HttpContext.Current.Session("HoCode").ToString)
            If Type <> "All" Then
                If Type.Contains("O") Then
                    sSql += " AND 1=1 "
                Else
                    sSql += " AND 1=2 "
                End If
            End If
            sSql += "UNION ALL "
            sSql += "SELECT 'Consolidate OP' modules, "
            ' TYPE '3' marks bills split under the COPAYDED columns. Each such bill appears once
            ' as TYPE '1' under its main customer and again here under the split customer.
            sSql += "  '3' TYPE, "
            sSql += "  customer.cuc_name, "
            sSql += "  TO_CHAR (opbillmast.opd_date, 'dd/Mon/yyyy') AS opd_date, "
            sSql += "  INITCAP (patient.ptc_ptname) ptc_ptname, "
            sSql += "  '' SoapNo, "
            sSql += "  opbillmast.pt_no, "
            sSql += "  opbillmast.op_no, "
            sSql += "  '' billtype, "
            sSql += "  '' Dofadmi, "
            sSql += "  '' Dofdischarg, "
            sSql += "  patinsurance.ins_policyno, "
            sSql += "  INITCAP(insurancemaster.INC_DESC)INC_DESC, "
            sSql += "  INITCAP(DOCTOR.DOC_NAME)DOC_NAME, "
            sSql += "  INITCAP(DEPARTMENT.DPC_DESC)DPC_DESC, "
            sSql += "  NVL (opbillmast.opn_gross, 0)opn_gross, "
            sSql += "  NVL (opbillmast.opn_discount, 0) opn_discount, "
            ' The split branch takes credit from OPN_COPAYDED_CREDIT and sets rpn_ptpayable,
            ' deduct and copayment to 0. Those amounts are counted only once, on the TYPE '1' row.
            sSql += "  NVL(opbillmast.OPN_COPAYDED_CREDIT,0) credit, "
            sSql += "  0 rpn_ptpayable, "
            sSql += "  0 deduct, "
            sSql += "  0 copayment, "
            sSql += "  opbillmast.Opc_Insclame Claimno, "
            sSql += "  patinsurance.INC_MEMBERID, "
            sSql += "  DOCTOR.DO_CODE , "
            sSql += "  opbillmast.opc_slno slno, "
            sSql += "  TO_CHAR (opbillmast.opd_date, 'dd/MM/yyyy')dte, "
            sSql += "  customer.cu_code,"
            ' This subquery uses the same opc_slno and the same 'OPC' code as the TYPE '1' branch,
            ' so both rows of a split bill subtract the same collections. For example, main credit
            ' 800, split credit 200 and collections 300 give DUEAMT 500 and -100, with RECEIVE 300
            ' on each row.
            sSql += "  (NVL (OPN_COPAYDED_CREDIT, 0) - (SELECT NVL(SUM(RCN_AMOUNT),0) + NVL(SUM(RSN_TDS),0) + NVL(SUM(RDN_DISCOUNT),0) + NVL(SUM(RCN_DISPUT),0)  FROM RECPCOLLECTIONDETL WHERE MODULESLNO=opbillmast.opc_slno AND MODULES='OPC' AND NVL(RCC_CANCEL,'N')='N')  ) DUEAMT,  "
            sSql += " (SELECT NVL(SUM(RCN_AMOUNT),0) + NVL(SUM(RSN_TDS),0) + NVL(SUM(RDN_DISCOUNT),0) + NVL(SUM(RCN_DISPUT),0)  FROM RECPCOLLECTIONDETL WHERE MODULESLNO=opbillmast.opc_slno AND MODULES='OPC' AND NVL(RCC_CANCEL,'N')='N')   RECEIVE "
            sSql += "FROM opbillmast, "
            sSql += "  patient, "
            sSql += "  customer, "
            sSql += "  patinsurance, "
            sSql += "  insurancemaster, "
            sSql += "  DOCTOR, "
            sSql += "  DEPARTMENT, "
            sSql += "  SPECIALITY, "
            sSql += "  users "
            sSql += "WHERE SPECIALITY.SP_CODE            =DOCTOR.SP_CODE "
            sSql += "AND SPECIALITY.DP_CODE              =DEPARTMENT.DP_CODE "
            sSql += "AND DEPARTMENT.DP_CODE              =SPECIALITY.DP_CODE "
            sSql += "AND opbillmast.DO_CODE              =DOCTOR.DO_CODE "
            sSql += "AND opbillmast.us_code              = users.us_code "
            ' The customer is joined through OPC_COPAYDED_CUCODE, so cuc_name, cu_code and the
            ' CuCode filter refer to the split customer, not the bill's main cu_code.
            sSql += "AND opbillmast.OPC_COPAYDED_CUCODE  = customer.cu_code(+) "
            sSql += "AND opbillmast.pt_no                = patient.pt_no(+) "
            sSql += "AND patinsurance.in_code            = insurancemaster.in_code(+) "
            ' Insurance details come from OPC_COPAYDED_INSSLNO, the split's own policy row,
            ' instead of the bill's ins_slno.
            sSql += "AND opbillmast.OPC_COPAYDED_INSSLNO = patinsurance.INS_SLNO(+) "
            sSql += "AND NVL(Opbillmast.Opn_Cancel,'N')  = 'N' "
            ' Only bills flagged 'Y' for the split produce a TYPE '3' row. NULL or any other value
            ' is excluded.
            sSql += "AND opbillmast.OPC_COPAYDED_SPLIT   ='Y' "
            sSql += "AND opbillmast.opc_cacr             = 'R' "
            sSql += "AND opbillmast.opd_date    between  to_date('" & Format(BillFrom, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') and to_date('" & Format(BillTo, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            If Not IsNothing(PtNo) AndAlso PtNo.Length > 0 Then sSql += " AND patient.pt_no=?  " : OleCmd.Parameters.AddWithValue("@PtNo", PtNo)
            If Not IsNothing(CuCode) AndAlso CuCode.Length > 0 Then sSql += " AND customer.cu_code=? " : OleCmd.Parameters.AddWithValue("@CuCode", CuCode)
            If GetHospitalSettings.CentralHospital Then sSql += " AND opbillmast.mh_code=? " : OleCmd.Parameters.AddWithValue("@HoCode", Web.HttpContext.Current.Session("HoCode").ToString)
            If Type <> "All" Then
                If Type.Contains("O") Then
                    sSql += " AND 1=1 "
                Else
                    sSql += " AND 1=2 "
                End If
            End If
            sSql += "UNION ALL "
            sSql += "SELECT 'Consolidate OP' modules, "
            ' TYPE '4' rows are refunds of split bills, shown under the split customer with the
            ' split credit negated.
            sSql += "  '4' TYPE, "
            sSql += "  customer.cuc_name, "
            sSql += "  TO_CHAR (opbillmast.opd_date, 'dd/Mon/yyyy') AS opd_date , "
            sSql += "  INITCAP (patient.ptc_ptname) ptc_ptname, "
            sSql += "  '' SoapNo, "
            sSql += "  opbillmast.pt_no, "
            sSql += "  opbillmast.op_no, "
            sSql += "  '' billtype , "
            sSql += "  '' Dofadmi, "
            sSql += "  '' Dofdischarg, "
            sSql += "  patinsurance.ins_policyno, "
            sSql += "  INITCAP(insurancemaster.INC_DESC)INC_DESC, "
            sSql += "  INITCAP(DOCTOR.DOC_NAME)DOC_NAME, "
            sSql += "  INITCAP(DEPARTMENT.DPC_DESC)DPC_DESC, "
            sSql += "  NVL (opbillrefundmast.ron_gross, 0)           * -1 opn_gross, "
            sSql += "  NVL (opbillrefundmast.ron_discount, 0)        * -1 opn_discount, "
            ' Only the split credit is carried from the refund, as RON_COPAYDED_CREDIT times -1.
            ' The patient-payable, deduct and copayment amounts are 0, as in TYPE '3'.
            sSql += "  NVL (opbillrefundmast.RON_COPAYDED_CREDIT, 0) * -1 credit, "
            sSql += "  0 rpn_ptpayable , "
            sSql += "  0 deduct, "
            sSql += "  0 copayment, "
            sSql += "  opbillmast.Opc_Insclame Claimno, "
            sSql += "  patinsurance.INC_MEMBERID, "
            sSql += "  DOCTOR.DO_CODE , "
            sSql += "  opbillmast.opc_slno slno, "
            sSql += "  TO_CHAR (opbillmast.opd_date, 'dd/MM/yyyy')dte, "
            sSql += "  customer.cu_code,0 DUEAMT,0 RECEIVE "
            sSql += "FROM opbillrefundmast, "
            sSql += "  opbillmast, "
            sSql += "  patient, "
            sSql += "  customer, "
            sSql += "  patinsurance, "
            sSql += "  insurancemaster, "
            sSql += "  doctor, "
            sSql += "  department, "
            sSql += "  Speciality "
            sSql += "WHERE opbillmast.opc_slno                  = opbillrefundmast.opc_slno "
            ' The customer comes from the parent bill's OPC_COPAYDED_CUCODE, so a split refund
            ' lines up with its TYPE '3' bill under the same customer.
            sSql += "AND opbillmast.OPC_COPAYDED_CUCODE         = customer.cu_code(+) "
            sSql += "AND opbillmast.pt_no                       = patient.pt_no(+) "
            sSql += "AND patinsurance.in_code                   = insurancemaster.in_code(+) "
            sSql += "AND opbillmast.OPC_COPAYDED_INSSLNO        = patinsurance.INS_SLNO(+) "
            sSql += "AND opbillmast.DO_CODE                     =doctor.DO_CODE "
            sSql += "AND opbillmast.OPC_COPAYDED_SPLIT          ='Y' "
            ' Both the bill and the refund must carry the 'Y' split flag. A refund not flagged for
            ' the split adds no TYPE '4' row, even for a split bill.
            sSql += "AND opbillrefundmast.ROC_COPAYDED_SPLIT    ='Y' "
            sSql += "AND speciality.SP_CODE                     =doctor.SP_CODE "
            sSql += "AND department.DP_CODE                     =speciality.DP_CODE "
            sSql += "AND opbillrefundmast.roc_cacr              = 'R' "
            sSql += "AND NVL (opbillmast.opn_cancel, 'N')       = 'N' "
            sSql += "AND NVL (opbillrefundmast.roc_cancel, 'N') = 'N' "
            sSql += "AND opbillmast.opd_date     between  to_date('" & Format(BillFrom, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') and to_date('" & Format(BillTo, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            If Not IsNothing(PtNo) AndAlso PtNo.Length > 0 Then sSql += " AND patient.pt_no=?  " : OleCmd.Parameters.AddWithValue("@PtNo", PtNo)
            If Not IsNothing(CuCode) AndAlso CuCode.Length > 0 Then sSql += " AND customer.cu_code=? " : OleCmd.Parameters.AddWithValue("@CuCode", CuCode)
            If GetHospitalSettings.CentralHospital Then sSql += " AND opbillmast.mh_code=? " : OleCmd.Parameters.AddWithValue("@HoCode", Web.HttpContext.Current.Session("HoCode").ToString)
            If Type <> "All" Then
                If Type.Contains("O") Then
                    sSql += " AND 1=1 "
                Else
                    sSql += " AND 1=2 "
                End If
            End If
            sSql += "UNION ALL "
            ' The 'OP' module reads receiptmast. TYPE '1' is the receipt and TYPE '2' its refund,
            ' and the same Type letter O as 'Consolidate OP' turns it on or off.
            sSql += "SELECT 'OP' modules, "
            sSql += "  '1' TYPE, "
            sSql += "  customer.cuc_name, "
            sSql += "  TO_CHAR (receiptmast.rpd_date, 'dd/Mon/yyyy') AS opd_date, "
            ' NVL turns a missing patient name into 'N', and DECODE then uses the name stored on
            ' the receipt. A receipt with no patient row shows Receiptmast.Ptc_Name. A patient
            ' whose stored name is exactly 'N' also falls back to the receipt's name.
            sSql += "  INITCAP (DECODE(NVL(patient.ptc_ptname,'N'),'N',Receiptmast.Ptc_Name,patient.ptc_ptname)) ptc_ptname, "
            sSql += "  '' SoapNo, "
            sSql += "  receiptmast.pt_no, "
            ' rp_no is aliased as op_no, so ORDER BY position 8 compares receipt numbers with the
            ' bill numbers from other branches in the same column.
            sSql += "  receiptmast.rp_no AS op_no, "
            sSql += "  '' billtype, "
            sSql += "  '' Dofadmi, "
            sSql += "  '' Dofdischarg, "
            sSql += "  patinsurance.ins_policyno, "
            sSql += "  INITCAP(insurancemaster.INC_DESC)INC_DESC, "
            sSql += "  INITCAP(DOCTOR.DOC_NAME)DOC_NAME, "
            sSql += "  INITCAP(DEPARTMENT.DPC_DESC)DPC_DESC, "
            sSql += "  NVL (receiptmast.rpn_groamt, 0) opn_gross, "
            sSql += "  NVL (receiptmast.rpn_disamt, 0) opn_discount, "
            sSql += "  (receiptmast.RPN_CREDIT) credit, "
            sSql += "  NVL (receiptmast.rpn_ptpayable, 0) rpn_ptpayable , "
            sSql += "  NVL (receiptmast.rpn_totdeduct, 0) deduct, "
            sSql += "  NVL(receiptmast.RPN_TOTCOPAYMENT,0)copayment, "
            ' Receipts have no claim number column, so '' keeps the position filled.
            sSql += "  '' Claimno, "
            sSql += "  patinsurance.INC_MEMBERID, "
            sSql += "  DOCTOR.DO_CODE , "
            sSql += "  receiptmast.rpc_slno slno, "
            sSql += "  TO_CHAR (receiptmast.rpd_date, 'dd/MM/yyyy')dte, "
            sSql += "  customer.cu_code, "
            ' Collections for receipts are looked up under module code 'OPR', keyed by RPC_SLNO. A
            ' receipt and a 'Consolidate OP' bill with equal serials do not share collections.
            sSql += "  (NVL (RECEIPTMAST.RPN_CREDIT, 0) - (SELECT NVL(SUM(RCN_AMOUNT),0) + NVL(SUM(RSN_TDS),0) + NVL(SUM(RDN_DISCOUNT),0) + NVL(SUM(RCN_DISPUT),0)  FROM RECPCOLLECTIONDETL WHERE MODULESLNO=RECEIPTMAST.RPC_SLNO AND MODULES='OPR' AND NVL(RCC_CANCEL,'N')='N')  ) DUEAMT,  "
            sSql += " (SELECT NVL(SUM(RCN_AMOUNT),0) + NVL(SUM(RSN_TDS),0) + NVL(SUM(RDN_DISCOUNT),0) + NVL(SUM(RCN_DISPUT),0)  FROM RECPCOLLECTIONDETL WHERE MODULESLNO=RECEIPTMAST.RPC_SLNO AND MODULES='OPR' AND NVL(RCC_CANCEL,'N')='N')   RECEIVE "
            sSql += "  FROM receiptmast, "
            sSql += "  patient, "
            sSql += "  customer, "
            sSql += "  patinsurance, "
            sSql += "  insurancemaster, "
            sSql += "  doctor, "
            sSql += "  speciality, "
            sSql += "  department "
            ' Doctor, speciality and department are all outer joined in this branch. A receipt
            ' without a doctor is still listed, with NULL DOC_NAME and DPC_DESC.
            sSql += "WHERE receiptmast.DO_CODE           =doctor.DO_CODE(+) "
            sSql += "AND patinsurance.IN_CODE            =insurancemaster.IN_CODE(+) "
            sSql += "AND speciality.SP_CODE(+)           =doctor.SP_CODE "
            sSql += "AND speciality.DP_CODE              =department.DP_CODE(+) "
            sSql += "AND receiptmast.cu_code             = customer.cu_code(+) "
            sSql += "AND receiptmast.pt_no               = patient.pt_no(+) "
            sSql += "AND receiptmast.ins_slno            = patinsurance.ins_slno(+) "
            ' Only receipts flagged 'R' in rpc_cacr and not cancelled are included. A NULL cancel
            ' flag counts as not cancelled.
            sSql += "AND receiptmast.rpc_cacr            = 'R' "
            sSql += "AND NVL(Receiptmast.Rpc_Cancel,'N') = 'N' "
            sSql += "AND receiptmast.rpd_date    between  to_date('" & Format(BillFrom, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') and to_date('" & Format(BillTo, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            If Not IsNothing(PtNo) AndAlso PtNo.Length > 0 Then sSql += " AND patient.pt_no=?  " : OleCmd.Parameters.AddWithValue("@PtNo", PtNo)
            If Not IsNothing(CuCode) AndAlso CuCode.Length > 0 Then sSql += " AND customer.cu_code=? " : OleCmd.Parameters.AddWithValue("@CuCode", CuCode)
            ' The hospital filter uses receiptmast.mh_code, the table that drives this branch.
            If GetHospitalSettings.CentralHospital Then sSql += " AND receiptmast.mh_code=? " : OleCmd.Parameters.AddWithValue("@HoCode", Web.HttpContext.Current.Session("HoCode").ToString)
            If Type <> "All" Then
                If Type.Contains("O") Then
                    sSql += " AND 1=1 "
                Else
                    sSql += " AND 1=2 "
                End If
            End If
            sSql += "UNION ALL "
            sSql += "SELECT 'OP' modules, "
            sSql += "  '2' TYPE, "
            sSql += "  customer.cuc_name, "
            sSql += "  TO_CHAR (receiptmast.rpd_date, 'dd/Mon/yyyy') AS opd_date, "
            sSql += "  INITCAP (DECODE(NVL(patient.ptc_ptname,'N'),'N',Receiptmast.Ptc_Name,patient.ptc_ptname)) ptc_ptname, "
            sSql += "  '' SoapNo, "
            sSql += "  receiptmast.pt_no, "
            sSql += "  receiptmast.rp_no AS op_no, "
            sSql += "  '' billtype, "
            sSql += "  '' Dofadmi, "
            sSql += "  '' Dofdischarg, "
            sSql += "  patinsurance.ins_policyno, "
            sSql += "  INITCAP(insurancemaster.INC_DESC)INC_DESC, "
            sSql += "  INITCAP(DOCTOR.DOC_NAME)DOC_NAME, "
            sSql += "  INITCAP(DEPARTMENT.DPC_DESC)DPC_DESC, "
            ' Refund-receipt amounts are negated so they offset the receipt they belong to when
            ' the column is summed.
            sSql += "  NVL (refundreceiptmast.rfn_groamt, 0)      * -1 opn_gross, "
            sSql += "  NVL (refundreceiptmast.rfn_disamt, 0)      * -1 opn_discount, "
            ' RPN_RTCREDIT has no table prefix, so Oracle looks for it among the joined tables.
            ' Adding a column with that name to another joined table would make the reference
            ' ambiguous and fail the whole query.
            sSql += "  NVL(RPN_RTCREDIT,0)                        * -1 credit, "
            sSql += "  NVL (refundreceiptmast.rpn_rtptpayable, 0) * -1 rpn_ptpayable , "
            sSql += "  NVL (refundreceiptmast.RPN_RTTOTDEDUCT, 0) * -1 deduct , "
            sSql += "  NVL(refundreceiptmast.RPN_RTTOTCOPAYMENT,0)* -1 copayment, "
            sSql += "  '' Claimno, "
            sSql += "  patinsurance.INC_MEMBERID, "
            sSql += "  DOCTOR.DO_CODE , "
            sSql += "  receiptmast.rpc_slno slno, "
            sSql += "  TO_CHAR (receiptmast.rpd_date, 'dd/MM/yyyy')dte, "
            sSql += "  customer.cu_code,0 DUEAMT,0 RECEIVE  "
            sSql += "FROM refundreceiptmast, "
            sSql += "  receiptmast, "
            sSql += "  patient, "
            sSql += "  customer, "
            sSql += "  patinsurance, "
            sSql += "  insurancemaster, "
            sSql += "  doctor, "
            sSql += "  speciality, "
            sSql += "  department "
            sSql += "WHERE doctor.DO_CODE(+)                     =receiptmast.DO_CODE "
            sSql += "AND patinsurance.IN_CODE                    =insurancemaster.IN_CODE(+) "
            sSql += "AND doctor.SP_CODE                          =speciality.SP_CODE(+) "
            sSql += "AND speciality.DP_CODE                      =department.DP_CODE(+) "
            ' Refunds are inner joined to their receipt by rpc_slno. A receipt with two refunds
            ' gives two TYPE '2' rows.
            sSql += "AND refundreceiptmast.rpc_slno              = receiptmast.rpc_slno "
            ' The customer here comes from the refund's rfc_cu_code, not the receipt's cu_code. So
            ' the CuCode filter matches the refund's own customer.
            sSql += "AND refundreceiptmast.rfc_cu_code           = customer.cu_code(+) "
            sSql += "AND receiptmast.pt_no                       = patient.pt_no(+) "
            sSql += "AND receiptmast.ins_slno                    = patinsurance.ins_slno(+) "
            sSql += "AND refundreceiptmast.rfc_cacr              = 'R' "
            sSql += "AND NVL (receiptmast.rpc_cancel, 'N')       = 'N' "
            sSql += "AND NVL (refundreceiptmast.rfc_cancel, 'N') = 'N' "
            ' Only refunds with no roc_slno are included. Refunds that carry one are skipped in
            ' this branch.
            sSql += "AND refundreceiptmast.roc_slno             IS NULL "
            ' The window is on the original receipt's rpd_date, and opd_date shows that date too.
            ' The refund's own date plays no part.
            sSql += "AND receiptmast.rpd_date      between  to_date('" & Format(BillFrom, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') and to_date('" & Format(BillTo, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            If Not IsNothing(PtNo) AndAlso PtNo.Length > 0 Then sSql += " AND patient.pt_no=?  " : OleCmd.Parameters.AddWithValue("@PtNo", PtNo)
            If Not IsNothing(CuCode) AndAlso CuCode.Length > 0 Then sSql += " AND customer.cu_code=? " : OleCmd.Parameters.AddWithValue("@CuCode", CuCode)
            If GetHospitalSettings.CentralHospital Then sSql += " AND receiptmast.mh_code=? " : OleCmd.Parameters.AddWithValue("@HoCode", Web.HttpContext.Current.Session("HoCode").ToString)
            If Type <> "All" Then
                If Type.Contains("O") Then
                    sSql += " AND 1=1 "
                Else
                    sSql += " AND 1=2 "
                End If
            End If
            sSql += "UNION ALL "
            ' The 'Pharmacy' module: TYPE '1' is the bill, and the later branches add the split
            ' bill and the grouped returns. All of them depend on the letter P in Type.
            sSql += "SELECT 'Pharmacy' modules, "
            sSql += "  '1' TYPE, "
            sSql += "  customer.cuc_name, "
            sSql += "  TO_CHAR (pbillmast.bmd_date, 'dd/Mon/yyyy') AS opd_date, "
            ' Falls back to Pbillmast.Hoc_Ptname when no patient row matches or the patient name
            ' is NULL, in the same way as the 'OP' name fallback.
            sSql += "  INITCAP (DECODE(NVL(patient.ptc_ptname,'N'),'N',Pbillmast.Hoc_Ptname,patient.ptc_ptname)) ptc_ptname, "
            sSql += "  '' SoapNo, "
            sSql += "  pbillmast.pt_no, "
            sSql += "  pbillmast.bm_no op_no, "
            ' billtype passes BMC_IPOP through as stored. Only 'Pharmacy' and 'Billing' fill this
            ' column.
            sSql += "  (pbillmast.BMC_IPOP) billtype, "
            sSql += "  '' Dofadmi, "
            sSql += "  '' Dofdischarg, "
            sSql += "  patinsurance.ins_policyno, "
            sSql += "  INITCAP(insurancemaster.INC_DESC)INC_DESC, "
            sSql += "  INITCAP(DOCTOR.DOC_NAME)DOC_NAME, "
            sSql += "  INITCAP(DEPARTMENT.DPC_DESC)DPC_DESC, "
            sSql += "  NVL (pbillmast.bmn_gramt, 0) opn_gross, "
            sSql += "  NVL (pbillmast.bmn_disamt, 0) opn_discount, "
            sSql += "  NVL(pbillmast.BMN_CREDIT,0)credit, "
            sSql += "  NVL (pbillmast.rpn_ptpayable, 0) rpn_ptpayable, "
            ' Pharmacy bills have no deduct amount, so 0 keeps the column numeric for the UNION.
            sSql += "  0 deduct, "
            sSql += "  NVL(pbillmast.rpn_totcopayment,0)copayment, "
            sSql += "  pbillmast.Bmc_Insclame Claimno, "
            sSql += "  patinsurance.INC_MEMBERID, "
            sSql += "  DOCTOR.DO_CODE , "
            sSql += "  pbillmast.bmc_slno slno, "
            sSql += "  TO_CHAR (pbillmast.bmd_date, 'dd/MM/yyyy')dte, "
            sSql += "  customer.cu_code, "
            ' Collections for pharmacy bills are matched under module code 'PBL' with the bill's
            ' BMC_SLNO. The split branch below uses the same pair.
            sSql += "  (NVL (PBILLMAST.BMN_CREDIT, 0) - (SELECT NVL(SUM(RCN_AMOUNT),0) + NVL(SUM(RSN_TDS),0) + NVL(SUM(RDN_DISCOUNT),0) + NVL(SUM(RCN_DISPUT),0)  FROM RECPCOLLECTIONDETL WHERE MODULESLNO=PBILLMAST.BMC_SLNO AND MODULES='PBL' AND NVL(RCC_CANCEL,'N')='N')  ) DUEAMT,  "
            sSql += " (SELECT NVL(SUM(RCN_AMOUNT),0) + NVL(SUM(RSN_TDS),0) + NVL(SUM(RDN_DISCOUNT),0) + NVL(SUM(RCN_DISPUT),0)  FROM RECPCOLLECTIONDETL WHERE MODULESLNO=PBILLMAST.BMC_SLNO AND MODULES='PBL' AND NVL(RCC_CANCEL,'N')='N')   RECEIVE "
            sSql += "FROM pbillmast, "
            sSql += "  patient, "
            sSql += "  customer, "
            sSql += "  patinsurance, "
            sSql += "  insurancemaster, "
            sSql += "  doctor, "
            sSql += "  department, "
            sSql += "  speciality "
            ' Doctor, speciality and department are inner joined. A pharmacy bill whose doctor is
            ' missing or has no speciality and department is not listed.
            sSql += "WHERE doctor.DO_CODE              =pbillmast.DO_CODE "
            sSql += "AND speciality.SP_CODE            =doctor.SP_CODE "
            sSql += "AND speciality.DP_CODE            =department.DP_CODE "
            sSql += "AND patient.pt_no(+)              = pbillmast.pt_no "
            sSql += "AND pbillmast.cu_code             = customer.cu_code(+) "
            sSql += "AND pbillmast.ins_slno            = patinsurance.ins_slno(+) "
            sSql += "AND patinsurance.IN_CODE          =insurancemaster.IN_CODE(+) "
            ' bmc_cacr has no table prefix. It resolves to pbillmast only while no other joined
            ' table has a column with that name.
            sSql += "AND bmc_cacr                      = 'R' "
            sSql += "AND NVL(Pbillmast.Bmc_Cancel,'N') = 'N' "
            sSql += "AND pbillmast.bmd_date     between  to_date('" & Format(BillFrom, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') and to_date('" & Format(BillTo, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            If Not IsNothing(PtNo) AndAlso PtNo.Length > 0 Then sSql += " AND patient.pt_no=?  " : OleCmd.Parameters.AddWithValue("@PtNo", PtNo)
            If Not IsNothing(CuCode) AndAlso CuCode.Length > 0 Then sSql += " AND customer.cu_code=? " : OleCmd.Parameters.AddWithValue("@CuCode", CuCode)
            ' The hospital filter here is Pbillmast.mh_code. Oracle identifiers without quotes
            ' ignore case, so the mixed casing has no effect.
            If GetHospitalSettings.CentralHospital Then sSql += " AND Pbillmast.mh_code=? " : OleCmd.Parameters.AddWithValue("@HoCode", Web.HttpContext.Current.Session("HoCode").ToString)
            If Type <> "All" Then
                If Type.Contains("P") Then
                    sSql += " AND 1=1 "
                Else
                    sSql += " AND 1=2 "
                End If
            End If
            sSql += "UNION ALL "
            sSql += "SELECT 'Pharmacy' modules, "
            ' This split-bill branch uses TYPE '2', and so do the grouped pharmacy returns below.
            ' Within 'Pharmacy', TYPE alone does not tell these two row kinds apart.
            sSql += "  '2' TYPE, "
            sSql += "  customer.cuc_name, "
            sSql += "  TO_CHAR (pbillmast.bmd_date, 'dd/Mon/yyyy') AS opd_date, "
            sSql += "  INITCAP (DECODE(NVL(patient.ptc_ptname,'N'),'N',Pbillmast.Hoc_Ptname,patient.ptc_ptname)) ptc_ptname, "
            sSql += "  '' SoapNo, "
            sSql += "  pbillmast.pt_no, "
            sSql += "  pbillmast.bm_no op_no, "
            sSql += "  (pbillmast.BMC_IPOP) billtype, "
            sSql += "  '' Dofadmi, "
            sSql += "  '' Dofdischarg, "
            sSql += "  patinsurance.ins_policyno, "
            sSql += "  INITCAP(insurancemaster.INC_DESC)INC_DESC, "
            sSql += "  INITCAP(DOCTOR.DOC_NAME)DOC_NAME, "
            sSql += "  INITCAP(DEPARTMENT.DPC_DESC)DPC_DESC, "
            sSql += "  NVL (pbillmast.bmn_gramt, 0) opn_gross, "
            sSql += "  NVL (pbillmast.bmn_disamt, 0) opn_discount, "
            ' The split credit comes from BMN_COPAYDED_CREDIT. The other payable amounts are 0, so
            ' they stay on the TYPE '1' row only.
            sSql += "  NVL(pbillmast.BMN_COPAYDED_CREDIT,0) credit, "
            sSql += "  0 rpn_ptpayable, "
            sSql += "  0 deduct, "
            sSql += "  0 copayment, "
            sSql += "  pbillmast.Bmc_Insclame Claimno, "
            sSql += "  patinsurance.INC_MEMBERID, "
            sSql += "  DOCTOR.DO_CODE , "
            sSql += "  pbillmast.bmc_slno slno, "
            sSql += "  TO_CHAR (pbillmast.bmd_date, 'dd/MM/yyyy')dte, "
            sSql += "  customer.cu_code,  "
            ' Uses the same 'PBL' subquery and BMC_SLNO as the TYPE '1' row, so both rows of a
            ' split pharmacy bill subtract the same collections.
            sSql += "  (NVL (PBILLMAST.BMN_COPAYDED_CREDIT, 0) - (SELECT NVL(SUM(RCN_AMOUNT),0) + NVL(SUM(RSN_TDS),0) + NVL(SUM(RDN_DISCOUNT),0) + NVL(SUM(RCN_DISPUT),0)  FROM RECPCOLLECTIONDETL WHERE MODULESLNO=PBILLMAST.BMC_SLNO AND MODULES='PBL' AND NVL(RCC_CANCEL,'N')='N')  ) DUEAMT,  "
            sSql += " (SELECT NVL(SUM(RCN_AMOUNT),0) + NVL(SUM(RSN_TDS),0) + NVL(SUM(RDN_DISCOUNT),0) + NVL(SUM(RCN_DISPUT),0)  FROM RECPCOLLECTIONDETL WHERE MODULESLNO=PBILLMAST.BMC_SLNO AND MODULES='PBL' AND NVL(RCC_CANCEL,'N')='N')   RECEIVE "
            sSql += "FROM pbillmast, "
            sSql += "  patient, "
            sSql += "  customer, "
            sSql += "  patinsurance, "
            sSql += "  insurancemaster, "
            sSql += "  doctor, "
            sSql += "  department, "
            sSql += "  speciality "
            sSql += "WHERE doctor.DO_CODE               =pbillmast.DO_CODE "
            sSql += "AND speciality.SP_CODE             =doctor.SP_CODE "
            sSql += "AND speciality.DP_CODE             =department.DP_CODE "
            sSql += "AND patient.pt_no(+)               = pbillmast.pt_no "
            ' The customer and insurance come from the BMC_COPAYDED columns, so this row is
            ' reported and filtered under the split customer and its policy.
            sSql += "AND pbillmast.BMC_COPAYDED_CUCODE  = customer.cu_code(+) "
            sSql += "AND pbillmast.BMC_COPAYDED_INSSLNO = patinsurance.INS_SLNO(+) "
            sSql += "AND patinsurance.IN_CODE           =insurancemaster.IN_CODE(+) "
            sSql += "AND bmc_cacr                       = 'R' "
            sSql += "AND NVL(Pbillmast.Bmc_Cancel,'N')  = 'N' "
            ' Only bills with BMC_COPAYDED_SPLIT = 'Y' produce this row.
            sSql += "AND pbillmast.BMC_COPAYDED_SPLIT   = 'Y' "
            sSql += "AND pbillmast.bmd_date    between  to_date('" & Format(BillFrom, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') and to_date('" & Format(BillTo, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            If Not IsNothing(PtNo) AndAlso PtNo.Length > 0 Then sSql += " AND patient.pt_no=?  " : OleCmd.Parameters.AddWithValue("@PtNo", PtNo)
            If Not IsNothing(CuCode) AndAlso CuCode.Length > 0 Then sSql += " AND customer.cu_code=? " : OleCmd.Parameters.AddWithValue("@CuCode", CuCode)
            If GetHospitalSettings.CentralHospital Then sSql += " AND Pbillmast.mh_code=? " : OleCmd.Parameters.AddWithValue("@HoCode", Web.HttpContext.Current.Session("HoCode").ToString)
            If Type <> "All" Then
                If Type.Contains("P") Then
                    sSql += " AND 1=1 "
                Else
                    sSql += " AND 1=2 "
                End If
            End If
            sSql += "UNION ALL "
            ' The outer query adds up pharmacy return lines produced by the inner query, one row
            ' per group. It has to list the same 29 columns in the same order as every other
            ' branch.
            sSql += "SELECT modules, "
            sSql += "  '2' TYPE, "
            sSql += "  cuc_name, "
            sSql += "  opd_date, "
            sSql += "  ptc_ptname, "
            sSql += "  SoapNo, "
            sSql += "  pt_no, "
            sSql += "  op_no, "
            sSql += "  billtype, "
            sSql += "  Dofadmi, "
            sSql += "  Dofdischarg, "
            sSql += "  ins_policyno, "
            sSql += "  INC_DESC, "
            sSql += "  DOC_NAME, "
            sSql += "  DPC_DESC, "
            ' The amounts were negated in the inner query, so these sums are negative totals for
            ' each group.
            sSql += "  SUM (opn_gross)    AS opn_gross, "
            sSql += "  SUM (opn_discount) AS opn_discount, "
            sSql += "  SUM (credit) credit, "
            sSql += "  SUM (rpn_ptpayable) rpn_ptpayable , "
            ' The inner query has no deduct column, so 0 is supplied here to keep column 20 in
            ' place.
            sSql += "  0 deduct, "
            sSql += "  SUM(copayment)copayment, "
            sSql += "  Claimno, "
            sSql += "  INC_MEMBERID, "
            sSql += "  DO_CODE , "
            ' slno is the original pharmacy bill's bmc_slno, not the return's serial. Each return
            ' row therefore sits beside the bill it came from.
            sSql += "  (bmc_slno)slno, "
            sSql += "  dte, "
            sSql += "  cu_code, "
            sSql += "  DUEAMT,RECEIVE "
            sSql += "FROM "
            ' Joining mretdetl gives one row per return detail line. DISTINCT, including mrc_slno
            ' and bmc_slno, collapses lines that refer to the same bill. For example, a return
            ' with three detail lines against one bill yields one row, so the sum equals the
            ' header amount once. Lines against two different bills yield two rows, and each
            ' carries the full header amounts.
            sSql += "  (SELECT DISTINCT mretmast.mrc_slno, "
            sSql += "    'Pharmacy' modules, "
            sSql += "    customer.cuc_name, "
            sSql += "    TO_CHAR (mretmast.mrd_date,'dd/Mon/yyyy') AS opd_date, "
            ' The fallback name comes from the linked pharmacy bill's Hoc_Ptname, while pt_no and
            ' the patient join come from the return.
            sSql += "    INITCAP (DECODE(NVL(patient.ptc_ptname,'N'),'N',Pbillmast.Hoc_Ptname,patient.ptc_ptname)) ptc_ptname, "
            sSql += "    '' SoapNo, "
            sSql += "    mretmast.pt_no, "
            sSql += "    mretmast.mr_no op_no, "
            sSql += "    (mretmast.MRC_IPOP) billtype, "
            sSql += "    '' Dofadmi, "
            sSql += "    '' Dofdischarg, "
            sSql += "    patinsurance.ins_policyno, "
            sSql += "    INITCAP(insurancemaster.INC_DESC)INC_DESC, "
            sSql += "    INITCAP(DOCTOR.DOC_NAME)DOC_NAME, "
            sSql += "    INITCAP(DEPARTMENT.DPC_DESC)DPC_DESC, "
            ' Header amounts from mretmast are negated, so adding them to the pharmacy bill rows
            ' reduces the totals by the amount returned.
            sSql += "    NVL (mretmast.mrn_gramt, 0)        * -1 opn_gross, "
            sSql += "    NVL (mretmast.mrn_disamt, 0)       * -1 opn_discount, "
            sSql += "    NVL (mretmast.bmn_rtcredit, 0)     * -1 credit, "
            sSql += "    NVL (mretmast.rpn_rtptpayable, 0)  * -1 rpn_ptpayable, "
            sSql += "    NVL(Mretmast.RPN_RTTOTCOPAYMENT,0) * -1 copayment, "
            sSql += "    pbillmast.Bmc_Insclame Claimno, "
            sSql += "    patinsurance.INC_MEMBERID, "
            sSql += "    DOCTOR.DO_CODE , "
            sSql += "    pbillmast.bmc_slno, "
            sSql += "    TO_CHAR (mretmast.mrd_date, 'dd/MM/yyyy')dte, "
            sSql += "    customer.cu_code,0 DUEAMT,0 RECEIVE "
            ' mretdetl links a return to its bills. The inner joins drop any return that has no
            ' detail line or whose detail points at a missing bill.
            sSql += "  FROM mretmast, "
            sSql += "    pbillmast, "
            sSql += "    mretdetl, "
            sSql += "    patient, "
            sSql += "    customer, "
            sSql += "    patinsurance, "
            sSql += "    department, "
            sSql += "    doctor, "
            sSql += "    speciality, "
            sSql += "    insurancemaster "
            sSql += "  WHERE mretmast.DO_CODE              =doctor.DO_CODE(+) "
            sSql += "  AND doctor.SP_CODE                  = speciality.SP_CODE(+) "
            sSql += "  AND speciality.DP_CODE              =department.DP_CODE(+) "
            sSql += "  AND patinsurance.IN_CODE            =insurancemaster.IN_CODE(+) "
            sSql += "  AND mretmast.mrc_slno               = mretdetl.mrc_slno "
            sSql += "  AND pbillmast.bmc_slno              = mretdetl.bmc_slno "
            sSql += "  AND patient.pt_no(+)                = mretmast.pt_no "
            ' The customer comes from the return's cu_code, but insurance comes from the linked
            ' bill's ins_slno, so policy columns follow the bill.
            sSql += "  AND mretmast.cu_code                = customer.cu_code(+) "
            sSql += "  AND pbillmast.ins_slno              = patinsurance.ins_slno(+) "
            sSql += "  AND mretmast.mrc_cacr               = 'R' "
            sSql += "  AND NVL (pbillmast.bmc_cancel, 'N') = 'N' "
            sSql += "  AND NVL (mretmast.mrc_cancel, 'N')  = 'N' "
            ' The window is on the original bill's Bmd_Date, while opd_date shows the return's
            ' date. A return made after the window is still listed if its bill falls inside it.
            sSql += "  AND Pbillmast.Bmd_Date   between  to_date('" & Format(BillFrom, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') and to_date('" & Format(BillTo, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            ' These filters are added inside the inner query, before ") GROUP BY" closes it. Their
            ' ? markers therefore stay in the same text order as the parameters added here.
            If Not IsNothing(PtNo) AndAlso PtNo.Length > 0 Then sSql += " AND patient.pt_no=?  " : OleCmd.Parameters.AddWithValue("@PtNo", PtNo)
            If Not IsNothing(CuCode) AndAlso CuCode.Length > 0 Then sSql += " AND customer.cu_code=? " : OleCmd.Parameters.AddWithValue("@CuCode", CuCode)
            If GetHospitalSettings.CentralHospital Then sSql += " AND Pbillmast.mh_code=? " : OleCmd.Parameters.AddWithValue("@HoCode", Web.HttpContext.Current.Session("HoCode").ToString)
            If Type <> "All" Then
                If Type.Contains("P") Then
                    sSql += " AND 1=1 "
                Else
                    sSql += " AND 1=2 "
                End If
            End If
            ' Closes the inner query. Anything added after this point belongs to the outer grouped
            ' SELECT.
            sSql += "  ) "
            ' Every column of the outer SELECT that is not summed must be listed here, or Oracle
            ' rejects the query. mrc_slno is not grouped, so returns that agree on every listed
            ' column are added into one row.
            sSql += "GROUP BY modules, "
            sSql += "  cuc_name, "
            sSql += "  SoapNo, "
            sSql += "  ins_policyno, "
            sSql += "  op_no, "
            sSql += "  opd_date, "
            sSql += "  ptc_ptname, "
            sSql += "  pt_no, "
            sSql += "  INC_DESC, "
            sSql += "  DOC_NAME, "
            sSql += "  DPC_DESC, "
            sSql += "  billtype, "
            sSql += "  Claimno, "
            sSql += "  INC_MEMBERID, "
            sSql += "  DO_CODE, "
            sSql += "  bmc_slno, "
            sSql += "  dte, "
            sSql += "  cu_code,DUEAMT,RECEIVE "
            sSql += "UNION ALL "
            sSql += "SELECT modules, "
            ' TYPE '3' rows are split pharmacy returns, grouped in the same way as the returns
            ' above but based on the COPAYDED columns.
            sSql += "  '3' TYPE, "
            sSql += "  cuc_name, "
            sSql += "  opd_date, "
            sSql += "  ptc_ptname, "
            sSql += "  SoapNo, "
            sSql += "  pt_no, "
            sSql += "  op_no, "
            sSql += "  billtype, "
            sSql += "  Dofadmi, "
            sSql += "  Dofdischarg, "
            sSql += "  ins_policyno, "
            sSql += "  INC_DESC, "
            sSql += "  DOC_NAME, "
            sSql += "  DPC_DESC, "
            sSql += "  SUM (opn_gross)    AS opn_gross, "
            sSql += "  SUM (opn_discount) AS opn_discount, "
            sSql += "  SUM (credit) credit, "
            sSql += "  SUM (rpn_ptpayable) rpn_ptpayable , "
            sSql += "  0 deduct, "
            sSql += "  SUM(copayment)copayment, "
            sSql += "  Claimno, "
            sSql += "  INC_MEMBERID, "
            sSql += "  DO_CODE , "
            sSql += "  (bmc_slno)slno, "
            sSql += "  dte, "
            sSql += "  cu_code,DUEAMT,RECEIVE "
            sSql += "FROM "
            sSql += "  (SELECT DISTINCT mretmast.mrc_slno, "
            sSql += "    'Pharmacy' modules, "
            sSql += "    customer.cuc_name, "
            sSql += "    TO_CHAR (mretmast.mrd_date,'dd/Mon/yyyy') AS opd_date, "
            sSql += "    INITCAP (DECODE(NVL(patient.ptc_ptname,'N'),'N',Pbillmast.Hoc_Ptname,patient.ptc_ptname)) ptc_ptname, "
            sSql += "    '' SoapNo, "
            sSql += "    mretmast.pt_no, "
            sSql += "    mretmast.mr_no op_no, "
            sSql += "    (mretmast.MRC_IPOP) billtype, "
            sSql += "    '' Dofadmi, "
            sSql += "    '' Dofdischarg, "
            sSql += "    patinsurance.ins_policyno, "
            sSql += "    INITCAP(insurancemaster.INC_DESC)INC_DESC, "
            sSql += "    INITCAP(DOCTOR.DOC_NAME)DOC_NAME, "
            sSql += "    INITCAP(DEPARTMENT.DPC_DESC)DPC_DESC, "
            sSql += "    NVL (mretmast.mrn_gramt, 0)           * -1 opn_gross, "
            sSql += "    NVL (mretmast.mrn_disamt, 0)          * -1 opn_discount, "
            ' Only the split credit is negated from the return. The patient-payable and copayment
            ' amounts are 0.
            sSql += "    NVL (mretmast.MRN_COPAYDED_CREDIT, 0) * -1 credit, "
            sSql += "    0 rpn_ptpayable, "
            sSql += "    0 copayment, "
            sSql += "    pbillmast.Bmc_Insclame Claimno, "
            sSql += "    patinsurance.INC_MEMBERID, "
            sSql += "    DOCTOR.DO_CODE , "
            sSql += "    pbillmast.bmc_slno, "
            sSql += "    TO_CHAR (mretmast.mrd_date, 'dd/MM/yyyy')dte, "
            sSql += "    customer.cu_code,0 DUEAMT,0 RECEIVE "
            sSql += "  FROM mretmast, "
            sSql += "    pbillmast, "
            sSql += "    mretdetl, "
            sSql += "    patient, "
            sSql += "    customer, "
            sSql += "    patinsurance, "
            sSql += "    department, "
            sSql += "    doctor, "
            sSql += "    speciality, "
            sSql += "    insurancemaster "
            sSql += "  WHERE mretmast.DO_CODE              =doctor.DO_CODE(+) "
            sSql += "  AND doctor.SP_CODE                  = speciality.SP_CODE(+) "
            sSql += "  AND speciality.DP_CODE              =department.DP_CODE(+) "
            sSql += "  AND patinsurance.IN_CODE            =insurancemaster.IN_CODE(+) "
            sSql += "  AND mretmast.mrc_slno               = mretdetl.mrc_slno "
            sSql += "  AND pbillmast.bmc_slno              = mretdetl.bmc_slno "
            sSql += "  AND patient.pt_no(+)                = mretmast.pt_no "
            ' The customer comes from the return's MRC_COPAYDED_CUCODE, and insurance from the
            ' linked bill's BMC_COPAYDED_INSSLNO.
            sSql += "  AND mretmast.MRC_COPAYDED_CUCODE    = customer.cu_code(+) "
            sSql += "  AND pbillmast.BMC_COPAYDED_INSSLNO  = patinsurance.INS_SLNO(+) "
            sSql += "  AND mretmast.mrc_cacr               = 'R' "
            ' Only the return's split flag is checked here. Unlike the 'Consolidate OP' split
            ' refunds, the parent bill's split flag is not required.
            sSql += "  AND mretmast.MRC_COPAYDED_SPLIT     = 'Y' "
            sSql += "  AND NVL (pbillmast.bmc_cancel, 'N') = 'N' "
            sSql += "  AND NVL (mretmast.mrc_cancel, 'N')  = 'N' "
            sSql += "  AND Pbillmast.Bmd_Date     between  to_date('" & Format(BillFrom, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') and to_date('" & Format(BillTo, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            If Not IsNothing(PtNo) AndAlso PtNo.Length > 0 Then sSql += " AND patient.pt_no=?  " : OleCmd.Parameters.AddWithValue("@PtNo", PtNo)
            If Not IsNothing(CuCode) AndAlso CuCode.Length > 0 Then sSql += " AND customer.cu_code=? " : OleCmd.Parameters.AddWithValue("@CuCode", CuCode)
            If GetHospitalSettings.CentralHospital Then sSql += " AND Pbillmast.mh_code=? " : OleCmd.Parameters.AddWithValue("@HoCode", Web.HttpContext.Current.Session("HoCode").ToString)
            If Type <> "All" Then
                If Type.Contains("P") Then
                    sSql += " AND 1=1 "
                Else
                    sSql += " AND 1=2 "
                End If
            End If
            sSql += "  ) "
            sSql += "GROUP BY modules, "
            sSql += "  cuc_name, "
            sSql += "  SoapNo, "
            sSql += "  ins_policyno, "
            sSql += "  op_no, "
            sSql += "  opd_date, "
            sSql += "  ptc_ptname, "
            sSql += "  pt_no, "
            sSql += "  INC_DESC, "
            sSql += "  DOC_NAME, "
            sSql += "  DPC_DESC, "
            sSql += "  billtype, "
            sSql += "  Claimno, "
            sSql += "  INC_MEMBERID, "
            sSql += "  DO_CODE, "
            sSql += "  bmc_slno, "
            sSql += "  dte, "
            sSql += "  cu_code,DUEAMT,RECEIVE "
            sSql += "UNION ALL "
            ' The 'Billing' module reads billmast. TYPE '1' is the bill and TYPE '2' its refund,
            ' and both are controlled by the letter B in Type.
            sSql += "SELECT 'Billing' modules, "
            sSql += "  '1' TYPE, "
            sSql += "  customer.cuc_name, "
            sSql += "  TO_CHAR (billmast.bmd_date, 'dd/Mon/yyyy') AS opd_date, "
            ' Uses Billmast.Ptc_Name when no patient row matches, in the same way as the other
            ' name fallbacks.
            sSql += "  Initcap(DECODE(NVL(Patient.Ptc_Ptname,'N'),'N',Billmast.Ptc_Name,patient.ptc_ptname)) ptc_ptname, "
            sSql += "  '' SoapNo, "
            sSql += "  billmast.pt_no, "
            sSql += "  billmast.bm_no op_no, "
            sSql += "  (billmast.BMC_IPOP) billtype, "
            sSql += "  '' Dofadmi, "
            sSql += "  '' Dofdischarg, "
            sSql += "  patinsurance.ins_policyno, "
            sSql += "  INITCAP(insurancemaster.INC_DESC)INC_DESC, "
            sSql += "  INITCAP(DOCTOR.DOC_NAME)DOC_NAME, "
            sSql += "  INITCAP(DEPARTMENT.DPC_DESC)DPC_DESC, "
            sSql += "  NVL (billmast.bmn_groamt, 0) opn_gross, "
            sSql += "  NVL (billmast.bmn_disamt, 0) opn_discount, "
            sSql += "  NVL (billmast.bmn_credit, 0) credit, "
            sSql += "  NVL (billmast.rpn_ptpayable, 0) rpn_ptpayable , "
            sSql += "  0 deduct, "
            sSql += "  NVL(billmast.RPN_TOTCOPAYMENT,0) copayment, "
            ' 'Billing' rows have no claim number, so '' fills column 22.
            sSql += "  ''Claimno, "
            sSql += "  patinsurance.INC_MEMBERID, "
            sSql += "  DOCTOR.DO_CODE , "
            sSql += "  billmast.bmc_slno slno, "
            sSql += "  TO_CHAR (billmast.bmd_date, 'dd/MM/yyyy')dte, "
            sSql += "  customer.cu_code, "
            ' Billing collections are matched under module code 'BIL' with BMC_SLNO. They are kept
            ' apart from 'PBL' even when the serial numbers are equal.
            sSql += "  (NVL (billmast.bmn_credit, 0) - (SELECT NVL(SUM(RCN_AMOUNT),0) + NVL(SUM(RSN_TDS),0) + NVL(SUM(RDN_DISCOUNT),0) + NVL(SUM(RCN_DISPUT),0)  FROM RECPCOLLECTIONDETL WHERE MODULESLNO=BILLMAST.BMC_SLNO AND MODULES='BIL' AND NVL(RCC_CANCEL,'N')='N')  ) DUEAMT,  "
            sSql += " (SELECT NVL(SUM(RCN_AMOUNT),0) + NVL(SUM(RSN_TDS),0) + NVL(SUM(RDN_DISCOUNT),0) + NVL(SUM(RCN_DISPUT),0)  FROM RECPCOLLECTIONDETL WHERE MODULESLNO=BILLMAST.BMC_SLNO AND MODULES='BIL' AND NVL(RCC_CANCEL,'N')='N')   RECEIVE "
            sSql += "FROM billmast, "
            sSql += "  patient, "
            sSql += "  customer, "
            sSql += "  patinsurance, "
            sSql += "  doctor, "
            sSql += "  department, "
            sSql += "  speciality, "
            sSql += "  insurancemaster "
            ' Doctor, speciality and department are inner joined. Billing rows without a full
            ' doctor chain are not listed.
            sSql += "WHERE doctor.DO_CODE             =billmast.DO_CODE "
            sSql += "AND patinsurance.IN_CODE         =insurancemaster.IN_CODE(+) "
            sSql += "AND doctor.SP_CODE               =speciality.SP_CODE "
            sSql += "AND speciality.DP_CODE           =department.DP_CODE "
            sSql += "AND patient.pt_no(+)             = billmast.pt_no "
            sSql += "AND billmast.cu_code             = customer.cu_code(+) "
            sSql += "AND billmast.ins_slno            = patinsurance.ins_slno(+) "
            sSql += "AND billmast.bmc_cacr            = 'R' "
            sSql += "AND NVL(Billmast.Bmc_Cancel,'N') = 'N' "
            sSql += "AND billmast.bmd_date     between  to_date('" & Format(BillFrom, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') and to_date('" & Format(BillTo, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            If Not IsNothing(PtNo) AndAlso PtNo.Length > 0 Then sSql += " AND patient.pt_no=?  " : OleCmd.Parameters.AddWithValue("@PtNo", PtNo)
            If Not IsNothing(CuCode) AndAlso CuCode.Length > 0 Then sSql += " AND customer.cu_code=? " : OleCmd.Parameters.AddWithValue("@CuCode", CuCode)
            If GetHospitalSettings.CentralHospital Then sSql += " AND billmast.mh_code=? " : OleCmd.Parameters.AddWithValue("@HoCode", Web.HttpContext.Current.Session("HoCode").ToString)
            If Type <> "All" Then
                If Type.Contains("B") Then
                    sSql += " AND 1=1 "
                Else
                    sSql += " AND 1=2 "
                End If
            End If
            sSql += "UNION ALL "
            sSql += "SELECT 'Billing' modules, "
            sSql += "  '2' TYPE, "
            sSql += "  customer.cuc_name, "
            sSql += "  TO_CHAR (billmast.bmd_date, 'dd/Mon/yyyy') AS opd_date, "
            sSql += "  INITCAP (DECODE(NVL(patient.ptc_ptname,'N'),'N',Billmast.Ptc_Name,patient.ptc_ptname)) ptc_ptname, "
            sSql += "  '' SoapNo, "
            sSql += "  billmast.pt_no, "
            sSql += "  billmast.bm_no op_no, "
            sSql += "  (billmast.BMC_IPOP) billtype, "
            sSql += "  '' Dofadmi, "
            sSql += "  '' Dofdischarg, "
            sSql += "  patinsurance.ins_policyno, "
            sSql += "  INITCAP(insurancemaster.INC_DESC)INC_DESC, "
            sSql += "  INITCAP(DOCTOR.DOC_NAME)DOC_NAME, "
            sSql += "  INITCAP(DEPARTMENT.DPC_DESC)DPC_DESC , "
            ' Refund-bill amounts are negated so they offset the billing row when summed.
            sSql += "  NVL (refundbillmast.rfn_groamt, 0)      * -1 opn_gross, "
            sSql += "  NVL (refundbillmast.rfn_disamt, 0)      * -1 opn_discount, "
            sSql += "  NVL (refundbillmast.bmn_rtcredit, 0)    * -1 credit, "
            sSql += "  NVL (refundbillmast.rpn_rtptpayable, 0) * -1 rpn_ptpayable , "
            sSql += "  0 deduct, "
            sSql += "  NVL(refundbillmast.RPN_RTTOTCOPAYMENT,0) * -1 copayment, "
            sSql += "  ''Claimno, "
            sSql += "  patinsurance.INC_MEMBERID, "
            sSql += "  DOCTOR.DO_CODE , "
            sSql += "  billmast.bmc_slno slno, "
            sSql += "  TO_CHAR (billmast.bmd_date, 'dd/MM/yyyy')dte, "
            sSql += "  customer.cu_code,0 DUEAMT,0 RECEIVE "
            sSql += "FROM billmast, "
            sSql += "  refundbillmast, "
            sSql += "  patient, "
            sSql += "  customer, "
            sSql += "  patinsurance, "
            sSql += "  insurancemaster, "
            sSql += "  speciality, "
            sSql += "  Doctor, "
            sSql += "  department "
            sSql += "WHERE doctor.DO_CODE                     =billmast.DO_CODE "
            sSql += "AND patinsurance.IN_CODE                 =insurancemaster.IN_CODE(+) "
            sSql += "AND Speciality.SP_CODE                   =doctor.SP_CODE "
            sSql += "AND department.DP_CODE                   =Speciality.DP_CODE "
            ' Refunds are inner joined to their bill by bmc_slno. Each uncancelled refund gives
            ' one row.
            sSql += "AND billmast.bmc_slno                    = refundbillmast.bmc_slno "
            sSql += "AND patient.pt_no(+)                     = billmast.pt_no "
            ' The customer comes from the refund's rfc_cu_code, as in the 'OP' refunds, so the
            ' CuCode filter applies to the refund's customer.
            sSql += "AND refundbillmast.rfc_cu_code           = customer.cu_code(+) "
            sSql += "AND billmast.ins_slno                    = patinsurance.ins_slno(+) "
            sSql += "AND NVL (billmast.bmc_cancel, 'N')       = 'N' "
            sSql += "AND NVL (refundbillmast.rfc_cancel, 'N') = 'N' "
            sSql += "AND refundbillmast.rfc_cacr              = 'R' "
            ' As in the 'OP' refunds, refunds that carry a roc_slno are excluded here.
            sSql += "AND refundbillmast.roc_slno             IS NULL "
            ' The window is on the original bill's bmd_date, and the refund's own date is not
            ' tested.
            sSql += "AND billmast.bmd_date   between  to_date('" & Format(BillFrom, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') and to_date('" & Format(BillTo, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            If Not IsNothing(PtNo) AndAlso PtNo.Length > 0 Then sSql += " AND patient.pt_no=?  " : OleCmd.Parameters.AddWithValue("@PtNo", PtNo)
            If Not IsNothing(CuCode) AndAlso CuCode.Length > 0 Then sSql += " AND customer.cu_code=? " : OleCmd.Parameters.AddWithValue("@CuCode", CuCode)
            If GetHospitalSettings.CentralHospital Then sSql += " AND billmast.mh_code=? " : OleCmd.Parameters.AddWithValue("@HoCode", Web.HttpContext.Current.Session("HoCode").ToString)
            If Type <> "All" Then
                If Type.Contains("B") Then
                    sSql += " AND 1=1 "
                Else
                    sSql += " AND 1=2 "
                End If
            End If
            sSql += "UNION ALL "
            sSql += "SELECT 'IP' modules, "
            sSql += "  '1' TYPE, "
            sSql += "  customer.cuc_name, "
            sSql += "  TO_CHAR (disbillmast.dmd_date, 'dd/Mon/yyyy') AS opd_date, "
            ' The name comes from ipadmiss. No patient table is joined in the 'IP' branches, so
            ' there is no fallback name.
            sSql += "  INITCAP (ipadmiss.ptc_ptname) ptc_ptname, "
            sSql += "  '' SoapNo, "
            sSql += "  disbillmast.pt_no, "
            sSql += "  disbillmast.dm_no op_no, "
            sSql += "  '' billtype, "
            ' Admission and discharge dates are returned only in the 'IP' branches, as dd/MM/yyyy
            ' text.
            sSql += "  TO_CHAR(ipadmiss.IPD_DATE,'dd/MM/yyyy') Dofadmi, "
            sSql += "  TO_CHAR(ipadmiss.DMD_DATE,'dd/MM/yyyy') Dofdischarg, "
            sSql += "  patinsurance.ins_policyno, "
            sSql += "  INITCAP(insurancemaster.INC_DESC)INC_DESC, "
            sSql += "  INITCAP(DOCTOR.DOC_NAME)DOC_NAME, "
            sSql += "  INITCAP(DEPARTMENT.DPC_DESC)DPC_DESC , "
            ' Gross is built from six charge columns, with each NULL counted as 0. For example,
            ' room 2000, service 500, surgery 0, nursing 300, other NULL and visit 200 give 3000.
            sSql += "  ( NVL (disbillmast.dmn_room, 0) + NVL (disbillmast.dmn_service, 0) + NVL (disbillmast.dmn_surgery, 0) + NVL (disbillmast.dmn_nursing, 0) + NVL (disbillmast.dmn_other, 0) + NVL (disbillmast.dmn_visit, 0) ) opn_gross, "
            sSql += "  NVL (disbillmast.dmn_discount, 0) opn_discount, "
            sSql += "  NVL (disbillmast.dmn_credit, 0) credit, "
            sSql += "  NVL (disbillmast.dmn_ptpayable, 0) rpn_ptpayable , "
            sSql += "  0 deduct, "
            sSql += "  NVL(disbillmast.RPN_TOTCOPAYMENT,0) copayment, "
            sSql += "  Disbillmast.Dmc_Insclaim Claimno, "
            sSql += "  patinsurance.INC_MEMBERID, "
            sSql += "  DOCTOR.DO_CODE , "
            sSql += "  DISBILLMAST.DMC_SLNO slno, "
            ' dte is the discharge date from ipadmiss, while opd_date is the bill's dmd_date. For
            ' 'IP' rows the two columns can differ.
            sSql += "  TO_CHAR (ipadmiss.DMD_DATE, 'dd/MM/yyyy')dte, "
            sSql += "  customer.cu_code, "
            ' Inpatient collections are matched under module code 'IPC' with DMC_SLNO.
            sSql += "  (NVL (disbillmast.dmn_credit, 0) - (SELECT NVL(SUM(RCN_AMOUNT),0) + NVL(SUM(RSN_TDS),0) + NVL(SUM(RDN_DISCOUNT),0) + NVL(SUM(RCN_DISPUT),0)  FROM RECPCOLLECTIONDETL WHERE MODULESLNO=DISBILLMAST.DMC_SLNO AND MODULES='IPC' AND NVL(RCC_CANCEL,'N')='N')  ) DUEAMT,  "
            sSql += " (SELECT NVL(SUM(RCN_AMOUNT),0) + NVL(SUM(RSN_TDS),0) + NVL(SUM(RDN_DISCOUNT),0) + NVL(SUM(RCN_DISPUT),0)  FROM RECPCOLLECTIONDETL WHERE MODULESLNO=DISBILLMAST.DMC_SLNO AND MODULES='IPC' AND NVL(RCC_CANCEL,'N')='N')   RECEIVE "
            sSql += "FROM disbillmast, "
            sSql += "  ipadmiss, "
            sSql += "  customer, "
            sSql += "  patinsurance, "
            sSql += "  doctor, "
            sSql += "  department, "
            sSql += "  speciality, "
            sSql += "  insurancemaster "
            sSql += "WHERE disbillmast.DO_CODE           =doctor.DO_CODE "
            sSql += "AND speciality.SP_CODE              =doctor.SP_CODE "
            sSql += "AND department.DP_CODE              =speciality.DP_CODE "
            ' The inner join to ipadmiss drops bills with no admission row. Insurance is reached
            ' through the admission's ins_slno, not through the bill.
            sSql += "AND ipadmiss.ip_no                  = disbillmast.ip_no "
            sSql += "AND disbillmast.cu_code             = customer.cu_code(+) "
            sSql += "AND ipadmiss.ins_slno               = patinsurance.ins_slno(+) "
            sSql += "AND patinsurance.IN_CODE            =insurancemaster.IN_CODE(+) "
            sSql += "AND disbillmast.dmc_cacr            = 'R' "
            sSql += "AND NVL(Disbillmast.Dmc_Cancel,'N') = 'N' "
            sSql += "AND disbillmast.dmd_date     between  to_date('" & Format(BillFrom, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') and to_date('" & Format(BillTo, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            ' With no patient table, the patient filter compares disbillmast.pt_no. Here the PtNo
            ' filter does not depend on a patient row existing.
            If Not IsNothing(PtNo) AndAlso PtNo.Length > 0 Then sSql += " AND disbillmast.pt_no=?  " : OleCmd.Parameters.AddWithValue("@PtNo", PtNo)
            If Not IsNothing(CuCode) AndAlso CuCode.Length > 0 Then sSql += " AND customer.cu_code=? " : OleCmd.Parameters.AddWithValue("@CuCode", CuCode)
            If GetHospitalSettings.CentralHospital Then sSql += " AND disbillmast.mh_code=? " : OleCmd.Parameters.AddWithValue("@HoCode", Web.HttpContext.Current.Session("HoCode").ToString)
            If Type <> "All" Then
                If Type.Contains("I") Then
                    sSql += " AND 1=1 "
                Else
                    sSql += " AND 1=2 "
                End If
            End If
            sSql += "UNION ALL "
            sSql += "SELECT 'IP' modules, "
            sSql += "  '2' TYPE, "
            sSql += "  customer.cuc_name, "
            sSql += "  TO_CHAR (disbillmast.dmd_date, 'dd/Mon/yyyy') AS opd_date, "
            sSql += "  INITCAP (ipadmiss.ptc_ptname) ptc_ptname, "
            sSql += "  '' SoapNo, "
            sSql += "  disbillmast.pt_no, "
            sSql += "  disbillmast.dm_no op_no, "
            sSql += "  '' billtype, "
            sSql += "  TO_CHAR(ipadmiss.IPD_DATE,'dd/MM/yyyy') Dofadmi, "
            sSql += "  TO_CHAR(ipadmiss.DMD_DATE,'dd/MM/yyyy') Dofdischarg, "
            sSql += "  patinsurance.ins_policyno, "
            sSql += "  INITCAP(insurancemaster.INC_DESC)INC_DESC, "
            sSql += "  INITCAP(DOCTOR.DOC_NAME)DOC_NAME, "
            sSql += "  INITCAP(DEPARTMENT.DPC_DESC)DPC_DESC , "
            ' Inpatient refund amounts are negated to offset the discharge bill when summed.
            sSql += "  NVL (iprefundmast.rin_gross, 0)     * -1 opn_gross, "
            sSql += "  NVL (iprefundmast.rin_discount, 0)  * -1 opn_discount, "
            sSql += "  NVL (iprefundmast.rin_credit, 0)    * -1 credit, "
            sSql += "  NVL (iprefundmast.rin_ptpayable, 0) * -1 rpn_ptpayable , "
            sSql += "  0 deduct, "
            sSql += "  NVL(iprefundmast.RIN_TOTCOPAYMENT,0) * -1 copayment, "
            sSql += "  Disbillmast.Dmc_Insclaim Claimno, "
            sSql += "  patinsurance.INC_MEMBERID, "
            sSql += "  DOCTOR.DO_CODE , "
            sSql += "  DISBILLMAST.DMC_SLNO slno, "
            sSql += "  TO_CHAR (ipadmiss.DMD_DATE, 'dd/MM/yyyy')dte, "
            sSql += "  customer.cu_code,0 DUEAMT,0 RECEIVE "
            sSql += "FROM disbillmast, "
            sSql += "  iprefundmast, "
            sSql += "  ipadmiss, "
            sSql += "  customer, "
            sSql += "  patinsurance, "
            sSql += "  insurancemaster, "
            sSql += "  doctor, "
            sSql += "  department, "
            sSql += "  speciality "
            sSql += "WHERE patinsurance.IN_CODE             =insurancemaster.IN_CODE(+) "
            ' Refunds link to the bill by dmc_slno. Unlike the 'OP' and 'Billing' refunds, no
            ' roc_slno condition is applied.
            sSql += "AND iprefundmast.dmc_slno              = disbillmast.dmc_slno "
            sSql += "AND ipadmiss.ip_no                     = disbillmast.ip_no "
            sSql += "AND disbillmast.DO_CODE                =doctor.DO_CODE "
            sSql += "AND speciality.SP_CODE                 =doctor.SP_CODE "
            sSql += "AND department.DP_CODE                 =speciality.DP_CODE "
            sSql += "AND disbillmast.cu_code                = customer.cu_code(+) "
            sSql += "AND ipadmiss.ins_slno                  = patinsurance.ins_slno(+) "
            sSql += "AND iprefundmast.ric_cacr              = 'R' "
            sSql += "AND NVL (disbillmast.dmc_cancel, 'N')  = 'N' "
            sSql += "AND NVL (iprefundmast.ric_cancel, 'N') = 'N' "
            sSql += "AND disbillmast.dmd_date    between  to_date('" & Format(BillFrom, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') and to_date('" & Format(BillTo, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            If Not IsNothing(PtNo) AndAlso PtNo.Length > 0 Then sSql += " AND disbillmast.pt_no=?  " : OleCmd.Parameters.AddWithValue("@PtNo", PtNo)
            If Not IsNothing(CuCode) AndAlso CuCode.Length > 0 Then sSql += " AND customer.cu_code=? " : OleCmd.Parameters.AddWithValue("@CuCode", CuCode)
            If GetHospitalSettings.CentralHospital Then sSql += " AND disbillmast.mh_code=? " : OleCmd.Parameters.AddWithValue("@HoCode", Web.HttpContext.Current.Session("HoCode").ToString)
            If Type <> "All" Then
                If Type.Contains("I") Then
                    sSql += " AND 1=1 "
                Else
                    sSql += " AND 1=2 "
                End If
            End If
            sSql += "UNION ALL "
            sSql += "SELECT 'IP' modules, "
            sSql += "  '3' TYPE, "
            sSql += "  customer.cuc_name, "
            sSql += "  TO_CHAR (disbillmast.dmd_date, 'dd/Mon/yyyy') AS opd_date, "
            sSql += "  INITCAP (ipadmiss.ptc_ptname) ptc_ptname, "
            sSql += "  '' SoapNo, "
            sSql += "  disbillmast.pt_no, "
            sSql += "  disbillmast.dm_no op_no, "
            sSql += "  '' billtype, "
            sSql += "  TO_CHAR(ipadmiss.IPD_DATE,'dd/MM/yyyy') Dofadmi, "
            sSql += "  TO_CHAR(ipadmiss.DMD_DATE,'dd/MM/yyyy') Dofdischarg, "
            sSql += "  patinsurance.ins_policyno, "
            sSql += "  INITCAP(insurancemaster.INC_DESC)INC_DESC, "
            sSql += "  INITCAP(DOCTOR.DOC_NAME)DOC_NAME, "
            sSql += "  INITCAP(DEPARTMENT.DPC_DESC)DPC_DESC , "
            sSql += "  ( NVL (disbillmast.dmn_room, 0) + NVL (disbillmast.dmn_service, 0) + NVL (disbillmast.dmn_surgery, 0) + NVL (disbillmast.dmn_nursing, 0) + NVL (disbillmast.dmn_other, 0) + NVL (disbillmast.dmn_visit, 0) ) opn_gross, "
            sSql += "  NVL (disbillmast.dmn_discount, 0) opn_discount, "
            ' The split credit comes from DMN_COPAYDED_CREDIT. The other payable amounts are 0 and
            ' stay on the TYPE '1' row.
            sSql += "  NVL(disbillmast.DMN_COPAYDED_CREDIT,0) credit, "
            sSql += "  0 rpn_ptpayable , "
            sSql += "  0 deduct, "
            sSql += "  0 copayment, "
            sSql += "  Disbillmast.Dmc_Insclaim Claimno, "
            sSql += "  patinsurance.INC_MEMBERID, "
            sSql += "  DOCTOR.DO_CODE , "
            sSql += "  DISBILLMAST.DMC_SLNO slno, "
            sSql += "  TO_CHAR (ipadmiss.DMD_DATE, 'dd/MM/yyyy')dte, "
            sSql += "  customer.cu_code, "
            ' This is the same 'IPC' and DMC_SLNO subquery as in TYPE '1', so both rows of a split
            ' discharge bill subtract the same collections.
            sSql += "  (NVL (disbillmast.DMN_COPAYDED_CREDIT, 0) - (SELECT NVL(SUM(RCN_AMOUNT),0) + NVL(SUM(RSN_TDS),0) + NVL(SUM(RDN_DISCOUNT),0) + NVL(SUM(RCN_DISPUT),0)  FROM RECPCOLLECTIONDETL WHERE MODULESLNO=DISBILLMAST.DMC_SLNO AND MODULES='IPC' AND NVL(RCC_CANCEL,'N')='N')  ) DUEAMT,  "
            sSql += " (SELECT NVL(SUM(RCN_AMOUNT),0) + NVL(SUM(RSN_TDS),0) + NVL(SUM(RDN_DISCOUNT),0) + NVL(SUM(RCN_DISPUT),0)  FROM RECPCOLLECTIONDETL WHERE MODULESLNO=DISBILLMAST.DMC_SLNO AND MODULES='IPC' AND NVL(RCC_CANCEL,'N')='N')   RECEIVE "
            sSql += "FROM disbillmast, "
            sSql += "  ipadmiss, "
            sSql += "  customer, "
            sSql += "  patinsurance, "
            sSql += "  doctor, "
            sSql += "  department, "
            sSql += "  speciality, "
            sSql += "  insurancemaster "
            sSql += "WHERE disbillmast.DO_CODE            =doctor.DO_CODE "
            sSql += "AND speciality.SP_CODE               =doctor.SP_CODE "
            sSql += "AND department.DP_CODE               =speciality.DP_CODE "
            sSql += "AND ipadmiss.ip_no                   = disbillmast.ip_no "
            ' Only discharge bills flagged 'Y' produce this row. Customer and policy come from the
            ' DMC_COPAYDED columns.
            sSql += "AND disbillmast.DMC_COPAYDED_SPLIT   = 'Y' "
            sSql += "AND disbillmast.DMC_COPAYDED_CUCODE  = customer.cu_code(+) "
            sSql += "AND disbillmast.DMC_COPAYDED_INSSLNO = patinsurance.INS_SLNO(+) "
            sSql += "AND patinsurance.IN_CODE             =insurancemaster.IN_CODE(+) "
            sSql += "AND disbillmast.dmc_cacr             = 'R' "
            sSql += "AND NVL(Disbillmast.Dmc_Cancel,'N')  = 'N' "
            sSql += "AND disbillmast.dmd_date    between  to_date('" & Format(BillFrom, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') and to_date('" & Format(BillTo, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            If Not IsNothing(PtNo) AndAlso PtNo.Length > 0 Then sSql += " AND disbillmast.pt_no=?  " : OleCmd.Parameters.AddWithValue("@PtNo", PtNo)
            If Not IsNothing(CuCode) AndAlso CuCode.Length > 0 Then sSql += " AND customer.cu_code=? " : OleCmd.Parameters.AddWithValue("@CuCode", CuCode)
            If GetHospitalSettings.CentralHospital Then sSql += " AND disbillmast.mh_code=? " : OleCmd.Parameters.AddWithValue("@HoCode", Web.HttpContext.Current.Session("HoCode").ToString)
            If Type <> "All" Then
                If Type.Contains("I") Then
                    sSql += " AND 1=1 "
                Else
                    sSql += " AND 1=2 "
                End If
            End If
            sSql += "UNION ALL "
            sSql += "SELECT 'IP' modules, "
            sSql += "  '4' TYPE, "
            sSql += "  customer.cuc_name, "
            sSql += "  TO_CHAR (disbillmast.dmd_date, 'dd/Mon/yyyy') AS opd_date, "
            sSql += "  INITCAP (ipadmiss.ptc_ptname) ptc_ptname, "
            sSql += "  '' SoapNo, "
            sSql += "  disbillmast.pt_no, "
            sSql += "  disbillmast.dm_no op_no, "
            sSql += "  '' billtype, "
            sSql += "  TO_CHAR(ipadmiss.IPD_DATE,'dd/MM/yyyy') Dofadmi, "
            sSql += "  TO_CHAR(ipadmiss.DMD_DATE,'dd/MM/yyyy') Dofdischarg, "
            sSql += "  patinsurance.ins_policyno, "
            sSql += "  INITCAP(insurancemaster.INC_DESC)INC_DESC, "
            sSql += "  INITCAP(DOCTOR.DOC_NAME)DOC_NAME, "
            sSql += "  INITCAP(DEPARTMENT.DPC_DESC)DPC_DESC , "
            sSql += "  NVL (iprefundmast.rin_gross, 0)           * -1 opn_gross, "
            sSql += "  NVL (iprefundmast.rin_discount, 0)        * -1 opn_discount, "
            ' Only the refund's split credit, RIN_COPAYDED_CREDIT, is negated. The other payable
            ' amounts are 0.
            sSql += "  NVL (iprefundmast.RIN_COPAYDED_CREDIT, 0) * -1 credit, "
            sSql += "  0 rpn_ptpayable , "
            sSql += "  0 deduct, "
            sSql += "  0 copayment, "
            sSql += "  Disbillmast.Dmc_Insclaim Claimno, "
            sSql += "  patinsurance.INC_MEMBERID, "
            sSql += "  DOCTOR.DO_CODE , "
            ' This branch puts ipadmiss.ip_no in slno, whereas the other three 'IP' branches use
            ' DMC_SLNO. Code that matches rows on slno must allow for this.
            sSql += "  ipadmiss.ip_no slno, "
            sSql += "  TO_CHAR (ipadmiss.DMD_DATE, 'dd/MM/yyyy')dte, "
            sSql += "  customer.cu_code,0 DUEAMT,0 RECEIVE "
            sSql += "FROM disbillmast, "
            sSql += "  iprefundmast, "
            sSql += "  ipadmiss, "
            sSql += "  customer, "
            sSql += "  patinsurance, "
            sSql += "  insurancemaster, "
            sSql += "  doctor, "
            sSql += "  department, "
            sSql += "  speciality "
            sSql += "WHERE patinsurance.IN_CODE             =insurancemaster.IN_CODE(+) "
            sSql += "AND iprefundmast.dmc_slno              = disbillmast.dmc_slno "
            sSql += "AND ipadmiss.ip_no                     = disbillmast.ip_no "
            sSql += "AND disbillmast.DO_CODE                =doctor.DO_CODE "
            sSql += "AND speciality.SP_CODE                 =doctor.SP_CODE "
            sSql += "AND department.DP_CODE                 =speciality.DP_CODE "
            sSql += "AND disbillmast.DMC_COPAYDED_SPLIT     = 'Y' "
            ' The customer comes from the refund's RIC_COPAYDED_CUCODE, and the policy from the
            ' bill's DMC_COPAYDED_INSSLNO.
            sSql += "AND iprefundmast.RIC_COPAYDED_CUCODE   = customer.cu_code(+)"
            ' Both the bill and the refund must carry the 'Y' split flag, as in the 'Consolidate
            ' OP' split refunds.
            sSql += "AND iprefundmast.RIC_COPAYDED_SPLIT    = 'Y' "
            sSql += "AND disbillmast.DMC_COPAYDED_INSSLNO   = patinsurance.INS_SLNO(+) "
            sSql += "AND iprefundmast.ric_cacr              = 'R' "
            sSql += "AND NVL (disbillmast.dmc_cancel, 'N')  = 'N' "
            sSql += "AND NVL (iprefundmast.ric_cancel, 'N') = 'N' "
            sSql += "AND disbillmast.dmd_date    between  to_date('" & Format(BillFrom, "dd/MM/yyyy") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') and to_date('" & Format(BillTo, "dd/MM/yyyy") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            If Not IsNothing(PtNo) AndAlso PtNo.Length > 0 Then sSql += " AND disbillmast.pt_no=?  " : OleCmd.Parameters.AddWithValue("@PtNo", PtNo)
            If Not IsNothing(CuCode) AndAlso CuCode.Length > 0 Then sSql += " AND customer.cu_code=? " : OleCmd.Parameters.AddWithValue("@CuCode", CuCode)
            If GetHospitalSettings.CentralHospital Then sSql += " AND disbillmast.mh_code=? " : OleCmd.Parameters.AddWithValue("@HoCode", Web.HttpContext.Current.Session("HoCode").ToString)
            If Type <> "All" Then
                If Type.Contains("I") Then
                    sSql += " AND 1=1 "
                Else
                    sSql += " AND 1=2 "
                End If
            End If
            ' The ORDER BY applies to the whole union and uses column positions: 3 cuc_name, 1
            ' modules, 4 opd_date, 8 op_no, 17 opn_discount descending, 6 SoapNo, 2 TYPE. Position
            ' 4 is dd/Mon/yyyy text, so it compares character by character, starting with the day.
            ' Adding or moving a column shifts these positions.
            sSql += "ORDER BY 3,1,4,8,17 DESC,6,2"
            ' The full text is assigned only after every branch has added its parameters. At this
            ' point the count of ? markers equals Parameters.Count.
            OleCmd.CommandText = sSql
            ' Load reads every row before the Using block disposes the reader. The reader must be
            ' finished before the connection is closed below.
            Using dr As System.Data.OleDb.OleDbDataReader = OleCmd.ExecuteReader
                dt.Load(dr)
            End Using
            ' Closing here and again in Finally is harmless, because closing an OleDbConnection
            ' that is already closed does nothing.
            OleCon.Close()
            ' Returning inside the Try still runs the Finally block before the caller receives the
            ' table.
            Return dt
        Catch ex As Exception
            ' Logs the class and method names from reflection, the exception message and the
            ' request's RawUrl. The handler reads HttpContext.Current.Request, so outside a web
            ' request it would throw again instead of returning Nothing.
            _setings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Failures return Nothing instead of an empty table. This lets callers tell an error
            ' apart from a window that has no rows.
            Return Nothing
        Finally
            ' Runs on both the success and the failure path, so the connection is always closed
            ' once the method exits.
            OleCon.Close()
        End Try
    End Function

End Class
