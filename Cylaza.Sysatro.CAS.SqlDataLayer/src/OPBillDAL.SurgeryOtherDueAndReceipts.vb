' Reads surgery "other" charges, a patient's due amount, and receipt or lab/general bill lines
' (net of refunds) using Oracle-style SQL (NVL, DECODE, dual, (+) joins) over OLE DB. Each public
' method opens its own connection from the AppSettings connection string, runs one parameterized
' command, loads the result into a DataTable or a scalar string, and disposes the command and
' connection in Finally. Any exception is logged through SaveTextToFile with the method name and
' the current request's raw URL, and the method returns Nothing, so callers must check for Nothing
' before using the result. GetRecieptDetail and GetLabAndGenDetails take a comma-separated key
' list and share AddListParameters, which binds each key as a positional ? parameter and returns
' the matching placeholder text.
Imports System.Data.SqlClient
Imports System.Web
Imports FentaVo.Sysatro.CAS.SqlDataLayer
Imports FentaVo.Sysatro.CAS.Core
Imports FentaVo.Sysatro.CAS.OracleDataLayer
Imports Cylaza.Sysatro.CAS.OracleDataLayer


Partial Public Class OPBillDAL


    ''' <summary>
    ''' Returns the PATSUROTHER rows for one SR_SLNO that are not cancelled, with null numeric
    ''' columns turned into 0. GROSS is qty times rate, so qty 2 at rate 150 gives 300. PDN_AMOUNT
    ''' is reported net of copayment, so an amount of 300 with a copayment of 60 comes back as 240.
    ''' </summary>
    Public Function GetSurgeryBillOthr(ByVal srslno As String) As DataTable

        Dim objAppSettings As New AppSettings

        Dim dtSurgeryBillOthr As DataTable
        ' The command and connection are created before Try so that Finally can dispose them even
        ' when opening the connection fails.
        Dim cmdSurgeryBillOthr As New OleDb.OleDbCommand()
        Dim sqlconnect As New OleDb.OleDbConnection
        Dim strQuery As String = ""
        ' The table is created up front, so a successful query that matches no rows returns an
        ' empty table rather than Nothing.
        dtSurgeryBillOthr = New Data.DataTable


        Try
            sqlconnect.ConnectionString = objAppSettings.GetConnectionString()
            sqlconnect.Open()

            cmdSurgeryBillOthr.Connection = sqlconnect

            strQuery = strQuery & "SELECT SR_SLNO, "
            strQuery = strQuery & "  SRD_DATE, "
            strQuery = strQuery & "  PD_CODE, "
            strQuery = strQuery & "  NVL(SRN_QTY,0) SRN_QTY, "
            strQuery = strQuery & "  NVL(SRN_RATE,0) SRN_RATE, "
            strQuery = strQuery & "  (NVL(SRN_QTY,0) * NVL(SRN_RATE,0)) GROSS,"
            ' The PDN_AMOUNT column is replaced by the amount minus the copayment. The raw
            ' copayment is still returned separately as RPN_COPAYMENT, so a caller that subtracts
            ' it again would count it twice.
            strQuery = strQuery & "  (NVL(PDN_AMOUNT,0) - (NVL(RPN_COPAYMENT,0))) PDN_AMOUNT, "
            strQuery = strQuery & "  NVL(SRN_DISCOUNT,0) SRN_DISCOUNT, "
            strQuery = strQuery & "  NVL(RPN_COPAYMENT,0) RPN_COPAYMENT, "
            strQuery = strQuery & "  RPC_SCHEME, "
            strQuery = strQuery & "  NVL(SON_REFUND,0) SON_REFUND, "
            strQuery = strQuery & "  PSC_REMARKS,NVL(PSN_TOTTAXCH,0) TAXCH,NVL(PSN_TOTTAXCR,0) TAXCR, "
            strQuery = strQuery & "  Nvl(PSN_TAXSPLIT1,0) Psn_Tottaxsplit1,Nvl(PSN_TAXSPLIT2,0) Psn_Tottaxsplit2, "
            strQuery = strQuery & "  Nvl(Psn_Taxsplit1ch,0) Psn_Taxsplit1ch,Nvl(Psn_Taxsplit2ch,0) Psn_Taxsplit2ch, "
            strQuery = strQuery & "  Nvl(Psn_Taxsplit1cr,0) Psn_Taxsplit1cr,Nvl(Psn_Taxsplit2cr,0) Psn_Taxsplit2cr "
            strQuery = strQuery & "FROM PATSUROTHER "
            strQuery = strQuery & "WHERE SR_SLNO    =? "
            ' A plain SRC_CANCEL <> 'C' test is unknown for NULL in SQL and would drop uncancelled
            ' rows. The explicit IS NULL branch keeps them, and only rows marked 'C' are excluded.
            strQuery = strQuery & "AND (SRC_CANCEL <> 'C' "
            strQuery = strQuery & "OR SRC_CANCEL   IS NULL)"

            cmdSurgeryBillOthr.CommandText = strQuery
            ' A null argument is bound as an empty string so that AddWithValue always receives a
            ' value. The single ? is positional, so this is the only parameter the query may
            ' contain.
            cmdSurgeryBillOthr.Parameters.AddWithValue("?", If(srslno, ""))

            ' The Using block closes the reader before Finally disposes the connection it reads
            ' from.
            Using drSurgeryBillOthr As OleDb.OleDbDataReader = cmdSurgeryBillOthr.ExecuteReader
                dtSurgeryBillOthr.Load(drSurgeryBillOthr)
            End Using

            ' Returning inside Try still runs Finally, so the connection is released before the
            ' caller gets the table.
            Return dtSurgeryBillOthr


        Catch ex As Exception
            ' Callers cannot tell a failure from other outcomes except by the Nothing return
            ' value. The exception is only written to the log, not rethrown.
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdSurgeryBillOthr.Dispose()
            sqlconnect.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Evaluates the database function F_CHK_DUE with the patient number and hocode, and returns
    ''' its single value as a string. If the function yields NULL, CStr on DBNull throws, and the
    ''' method logs the error and returns Nothing.
    ''' </summary>
    Public Function GetDueAmount(ByVal ptno As String, ByVal hocode As String) As String
        Dim objAppSettings As New AppSettings
        Dim cmdGetDueAmount As New OleDb.OleDbCommand()
        Dim sqlconnect As New OleDb.OleDbConnection
        Dim strQuery As String = ""
        Dim str As String = ""


        Try
            sqlconnect.ConnectionString = objAppSettings.GetConnectionString()
            sqlconnect.Open()

            cmdGetDueAmount.Connection = sqlconnect

            ' Selecting from dual produces exactly one row, so ExecuteScalar returns just the
            ' function's value.
            strQuery = "Select F_CHK_DUE( ?,?) from dual"
            cmdGetDueAmount.CommandText = strQuery
            ' The parameters are positional, so ptno must be added before hocode to match the
            ' order of the function's arguments.
            cmdGetDueAmount.Parameters.AddWithValue("?", If(ptno, ""))
            cmdGetDueAmount.Parameters.AddWithValue("?", If(hocode, ""))
            str = CStr(cmdGetDueAmount.ExecuteScalar())
            Return str

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdGetDueAmount.Dispose()
            sqlconnect.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Takes a comma-separated list of receipt serial numbers and returns every matching receipt
    ''' detail line, with product description, group code, master entry flag and doctor name
    ''' attached. Copayment, deduction and all tax columns are reduced by what has already been
    ''' refunded. The Bill CTE gathers the lines, the refund CTE sums their refunds, and the final
    ''' select subtracts one from the other, ordered by RPC_CNT.
    ''' </summary>
    Public Function GetRecieptDetail(ByVal rpcslno As String) As DataTable


        Dim objAppSettings As New AppSettings

        Dim dtBillDetl As DataTable
        Dim cmdPrintReceipt As New OleDb.OleDbCommand()
        Dim sqlconnect As New OleDb.OleDbConnection
        Dim strQuery As String = ""
        dtBillDetl = New Data.DataTable


        Try
            sqlconnect.ConnectionString = objAppSettings.GetConnectionString()
            sqlconnect.Open()

            cmdPrintReceipt.Connection = sqlconnect



            strQuery = " With Bill as "
            strQuery = strQuery & "( "
            strQuery = strQuery & "SELECT  "
            ' A missing quantity defaults to 1, so the rate is derived as gross divided by
            ' quantity without dividing by NULL. For example, gross 500 with a null quantity gives
            ' qty 1 and rate 500, while gross 500 with qty 4 gives rate 125.
            strQuery = strQuery & "  PRODESCRIPTION.PDC_DESC, RECEIPTDETL.PD_CODE, RECEIPTDETL.DO_CODE, NVL (receiptdetl.rpn_qty, '1') rpn_qty, (RECEIPTDETL.RPN_GROAMT / NVL (receiptdetl.rpn_qty, '1')) rpn_rate, "
            strQuery = strQuery & "  RECEIPTDETL.RPN_DISPER, RECEIPTDETL.RPN_DISAMT, opn_deductper, NVL (RPN_DEDUCT, 0) RPN_DEDUCT, RPN_COPAYMENTPER, NVL (RPN_COPAYMENT, 0) RPN_COPAYMENT, "
            strQuery = strQuery & "  NVL (RPC_SCHEME, 'N') RPC_SCHEME, RECEIPTDETL.DA_CODE, nvl(RECEIPTDETL.RPN_NETAMT,0) RPN_NETAMT, nvl(RECEIPTDETL.RPN_GROAMT,0) RPN_GROAMT, RECEIPTDETL.RP_NO,  "
            strQuery = strQuery & "  RECEIPTDETL.RPD_DATE, RECEIPTDETL.RPC_SLNO, RECEIPTDETL.RPC_CNT, RECEIPTDETL.RPC_CACR, RECEIPTDETL.RPC_CODE, NVL (RECEIPTDETL.RPN_OPREFUND, 0) RPN_REFUND,  "
            strQuery = strQuery & "  RECEIPTDETL.RPC_CANCEL, RECEIPTDETL.US_CODE, RECEIPTDETL.BL_CODE, RECEIPTDETL.RPC_PATIENT, rpn_actual, progroup.pc_code, RECEIPTMAST.RPC_ENT,  "
            ' BILLITEM is 'Y' when opc_slno is NULL and 'N' otherwise. NONINS carries the net
            ' amount only for lines whose scheme is 'N' (a missing scheme counts as 'N') and 0 for
            ' scheme lines. CURRENTFIELD is always the constant 0.
            strQuery = strQuery & "  DECODE (NVL (opc_slno, NULL), NULL, 'Y', 'N') billitem, DECODE (NVL (RPC_SCHEME, 'N'), 'N', RECEIPTDETL.RPN_NETAMT, 0) nonins, rpn_cost, 0 currentfield, DOCTOR.DOC_NAME,  "
            strQuery = strQuery & "  NVL (RECEIPTDETL.RPN_TAXPER, 0) TAXPER, NVL (RECEIPTDETL.RPN_TOTTAXCH, 0) TAXCH, NVL (RECEIPTDETL.RPN_TOTTAXCR, 0) TAXCR, NVL (Receiptdetl.Rpn_Taxsplit1, 0) Rpn_Taxsplit1, "
            strQuery = strQuery & "  NVL (Receiptdetl.Rpn_Taxsplit2, 0) Rpn_Taxsplit2, NVL (Receiptdetl.Rpn_Taxsplit1ch, 0) Rpn_Taxsplit1ch, NVL (Receiptdetl.Rpn_Taxsplit2ch, 0) Rpn_Taxsplit2ch, NVL (Receiptdetl.Rpn_Taxsplit1cr, 0) Rpn_Taxsplit1cr, "
            strQuery = strQuery & "  NVL (Receiptdetl.Rpn_Taxsplit2cr, 0) Rpn_Taxsplit2cr "
            strQuery = strQuery & "  FROM RECEIPTDETL, "
            strQuery = strQuery & "       prodescription, "
            strQuery = strQuery & "       progroup, "
            strQuery = strQuery & "       RECEIPTMAST, "
            strQuery = strQuery & "       doctor "
            strQuery = strQuery & " WHERE (    RECEIPTDETL.RPC_SLNO = RECEIPTMAST.RPC_SLNO "
            strQuery = strQuery & "        AND RECEIPTDETL.pd_code = prodescription.pd_code "
            strQuery = strQuery & "        AND prodescription.pg_code = progroup.pg_code "
            ' This is an inner join on DO_CODE, so a detail line whose doctor code has no DOCTOR
            ' row is left out of the result. This differs from GetLabAndGenDetails, which
            ' outer-joins the doctor.
            strQuery = strQuery & "        AND (RECEIPTDETL.DO_CODE = DOCTOR.DO_CODE) "
            ' AddListParameters appends one parameter per listed key while the text is being
            ' built. These are the only ? markers in this query, so their positions line up with
            ' the parameter order.
            strQuery = strQuery & "        AND RECEIPTDETL.RPC_SLNO in(" & AddListParameters(cmdPrintReceipt, rpcslno) & ")) "
            strQuery = strQuery & "        ), "
            ' Refunds are counted only from masters with Rfc_Cacr 'O' and no Roc_Slno, and only
            ' from detail rows whose RFC_CANCEL is NULL. Joining to bill restricts the sums to
            ' lines that the Bill CTE selected.
            strQuery = strQuery & " refund as  "
            strQuery = strQuery & "   ( "
            strQuery = strQuery & "     SELECT bill.rpc_slno,bill.pd_code,bill.Rpc_Cnt, "
            strQuery = strQuery & "      SUM (NVL (a.RPN_RTDEDUCT, 0)) RPN_RTDEDUCT, "
            strQuery = strQuery & "      SUM (NVL (a.RPN_RTCOPAYMENT, 0)) RPN_RTCOPAYMENT, "
            strQuery = strQuery & "      SUM (NVL (a.RFN_TOTTAXCH, 0)) RFN_TOTTAXCH, "
            strQuery = strQuery & "      SUM (NVL (a.RFN_TOTTAXCR, 0)) RFN_TOTTAXCR, "
            strQuery = strQuery & "      SUM (NVL (a.RFN_TAXSPLIT1, 0)) RFN_TAXSPLIT1, "
            strQuery = strQuery & "      SUM ( NVL (a.RFN_TAXSPLIT2, 0)) RFN_TAXSPLIT2, "
            strQuery = strQuery & "      SUM ( NVL (a.RFN_TAXSPLIT1CH, 0)) RFN_TAXSPLIT1CH, "
            strQuery = strQuery & "      SUM (NVL (a.RFN_TAXSPLIT2CH, 0)) RFN_TAXSPLIT2CH, "
            strQuery = strQuery & "      SUM (NVL (a.RFN_TAXSPLIT1CR, 0)) RFN_TAXSPLIT1CR, "
            strQuery = strQuery & "      SUM ( NVL (a.RFN_TAXSPLIT2CR, 0)) RFN_TAXSPLIT2CR "
            strQuery = strQuery & "               FROM refundreceiptdetl a, refundreceiptmast b,bill "
            strQuery = strQuery & "              WHERE     a.Rfc_Slno = b.Rfc_Slno "
            strQuery = strQuery & "                    AND b.Rfc_Cacr = 'O' "
            strQuery = strQuery & "                   AND b.Roc_Slno IS NULL "
            strQuery = strQuery & "                    AND a.RPC_SLNO = bill.rpc_slno "
            strQuery = strQuery & "                    AND a.PD_CODE = bill.pd_code "
            strQuery = strQuery & "                    AND a.Rpc_Cnt = bill.Rpc_Cnt "
            strQuery = strQuery & "                    AND A.RFC_CANCEL IS NULL "
            ' Grouping on the same three keys used in the final join gives at most one refund row
            ' per receipt, product and count. This keeps the outer join below from duplicating
            ' bill lines.
            strQuery = strQuery & "                    group by  bill.rpc_slno,bill.pd_code,bill.Rpc_Cnt "
            strQuery = strQuery & "     ) "
            strQuery = strQuery & "  Select "
            strQuery = strQuery & "        Bill.PDC_DESC, Bill.PD_CODE, Bill.DO_CODE, Bill.RPN_QTY, Bill.RPN_RATE, Bill.RPN_DISPER, Bill.RPN_DISAMT, Bill.OPN_DEDUCTPER,  "
            strQuery = strQuery & "        Bill.RPN_COPAYMENTPER,  Bill.RPC_SCHEME, Bill.DA_CODE, Bill.RPN_NETAMT, Bill.RPN_GROAMT, Bill.RP_NO, Bill.RPD_DATE, Bill.RPC_SLNO, Bill.RPC_CNT, "
            strQuery = strQuery & "        Bill.RPC_CACR, Bill.RPC_CODE, Bill.RPN_REFUND, Bill.RPC_CANCEL, Bill.US_CODE, Bill.BL_CODE, Bill.RPC_PATIENT, Bill.RPN_ACTUAL, Bill.PC_CODE, Bill.RPC_ENT,  "
            strQuery = strQuery & "        Bill.BILLITEM, Bill.NONINS, Bill.RPN_COST, Bill.CURRENTFIELD, Bill.DOC_NAME, Bill.TAXPER,  "
            ' Each adjusted column is the original amount minus the summed refunds, with NVL
            ' keeping the original when nothing was refunded. For example, a copayment of 100 with
            ' refunds of 30 and 20 is returned as 50.
            strQuery = strQuery & "        Bill.RPN_COPAYMENT - NVL (refund.RPN_RTCOPAYMENT, 0) RPN_COPAYMENT, "
            strQuery = strQuery & "        Bill.RPN_DEDUCT- NVL (refund.RPN_RTDEDUCT, 0) RPN_DEDUCT, "
            strQuery = strQuery & "        Bill.TAXCH- NVL (refund.RFN_TOTTAXCH, 0) TAXCH,  "
            strQuery = strQuery & "        Bill.TAXCR - NVL (refund.RFN_TOTTAXCR, 0) TAXCR,  "
            strQuery = strQuery & "        Bill.RPN_TAXSPLIT1- NVL (refund.RFN_TAXSPLIT1, 0) RPN_TAXSPLIT1,  "
            strQuery = strQuery & "        Bill.RPN_TAXSPLIT2 - NVL (refund.RFN_TAXSPLIT2, 0) RPN_TAXSPLIT2,  "
            strQuery = strQuery & "        Bill.RPN_TAXSPLIT1CH - NVL (refund.RFN_TAXSPLIT1CH, 0) RPN_TAXSPLIT1CH, "
            strQuery = strQuery & "        Bill.RPN_TAXSPLIT2CH - NVL (refund.RFN_TAXSPLIT2CH, 0) RPN_TAXSPLIT2CH,  "
            strQuery = strQuery & "        Bill.RPN_TAXSPLIT1CR - NVL (refund.RFN_TAXSPLIT1CR, 0) RPN_TAXSPLIT1CR, "
            strQuery = strQuery & "        Bill.RPN_TAXSPLIT2CR - NVL (refund.RFN_TAXSPLIT2CR, 0)RPN_TAXSPLIT2CR "
            strQuery = strQuery & "        from bill,refund "
            ' The Oracle (+) markers make refund the optional side, so bill lines without any
            ' refund are still returned.
            strQuery = strQuery & "        where bill.rpc_slno=Refund.rpc_slno (+) and bill.pd_code=refund.pd_code(+) and bill.Rpc_Cnt=refund.Rpc_Cnt(+) "
            strQuery = strQuery & "        order by Bill.RPC_CNT "

            cmdPrintReceipt.CommandText = strQuery

            Using drPrintReceipt As OleDb.OleDbDataReader = cmdPrintReceipt.ExecuteReader
                dtBillDetl.Load(drPrintReceipt)
            End Using

            Return dtBillDetl

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdPrintReceipt.Dispose()
            sqlconnect.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Takes a comma-separated list of bill serial numbers and returns the lab and general bill
    ''' lines from Billdetl and Billmast, following the same Bill, Refund, subtract pattern as
    ''' GetRecieptDetail. It also derives a copayment value, a net amount after op refunds, and cess
    ''' net of cess refunds.
    ''' </summary>
    Public Function GetLabAndGenDetails(ByVal bmcslno As String) As DataTable
        Dim objAppSettings As New AppSettings

        Dim dtBillDetl As DataTable
        Dim cmdPrintReceipt As New OleDb.OleDbCommand()
        Dim sqlconnect As New OleDb.OleDbConnection
        Dim strQuery As String = ""
        dtBillDetl = New Data.DataTable


        Try
            sqlconnect.ConnectionString = objAppSettings.GetConnectionString()
            sqlconnect.Open()

            cmdPrintReceipt.Connection = sqlconnect


            strQuery = " With Bill as "
            strQuery = strQuery & "( "
            strQuery = strQuery & "SELECT  "
            strQuery = strQuery & "  Billdetl.Pdn_Rate, NVL (Bmn_Disper, 0) Bmn_Disper, Billdetl.Bmn_Disamt, NVL (Bmn_Deductper, 0) Bmn_Deductper, NVL (Bmn_Deduct, 0) Bmn_Deduct, "
            ' COPAYVAL uses the stored copayment when Bdn_Refundop is 0 or missing. Otherwise it
            ' is 0 for non-scheme lines or a zero copayment percent, and (net minus refundop)
            ' times percent / 100 in the remaining case. For example, net 1000, refundop 200 and
            ' 10% gives 80.
            strQuery = strQuery & "  NVL (Rpn_Copaymentper, 0) Rpn_Copaymentper, NVL (DECODE ( NVL (Bdn_Refundop, 0), 0, NVL (Rpn_Copayment, 0),  "
            strQuery = strQuery & "  DECODE (NVL (Rpc_Scheme, 'N'),'N', 0,DECODE ( NVL (Rpn_Copaymentper, 0), 0, 0, (Billdetl.Bmn_Netamt - NVL (Bdn_Refundop, 0)) * (Rpn_Copaymentper / 100)))),0)Copayval,  "
            strQuery = strQuery & "  NVL (Rpc_Scheme, 'N') Rpc_Scheme, Pdc_Desc, Billdetl.Pd_Code, Pdn_Qty, Billdetl.Bmn_Netamt, NVL (Bdn_Refundop, 0) Bdn_Refundop,  "
            ' NET is the line's net amount minus any op refund. For example, 1000 minus 200 gives
            ' 800, and a missing refund leaves 1000.
            strQuery = strQuery & "  Billdetl.Bmn_Netamt - NVL (Bdn_Refundop, 0) Net, Progroup.Pc_Code, NVL (Rpn_Copayment, 0) Rpn_Copayment, Billdetl.Bmc_Slno, Bmc_Cnt, Bdn_Refund,  "
            strQuery = strQuery & "  DECODE (NVL (Opc_Slno, NULL), NULL, 'Y', 'N') Billitem, Ins_Approvalcode, Bmn_Cost, Lb_Code, Bmc_Approvalreq, 0 Currentfield, Doctor.Doc_Name,  "
            strQuery = strQuery & "  NVL (Bdn_Taxper, 0) Taxper, NVL (Bdn_Tottaxch, 0) Taxch, NVL (Bdn_Tottaxcr, 0) Taxcr, NVL (Bdn_Taxsplit1, 0) Bdn_Taxsplit1, NVL (Bdn_Taxsplit2, 0) Bdn_Taxsplit2,  "
            strQuery = strQuery & "  NVL (Bdn_Taxsplit1ch, 0) Bdn_Taxsplit1ch, NVL (Bdn_Taxsplit2ch, 0) Bdn_Taxsplit2ch, NVL (Bdn_Taxsplit1cr, 0) Bdn_Taxsplit1cr, NVL (Bdn_Taxsplit2cr, 0) Bdn_Taxsplit2cr, "
            strQuery = strQuery & "  Nvl(Billdetl.Bdn_Cessper,0) Cessper,Nvl(Billdetl.Bdn_Totcess,0) Cess "
            strQuery = strQuery & "  FROM Billdetl, "
            strQuery = strQuery & "       Prodescription, "
            strQuery = strQuery & "       Progroup, "
            strQuery = strQuery & "       Billmast, "
            strQuery = strQuery & "       Doctor "
            strQuery = strQuery & " WHERE     (Billdetl.Bmc_Slno = Billmast.Bmc_Slno) "
            strQuery = strQuery & "       AND Billdetl.Pd_Code = Prodescription.Pd_Code "
            strQuery = strQuery & "       AND Prodescription.Pg_Code = Progroup.Pg_Code "
            ' Doctor is outer-joined here, so bill lines without a matching doctor are kept with a
            ' NULL DOC_NAME. The key list is bound through AddListParameters, as in
            ' GetRecieptDetail.
            strQuery = strQuery & "       And (Doctor.Do_Code(+) =Billdetl.BMC_DO_CODE ) And Billdetl.Bmc_Slno In(" & AddListParameters(cmdPrintReceipt, bmcslno) & ") "
            strQuery = strQuery & "), "
            strQuery = strQuery & "Refund as "
            strQuery = strQuery & "( "
            strQuery = strQuery & "  SELECT bill.Bmc_Slno,bill.pd_code,bill.Bmc_Cnt, "
            strQuery = strQuery & "     SUM (NVL (a.RPN_RTDEDUCT, 0)) RPN_RTDEDUCT, "
            strQuery = strQuery & "     SUM (NVL (a.RPN_RTCOPAYMENT, 0)) RPN_RTCOPAYMENT, "
            strQuery = strQuery & "     SUM (NVL (a.RFN_TOTTAXCH, 0)) RFN_TOTTAXCH, "
            strQuery = strQuery & "     SUM (NVL (a.RFN_TOTTAXCR, 0)) RFN_TOTTAXCR, "
            strQuery = strQuery & "     SUM (NVL (a.RFN_TAXSPLIT1, 0)) RFN_TAXSPLIT1, "
            strQuery = strQuery & "     SUM ( NVL (a.RFN_TAXSPLIT2, 0)) RFN_TAXSPLIT2, "
            strQuery = strQuery & "     SUM ( NVL (a.RFN_TAXSPLIT1CH, 0)) RFN_TAXSPLIT1CH, "
            strQuery = strQuery & "     SUM (NVL (a.RFN_TAXSPLIT2CH, 0)) RFN_TAXSPLIT2CH, "
            strQuery = strQuery & "     SUM (NVL (a.RFN_TAXSPLIT1CR, 0)) RFN_TAXSPLIT1CR, "
            strQuery = strQuery & "     SUM ( NVL (a.RFN_TAXSPLIT2CR, 0)) RFN_TAXSPLIT2CR, "
            ' Cess refunds are summed alongside the tax columns so that the final select can
            ' report cess net of refunds.
            strQuery = strQuery & "     Sum(Nvl(A.Rfn_Totcess,0)) Cess "
            strQuery = strQuery & "               FROM Refundbilldetl A, Refundbillmast B,bill "
            strQuery = strQuery & "              WHERE  A.Rfc_Slno = B.Rfc_Slno "
            strQuery = strQuery & "                    AND B.Roc_Slno IS NULL "
            strQuery = strQuery & "                    AND B.Rfc_Cacr = 'O' "
            strQuery = strQuery & "                    AND A.Bmc_Slno = bill.Bmc_Slno "
            strQuery = strQuery & "                    AND A.Pd_Code = bill.Pd_Code "
            strQuery = strQuery & "                    AND A.Bmc_Cnt = bill.Bmc_Cnt "
            strQuery = strQuery & "                    AND A.Rfc_Cancel IS NULL "
            strQuery = strQuery & "                    group by  bill.Bmc_Slno,bill.pd_code,bill.Bmc_Cnt "
            strQuery = strQuery & ")  "
            strQuery = strQuery & "  Select  "
            strQuery = strQuery & "     Bill.PDN_RATE, Bill.BMN_DISPER,  Bill.BMN_DEDUCTPER, Bill.RPN_COPAYMENTPER, Bill.COPAYVAL,  "
            strQuery = strQuery & "     Bill.RPC_SCHEME, Bill.PDC_DESC, Bill.PD_CODE, Bill.PDN_QTY,  Bill.BDN_REFUNDOP, Bill.NET, Bill.PC_CODE,   "
            strQuery = strQuery & "     Bill.BMC_SLNO, Bill.BMC_CNT, Bill.BDN_REFUND, Bill.BILLITEM, Bill.INS_APPROVALCODE, Bill.BMN_COST, Bill.LB_CODE, Bill.BMC_APPROVALREQ,  "
            strQuery = strQuery & "     Bill.CURRENTFIELD, Bill.DOC_NAME, Bill.TAXPER,  "
            strQuery = strQuery & "     Bill.BMN_NETAMT, "
            strQuery = strQuery & "     Bill.BMN_DISAMT, "
            strQuery = strQuery & "     Bill.RPN_COPAYMENT - NVL (refund.RPN_RTCOPAYMENT, 0) RPN_COPAYMENT, "
            strQuery = strQuery & "     Bill.BMN_DEDUCT- NVL (refund.RPN_RTDEDUCT, 0) BMN_DEDUCT, "
            strQuery = strQuery & "     Bill.TAXCH- NVL (refund.RFN_TOTTAXCH, 0) TAXCH,  "
            strQuery = strQuery & "     Bill.TAXCR - NVL (refund.RFN_TOTTAXCR, 0) TAXCR,  "
            strQuery = strQuery & "     Bill.BDN_TAXSPLIT1- NVL (refund.RFN_TAXSPLIT1, 0) BDN_TAXSPLIT1,  "
            strQuery = strQuery & "     Bill.BDN_TAXSPLIT2 - NVL (refund.RFN_TAXSPLIT2, 0) BDN_TAXSPLIT2,  "
            strQuery = strQuery & "     Bill.BDN_TAXSPLIT1CH - NVL (refund.RFN_TAXSPLIT1CH, 0) BDN_TAXSPLIT1CH, "
            strQuery = strQuery & "     Bill.BDN_TAXSPLIT2CH - NVL (refund.RFN_TAXSPLIT2CH, 0) BDN_TAXSPLIT2CH,  "
            strQuery = strQuery & "     Bill.BDN_TAXSPLIT1CR - NVL (refund.RFN_TAXSPLIT1CR, 0) BDN_TAXSPLIT1CR, "
            strQuery = strQuery & "     Bill.BDN_TAXSPLIT2CR - NVL (refund.RFN_TAXSPLIT2CR, 0) BDN_TAXSPLIT2CR, "
            ' CESSPER is passed through unchanged, while CESS is reduced by the refunded cess,
            ' defaulting to no reduction when there is no refund row.
            strQuery = strQuery & "     Bill.Cessper,Bill.Cess - Nvl(Refund.Cess,0) Cess "
            strQuery = strQuery & "   from bill,refund "
            ' The outer join keys match the Refund grouping keys, so each bill line meets at most
            ' one refund row and lines with no refund survive.
            strQuery = strQuery & "        where bill.Bmc_Slno=Refund.Bmc_Slno (+) and bill.pd_code=refund.pd_code(+) and bill.Bmc_Cnt=refund.Bmc_Cnt(+) "
            strQuery = strQuery & "        order by Bill.Bmc_Cnt "


            cmdPrintReceipt.CommandText = strQuery

            Using drPrintReceipt As OleDb.OleDbDataReader = cmdPrintReceipt.ExecuteReader
                dtBillDetl.Load(drPrintReceipt)
            End Using

            Return dtBillDetl

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdPrintReceipt.Dispose()
            sqlconnect.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Turns a comma-separated list into positional OLE DB parameters on cmd and returns "?,?,…"
    ''' for use inside IN (…). Each item is trimmed, and a value wrapped in single quotes loses the
    ''' outer pair and has doubled quotes collapsed. For example, "'R1', 'O''B'" binds R1 and O'B
    ''' and returns "?,?". Null or empty input yields one empty-string parameter and "?". A comma
    ''' inside a quoted value is still treated as a separator.
    ''' </summary>
    Private Shared Function AddListParameters(ByVal cmd As OleDb.OleDbCommand, ByVal values As String) As String
        Dim placeholders As New System.Collections.Generic.List(Of String)
        For Each item As String In If(values, "").Split(","c)
            Dim v As String = item.Trim()
            ' The length check stops a lone "'" from being treated as a quoted pair, since
            ' Substring(1, -1) would throw.
            If v.Length >= 2 AndAlso v.StartsWith("'") AndAlso v.EndsWith("'") Then
                v = v.Substring(1, v.Length - 2).Replace("''", "'")
            End If
            ' Parameters are added in list order because OLE DB binds ? markers by position, not
            ' by name.
            cmd.Parameters.AddWithValue("?", v)
            placeholders.Add("?")
        Next
        Return String.Join(",", placeholders.ToArray())
    End Function



End Class
