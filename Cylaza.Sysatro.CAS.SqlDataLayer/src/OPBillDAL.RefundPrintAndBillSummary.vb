' Data-access methods that each open a fresh OleDb connection, build one Oracle SELECT by string
' concatenation, bind values to positional "?" placeholders, and load the reader into a new
' DataTable for printing or listing outpatient bills, refunds and category summaries. OleDb
' matches parameters to placeholders purely by the order they are added, so every method appends
' each AddWithValue call at the point where its "?" enters the text. On any exception, each method
' logs through AppSettings.SaveTextToFile and returns Nothing instead of throwing.
' AddSlnoListParameters is the shared helper that turns a comma-separated serial list into bound
' IN-list placeholders.
Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class OPBillDAL

    ''' <summary>
    ''' Returns every non-cancelled line of one bill, followed by every non-cancelled line of
    ''' refunds raised against that bill, in one table, so a print layout can show both with the
    ''' billtype column ("Bill" or "Refund") telling them apart.
    ''' </summary>
    Public Function PrintRefundBalncItem(ByVal bmcslno As String) As DataTable
        Dim settings As New AppSettings
        Dim mCommandStr As String = ""
        Dim DbConnection As OleDbConnection
        Dim mCommand As OleDbCommand
        Dim datatable As DataTable
        ' Command and connection are created outside the Try so that the Finally block can always
        ' dispose them, whether the query succeeds or fails.
        mCommand = New OleDbCommand
        DbConnection = New OleDbConnection
        datatable = New DataTable
        Try
            DbConnection.ConnectionString = settings.GetConnectionString
            DbConnection.Open()
            mCommand.Connection = DbConnection

            ' The literal billtype column is the only value that distinguishes bill rows from
            ' refund rows after the UNION ALL.
            mCommandStr = " select 'Bill'billtype,billmast.BM_NO, "
            mCommandStr = mCommandStr & "billmast.bmd_date,billmast.BMC_CACR, "
            mCommandStr = mCommandStr & "TO_CHAR(billmast.bmd_date,'dd-Mon-yyyy HH12:MI pm')billdate, "
            mCommandStr = mCommandStr & "f_con_ptno(billmast.PT_NO)PT_NO, "
            mCommandStr = mCommandStr & "initcap(salutation.sac_alias)||' '||initcap(billmast.PTC_NAME)PTC_NAME,  "
            mCommandStr = mCommandStr & "billmast.PTN_YEARAGE,billmast.PTN_MONTHAGE,billmast.PTN_DAYAGE,billmast.PTC_SEX, "
            mCommandStr = mCommandStr & "initcap(PDC_DESC) PDC_DESC,  "
            mCommandStr = mCommandStr & "PDN_QTY,billdetl.PDN_RATE,  "
            mCommandStr = mCommandStr & "(PDN_QTY  * billdetl.PDN_RATE)  BDN_AMOUNT, "
            ' Line discount is recomputed from the master discount percentage, not read from the
            ' line; for example, quantity 2 at rate 150 with bmn_disper 10 gives 2 * 150 * 10 /
            ' 100 = 30.
            mCommandStr = mCommandStr & "((PDN_QTY) * billdetl.PDN_RATE * bmn_disper / 100) BMN_DISAMT, "
            mCommandStr = mCommandStr & "BILLMAST.DO_CODE ,BILLMAST.BD_NO ,BILLMAST.US_CODE, "
            ' The bed number is shown only when the bill has an ip_no; a null ip_no (mapped to
            ' 'N') yields an empty value.
            mCommandStr = mCommandStr & "decode(nvl(billmast.ip_no,'N'),'N','',bed.bdc_no) bdc_no, "
            mCommandStr = mCommandStr & "billmast.ip_no, "
            mCommandStr = mCommandStr & "BILLMAST.SC_CODE, "
            mCommandStr = mCommandStr & "billdetl.rpn_copaymentper , "
            mCommandStr = mCommandStr & "billdetl.RPN_COPAYMENT, "
            mCommandStr = mCommandStr & "billdetl.RPC_SCHEME, "
            mCommandStr = mCommandStr & "billmast.RPN_TOTCOPAYMENT, "
            mCommandStr = mCommandStr & "billmast.BMN_TOTDEDUCT, "
            mCommandStr = mCommandStr & "billmast.RPN_PTPAYABLE, "
            mCommandStr = mCommandStr & "billmast.BMN_ADVAMOUNT, "
            mCommandStr = mCommandStr & "billdetl.BMN_NETAMT, "
            mCommandStr = mCommandStr & "BDN_REFUNDAMT, "
            mCommandStr = mCommandStr & "BMN_GROAMT, "
            mCommandStr = mCommandStr & "billdetl.BMN_DEDUCTPER, "
            mCommandStr = mCommandStr & "billdetl.BMN_DEDUCT, "
            mCommandStr = mCommandStr & "billmast.bmn_credit, "
            mCommandStr = mCommandStr & "cu_code, "
            mCommandStr = mCommandStr & "initcap(DOC_NAME)doc_name, "
            mCommandStr = mCommandStr & "initcap(department.dpc_desc)dpc_desc, "
            mCommandStr = mCommandStr & "initcap(users.usc_name)usc_name, "
            mCommandStr = mCommandStr & "initcap(billcounter.bcc_desc)bcc_Desc, "
            mCommandStr = mCommandStr & "initcap(blcounter.cnc_desc)cnc_desc,initcap(pattype.ptc_desc)ptc_desc,BMC_MOBILENO,BMC_LOADD2,BMC_LOADD1, "
            mCommandStr = mCommandStr & "BMC_CARDNO,BMC_CHQNO,BMN_CARD,BMN_CHEQUE,BMN_CASH "
            ' Old-style comma joins: every table in this list must find a matching row through the
            ' WHERE conditions below, or the bill line drops out of the result.
            mCommandStr = mCommandStr & "from  billmast, billdetl, salutation,bed,doctor,prodescription, "
            mCommandStr = mCommandStr & "speciality,department,users,billcounter,blcounter,pattype "
            mCommandStr = mCommandStr & "where billmast.bmc_slno=billdetl.bmc_slno and "
            mCommandStr = mCommandStr & "billmast.sa_code=salutation.sa_code and "
            mCommandStr = mCommandStr & "doctor.SP_CODE=speciality.SP_CODE and "
            mCommandStr = mCommandStr & "billcounter.OU_CODE=billmast.OU_CODE and "
            mCommandStr = mCommandStr & "users.US_CODE=billmast.US_CODE and "
            ' The (+) makes bed an outer join, so bills with no matching bed code still return
            ' rows, with bed columns null.
            mCommandStr = mCommandStr & "bed.bd_code(+) = BILLMAST.BD_NO and "
            mCommandStr = mCommandStr & "blcounter.CN_CODE=BILLMAST.CN_CODE and "
            mCommandStr = mCommandStr & "speciality.DP_CODE=department.DP_CODE and "
            mCommandStr = mCommandStr & "billmast.do_code=doctor.do_code and "
            mCommandStr = mCommandStr & "billmast.bmc_ptcode = pattype.pt_code and "
            mCommandStr = mCommandStr & "billdetl.pd_code = prodescription.pd_code and  "
            ' This placeholder is the first of two; both are bound to the same serial because the
            ' refund branch below filters on the same bill serial.
            mCommandStr = mCommandStr & "billmast.bmc_slno = ? and "
            mCommand.Parameters.AddWithValue("?", If(bmcslno, ""))
            ' A null cancel flag is treated as 'N', so only lines explicitly marked 'C' are
            ' excluded.
            mCommandStr = mCommandStr & "nvl(billdetl.bmc_cancel,'N') <> 'C' "

            ' UNION ALL keeps duplicates and takes its column names from the first SELECT, so
            ' refund rows surface under the bill branch's names (BM_NO holds RF_NO, bmd_date holds
            ' the refund date, BDN_AMOUNT holds the refund amount, and so on). Both branches must
            ' keep the same column count and compatible types in the same order.
            mCommandStr = mCommandStr & "UNION ALL "

            ' The refund branch starts here; each column lines up by position with the bill branch
            ' above.
            mCommandStr = mCommandStr & "select  'Refund'billtype ,REFUNDBILLMAST.RF_NO, "
            mCommandStr = mCommandStr & "REFUNDBILLMAST.rfd_date refunddate,RFC_CACR, "
            ' billdate still comes from the original bill, while the second column carries the
            ' refund date, so a refund row shows both.
            mCommandStr = mCommandStr & "TO_CHAR(billmast.bmd_date,'dd-Mon-yyyy HH12:MI pm')billdate, "
            mCommandStr = mCommandStr & "f_con_ptno(billmast.PT_NO)PT_NO, "
            mCommandStr = mCommandStr & "initcap(salutation.sac_alias)||' '||initcap(billmast.PTC_NAME)PTC_NAME,  "
            mCommandStr = mCommandStr & "billmast.PTN_YEARAGE,billmast.PTN_MONTHAGE,billmast.PTN_DAYAGE,billmast.PTC_SEX, "
            mCommandStr = mCommandStr & "initcap(PDC_DESC) PDC_DESC,  "
            mCommandStr = mCommandStr & "RFN_QTY,REFUNDBILLDETL.PDN_RATE, "
            mCommandStr = mCommandStr & "(rfN_QTY * REFUNDBILLDETL.PDN_RATE) rfN_AMOUNT, "
            mCommandStr = mCommandStr & "REFUNDBILLDETL.RFN_DISAMT , "
            mCommandStr = mCommandStr & "BILLMAST.DO_CODE ,BILLMAST.BD_NO ,BILLMAST.US_CODE, "
            mCommandStr = mCommandStr & "decode(nvl(billmast.ip_no,'N'),'N','',bed.bdc_no) bdc_no, "
            mCommandStr = mCommandStr & "billmast.ip_no, "
            mCommandStr = mCommandStr & "BILLMAST.SC_CODE, "
            ' Columns that exist only on bills are padded with constant 0.00 or empty-string
            ' values to keep the two branches the same width.
            mCommandStr = mCommandStr & "0.00 rpn_copaymentper , "
            mCommandStr = mCommandStr & "REFUNDBILLDETL.RPN_RTCOPAYMENT, "
            mCommandStr = mCommandStr & "REFUNDBILLDETL.RPC_SCHEME, "
            mCommandStr = mCommandStr & "REFUNDBILLMAST.RPN_RTTOTCOPAYMENT, "
            mCommandStr = mCommandStr & "REFUNDBILLMAST.RPN_RTTOTDEDUCT, "
            mCommandStr = mCommandStr & "RPN_RTPTPAYABLE, "
            mCommandStr = mCommandStr & "0.00 BMN_ADVAMOUNT, "
            mCommandStr = mCommandStr & "REFUNDBILLDETL.RFN_netAMT, "
            mCommandStr = mCommandStr & "0.00 BDN_REFUNDAMT, "
            mCommandStr = mCommandStr & "REFUNDBILLMAST.RFN_GROAMT, "
            mCommandStr = mCommandStr & "0.00 BMN_DEDUCTPER, "
            mCommandStr = mCommandStr & "0.00 BMN_DEDUCT, "
            mCommandStr = mCommandStr & "refundbillmast.bmn_rtcredit, "
            mCommandStr = mCommandStr & "cu_code, "
            mCommandStr = mCommandStr & "initcap(DOC_NAME)doc_name, "
            mCommandStr = mCommandStr & "initcap(department.dpc_desc)dpc_desc, "
            mCommandStr = mCommandStr & "initcap(users.usc_name)usc_name, "
            mCommandStr = mCommandStr & "initcap(billcounter.bcc_desc)bcc_Desc, "
            mCommandStr = mCommandStr & "initcap(blcounter.cnc_desc)cnc_desc,initcap(pattype.ptc_desc)ptc_desc,BMC_MOBILENO,BMC_LOADD2,BMC_LOADD1, "
            ' Payment-mode details (card, cheque, cash) are blanked for refund rows, so any totals
            ' over these columns count bill payments only.
            mCommandStr = mCommandStr & "'' BMC_CARDNO,'' BMC_CHQNO,0.00 BMN_CARD,0.00 BMN_CHEQUE,0.00 BMN_CASH "
            mCommandStr = mCommandStr & "from  REFUNDBILLMAST , REFUNDBILLDETL,billmast, salutation,bed,doctor,prodescription, "
            mCommandStr = mCommandStr & "speciality,department,users,billcounter,blcounter,pattype "
            ' Refund rows are tied back to the original bill through bmc_slno, and patient,
            ' doctor, bed and bill counter come from that bill.
            mCommandStr = mCommandStr & "WHERE refundbillmast.rfc_slno=refundbilldetl.rfc_slno and "
            mCommandStr = mCommandStr & "refundbillmast.OU_CODE = BILLCOUNTER.OU_CODE AND  "
            mCommandStr = mCommandStr & "refundbillmast.bmc_slno=billmast.bmc_slno and "
            mCommandStr = mCommandStr & "billmast.SA_CODE =SALUTATION.SA_CODE AND "
            mCommandStr = mCommandStr & "refundbilldetl.PD_CODE =PRODESCRIPTION.PD_CODE  AND "
            mCommandStr = mCommandStr & "doctor.SP_CODE=speciality.SP_CODE and "
            mCommandStr = mCommandStr & "BILLCOUNTER.OU_CODE=billmast.OU_CODE and "
            ' Unlike the bill branch, the user, counter and patient type here come from the refund
            ' master, so they describe who and where the refund was made.
            mCommandStr = mCommandStr & "users.US_CODE=REFUNDBILLMAST.US_CODE and "
            mCommandStr = mCommandStr & "bed.bd_code(+) = BILLMAST.BD_NO and "
            mCommandStr = mCommandStr & "blcounter.CN_CODE=REFUNDBILLMAST.CN_CODE and "
            mCommandStr = mCommandStr & "speciality.DP_CODE=department.DP_CODE and "
            mCommandStr = mCommandStr & "billmast.do_code=doctor.do_code and "
            mCommandStr = mCommandStr & "refundbillmast.rfc_ptcode =pattype.pt_code and "
            mCommandStr = mCommandStr & "refundbillmast.bmc_SLNO=? and "
            ' Second positional parameter, matching the second "?" just appended; the order of
            ' these two AddWithValue calls must follow the order of the placeholders.
            mCommand.Parameters.AddWithValue("?", If(bmcslno, ""))
            mCommandStr = mCommandStr & "nvl(refundbilldetl.rfc_cancel,'N') <> 'C' "

            mCommand.CommandText = mCommandStr
            ' DataTable.Load consumes the whole reader; the Using block closes the reader before
            ' the Finally disposes the connection.
            Using mySqlDataReader As OleDbDataReader = mCommand.ExecuteReader
                datatable.Load(mySqlDataReader)
            End Using
            Return datatable
        Catch ex As Exception
            ' Logs the method name, exception message and the current request's raw URL, which
            ' requires this to run inside an HTTP request; the caller then receives Nothing and
            ' must treat that differently from an empty table.
            settings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            mCommand.Dispose()
            DbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Builds a consolidated per-category summary across three sources: outpatient receipts, lab
    ''' bill lines and pharmacy bill lines, each selected by its own comma-separated list of serial
    ''' numbers. Each inner branch fills only its own source column (OpReciept, Lab or pharm) and
    ''' puts 0 in the others, and the outer query sums the branches by category, so a category
    ''' appearing in several sources ends up as one row.
    ''' </summary>
    Public Function GetSingleconsoledetail(ByVal receiptslno As String, ByVal labslno As String, ByVal pharmslno As String) As DataTable
        Dim settings As New AppSettings
        Dim mCommandStr As String = ""
        Dim DbConnection As OleDbConnection
        Dim mCommand As New OleDbCommand
        Dim datatable As DataTable
        DbConnection = New OleDbConnection
        datatable = New DataTable
        Try
            DbConnection.ConnectionString = settings.GetConnectionString
            DbConnection.Open()
            mCommand.Connection = DbConnection
            ' Outer query: after the inner UNION, one category can have up to three rows (one per
            ' source); summing every amount column per PC_CODE and PCC_DESC merges them into a
            ' single row.
            mCommandStr = "  SELECT PC_CODE, "
            mCommandStr = mCommandStr & "         PCC_DESC, "
            mCommandStr = mCommandStr & "         SUM (OpReciept) OpReciept, "
            mCommandStr = mCommandStr & "         SUM (Lab) Lab, "
            mCommandStr = mCommandStr & "         SUM (pharm) pharm, "
            mCommandStr = mCommandStr & "         SUM (gross) gross, "
            mCommandStr = mCommandStr & "         SUM (DISAMT) DISAMT, "
            mCommandStr = mCommandStr & "         SUM (REFUND) REFUND, "
            mCommandStr = mCommandStr & "         SUM (net) net, "
            mCommandStr = mCommandStr & "         SUM (DEDUCT) DEDUCT, "
            mCommandStr = mCommandStr & "         SUM (COPAYMENT) COPAYMENT "
            ' Receipt branch: receipt lines are mapped to a category through prodescription and
            ' progroup, and their gross amount counts both as OpReciept and as gross.
            mCommandStr = mCommandStr & "    FROM (  SELECT PROCATEGORY.PC_CODE PC_CODE, "
            mCommandStr = mCommandStr & "                   PROCATEGORY.PCC_DESC PCC_DESC, "
            mCommandStr = mCommandStr & "                   SUM (RECEIPTDETL.RPN_GROAMT) OpReciept, "
            mCommandStr = mCommandStr & "                   SUM (0) Lab, "
            mCommandStr = mCommandStr & "                   SUM (0) pharm, "
            mCommandStr = mCommandStr & "                   SUM (RECEIPTDETL.RPN_GROAMT) gross, "
            mCommandStr = mCommandStr & "                   SUM (RECEIPTDETL.RPN_DISAMT) DISAMT, "
            mCommandStr = mCommandStr & "                   SUM (NVL (RECEIPTDETL.RPN_OPREFUND, 0)) REFUND, "
            ' Net is gross minus the sum of discount and refund, with null refunds counted as 0;
            ' for example, gross 1000, discount 100 and refund 50 give 1000 - (100 + 50) = 850.
            mCommandStr = mCommandStr & "                   (SUM (RECEIPTDETL.RPN_GROAMT) "
            mCommandStr = mCommandStr & "                    - (SUM (RECEIPTDETL.RPN_DISAMT) "
            mCommandStr = mCommandStr & "                       + SUM (NVL (RECEIPTDETL.RPN_OPREFUND, 0)))) "
            mCommandStr = mCommandStr & "                      net, "
            mCommandStr = mCommandStr & "                   SUM (NVL (RECEIPTDETL.RPN_DEDUCT, 0)) DEDUCT, "
            mCommandStr = mCommandStr & "                   SUM (NVL (RECEIPTDETL.RPN_COPAYMENT, 0)) COPAYMENT "
            mCommandStr = mCommandStr & "              FROM RECEIPTDETL, "
            mCommandStr = mCommandStr & "                   prodescription, "
            mCommandStr = mCommandStr & "                   progroup, "
            mCommandStr = mCommandStr & "                   procategory "
            mCommandStr = mCommandStr & "             WHERE (    RECEIPTDETL.pd_code = prodescription.pd_code "
            mCommandStr = mCommandStr & "                    AND prodescription.pg_code = progroup.pg_code "
            mCommandStr = mCommandStr & "                    AND PROGROUP.PC_CODE = PROCATEGORY.PC_CODE "
            ' The receipt serial list is expanded into one bound "?" per entry; these are the
            ' first parameters on the command, so this call must run before the lab and pharmacy
            ' lists are added.
            mCommandStr = mCommandStr & "                    AND RECEIPTDETL.RPC_SLNO IN (" & AddSlnoListParameters(mCommand, receiptslno) & ")) "
            mCommandStr = mCommandStr & "          GROUP BY PROCATEGORY.PCC_DESC, "
            mCommandStr = mCommandStr & "                   PROCATEGORY.PC_CODE "
            ' Lab branch: gross is rate times quantity per bill line, and it counts both as Lab
            ' and as gross.
            mCommandStr = mCommandStr & "          UNION "
            mCommandStr = mCommandStr & "            SELECT PROCATEGORY.PC_CODE PC_CODE, "
            mCommandStr = mCommandStr & "                   PROCATEGORY.PCC_DESC PCC_DESC, "
            mCommandStr = mCommandStr & "                   SUM (0) OpReciept, "
            mCommandStr = mCommandStr & "                   SUM (BILLDETL.PDN_RATE * BILLDETL.PDN_QTY) Lab, "
            mCommandStr = mCommandStr & "                   SUM (0) pharm, "
            mCommandStr = mCommandStr & "                   SUM (BILLDETL.PDN_RATE * BILLDETL.PDN_QTY) gross, "
            mCommandStr = mCommandStr & "                   SUM (billdetl.BMN_DISAMT) DISAMT, "
            mCommandStr = mCommandStr & "                   SUM (NVL (BDN_REFUNDAMT, 0)) REFUND, "
            mCommandStr = mCommandStr & "                   (SUM (BILLDETL.PDN_RATE * BILLDETL.PDN_QTY) "
            mCommandStr = mCommandStr & "                    - (SUM (billdetl.BMN_DISAMT) + SUM (NVL (BDN_REFUNDAMT, 0)))) "
            mCommandStr = mCommandStr & "                      net, "
            mCommandStr = mCommandStr & "                   SUM (NVL (BILLDETL.BMN_DEDUCT, 0)) DEDUCT, "
            mCommandStr = mCommandStr & "                   SUM (NVL (BILLDETL.RPN_COPAYMENT, 0)) COPAYMENT "
            mCommandStr = mCommandStr & "              FROM billdetl, "
            mCommandStr = mCommandStr & "                   prodescription, "
            mCommandStr = mCommandStr & "                   progroup, "
            mCommandStr = mCommandStr & "                   procategory "
            mCommandStr = mCommandStr & "             WHERE     billdetl.pd_code = prodescription.pd_code "
            mCommandStr = mCommandStr & "                   AND prodescription.pg_code = progroup.PG_CODE "
            mCommandStr = mCommandStr & "                   AND PROGROUP.PC_CODE = PROCATEGORY.PC_CODE "
            ' Lab serial placeholders are added second, matching their position in the text after
            ' the receipt list.
            mCommandStr = mCommandStr & "                   AND billdetl.BMC_SLNO IN (" & AddSlnoListParameters(mCommand, labslno) & ") "
            mCommandStr = mCommandStr & "          GROUP BY PROCATEGORY.PCC_DESC, "
            mCommandStr = mCommandStr & "                   PROCATEGORY.PC_CODE "
            mCommandStr = mCommandStr & "          UNION "
            ' Pharmacy branch: every pharmacy line is assigned to a single category (the one
            ' configured for the current hospital) instead of being looked up per item.
            mCommandStr = mCommandStr & "            SELECT PROCATEGORY.PC_CODE PC_CODE, "
            mCommandStr = mCommandStr & "                   PROCATEGORY.PCC_DESC PCC_DESC, "
            mCommandStr = mCommandStr & "                   SUM (0) OpReciept, "
            mCommandStr = mCommandStr & "                   SUM (0) Lab, "
            mCommandStr = mCommandStr & "                   SUM ( "
            mCommandStr = mCommandStr & "                      BDN_QTY "
            ' Unit price depends on itc_mrptype: 'N' uses the MRP as is, 'B' divides it by pack
            ' and then by strip, and any other value divides it by strip only. For example, MRP
            ' 120 with pack 10 and strip 2 gives 6 per unit under 'B', so a quantity of 5
            ' contributes 30.
            mCommandStr = mCommandStr & "                      * DECODE ( "
            mCommandStr = mCommandStr & "                           pbilldetl.itc_mrptype, "
            mCommandStr = mCommandStr & "                           'N', pbilldetl.itn_mrp, "
            mCommandStr = mCommandStr & "                           'B',   pbilldetl.itn_mrp "
            mCommandStr = mCommandStr & "                                / pbilldetl.itn_pack "
            mCommandStr = mCommandStr & "                                / pbilldetl.itn_strip, "
            mCommandStr = mCommandStr & "                           pbilldetl.itn_mrp / pbilldetl.itn_strip)) "
            mCommandStr = mCommandStr & "                      pharm, "
            mCommandStr = mCommandStr & "                   SUM ( "
            mCommandStr = mCommandStr & "                      BDN_QTY "
            mCommandStr = mCommandStr & "                      * DECODE ( "
            mCommandStr = mCommandStr & "                           pbilldetl.itc_mrptype, "
            mCommandStr = mCommandStr & "                           'N', pbilldetl.itn_mrp, "
            mCommandStr = mCommandStr & "                           'B',   pbilldetl.itn_mrp "
            mCommandStr = mCommandStr & "                                / pbilldetl.itn_pack "
            mCommandStr = mCommandStr & "                                / pbilldetl.itn_strip, "
            mCommandStr = mCommandStr & "                           pbilldetl.itn_mrp / pbilldetl.itn_strip)) "
            mCommandStr = mCommandStr & "                      gross, "
            mCommandStr = mCommandStr & "                   SUM (PBILLDETL.BMN_DISAMT) DISAMT, "
            mCommandStr = mCommandStr & "                   SUM (NVL (PBILLDETL.BDN_REFUNDOP, 0)) REFUND, "
            ' The same priced-quantity expression is repeated for pharm, gross and net; a change
            ' to the pricing rule has to be made in all three places.
            mCommandStr = mCommandStr & "                   (SUM ( "
            mCommandStr = mCommandStr & "                       BDN_QTY "
            mCommandStr = mCommandStr & "                       * DECODE ( "
            mCommandStr = mCommandStr & "                            pbilldetl.itc_mrptype, "
            mCommandStr = mCommandStr & "                            'N', pbilldetl.itn_mrp, "
            mCommandStr = mCommandStr & "                            'B',   pbilldetl.itn_mrp "
            mCommandStr = mCommandStr & "                                 / pbilldetl.itn_pack "
            mCommandStr = mCommandStr & "                                 / pbilldetl.itn_strip, "
            mCommandStr = mCommandStr & "                            pbilldetl.itn_mrp / pbilldetl.itn_strip)) "
            mCommandStr = mCommandStr & "                    - (SUM (PBILLDETL.BMN_DISAMT) "
            mCommandStr = mCommandStr & "                       + SUM (NVL (PBILLDETL.BDN_REFUNDOP, 0)))) "
            mCommandStr = mCommandStr & "                      net, "
            ' Pharmacy lines contribute no deduction, so DEDUCT in the result comes only from
            ' receipts and lab bills.
            mCommandStr = mCommandStr & "                   SUM (0) DEDUCT, "
            mCommandStr = mCommandStr & "                   SUM (NVL (PBILLDETL.RPN_COPAYMENT, 0)) COPAYMENT "
            ' meddesc takes part only through the join on it_code, which limits the pharmacy lines
            ' to items present there.
            mCommandStr = mCommandStr & "              FROM pbilldetl, meddesc, procategory "
            mCommandStr = mCommandStr & "             WHERE     pbilldetl.it_code = meddesc.it_code "
            ' The scalar subquery must return exactly one OPC_MEDCCODE for the hospital code; if
            ' it returns more than one row, Oracle raises an error, which is caught, so the method
            ' returns Nothing.
            mCommandStr = mCommandStr & "                   AND PROCATEGORY.PC_CODE = (SELECT OPC_MEDCCODE FROM VW_OPPARAM where MH_CODE=?) "
            ' The hospital code is read from the HoCode session value. This parameter is added
            ' after the receipt and lab lists and before the pharmacy list, because that is where
            ' its "?" falls in the text.
            mCommand.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("HoCode")))
            ' Pharmacy serial placeholders are added last, matching their position as the final
            ' "?" group in the statement.
            mCommandStr = mCommandStr & "                   AND pbilldetl.BMC_SLNO IN (" & AddSlnoListParameters(mCommand, pharmslno) & ") "
            mCommandStr = mCommandStr & "          GROUP BY PROCATEGORY.PCC_DESC, "
            mCommandStr = mCommandStr & "                   PROCATEGORY.PC_CODE) "

            ' Rows are sorted alphabetically by category description for display.
            mCommandStr = mCommandStr & "GROUP BY PC_CODE, PCC_DESC "
            mCommandStr = mCommandStr & "ORDER BY PCC_DESC ASC "

            mCommand.CommandText = mCommandStr
            Using mySqlDataReader As OleDbDataReader = mCommand.ExecuteReader
                datatable.Load(mySqlDataReader)
            End Using
            Return datatable
        Catch ex As Exception
            settings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            mCommand.Dispose()
            DbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Converts a comma-separated list of serial numbers into bound parameters and returns the
    ''' matching placeholder text for an IN clause. For example, "'A1', 'B''2'" adds two parameters,
    ''' A1 and B'2, and returns "?,?". A null or empty list adds one empty-string parameter and
    ''' returns "?", so the IN clause always has at least one element.
    ''' </summary>
    Private Shared Function AddSlnoListParameters(ByVal command As OleDbCommand, ByVal values As String) As String
        Dim placeholders As New System.Collections.Generic.List(Of String)
        ' Splitting on commas alone means a comma inside a quoted value would be split into two
        ' entries.
        For Each item As String In If(values, "").Split(","c)
            Dim value As String = item.Trim()
            ' A value wrapped in single quotes, as in a pre-quoted SQL list, has the quotes
            ' stripped and doubled quotes reduced to one, so the bound value is the raw serial. A
            ' lone "'" (length 1) is left unchanged.
            If value.Length >= 2 AndAlso value.StartsWith("'") AndAlso value.EndsWith("'") Then
                value = value.Substring(1, value.Length - 2).Replace("''", "'")
            End If
            ' Parameters are appended to the shared command in list order, so the caller must
            ' invoke this at the exact point where the placeholders enter the SQL text.
            command.Parameters.AddWithValue("?", value)
            placeholders.Add("?")
        Next
        Return String.Join(",", placeholders.ToArray())
    End Function

    ''' <summary>
    ''' Returns the category lines of one consolidated outpatient bill, with the bill master's
    ''' totals repeated on every line so a print layout can read header totals from any row.
    ''' </summary>
    Public Function GetLoadbillsummary(ByVal opcslno As String) As DataTable
        Dim settings As New AppSettings
        Dim mCommandStr As String = ""
        Dim DbConnection As OleDbConnection
        Dim mCommand As New OleDbCommand
        Dim datatable As DataTable
        DbConnection = New OleDbConnection
        datatable = New DataTable
        Try
            DbConnection.ConnectionString = settings.GetConnectionString
            DbConnection.Open()
            mCommand.Connection = DbConnection
            ' rownum provides a running line number that is returned as slno and used for
            ' ordering.
            mCommandStr = " select rownum slno,  procategory.PC_CODE , "
            ' The gross for each line is the sum of its receipt, surgery, billing and pharmacy
            ' component columns.
            mCommandStr = mCommandStr & "                   PROCATEGORY.PCC_DESC , (sum(OPBILLDETL.OPDN_OPRECIPT)+sum(OPBILLDETL.OPDN_SURGERY)+sum(OPBILLDETL.OPDN_BILLING )+sum( OPBILLDETL.OPDN_PHARMACY)) gross, "
            mCommandStr = mCommandStr & "                 OPBILLDETL.OPDN_DISCOUNT ,OPBILLDETL.OPDN_REFUND ,OPBILLDETL.RPN_PTPAYABLE net, "
            mCommandStr = mCommandStr & "                   OPBILLDETL.RPN_DEDUCT ,OPBILLDETL.RPN_COPAYMENT ,OPBILLDETL.RPN_NOTINSURED ,OPBILLDETL.OPC_CACR , "
            ' Master totals are selected on each detail row and must also appear in the GROUP BY
            ' below, because they are not aggregated.
            mCommandStr = mCommandStr & "                   OPBILLMAST.OPN_GROSS,OPBILLMAST.OPN_DISCOUNT ,OPBILLMAST.OPN_REFUND ,OPBILLMAST.OPN_NETAMT ,OPBILLMAST.OPN_CREDIT, "
            mCommandStr = mCommandStr & "                   OPBILLMAST.RPN_PTPAYABLE,OPBILLMAST.RPN_TOTCOPAYMENT,OPBILLMAST.RPN_TOTDEDUCT  "
            mCommandStr = mCommandStr & " from OPBILLDETL,procategory ,opbillmast where  "
            mCommandStr = mCommandStr & " PROCATEGORY.PC_CODE =OPBILLDETL.PC_CODE  and "
            mCommandStr = mCommandStr & " OPBILLMAST.OPC_SLNO =OPBILLDETL.OPC_SLNO  and "
            ' Single bound parameter, the consolidated bill serial; a null argument is bound as an
            ' empty string.
            mCommandStr = mCommandStr & " OPBILLDETL.OPC_SLNO =? "
            mCommand.Parameters.AddWithValue("?", If(opcslno, ""))
            ' Because rownum is part of the GROUP BY, each joined detail row stays in a group of
            ' its own, so the sums in gross cover one row each and slno still numbers every line.
            mCommandStr = mCommandStr & " group by  rownum,procategory.PC_CODE ,PCC_DESC , OPBILLDETL.OPDN_DISCOUNT ,OPBILLDETL.OPDN_REFUND ,OPBILLDETL.RPN_PTPAYABLE , "
            mCommandStr = mCommandStr & "                   OPBILLDETL.RPN_DEDUCT ,OPBILLDETL.RPN_COPAYMENT ,OPBILLDETL.RPN_NOTINSURED ,OPBILLDETL.OPC_CACR,OPBILLMAST.OPN_GROSS  , "
            mCommandStr = mCommandStr & "                   OPBILLMAST.OPN_DISCOUNT ,OPBILLMAST.OPN_REFUND ,OPBILLMAST.OPN_NETAMT ,OPBILLMAST.OPN_CREDIT, "
            mCommandStr = mCommandStr & "                   OPBILLMAST.RPN_PTPAYABLE,OPBILLMAST.RPN_TOTCOPAYMENT,OPBILLMAST.RPN_TOTDEDUCT   "
            mCommandStr = mCommandStr & "                   order by slno asc "
            mCommand.CommandText = mCommandStr
            Using mySqlDataReader As OleDbDataReader = mCommand.ExecuteReader
                datatable.Load(mySqlDataReader)
            End Using
            Return datatable
        Catch ex As Exception
            settings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            mCommand.Dispose()
            DbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Reads the staff credit settings for the hospital in the current session: the staff credit
    ''' customer code, the payroll value, the customer's name and the net decimal-rounding value.
    ''' </summary>
    Public Function GetStaffcreditcustomer() As DataTable
        Dim settings As New AppSettings
        Dim mCommandStr As String = ""
        Dim DbConnection As OleDbConnection
        Dim mCommand As New OleDbCommand
        Dim datatable As DataTable
        DbConnection = New OleDbConnection
        datatable = New DataTable
        Try
            DbConnection.ConnectionString = settings.GetConnectionString
            DbConnection.Open()
            mCommand.Connection = DbConnection
            ' nvl turns a missing rounding value into 0, so callers always get a number in
            ' OPN_netDecround.
            mCommandStr = " select vw_OPPARAM.OPC_STAFFCRCOCODE ,vw_OPPARAM.OPC_PAYROLL ,CUSTOMER.CUC_NAME,nvl(OPN_netDecround,0) OPN_netDecround  "
            mCommandStr = mCommandStr & "from vw_opparam,customer "
            ' Returns no rows if the configured customer is not active (Cuc_Status other than 'Y')
            ' or if there is no parameter row for the session's hospital code.
            mCommandStr = mCommandStr & "where CUSTOMER.CU_CODE =vw_OPPARAM.OPC_STAFFCRCOCODE And Customer.Cuc_Status = 'Y' and VW_OPPARAM.MH_CODE=?"
            mCommand.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("HoCode")))
            mCommand.CommandText = mCommandStr
            Using mySqlDataReader As OleDbDataReader = mCommand.ExecuteReader
                datatable.Load(mySqlDataReader)
            End Using
            Return datatable
        Catch ex As Exception
            settings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            mCommand.Dispose()
            DbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists receipts with entry type 'B' for one hospital between two dates, with patient details
    ''' and the cashier's name, newest first.
    ''' </summary>
    Public Function Get_BillList(ByVal mhcode As String, ByVal fdate As Date, ByVal tdate As Date) As DataTable
        Dim settings As New AppSettings
        Dim mCommandStr As String = ""
        Dim DbConnection As OleDbConnection
        Dim mCommand As New OleDbCommand
        Dim datatable As DataTable
        DbConnection = New OleDbConnection
        datatable = New DataTable
        Try
            DbConnection.ConnectionString = settings.GetConnectionString
            DbConnection.Open()
            mCommand.Connection = DbConnection
            mCommandStr = "  SELECT RECEIPTMAST.RP_NO, "
            mCommandStr = mCommandStr & "         TO_CHAR(RECEIPTMAST.RPD_DATE,'dd/MM/yyyy hh12:mi:ss AM') RPD_DATE, "
            mCommandStr = mCommandStr & "         RECEIPTMAST.RPC_SLNO, "
            mCommandStr = mCommandStr & "         RECEIPTMAST.RPC_CACR, "
            mCommandStr = mCommandStr & "         RECEIPTMAST.PT_NO, "
            mCommandStr = mCommandStr & "         RECEIPTMAST.DO_CODE, "
            mCommandStr = mCommandStr & "         RECEIPTMAST.RPN_NETAMT, "
            ' TotAmount adds net and tax, with nulls counted as 0; for example, net 500 with no
            ' tax gives 500.
            mCommandStr = mCommandStr & "         (NVL( RECEIPTMAST.RPN_NETAMT,0) + NVL(  RECEIPTMAST.RPN_TOTTAX,0)) TotAmount, "
            mCommandStr = mCommandStr & "         RECEIPTMAST.RPC_CANCEL, "
            mCommandStr = mCommandStr & "         BILLSL.BLC_ALIAS, "
            ' Receipts without a registered patient number take their name from the receipt
            ' itself; the others take it from the patient record.
            mCommandStr = mCommandStr & "         DECODE (RECEIPTMAST.PT_NO, "
            mCommandStr = mCommandStr & "                 NULL, RECEIPTMAST.ptc_name, "
            mCommandStr = mCommandStr & "                 PATIENT.PTC_PTNAME) "
            mCommandStr = mCommandStr & "            PTC_PTNAME, "
            mCommandStr = mCommandStr & "            PATIENT.PTC_PATIENTIMAGENAME, "
            mCommandStr = mCommandStr & "         PATIENT.PTC_LOADD1, "
            mCommandStr = mCommandStr & "         PATIENT.PTC_LOADD2, "
            mCommandStr = mCommandStr & "         PATIENT.PTC_LOADD3, "
            mCommandStr = mCommandStr & "         PATIENT.PTC_LOADD4, "
            mCommandStr = mCommandStr & "         PATIENT.PTC_LOPIN, "
            mCommandStr = mCommandStr & "         PATIENT.PTC_LOPHONE, "
            ' Despite its alias sa_code, this column holds the salutation alias text, resolved
            ' from the receipt or from the patient by the same rule as the name.
            mCommandStr = mCommandStr & "         (select SAC_ALIAS from salutation where salutation.sa_code=DECODE (RECEIPTMAST.PT_NO, NULL, RECEIPTMAST.sa_code, PATIENT.sa_code))          "
            mCommandStr = mCommandStr & "            sa_code, "
            mCommandStr = mCommandStr & "         INITCAP (users.usc_name) usc_name "
            mCommandStr = mCommandStr & "    FROM PATIENT, "
            mCommandStr = mCommandStr & "         RECEIPTMAST, "
            mCommandStr = mCommandStr & "         BILLSL, "
            mCommandStr = mCommandStr & "         users "
            mCommandStr = mCommandStr & "   WHERE     (BILLSL.BL_CODE = RECEIPTMAST.BL_CODE) "
            ' PATIENT is outer-joined so that receipts with no patient number are still listed,
            ' with their patient address columns null.
            mCommandStr = mCommandStr & "         AND RECEIPTMAST.PT_NO = PATIENT.PT_NO(+) "
            mCommandStr = mCommandStr & "         AND users.us_code = RECEIPTMAST.us_code "
            mCommandStr = mCommandStr & "         AND receiptmast.rpc_ent = 'B' "
            ' The hospital code is the only bound parameter; the date limits below are written
            ' into the text as literals, so they do not affect parameter order.
            mCommandStr = mCommandStr & "         AND receiptmast.mh_code = ? "
            mCommand.Parameters.AddWithValue("?", If(mhcode, ""))
            ' Dates are formatted with the invariant culture in dd/MM/yyyy, matching the TO_DATE
            ' mask, so the server culture cannot change how they are read. The range runs from
            ' 00:00:00 on fdate to 23:59:59 on tdate, so passing the same day for both covers that
            ' whole day.
            mCommandStr = mCommandStr & "        AND RPD_DATE between TO_DATE ('" & fdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00',  'dd/MM/yyyy hh24:mi:ss')"
            mCommandStr = mCommandStr & "        AND TO_DATE ('" & tdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59',  'dd/MM/yyyy hh24:mi:ss')  "
            ' Sorted by receipt time, newest first; receipts with the same timestamp are ordered
            ' by receipt number ascending.
            mCommandStr = mCommandStr & "ORDER BY RECEIPTMAST.RPD_DATE DESC, RECEIPTMAST.RP_NO ASC "
            mCommand.CommandText = mCommandStr
            Using mySqlDataReader As OleDbDataReader = mCommand.ExecuteReader
                datatable.Load(mySqlDataReader)
            End Using
            Return datatable
        Catch ex As Exception
            settings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            mCommand.Dispose()
            DbConnection.Dispose()
        End Try
    End Function

End Class
