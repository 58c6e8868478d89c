' Reads and updates outpatient billing data with Oracle SQL (NVL, DECODE, (+) outer joins, DUAL)
' over OleDb: the printable bill for one receipt serial number, its billed and refunded totals,
' whether the bill already lies inside a closed cash or day-close range, and lookup lists and
' defaults for part payment. Each method opens its own connection from AppSettings, runs
' positional "?" commands, and disposes command and connection in Finally, so no connection or
' transaction is shared between calls. The session's "HoCode" value selects the hospital settings
' in the print and day-close checks, so those two need a live HttpContext with a session. Failures
' are logged through AppSettings.SaveTextToFile; most methods then return Nothing or zero, while
' the refund total rethrows.
Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.Web
Imports Microsoft.VisualBasic
Partial Public Class OPBillDAL

#Region " Methods "

    ''' <summary>
    ''' Returns one row per receipt detail line of the bill, with master, patient, doctor and refund
    ''' figures repeated on each row, and records the print: the first call sets RPC_COLLPRINT to
    ''' 'Y', later calls raise RPN_PRINTCOPY by one. The read and that update run in one
    ''' transaction, so they commit or roll back together.
    ''' </summary>
    Public Function Getopbillprint(ByVal rpcslno As String) As DataTable
        Dim CN As String = ""
        Dim objAppSettings As New AppSettings
        Dim cmdGetOpBillPrint As New OleDbCommand
        Dim tnGetOpBillprint As OleDbTransaction = Nothing
        Dim cnGetopbillprint As OleDbConnection = New OleDbConnection
        Dim DtGetOpbillprint As New DataTable
        ' Replaced by the scalar below; if vw_opparam has no row for the hospital it becomes
        ' Nothing, which is not equal to "Y", so the query falls back to an empty EmpName.
        Dim strPayrollflag As String = "N"
        Try

            cnGetopbillprint.ConnectionString = objAppSettings.GetConnectionString
            cnGetopbillprint.Open()
            cmdGetOpBillPrint.Connection = cnGetopbillprint
            ' The transaction starts before the first query so that both reads and the print
            ' update at the end share it.
            tnGetOpBillprint = cnGetopbillprint.BeginTransaction
            ' OleDb requires a command to carry the connection's pending local transaction,
            ' otherwise executing it fails.
            cmdGetOpBillPrint.Transaction = tnGetOpBillprint
            ' The hospital's payroll flag only decides how the EmpName column is built further
            ' down.
            CN = " select nvl(OPC_PAYROLL,'N') OPC_PAYROLL from vw_opparam where  MH_CODE=? "
            cmdGetOpBillPrint.CommandText = CN
            cmdGetOpBillPrint.Parameters.Clear()
            cmdGetOpBillPrint.Parameters.AddWithValue("@MH_CODE", Convert.ToString(HttpContext.Current.Session("HoCode")))
            strPayrollflag = cmdGetOpBillPrint.ExecuteScalar
            ' The statement is assembled as text; the receipt serial is its only bind parameter,
            ' and the payroll branch only swaps a fixed column expression.
            CN = " SELECT   RECEIPTmast.PT_NO,initcap(receiptmast.PTC_NAME)PTC_NAME,    "
            CN = CN & "             initcap(PATIENT.PTC_LOADD1)PTC_LOADD1,    "
            CN = CN & "             initcap(PATIENT.PTC_LOADD2)PTC_LOADD2,  "
            CN = CN & "             initcap(PATIENT.PTC_LOADD3)PTC_LOADD3,    "
            CN = CN & "             initcap(PATIENT.PTC_LOADD4)PTC_LOADD4,    "
            ' Dots are stripped, the alias is title-cased and ". " appended, e.g. "MR." becomes
            ' "Mr. ".
            CN = CN & "              InitCap(REPLACE(SALUTATION.SAC_ALIAS,'.',''))|| '. ' SAC_ALIAS,  "
            CN = CN & "             PATIENT.PTN_YEARAGE,    "
            CN = CN & "             PATIENT.PTN_MONTHAGE,    "
            CN = CN & "             PATIENT.PTN_DAYAGE, "
            CN = CN & "               PATIENT.PTC_SEX,    "
            CN = CN & "               RECEIPTDETL.RP_NO ,  "
            CN = CN & "          RECEIPTDETL.RPD_DATE ,  "
            CN = CN & "          RECEIPTDETL.RPC_SLNO ,  "
            CN = CN & "          RECEIPTDETL.RPC_CNT ,   "
            CN = CN & "           RECEIPTDETL.RPC_CACR ,   "
            CN = CN & "           RECEIPTDETL.RPC_CODE ,   "
            CN = CN & "           RECEIPTDETL.DO_CODE ,    "
            CN = CN & "          RECEIPTDETL.PD_CODE ,    "
            CN = CN & "          RECEIPTDETL.RPN_GROAMT ,  "
            CN = CN & "          RECEIPTDETL.RPN_DISPER ,  "
            CN = CN & "          RECEIPTDETL.RPN_DISAMT ,  "
            CN = CN & "          RECEIPTDETL.RPN_NETAMT ,  "
            CN = CN & "          RECEIPTDETL.RPN_REFUND ,  "
            CN = CN & "          RECEIPTDETL.RPC_CANCEL ,  "
            CN = CN & "          RECEIPTDETL.US_CODE ,      "
            CN = CN & "          RECEIPTDETL.BL_CODE ,        "
            CN = CN & "          RECEIPTDETL.RPC_PATIENT ,    "
            CN = CN & "          f_con_ptno(RECEIPTmast.PT_NO) PT_NO , "
            CN = CN & "            RECEIPTDETL.DA_CODE, "
            CN = CN & "            SAC_ALIAS||' '|| receiptmast.PTC_NAME PTC_NAME,    "
            CN = CN & "            initcap(procategory.pcc_alias) pcc_alias, "
            CN = CN & "          initcap(PRODESCRIPTION.pdc_desc) pdc_desc, "
            CN = CN & "          receiptmast.us_code  , "
            CN = CN & "             receiptmast.cu_code , "
            CN = CN & "             nvl(receiptmast.RPN_TOTCOPAYMENT,0) RPN_TOTCOPAYMENT, "
            CN = CN & "             nvl(receiptmast.RPN_PTPAYABLE,0) RPN_PTPAYABLE, "
            CN = CN & "             nvl(receiptmast.RPN_CREDIT,0) RPN_CREDIT, "
            CN = CN & "             nvl(receiptdetl.RPC_SCHEME,'N') RPC_SCHEME, "
            CN = CN & "             ins_slno, "
            CN = CN & "             nvl(receiptmast.RPN_TOTDEDUCT,0) RPN_TOTDEDUCT, "
            CN = CN & "         receiptmast.sc_code,receiptmast.CU_CODE,initcap(currancy), "
            ' Age shows only the largest non-zero unit plus sex: 45 years female gives "45Y/F", 0
            ' years 3 months male gives "3M/M", and 2 years 5 months gives "2Y/"; any PTC_SEX
            ' other than 'M' prints 'F', and all-zero ages give " " before the sex letter.
            CN = CN & "         INITCAP(USC_ALIAS)USC_ALIAS,INITCAP(CNC_DESC)CNC_DESC,(DECODE ( "
            CN = CN & "             NVL (ptN_YEARAGE, 0), "
            CN = CN & "             0, DECODE ( "
            CN = CN & "                   NVL (ptN_MONTHAGE, 0), "
            CN = CN & "                   0, DECODE (NVL (ptN_DAYAGE, 0), "
            CN = CN & "                              0, ' ', "
            CN = CN & "                              TO_CHAR (ptN_DAYAGE) || 'D/'), "
            CN = CN & "                   TO_CHAR (ptN_MONTHAGE) || 'M/'), "
            CN = CN & "             TO_CHAR (ptN_YEARAGE) || 'Y/') "
            CN = CN & "          || DECODE (ptc_sex, 'M', 'M', 'F')) "
            CN = CN & "            Age, "
            CN = CN & "              INITCAP (department.DPC_DESC) DPC_DESC, "
            CN = CN & "         INITCAP (department.DPC_ALIAS) DPC_ALIAS, "
            CN = CN & "               'Dr.' || INITCAP (doc_name) doc_name , receiptmast.sc_code,"
            ' Gross refunded for this detail line, matched on serial, count and product code;
            ' refunds flagged 'C' are skipped and the outer NVL turns "no refunds" into 0.
            CN = CN & " (Nvl((Select Sum(Nvl(Refundreceiptdetl.Rpn_Groamt,0)) From "
            CN = CN & "Refundreceiptdetl Where Rpc_Slno = Receiptdetl.Rpc_Slno "
            CN = CN & "And Rpc_Cnt = Receiptdetl.Rpc_Cnt And Pd_Code = Receiptdetl.Pd_Code And Nvl(Rfc_Cancel,'N')<> 'C'),0)) Refund, "
            CN = CN & "NVL(OPADVANCE.ARN_AMOUNT, 0) ARN_AMOUNT, "
            CN = CN & " NVL(RECEIPTMAST.RPN_TOTTAX,0)TaxAmtMast,NVL(RECEIPTMAST.RPN_TAXSPLIT1,0)TaxSplit1AmtMast,NVL(RECEIPTMAST.RPN_TAXSPLIT2,0)TaxSplit2AmtMast, "
            CN = CN & " TAX.TXC_DESC,NVL(RECEIPTDETL.RPN_TOTTAX,0)TaxAmtDetl, "
            CN = CN & " (Nvl((Select Sum(Nvl(Refundreceiptdetl.RFN_TOTTAX,0)) From "
            CN = CN & "Refundreceiptdetl Where Rpc_Slno = Receiptdetl.Rpc_Slno "
            CN = CN & "And Rpc_Cnt = Receiptdetl.Rpc_Cnt And Pd_Code = Receiptdetl.Pd_Code And Nvl(Rfc_Cancel,'N')<> 'C'),0)) RefundTaxDetl, "
            ' The master-level refund columns sum over every non-cancelled refund of the whole
            ' receipt, so they repeat unchanged on each detail row.
            CN = CN & " (Nvl((Select Sum(Nvl(RefundReceiptMast.RFN_TAXSPLIT1,0)) From "
            CN = CN & "RefundReceiptMast Where Rpc_Slno = ReceiptMast.Rpc_Slno "
            CN = CN & "And Nvl(Rfc_Cancel,'N')<> 'C'),0)) RefundTaxSplit1Mast, "
            CN = CN & " (Nvl((Select Sum(Nvl(RefundReceiptMast.RFN_TAXSPLIT2,0)) From "
            CN = CN & "RefundReceiptMast Where Rpc_Slno = ReceiptMast.Rpc_Slno "
            CN = CN & "And Nvl(Rfc_Cancel,'N')<> 'C'),0)) RefundTaxSplit2Mast, "
            CN = CN & " (Nvl((Select Sum(Nvl(RefundReceiptMast.RPN_RTPTPAYABLE,0)) From "
            CN = CN & "RefundReceiptMast Where Rpc_Slno = ReceiptMast.Rpc_Slno "
            CN = CN & "And Nvl(Rfc_Cancel,'N')<> 'C'),0)) PatientRefudable, "
            ' Deductible and co-payment refunds are added per refund row before summing, giving
            ' one combined figure.
            CN = CN & " (Nvl((Select Sum(Nvl(RefundReceiptMast.RPN_RTTOTDEDUCT,0)+Nvl(RefundReceiptMast.RPN_RTTOTCOPAYMENT,0)) From "
            CN = CN & "RefundReceiptMast Where Rpc_Slno = ReceiptMast.Rpc_Slno "
            CN = CN & "And Nvl(Rfc_Cancel,'N')<> 'C'),0)) RefundCopayDeduct, "

            CN = CN & " (Nvl((Select Sum(Nvl(RefundReceiptMast.RPN_RTCREDIT,0)) From "
            CN = CN & "RefundReceiptMast Where Rpc_Slno = ReceiptMast.Rpc_Slno "
            CN = CN & "And Nvl(Rfc_Cancel,'N')<> 'C'),0)) CreditRefundable, "
            ' These two columns drive the print-tracking update after the read; NVL ensures the
            ' comparison and the integer conversion below never see null.
            CN = CN & " NVL(RECEIPTMAST.RPC_COLLPRINT,'N') RPC_COLLPRINT,NVL(RECEIPTMAST.RPN_PRINTCOPY,0) RPN_PRINTCOPY ,CUSTOMER.CUC_NAME,  "
            CN = CN & " NVL(RECEIPTMAST.rpn_advamount,0) rpn_advamount, "
            CN = CN & "Patient.Ptc_Empid EmployeeID, "

            ' With payroll enabled the employee name comes from a scalar subquery matching the
            ' trimmed alias to the patient's employee ID; a scalar subquery must return at most
            ' one row or Oracle raises an error, which rolls everything back here.
            If strPayrollflag = "Y" Then
                CN = CN & "(Select Emc_Alias || ' ' || Emc_Name From Payemploymast Employmast Where Trim(Emc_Alias) = Trim(Patient.Ptc_Empid)) EmpName "
            Else
                CN = CN & "'' EmpName "
            End If

            CN = CN & "    FROM RECEIPTDETL,PRODESCRIPTION,progroup,procategory,receiptmast,salutation,patient  ,hospital,OPCOUNTER,USERS, "
            CN = CN & "    doctor,speciality,department,OPADVANCE,TAX,CUSTOMER "

            CN = CN & "WHERE ( RECEIPTDETL.RPC_SLNO = ? )and "
            CN = CN & "      RECEIPTDETL.RPC_SLNO=receiptmast.rpc_slno and "
            ' (+) makes patient, doctor, speciality, department, advance, tax and customer
            ' optional, giving nulls instead of dropped lines; users, counter, salutation and the
            ' product tables are inner joins, so a receipt missing any of them returns no rows and
            ' gets no print update.
            CN = CN & "      patient.pt_no(+)=receiptmast.pt_no and "
            CN = CN & "        users.us_code=receiptmast.us_code and "
            CN = CN & "        receiptmast.cn_code=opcounter.cn_code and "
            CN = CN & "       ( PROGROUP.PC_CODE = PROCATEGORY.PC_CODE ) and  "
            CN = CN & "      ( PRODESCRIPTION.PG_CODE = PROGROUP.PG_CODE ) and "
            CN = CN & "          RECEIPTDETL.PD_CODE=PRODESCRIPTION.PD_CODE and "
            CN = CN & "          salutation.sa_code=receiptmast.sa_code  and "
            CN = CN & "          DOCTOR.DO_CODE (+)=RECEIPTDETL.DO_CODE and "
            CN = CN & "          SPECIALITY.SP_CODE (+)=DOCTOR.SP_CODE  and "
            CN = CN & "          DEPARTMENT.DP_CODE (+)=SPECIALITY.DP_CODE AND "

            CN = CN & "          RECEIPTMAST.RPC_ARSLNO = OPADVANCE.AR_SLNO(+) AND "
            CN = CN & "          RECEIPTDETL.RPC_TAXCODE = TAX.TX_CODE(+) "
            CN = CN & "        AND RECEIPTMAST.CU_CODE=CUSTOMER.CU_CODE(+)"

            cmdGetOpBillPrint.CommandText = CN
            cmdGetOpBillPrint.Parameters.Clear()
            ' A Nothing serial is sent as an empty string so the parameter always has a value.
            cmdGetOpBillPrint.Parameters.AddWithValue("@RPC_SLNO", If(rpcslno, ""))
            Using objReader As OleDbDataReader = cmdGetOpBillPrint.ExecuteReader()
                DtGetOpbillprint.Load(objReader)
            End Using

            ' The update runs only when the bill was found; the flag and copy count are read from
            ' the first row because master fields repeat on every row.
            If Not IsNothing(DtGetOpbillprint) AndAlso DtGetOpbillprint.Rows.Count > 0 Then
                Dim blnBillprint As Boolean = IIf(DtGetOpbillprint.Rows(0)("RPC_COLLPRINT") = "Y", True, False)
                cmdGetOpBillPrint.Parameters.Clear()
                If blnBillprint = False Then
                    CN = " UPDATE RECEIPTMAST SET RPC_COLLPRINT='Y' WHERE RPC_SLNO=?  "
                    cmdGetOpBillPrint.Parameters.AddWithValue("@RPC_SLNO", If(rpcslno, ""))

                Else
                    ' On a repeat print the stored count goes up by one, e.g. 2 becomes 3; the
                    ' first print sets only the flag, so the second print stores 1 when the count
                    ' was 0.
                    Dim strPrintCopy As Integer = CInt(DtGetOpbillprint.Rows(0)("RPN_PRINTCOPY").ToString) + 1
                    CN = " UPDATE RECEIPTMAST SET RPN_PRINTCOPY=? WHERE RPC_SLNO=?  "
                    cmdGetOpBillPrint.Parameters.AddWithValue("@RPN_PRINTCOPY", strPrintCopy)
                    cmdGetOpBillPrint.Parameters.AddWithValue("@RPC_SLNO", If(rpcslno, ""))
                End If
                cmdGetOpBillPrint.CommandText = CN
                cmdGetOpBillPrint.ExecuteNonQuery()
            End If


            ' The returned table holds the values read before the update, so on a first print the
            ' caller still sees RPC_COLLPRINT = 'N' and can tell an original from a copy.
            tnGetOpBillprint.Commit()
            cnGetopbillprint.Close()
            Return DtGetOpbillprint

        Catch Ex As Exception

            ' Rollback undoes any print update; the caller then gets Nothing, which differs from
            ' the empty table returned for an unknown serial.
            If tnGetOpBillprint IsNot Nothing Then tnGetOpBillprint.Rollback()
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & Ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, Ex, "", "")
            Return Nothing
        Finally
            ' Dispose also releases the connection on the failure path, where the Close above is
            ' never reached.
            cmdGetOpBillPrint.Dispose()
            cnGetopbillprint.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Refunded total of a bill: net amount plus tax over its refund detail rows, counting only
    ''' rows whose cancel flag is 'N' or null. Any other flag value is left out here, while the
    ''' print query skips only 'C'. Example: refunds of 100 + 5 tax and 50 + 2.5 tax give 157.5; no
    ''' refund rows give 0 through the outer NVL.
    ''' </summary>
    Public Function GetAmountBillRefund(ByVal rpcslno As String) As Decimal
        Dim CN As String = ""
        Dim objAppSettings As New AppSettings
        Dim cmdGetAmountBillRefund As New OleDbCommand
        Dim cnGetAmountBillRefund As OleDbConnection = New OleDbConnection
        Dim BilledAmount As Decimal = 0.0
        Try
            cnGetAmountBillRefund.ConnectionString = objAppSettings.GetConnectionString
            cnGetAmountBillRefund.Open()
            cmdGetAmountBillRefund.Connection = cnGetAmountBillRefund

            CN = " SELECT nvl(SUM(NVL(RPN_NETAMT,0) + NVL(RFN_TOTTAX,0)),0) REFUNDAMT FROM REFUNDRECEIPTDETL  "
            CN = CN & "WHERE RPC_SLNO =? And NVL ( RFC_cancel , 'N' ) ='N'  "
            cmdGetAmountBillRefund.CommandText = CN
            cmdGetAmountBillRefund.Parameters.AddWithValue("@RPC_SLNO", If(rpcslno, ""))
            ' The scalar comes back as Object and is converted implicitly to Decimal; the outer
            ' NVL keeps it from being DBNull.
            BilledAmount = cmdGetAmountBillRefund.ExecuteScalar
            Return BilledAmount
        Catch Ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & Ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, Ex, "", "")
            ' A failure is passed on, so it does not read as a bill with nothing refunded.
            Throw
        Finally
            cmdGetAmountBillRefund.Dispose()
            cnGetAmountBillRefund.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Billed total of a bill: net amount plus tax from the receipt master, leaving out cancelled
    ''' bills. With no outer NVL, a missing or cancelled bill makes SUM return null; converting
    ''' DBNull to Decimal then fails and the Catch logs it and returns 0, the same result as a
    ''' database error.
    ''' </summary>
    Public Function GetAmountBilled(ByVal rpcslno As String) As Decimal
        Dim CN As String = ""
        Dim objAppSettings As New AppSettings
        Dim cmdGetAmountBilled As New OleDbCommand
        Dim cnGetAmountBilled As OleDbConnection = New OleDbConnection
        Dim BilledAmount As Decimal = 0.0
        Try
            cnGetAmountBilled.ConnectionString = objAppSettings.GetConnectionString
            cnGetAmountBilled.Open()
            cmdGetAmountBilled.Connection = cnGetAmountBilled


            CN = " SELECT SUM(NVL(RPN_NETAMT,0) + NVL(RPN_TOTTAX,0)) BILLEDAMOUNT FROM RECEIPTMAST  "
            CN = CN & " WHERE RPC_SLNO =? And NVL(RPC_CANCEL,'N') ='N'  "
            cmdGetAmountBilled.CommandText = CN
            cmdGetAmountBilled.Parameters.AddWithValue("@RPC_SLNO", If(rpcslno, ""))
            BilledAmount = cmdGetAmountBilled.ExecuteScalar
            Return BilledAmount
        Catch Ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & Ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, Ex, "", "")
            Return 0.0
        Finally
            cmdGetAmountBilled.Dispose()
            cnGetAmountBilled.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns, as a string, how many close records cover this bill; "0" means it is not yet
    ''' closed, Nothing means the check failed. The hospital's user-wise cash-close setting chooses
    ''' between a per-user cash close and a per-counter day close.
    ''' </summary>
    Public Function GetOPdaycloseOPBill(ByVal rpcslno As String, ByVal counter As String) As String
        Dim CN As String = ""
        Dim CNT As String = ""
        Dim DtBillBatch As DataTable
        Dim ClsDbFunctions As ClassDbFunctions
        Dim objAppSettings As New AppSettings
        Dim cmdGetOpdaycloseOPBill As New OleDbCommand
        Dim cnGetopdaycloseOPBill As OleDbConnection = New OleDbConnection
        Dim strCashclose As String

        DtBillBatch = New DataTable
        ClsDbFunctions = New ClassDbFunctions

        Try

            cnGetopdaycloseOPBill.ConnectionString = objAppSettings.GetConnectionString
            cnGetopdaycloseOPBill.Open()
            cmdGetOpdaycloseOPBill.Connection = cnGetopdaycloseOPBill

            CN = "Select Nvl(Mhc_Userwisecashclose,'N') Hoc_Userwisecashclose From Multihospital Where Mh_Code = ? "
            cmdGetOpdaycloseOPBill.CommandText = CN
            cmdGetOpdaycloseOPBill.Parameters.Clear()
            cmdGetOpdaycloseOPBill.Parameters.AddWithValue("@MH_CODE", Convert.ToString(HttpContext.Current.Session("HoCode")))
            strCashclose = cmdGetOpdaycloseOPBill.ExecuteScalar

            ' User-wise mode needs the bill's user and billing day first, because cash-close
            ' batches belong to a user and a date.
            If strCashclose = "Y" Then

                ' Trunc drops the time so the date comparison below starts at the start of the
                ' billing day.
                CN = "Select Us_Code,Trunc(Rpd_Date) Rpd_Date From Receiptmast Where Rpc_Slno = ?"
                cmdGetOpdaycloseOPBill.CommandText = CN
                cmdGetOpdaycloseOPBill.Parameters.Clear()
                cmdGetOpdaycloseOPBill.Parameters.AddWithValue("@RPC_SLNO", If(rpcslno, ""))

                Using objReader As OleDbDataReader = cmdGetOpdaycloseOPBill.ExecuteReader()
                    DtBillBatch.Load(objReader)
                End Using

                If DtBillBatch.Rows.Count > 0 Then
                    ' Counts 'OP Billing' cash-close batches of that user dated on or after the
                    ' bill's day whose inclusive serial range contains this bill.
                    CN = "Select Count(*) "
                    CN = CN & "From Cashclosemast, "
                    CN = CN & "  Cashclosedetl "
                    CN = CN & "Where Cashclosemast.Cmc_Slno    = Cashclosedetl.Cmc_Slno "
                    CN = CN & "And Cashclosemast.Us_Code       = ? "
                    CN = CN & "And Cashclosemast.Cmd_Date     >=  To_Date( ?,'dd/mm/yyyy hh12:mi:ss AM')"
                    CN = CN & "And Cashclosedetl.Cdc_Transtype = 'OP Billing' "
                    CN = CN & "And ? Between Cashclosedetl.Cdc_From_Sl And Cashclosedetl.Cdc_To_Sl"
                    cmdGetOpdaycloseOPBill.Parameters.Clear()
                    cmdGetOpdaycloseOPBill.Parameters.AddWithValue("@US_CODE", DtBillBatch.Rows(0).Item("Us_Code").ToString)
                    ' The bill date is sent as a dd/MM/yyyy string and turned back into a date by
                    ' To_Date in the query.
                    cmdGetOpdaycloseOPBill.Parameters.AddWithValue("@CMD_DATE", ClsDbFunctions.GetDateString(CDate(DtBillBatch.Rows(0).Item("Rpd_Date")), "dd/MM/yyyy"))
                    cmdGetOpdaycloseOPBill.Parameters.AddWithValue("@RPC_SLNO", If(rpcslno, ""))
                    cmdGetOpdaycloseOPBill.CommandText = CN
                    CNT = cmdGetOpdaycloseOPBill.ExecuteScalar
                Else
                    ' An unknown serial in this mode reports "0", not closed.
                    CNT = "0"
                End If

            Else
                ' Counter-wise mode counts day-close records of the given counter whose inclusive
                ' receipt range contains the serial; the bill's own user and date are not used.
                CN = "Select Count(*) From Opdayclose Where ? Between Opdayclose.Dac_From_Rp And Opdayclose.Dac_To_Rp And Opdayclose.Cn_Code =? "
                cmdGetOpdaycloseOPBill.CommandText = CN
                cmdGetOpdaycloseOPBill.Parameters.Clear()
                cmdGetOpdaycloseOPBill.Parameters.AddWithValue("@RPC_SLNO", If(rpcslno, ""))
                cmdGetOpdaycloseOPBill.Parameters.AddWithValue("@CN_CODE", If(counter, ""))
                CNT = cmdGetOpdaycloseOPBill.ExecuteScalar
            End If

            ' COUNT comes back as a number and is converted implicitly to the string result, e.g.
            ' "1".
            Return CNT

        Catch Ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & Ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, Ex, "", "")
            ' Nothing here is distinct from "0", so callers can tell a failed check from an open
            ' bill.
            Return Nothing
        Finally
            cmdGetOpdaycloseOPBill.Dispose()
            cnGetopdaycloseOPBill.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Active customers with CUC_INSURANCE 'H', sorted by name, as a list for part-payment
    ''' selection.
    ''' </summary>
    Public Function GetcustomerforPartPay() As DataTable
        Dim CN As String = ""
        Dim DtGetcustomerforps As DataTable
        Dim objAppSettings As New AppSettings
        Dim cmdGetcustomerforpartpay As New OleDbCommand
        Dim cnGetcustomerforpartpay As OleDbConnection = New OleDbConnection
        Try
            DtGetcustomerforps = New DataTable
            cnGetcustomerforpartpay.ConnectionString = objAppSettings.GetConnectionString
            cnGetcustomerforpartpay.Open()

            cmdGetcustomerforpartpay.Connection = cnGetcustomerforpartpay
            CN = " SELECT  CUSTOMER.CU_CODE, CUSTOMER.CUC_NAME ,     "
            CN = CN & "     CUSTOMER.CUC_ALIAS               FROM CUSTOMER    "
            CN = CN & "        WHERE CUSTOMER.CUC_STATUS = 'Y' and CUC_INSURANCE='H'   "
            CN = CN & "             ORDER BY CUSTOMER.CUC_NAME         ASC   "


            cmdGetcustomerforpartpay.CommandText = CN
            Using objReader As OleDbDataReader = cmdGetcustomerforpartpay.ExecuteReader()
                DtGetcustomerforps.Load(objReader)
            End Using


            Return DtGetcustomerforps

        Catch Ex As Exception


            ' On failure the caller gets Nothing rather than an empty table.
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & Ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, Ex, "", "")
            Return Nothing
        Finally
            cmdGetcustomerforpartpay.Dispose()
            cnGetcustomerforpartpay.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Active banks (BKC_STATUS 'Y') with code and description, unsorted, for the part-payment
    ''' deposit list.
    ''' </summary>
    Public Function GetbankdepforPartPay() As DataTable
        Dim CN As String = ""
        Dim DtGetbankdepforpp As DataTable
        Dim objAppSettings As New AppSettings
        Dim cmdGetbankdepforpartpay As New OleDbCommand
        Dim cnGetbankdepforpartpay As OleDbConnection = New OleDbConnection
        Try
            DtGetbankdepforpp = New DataTable
            cnGetbankdepforpartpay.ConnectionString = objAppSettings.GetConnectionString
            cnGetbankdepforpartpay.Open()

            cmdGetbankdepforpartpay.Connection = cnGetbankdepforpartpay

            CN = " select BKC_CODE, BKC_DESC from BANKMAST where BKC_STATUS='Y'   "


            cmdGetbankdepforpartpay.CommandText = CN
            Using objReader As OleDbDataReader = cmdGetbankdepforpartpay.ExecuteReader()
                DtGetbankdepforpp.Load(objReader)
            End Using


            Return DtGetbankdepforpp

        Catch Ex As Exception

            ' On failure the caller gets Nothing rather than an empty table.
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & Ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, Ex, "", "")
            Return Nothing
        Finally
            cmdGetbankdepforpartpay.Dispose()
            cnGetbankdepforpartpay.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' The receipt number comes entirely from the database function GEN_OPRECEIPT_NO for the given
    ''' hospital code, selected from DUAL; no transaction is opened here.
    ''' </summary>
    Public Function GenOPrcptno(ByVal mhcode As String) As String
        Dim GenRpNo As String
        Dim CN As String = ""
        Dim objAppSettings As New AppSettings
        Dim cmdGetOpRcptno As New OleDbCommand
        Dim cnGetOprcptno As OleDbConnection = New OleDbConnection
        Try
            GenRpNo = ""
            cnGetOprcptno.ConnectionString = objAppSettings.GetConnectionString
            cnGetOprcptno.Open()
            cmdGetOpRcptno.Connection = cnGetOprcptno

            CN = "select GEN_OPRECEIPT_NO(?) from dual "
            cmdGetOpRcptno.CommandText = CN
            cmdGetOpRcptno.Parameters.AddWithValue("@MH_CODE", If(mhcode, ""))

            ' The function result is converted implicitly to String; a Nothing code is sent as an
            ' empty string.
            GenRpNo = cmdGetOpRcptno.ExecuteScalar

            Return GenRpNo

        Catch Ex As Exception


            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & Ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, Ex, "", "")
            ' Nothing on failure; callers should check it before using it as a receipt number.
            Return Nothing
        Finally
            cmdGetOpRcptno.Dispose()
            cnGetOprcptno.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the code of the active 'H' customer only when exactly one exists, so a part payment
    ''' can default to it; with none or several, e.g. a count of 2, it returns "".
    ''' </summary>
    Public Function GetCucodeforpartpay() As String
        Dim customercode As String
        Dim CN As String = ""
        Dim objAppSettings As New AppSettings
        Dim cmdGetCucodeforpartpay As New OleDbCommand
        Dim cnGetCucodeforpartpay As OleDbConnection = New OleDbConnection
        Dim count As Integer = 0
        Try

            customercode = ""

            cnGetCucodeforpartpay.ConnectionString = objAppSettings.GetConnectionString
            cnGetCucodeforpartpay.Open()
            cmdGetCucodeforpartpay.Connection = cnGetCucodeforpartpay

            CN = "select count(cu_code)  from customer where CUC_INSURANCE ='H' and CUC_STATUS ='Y' "
            cmdGetCucodeforpartpay.CommandText = CN

            ' IIf evaluates both branches, so the count query runs twice; COUNT always returns a
            ' number, so the DBNull branch is not taken.
            count = IIf(IsDBNull(cmdGetCucodeforpartpay.ExecuteScalar), "", cmdGetCucodeforpartpay.ExecuteScalar)

            If count = 1 Then
                ' With exactly one matching row, MAX simply returns that row's code.
                CN = "select max ( cu_code)  from customer where CUC_INSURANCE ='H' and CUC_STATUS ='Y' "
                cmdGetCucodeforpartpay.CommandText = CN
                customercode = IIf(IsDBNull(cmdGetCucodeforpartpay.ExecuteScalar), "", cmdGetCucodeforpartpay.ExecuteScalar)
            End If
            Return customercode

        Catch Ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & Ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, Ex, "", "")
            ' Nothing on failure differs from "" for "no single customer", so callers must handle
            ' both.
            Return Nothing
        Finally
            cmdGetCucodeforpartpay.Dispose()
            cnGetCucodeforpartpay.Dispose()
        End Try

    End Function


#End Region

End Class
