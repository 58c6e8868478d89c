' Reads and writes refund requests for bills, OP receipts and IP/OP advances in an Oracle database
' through OleDb, and returns results as DataTables or scalar strings. The listing queries feed a
' request that SaveRefundRequest stores as one REFUNDREQMAST row plus REFUNDREQDETL lines in a
' single transaction. SaveProcedureApprovalStaus and CancelRefundRequest later update those rows
' by RRC_SLNO. Many methods share the class-level connection and command and dispose both in
' Finally; several declare local ones of the same names instead. Values are bound to positional ?
' markers, so each AddWithValue must follow its marker's place in the text.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web
Imports System.Globalization
Public Class RefundRequestDAL

    ''' <summary>
    ''' Supplies the connection string each method opens with and the SaveTextToFile logging that
    ''' the catch blocks call.
    ''' </summary>
    Dim _appSetting As New AppSettings
    ''' <summary>
    ''' Connection shared by the methods that do not declare their own; each of those sets its
    ''' connection string, opens it and disposes it in Finally within the same call.
    ''' </summary>
    Dim _sqlCon As New OleDb.OleDbConnection
    ''' <summary>
    ''' Transaction begun by SaveRefundRequest, CancelRefundRequest and GetPrintCount on the shared
    ''' connection and assigned to the shared command, so the statements those methods run belong to
    ''' it.
    ''' </summary>
    Dim _oleDbTrans As OleDb.OleDbTransaction
    ''' <summary>
    ''' Command shared like the connection; methods usually clear its Parameters before binding,
    ''' because OleDb matches ? markers to parameters purely by position and a leftover value would
    ''' shift every later one.
    ''' </summary>
    Dim _OleDbCommand As New OleDb.OleDbCommand
    Dim _genFun As New ClassDbFunctions
    ''' <summary>
    ''' Holds the clinical user read from AppSettings; only GetSmcSlnoFromSampleCollection assigns
    ''' it.
    ''' </summary>
    Dim sClinicalUser As String = ""
    'for bill Request to billing
    ''' <summary>
    ''' Get Billing details based on date
    ''' </summary>
    ''' <param name="fromdate">Date</param>
    ''' <returns>Datatable</returns>
    Public Function GetBillingDetailsForRefundApprovalByatient(ByVal fromdate As Date, ByVal todate As Date, Optional ByVal sFilterConditions As String = "", Optional ByVal mhcode As String = "", Optional ByVal ptno As String = "", Optional ByVal billno As String = "") As DataTable
        ' The result starts as an empty DataTable, so a search that matches nothing returns zero
        ' rows, while any exception returns Nothing; callers have to test for both outcomes.
        GetBillingDetailsForRefundApprovalByatient = New DataTable
        Dim Qry As String = ""
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            ' Clearing before the first marker is added keeps values bound by an earlier query on
            ' the shared command from shifting the positions used here.
            _OleDbCommand.Parameters.Clear()
            ' The four UNION ALL branches must produce the same number of columns in the same
            ' order. Oracle names the result columns after this first branch, which is why the
            ' later branches alias their own columns (RP_NO BM_NO, RPC_CACR BMC_CACR and so on) to
            ' these names.
            Qry = "   select  'Billing' BillType,billmast.IP_NO, BM_NO, to_char(bmd_date,'dd/mm/yyyy') bmd_date ,  bmc_slno ,BMC_CACR, "
            Qry = Qry & "   billmast.do_code,DOCTOR.DOC_NAME, case "
            Qry = Qry & "   when  billmast.BMC_CACR ='C'  then 'Cash' "
            Qry = Qry & "   when  billmast.BMC_CACR ='R'  then 'Credit' "
            Qry = Qry & "   when  billmast.BMC_CACR ='M'  then 'Complimentary' "
            Qry = Qry & "   when  billmast.BMC_CACR ='O'  then 'OP Credit'  "
            Qry = Qry & "   when  billmast.BMC_CACR ='I'  then 'InPatient'  "
            ' The patient name joins three parts: the salutation alias with its dots removed, a
            ' dot and a space, and the name on the bill. initcap then capitalises each word, so
            ' alias 'MR.' with name 'JOHN DOE' becomes 'Mr. John Doe'.
            Qry = Qry & "   end as CACRDesc," & "initcap(replace(SALUTATION.SAC_ALIAS,'.','') || '. ' ||  " & " billmast.PTC_NAME)ptc_ptname, billmast.PT_NO,  " & " patient.ptc_sex ,   " & " "
            Qry = Qry & "   patient.ptn_dayage ,    patient.ptn_monthage ,     "
            Qry = Qry & "   patient.ptn_yearage ,    to_char(ptd_dob,'dd/mm/yyyy') ptd_dob ,   "
            Qry = Qry & "   patient.sa_code ,        "
            Qry = Qry & "   bmn_netamt, salutation.SAC_ALIAS,billmast.OU_CODE,outlet.OUC_DESC, "
            ' PatientCollected adds the cash, cheque and card amounts. Under Oracle arithmetic, a
            ' null in any one of the three makes the whole sum null.
            Qry = Qry & " (billmast.BMN_CASH + billmast.BMN_CHEQUE + billmast.BMN_CARD) PatientCollected     "
            Qry = Qry & "   from       "
            Qry = Qry & "   billmast , patient,salutation ,doctor,outlet  "
            ' The (+) on patient makes that an outer join, so a bill with no patient row is still
            ' listed with null patient columns. The salutation and outlet conditions are inner
            ' joins, and they drop bills that lack a match.
            Qry = Qry & "   where billmast.PT_NO=patient.pt_no(+) and      "
            Qry = Qry & "  nvl(billmast.BMC_CANCEL,'N')='N' and"
            ' A bill is listed while something is left to refund. Net 500 with 200 refunded gives
            ' 300 > 0, so it qualifies. Net 500 with 500 refunded fails the first test, and
            ' because the refund is not zero it fails the second as well. A null refund makes the
            ' subtraction null, so such a bill is listed only through the second test, when
            ' BMN_GROAMT is above zero.
            Qry = Qry & " (((BMN_NETAMT - billmast.bmn_refund) > 0) OR (NVL(billmast.bmn_refund,0) = 0 AND BMN_GROAMT > 0)) and "
            Qry = Qry & "     billmast.sa_code = salutation.sa_code and      "
            Qry = Qry & "   billmast.OU_CODE = outlet.OU_CODE and      "
            Qry = Qry & "   doctor.do_code=billmast.do_code(+) and "
            ' Each optional filter adds its ? marker and its value together, so the parameter list
            ' grows in the same order as the text. An empty ptno or billno adds neither.
            If ptno <> "" Then
                Qry = Qry & "      billmast.pt_no = ? and "
                _OleDbCommand.Parameters.AddWithValue("?", ptno)
            End If
            If billno <> "" Then
                Qry = Qry & "      billmast.BM_NO = ? and "
                _OleDbCommand.Parameters.AddWithValue("?", billno)
            End If
            ' mhcode is bound once in every branch, and If(mhcode, "") turns Nothing into an empty
            ' string before binding.
            Qry = Qry & "   billmast.MH_CODE = ? and "
            _OleDbCommand.Parameters.AddWithValue("?", If(mhcode, ""))
            ' The date range is written into the text rather than bound. fromdate starts at
            ' 00:00:00 and todate ends at 23:59:59, so both end days are included whole; equal
            ' dates cover exactly that one day. InvariantCulture keeps the dd/MM/yyyy text the
            ' same whatever the server culture is.
            Qry = Qry & "  bmd_date BETWEEN  to_date('" & fromdate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00',  'dd/MM/yyyy hh24:mi:ss')"
            Qry = Qry & " and to_date('" & todate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59',  'dd/MM/yyyy hh24:mi:ss')  "
            'To Add the Filter Conditions
            If sFilterConditions.Length > 0 Then
                Qry = Qry & "      and "
                Qry = Qry & sFilterConditions
            End If

            'Union All 

            Qry = Qry & " union all "
            Qry = Qry & "  "
            'opbilling
            Qry = Qry & " select  'OP Billing' BillType,'' IP_NO,RP_NO BM_NO, to_char(RPD_DATE,'dd/mm/yyyy') bmd_date , receiptmast.RPC_SLNO bmc_slno ,RPC_CACR BMC_CACR, "
            Qry = Qry & "   receiptmast.do_code,DOCTOR.DOC_NAME, case      "
            Qry = Qry & "   when  receiptmast.RPC_CACR ='C'  then 'Cash' "
            Qry = Qry & "   when  receiptmast.RPC_CACR ='R'  then 'Credit' "
            Qry = Qry & "   when  receiptmast.RPC_CACR ='M'  then 'Complimentary' "
            Qry = Qry & "   when  receiptmast.RPC_CACR='O'  then 'OP Credit'  "
            Qry = Qry & "   when  receiptmast.RPC_CACR ='I'  then 'InPatient'  "
            Qry = Qry & "   end as CACRDesc,   initcap(REPLACE(SALUTATION.SAC_ALIAS,'.','') || '. ' ||receiptmast.PTC_NAME )ptc_ptname , receiptmast.PT_NO,   patient.ptc_sex ,       patient.ptn_dayage , "
            Qry = Qry & "    patient.ptn_monthage , patient.ptn_yearage ,    to_char(ptd_dob,'dd/mm/yyyy') ptd_dob ,patient.sa_code , "
            Qry = Qry & "   rpn_netamt bmn_netamt, salutation.SAC_ALIAS,receiptmast.BL_CODE OU_CODE,outlet.OUC_DESC,       "
            Qry = Qry & " (receiptmast.RPN_CASH + receiptmast.RPN_CHEQUE + receiptmast.RPN_CARD) PatientCollected     "
            Qry = Qry & "    from receiptmast , doctor,patient,salutation,outlet  "
            ' Doctor, patient and outlet are all outer-joined in this branch, so a receipt is
            ' listed even when those rows are missing; only salutation must match.
            Qry = Qry & "    where   doctor.do_code(+)= receiptmast.do_code and receiptmast.PT_NO=patient.pt_no(+) and receiptmast.sa_code = salutation.sa_code and"
            Qry = Qry & "   receiptmast.BL_CODE = outlet.OU_CODE(+) and      "
            If ptno <> "" Then
                Qry = Qry & "      receiptmast.pt_no = ? and "
                _OleDbCommand.Parameters.AddWithValue("?", ptno)
            End If
            If billno <> "" Then
                Qry = Qry & "      receiptmast.RP_NO = ? and "
                _OleDbCommand.Parameters.AddWithValue("?", billno)
            End If
            ' A receipt qualifies when its refund differs from its net amount, or when nothing is
            ' refunded and gross is positive. Net 300 with refund 100 qualifies; net 300 with
            ' refund 300 does not.
            Qry = Qry & "  ( (receiptmast.rpn_refund <> RPN_NETAMT) OR (NVL(receiptmast.rpn_refund,0)=0 AND RPN_GROAMT > 0) )  and "

            Qry = Qry & "  (receiptmast.RPC_CANCEL is null OR receiptmast.RPC_CANCEL ='N') and"
            Qry = Qry & "      receiptmast.MH_CODE = ? and "
            _OleDbCommand.Parameters.AddWithValue("?", If(mhcode, ""))
            Qry = Qry & "   RPD_DATE  between to_date('" & fromdate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00',  'dd/MM/yyyy hh24:mi:ss')"
            Qry = Qry & " and to_date('" & todate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59',  'dd/MM/yyyy hh24:mi:ss')  "
            'To Add the Filter Conditions
            If sFilterConditions.Length > 0 Then
                Qry = Qry & "      and "
                Qry = Qry & sFilterConditions
            End If

            'Union All 
            Qry = Qry & " union all "
            Qry = Qry & "  "

            'Advance 
            Qry = Qry & " select  'IPA' BillType, IPADVANCE.IP_NO,AR_NO BM_NO, to_char(ARD_DATE,'dd/mm/yyyy') bmd_date , AR_SLNO bmc_slno ,ARC_TYPE BMC_CACR, "
            Qry = Qry & " IPADMISS.do_code,DOCTOR.DOC_NAME DOC_NAME, case "
            Qry = Qry & "   when  ARC_TYPE ='C'  then 'Cash' "
            Qry = Qry & "   when  ARC_TYPE ='R'  then 'Credit' "
            Qry = Qry & "   when  ARC_TYPE ='M'  then 'Complimentary' "
            Qry = Qry & "   when  ARC_TYPE ='O'  then 'OP Credit'  "
            Qry = Qry & "   when  ARC_TYPE ='I'  then 'InPatient'  "
            Qry = Qry & "   when  ARC_TYPE ='Q'  then 'Cheque'  "
            Qry = Qry & "   end as CACRDesc , "
            Qry = Qry & " patient.ptc_ptname , IPADMISS.PT_NO,   patient.ptc_sex ,       patient.ptn_dayage ,     patient.ptn_monthage , patient.ptn_yearage ,     "
            Qry = Qry & " to_char(patient.ptd_dob,'dd/mm/yyyy') ptd_dob ,patient.sa_code ,    ARN_AMOUNT  bmn_netamt,'' SAC_ALIAS,'' OU_CODE,'' OUC_DESC ,            "
            Qry = Qry & " 0 PatientCollected     "
            Qry = Qry & " from IPADVANCE , doctor,patient,IPADMISS      where   IPADMISS.IP_NO=IPADVANCE.IP_NO  and doctor.do_code(+)= IPADMISS.do_code and "
            If ptno <> "" Then
                Qry = Qry & " IPADMISS.pt_no = ? and "
                _OleDbCommand.Parameters.AddWithValue("?", ptno)
            End If
            If billno <> "" Then
                Qry = Qry & " AR_NO = ? and "
                _OleDbCommand.Parameters.AddWithValue("?", billno)
            End If
            ' Only advances not cancelled, with DMC_SLNO null and ARN_AMOUNT different from
            ' ARN_REFUND are listed. A null ARN_REFUND makes the <> test unknown, so that advance
            ' is not listed. The hospital is matched on IAC_MHCODE.
            Qry = Qry & "   IPADVANCE.ARN_AMOUNT <> ARN_REFUND and "
            Qry = Qry & " (ARC_CANCEL is null OR ARC_CANCEL ='N') and IPADMISS.PT_NO=PATIENT.PT_NO(+) and "
            Qry = Qry & " IAC_MHCODE = ? and IPADVANCE.DMC_SLNO IS NULL AND"
            _OleDbCommand.Parameters.AddWithValue("?", If(mhcode, ""))
            Qry = Qry & "  IPADVANCE.ard_date  between to_date('" & fromdate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00',  'dd/MM/yyyy hh24:mi:ss')"
            Qry = Qry & " and to_date('" & todate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59',  'dd/MM/yyyy hh24:mi:ss')  "
            'To Add the Filter Conditions
            If sFilterConditions.Length > 0 Then
                Qry = Qry & "      and "
                Qry = Qry & sFilterConditions
            End If
            Qry = Qry & " union all "
            ' OP advances join users and salutation, and their doctor columns are blank literals.
            ' Unlike the earlier branches, mh_code's marker comes before the optional patient and
            ' bill markers, and the AddWithValue calls follow that order. With ptno 'P1', no
            ' billno and mhcode 'M', the full list across the four branches is P1, M, P1, M, P1,
            ' M, M, P1.
            Qry = Qry & "SELECT 'ADV' BillType, "
            Qry = Qry & "  OPADVANCE.IP_NO, "
            Qry = Qry & "  AR_NO BM_NO, "
            Qry = Qry & "  TO_CHAR(ARD_DATE,'dd/mm/yyyy') bmd_date , "
            Qry = Qry & "  AR_SLNO bmc_slno , "
            Qry = Qry & "  ARC_TYPE BMC_CACR, "
            Qry = Qry & "  '' do_code, "
            Qry = Qry & "  '' DOC_NAME, "
            Qry = Qry & "  CASE "
            Qry = Qry & "    WHEN ARC_TYPE ='C' "
            Qry = Qry & "    THEN 'Cash' "
            Qry = Qry & "    WHEN ARC_TYPE ='R' "
            Qry = Qry & "    THEN 'Credit' "
            Qry = Qry & "    WHEN ARC_TYPE ='M' "
            Qry = Qry & "    THEN 'Complimentary' "
            Qry = Qry & "    WHEN ARC_TYPE ='O' "
            Qry = Qry & "    THEN 'OP Credit' "
            Qry = Qry & "    WHEN ARC_TYPE ='I' "
            Qry = Qry & "    THEN 'InPatient' "
            Qry = Qry & "    WHEN ARC_TYPE ='Q' "
            Qry = Qry & "    THEN 'Cheque' "
            Qry = Qry & "  END AS CACRDesc , "
            Qry = Qry & "  initcap(REPLACE(SALUTATION.SAC_ALIAS,'.','') "
            Qry = Qry & "  || '. ' "
            Qry = Qry & "  || patient.PTC_ptNAME)ptc_ptname, "
            Qry = Qry & "  patient.PT_NO, "
            Qry = Qry & "  patient.ptc_sex , "
            Qry = Qry & "  patient.ptn_dayage , "
            Qry = Qry & "  patient.ptn_monthage , "
            Qry = Qry & "  patient.ptn_yearage , "
            Qry = Qry & "  TO_CHAR(patient.ptd_dob,'dd/mm/yyyy') ptd_dob , "
            Qry = Qry & "  patient.sa_code , "
            Qry = Qry & "  ARN_AMOUNT bmn_netamt, "
            Qry = Qry & "  '' SAC_ALIAS, "
            Qry = Qry & "  '' OU_CODE, "
            Qry = Qry & "  '' OUC_DESC , "
            Qry = Qry & "  0 PatientCollected "
            Qry = Qry & "FROM OPADVANCE, "
            Qry = Qry & "  patient, "
            Qry = Qry & "  salutation, "
            Qry = Qry & "  users "
            Qry = Qry & "WHERE OPADVANCE.pt_no            = patient.pt_no "
            Qry = Qry & "AND patient.sa_code              = salutation.sa_code "
            Qry = Qry & "AND OPADVANCE.US_CODE            =USERS.US_CODE(+) "
            ' NVL treats a null cancel flag as 'N', so OP advances with no cancel flag are kept.
            Qry = Qry & "AND NVL(OPADVANCE.arc_cancel,'N')='N' "
            Qry = Qry & "AND OPADVANCE.ARN_AMOUNT        <> ARN_REFUND "
            Qry = Qry & "AND OPADVANCE.mh_code            = ?"
            _OleDbCommand.Parameters.AddWithValue("?", If(mhcode, ""))
            If ptno <> "" Then
                Qry = Qry & " AND OPADVANCE.pt_no = ?  "
                _OleDbCommand.Parameters.AddWithValue("?", ptno)
            End If
            If billno <> "" Then
                Qry = Qry & " AND OPADVANCE.AR_NO = ?  "
                _OleDbCommand.Parameters.AddWithValue("?", billno)
            End If
            Qry = Qry & " and OPADVANCE.ard_date BETWEEN  to_date('" & fromdate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00',  'dd/MM/yyyy hh24:mi:ss')"
            Qry = Qry & " and to_date('" & todate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59',  'dd/MM/yyyy hh24:mi:ss')  "
            'To Add the Filter Conditions
            If sFilterConditions.Length > 0 Then
                Qry = Qry & "      and "
                Qry = Qry & sFilterConditions
            End If
            ' The ORDER BY positions apply to the whole union: rows are sorted by column 3 (BM_NO)
            ' and then by column 2 (IP_NO).
            Qry = Qry & "   order by 3,2  "
            _OleDbCommand.CommandText = Qry
            ' Load consumes the whole reader inside the Using block, so the reader is closed
            ' before the connection is closed on the next line.
            Using BillingSummaryDataReader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader()
                GetBillingDetailsForRefundApprovalByatient.Load(BillingSummaryDataReader)
            End Using
            _sqlCon.Close()
        Catch ex As Exception
            ' The log text includes the current request's raw URL, so this catch path expects to
            ' run inside an HTTP request. After logging, the caller gets Nothing instead of the
            ' table.
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' The shared command and connection are disposed on every exit, whether the query
            ' succeeded or failed.
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
        Return GetBillingDetailsForRefundApprovalByatient
    End Function


    Public Function GetProcedureForrefund(ByVal bmcslno As String, ByVal billtype As String, ByVal mhcode As String) As DataTable
        ' Returns the still-refundable lines of one document chosen by billtype: 'BIL' reads
        ' BILLDETL, 'OPR' RECEIPTDETL, 'IPA' IPADVANCE and 'ADV' OPADVANCE. Every branch aliases
        ' its columns to one shape (BMC_SLNO, BM_NO, PD_CODE, PDN_RATE, BMN_NETAMT, PDN_QTY and
        ' others) so callers can read them the same way. Advances appear as a single line with
        ' PD_CODE 'ADV'. No query text is set here for any other billtype.
        GetProcedureForrefund = New DataTable
        Dim str As String = ""
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            _OleDbCommand.Parameters.Clear()
            If billtype = "BIL" Then
                ' Only uncancelled lines of the bill are returned. Through PROGROUP and
                ' PROCATEGORY each line also carries its category type pcc_type, and NVL gives
                ' rate, amount and quantity a '0.00' default.
                str = "   SELECT 'BIL' BillType,billmast.pt_no,billmast.IP_NO,BILLDETL.BMC_SLNO,BILLDETL.BM_NO,BILLDETL.PD_CODE,VW_PRODESCRIPTION.PDC_DESC,BILLDETL.bmc_scoll,nvl(BILLDETL.BDC_RADACCEPTED,'N') BDC_RADACCEPTED, nvl(BDC_RADORDERNO,'')BDC_RADORDERNO,"
                str = str & "   nvl(BILLDETL.PDN_RATE,'0.00') PDN_RATE,nvl(BILLDETL.BMN_NETAMT,'0.00') BMN_NETAMT,BILLDETL.BMN_DISAMT,nvl(BILLDETL.PDN_QTY,'0.00') PDN_QTY, "
                str = str & "   BILLDETL.BMC_CNT,nvl(BILLDETL.BMC_APPROVALREQ,'N') BMC_APPROVALREQ,BILLDETL.BMC_COLL,trunc(BILLDETL.bmd_date) bmd_date,procategory.pcc_type,BILLDETL.BMN_DISPER "
                str = str & "   FROM BILLDETL, VW_PRODESCRIPTION,billmast,PROGROUP,PROCATEGORY "
                str = str & "   WHERE VW_PRODESCRIPTION.PD_CODE=BILLDETL.PD_CODE  "
                str = str & "   AND BILLDETL.BMC_CANCEL is null "
                str = str & "   AND BILLDETL.BMC_SLNO=billmast.BMC_SLNO "
                str = str & "   AND BILLDETL.BMC_SLNO=? "
                _OleDbCommand.Parameters.AddWithValue("?", If(bmcslno, ""))
                str = str & "   AND VW_PRODESCRIPTION.MH_CODE=? "
                _OleDbCommand.Parameters.AddWithValue("?", If(mhcode, ""))
                ' A bill line stays refundable while BMN_NETAMT exceeds BDN_REFUNDAMT, or when
                ' nothing is refunded and quantity times rate is positive. For example, quantity 2
                ' at rate 150 with no refund gives 300 > 0, so the line is listed.
                str = str & "   and (((BILLDETL.BMN_NETAMT - BILLDETL.BDN_REFUNDAMT) > 0) OR (NVL(BILLDETL.BDN_REFUNDAMT,0) = 0 And (NVL(BILLDETL.PDN_QTY,'0') *  NVL(BILLDETL.PDN_RATE,'0')) > 0) ) "
                str = str & "   AND progroup.pg_code =VW_PRODESCRIPTION.pg_code"
                str = str & "   AND procategory.pc_code =progroup.pc_code"
                str = str & "   order by BILLDETL.bmd_date, BILLDETL.bm_no  "
                _OleDbCommand.CommandText = str
            ElseIf billtype = "OPR" Then
                ' Receipt lines return gross amount RPN_GROAMT under the name BMN_NETAMT, and
                ' their approval and collection flags are filled with a fixed 'N'.
                str = "      SELECT 'OPR' BillType,receiptmast.pt_no,'' IP_NO,receiptdetl.RPC_SLNO BMC_SLNO,receiptdetl.RP_NO BM_NO,receiptdetl.PD_CODE,PRODESCRIPTION.PDC_DESC,    "
                str = str & "    nvl(receiptdetl.RPN_RATE,'0.00') PDN_RATE,nvl(receiptdetl.RPN_GROAMT,'0.00') BMN_NETAMT,receiptdetl.RPN_DISAMT BMN_DISAMT, "
                str = str & "    nvl(receiptdetl.RPN_QTY,'0.00') PDN_QTY,    receiptdetl.RPC_CNT BMC_CNT,'N' BMC_APPROVALREQ,'N' BMC_COLL,trunc(receiptdetl.RPD_DATE) bmd_date,procategory.pcc_type,'' BDC_RADACCEPTED,'N' bmc_scoll,receiptdetl.RPN_DISPER BMN_DISPER     "
                str = str & "    FROM receiptdetl, receiptmast,PRODESCRIPTION,PROGROUP,PROCATEGORY   WHERE "
                str = str & "    nvl(receiptdetl.RPC_CANCEL ,'N')='N' "
                str = str & "    AND  PRODESCRIPTION.PD_CODE=receiptdetl.PD_CODE  "
                str = str & "    AND receiptdetl.RPC_SLNO=receiptmast.RPC_SLNO    AND receiptdetl.RPC_SLNO=? "
                _OleDbCommand.Parameters.AddWithValue("?", If(bmcslno, ""))
                str = str & "    AND receiptdetl.MH_CODE=? "
                _OleDbCommand.Parameters.AddWithValue("?", If(mhcode, ""))
                ' A receipt line qualifies when its net differs from the refund (a null refund
                ' counts as zero), or when nothing is refunded and gross is positive. Net 200 with
                ' refund 50 qualifies; net 200 with refund 200 does not.
                str = str & "   and  (receiptdetl.RPN_NETAMT<>NVL(receiptdetl.RPN_REFUND,'0') OR (NVL(receiptdetl.RPN_REFUND,0)=0 AND receiptdetl.RPN_GROAMT > 0 ))  "
                str = str & "   AND progroup.pg_code =PRODESCRIPTION.pg_code"
                str = str & "   AND procategory.pc_code =progroup.pc_code"
                str = str & "   order by receiptdetl.RPD_DATE, receiptdetl.RP_NO   "
                _OleDbCommand.CommandText = str
            ElseIf billtype = "IPA" Then
                ' IP advances return ARN_EXRATE as PDN_RATE and ARN_AMOUNT as the amount. The
                ' advance is keyed by AR_SLNO and matched on IAC_MHCODE.
                str = "      SELECT 'IPA' BillType,'' pt_no,IP_NO,AR_SLNO BMC_SLNO,AR_NO BM_NO,'ADV' PD_CODE,'Advance' PDC_DESC,    "
                str = str & "    nvl(ARN_EXRATE,'0.00') PDN_RATE,nvl(ARN_AMOUNT,'0.00') BMN_NETAMT,'' BMN_DISAMT, "
                str = str & "    '0.00' PDN_QTY,'' BMC_CNT,'N' BMC_APPROVALREQ,'N' BMC_COLL,trunc(ARD_DATE) bmd_date,'' pcc_type,'' BDC_RADACCEPTED,''bmc_scoll,'' BMN_DISPER     "
                str = str & "    FROM IPADVANCE    WHERE  "
                str = str & "    (ARC_CANCEL is null OR ARC_CANCEL ='N')   "
                str = str & "    AND AR_SLNO=? "
                _OleDbCommand.Parameters.AddWithValue("?", If(bmcslno, ""))
                str = str & "    AND IAC_MHCODE=? "
                _OleDbCommand.Parameters.AddWithValue("?", If(mhcode, ""))
                str = str & "    and ARN_AMOUNT <> ARN_REFUND "
                str = str & "   order by ARD_DATE, AR_NO   "
                _OleDbCommand.CommandText = str

            ElseIf billtype = "ADV" Then
                ' OP advances use a fixed '0.00' rate and match on MH_CODE; apart from that the
                ' column shape is the same as the IPA branch.
                str = "      SELECT 'ADV' BillType,'' pt_no,IP_NO,AR_SLNO BMC_SLNO,AR_NO BM_NO,'ADV' PD_CODE,'Advance' PDC_DESC,    "
                str = str & "    '0.00' PDN_RATE,nvl(ARN_AMOUNT,'0.00') BMN_NETAMT,'' BMN_DISAMT, "
                str = str & "    '0.00' PDN_QTY,'' BMC_CNT,'N' BMC_APPROVALREQ,'N' BMC_COLL,trunc(ARD_DATE) bmd_date,'' pcc_type,'' BDC_RADACCEPTED,''bmc_scoll,'' BMN_DISPER     "
                str = str & "    FROM OPADVANCE    WHERE  "
                str = str & "    (ARC_CANCEL is null OR ARC_CANCEL ='N')   "
                str = str & "    AND AR_SLNO=? "
                _OleDbCommand.Parameters.AddWithValue("?", If(bmcslno, ""))
                str = str & "    AND MH_CODE=? "
                _OleDbCommand.Parameters.AddWithValue("?", If(mhcode, ""))
                str = str & "    and ARN_AMOUNT <> ARN_REFUND "
                str = str & "   order by ARD_DATE, AR_NO   "
                _OleDbCommand.CommandText = str
            End If

            Using ProcedureDetailsDataReader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader()
                GetProcedureForrefund.Load(ProcedureDetailsDataReader)
            End Using

            _sqlCon.Close()
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    Public Function SaveRefundRequest(ByVal _refundRequestDto As RefundRequestDto, ByVal _ListRefundRequest As List(Of RefundRequestDtlDto)) As String
        ' Saves one refund request in a single transaction. It generates a new serial from
        ' gen_REFreq_slno, inserts the REFUNDREQMAST row, then checks each list item for
        ' duplicates before inserting its REFUNDREQDETL row. Any failure, a duplicate included,
        ' rolls everything back and reaches the caller as an exception, so a half-saved request is
        ' never left behind. On success the serial is returned and is also stored in
        ' _refundRequestDto.rrcslno.
        Dim obj As RefundRequestDtlDto
        Dim oAppSetting As New AppSettings
        Dim dtSLno As New DataTable
        Dim slnorefund As String = ""
        Dim AllRecordReSLNo As New List(Of String)
        Dim sreturn As String = ""
        Dim StrSlno As String = ""
        Try
            _sqlCon.ConnectionString = oAppSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            ' The transaction begins before the serial is generated, so the serial lookup, the
            ' master insert and every detail insert form one unit of work. ADO.NET also requires
            ' the command's Transaction to be set while the connection has a pending local
            ' transaction.
            _oleDbTrans = _sqlCon.BeginTransaction
            _OleDbCommand.Transaction = _oleDbTrans
            With _refundRequestDto
                If StrSlno = "" Then
                    'SLno 
                    slnorefund = "SELECT gen_REFreq_slno('" & DateTime.Now.Year & "',?) FROM DUAL"
                    _OleDbCommand.CommandText = slnorefund
                    _OleDbCommand.Parameters.Clear()
                    _OleDbCommand.Parameters.AddWithValue("?", If(.mhCode, ""))
                    ' The function's value is converted to String on assignment. This one serial
                    ' keys the master row and every detail row inserted below.
                    StrSlno = _OleDbCommand.ExecuteScalar
                    _refundRequestDto.rrcslno = StrSlno
                    '---------------------------------INSERT INTO DATABASE------------------------------------------
                    slnorefund = "INSERT INTO REFUNDREQMAST( "
                    slnorefund += " RRC_SLNO,OU_CODE,RFD_DATE,RFC_TYPE,RFC_MODULESLNO,PT_NO,"
                    slnorefund += " US_CODE,RFC_CANCEL,"
                    slnorefund += " MH_CODE,RFC_REMARKS,RFC_REFPAYMODE,IP_NO,RFC_APPROVED,RFD_APPRDATE,RFC_APPRUSCODE) "
                    ' RfdDate fills both RFD_DATE and RFD_APPRDATE, formatted with
                    ' InvariantCulture to match the dd/MM/yyyy hh24:mi:ss pattern given to
                    ' to_date. USCode likewise fills both US_CODE and RFC_APPRUSCODE.
                    slnorefund = slnorefund & " VALUES (?,?,to_date('" & .RfdDate.ToString("dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss'), "
                    slnorefund = slnorefund & "?, ?,?,"

                    slnorefund = slnorefund & "?,?,"
                    slnorefund = slnorefund & "?,?,?,?,?,to_date('" & .RfdDate.ToString("dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss'),?) "
                    _OleDbCommand.CommandText = slnorefund
                    _OleDbCommand.Parameters.Clear()
                    ' The thirteen values follow the thirteen ? markers in column order. The two
                    ' date columns are literals in the text and take no parameter, so they do not
                    ' shift any position.
                    _OleDbCommand.Parameters.AddWithValue("?", If(_refundRequestDto.rrcslno, ""))
                    _OleDbCommand.Parameters.AddWithValue("?", Trim(.OuCode))
                    _OleDbCommand.Parameters.AddWithValue("?", Trim(.RfcType))
                    _OleDbCommand.Parameters.AddWithValue("?", If(.RfModuleNo, ""))
                    _OleDbCommand.Parameters.AddWithValue("?", Trim(.PTNo))
                    _OleDbCommand.Parameters.AddWithValue("?", If(.USCode, ""))
                    _OleDbCommand.Parameters.AddWithValue("?", Trim(.RfcCancel))
                    _OleDbCommand.Parameters.AddWithValue("?", If(_refundRequestDto.mhCode, ""))
                    _OleDbCommand.Parameters.AddWithValue("?", Trim(.Remark))
                    _OleDbCommand.Parameters.AddWithValue("?", Trim(.cacr))
                    _OleDbCommand.Parameters.AddWithValue("?", Trim(_refundRequestDto.IPNo))
                    _OleDbCommand.Parameters.AddWithValue("?", Trim(.approved))
                    _OleDbCommand.Parameters.AddWithValue("?", Trim(.USCode))
                    ' A zero row count counts as failure and throws with the SQL text in the
                    ' message; the catch block then rolls the transaction back.
                    If _OleDbCommand.ExecuteNonQuery <> 0 Then
                    Else
                        Throw New Exception("REFUNDREQMAST Insert Failed." & slnorefund)
                    End If
                End If
            End With
            ' The check only counts open, uncancelled request lines whose master has type 'BIL';
            ' requests of other types are never counted. It runs inside this transaction, so it
            ' sees rows inserted earlier in this loop. If this request is of type 'BIL', a list
            ' that repeats the same module count, procedure and module serial therefore fails on
            ' the repeat.
            For Each obj In _ListRefundRequest
                With obj
                    Dim Bills As Integer = 0
                    slnorefund = "Select Count(Refundreqmast.Rrc_Slno) From Refundreqmast,Refundreqdetl "
                    slnorefund = slnorefund & "             Where(Refundreqmast.Rrc_Slno = Refundreqdetl.Rrc_Slno)"
                    slnorefund = slnorefund & " And Rfc_Modulecnt = ? "
                    slnorefund = slnorefund & " And Pd_Code = ?"
                    slnorefund = slnorefund & " And Refundreqmast.Rfc_Moduleslno = ?"
                    slnorefund = slnorefund & " And Nvl(Refundreqmast.Rfc_Close,'N') = 'N'"
                    slnorefund = slnorefund & " And nvl(Refundreqdetl.Rfc_Cancel,'N')='N'"
                    slnorefund = slnorefund & " And Refundreqmast.Rfc_Type = 'BIL'"
                    _OleDbCommand.CommandText = slnorefund
                    _OleDbCommand.Parameters.Clear()
                    ' RfModulecnt is trimmed and left-padded with zeros to three characters, so
                    ' '7' becomes '007' and '12' becomes '012'; longer values stay as they are.
                    ' The insert below pads the same way, keeping the stored value consistent with
                    ' the check.
                    _OleDbCommand.Parameters.AddWithValue("?", Trim(.RfModulecnt).PadLeft(3, "0"))
                    _OleDbCommand.Parameters.AddWithValue("?", Trim(.pdcode))
                    _OleDbCommand.Parameters.AddWithValue("?", Trim(.RfModuleslNo))
                    Bills = _OleDbCommand.ExecuteScalar()

                    ' A match throws an exception whose own message and inner message are both
                    ' REFRQSENT. After the rollback it reaches the caller as the inner exception
                    ' of 'Failed to Save Refund request.', which is how a duplicate can be told
                    ' apart from other failures.
                    If Bills > 0 Then
                        Throw New Exception("REFRQSENT", New Exception("REFRQSENT"))
                    End If
                    '---------------------------------INSERT INTO DATABASE 
                    slnorefund = "INSERT INTO REFUNDREQDETL( "
                    slnorefund = slnorefund & " RRC_SLNO,RFC_MODULESLNO,RFC_MODULECNT,PD_CODE,RFC_CANCEL,MH_CODE,RFN_REQQTY,RFN_RATE)"
                    slnorefund = slnorefund & " VALUES (?,?,"
                    slnorefund = slnorefund & "?, "
                    slnorefund = slnorefund & "?,?,"
                    slnorefund = slnorefund & "?,?,?)"
                    _OleDbCommand.CommandText = slnorefund
                    _OleDbCommand.Parameters.Clear()
                    ' Detail rows reuse the master's serial StrSlno, and qty and rate are bound
                    ' without trimming. Other methods here compute the requested amount of a line
                    ' as RFN_REQQTY times RFN_RATE.
                    _OleDbCommand.Parameters.AddWithValue("?", If(StrSlno, ""))
                    _OleDbCommand.Parameters.AddWithValue("?", Trim(.RfModuleslNo))
                    _OleDbCommand.Parameters.AddWithValue("?", Trim(.RfModulecnt).PadLeft(3, "0"))
                    _OleDbCommand.Parameters.AddWithValue("?", Trim(.pdcode))
                    _OleDbCommand.Parameters.AddWithValue("?", Trim(.RfcCancel))
                    _OleDbCommand.Parameters.AddWithValue("?", If(.mhcode, ""))
                    _OleDbCommand.Parameters.AddWithValue("?", .qty)
                    _OleDbCommand.Parameters.AddWithValue("?", .rate)
                    _OleDbCommand.ExecuteNonQuery()
                End With
            Next
            ' Commit runs only after every item has passed its check and been inserted.
            _oleDbTrans.Commit()
            _sqlCon.Close()
            sreturn = StrSlno
        Catch ex As Exception
            ' Rollback undoes the master row and any detail rows already inserted. The cause is
            ' then rethrown in a wrapper, unlike the read methods, which return Nothing.
            If _oleDbTrans IsNot Nothing Then _oleDbTrans.Rollback()
            oAppSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to Save Refund request.", ex)
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
        Return sreturn
    End Function

    Public Function CheckDuplicateforRefundRequest(ByVal moduleslno As String, ByVal pdcode As String, ByVal mhcode As String) As DataTable
        ' Returns the non-cancelled REFUNDREQDETL rows for one module serial, procedure and
        ' hospital; an empty table means no active request line exists yet. The RFC_CANCEL = 'N'
        ' test matches only an explicit 'N', so rows with a null cancel flag are not returned.
        CheckDuplicateforRefundRequest = New DataTable
        Dim Qry As String = ""
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon

            Qry = "   select  RFC_CANCEL,PD_CODE    "
            Qry = Qry & "  from   REFUNDREQDETL      "
            Qry = Qry & "  WHERE     RFC_MODULESLNO= ?  and      "
            Qry = Qry & "   PD_CODE= ? and      "
            Qry = Qry & "   MH_CODE= ?    and  "
            Qry = Qry & "   RFC_CANCEL= 'N'      "
            _OleDbCommand.CommandText = Qry
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Parameters.AddWithValue("?", If(moduleslno, ""))
            _OleDbCommand.Parameters.AddWithValue("?", If(pdcode, ""))
            _OleDbCommand.Parameters.AddWithValue("?", If(mhcode, ""))
            Using CheckduplicateforRefundRequestDataReader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader()
                CheckDuplicateforRefundRequest.Load(CheckduplicateforRefundRequestDataReader)
            End Using
            _sqlCon.Close()
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    Public Function CheckLabBillCollectedStatus(ByVal billtype As String, ByVal bmcslno As String, ByVal oucode As String, ByVal mhcode As String) As DataTable
        ' Returns BMC_COLL for every BILLDETL line of the bill at the given outlet and hospital,
        ' with a null flag shown as 'N'. The result has one row per bill line, not one per bill.
        Dim Qry As String = ""
        Dim dt As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            Qry = " select nvl(BMC_COLL,'N') BMC_COLL from billdetl "
            Qry = Qry & "where bmc_slno = ? "
            Qry = Qry & "and ou_code=?   "
            Qry = Qry & "and mh_code=?   "
            _OleDbCommand.CommandText = Qry
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Parameters.AddWithValue("?", If(bmcslno, ""))
            _OleDbCommand.Parameters.AddWithValue("?", If(oucode, ""))
            _OleDbCommand.Parameters.AddWithValue("?", If(mhcode, ""))
            Using CheckBillCollectedStatusDataReader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader()
                dt.Load(CheckBillCollectedStatusDataReader)
            End Using
            Return dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    Public Function GetAssameBillType(ByVal mhcode As String) As DataTable

        ' Reads two settings for mhcode from MULTIHOSPITAL: MHC_RETASSAMEBILLTYPE and
        ' MHC_REFUNDAUTOAPPROVE. A hospital code with no row gives an empty table.
        GetAssameBillType = New DataTable
        Dim Qry As String = ""
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon

            Qry = " select nvl(MHC_RETASSAMEBILLTYPE,'') MHC_RETASSAMEBILLTYPE,nvl(MHC_REFUNDAUTOAPPROVE,'') MHC_REFUNDAUTOAPPROVE from multihospital "
            Qry = Qry & "where  mh_code=?   "
            _OleDbCommand.CommandText = Qry
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Parameters.AddWithValue("?", If(mhcode, ""))
            Using GetAssameBillTypeDataReader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader()
                GetAssameBillType.Load(GetAssameBillTypeDataReader)
            End Using
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    Public Function GetAdmitIpNo(ByVal ptno As String) As String
        ' This method uses its own connection and command and leaves the class fields untouched.
        ' The IP number comes from the database function find_admit_ipno, called with the patient
        ' number and the session's HoCode value. A DBNull result is returned as an empty string.
        Dim _appSetting As New AppSettings
        Dim _sqlCon As New OleDb.OleDbConnection
        Dim _OleDbCommand As New OleDb.OleDbCommand
        Dim Qry As String = ""
        Dim AdmitIpno As String
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon

            Qry = " select find_admit_ipno(?,?) from dual "
            _OleDbCommand.CommandText = Qry
            _OleDbCommand.Parameters.AddWithValue("?", If(ptno, ""))
            _OleDbCommand.Parameters.AddWithValue("?", If(HttpContext.Current.Session.Item("HoCode"), ""))
            AdmitIpno = IIf(Not IsDBNull(_OleDbCommand.ExecuteScalar()), _OleDbCommand.ExecuteScalar(), "")
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
        Return AdmitIpno
    End Function

    Public Function GetBillGenerateStatus(ByVal billdate As Date, ByVal ptno As String, ByVal mhcode As String) As DataTable
        ' MAX over the patient's visits on billdate returns one flag for the day; with two visits
        ' flagged 'N' and 'Y' the result is 'Y', because 'Y' sorts after 'N'. With no visits MAX
        ' is null and NVL gives 'N'. An aggregate without GROUP BY always yields one row, so a
        ' successful call returns exactly one row.
        Dim Qry As String = ""
        Dim dt As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            Qry = "  select nvl(max(VSD_BILLGENERATED),'N') VSD_BILLGENERATED from VISITKEY "
            ' Only the calendar day of billdate matters, since trunc strips the time from VSD_DATE
            ' and every visit on that day matches.
            Qry = Qry & " where trunc(VISITKEY.VSD_DATE)=TO_DATE('" & billdate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy ') and "
            Qry = Qry & " VISITKEY.pt_no=?  and visitkey.vsc_mhcode=?   "
            _OleDbCommand.CommandText = Qry
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Parameters.AddWithValue("?", If(ptno, ""))
            _OleDbCommand.Parameters.AddWithValue("?", If(mhcode, ""))
            Using CheckBillGeneratedDataReader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader()
                dt.Load(CheckBillGeneratedDataReader)
            End Using
            Return dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    Public Function GetConsolidatedBillStatus(ByVal billtype As String, ByVal bmcslno As String, ByVal mhcode As String, ByVal ptno As String, ByVal pdcode As String) As String
        ' Returns OPC_SLNO for one procedure line of a bill ('BIL') or an OP receipt ('OPR'), or
        ' 'N' when the line has none. For 'IP' and any other billtype no query runs and the empty
        ' string is returned. When no line matches, ExecuteScalar gives Nothing, and that is
        ' returned.
        Dim _appSetting As New AppSettings
        Dim _sqlCon As New OleDb.OleDbConnection
        Dim _OleDbCommand As New OleDb.OleDbCommand
        Dim Qry As String = ""
        Dim constatus As String = ""
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            If billtype = "BIL" Then

                Qry = "    select nvl(opc_slno,'N')  opc_slno from billdetl,billmast "
                Qry = Qry & "   where  BILLDETL.BMC_SLNO=billmast.BMC_SLNO  "
                Qry = Qry & "    AND billmast.BMC_SLNO=?     "
                Qry = Qry & "    AND BILLDETL.MH_CODE=?      "
                Qry = Qry & "   AND billmast.pt_no=?  and billdetl.PD_CODE=?  "
                _OleDbCommand.CommandText = Qry
                _OleDbCommand.Parameters.AddWithValue("?", If(bmcslno, ""))
                _OleDbCommand.Parameters.AddWithValue("?", If(mhcode, ""))
                _OleDbCommand.Parameters.AddWithValue("?", If(ptno, ""))
                _OleDbCommand.Parameters.AddWithValue("?", If(pdcode, ""))
                ' If several lines share the procedure code, ExecuteScalar returns only the first
                ' row's value.
                constatus = _OleDbCommand.ExecuteScalar
            ElseIf billtype = "OPR" Then
                Qry = "    select nvl(opc_slno,'N')  opc_slno from receiptdetl,receiptmast "
                Qry = Qry & "   where  receiptdetl.RPC_SLNO=receiptmast.RPC_SLNO  "
                Qry = Qry & "    AND receiptmast.RPC_SLNO=?     "
                Qry = Qry & "    AND receiptdetl.MH_CODE=?      "
                Qry = Qry & "   AND receiptmast.pt_no=?  and receiptdetl.PD_CODE=?  "
                _OleDbCommand.CommandText = Qry
                _OleDbCommand.Parameters.AddWithValue("?", If(bmcslno, ""))
                _OleDbCommand.Parameters.AddWithValue("?", If(mhcode, ""))
                _OleDbCommand.Parameters.AddWithValue("?", If(ptno, ""))
                _OleDbCommand.Parameters.AddWithValue("?", If(pdcode, ""))

                constatus = _OleDbCommand.ExecuteScalar
            ElseIf billtype = "IP" Then
            End If
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
        Return constatus

    End Function

    Public Function CheckSampleCollectionStatus(ByVal pdcode As String, ByVal bmcslno As String, ByVal mhcode As String, ByVal BmcCnt As String) As String
        ' Returns SMC_ACCEPTED for the sample tied to one procedure line, found by procedure, bill
        ' serial and line count BmcCnt. NVL turns a null flag into 'N', and a line with no sample
        ' row gives Nothing.
        Dim Qry As String = ""
        Dim dt As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            Dim strCheck As String = ""
            Qry = " SELECT nvl(SMC_ACCEPTED,'N') SMC_ACCEPTED  "
            Qry = Qry & "   FROM SAMPLECOLLECTION  "
            Qry = Qry & "   WHERE PD_CODE = ?   "
            Qry = Qry & "   AND BMC_SLNO = ?  "
            Qry = Qry & "   AND BMC_CNT = ?  "

            _OleDbCommand.CommandText = Qry
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Parameters.AddWithValue("?", If(pdcode, ""))
            _OleDbCommand.Parameters.AddWithValue("?", If(bmcslno, ""))
            _OleDbCommand.Parameters.AddWithValue("?", If(BmcCnt, ""))
            strCheck = _OleDbCommand.ExecuteScalar
            Return strCheck
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try

    End Function

    Public Function CheckTestEnteredStatus(ByVal bmcslno As String, ByVal pdcode As String) As String
        ' Returns TSC_ENTERED from TESTRESULT for the bill serial and procedure: 'N' when the flag
        ' is null, Nothing when no result row exists, and only the first row's flag when there are
        ' several.
        Dim Qry As String = ""
        Dim dt As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            Dim strCheck As String = ""
            Qry = Qry & "SELECT NVL(TSC_ENTERED,'N')  TSC_ENTERED "
            Qry = Qry & "FROM TESTRESULT  "
            Qry = Qry & "WHERE BMC_SLNO =  ? and pd_code=? "
            _OleDbCommand.CommandText = Qry
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Parameters.AddWithValue("?", If(bmcslno, ""))
            _OleDbCommand.Parameters.AddWithValue("?", If(pdcode, ""))
            strCheck = _OleDbCommand.ExecuteScalar
            Return strCheck
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try

    End Function

    Public Function CheckScanEnteredStatus(ByVal bmcslno As String, ByVal pdcode As String) As String
        ' Returns SCAN_ENTERED from SCANRESULT for the bill serial and procedure. A null flag
        ' becomes 'N', a missing row gives Nothing, and only the first of several rows is read.
        Dim Qry As String = ""
        Dim dt As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            Dim strCheck As String = ""
            Qry = " SELECT NVL(SCAN_ENTERED,'N') SCAN_ENTERED "
            Qry = Qry & " FROM SCANRESULT  "
            Qry = Qry & " WHERE BMC_SLNO = ? and pd_code=? "
            _OleDbCommand.CommandText = Qry
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Parameters.AddWithValue("?", If(bmcslno, ""))
            _OleDbCommand.Parameters.AddWithValue("?", If(pdcode, ""))
            strCheck = _OleDbCommand.ExecuteScalar
            Return strCheck
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try

    End Function


    Public Function GetPaymentTypeWhileDischarge(ByVal Pt_No As String, ByVal MhCode As String) As DataTable
        ' Returns DMC_CACR for every discharge bill of the patient in this hospital, newest
        ' DMD_DATE first, so row 0 holds the payment type of the latest discharge bill. An empty
        ' table means there is none.
        Dim _appSetting As New AppSettings
        Dim _sqlCon As New OleDb.OleDbConnection
        Dim _OleDbCommand As New OleDb.OleDbCommand
        Dim Qry As String = ""
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            Dim dt As New DataTable
            Qry = " SELECT DMC_CACR FROM disbillmast WHERE PT_NO=? AND  mh_code=? ORDER BY DMD_DATE DESC "
            _OleDbCommand.CommandText = Qry
            _OleDbCommand.Parameters.AddWithValue("?", If(Pt_No, ""))
            _OleDbCommand.Parameters.AddWithValue("?", If(MhCode, ""))
            Using PaymentTypeWhileDischargeDataReader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader()
                dt.Load(PaymentTypeWhileDischargeDataReader)
            End Using
            Return dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    Public Function GetPaymentTypeWhileConsolidateBill(ByVal Pt_No As String, ByVal MhCode As String) As String
        ' Returns OPC_CACR of an OP consolidated bill for the patient and hospital, or an empty
        ' string when it is null. With no ORDER BY, the database decides which row supplies the
        ' value when several match. No matching row returns Nothing.
        Dim _appSetting As New AppSettings
        Dim _sqlCon As New OleDb.OleDbConnection
        Dim _OleDbCommand As New OleDb.OleDbCommand
        Dim Qry As String = ""
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            Dim strReturn As Object
            Qry = "select OPC_CACR  from opbillmast where pt_no=?  AND  mh_code=? "
            _OleDbCommand.CommandText = Qry
            _OleDbCommand.Parameters.AddWithValue("?", If(Pt_No, ""))
            _OleDbCommand.Parameters.AddWithValue("?", If(MhCode, ""))
            strReturn = IIf(Not IsDBNull(_OleDbCommand.ExecuteScalar()), _OleDbCommand.ExecuteScalar(), "")
            Return strReturn
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    Public Function GetTotalQuantityRequested(ByVal bmcslno As String, ByVal pdCode As String, ByVal MhCode As String) As DataTable
        ' Totals what is already requested for one bill line across open, uncancelled refund
        ' requests. RFN_REQQTY sums the quantities, and the column named RFN_RATE sums quantity
        ' times rate, which is an amount. Requests of 2 at 50 and 1 at 50 give RFN_REQQTY 3 and
        ' RFN_RATE 150. With no GROUP BY there is always one row, holding nulls when nothing is
        ' requested.
        Dim _appSetting As New AppSettings
        Dim _sqlCon As New OleDb.OleDbConnection
        Dim _OleDbCommand As New OleDb.OleDbCommand
        Dim Qry As String = ""
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            Dim dt As New DataTable

            Qry = " select sum(RFN_REQQTY) RFN_REQQTY,SUM(RFN_REQQTY * RFN_RATE) RFN_RATE   "
            Qry = Qry & "from refundreqmast,refundreqdetl  "
            Qry = Qry & "where refundreqdetl.RFC_MODULESLNO=?  "
            Qry = Qry & "and refundreqdetl.RFC_CANCEL='N' and  refundreqmast.RRC_SLNO(+)=refundreqdetl.RRC_SLNO "
            Qry = Qry & "and refundreqmast.RFC_CLOSE='N' "
            Qry = Qry & "and refundreqdetl.PD_CODE=? "
            Qry = Qry & "and refundreqdetl.MH_CODE=?   "
            _OleDbCommand.CommandText = Qry
            _OleDbCommand.Parameters.AddWithValue("?", If(bmcslno, ""))
            _OleDbCommand.Parameters.AddWithValue("?", If(pdCode, ""))
            _OleDbCommand.Parameters.AddWithValue("?", If(MhCode, ""))
            Using TotalQuantityRequestedDataReader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader()
                dt.Load(TotalQuantityRequestedDataReader)
            End Using
            Return dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    Public Function GetProcedurerefundAmount(ByVal bmcslno As String, ByVal billtype As String, ByVal pdcode As String, ByVal mhcode As String) As DataTable
        ' Returns the refunded amount of a whole document. For 'BIL' and 'OPR' it is the SUM over
        ' all uncancelled lines, which gives one row that is null when no line matches. For 'IPA'
        ' it is the advance's ARN_REFUND, one row per matching advance. No query text is set for
        ' 'ADV' or other values; GetProcedurerefundAmountForSave covers OP advances.
        GetProcedurerefundAmount = New DataTable
        Dim str As String = ""
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            _OleDbCommand.Parameters.Clear()
            If billtype = "BIL" Then
                str = "   SELECT 'BIL' BillType,sum(BDN_REFUNDAMT) REFUNDAMT "
                str = str & "   FROM BILLDETL WHERE "
                str = str & "     BMC_CANCEL is null  "
                str = str & "   AND BMC_SLNO = ? "
                _OleDbCommand.Parameters.AddWithValue("?", If(bmcslno, ""))
                str = str & "   AND MH_CODE = ?"
                _OleDbCommand.Parameters.AddWithValue("?", If(mhcode, ""))
                ' Each branch sets CommandText only after all its markers are appended, so the
                ' text and the bound values are always complete together.
                _OleDbCommand.CommandText = str
            ElseIf billtype = "OPR" Then
                str = "   SELECT 'OPR' BillType,sum(RPN_REFUND) REFUNDAMT "
                str = str & "   FROM RECEIPTDETL WHERE "
                str = str & "     RPC_CANCEL is null  "
                str = str & "   AND RPC_SLNO =? "
                _OleDbCommand.Parameters.AddWithValue("?", If(bmcslno, ""))
                str = str & "   AND MH_CODE =?"
                _OleDbCommand.Parameters.AddWithValue("?", If(mhcode, ""))
                _OleDbCommand.CommandText = str
            ElseIf billtype = "IPA" Then
                str = "   SELECT 'IPA' BillType,ARN_REFUND REFUNDAMT"
                str = str & "   FROM IPADVANCE "
                str = str & "   WHERE "
                str = str & "   ARC_CANCEL is null  "
                str = str & "   AND AR_SLNO =? "
                _OleDbCommand.Parameters.AddWithValue("?", If(bmcslno, ""))
                str = str & "   AND IAC_MHCODE =?"
                _OleDbCommand.Parameters.AddWithValue("?", If(mhcode, ""))
                _OleDbCommand.CommandText = str
            End If
            Using ProcedureDetailsDataReader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader()
                GetProcedurerefundAmount.Load(ProcedureDetailsDataReader)
            End Using
            _sqlCon.Close()
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    Public Function GetProcedurerefundAmountForSave(ByVal bmcslno As String, ByVal billtype As String, ByVal pdcode As String, ByVal mhcode As String) As DataTable
        ' Same figures as GetProcedurerefundAmount, except that for 'BIL' and 'OPR' the sum covers
        ' only the one procedure code. It also handles 'ADV', reading the OP advance's ARN_REFUND
        ' together with ARD_SETTLED as SETTLED.
        GetProcedurerefundAmountForSave = New DataTable
        Dim str As String = ""
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            _OleDbCommand.Parameters.Clear()
            If billtype = "BIL" Then
                str = "   SELECT 'BIL' BillType,sum(BDN_REFUNDAMT) REFUNDAMT "
                str = str & "   FROM BILLDETL WHERE "
                ' PD_CODE's marker comes first in the text, so pdcode is bound before bmcslno and
                ' mhcode.
                str = str & "   PD_CODE = ? AND "
                _OleDbCommand.Parameters.AddWithValue("?", If(pdcode, ""))
                str = str & "   BMC_CANCEL is null  "
                str = str & "   AND BMC_SLNO = ? "
                _OleDbCommand.Parameters.AddWithValue("?", If(bmcslno, ""))
                str = str & "   AND MH_CODE = ?"
                _OleDbCommand.Parameters.AddWithValue("?", If(mhcode, ""))
                _OleDbCommand.CommandText = str
            ElseIf billtype = "OPR" Then
                str = "   SELECT 'OPR' BillType,sum(RPN_REFUND) REFUNDAMT "
                str = str & "   FROM RECEIPTDETL WHERE "
                str = str & "   PD_CODE = ? AND "
                _OleDbCommand.Parameters.AddWithValue("?", If(pdcode, ""))
                str = str & "     RPC_CANCEL is null  "
                str = str & "   AND RPC_SLNO =? "
                _OleDbCommand.Parameters.AddWithValue("?", If(bmcslno, ""))
                str = str & "   AND MH_CODE =?"
                _OleDbCommand.Parameters.AddWithValue("?", If(mhcode, ""))
                _OleDbCommand.CommandText = str
            ElseIf billtype = "IPA" Then
                str = "   SELECT 'IPA' BillType,ARN_REFUND REFUNDAMT"
                str = str & "   FROM IPADVANCE "
                str = str & "   WHERE "
                str = str & "   ARC_CANCEL is null  "
                str = str & "   AND AR_SLNO =? "
                _OleDbCommand.Parameters.AddWithValue("?", If(bmcslno, ""))
                str = str & "   AND IAC_MHCODE =?"
                _OleDbCommand.Parameters.AddWithValue("?", If(mhcode, ""))
                _OleDbCommand.CommandText = str
            ElseIf billtype = "ADV" Then
                str = "   SELECT 'ADV' BillType,ARN_REFUND REFUNDAMT, ARD_SETTLED SETTLED "
                str = str & "   FROM OPADVANCE "
                str = str & "   WHERE "
                ' OP advances use NVL to treat a null cancel flag as not cancelled, which has the
                ' same effect as the ARC_CANCEL is null test in the IPA branch.
                str = str & "   nvl(arc_cancel,'N')='N'  "
                str = str & "   AND AR_SLNO =? "
                _OleDbCommand.Parameters.AddWithValue("?", If(bmcslno, ""))
                str = str & "   AND MH_CODE =?"
                _OleDbCommand.Parameters.AddWithValue("?", If(mhcode, ""))
                _OleDbCommand.CommandText = str
            End If

            Using ProcedureDetailsDataReader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader()
                GetProcedurerefundAmountForSave.Load(ProcedureDetailsDataReader)
            End Using
            _sqlCon.Close()
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    Public Function GetCashCollectedStatus(ByVal bmcslno As String, ByVal mhcode As String, ByVal oucode As String) As DataTable
        ' Returns BMN_OUTCOLL together with BMN_NETAMT for one bill, matched on serial, hospital
        ' and outlet. A combination that matches no bill gives an empty table.
        GetCashCollectedStatus = New DataTable
        Dim Qry As String = ""
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            Qry = " SELECT  BMN_OUTCOLL ,BMN_NETAMT FROM billmast WHERE BMC_SLNO = ? and  MH_CODE = ? and  OU_CODE = ?  "
            _OleDbCommand.CommandText = Qry
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Parameters.AddWithValue("?", If(bmcslno, ""))
            _OleDbCommand.Parameters.AddWithValue("?", If(mhcode, ""))
            _OleDbCommand.Parameters.AddWithValue("?", If(oucode, ""))
            Using ProcedureDetailsDataReader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader()
                GetCashCollectedStatus.Load(ProcedureDetailsDataReader)
            End Using
            _sqlCon.Close()
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    Public Function GetBillGenerateStatusForOP(ByVal rpcslno As String, ByVal pdcode As String, ByVal mhcode As String) As DataTable
        ' Returns OPC_SLNO for one OP receipt line, matched on receipt serial, hospital and
        ' procedure code. The values are bound in that text order, which differs from the order of
        ' the method's parameters.
        GetBillGenerateStatusForOP = New DataTable
        Dim Qry As String = ""
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            Qry = " SELECT opc_slno FROM  receiptdetl WHERE RPC_SLNO=?AND MH_CODE=? and pd_code=? "
            _OleDbCommand.CommandText = Qry
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Parameters.AddWithValue("?", If(rpcslno, ""))
            _OleDbCommand.Parameters.AddWithValue("?", If(mhcode, ""))
            _OleDbCommand.Parameters.AddWithValue("?", If(pdcode, ""))
            Using ProcedureDetailsDataReader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader()
                GetBillGenerateStatusForOP.Load(ProcedureDetailsDataReader)
            End Using
            Return GetBillGenerateStatusForOP
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    Public Function GetBillStatusFromOpParam() As DataTable
        ' Reads OPC_VISITBASEDOPCREDIT for the hospital code held in session item HoCode,
        ' defaulting to 'N'. The method takes no arguments, so it relies on an active session.
        GetBillStatusFromOpParam = New DataTable
        Dim Qry As String = ""
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            Qry = "  select nvl(OPC_VISITBASEDOPCREDIT,'N')  OPC_VISITBASEDOPCREDIT   from VW_OPPARAM where MH_CODE=?"
            _OleDbCommand.CommandText = Qry
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Parameters.AddWithValue("?", If(HttpContext.Current.Session.Item("HoCode"), ""))
            Using OPBillStatusCheckDataReader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader()
                GetBillStatusFromOpParam.Load(OPBillStatusCheckDataReader)
            End Using
            Return GetBillStatusFromOpParam
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
    Public Function GetRefundedQuantityRequested(ByVal bmcslno As String, ByVal pdCode As String, ByVal MhCode As String) As DataTable
        ' Returns the net and refunded amounts of one bill line, treating a null BMC_CANCEL as not
        ' cancelled. Comparing the two shows what remains: 400 net with 150 refunded leaves 250.
        Dim _appSetting As New AppSettings
        Dim _sqlCon As New OleDb.OleDbConnection
        Dim _OleDbCommand As New OleDb.OleDbCommand
        Dim Qry As String = ""
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            Dim dt As New DataTable

            Qry = "   select BMN_NETAMT,BDN_REFUNDAMT from billdetl  "
            Qry = Qry & "  where bmc_slno=?  "
            Qry = Qry & " and (BMC_CANCEL='N'  or  BMC_CANCEL is null) "
            Qry = Qry & " and PD_CODE=? "
            Qry = Qry & "  and MH_CODE=?   "
            _OleDbCommand.CommandText = Qry
            _OleDbCommand.Parameters.AddWithValue("?", If(bmcslno, ""))
            _OleDbCommand.Parameters.AddWithValue("?", If(pdCode, ""))
            _OleDbCommand.Parameters.AddWithValue("?", If(MhCode, ""))
            Using TotalQuantityRequestedDataReader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader()
                dt.Load(TotalQuantityRequestedDataReader)
            End Using
            Return dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    Public Function GetCashCollectedStatusBasedOnOp(ByVal bmcslno As String, ByVal mhcode As String) As DataTable
        ' OP receipt counterpart of GetCashCollectedStatus: returns RPN_OUTCOLL and RPN_NETAMT of
        ' one receipt, matched on receipt serial and hospital only.
        GetCashCollectedStatusBasedOnOp = New DataTable
        Dim Qry As String = ""
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            Qry = "   SELECT  RPN_OUTCOLL,rpn_netamt FROM Receiptmast WHERE rpC_SLNO = ?  and  MH_CODE =  ? "
            _OleDbCommand.CommandText = Qry
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Parameters.AddWithValue("?", If(bmcslno, ""))
            _OleDbCommand.Parameters.AddWithValue("?", If(mhcode, ""))
            Using ProcedureDetailsDataReader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader()
                GetCashCollectedStatusBasedOnOp.Load(ProcedureDetailsDataReader)
            End Using
            _sqlCon.Close()
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    Public Function RefundRequestStatus(ByVal oucode As String) As String
        ' Returns the outlet's BCC_REFUNDREQUEST_REQ from BILLCOUNTER: 'N' when the flag is null,
        ' and Nothing when the outlet has no counter row.
        Dim str As String = ""
        Dim dt As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            Dim strCheck As String = ""
            str = " SELECT NVL(BCC_REFUNDREQUEST_REQ,'N')  FROM BILLCOUNTER WHERE OU_CODE = ? "
            _OleDbCommand.CommandText = str
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Parameters.AddWithValue("?", If(oucode, ""))
            strCheck = _OleDbCommand.ExecuteScalar
            Return strCheck
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    Public Function RefundRequestCount(ByVal bmcslno As String, ByVal mhcode As String) As String
        ' Counts open refund requests raised against one document serial. COUNT always returns a
        ' row, so the result is a number as text, such as '0' or '2'. The RFC_CANCEL and RFC_CLOSE
        ' tests match only an explicit 'N', so requests with null flags are not counted.
        Dim str As String = ""
        Dim dt As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            Dim strCheck As String = ""
            str = " SELECT COUNT(*)  FROM REFUNDREQMAST WHERE RFC_MODULESLNO = ? AND MH_CODE = ? and RFC_CANCEL = 'N' AND RFC_CLOSE = 'N'  "
            _OleDbCommand.CommandText = str
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Parameters.AddWithValue("?", If(bmcslno, ""))
            _OleDbCommand.Parameters.AddWithValue("?", If(mhcode, ""))
            strCheck = _OleDbCommand.ExecuteScalar
            Return strCheck
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
    Public Function BL_BilledDetails(ByVal bmcslno As String) As DataTable
        ' Rebuilds a saved refund request's lines in the shape of a bill. Here bmcslno is matched
        ' against Q.RRC_SLNO, the refund request serial, and each REFUNDREQDETL line is joined to
        ' its bill and related masters. Units and rate come from the request, and Q.RFC_REFPAYMODE
        ' is returned as BMC_CACR, so the refund mode stands in for the bill's own payment type.
        BL_BilledDetails = New DataTable
        Dim str As String = ""
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            str = " SELECT S.SAC_ALIAS , "
            str = str & "  B.SA_CODE , "
            str = str & "  B.PTC_NAME, "
            str = str & "  B.PTC_SEX , "
            str = str & "  B.PTN_DAYAGE , "
            str = str & "  B.PTN_MONTHAGE , "
            str = str & "  B.PTN_YEARAGE, "
            str = str & "  B.BMC_LOADD1 , "
            str = str & "  B.BMC_LOADD2 , "
            str = str & "  B.BMC_MOBILENO , "
            str = str & "  B.BMC_NATIONALITY , "
            str = str & "  B.BMC_PTCODE, "
            str = str & "  B.OU_CODE, "
            str = str & "  B.BM_NO BM_NO, "
            str = str & "  TO_CHAR(B.BMD_DATE,'dd/mm/yyyy hh:mi:ss AM') BMD_DATE, "
            str = str & "  B.CN_CODE , "
            str = str & "  Q.RFC_REFPAYMODE BMC_CACR, "
            str = str & "  B.BMC_IPOP BMC_IPOP, "
            str = str & "  B.PT_NO PT_NO, "
            str = str & "  B.DO_CODE DO_CODE, "
            str = str & "  C.DOC_NAME DOC_NAME, "
            str = str & "  b.BD_NO BD_NO , "
            str = str & "  B.IP_NO IP_NO, "
            str = str & "  D.RFC_MODULECNT, "
            str = str & "  D.PD_CODE ProcedureCode , "
            str = str & "  V.PDC_DESC PROCEDURE, "
            str = str & "  V.PDC_ALIAS ALIAS, "
            str = str & "  G.PC_CODE CategoryCode, "
            str = str & "  prc.PCC_DESC Category, "
            str = str & "  NVL(D.RFN_REQQTY,'0') Units , "
            str = str & "  NVL(D.RFN_RATE,'0') Rate, "
            ' Every row gets the same constant flags: Saved '1', Removed '0', Edited '1', PK 'N'
            ' and Insured 'N'. ItemSlno is Oracle's rownum.
            str = str & "  '1' Saved, "
            str = str & "  '0' Removed, "
            str = str & "  '1' Edited, "
            str = str & "  (rownum) ItemSlno , "
            str = str & "  'N' PK, "
            str = str & "  'N' Insured, "
            str = str & "  Q.RFC_REMARKS BMC_REMARKS, "
            str = str & "  DD.DPC_DESC, "
            str = str & "  B.PK_CODE , "
            str = str & "  B.BMC_DOCODE, "
            str = str & "  RC.DOC_NAME refDOC_NAME, "
            str = str & "  B.CU_CODE, "
            str = str & "  CT.CUC_NAME, "
            str = str & "  NVL(b.bmn_refund,'0') bmn_refund, "
            str = str & "  bd.BDC_NO, "
            str = str & "  b.ins_slno, "
            str = str & "  b.BMC_ACCNO, "
            str = str & "  TO_CHAR(b.BMD_CHQDATE,'dd/mm/yyyy')BMD_CHQDATE, "
            str = str & "  NVL(b.BMN_CASH,'0')BMN_CASH, "
            str = str & "  NVL(b.BMN_CHEQUE,'0')BMN_CHEQUE, "
            str = str & "  NVL(b.BMN_CARD,'0')BMN_CARD, "
            str = str & "  b.BMC_CHQNO, "
            str = str & "  TO_CHAR(b.BMD_EXPDATE,'dd/mm/yyyy') BMD_EXPDATE, "
            str = str & "  b.BMC_CARDNO, "
            str = str & "  b.BMC_CARDNAME, "
            str = str & "  b.BMC_CARDAPPCODE, "
            str = str & "  NVL(b.BMN_BALANCECASHRETURN,'0')BMN_BALANCECASHRETURN, "
            str = str & "  b.BMC_CCAUTHCODE, "
            str = str & "  b.BMC_NAME, "
            ' The cancel column comes from the request (Q.rfc_cancel) and is named bmc_cancel,
            ' with a null shown as 'N'.
            str = str & "  NVL(Q.rfc_cancel,'N')bmc_cancel, "
            str = str & "  u.OUC_DESC, "
            str = str & "  us.USC_NAME, "
            str = str & "  NVL(b.BMD_COLLDATE,'')BMD_COLLDATE, "
            str = str & "  INITCAP (dd.DPC_ALIAS) DPC_ALIAS,nvl(d.pd_code,'')pd_code,nvl(q.RFC_MODULESLNO,'')RFC_MODULESLNO "
            ' Inner JOINs to the bill, salutation, doctor, procedure view, PROGROUP, outlet and
            ' users drop a request line when any of those rows is missing. The LEFT JOINs
            ' (speciality, department, category, patient type, referring doctor, customer, bed)
            ' only leave columns null.
            str = str & "FROM REFUNDREQMAST q "
            str = str & "JOIN REFUNDREQDETL d "
            str = str & "ON (q.RRC_SLNO=d.RRC_SLNO ) "
            str = str & "JOIN Billmast b "
            str = str & "ON (q.RFC_MODULESLNO=b.BMC_SLNO ) "
            str = str & "JOIN salutation s "
            str = str & "ON (S.SA_CODE =B.SA_CODE ) "
            str = str & "JOIN doctor c "
            str = str & "ON (C.DO_CODE =B.DO_CODE ) "
            str = str & "LEFT JOIN speciality sp "
            str = str & "ON (c.SP_CODE=sp.SP_CODE ) "
            str = str & "LEFT JOIN department dd "
            str = str & "ON (sp.DP_CODE=dd.DP_CODE ) "
            str = str & "JOIN VW_PRODESCRIPTION v "
            str = str & "ON (V.PD_CODE =D.PD_CODE "
            str = str & "AND V.MH_CODE =D.MH_CODE ) "
            str = str & "JOIN PROGROUP g "
            str = str & "ON (G.PG_CODE =V.PG_CODE ) "
            str = str & "LEFT JOIN procategory prc "
            str = str & "ON (prc.PC_CODE= G.PC_CODE ) "
            str = str & "LEFT JOIN pattype p "
            str = str & "ON (P.PT_CODE =B.BMC_PTCODE ) "
            str = str & "LEFT JOIN refdoctor rc "
            str = str & "ON (RC.DO_CODE =B.BMC_DOCODE ) "
            str = str & "LEFT JOIN customer ct "
            str = str & "ON (CT.CU_CODE =B.CU_CODE ) "
            str = str & "LEFT JOIN bed bd "
            str = str & "ON BD.BD_CODE =B.BD_NO "
            str = str & "JOIN outlet u "
            str = str & "ON b.ou_code = u.ou_code "
            str = str & "JOIN users us "
            str = str & "ON b.us_code     = us.us_code "
            str = str & "WHERE Q.RRC_SLNO =?  "
            str = str & "ORDER BY D.RFC_MODULECNT ASC "
            _OleDbCommand.CommandText = str
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Parameters.AddWithValue("?", If(bmcslno, ""))
            Using RadiologySummaryDataReader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader()
                BL_BilledDetails.Load(RadiologySummaryDataReader)
            End Using
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
        Return BL_BilledDetails
    End Function

    Public Function BL_PrintBilledDetails(ByVal bmcslno As String, ByVal billtype As String) As DataTable
        ' Returns the printable lines of a refund request keyed by its serial RRC_SLNO. 'BIL'
        ' takes patient details from BILLMAST; any other billtype takes them from RECEIPTMAST and
        ' PATIENT. Column names differ between the branches (BM_NO versus RP_NO, BMC_LOADD1/2
        ' versus PTC_LOADD1/2). In both, the date shown is the request date RFD_DATE.
        BL_PrintBilledDetails = New DataTable
        Dim str As String = ""
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            If billtype = "BIL" Then
                str = "select  B.PTC_NAME,B.BM_NO, "
                str = str & "  NVL(q.PT_NO,'')PT_NO, "
                str = str & "  V.PDC_DESC PROCEDURE, "
                str = str & "  V.PDC_ALIAS ALIAS, "
                str = str & "  B.PTC_SEX , "
                str = str & "  B.PTN_DAYAGE , "
                str = str & "  B.PTN_MONTHAGE , "
                str = str & "  B.PTN_YEARAGE, "
                str = str & "  B.BMC_LOADD1 , "
                str = str & "  B.BMC_LOADD2 , "
                str = str & "  Q.OU_CODE, "
                str = str & "  TO_CHAR(Q.RFD_DATE,'dd/mm/yyyy hh:mi:ss AM') BMD_DATE, "
                str = str & "  Q.RFC_REFPAYMODE BMC_CACR, "
                str = str & "  D.RFC_MODULECNT, "
                str = str & "  D.PD_CODE ProcedureCode , "
                str = str & "  NVL(D.RFN_REQQTY,'0') Units , "
                str = str & "  NVL(D.RFN_RATE,'0') Rate, "
                str = str & "  NVL(d.pd_code,'')pd_code, "
                str = str & "  NVL(q.RFC_MODULESLNO,'')RFC_MODULESLNO,'' BD_NO, NVL(Q.RFC_REMARKS,'') BMC_REMARKS  "
                str = str & "FROM REFUNDREQMAST q, "
                str = str & "  REFUNDREQDETL d , "
                str = str & "  BILLMAST B, "
                str = str & "  SALUTATION s, "
                str = str & "  VW_PRODESCRIPTION V "
                str = str & "WHERE (q.RRC_SLNO   =d.RRC_SLNO ) "
                ' The (+) markers make the bill, salutation and procedure rows optional, so every
                ' detail line of the request is printed even when those rows are missing.
                str = str & "AND Q.RFC_MODULESLNO=B.BMC_SLNO(+) "
                str = str & "AND (b.SA_CODE      =s.SA_CODE(+) ) "
                str = str & "AND (V.PD_CODE(+)      =D.PD_CODE "
                str = str & "AND V.MH_CODE(+)       =D.MH_CODE )"
                str = str & "AND Q.RRC_SLNO =? "
                str = str & "ORDER BY D.RFC_MODULECNT ASC"
            Else
                str = str & "SELECT R.PTC_NAME, "
                str = str & "  R.RP_NO, "
                str = str & "  NVL(q.PT_NO,'')PT_NO, "
                str = str & "  V.PDC_DESC PROCEDURE, "
                str = str & "  V.PDC_ALIAS ALIAS, "
                str = str & "  P.PTC_SEX, "
                str = str & "  P.PTN_DAYAGE, "
                str = str & "  P.PTN_MONTHAGE, "
                str = str & "  P.PTN_YEARAGE, "
                str = str & "  P.PTC_LOADD1, "
                str = str & "  P.PTC_LOADD2, "
                str = str & "  Q.OU_CODE, "
                str = str & "  TO_CHAR(Q.RFD_DATE,'dd/mm/yyyy hh:mi:ss AM') BMD_DATE, "
                str = str & "  Q.RFC_REFPAYMODE BMC_CACR, "
                str = str & "  D.RFC_MODULECNT, "
                str = str & "  D.PD_CODE ProcedureCode , "
                str = str & "  NVL(D.RFN_REQQTY,'0') Units , "
                str = str & "  NVL(D.RFN_RATE,'0') Rate, "
                str = str & "  NVL(D.pd_code,'')pd_code, "
                str = str & "  NVL(Q.RFC_MODULESLNO,'')RFC_MODULESLNO, "
                str = str & "  '' BD_NO, "
                str = str & "  NVL(Q.RFC_REMARKS,'') BMC_REMARKS "
                str = str & "FROM REFUNDREQMAST Q, "
                str = str & "  REFUNDREQDETL D , "
                str = str & "  RECEIPTMAST R, "
                str = str & "  SALUTATION S, "
                str = str & "  PATIENT P, "
                str = str & "  VW_PRODESCRIPTION V "
                str = str & "WHERE (Q.RRC_SLNO   =D.RRC_SLNO ) "
                ' In the receipt branch the PATIENT condition on PT_NO has no (+), so a line is
                ' printed only when the receipt's patient exists.
                str = str & "AND Q.RFC_MODULESLNO=R.RPC_SLNO(+) "
                str = str & "AND (P.SA_CODE      =S.SA_CODE(+) ) "
                str = str & "AND (V.PD_CODE(+)   =D.PD_CODE "
                str = str & "AND V.MH_CODE(+)    =D.MH_CODE ) "
                str = str & "AND Q.RRC_SLNO =? "
                str = str & "AND P.PT_NO         =R.PT_NO "
                str = str & "ORDER BY D.RFC_MODULECNT ASC"
            End If
            _OleDbCommand.CommandText = str
            _OleDbCommand.Parameters.Clear()
            ' Both branches contain a single ? marker, the request serial, so one bound value
            ' serves either query.
            _OleDbCommand.Parameters.AddWithValue("?", If(bmcslno, ""))
            Using RadiologySummaryDataReader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader()
                BL_PrintBilledDetails.Load(RadiologySummaryDataReader)
            End Using
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
        Return BL_PrintBilledDetails
    End Function
    Public Function GetRadOrderNo(ByVal bmcslno As String, ByVal pdcode As String) As DataTable
        ' Returns BDC_RADORDERNO from the bill lines behind a refund request. Here bmcslno is the
        ' request serial RRC_SLNO, pdcode selects the procedure, and there is one row per matching
        ' bill line.
        GetRadOrderNo = New DataTable
        Dim Qry As String = ""

        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon

            Qry = "SELECT nvl(b.BDC_RADORDERNO,'')BDC_RADORDERNO "
            Qry &= "FROM REFUNDREQMAST q "
            Qry &= "JOIN BILLDETL b "
            Qry &= "ON (q.RFC_MODULESLNO=b.BMC_SLNO ) "
            Qry = Qry & "WHERE Q.RRC_SLNO =?  "
            Qry = Qry & "AND b.pd_code      =?  "

            _OleDbCommand.CommandText = Qry
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Parameters.AddWithValue("?", If(bmcslno, ""))
            _OleDbCommand.Parameters.AddWithValue("?", If(pdcode, ""))

            Using EmployeeDataReader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader()
                GetRadOrderNo.Load(EmployeeDataReader)
            End Using
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
        Return GetRadOrderNo
    End Function

    Public Function BL_Patientinfo(ByVal ptno As String, Optional ByVal ipno As String = "", Optional ByVal erx As Boolean = False) As DataTable
        ' Loads the patient header for a bill screen. Without ipno it reads PATIENT with scheme,
        ' package and insurance from the visits, outer-joined so a patient with no visits still
        ' returns a row. With ipno it reads IPADMISS, which supplies doctor, package, insurance,
        ' referral and bed, and ptno is not used.
        BL_Patientinfo = New DataTable
        Dim Qry As String = ""
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            _OleDbCommand.Parameters.Clear()
            If ipno = "" Then
                Qry = " SELECT patient.ptc_ptname, "
                Qry = Qry & "       patient.pt_code, "
                Qry = Qry & "       patient.cu_code, "
                Qry = Qry & "       patient.sa_code, "
                Qry = Qry & "       patient.ptc_loadd1, "
                Qry = Qry & "       patient.ptc_loadd2, "
                Qry = Qry & "       patient.ptc_mobile, "
                Qry = Qry & "       patient.ptn_yearage, "
                Qry = Qry & "       patient.ptn_monthage, "
                Qry = Qry & "       patient.ptn_dayage, "
                Qry = Qry & "       patient.ptc_sex, "
                Qry = Qry & "       patient.ptc_ladocode, "
                Qry = Qry & "       patient.ptn_deposit, "
                Qry = Qry & "       patient.ptc_nationality, "
                Qry = Qry & "       patient.or_code,PATIENT.ptc_ladocode, "
                Qry = Qry & "       patient.PTC_TYPE, "
                Qry = Qry & "       NVL (patient.ptc_mlc, 'N') ptc_mlc, "
                Qry = Qry & "       visitmast.SC_CODE,"
                ' When erx is True, visitmast.vsc_pkcode is left out of the columns, so that
                ' column is absent from the result in that mode.
                If erx = False Then
                    Qry = Qry & "       visitmast.vsc_pkcode, "
                End If
                Qry = Qry & "       visitmast.ins_slno, "
                Qry = Qry & "       salutation.SAC_ALIAS, "
                Qry = Qry & "       pattype.PTC_DESC, "
                Qry = Qry & "       SCHEMEMAST.SCC_DESC,DOCTOR.DOC_NAME,PATIENT.ptc_ladocode DO_CODE,CUSTOMER.CUC_NAME,'' rc_code "
                Qry = Qry & "  FROM patient ,salutation,pattype,SCHEMEMAST,doctor,visitmast,customer "
                Qry = Qry & " WHERE SALUTATION.SA_CODE(+) =PATIENT.SA_CODE  and PATTYPE.PT_CODE(+) =PATIENT.PT_CODE and PATIENT.CU_CODE=customer.cu_code(+)"
                Qry = Qry & "  and SCHEMEMAST.SC_CODE(+) =visitmast.SC_CODE  and PATTYPE.PTC_STATUS(+) ='Y' and visitmast.PT_NO(+)=PATIENT.pt_no "
                Qry = Qry & "  AND  DOCTOR.DO_CODE (+)=PATIENT.ptc_ladocode  and patient.PT_NO = ? "
                _OleDbCommand.Parameters.AddWithValue("?", If(ptno, ""))
                ' The join returns one row per visit, and sorting by visit date descending puts
                ' the latest visit in row 0.
                Qry = Qry & " order by visitmast.VSD_DATE desc"

            Else
                Qry = " SELECT       patient.ptc_ptname, "
                Qry = Qry & "       patient.pt_code, "
                Qry = Qry & "       patient.cu_code, "
                Qry = Qry & "       patient.sa_code, "
                Qry = Qry & "       patient.ptc_loadd1, "
                Qry = Qry & "       patient.ptc_loadd2, "
                Qry = Qry & "       patient.ptc_mobile, "
                Qry = Qry & "       patient.ptn_yearage, "
                Qry = Qry & "       patient.ptn_monthage, "
                Qry = Qry & "       patient.ptn_dayage, "
                Qry = Qry & "       patient.ptc_sex, "
                Qry = Qry & "       patient.ptc_ladocode, "
                Qry = Qry & "       patient.ptn_deposit, "
                Qry = Qry & "       patient.ptc_nationality, "
                Qry = Qry & "       patient.or_code,PATIENT.ptc_ladocode, "
                Qry = Qry & "       patient.PTC_TYPE, "
                Qry = Qry & "       NVL (patient.ptc_mlc, 'N') ptc_mlc, "
                ' The admission branch also returns PK_CODE, rc_code and bd_code from IPADMISS;
                ' the other branch has rc_code only as an empty literal.
                Qry = Qry & "       ipadmiss.SC_CODE,ipadmiss.PK_CODE, ipadmiss.ins_slno,ipadmiss.rc_code, ipadmiss.bd_code, "
                Qry = Qry & "       salutation.SAC_ALIAS, "
                Qry = Qry & "       pattype.PTC_DESC, "
                Qry = Qry & "       SCHEMEMAST.SCC_DESC,DOCTOR.DOC_NAME,ipadmiss.DO_CODE DO_CODE,CUSTOMER.CUC_NAME "
                Qry = Qry & "  FROM patient ,salutation,pattype,SCHEMEMAST,doctor,ipadmiss,customer "
                Qry = Qry & " WHERE SALUTATION.SA_CODE(+) =PATIENT.SA_CODE  and PATTYPE.PT_CODE(+) =PATIENT.PT_CODE and PATIENT.CU_CODE=customer.cu_code(+) "
                Qry = Qry & "  and SCHEMEMAST.SC_CODE(+) =ipadmiss.SC_CODE  and PATTYPE.PTC_STATUS(+) ='Y' AND patient.PT_NO= ipadmiss.PT_NO"
                Qry = Qry & "  AND  DOCTOR.DO_CODE (+)=ipadmiss.DO_CODE  and IPADMISS.IP_NO  = ?  "
                _OleDbCommand.Parameters.AddWithValue("?", ipno)

            End If
            _OleDbCommand.CommandText = Qry
            Using BillGenerateDataReader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader()
                BL_Patientinfo.Load(BillGenerateDataReader)
            End Using
            _sqlCon.Close()

        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    Public Function GetPrintCount(ByVal bmcslno As String) As Integer

        Dim Qry As String = ""
        ' Returns the bill's BMN_PRINTCOPY, with NVL turning a null into 1. The 0 held in result
        ' is what comes back when the scalar is DBNull.
        Dim result As String = 0
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            _oleDbTrans = _sqlCon.BeginTransaction()
            _OleDbCommand.Transaction = _oleDbTrans

            Qry = "select NVL(BMN_PRINTCOPY,1) BMN_PRINTCOPY from billmast where bmc_slno=?  "
            _OleDbCommand.CommandText = Qry
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Parameters.AddWithValue("?", If(bmcslno, ""))
            If Not IsDBNull(_OleDbCommand.ExecuteScalar()) Then
                result = _OleDbCommand.ExecuteScalar
            End If
            Return result
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
    Public Function GetOutlet(ByVal oucode As String) As String
        Dim _appSetting As New AppSettings
        Dim _OleDbCommand As New OleDb.OleDbCommand
        Dim _sqlCon As New OleDb.OleDbConnection
        Dim Qry As String = ""
        ' Returns the outlet description for oucode using a local connection and command. Unlike
        ' most readers here, a failure is rethrown wrapped with the message 'Failed ' instead of
        ' returning Nothing. No matching outlet gives Nothing.
        Dim Outletname As String = "0"
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            Qry = " select OUTLET.OUC_DESC from outlet where ou_code=? "
            _OleDbCommand.CommandText = Qry
            _OleDbCommand.Parameters.AddWithValue("?", If(oucode, ""))
            Outletname = _OleDbCommand.ExecuteScalar

            Return Outletname
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    Public Function GetSmcSlnoFromSampleCollection(ByVal BmcSlno As String, ByVal PdCode As String, ByVal MhCode As String, ByVal cnt As String) As DataTable
        ' Returns a single row whose SampleNo column lists the uncancelled sample numbers of one
        ' bill line (bill serial, procedure code, line count), joined by commas.
        Dim _appSetting As New AppSettings
        Dim _sqlCon As New OleDb.OleDbConnection
        Dim _OleDbCommand As New OleDb.OleDbCommand
        Dim Qry As String = "", UserName As String = ""
        Dim dt As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            sClinicalUser = _appSetting.GetClinicalUser
            _OleDbCommand.Connection = _sqlCon
            ' XMLAGG concatenates each trimmed SMC_SLNO followed by ', ', EXTRACT keeps the text,
            ' TRIM drops the trailing space and RTRIM the last comma. Samples S1 and S2 give 'S1,
            ' S2, ', then 'S1, S2,', then 'S1, S2'. With no samples the aggregate is null, but one
            ' row still comes back.
            Qry = "SELECT RTRIM(trim(XMLAGG(XMLELEMENT(E,TRIM(SMC_SLNO),', ').EXTRACT('//text()'))),',') SampleNo "
            Qry = Qry & "FROM "
            Qry = Qry & "  (SELECT SMC_SLNO "
            Qry = Qry & "  FROM SAMPLECOLLECTION D "
            Qry = Qry & "  WHERE BMC_SLNO = ? "
            Qry = Qry & "  AND pd_code    = ? "
            Qry = Qry & "  AND bmc_cnt    = ? "
            Qry = Qry & "   AND  SMC_CANCEL is null "
            ' Grouping by SMC_SLNO lists each sample number once, even when several collection
            ' rows share it.
            Qry = Qry & "  GROUP BY SMC_SLNO "
            Qry = Qry & "  ORDER BY SMC_SLNO "
            Qry = Qry & "  )"
            _OleDbCommand.CommandText = Qry
            _OleDbCommand.Parameters.AddWithValue("?", If(BmcSlno, ""))
            _OleDbCommand.Parameters.AddWithValue("?", If(PdCode, ""))
            _OleDbCommand.Parameters.AddWithValue("?", If(cnt, ""))
            Using CasesterilityDataReader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader()
                dt.Load(CasesterilityDataReader)
            End Using

            _sqlCon.Close()
            Return dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    Public Function GetDiscountAmount(ByVal pdcode As String, ByVal bmcslno As String, ByVal mhcode As String) As String
        Dim _appSetting As New AppSettings
        Dim _sqlCon As New OleDb.OleDbConnection
        Dim _OleDbCommand As New OleDb.OleDbCommand
        Dim Qry As String = ""
        ' ExecuteScalar reads only the first column of the first row, so the string returned is
        ' the line's BMN_DISPER (aliased BMN_DISAMT, or '0' when null); pdn_qty is selected but
        ' not returned. No matching line yields Nothing.
        Dim strReturn As String
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            Qry = " select nvl(BMN_DISPER,'0')BMN_DISAMT,nvl(pdn_qty,'0')pdn_qty from BILLDETL where pd_code=? and bmc_slno=? and mh_code=? "
            _OleDbCommand.CommandText = Qry
            _OleDbCommand.Parameters.AddWithValue("?", If(pdcode, ""))
            _OleDbCommand.Parameters.AddWithValue("?", If(bmcslno, ""))
            _OleDbCommand.Parameters.AddWithValue("?", If(mhcode, ""))
            strReturn = IIf(Not IsDBNull(_OleDbCommand.ExecuteScalar()), _OleDbCommand.ExecuteScalar(), "")
            Return strReturn
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    Public Function GetProcedureForRefundRequestApproval(Optional ByVal sFilterConditions As String = "", Optional ByVal mhcode As String = "", Optional ByVal billType As String = "", Optional ByVal ModeCaNCEL As String = "", Optional ByVal sTransType As String = "ALL") As DataTable
        ' Lists refund requests that are not yet closed, for the approval screen. Each row carries
        ' the requesting user's name, the patient name, a readable refund mode and figures looked
        ' up according to the request type.
        Dim Qry As String = ""
        Dim dt As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            _OleDbCommand.Parameters.Clear()
            Qry = "SELECT RRC_SLNO, "
            Qry &= "  OU_CODE, "
            Qry &= "  RFD_DATE, "
            Qry &= "  RFC_TYPE , "
            Qry &= "  RFC_MODULESLNO , "
            Qry &= "  REFUNDREQMAST.PT_NO, "
            Qry &= "  IP_NO, "
            Qry &= "  REFUNDREQMAST.US_CODE, "
            Qry &= "  RFC_CANCEL, "
            Qry &= "  RFC_CLOSE, "
            Qry &= "  RFC_CLS_USCODE, "
            Qry &= "  RFD_CLS_DATE, "
            Qry &= "  MH_CODE, "
            Qry &= "  RFC_REMARKS, "
            Qry &= "  RFC_MODULECONVSLNO, "
            Qry &= "  RFC_REFPAYMODE, "
            Qry &= "  RFC_APPROVED, "
            Qry &= "  RFD_APPRDATE, "
            Qry &= "  RFC_APPRUSCODE, "
            Qry &= "  USERS.USC_NAME, "
            Qry &= "  PATIENT.PTC_PTNAME,"
            Qry &= " CASE "
            Qry &= "WHEN RFC_REFPAYMODE ='O' "
            Qry &= "THEN 'OP-Credit' "
            Qry &= " WHEN RFC_REFPAYMODE ='C' "
            Qry &= " THEN 'Cash' "
            Qry &= " WHEN RFC_REFPAYMODE ='R' "
            Qry &= "THEN 'Credit' "
            Qry &= " WHEN RFC_REFPAYMODE ='M' "
            Qry &= " THEN 'Complimentary' "
            Qry &= "WHEN RFC_REFPAYMODE ='I' "
            Qry &= " THEN 'InPatient' "
            Qry &= " END REFPAYMODE, "
            ' refamt totals RFN_REQQTY times RFN_RATE over the request's lines; lines of 2 at 100
            ' and 1 at 50 give 250.
            Qry &= " (select SUM(RFN_REQQTY * RFN_RATE) RFN_RATE from REFUNDREQdetl where REFUNDREQdetl.rrc_slno=REFUNDREQMAST.rrc_slno )refamt,"
            ' BILLNO, BILLDATE and AMOUNT come from the source document chosen by RFC_TYPE:
            ' BILLMAST for 'BIL', OPADVANCE for 'ADV' and RECEIPTMAST for 'OPR'. Any other type
            ' gets nulls, because these CASEs have no ELSE.
            Qry &= "CASE"
            Qry &= "   WHEN RFC_TYPE ='BIL'"
            Qry &= "  THEN (SELECT BM_NO FROM BILLMAST WHERE BMC_SLNO=REFUNDREQMAST.RFC_MODULESLNO)"
            Qry &= "   WHEN RFC_TYPE ='ADV'"
            Qry &= "  THEN (SELECT AR_NO FROM OPADVANCE WHERE AR_SLNO=REFUNDREQMAST.RFC_MODULESLNO)"
            Qry &= "   WHEN RFC_TYPE ='OPR'"
            Qry &= "THEN (SELECT RP_NO FROM RECEIPTMAST WHERE RPC_SLNO=REFUNDREQMAST.RFC_MODULESLNO)"
            Qry &= "   END BILLNO, "
            Qry &= "CASE"
            Qry &= "   WHEN RFC_TYPE ='BIL'"
            Qry &= "  THEN (SELECT TO_CHAR(BMD_DATE,'dd/MM/yyyy hh:mi:ss AM') FROM BILLMAST WHERE BMC_SLNO=REFUNDREQMAST.RFC_MODULESLNO)"
            Qry &= "   WHEN RFC_TYPE ='ADV'"
            Qry &= "  THEN (SELECT to_char(ARD_DATE,'dd/MM/yyyy hh:mi:ss AM') FROM OPADVANCE WHERE AR_SLNO=REFUNDREQMAST.RFC_MODULESLNO)"
            Qry &= "   WHEN RFC_TYPE ='OPR'"
            Qry &= "THEN (SELECT to_char(RPD_DATE,'dd/MM/yyyy hh:mi:ss AM') FROM RECEIPTMAST WHERE RPC_SLNO=REFUNDREQMAST.RFC_MODULESLNO)"
            Qry &= "   END BILLDATE ,"
            Qry &= "CASE"
            Qry &= "   WHEN RFC_TYPE ='BIL'"
            ' A bill's AMOUNT adds tax and cess to the net, counting each null as zero; net 1000
            ' with tax 50 and no cess gives 1050.
            Qry &= "  THEN (SELECT ( BILLMAST.BMN_NETAMT + nvl(BILLMAST.BMN_TOTTAX,0) + Nvl(BMN_TOTCESS,0))  FROM BILLMAST WHERE BMC_SLNO=REFUNDREQMAST.RFC_MODULESLNO)"
            Qry &= "   WHEN RFC_TYPE ='ADV'"
            Qry &= "  THEN (SELECT NVL(ARN_AMOUNT,0) FROM OPADVANCE WHERE AR_SLNO=REFUNDREQMAST.RFC_MODULESLNO)"
            Qry &= "   WHEN RFC_TYPE ='OPR'"
            Qry &= "THEN (SELECT NVL(RPN_NETAMT,0) FROM RECEIPTMAST WHERE RPC_SLNO=REFUNDREQMAST.RFC_MODULESLNO)"
            Qry &= "   END AMOUNT,RRC_REFMODE "
            Qry = Qry & "FROM REFUNDREQMAST,USERS,PATIENT "
            ' The join to USERS is inner, so a request whose US_CODE has no user row is not
            ' listed. PATIENT is outer-joined.
            Qry = Qry & "WHERE  REFUNDREQMAST.US_CODE=USERS.US_CODE  AND REFUNDREQMAST.PT_NO=PATIENT.PT_NO(+)  AND  NVL(RFC_CLOSE,'N')='N' "
            ' Only ModeCaNCEL 'N' hides cancelled requests; any other value lists them as well.
            If ModeCaNCEL = "N" Then
                Qry = Qry & " AND NVL(RFC_CANCEL,'N')='N'"
            End If
            Qry = Qry & "  AND mh_code = ?   "
            _OleDbCommand.Parameters.AddWithValue("?", If(mhcode, ""))
            ' billType is bound after mhcode, matching the order of the markers. sTransType below
            ' adds a literal filter; both filters can apply together, and the default 'ALL' adds
            ' nothing.
            If billType <> "" Then
                Qry = Qry & " AND RFC_TYPE=?  "
                _OleDbCommand.Parameters.AddWithValue("?", billType)
            End If
            'For Filter Conditions
            If sFilterConditions.Length > 0 Then
                Qry = Qry & " AND "
                Qry = Qry & sFilterConditions
            End If

            If sTransType = "ADV" Then
                Qry = Qry & " And Rfc_Type = 'ADV'"
            ElseIf sTransType = "BIL" Then
                Qry = Qry & " And Rfc_Type = 'BIL'"
            ElseIf sTransType = "OPR" Then
                Qry = Qry & " And Rfc_Type = 'OPR'"
            End If
            Qry = Qry & " order by RFD_DATE desc "

            _OleDbCommand.CommandText = Qry
            Using ProcedureDetailsDataReader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader()
                dt.Load(ProcedureDetailsDataReader)
            End Using
            Return dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    Public Function SaveProcedureApprovalStaus(ByVal ProcList As List(Of RefundRequestDto)) As Boolean
        ' Updates the approval fields of each listed request inside one transaction, using a local
        ' connection, command and transaction. A failure on any request rolls back all of them and
        ' rethrows in a wrapper, so the method returns True on success and never returns False.
        Dim _appSetting As New AppSettings
        Dim _sqlCon As New OleDb.OleDbConnection
        Dim _OleDbCommand As New OleDb.OleDbCommand
        Dim _oleDbTrans As OleDb.OleDbTransaction
        Dim bResult As Boolean = False
        Dim Qry As String = ""
        Dim dt As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            _oleDbTrans = _sqlCon.BeginTransaction
            _OleDbCommand.Transaction = _oleDbTrans
            For Each obj As RefundRequestDto In ProcList
                With obj
                    _OleDbCommand.Parameters.Clear()
                    Qry = " UPDATE ""REFUNDREQMAST"" SET RFC_APPROVED = ?,  "
                    _OleDbCommand.Parameters.AddWithValue("?", If(.approved, ""))
                    ' Approval 'Y' stamps SYSDATE, and any other value writes the empty literal to
                    ' RFD_APPRDATE. Both are literals in the text, so the markers for approved,
                    ' user code, pay mode and request serial keep their positions.
                    If (.approved = "Y") Then
                        Qry &= " RFD_APPRDATE =   SYSDATE , "
                    Else
                        Qry &= " RFD_APPRDATE =   '' , "
                    End If
                    Qry &= "RFC_APPRUSCODE= ?, "
                    _OleDbCommand.Parameters.AddWithValue("?", If(.UserCode, ""))
                    Qry &= "Rrc_Refmode = ? "
                    _OleDbCommand.Parameters.AddWithValue("?", If(.Paymode, ""))
                    Qry &= " WHERE ""RRC_SLNO"" = ?  "
                    _OleDbCommand.Parameters.AddWithValue("?", If(.rrcslno, ""))
                    _OleDbCommand.CommandText = Qry
                    bResult = _OleDbCommand.ExecuteNonQuery()
                End With
            Next
            _oleDbTrans.Commit()
            _sqlCon.Close()
            Return True
        Catch ex As Exception
            If _oleDbTrans IsNot Nothing Then _oleDbTrans.Rollback()
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    Public Function CancelRefundRequest(ByVal ProcList As List(Of RefundRequestDto)) As Object
        Dim _appSetting As New AppSettings
        ' Cancels requests, or only records the approver, for each listed request in one
        ' transaction on the class-level connection. Success returns True; any failure rolls back
        ' and returns Nothing, so callers should compare with Nothing rather than False.
        Dim Qry As String = ""
        Dim AllRecordReSLNo As New List(Of String)
        Dim ErrorMsg As String = ""
        Dim DtRefundDetl As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            _oleDbTrans = _sqlCon.BeginTransaction
            _OleDbCommand.Transaction = _oleDbTrans
            For Each obj As RefundRequestDto In ProcList
                With obj
                    _OleDbCommand.Parameters.Clear()
                    Qry = " UPDATE ""REFUNDREQMAST"" SET "
                    ' An empty RfcCancel leaves RFC_CANCEL as it is and sets only RFC_APPRUSCODE.
                    ' If RfcCancel is Nothing, reading Length throws and the whole batch is rolled
                    ' back.
                    If .RfcCancel.Length > 0 Then
                        Qry &= "  RFC_CANCEL = ?,"
                        _OleDbCommand.Parameters.AddWithValue("?", .RfcCancel)
                    End If
                    Qry &= "RFC_APPRUSCODE= ? "
                    _OleDbCommand.Parameters.AddWithValue("?", If(.UserCode, ""))
                    Qry &= " WHERE ""RRC_SLNO"" = ? AND  MH_CODE =?"
                    _OleDbCommand.Parameters.AddWithValue("?", If(.rrcslno, ""))
                    _OleDbCommand.Parameters.AddWithValue("?", If(.mhCode, ""))
                    _OleDbCommand.CommandText = Qry
                    _OleDbCommand.ExecuteNonQuery()
                    ' On cancellation with 'Y', the request's detail lines are read through a join
                    ' that also matches hospital and module serial. Each line then gets the same
                    ' flag, updated by its key of hospital, request serial, module serial and
                    ' module count.
                    If (.RfcCancel = "Y") Then

                        Qry = "SELECT * "
                        Qry &= " FROM REFUNDREQMAST, "
                        Qry &= "  REFUNDREQDETL "
                        Qry &= " WHERE REFUNDREQMAST.RRC_SLNO    =REFUNDREQDETL.RRC_SLNO "
                        Qry &= " AND REFUNDREQMAST.MH_CODE       =REFUNDREQDETL.MH_CODE "
                        Qry &= " AND REFUNDREQMAST.RFC_MODULESLNO=REFUNDREQDETL.RFC_MODULESLNO "
                        Qry &= " AND REFUNDREQDETL.RRC_SLNO      =?"
                        _OleDbCommand.CommandText = Qry
                        _OleDbCommand.Parameters.Clear()
                        _OleDbCommand.Parameters.AddWithValue("?", If(.rrcslno, ""))
                        Using CancelMasterBillDataReader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader()
                            DtRefundDetl.Load(CancelMasterBillDataReader)
                        End Using
                        If DtRefundDetl.Rows.Count > 0 Then
                            For i As Integer = 0 To DtRefundDetl.Rows.Count - 1
                                Qry = "UPDATE  REFUNDREQDETL SET"
                                Qry = Qry & " RFC_CANCEL=?"
                                Qry = Qry & " WHERE MH_CODE=? "
                                Qry = Qry & " AND RRC_SLNO=? "
                                Qry = Qry & " AND RFC_MODULESLNO=?"
                                Qry = Qry & " AND RFC_MODULECNT =?  "
                                _OleDbCommand.CommandText = Qry
                                _OleDbCommand.Parameters.Clear()
                                _OleDbCommand.Parameters.AddWithValue("?", .RfcCancel)
                                ' The hospital, module serial and module count come from the rows
                                ' just read, so the update changes exactly the detail lines the
                                ' join returned for this request.
                                _OleDbCommand.Parameters.AddWithValue("?", DtRefundDetl.Rows(i).Item("MH_CODE"))
                                _OleDbCommand.Parameters.AddWithValue("?", If(.rrcslno, ""))
                                _OleDbCommand.Parameters.AddWithValue("?", DtRefundDetl.Rows(i).Item("RFC_MODULESLNO"))
                                _OleDbCommand.Parameters.AddWithValue("?", DtRefundDetl.Rows(i).Item("RFC_MODULECNT"))
                                _OleDbCommand.ExecuteNonQuery()
                            Next
                        End If
                    End If
                End With
            Next
            _oleDbTrans.Commit()
            _sqlCon.Close()
            Return True
        Catch ex As Exception
            If _oleDbTrans IsNot Nothing Then _oleDbTrans.Rollback()
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    Public Function GetPendingAdvanceRefund(Optional ByVal filter As String = "") As DataTable

        Dim _appSetting As New AppSettings
        Dim _sqlCon As New OleDb.OleDbConnection
        Dim _OleDbCommand As New OleDb.OleDbCommand

        ' Lists open, uncancelled refund requests of type 'ADV' with their OP advance number and
        ' date, patient, outlet and requesting user. The optional filter is raw SQL appended after
        ' AND.
        Dim str As String = ""
        Dim dt As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            str = " SELECT REFUNDREQMAST.OU_CODE , "
            str = str & "  REFUNDREQMAST.RRC_SLNO, "
            ' RFD_DATE is returned twice: as dd/MM/yyyy text for display, and raw as ReqDate. The
            ' ORDER BY uses ReqDate, so rows sort by actual date rather than by the text.
            str = str & "  TO_CHAR( REFUNDREQMAST.RFD_DATE , 'dd/MM/yyyy') RFD_DATE, REFUNDREQMAST.RFD_DATE ReqDate,"
            str = str & "  REFUNDREQMAST.PT_NO, "
            str = str & "  REFUNDREQMAST.IP_NO , "
            str = str & "  REFUNDREQMAST.US_CODE, "
            str = str & "  REFUNDREQMAST.RFC_REMARKS, "
            str = str & "  salutation.SAC_ALIAS "
            str = str & "  || ' ' "
            str = str & "  ||PATIENT.PTC_PTNAME PTC_PTNAME, "
            str = str & "  REFUNDREQMAST.RFC_CANCEL, "
            str = str & "  REFUNDREQMAST.RFC_CLOSE, "
            str = str & "  REFUNDREQMAST.RFC_TYPE, "
            str = str & "  initcap(outlet.OUC_DESC) OUC_DESC, "
            str = str & "   patient.PTC_PATIENTIMAGENAME as PtPhoto, "
            str = str & "   OPADVANCE.AR_NO  , OPADVANCE.ARD_DATE ,REFUNDREQMAST.RFC_MODULESLNO,REFUNDREQMAST.MH_CODE , "
            str = str & " users.usc_name,NVL(REFUNDREQMAST.RFC_APPROVED,'N') RFC_APPROVED,  "
            str = str & " CASE "
            str = str & "WHEN RFC_REFPAYMODE ='O' "
            str = str & "THEN 'OP-Credit' "
            str = str & " WHEN RFC_REFPAYMODE ='C' "
            str = str & " THEN 'Cash' "
            str = str & " WHEN RFC_REFPAYMODE ='R' "
            str = str & "THEN 'Credit' "
            str = str & " WHEN RFC_REFPAYMODE ='M' "
            str = str & " THEN 'Complimentary' "
            str = str & "WHEN RFC_REFPAYMODE ='I' "
            str = str & " THEN 'InPatient' "
            str = str & " END REFPAYMODE "
            str = str & "FROM REFUNDREQMAST , OPADVANCE , "
            str = str & "  SALUTATION, "
            str = str & "  PATIENT, "
            str = str & "  OUTLET, "
            str = str & "  IPADMISS , USERS "
            ' NVL(...) <> 'Y' treats null cancel and close flags as open, so those requests are
            ' listed.
            str = str & "WHERE NVL( REFUNDREQMAST.RFC_CANCEL , 'N' ) <> 'Y' "
            str = str & "AND NVL( REFUNDREQMAST.RFC_CLOSE , 'N')     <> 'Y' "
            str = str & "AND REFUNDREQMAST.RRC_SLNO                  IS NOT NULL "
            str = str & "AND REFUNDREQMAST.ip_NO                      =ipadmiss.ip_no(+) "
            str = str & "AND REFUNDREQMAST.pt_no                      =patient.pt_no(+) "
            str = str & "AND REFUNDREQMAST.ou_code                    =outlet.ou_code(+) "
            str = str & "AND patient.sa_code                          =salutation.sa_code(+) "
            str = str & " AND REFUNDREQMAST.RFC_MODULESLNO(+) =  OPADVANCE.AR_SLNO "
            str = str & " AND REFUNDREQMAST.RFC_TYPE = 'ADV'   "
            ' The join to USERS has no (+), so a request is listed only when its requesting user
            ' exists.
            str = str & " AND REFUNDREQMAST.US_CODE = USERS.US_CODE "
            'To Add the Filter Conditions
            If filter.Length > 0 Then
                str = str & " AND " & filter
            End If
            str = str & " ORDER BY ReqDate DESC "
            _OleDbCommand.CommandText = str
            Using PendingAdvanceRefundDataReader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader()
                dt.Load(PendingAdvanceRefundDataReader)
            End Using
            Return dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function


End Class
