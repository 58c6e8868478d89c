' Builds and runs one Oracle query over OleDb that lists, for one patient number and one MH_CODE
' value, every credit item from the OP, receipt, billing, pharmacy, canteen and IP tables whose
' received plus refunded total differs from its credit, followed by a single advance-balance row.
' The method appends SQL text and positional parameters side by side, so the order of the
' AddWithValue calls is tied to the order of the placeholders in the text. Eleven UNION ALL
' branches feed an outer GROUP BY that merges rows sharing a number, date string, customer, type
' code and doctor, and a HAVING clause drops settled items. The rows are loaded into a DataTable,
' or the error is logged through AppSettings and Nothing is returned.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class OPBillDAL


    ''' <summary>
    ''' Returns a DataTable with columns MODULE, OP_NO, OPD_DATE, CU_CODE, CUC_NAME, CREDIT,
    ''' RECEIVED, REFUNDED, OUTSTANDING, OPC_CACR, total_advance, DO_CODE and DOC_NAME, newest
    ''' first. When Cucode is left at its default, no customer filter is added and one fewer
    ''' parameter is bound. Callers must check for Nothing, which is returned on any exception; a
    ''' successful call always holds at least the advance row.
    ''' </summary>
    Public Function GetDue_AmountDetailsOP(ByVal ptNo As String, ByVal mhCode As String, Optional ByVal Cucode As String = "") As DataTable
        ' Used twice: it supplies the connection string before the connection opens, and it writes
        ' the error log in the Catch block.
        Dim st As New AppSettings
        Dim dt As DataTable
        Dim command As New OleDbCommand
        Dim connection As New OleDbConnection
        ' The SQL grows by concatenating fixed literals only; every caller-supplied value reaches
        ' the database through a bound parameter.
        Dim strQuery As String = ""

        dt = New DataTable

        Try
            connection.ConnectionString = st.GetConnectionString
            connection.Open()
            command.Connection = connection

            ' The outer SELECT * wraps the grouped outstanding set and the advance row, so the
            ' final ORDER BY can sort both together. The final_result alias after the advance
            ' branch closes it.
            strQuery = "SELECT * FROM (SELECT MODULE, "
            strQuery = strQuery & "  OP_NO, "
            strQuery = strQuery & "  OPD_DATE, "
            strQuery = strQuery & "  CU_CODE, "
            strQuery = strQuery & "  CUC_NAME, "
            strQuery = strQuery & "  SUM(CREDIT) CREDIT, "
            strQuery = strQuery & "  SUM(RECEIVED) RECEIVED, "
            strQuery = strQuery & "  SUM(REFUNDED) REFUNDED, "
            ' Outstanding per merged row. For example, an OP bill credited 1000 with 300 received,
            ' merged with a refund row of 200 for the same bill, gives 1000 - (300 + 200) = 500.
            strQuery = strQuery & "  SUM(CREDIT - (RECEIVED + REFUNDED) ) OUTSTANDING, "
            ' total_advance is fixed at 0 here so this column list lines up, position by position,
            ' with the advance branch, where only total_advance carries a value. Both sides of
            ' that UNION ALL must keep the same thirteen columns in the same order.
            strQuery = strQuery & "  OPC_CACR, 0 as total_advance, "
            strQuery = strQuery & "  DO_CODE, "
            strQuery = strQuery & "  DOC_NAME "
            strQuery = strQuery & "FROM "
            ' In a UNION ALL the column names come from this first branch. Later branches'
            ' receipt, bill and discharge numbers therefore land in OP_NO, and their ROC_CACR,
            ' RPC_CACR, BMC_CACR, CMC_CACR and DMC_CACR values land in OPC_CACR. Every branch must
            ' keep this column count and order.
            strQuery = strQuery & "  (SELECT 'OP' MODULE, "
            strQuery = strQuery & "    OPBILLMAST.OP_NO, "
            ' The date becomes text here, and the outer GROUP BY groups on that text. Rows merge
            ' only when their dates agree to the second, and the ORDER BY converts the text back
            ' using the same mask.
            strQuery = strQuery & "    TO_CHAR(OPBILLMAST.OPD_DATE,'dd/MM/yyyy hh12:mi:ss AM') OPD_DATE, "
            strQuery = strQuery & "    OPBILLMAST.CU_CODE, "
            strQuery = strQuery & "    CUC_NAME, "
            strQuery = strQuery & "    SUM(NVL(OPN_CREDIT,0)) CREDIT, "
            strQuery = strQuery & "    SUM(NVL(OPN_CRRECVD,0)) RECEIVED, "
            strQuery = strQuery & "    SUM(0) REFUNDED, "
            strQuery = strQuery & "    OPC_CACR, "
            strQuery = strQuery & "    OPBILLMAST.DO_CODE, "
            ' A scalar subquery builds the doctor label from the INITCAP salutation description, a
            ' period and a space, and the doctor name. It yields NULL when the bill's Do_code has
            ' no doctor joined to a salutation.
            strQuery = strQuery & "    (select INITCAP(docsal.sac_desc) || '. ' || doctor.Doc_name AS Doc_Name from doctor,salutation docsal where doctor.Do_code=opbillmast.Do_code and doctor.sa_code = docsal.sa_code) Doc_name "
            strQuery = strQuery & "  FROM OPBILLMAST, "
            strQuery = strQuery & "    CUSTOMER "
            strQuery = strQuery & "  WHERE OPBILLMAST.CU_CODE = CUSTOMER.CU_CODE "
            ' First branch: uncancelled OP bills with type code 'R' for customers whose
            ' CUC_INSURANCE is 'H'. It produces one row per bill, with credit and credit received
            ' summed.
            strQuery = strQuery & "  AND OPC_CACR = 'R' "
            strQuery = strQuery & "  AND NVL(OPN_CANCEL,'N') = 'N' "
            ' OleDb binds '?' placeholders by position, not by name. Each AddWithValue must
            ' therefore sit right after the text holding its placeholder; moving a clause without
            ' its parameter shifts every later value onto the wrong condition.
            strQuery = strQuery & "  AND PT_NO = ? "
            ' Nothing is replaced before binding so that the parameter always has a value.
            command.Parameters.AddWithValue("?", If(ptNo, ""))
            strQuery = strQuery & "  AND OPBILLMAST.MH_CODE = ? "
            command.Parameters.AddWithValue("?", If(mhCode, ""))
            strQuery = strQuery & "  AND CUC_INSURANCE = 'H' "
            strQuery = strQuery & "  GROUP BY OPBILLMAST.OP_NO, "
            strQuery = strQuery & "    OPBILLMAST.OPD_DATE, "
            strQuery = strQuery & "    OPBILLMAST.CU_CODE, "
            strQuery = strQuery & "    CUC_NAME, "
            strQuery = strQuery & "    OPC_CACR, "
            strQuery = strQuery & "    OPBILLMAST.DO_CODE "
            strQuery = strQuery & "  UNION ALL "
            ' Second branch: refunds against OP bills, with CREDIT and RECEIVED at zero. It
            ' changes an item's total only when the outer GROUP BY merges it into the matching
            ' first-branch row. That requires the same bill number, date, customer and doctor, and
            ' a ROC_CACR equal to the bill's type code; otherwise it forms its own row.
            strQuery = strQuery & "  SELECT 'OP' MODULE, "
            strQuery = strQuery & "    OPBILLMAST.OP_NO, "
            strQuery = strQuery & "    TO_CHAR(OPBILLMAST.OPD_DATE,'dd/MM/yyyy hh12:mi:ss AM') OPD_DATE, "
            strQuery = strQuery & "    OPBILLMAST.CU_CODE, "
            strQuery = strQuery & "    CUC_NAME, "
            strQuery = strQuery & "    0 CREDIT, "
            strQuery = strQuery & "    0 RECEIVED, "
            ' The refund total adds the credit, cash, cheque and card parts, reading each NULL as
            ' 0.
            strQuery = strQuery & "    SUM(NVL(RON_CREDIT,0) + NVL(RON_CASH,0) + NVL(RON_CHEQUE,0) + NVL(RON_CARD,0)) REFUNDED, "
            strQuery = strQuery & "    ROC_CACR, "
            strQuery = strQuery & "    OPBILLMAST.DO_CODE, "
            strQuery = strQuery & "     (select INITCAP(docsal.sac_desc) || '. ' || doctor.Doc_name AS Doc_Name from doctor,salutation docsal where doctor.Do_code=opbillmast.Do_code and doctor.sa_code = docsal.sa_code) Doc_name"
            strQuery = strQuery & "  FROM OPBILLREFUNDMAST, "
            strQuery = strQuery & "    OPBILLMAST, "
            strQuery = strQuery & "    CUSTOMER "
            ' Each refund is linked to its bill through OPC_SLNO, and it counts only while
            ' ROC_CANCEL is NULL.
            strQuery = strQuery & "  WHERE OPBILLREFUNDMAST.OPC_SLNO = OPBILLMAST.OPC_SLNO "
            strQuery = strQuery & "  AND OPBILLMAST.CU_CODE = CUSTOMER.CU_CODE "
            strQuery = strQuery & "  AND OPBILLREFUNDMAST.ROC_CANCEL IS NULL "
            strQuery = strQuery & "  AND NVL(OPBILLMAST.OPN_CANCEL,'N') = 'N' "
            strQuery = strQuery & "  AND OPBILLMAST.PT_NO = ? "
            command.Parameters.AddWithValue("?", If(ptNo, ""))
            strQuery = strQuery & "  AND OPBILLMAST.MH_CODE = ? "
            command.Parameters.AddWithValue("?", If(mhCode, ""))
            ' This branch binds three values: the patient number, then the MH_CODE value twice,
            ' once for the bill and once for the refund record.
            strQuery = strQuery & "  AND OPBILLREFUNDMAST.MH_CODE = ? "
            command.Parameters.AddWithValue("?", If(mhCode, ""))
            strQuery = strQuery & "  AND CUC_INSURANCE = 'H' "
            strQuery = strQuery & "  GROUP BY OPBILLMAST.OP_NO, "
            strQuery = strQuery & "    OPBILLMAST.OPD_DATE, "
            strQuery = strQuery & "    OPBILLMAST.CU_CODE, "
            strQuery = strQuery & "    CUC_NAME, "
            strQuery = strQuery & "    ROC_CACR, "
            strQuery = strQuery & "    OPBILLMAST.DO_CODE "
            strQuery = strQuery & "  UNION ALL "
            ' Third branch: uncancelled receipts of type 'R' for customers with CUC_INSURANCE 'H'.
            ' It sums the net amount, the outstanding collected and the refund per receipt.
            strQuery = strQuery & "  SELECT 'OP' MODULE, "
            strQuery = strQuery & "    RECEIPTMAST.RP_NO RP_NO, "
            strQuery = strQuery & "    TO_CHAR(RECEIPTMAST.RPD_DATE,'dd/MM/yyyy hh12:mi:ss AM') OPD_DATE, "
            strQuery = strQuery & "    RECEIPTMAST.CU_CODE, "
            strQuery = strQuery & "    CUC_NAME, "
            strQuery = strQuery & "    SUM(NVL(RPN_NETAMT,0)) CREDIT, "
            strQuery = strQuery & "    SUM(NVL(RPN_OUTCOLL,0)) RECEIVED, "
            strQuery = strQuery & "    SUM(NVL(RPN_REFUND,0)) REFUNDED, "
            strQuery = strQuery & "    RPC_CACR, "
            strQuery = strQuery & "    RECEIPTMAST.DO_CODE, "
            strQuery = strQuery & "    (select INITCAP(docsal.sac_desc) || '. ' || doctor.Doc_name AS Doc_Name from doctor,salutation docsal where doctor.Do_code=receiptmast.Do_code and doctor.sa_code = docsal.sa_code) Doc_name "
            strQuery = strQuery & "  FROM RECEIPTMAST, "
            strQuery = strQuery & "    CUSTOMER "
            strQuery = strQuery & "  WHERE RECEIPTMAST.CU_CODE = CUSTOMER.CU_CODE "
            strQuery = strQuery & "  AND CUSTOMER.CUC_INSURANCE = 'H' "
            strQuery = strQuery & "  AND NVL(RPC_CANCEL,'N') = 'N' "
            ' The receipt, billing, pharmacy and canteen branches bind MH_CODE before PT_NO, the
            ' reverse of the OP branches. The parameter calls follow that order.
            strQuery = strQuery & "  AND RPC_CACR = 'R' "
            strQuery = strQuery & "  AND MH_CODE = ? "
            command.Parameters.AddWithValue("?", If(mhCode, ""))
            strQuery = strQuery & "  AND PT_NO = ? "
            command.Parameters.AddWithValue("?", If(ptNo, ""))
            strQuery = strQuery & "  GROUP BY RECEIPTMAST.RP_NO, "
            strQuery = strQuery & "    RECEIPTMAST.RPD_DATE, "
            strQuery = strQuery & "    RECEIPTMAST.CU_CODE, "
            strQuery = strQuery & "    CUC_NAME, "
            strQuery = strQuery & "    RPC_CACR, "
            strQuery = strQuery & "    RECEIPTMAST.DO_CODE "
            strQuery = strQuery & "  UNION ALL "
            ' Fourth branch: receipts of type 'O' that have a detail line with no OPC_SLNO. They
            ' appear under the fixed name 'OP CREDIT PENDING' with a blank customer code, and
            ' without the customer join or the CUC_INSURANCE filter.
            strQuery = strQuery & "  SELECT 'OP' MODULE, "
            strQuery = strQuery & "    RECEIPTMAST.RP_NO RP_NO, "
            strQuery = strQuery & "    TO_CHAR(RECEIPTMAST.RPD_DATE,'dd/MM/yyyy hh12:mi:ss AM') OPD_DATE, "
            strQuery = strQuery & "    '' CU_CODE, "
            strQuery = strQuery & "    'OP CREDIT PENDING' CUC_NAME, "
            strQuery = strQuery & "    (NVL(RECEIPTMAST.RPN_NETAMT,0)) CREDIT, "
            strQuery = strQuery & "    (NVL(RPN_OUTCOLL,0)) RECEIVED, "
            strQuery = strQuery & "    (NVL(RECEIPTMAST.RPN_REFUND,0)) REFUNDED, "
            strQuery = strQuery & "    RECEIPTMAST.RPC_CACR, "
            strQuery = strQuery & "    receiptdetl.DO_CODE, "
            strQuery = strQuery & "    (select INITCAP(docsal.sac_desc) || '. ' || doctor.Doc_name AS Doc_Name from doctor,salutation docsal where doctor.Do_code=receiptdetl.Do_code and doctor.sa_code = docsal.sa_code) Doc_name "
            strQuery = strQuery & "  FROM RECEIPTMAST, "
            strQuery = strQuery & "    RECEIPTDETL "
            strQuery = strQuery & "  WHERE RECEIPTMAST.RPC_SLNO = RECEIPTDETL.RPC_SLNO "
            strQuery = strQuery & "  AND RECEIPTDETL.OPC_SLNO IS NULL "
            strQuery = strQuery & "  AND NVL(RECEIPTMAST.RPC_CANCEL,'N') = 'N' "
            strQuery = strQuery & "  AND RECEIPTMAST.RPC_CACR ='O' "
            strQuery = strQuery & "  AND RECEIPTMAST.MH_CODE = ? "
            command.Parameters.AddWithValue("?", If(mhCode, ""))
            strQuery = strQuery & "  AND RECEIPTMAST.PT_NO = ? "
            command.Parameters.AddWithValue("?", If(ptNo, ""))
            ' The GROUP BY lists every selected source column and uses no aggregate. It only
            ' collapses duplicates that arise when several detail lines of one receipt match with
            ' the same DO_CODE. Lines with different doctors each keep a row carrying the full
            ' receipt amounts.
            strQuery = strQuery & "  GROUP BY RECEIPTMAST.RP_NO, "
            strQuery = strQuery & "    RECEIPTMAST.RPD_DATE, "
            strQuery = strQuery & "    RECEIPTMAST.RPC_CACR, "
            strQuery = strQuery & "    RECEIPTMAST.RPN_NETAMT, "
            strQuery = strQuery & "    RPN_OUTCOLL, "
            strQuery = strQuery & "    RECEIPTMAST.RPN_REFUND, "
            strQuery = strQuery & "    receiptdetl.DO_CODE "
            strQuery = strQuery & "  UNION ALL "
            ' Billing counterpart of the receipt pair. Credit is RPN_PTPAYABLE plus BMN_CREDIT,
            ' received is BMN_OUTCOLL, and REFUNDED is fixed at 0 for type 'R' bills.
            strQuery = strQuery & "  SELECT 'Billing' MODULE, "
            strQuery = strQuery & "    BILLMAST.BM_NO OP_NO, "
            strQuery = strQuery & "    TO_CHAR(BILLMAST.BMD_DATE,'dd/MM/yyyy hh12:mi:ss AM') OPD_DATE, "
            strQuery = strQuery & "    BILLMAST.CU_CODE, "
            strQuery = strQuery & "    CUC_NAME, "
            strQuery = strQuery & "    SUM(NVL(RPN_PTPAYABLE,0) + NVL(BMN_CREDIT,0)) CREDIT, "
            strQuery = strQuery & "    SUM(NVL(BMN_OUTCOLL,0)) RECEIVED, "
            strQuery = strQuery & "    0 REFUNDED, "
            strQuery = strQuery & "    BMC_CACR, "
            strQuery = strQuery & "    BILLMAST.DO_CODE, "
            strQuery = strQuery & "    (select INITCAP(docsal.sac_desc) || '. ' || doctor.Doc_name AS Doc_Name from doctor,salutation docsal where doctor.Do_code=billmast.Do_code and doctor.sa_code = docsal.sa_code) Doc_name "
            strQuery = strQuery & "  FROM BILLMAST, "
            strQuery = strQuery & "    CUSTOMER "
            strQuery = strQuery & "  WHERE BILLMAST.CU_CODE = CUSTOMER.CU_CODE "
            strQuery = strQuery & "  AND CUSTOMER.CUC_INSURANCE = 'H' "
            strQuery = strQuery & "  AND NVL(BMC_CANCEL,'N') = 'N' "
            strQuery = strQuery & "  AND BMC_CACR = 'R' "
            strQuery = strQuery & "  AND MH_CODE = ? "
            command.Parameters.AddWithValue("?", If(mhCode, ""))
            strQuery = strQuery & "  AND PT_NO = ? "
            command.Parameters.AddWithValue("?", If(ptNo, ""))
            strQuery = strQuery & "  GROUP BY BILLMAST.BM_NO, "
            strQuery = strQuery & "    BILLMAST.BMD_DATE, "
            strQuery = strQuery & "    BILLMAST.CU_CODE, "
            strQuery = strQuery & "    CUC_NAME, "
            strQuery = strQuery & "    BMC_CACR, "
            strQuery = strQuery & "    BILLMAST.DO_CODE "
            strQuery = strQuery & "  UNION ALL "
            ' Pending billing rows mirror the pending receipt branch, using BILLDETL lines with no
            ' OPC_SLNO. RECEIVED is fixed at 0 and REFUNDED comes from BMN_REFUND.
            strQuery = strQuery & "  SELECT 'Billing' MODULE, "
            strQuery = strQuery & "    BILLMAST.BM_NO OP_NO, "
            strQuery = strQuery & "    TO_CHAR(BILLMAST.BMD_DATE,'dd/MM/yyyy hh12:mi:ss AM') OPD_DATE, "
            strQuery = strQuery & "    '' CU_CODE, "
            strQuery = strQuery & "    'OP CREDIT PENDING' CUC_NAME, "
            strQuery = strQuery & "    (NVL(RPN_PTPAYABLE,0) + NVL(BMN_CREDIT,0)) CREDIT, "
            strQuery = strQuery & "    0 RECEIVED, "
            strQuery = strQuery & "    (NVL(BMN_REFUND,0)) REFUNDED, "
            strQuery = strQuery & "    BILLMAST.BMC_CACR, "
            strQuery = strQuery & "    BILLMAST.DO_CODE, "
            strQuery = strQuery & "    (select INITCAP(docsal.sac_desc) || '. ' || doctor.Doc_name AS Doc_Name from doctor,salutation docsal where doctor.Do_code=billmast.Do_code and doctor.sa_code = docsal.sa_code) Doc_name "
            strQuery = strQuery & "  FROM BILLMAST, "
            strQuery = strQuery & "    BILLDETL "
            strQuery = strQuery & "  WHERE BILLMAST.BMC_SLNO = BILLDETL.BMC_SLNO "
            strQuery = strQuery & "  AND BILLDETL.OPC_SLNO IS NULL "
            strQuery = strQuery & "  AND NVL(BILLMAST.BMC_CANCEL,'N') = 'N' "
            strQuery = strQuery & "  AND BILLMAST.BMC_CACR ='O' "
            strQuery = strQuery & "  AND BILLMAST.MH_CODE = ? "
            command.Parameters.AddWithValue("?", If(mhCode, ""))
            strQuery = strQuery & "  AND BILLMAST.PT_NO = ? "
            command.Parameters.AddWithValue("?", If(ptNo, ""))
            strQuery = strQuery & "  GROUP BY BILLMAST.BM_NO, "
            strQuery = strQuery & "    BILLMAST.BMD_DATE, "
            strQuery = strQuery & "    BILLMAST.BMC_CACR, "
            strQuery = strQuery & "    RPN_PTPAYABLE, "
            strQuery = strQuery & "    BMN_CREDIT, "
            strQuery = strQuery & "    BMN_REFUND, "
            strQuery = strQuery & "    BILLMAST.DO_CODE "
            strQuery = strQuery & "  UNION ALL "
            ' Pharmacy bills of type 'R'. Credit adds the final patient payable, credit, sales-tax
            ' credit and cess credit; received adds the sales-tax, cess and outstanding
            ' collections.
            strQuery = strQuery & "  SELECT 'Pharmacy' MODULE, "
            strQuery = strQuery & "    PBILLMAST.BM_NO OP_NO, "
            strQuery = strQuery & "    TO_CHAR(PBILLMAST.BMD_DATE,'dd/MM/yyyy hh12:mi:ss AM') OPD_DATE, "
            strQuery = strQuery & "    PBILLMAST.CU_CODE, "
            strQuery = strQuery & "    CUC_NAME, "
            strQuery = strQuery & "    SUM(NVL(RPN_FINALPTPAYABLE,0) + NVL(BMN_CREDIT,0) + NVL(BMN_SALETAXCR,0) + NVL(BMN_CESSCR,0)) CREDIT, "
            strQuery = strQuery & "    SUM(NVL(BMN_SALETAXCRCOLL,0) + NVL(BMN_CESSCRCOLL,0) + NVL(BMN_OUTCOLL,0)) RECEIVED, "
            ' A correlated subquery totals this bill's uncancelled returns of type 'R' as amount
            ' plus sales tax plus cess minus discount, and NVL turns a bill with no returns into
            ' 0. For example, one return of 100 with 5 tax, 1 cess and 6 discount gives 100.
            strQuery = strQuery & "    SUM(NVL( "
            strQuery = strQuery & "    (SELECT SUM(NVL(MRN_AMOUNT,0) + NVL(MRN_SALETAX,0) + NVL(MRN_CESS,0) - NVL(MRN_DISAMT,0)) "
            strQuery = strQuery & "    FROM MRETDETL "
            strQuery = strQuery & "    WHERE MRETDETL.BMC_SLNO = PBILLMAST.BMC_SLNO "
            strQuery = strQuery & "    AND MRETDETL.MRC_CANCEL = 'N' "
            strQuery = strQuery & "    AND MRC_CACR = 'R' "
            strQuery = strQuery & "    ),0)) REFUNDED, "
            strQuery = strQuery & "    BMC_CACR, "
            strQuery = strQuery & "    PBILLMAST.DO_CODE, "
            strQuery = strQuery & "    (select INITCAP(docsal.sac_desc) || '. ' || doctor.Doc_name AS Doc_Name from doctor,salutation docsal where doctor.Do_code=pbillmast.Do_code and doctor.sa_code = docsal.sa_code) Doc_name "
            strQuery = strQuery & "  FROM PBILLMAST, "
            strQuery = strQuery & "    CUSTOMER "
            strQuery = strQuery & "  WHERE PBILLMAST.CU_CODE = CUSTOMER.CU_CODE "
            strQuery = strQuery & "  AND CUSTOMER.CUC_INSURANCE = 'H' "
            strQuery = strQuery & "  AND NVL(BMC_CANCEL,'N') = 'N' "
            strQuery = strQuery & "  AND BMC_CACR ='R' "
            strQuery = strQuery & "  AND MH_CODE = ? "
            command.Parameters.AddWithValue("?", If(mhCode, ""))
            strQuery = strQuery & "  AND PT_NO = ? "
            command.Parameters.AddWithValue("?", If(ptNo, ""))
            strQuery = strQuery & "  GROUP BY PBILLMAST.BM_NO, "
            strQuery = strQuery & "    PBILLMAST.BMD_DATE, "
            strQuery = strQuery & "    PBILLMAST.CU_CODE, "
            strQuery = strQuery & "    CUC_NAME, "
            strQuery = strQuery & "    BMC_CACR, "
            strQuery = strQuery & "    PBILLMAST.DO_CODE "
            strQuery = strQuery & "  UNION ALL "
            ' Pending pharmacy rows are built per PBILLDETL line with no OPC_SLNO. The return
            ' subquery therefore matches on the line's document number, item code, document type
            ' and serial number, and takes returns of type 'O'.
            strQuery = strQuery & "  SELECT 'Pharmacy' MODULE, "
            strQuery = strQuery & "    PBILLMAST.BM_NO OP_NO, "
            strQuery = strQuery & "    TO_CHAR(PBILLMAST.BMD_DATE,'dd/MM/yyyy hh12:mi:ss AM') OPD_DATE, "
            strQuery = strQuery & "    '' CU_CODE, "
            strQuery = strQuery & "    'OP CREDIT PENDING' CUC_NAME, "
            strQuery = strQuery & "    (NVL(RPN_FINALPTPAYABLE,0) + NVL(PBILLMAST.BMN_CREDIT,0) + NVL(PBILLMAST.BMN_SALETAXCR,0) + NVL(PBILLMAST.BMN_CESSCR,0)) CREDIT, "
            strQuery = strQuery & "    (NVL(BMN_SALETAXCRCOLL,0) + NVL(BMN_CESSCRCOLL,0) + NVL(BMN_OUTCOLL,0)) RECEIVED, "
            ' In this branch only REFUNDED is aggregated, so the returns matched across a bill's
            ' pending detail lines add up into one figure.
            strQuery = strQuery & "    SUM(NVL( "
            strQuery = strQuery & "    (SELECT SUM(NVL(MRN_AMOUNT,0) + NVL(MRN_SALETAX,0) + NVL(MRN_CESS,0) - NVL(MRN_DISAMT,0)) "
            strQuery = strQuery & "    FROM MRETDETL "
            strQuery = strQuery & "    WHERE MRETDETL.BMC_SLNO = PBILLMAST.BMC_SLNO "
            strQuery = strQuery & "    AND MRETDETL.ITC_DOCNO = PBILLDETL.ITC_DOCNO "
            strQuery = strQuery & "    AND MRETDETL.IT_CODE = PBILLDETL.IT_CODE "
            strQuery = strQuery & "    AND MRETDETL.ITC_DOCTYPE = PBILLDETL.ITC_DOCTYPE "
            strQuery = strQuery & "    AND MRETDETL.ITC_SLNO = PBILLDETL.ITC_SLNO "
            strQuery = strQuery & "    AND MRETDETL.MRC_CANCEL = 'N' "
            strQuery = strQuery & "    AND MRC_CACR = 'O' "
            strQuery = strQuery & "    ),0)) REFUNDED, "
            strQuery = strQuery & "    PBILLMAST.BMC_CACR, "
            strQuery = strQuery & "    PBILLMAST.DO_CODE, "
            strQuery = strQuery & "    (select INITCAP(docsal.sac_desc) || '. ' || doctor.Doc_name AS Doc_Name from doctor,salutation docsal where doctor.Do_code=pbillmast.Do_code and doctor.sa_code = docsal.sa_code) Doc_name "
            strQuery = strQuery & "  FROM PBILLMAST, "
            strQuery = strQuery & "    PBILLDETL "
            strQuery = strQuery & "  WHERE PBILLMAST.BMC_SLNO = PBILLDETL.BMC_SLNO "
            strQuery = strQuery & "  AND PBILLDETL.OPC_SLNO IS NULL "
            strQuery = strQuery & "  AND NVL(PBILLMAST.BMC_CANCEL,'N') = 'N' "
            strQuery = strQuery & "  AND PBILLMAST.BMC_CACR ='O' "
            strQuery = strQuery & "  AND PBILLMAST.MH_CODE = ? "
            command.Parameters.AddWithValue("?", If(mhCode, ""))
            strQuery = strQuery & "  AND PBILLMAST.PT_NO = ? "
            command.Parameters.AddWithValue("?", If(ptNo, ""))
            ' The master-level amount columns are listed here so they can be selected without
            ' aggregation. Since every grouping column belongs to PBILLMAST, each bill yields one
            ' row while its lines' returns are summed.
            strQuery = strQuery & "  GROUP BY PBILLMAST.BM_NO, "
            strQuery = strQuery & "    PBILLMAST.BMD_DATE, "
            strQuery = strQuery & "    PBILLMAST.BMC_CACR, "
            strQuery = strQuery & "    RPN_FINALPTPAYABLE, "
            strQuery = strQuery & "    PBILLMAST.BMN_CREDIT, "
            strQuery = strQuery & "    PBILLMAST.BMN_SALETAXCR, "
            strQuery = strQuery & "    PBILLMAST.BMN_CESSCR, "
            strQuery = strQuery & "    BMN_SALETAXCRCOLL, "
            strQuery = strQuery & "    BMN_CESSCRCOLL, "
            strQuery = strQuery & "    BMN_OUTCOLL, "
            strQuery = strQuery & "    PBILLMAST.DO_CODE "
            strQuery = strQuery & "  UNION ALL "
            ' Canteen bills accept type codes 'R' and 'O' in a single branch, carry no doctor, and
            ' match the MH value through CMC_MHCODE instead of MH_CODE.
            strQuery = strQuery & "  SELECT 'Canteen' MODULE, "
            strQuery = strQuery & "    CANBILLMAST.CM_NO OP_NO, "
            strQuery = strQuery & "    TO_CHAR(CANBILLMAST.CMD_DATE,'dd/MM/yyyy hh12:mi:ss AM') OPD_DATE, "
            strQuery = strQuery & "    CANBILLMAST.CU_CODE, "
            strQuery = strQuery & "    CUC_NAME, "
            strQuery = strQuery & "    SUM(NVL(CMN_NETAMT,0)) CREDIT, "
            strQuery = strQuery & "    SUM(NVL(CMN_OUTCOLL,0)) RECEIVED, "
            strQuery = strQuery & "    0 REFUNDED, "
            strQuery = strQuery & "    CMC_CACR, "
            strQuery = strQuery & "    '' DO_CODE, "
            strQuery = strQuery & "    '' DOC_NAME "
            strQuery = strQuery & "  FROM CANBILLMAST, "
            strQuery = strQuery & "    CUSTOMER "
            strQuery = strQuery & "  WHERE CANBILLMAST.CU_CODE = CUSTOMER.CU_CODE "
            strQuery = strQuery & "  AND CUSTOMER.CUC_INSURANCE = 'H' "
            strQuery = strQuery & "  AND NVL(CMC_CANCEL,'N') = 'N' "
            strQuery = strQuery & "  AND CMC_CACR IN('R','O') "
            strQuery = strQuery & "  AND CMC_MHCODE = ? "
            command.Parameters.AddWithValue("?", If(mhCode, ""))
            strQuery = strQuery & "  AND PT_NO = ? "
            command.Parameters.AddWithValue("?", If(ptNo, ""))
            strQuery = strQuery & "  GROUP BY CANBILLMAST.CM_NO, "
            strQuery = strQuery & "    CANBILLMAST.CMD_DATE, "
            strQuery = strQuery & "    CANBILLMAST.CU_CODE, "
            strQuery = strQuery & "    CUC_NAME, "
            strQuery = strQuery & "    CMC_CACR "
            strQuery = strQuery & "  UNION ALL "
            ' IP discharge bills of type 'R' count only when the final credit or the final patient
            ' payable is above zero. Received adds seven collection columns, including the tax and
            ' cess collections.
            strQuery = strQuery & "  SELECT 'IP' MODULE, "
            strQuery = strQuery & "    DISBILLMAST.DM_NO, "
            strQuery = strQuery & "    TO_CHAR(DISBILLMAST.DMD_DATE,'dd/MM/yyyy hh12:mi:ss AM') OPD_DATE, "
            strQuery = strQuery & "    DISBILLMAST.CU_CODE, "
            strQuery = strQuery & "    CUC_NAME, "
            strQuery = strQuery & "    SUM(NVL(DMN_FINALCREDIT,0) + NVL(DMN_FINALPTPAYABLE,0)) CREDIT, "
            strQuery = strQuery & "    SUM(NVL(DMN_CRRECVD,0) + NVL(DMN_CHRECVD,0) + NVL(DMN_SERVICETAXCOLL,0) + NVL(DMN_EDCESSTAXCOLL,0) + NVL(DMN_SHEDCESSTAXCOLL,0) + NVL(DMN_SALESTAXCRCOLL,0) + NVL(DMN_CESSCRCOLL,0)) RECEIVED, "
            strQuery = strQuery & "    0 REFUNDED, "
            strQuery = strQuery & "    DMC_CACR, "
            strQuery = strQuery & "    DISBILLMAST.DO_CODE, "
            strQuery = strQuery & "    (select INITCAP(docsal.sac_desc) || '. ' || doctor.Doc_name AS Doc_Name from doctor,salutation docsal where doctor.Do_code=disbillmast.Do_code and doctor.sa_code = docsal.sa_code) Doc_name "
            strQuery = strQuery & "  FROM DISBILLMAST, "
            strQuery = strQuery & "    CUSTOMER "
            strQuery = strQuery & "  WHERE DISBILLMAST.CU_CODE = CUSTOMER.CU_CODE "
            strQuery = strQuery & "  AND CUSTOMER.CUC_INSURANCE = 'H' "
            strQuery = strQuery & "  AND (DMN_FINALCREDIT > 0 OR DMN_FINALPTPAYABLE > 0) "
            strQuery = strQuery & "  AND NVL(DMC_CANCEL,'N') = 'N' "
            strQuery = strQuery & "  AND PT_NO = ? "
            command.Parameters.AddWithValue("?", If(ptNo, ""))
            strQuery = strQuery & "  AND MH_CODE = ? "
            command.Parameters.AddWithValue("?", If(mhCode, ""))
            strQuery = strQuery & "  AND DMC_CACR = 'R' "
            strQuery = strQuery & "  GROUP BY DISBILLMAST.DM_NO, "
            strQuery = strQuery & "    DISBILLMAST.DMD_DATE, "
            strQuery = strQuery & "    DISBILLMAST.CU_CODE, "
            strQuery = strQuery & "    CUC_NAME, "
            strQuery = strQuery & "    DMC_CACR, "
            strQuery = strQuery & "    DISBILLMAST.DO_CODE "
            strQuery = strQuery & "  UNION ALL "
            ' IP bills of type 'C' have no customer join, so CU_CODE and CUC_NAME are blank. Only
            ' DMN_FINALPTPAYABLE counts as credit, against DMN_CHRECVD plus DMN_SALESTAXCHCOLL and
            ' DMN_CESSCHCOLL.
            strQuery = strQuery & "  SELECT 'IP' MODULE, "
            strQuery = strQuery & "    DISBILLMAST.DM_NO, "
            strQuery = strQuery & "    TO_CHAR(DISBILLMAST.DMD_DATE,'dd/MM/yyyy hh12:mi:ss AM') OPD_DATE, "
            strQuery = strQuery & "    '' CU_CODE, "
            strQuery = strQuery & "    '' CUC_NAME, "
            strQuery = strQuery & "    SUM(NVL(DMN_FINALPTPAYABLE,0)) CREDIT, "
            strQuery = strQuery & "    SUM(NVL(DMN_CHRECVD,0) + NVL(DMN_SALESTAXCHCOLL,0) + NVL(DMN_CESSCHCOLL,0)) RECEIVED, "
            strQuery = strQuery & "    0 REFUNDED, "
            strQuery = strQuery & "    DMC_CACR, "
            strQuery = strQuery & "    DISBILLMAST.DO_CODE, "
            strQuery = strQuery & "    (select INITCAP(docsal.sac_desc) || '. ' || doctor.Doc_name AS Doc_Name from doctor,salutation docsal where doctor.Do_code=disbillmast.Do_code and doctor.sa_code = docsal.sa_code) Doc_name "
            strQuery = strQuery & "  FROM DISBILLMAST "
            strQuery = strQuery & "  WHERE NVL(DMC_CANCEL,'N') = 'N' "
            strQuery = strQuery & "  AND DMN_FINALPTPAYABLE > 0 "
            strQuery = strQuery & "  AND PT_NO = ? "
            command.Parameters.AddWithValue("?", If(ptNo, ""))
            strQuery = strQuery & "  AND MH_CODE = ? "
            command.Parameters.AddWithValue("?", If(mhCode, ""))
            strQuery = strQuery & "  AND DMC_CACR = 'C' "
            strQuery = strQuery & "  GROUP BY DISBILLMAST.DM_NO, "
            strQuery = strQuery & "    DISBILLMAST.DMD_DATE, "
            strQuery = strQuery & "    DMC_CACR, "
            strQuery = strQuery & "    DISBILLMAST.DO_CODE "
            strQuery = strQuery & "  ) "
            ' The optional customer filter applies to the unioned branch rows before the outer
            ' grouping, so it removes individual rows, not finished totals. Its parameter is bound
            ' only when the clause is added.
            If (Cucode <> "") Then
                strQuery = strQuery & " where cu_code = ? "
                command.Parameters.AddWithValue("?", Cucode)
            End If
            ' Rows from different branches merge only when all eight keys agree. MODULE is part of
            ' the key, so an OP bill and a billing record with the same number stay apart.
            strQuery = strQuery & "GROUP BY OP_NO, "
            strQuery = strQuery & "  OPD_DATE, "
            strQuery = strQuery & "  CU_CODE, "
            strQuery = strQuery & "  CUC_NAME, "
            strQuery = strQuery & "  MODULE, "
            strQuery = strQuery & "  OPC_CACR, "
            strQuery = strQuery & "  DO_CODE, "
            strQuery = strQuery & "  DOC_NAME "
            ' Keeps only open items, where received plus refunded differs from credit. For
            ' example, credit 1000 with 800 received and 200 refunded balances, so the row is
            ' dropped; with 100 refunded it stays, showing OUTSTANDING 100. Overpaid items also
            ' stay, with a negative OUTSTANDING.
            strQuery = strQuery & "HAVING SUM(NVL(RECEIVED,0) + NVL(REFUNDED,0)) <> SUM(NVL(CREDIT,0)) "

            ' Advance branch. An aggregate with no GROUP BY returns exactly one row even when the
            ' patient has no advances, so a successful call always includes this 'ADVANCE
            ' AVAILABLE' row. With no matching records its date is NULL and the outer NVL makes
            ' total_advance 0.
            strQuery = strQuery & " UNION ALL "
            strQuery = strQuery & " SELECT 'Advance' AS module, "
            strQuery = strQuery & "        '' AS op_no, "
            strQuery = strQuery & "        TO_CHAR(MAX(opadvance.ARD_DATE), 'dd/MM/yyyy hh12:mi:ss AM') AS opd_date, "
            strQuery = strQuery & "        '' AS cu_code, "
            strQuery = strQuery & "        'ADVANCE AVAILABLE' AS cuc_name, "
            strQuery = strQuery & "        0 AS credit, "
            strQuery = strQuery & "        0 AS received, "
            strQuery = strQuery & "        0 AS refunded, "
            strQuery = strQuery & "        0 AS outstanding, "
            strQuery = strQuery & "        '' AS opc_cacr, "
            ' The remaining advance is amount less refund less settled, summed over the patient's
            ' OP advances. For example, 500 paid, 50 refunded and 200 settled leave 250.
            strQuery = strQuery & "        NVL(SUM(NVL(arn_amount, 0) - NVL(arn_refund, 0) - NVL(ard_settled, 0)), 0) AS total_advance, "
            strQuery = strQuery & "        '' Do_code, "
            strQuery = strQuery & "        '' Doc_name "
            strQuery = strQuery & " FROM opadvance "
            strQuery = strQuery & " WHERE opc_op = 'Y' "
            strQuery = strQuery & "   AND mh_code = ? "
            command.Parameters.AddWithValue("?", If(mhCode, ""))
            ' This parenthesis closes the derived table opened by SELECT * FROM, so the ORDER BY
            ' below sorts the item rows and the advance row together.
            strQuery = strQuery & "   AND pt_no = ?) final_result "
            command.Parameters.AddWithValue("?", If(ptNo, ""))

            ' Sorting on the date converted back from text keeps the order chronological rather
            ' than following the day-first string. Ties fall back to type code, customer name and
            ' module. Under Oracle's default, a NULL advance date sorts first in DESC order.
            strQuery = strQuery & "ORDER BY TO_DATE(opd_date, 'dd/MM/yyyy hh12:mi:ss AM') DESC,opc_cacr, "
            strQuery = strQuery & "  CUC_NAME, MODULE "

            ' The command now holds 25 parameters, or 26 when a customer code was given, in the
            ' same order as the placeholders in the text.
            command.CommandText = strQuery
            ' DataTable.Load takes its columns from the reader's result schema, so renaming an
            ' alias in the SQL renames the column that callers see.
            Using reader As OleDbDataReader = command.ExecuteReader()
                dt.Load(reader)
            End Using
            Return dt
        Catch ex As Exception
            ' Logs the declaring type and method name, the exception message and the current
            ' request's raw URL through AppSettings, and passes the exception object along.
            st.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Failures return Nothing rather than rethrowing, so the return value alone does not
            ' show which step failed.
            Return Nothing
        Finally
            ' Runs on success and failure alike. Disposing the connection also closes it, and the
            ' reader was already closed by its Using block.
            command.Dispose()
            connection.Dispose()
        End Try
    End Function

End Class
