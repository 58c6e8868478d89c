' Records one insurance receipt line against a bill and reconciles it with the receipt's master
' totals, all inside one OleDb transaction on a shared connection and command.
' InsertRecieptBillDetails numbers and inserts the detail row, then adjusts the collection master.
' It marks a matching e-claim sub-record when the bill's latest claim status is 'S'. It then runs
' a chain of balance checks before committing. The two shared helpers prepare input for the SQL:
' EscapeSqlQuote for values concatenated into literals and ToDbValue for positional parameters.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web


Partial Public Class InsuranceDAL

    ''' <summary>
    ''' Returns an Object whose kind depends on the path: the receipt master's remaining balance as
    ''' a number after commit, a message string when a check fails, or Nothing when an exception is
    ''' caught. Callers must tell these apart by type or value.
    ''' </summary>
    Public Function InsertRecieptBillDetails(ByVal _receiptDto As ReceiptBillDetailsDto)
        Dim objAppData As AppSettings = New AppSettings
        Dim sSql As String
        Dim sMessage As String
        Dim tran As OleDbTransaction
        ' Connection and command are created up front so the Finally block can dispose them on
        ' every exit path, including the early returns.
        Dim oConn As OleDbConnection = New OleDbConnection()
        Dim oCmd As OleDbCommand = New OleDbCommand()
        Dim dtReciept As DataTable = New DataTable
        Dim dtClaim As DataTable = New DataTable
        Dim dblExtraAmount As Double = 0
        Dim dblExtAmt As Double = 0
        Dim dblPaidAmt As Double = 0
        Dim dblBalanceAmt As Double = 0
        Dim dblWrkBalanceAmt As Double = 0
        Dim dblPendingAmt As Double = 0
        Dim strClaimNo As String = ""
        Dim strBillSlno As String = ""
        Dim strMessage As String = ""
        Dim strModule As String = ""
        Dim intSubno As Integer
        Dim strClaimsts As String
        sSql = ""
        Try
            ' The connection string comes from AppSettings. Every statement below reuses oCmd on
            ' this one connection and transaction.
            oConn.ConnectionString = objAppData.GetConnectionString()
            oConn.Open()
            oCmd.Connection = oConn
            ' The numbering query, insert, master update, claim update and detail update all share
            ' this transaction. A later check that rolls back undoes every write before it.
            tran = oConn.BeginTransaction
            oCmd.Transaction = tran

            ' Next detail sequence for the receipt. If the highest RCN_SL is 3, this yields 4. If
            ' the receipt has no details yet, NVL turns the NULL max into 0, giving 1.
            sSql = sSql & " select NVL(MAX(RCN_SL),0)+1 from RECPCOLLECTIONDETL where RCC_SLNO='" & EscapeSqlQuote(_receiptDto.RecieptSlno) & "'  "
            oCmd.CommandText = sSql
            ' The sequence is stored back on the DTO so the Rcn_Balance update later can target
            ' exactly this inserted row.
            _receiptDto.Order = Long.Parse(oCmd.ExecuteScalar())

            sSql = " INSERT INTO RECPCOLLECTIONDETL (RCC_SLNO, "
            sSql = sSql & "                                MODULES, "
            sSql = sSql & "                                RCN_SL, "
            sSql = sSql & "                                RC_NO, "
            sSql = sSql & "                                RCD_DATE, "
            sSql = sSql & "                                MODULESLNO, "
            sSql = sSql & "                                OU_CODE, "
            sSql = sSql & "                                CN_CODE, "
            sSql = sSql & "                                RCN_AMOUNT, "
            sSql = sSql & "                                RCN_DISPUT, "
            sSql = sSql & "                                PT_NO, "
            sSql = sSql & "                                IP_NO, "
            sSql = sSql & "                                PTC_PTNAME, "
            sSql = sSql & "                                RCC_CANCEL, "
            sSql = sSql & "                                BILLNO, "
            sSql = sSql & "                                BILLDATE, "
            sSql = sSql & "                                RDN_DISCOUNT, "
            sSql = sSql & "                                RCD_ENTEREDDATE, "
            sSql = sSql & "                                RCC_TYPE, "
            sSql = sSql & "                                RCN_PENDAMT, "
            sSql = sSql & "                                RCN_EXTAMT, "
            sSql = sSql & "                                RCC_REMARKS, "
            sSql = sSql & "                                RCC_CLAIMNO, "
            sSql = sSql & "                                MH_CODE, "
            sSql = sSql & "                                RCC_CLAIMSTATUS, "
            sSql = sSql & "                                RJC_REASON, "
            sSql = sSql & "                                RJC_CODE, "
            sSql = sSql & "                                US_CODE, "
            sSql = sSql & "                                RCD_EDITDATE, "
            sSql = sSql & "                                RSN_TDS "
            sSql = sSql & "  )   VALUES ('" & EscapeSqlQuote(_receiptDto.RecieptSlno) & "', "
            sSql = sSql & "                                '" & EscapeSqlQuote(_receiptDto.Modules) & "', "
            sSql = sSql & "                                '" & _receiptDto.Order & "', "
            sSql = sSql & "                                '" & EscapeSqlQuote(_receiptDto.ReciepNo) & "', "
            ' Dates are formatted with the invariant culture so the text matches the to_date mask
            ' whatever the server's regional settings are.
            sSql = sSql & "  to_date('" + _receiptDto.RecieptDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "','dd/MM/yyyy'), "
            sSql = sSql & "                                '" & EscapeSqlQuote(_receiptDto.BillSLNO) & "', "
            sSql = sSql & "                                '" & EscapeSqlQuote(_receiptDto.Oucode) & "', "
            sSql = sSql & "                                '" & EscapeSqlQuote(_receiptDto.CounterCode) & "', "
            ' OleDb binds '?' placeholders by position, not by name. The five placeholders must
            ' stay in the same order as the AddWithValue calls: amount, write-off, discount,
            ' pending (rejected) amount, extra amount.
            sSql = sSql & "                                ?, "
            sSql = sSql & "                                ?, "
            sSql = sSql & "                                '" & EscapeSqlQuote(_receiptDto.PatientNo) & "', "
            sSql = sSql & "                                '" & EscapeSqlQuote(_receiptDto.IPNo) & "', "
            sSql = sSql & "                                '" & EscapeSqlQuote(_receiptDto.PatientName) & "',"
            sSql = sSql & "                                '" & EscapeSqlQuote(_receiptDto.CancelStatus) & "', "
            sSql = sSql & "                                '" & EscapeSqlQuote(_receiptDto.BillNo) & "', "
            sSql = sSql & "  to_date('" + _receiptDto.BillDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "','dd/MM/yyyy'), "
            sSql = sSql & "                                ?, "
            ' A 12-hour clock with an AM/PM marker is used here, matching the hh12:mi:ss am mask
            ' on the Oracle side.
            sSql = sSql & "  to_date('" + _receiptDto.EnterDate.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) + "','dd/MM/yyyy hh12:mi:ss am'), "
            ' RCC_TYPE is always written as 'D' for rows inserted by this method.
            sSql = sSql & "                               'D', "
            sSql = sSql & "                                ?, "
            sSql = sSql & "                                ?, "
            sSql = sSql & "                                '" & EscapeSqlQuote(_receiptDto.Remarks) & "', "
            sSql = sSql & "                                '" & EscapeSqlQuote(_receiptDto.ClaimNo) & "', "
            ' MH_CODE is taken from the web session's HoCode value rather than from the DTO, so
            ' this method needs a live HttpContext with that session key set.
            sSql = sSql & "                                '" & EscapeSqlQuote(HttpContext.Current.Session("HoCode").ToString.Trim) & "', "
            sSql = sSql & "                                '" & EscapeSqlQuote(_receiptDto.claimstatus) & "', "
            sSql = sSql & "                               '" & EscapeSqlQuote(_receiptDto.rejreason) & "', "
            sSql = sSql & "                               '" & EscapeSqlQuote(_receiptDto.rejcatCode) & "', "
            sSql = sSql & "                                '" & EscapeSqlQuote(_receiptDto.UserCode) & "', "
            ' The edit date uses the database clock (SYSDATE), while the entered date above comes
            ' from the DTO.
            sSql = sSql & "                                SYSDATE, "
            sSql = sSql & "                                '0' "
            sSql = sSql & "     ) "
            oCmd.CommandText = sSql
            ' Clearing the parameters first ensures the positional list holds only the five values
            ' for this insert.
            oCmd.Parameters.Clear()
            oCmd.Parameters.AddWithValue("RCN_AMOUNT", ToDbValue(_receiptDto.NetAmount))
            oCmd.Parameters.AddWithValue("RCN_DISPUT", ToDbValue(_receiptDto.WriteOff))
            oCmd.Parameters.AddWithValue("RDN_DISCOUNT", ToDbValue(_receiptDto.Discount))
            oCmd.Parameters.AddWithValue("RCN_PENDAMT", ToDbValue(_receiptDto.RejectedAmount))
            oCmd.Parameters.AddWithValue("RCN_EXTAMT", ToDbValue(_receiptDto.ExtraAmount))
            oCmd.ExecuteNonQuery()
            ' Parameters are cleared again because the statements that follow are built fully as
            ' text and take no placeholders.
            oCmd.Parameters.Clear()
            strClaimNo = _receiptDto.ReciepNo
            strBillSlno = _receiptDto.BillSLNO
            Dim strNetAmount As String = _receiptDto.NetAmount
            Dim strWriteoff As String = _receiptDto.WriteOff
            dblPaidAmt = Val(_receiptDto.paidamt)
            ' The paid amount is split into a base part and an extra part. With paidamt "1000" and
            ' ExtraAmount "150", the master below gets Rcn_Balamt −1000, Rcn_Amount +850 and
            ' RCN_ETCAMT +150. Val reads leading numeric text and gives 0 for empty input.
            dblExtAmt = Val(_receiptDto.paidamt) - Val(_receiptDto.ExtraAmount)
            dblExtraAmount = Val(_receiptDto.ExtraAmount)
            dblBalanceAmt = Val(_receiptDto.invBalanamt)
            ' The numbers are concatenated straight into the SQL text. NVL keeps a NULL column
            ' from turning the whole sum NULL.
            sSql = "update RECPCOLLECTIONmast set  Rcn_Balamt=Nvl(Rcn_Balamt,0) - " & dblPaidAmt & ", " &
                   " Rcn_Amount =  Nvl(Rcn_Amount,0) + " & dblExtAmt & ", RCN_ETCAMT=Nvl(Rcn_Etcamt,0) + " & dblExtraAmount & "," &
                  "RCD_PENDAMT= Nvl(Rcd_Pendamt,0) + " & dblBalanceAmt & ",Rcd_Detlentdate = To_Date('" & DateTime.Now.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh:mi:ss am')   where Rcc_Slno='" & EscapeSqlQuote(_receiptDto.RecieptSlno) & "' "
            oCmd.CommandText = sSql
            oCmd.ExecuteNonQuery()

            ' Converts the receipt's module code to the shorter code used in Ins_Claimstatus. For
            ' example, "BIL" becomes "BL". Any other module leaves strModule empty.
            If _receiptDto.Modules = "BIL" Then
                strModule = "BL"
            ElseIf _receiptDto.Modules = "PBL" Then
                strModule = "PH"
            ElseIf _receiptDto.Modules = "OPC" Then
                strModule = "OP"
            ElseIf _receiptDto.Modules = "OPR" Then
                strModule = "OB"
            ElseIf _receiptDto.Modules = "IPC" Then
                strModule = "IP"
            End If
            ''make status to 'S' if it is payment after E-claim
            sSql = ""
            ' Picks only the latest claim-status row for this bill and module, the one with the
            ' highest Inn_Number.
            sSql = "Select Ins_Status,Ins_Subno From Ins_Claimstatus " & _
                   "Where Ins_Mainslno = '" & EscapeSqlQuote(_receiptDto.BillSLNO) & "' And Ins_Module = '" & strModule & "' " & _
                   "And Inn_Number = (Select Max(inn_Number) From Ins_Claimstatus Where Ins_Mainslno = '" & EscapeSqlQuote(_receiptDto.BillSLNO) & "' " & _
                   "And Ins_Module = '" & strModule & "')"
            oCmd.CommandText = sSql
            Using dr = oCmd.ExecuteReader()
                dtClaim.Load(dr)
            End Using
            ' When no status row exists, strClaimsts and intSubno keep their initial values.
            If dtClaim.Rows.Count > 0 Then
                strClaimsts = IIf(IsDBNull(dtClaim.Rows(0).Item("Ins_Status")), "", dtClaim.Rows(0).Item("Ins_Status"))
                intSubno = IIf(IsDBNull(dtClaim.Rows(0).Item("Ins_Subno")), 0, dtClaim.Rows(0).Item("Ins_Subno"))
            End If
            ' Only status 'S' with a positive sub-number updates Ins_Eclaimsub, setting Inc_Mark
            ' to 'Y' for that sub-number.
            If strClaimsts = "S" And Val(intSubno) > 0 Then
                sSql = "Update Ins_Eclaimsub Set Inc_Mark = 'Y' Where Inn_Subno = " & intSubno
                oCmd.CommandText = sSql
                oCmd.ExecuteNonQuery()
            End If

            ' Each module builds a query returning one Credit value for the bill under the DTO's
            ' UserCode as Cu_Code. Most branches sum the bill's net credit and subtract refunded
            ' credit via a UNION ALL with negated refund amounts.
            If _receiptDto.Modules = "BIL" Then
                sSql = " Select Nvl(Sum(Credit),0) Credit From (  Select (Nvl(Bmn_Credit,0)+Nvl(Rpn_Ptpayable,0))-Nvl(Bmn_Outcoll,0) Credit " &
                  " From Billmast,Patinsurance,Insurancemaster  Where Billmast.Ins_Slno = Patinsurance.Ins_Slno(+) " &
                  " And Patinsurance.In_Code = Insurancemaster.In_Code(+) " &
                  " And Nvl(Bmc_Cancel,'N') = 'N' And Bmc_Slno = '" & EscapeSqlQuote(_receiptDto.BillSLNO) & " '  And Billmast.Cu_Code = '" & EscapeSqlQuote(_receiptDto.UserCode) & " ' " &
                  " Union All  Select Nvl(Refundbillmast.Bmn_Rtcredit,0) * -1 Credit  From Billmast,Patinsurance,Insurancemaster,Refundbillmast  Where Billmast.Ins_Slno = Patinsurance.Ins_Slno(+) " &
                  " And Patinsurance.In_Code = Insurancemaster.In_Code(+)  And Billmast.Bmc_Slno = Refundbillmast.Bmc_Slno  And Nvl(Bmc_Cancel,'N') = 'N'" &
                  " And Nvl(Rfc_Cancel,'N') = 'N'  And Billmast.Bmc_Slno = '" & EscapeSqlQuote(_receiptDto.BillSLNO) & " '  And Billmast.Cu_Code = '" & EscapeSqlQuote(_receiptDto.UserCode) & " ' " &
                  " And Refundbillmast.Rfc_Cu_Code = '" & EscapeSqlQuote(_receiptDto.UserCode) & " '  )"

            ElseIf _receiptDto.Modules = "PBL" Then
                ' The pharmacy branch reads a single row with no refund subtraction. Its credit is
                ' patient payable plus credit, minus returns and collected amounts.
                sSql = " Select ((Nvl(Rpn_Ptpayable,0) + Nvl(Bmn_Credit,0)) - Nvl((Bmn_Mretamt + Bmn_Outcoll),0)) Credit " &
                        " From Pbillmast,Patinsurance,Insurancemaster " &
                        " Where Pbillmast.Ins_Slno = Patinsurance.Ins_Slno(+)  And Patinsurance.In_Code = Insurancemaster.In_Code(+) " &
                       " And Nvl(Bmc_Cancel,'N') = 'N' And Bmc_Slno = '" & EscapeSqlQuote(_receiptDto.BillSLNO) & " '  And Pbillmast.Cu_Code = '" & EscapeSqlQuote(_receiptDto.UserCode) & " '"

            ElseIf _receiptDto.Modules = "OPC" Then
                sSql = " Select Nvl(Sum(Credit),0) Credit From (  Select Nvl(Opn_Credit,0)- Nvl(Opn_Crrecvd,0) Credit " &
                  " From Opbillmast,Patinsurance,Insurancemaster  Where Opbillmast.Ins_Slno = Patinsurance.Ins_Slno(+)  And Patinsurance.In_Code = Insurancemaster.In_Code(+) " &
                  " And Nvl(Opn_Cancel,'N') = 'N' And Opc_Slno = '" & EscapeSqlQuote(_receiptDto.BillSLNO) & " '  And Opbillmast.Cu_Code = '" & EscapeSqlQuote(_receiptDto.UserCode) & " ' " &
                  " Union All  Select Nvl(Ron_Credit,0) * -1 Credit  From Opbillmast,Patinsurance,Insurancemaster,Opbillrefundmast  Where Opbillmast.Ins_Slno = Patinsurance.Ins_Slno(+) " &
                  " And Patinsurance.In_Code = Insurancemaster.In_Code(+)  And Opbillmast.Opc_Slno = Opbillrefundmast.Opc_Slno  And Nvl(Opn_Cancel,'N') = 'N'" &
                  " And Nvl(Roc_Cancel,'N') = 'N'  And Opbillmast.Opc_Slno = '" & EscapeSqlQuote(_receiptDto.BillSLNO) & " ' " &
                  " And Opbillmast.Cu_Code = '" & EscapeSqlQuote(_receiptDto.UserCode) & " '  )"

            ElseIf _receiptDto.Modules = "IPC" Then
                sSql = " Select Nvl(Sum(Credit),0) Credit From (  Select Nvl(Dmn_Credit,0) - Nvl(Dmn_Crrecvd,0) Credit " &
                  " From Disbillmast,Ipadmiss,Patinsurance,Insurancemaster  Where Ipadmiss.Ins_Slno = Patinsurance.Ins_Slno(+)  And Patinsurance.In_Code = Insurancemaster.In_Code(+) " &
                  " And Disbillmast.Ip_No = Ipadmiss.Ip_No  And Nvl(Dmc_Cancel,'N') = 'N' And Disbillmast.Dmc_Slno = '" & EscapeSqlQuote(_receiptDto.BillSLNO) & " '  And Disbillmast.Cu_Code = '" & EscapeSqlQuote(_receiptDto.UserCode) & " ' " &
                  " Union All  Select Nvl(Rin_Credit,0) * -1 Credit  From Disbillmast,Ipadmiss,Patinsurance,Insurancemaster,Iprefundmast  Where Ipadmiss.Ins_Slno = Patinsurance.Ins_Slno(+) " &
                  " And Patinsurance.In_Code = Insurancemaster.In_Code(+)  And Disbillmast.Ip_No = Ipadmiss.Ip_No  And Disbillmast.Dmc_Slno = Iprefundmast.Dmc_Slno " &
                  " And Nvl(Dmc_Cancel,'N') = 'N' And Nvl(Ric_Cancel,'N') = 'N'  And Disbillmast.Dmc_Slno = '" & EscapeSqlQuote(_receiptDto.BillSLNO) & " '  And Iprefundmast.Cu_Code = '" & EscapeSqlQuote(_receiptDto.UserCode) & " '  And Disbillmast.Cu_Code = '" & EscapeSqlQuote(_receiptDto.UserCode) & " '  )"

            ElseIf _receiptDto.Modules = "OPR" Then
                sSql = " Select Nvl(Sum(Credit),0) Credit From (  Select (Nvl(Rpn_Credit,0) + Nvl(Rpn_Ptpayable,0)) - Nvl(Rpn_Outcoll,0) Credit  From Receiptmast,Patinsurance,Insurancemaster  Where Receiptmast.Ins_Slno = Patinsurance.Ins_Slno(+) " &
               " And Patinsurance.In_Code = Insurancemaster.In_Code(+)  And Nvl(Rpc_Cancel,'N') = 'N' And Rpc_Slno = '" & EscapeSqlQuote(_receiptDto.BillSLNO) & " '  And Receiptmast.Cu_Code = '" & EscapeSqlQuote(_receiptDto.UserCode) & " '  Union All  Select Nvl(Rpn_Rtcredit,0) * -1 Credit " &
               " From Receiptmast,Patinsurance,Insurancemaster,Refundreceiptmast  Where Receiptmast.Ins_Slno = Patinsurance.Ins_Slno(+)  And Patinsurance.In_Code = Insurancemaster.In_Code(+)  And Receiptmast.Rpc_Slno = Refundreceiptmast.Rpc_Slno " &
               " And Nvl(Rpc_Cancel,'N') = 'N' And Nvl(Rfc_Cancel,'N') = 'N'  And Receiptmast.Rpc_Slno = '" & EscapeSqlQuote(_receiptDto.BillSLNO) & " '  And Receiptmast.Cu_Code = '" & EscapeSqlQuote(_receiptDto.UserCode) & " '  And Refundreceiptmast.Rfc_Cu_Code = '" & EscapeSqlQuote(_receiptDto.UserCode) & " '  )"
            End If
            ' dtReciept is loaded once, so the first row's Credit is the figure checked below.
            oCmd.CommandText = sSql
            Using dr = oCmd.ExecuteReader()
                dtReciept.Load(dr)
            End Using
            If dtReciept.Rows.Count > 0 Then
                ' A NULL Credit becomes an empty string through ToString, and Val of that gives 0.
                dblWrkBalanceAmt = Val(IIf(IsDBNull(dtReciept.Rows(0)("Credit").ToString), 0, dtReciept.Rows(0)("Credit").ToString))
            Else
                dblWrkBalanceAmt = 0
            End If
            ' Negative outstanding credit for the bill means more has been collected than was
            ' billed. The transaction is rolled back, so the insert and master update are undone.
            If dblWrkBalanceAmt < 0 Then
                tran.Rollback()
                sMessage = " Paid amount mismatch found"
                Return sMessage
            End If

            ' A fresh table is needed because DataTable.Load would otherwise merge these rows into
            ' the claim-status rows loaded earlier.
            dtClaim = New DataTable
            ' The master balance is read inside the same transaction, so it already reflects the
            ' decrement above. Rcn_Amount here is net money collected: cash, cheque, DD, card and
            ' NEFT minus the refunded cash, cheque, DD and card.
            sSql = " Select Nvl(Rcn_Balamt,0) Balance,(Nvl(Rcn_Cash,0) + Nvl(Rcn_Chk,0) + Nvl(Rcn_Dd,0) + Nvl(Rcn_Card,0) + Nvl(Rcn_Neft,0)) - " &
                   " (Nvl(Rfn_Cash,0) + Nvl(Rfn_Chk,0) + Nvl(Rfn_Dd,0) + Nvl(Rfn_Card,0)) Rcn_Amount,Rcc_Finish " &
                   " From Recpcollectionmast " &
                   " Where Rcc_Slno = '" & EscapeSqlQuote(_receiptDto.RecieptSlno) & "' And Nvl(Rcc_Cancel,'N') = 'N'"
            oCmd.CommandText = sSql
            Using dr = oCmd.ExecuteReader()
                dtClaim.Load(dr)
            End Using
            If dtClaim.Rows.Count > 0 Then
                ' dblWrkBalanceAmt and dblPaidAmt are reused to hold the master's balance and net
                ' collected amount for the checks that follow.
                dblWrkBalanceAmt = Val(IIf(IsDBNull(dtClaim.Rows(0)("Balance").ToString), 0, dtClaim.Rows(0)("Balance").ToString))
                strClaimsts = Val(IIf(IsDBNull(dtClaim.Rows(0)("Rcc_Finish").ToString), "", dtClaim.Rows(0)("Rcc_Finish").ToString))
                dblPaidAmt = Val(IIf(IsDBNull(dtClaim.Rows(0)("Rcn_Amount").ToString), 0, dtClaim.Rows(0)("Rcn_Amount").ToString))
            Else
                sMessage = "Receipt details not found"
                Return sMessage
            End If
            ' The balance may not exceed what was collected. For example, collections of 5000 +
            ' 2000 − 500 refunded = 6500 against a balance of 7000 return "Balance amount mismatch
            ' found".
            If dblWrkBalanceAmt > dblPaidAmt Then
                sMessage = "Balance amount mismatch found"
                Return sMessage
            End If
            ' A negative balance means this receipt line consumed more than the receipt had left.
            If dblWrkBalanceAmt < 0 Then
                sMessage = "Not enough balance found"
                Return sMessage
            End If

            ' The new detail row records the master balance as it stands after this line. The row
            ' is located by receipt serial plus the Order obtained at the start.
            sSql = "Update Recpcollectiondetl Set Rcn_Balance = " & Val(dblWrkBalanceAmt) & _
               "  Where Rcc_Slno = '" & EscapeSqlQuote(_receiptDto.RecieptSlno) & "' And Rcn_Sl = " & _receiptDto.Order
            oCmd.CommandText = sSql
            oCmd.ExecuteNonQuery()

            Dim dtCollDetl As DataTable = New DataTable
            Dim intColl As Double
            ' The sum covers all uncancelled detail rows of the receipt, including the row
            ' inserted above, because it runs in the same transaction.
            sSql = "Select Sum(Nvl(Rcn_Amount,0) + Nvl(Rcn_Extamt,0)) Coll " & _
                   " From Recpcollectiondetl " & _
                   " Where Nvl(Rcc_Cancel,'N') = 'N' " & _
                   " And Rcc_Slno = '" & EscapeSqlQuote(_receiptDto.RecieptSlno) & "'"
            oCmd.CommandText = sSql
            Using dr = oCmd.ExecuteReader()
                dtCollDetl.Load(dr)
            End Using
            intColl = 0
            If dtCollDetl.Rows.Count > 0 Then
                intColl = Val(IIf(IsDBNull(dtCollDetl.Rows(0).Item("Coll")), 0, dtCollDetl.Rows(0).Item("Coll")))
            Else
                sMessage = "Details not found against the receipt"
                Return sMessage
            End If
            ' Total allocated to details (amount plus extra) must not exceed the net collected.
            ' For example, details summing to 6600 against 6500 collected return "Detail amount
            ' mismatch found".
            If intColl > dblPaidAmt Then
                sMessage = "Detail amount mismatch found"
                Return sMessage
            End If

            ' Commit happens only after every check has passed.
            tran.Commit()
            oConn.Close()
            ' sMessage is never assigned on this path. VB compares an unassigned String as equal
            ' to "", so the numeric balance is returned.
            If sMessage = "" Then
                Return dblWrkBalanceAmt
            Else
                Return sMessage
            End If
        Catch ex As Exception
            ' tran is Nothing if the failure happened before BeginTransaction, for example when
            ' Open throws, so the rollback is guarded.
            If tran IsNot Nothing Then tran.Rollback()

            ' Logs the class name, method name, exception message and request URL through
            ' AppSettings. This also depends on HttpContext.Current being available.
            objAppData.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            ' Nothing is returned after any exception, as opposed to the message strings the
            ' validation checks return.
            Return Nothing
        Finally
            ' Runs on every exit, including the early message returns and the exception path.
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Doubles each single quote so the value stays within its quoted SQL literal. For example,
    ''' O'Neil becomes O''Neil. Nothing passes through unchanged, and concatenating Nothing adds no
    ''' text.
    ''' </summary>
    Private Shared Function EscapeSqlQuote(ByVal value As String) As String
        If value Is Nothing Then Return Nothing
        Return value.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Maps Nothing to DBNull.Value so the positional parameter sends a database NULL. Any other
    ''' value is passed through as given.
    ''' </summary>
    Private Shared Function ToDbValue(ByVal value As Object) As Object
        If value Is Nothing Then Return DBNull.Value
        Return value
    End Function

End Class
