' Read-only lookups for settling collection batches against pending bills, using an OLE DB
' connection whose string comes from AppSettings. Each function opens its own connection and picks
' one SQL text by a mode or module code. It binds positional "?" parameters in the order the
' placeholders appear, then loads the reader into a DataTable, or reads a scalar. On any exception
' the method logs through SaveTextToFile, including the current request's RawUrl, and returns
' Nothing, so callers must test for Nothing and these methods expect to run inside a web request.
' Billdata also reads the session value "HoCode".
Imports System.Data.OleDb
Imports System.Web
Imports FentaVo.Mediware.CAS.Core

Partial Public Class InsuranceDAL
    ''' <summary>
    ''' Returns rows from Recpcollectionmast or Recpcollectiondetl for the key rcno, with mode
    ''' choosing the query. Mode "B" treats rcno as Rc_No and every other mode treats it as
    ''' Rcc_Slno. An unmatched mode leaves qStr empty, so the execute fails and the method logs and
    ''' returns Nothing. rcno is trimmed before binding, and a Nothing rcno also ends in the logged
    ''' Nothing path.
    ''' </summary>
    Public Function BatchDetails(ByVal rcno As String, ByVal mode As String) As DataTable
        Dim objTran As OleDbTransaction
        Dim objappSett As New AppSettings
        Dim objConn As New OleDbConnection
        Dim objComn As New OleDbCommand
        Dim cCode As String = ""
        Dim qStr As String = ""
        Dim dtbRecord As New DataTable
        Dim strSql As String = ""
        Try
            objConn.ConnectionString = objappSett.GetConnectionString
            objConn.Open()
            objComn.Connection = objConn
            objTran = objConn.BeginTransaction()
            ' OleDb requires the command's Transaction to be set while the connection has a
            ' pending local transaction; otherwise ExecuteReader throws.
            objComn.Transaction = objTran
            If mode = "B" Then
                ' Partition By 1 puts every row in one partition, so Sl numbers all returned rows
                ' 1, 2, 3… in Rcc_Slno then Rcd_Date order.
                qStr = "Select Row_Number() Over (Partition By 1 Order By Rcc_Slno,Rcd_Date) Sl, "
                qStr += " Rcc_Slno,Rcd_Date,Customer,Rcc_Chqddno,CASH,CHEQUE,CARD,bank,bankNo,  Amount, "
                qStr += " Rc_No, (Amount - Settled) Balance,Rcc_Finyear From ( "
                qStr += " Select Rcc_Slno,Rcd_Date,Initcap(Cuc_Name) Customer,Rcc_Chqddno, "
                ' Amount is the net receipt: five received parts (cash, cheque, DD, card, NEFT)
                ' minus four refunded parts, with no NEFT refund term. For example, cash 1000,
                ' cheque 500 and refund cash 200 give 1300.
                qStr += " (Nvl(Rcn_Cash,0) + Nvl(Rcn_Chk,0) + Nvl(Rcn_Dd,0) + Nvl(Rcn_Card,0) + Nvl(Rcn_Neft,0)) - "
                qStr += " (Nvl(Rfn_Cash,0) + Nvl(Rfn_Chk,0) + Nvl(Rfn_Dd,0) + Nvl(Rfn_Card,0)) Amount,Rc_No, "
                qStr += " (NVL(RCN_CASH,0) - NVL(RFN_CASH,0)) CASH, (NVL(RCN_CHK,0)  - NVL(RFN_CHK,0)) CHEQUE,"
                qStr += " (NVL(RCN_DD,0)   - NVL(RFN_DD,0)) DD,(NVL(RCN_CARD,0) - NVL(RFN_CARD,0)) CARD, "
                qStr += " (NVL(RCN_NEFT,0) ) bank,RCC_NEFTREFNO bankNo, "
                ' Settled is a correlated subquery: the sum of Rcn_Amount + Rcn_Extamt over
                ' non-cancelled detail rows with the same Rcc_Slno. The outer Nvl turns "no detail
                ' rows" into 0.
                qStr += " Nvl((Select Sum(Nvl(Rcn_Amount,0)+Nvl(Rcn_Extamt,0)) Balance "
                qStr += " From Recpcollectiondetl Where Rcc_Slno = Recpcollectionmast.Rcc_Slno "
                qStr += "And Nvl(Rcc_Cancel,'N') = 'N' ),0) Settled,Rcc_Finyear "
                qStr += "From Recpcollectionmast,Customer "
                qStr += "Where Recpcollectionmast.Cu_Code = Customer.Cu_Code "
                qStr += "And Rc_No = ? "
                ' OleDb parameters are positional, so each AddWithValue must be made in the same
                ' order as its "?" in the finished text.
                objComn.Parameters.AddWithValue("?", rcno.Trim)
                qStr += "And Nvl(Rcc_Finish,'N') = 'N' "
                qStr += "And Nvl(Rcc_Cancel,'N') = 'N') "
                ' Only collections with money left to allocate are returned. Amount 1300 with
                ' Settled 1000 gives a row with Balance 300, while Settled 1300 drops the row.
                qStr += "Where (Amount - Settled) > 0 "
            ElseIf mode = "S" Then
                ' Mode "S" is an aggregate without Group By, so it always yields exactly one row.
                ' When no detail rows match, Coll is null in that row.
                qStr = " Select Sum(Nvl(Rcn_Amount,0) + Nvl(Rcn_Extamt,0)) Coll "
                qStr += " From Recpcollectiondetl "
                qStr += " Where Nvl(Rcc_Cancel,'N') = 'N' "
                qStr += " And Rcc_Slno = ?"
                objComn.Parameters.AddWithValue("?", rcno.Trim)
            ElseIf mode = "Sa" Then
                ' Mode "Sa" reads only open collections (not cancelled, not finished). Amount here
                ' is just the cheque part, while cheAmount is the full net receipt, computed as in
                ' mode "B".
                qStr = "Select Rcc_Slno,Nvl(Rcn_Chk,0) Amount,Rcc_Chqddno,Nvl(Rcn_Balamt,0) Balance ,Rcc_Finish ,(Nvl(Rcn_Cash, 0) + Nvl(Rcn_Chk, 0) + Nvl(Rcn_Dd, 0) + Nvl(Rcn_Card, 0) + Nvl(Rcn_Neft,0)) - "
                qStr += "(Nvl(Rfn_Cash,0) + Nvl(Rfn_Chk,0) + Nvl(Rfn_Dd,0) + Nvl(Rfn_Card,0)) cheAmount,Rcc_Slno "
                qStr += " From Recpcollectionmast Where Nvl(Rcc_Cancel,'N') = 'N' "
                qStr += " And Nvl(Rcc_Finish,'N') = 'N' "
                qStr += " And Rcc_Slno = ? "
                objComn.Parameters.AddWithValue("?", rcno.Trim)
            ElseIf mode = "Pr" Then
                ' Mode "Pr" returns header fields only while the collection is still unfinished
                ' and not cancelled; a finished one gives an empty table.
                qStr = "Select Rcc_Slno,Rc_No,Rcd_Date From Recpcollectionmast "
                qStr += "Where Rcc_Slno = ? "
                objComn.Parameters.AddWithValue("?", rcno.Trim)
                qStr += "And Nvl(Rcc_Cancel,'N') = 'N' "
                qStr += "And Nvl(Rcc_Finish,'N') = 'N'"
            ElseIf mode = "E" Then
                ' Mode "E" is the reverse of "Sa": it matches only collections already marked
                ' finished (Rcc_Finish = 'Y').
                qStr = "Select Rc_No,Rcc_Slno,Nvl(Rcn_Chk,0) Amount,Rcc_Chqddno,Nvl(Rcn_Balamt,0) Balance ,Rcc_Finish ,(Nvl(Rcn_Cash, 0) + Nvl(Rcn_Chk, 0) + Nvl(Rcn_Dd, 0) + Nvl(Rcn_Card, 0) + Nvl(Rcn_Neft,0)) - "
                qStr += "(Nvl(Rfn_Cash,0) + Nvl(Rfn_Chk,0) + Nvl(Rfn_Dd,0) + Nvl(Rfn_Card,0)) cheAmount,Rcd_Date "
                qStr += " From Recpcollectionmast Where Nvl(Rcc_Cancel,'N') = 'N' And Nvl(Rcc_Finish,'N') = 'Y' "
                qStr += " And Rcc_Slno = ? "
                objComn.Parameters.AddWithValue("?", rcno.Trim)
            ElseIf mode = "EC" Then
                ' Mode "EC" has no finish filter, so it returns the row whether or not the
                ' collection is finished, as long as it is not cancelled.
                qStr = "Select Rcc_Slno,Nvl(Rcn_Chk,0) Amount,Rcc_Chqddno,Nvl(Rcn_Balamt,0) Balance "
                qStr += "From Recpcollectionmast Where Nvl(Rcc_Cancel,'N') = 'N' "
                qStr += "And Rcc_Slno = ? "
                objComn.Parameters.AddWithValue("?", rcno.Trim)
            End If
            objComn.CommandText = qStr
            ' Load consumes the whole reader, and Using disposes it before the connection is
            ' closed.
            Using dr As OleDbDataReader = objComn.ExecuteReader
                dtbRecord.Load(dr)
            End Using
            objConn.Close()
            Return dtbRecord
        Catch ex As Exception
            ' objTran is still Nothing if the failure happened before BeginTransaction, for
            ' example on Open, so the Rollback is skipped then.
            If objTran IsNot Nothing Then objTran.Rollback()
            objappSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objComn.Dispose()
            objConn.Dispose()
        End Try
    End Function

    ''' <param name="modul">Pending Bill from[Polyclinic/Inpatient/OutPatient/Reception/Billing]</param>
    ''' <param name="cuSCode">Customer Code</param>
    ''' <param name="BmcSlno">Billmast Control Number</param>
    ''' <returns>DataTable</returns>
    Public Function MultipleEntryForSameBill(ByVal modul As String, ByVal cuSCode As String, ByVal BmcSlno As String)
        ' Returns the credit still outstanding on one bill for one customer as Bmd_Date, Insurance
        ' and Credit. modul selects the bill family ("BIL", "PBL", "OPC", "IPC", "OPR"). Any other
        ' value leaves qStr blank and ends in the logged Nothing path.
        Dim objTran As OleDbTransaction
        Dim qStr As String = "  "
        Dim objappSett As New AppSettings
        Dim objConn As New OleDbConnection
        Dim objComn As New OleDbCommand
        Dim objRpCon As DataTable
        Dim Amount As String = "  "
        Dim dtbRecord As New DataTable
        Dim strSql As String = "  "
        Try
            objConn.ConnectionString = objappSett.GetConnectionString
            objConn.Open()
            objComn.Connection = objConn
            objTran = objConn.BeginTransaction()
            objComn.Transaction = objTran

            ' For "BIL", each bill row contributes Bmn_Credit + Rpn_Ptpayable - Bmn_Outcoll, and
            ' each non-cancelled refund contributes its Bmn_Rtcredit negated. Credit 5000,
            ' Ptpayable 0, Outcoll 1000 and a refund credit of 500 sum to 3500.
            If modul = "BIL" Then
                qStr = "   Select Bmd_Date,Insurance,Sum(Credit) Credit From ("
                qStr += "    Select Bmd_Date,Initcap(Inc_Desc) Insurance,(Nvl(Bmn_Credit,0)+Nvl(Rpn_Ptpayable,0))-Nvl(Bmn_Outcoll,0) Credit"
                qStr += "    From Billmast,Patinsurance,Insurancemaster"
                ' The Oracle (+) outer joins keep bills that have no insurance record, and
                ' Insurance is then null.
                qStr += "    Where Billmast.Ins_Slno = Patinsurance.Ins_Slno(+)"
                qStr += "    And Patinsurance.In_Code = Insurancemaster.In_Code(+)"
                qStr += "    And Nvl(Bmc_Cancel,'N') = 'N' And Bmc_Slno = ?"
                ' If(…, "") binds an empty string instead of Nothing when an argument is missing.
                objComn.Parameters.AddWithValue("?", If(BmcSlno, ""))
                qStr += "    And Billmast.Cu_Code = ?"
                objComn.Parameters.AddWithValue("?", If(cuSCode, ""))
                qStr += "    Union All"
                qStr += "    Select Billmast.Bmd_Date,Initcap(Inc_Desc) Insurance,Nvl(Refundbillmast.Bmn_Rtcredit,0) * -1 Credit"
                qStr += "    From Billmast,Patinsurance,Insurancemaster,Refundbillmast"
                qStr += "    Where Billmast.Ins_Slno = Patinsurance.Ins_Slno(+)"
                qStr += "    And Patinsurance.In_Code = Insurancemaster.In_Code(+)"
                qStr += "    And Billmast.Bmc_Slno = Refundbillmast.Bmc_Slno"
                qStr += "    And Nvl(Bmc_Cancel,'N') = 'N' And Nvl(Rfc_Cancel,'N') = 'N'"
                qStr += "    And Billmast.Bmc_Slno = ?"
                ' This branch needs five parameters in this order: BmcSlno, cuSCode, BmcSlno,
                ' cuSCode, cuSCode. Reordering the additions would shift every value onto the
                ' wrong "?".
                objComn.Parameters.AddWithValue("?", If(BmcSlno, ""))
                qStr += "    And Billmast.Cu_Code = ?"
                objComn.Parameters.AddWithValue("?", If(cuSCode, ""))
                qStr += "    And Refundbillmast.Rfc_Cu_Code = ?"
                objComn.Parameters.AddWithValue("?", If(cuSCode, ""))
                ' Grouping by date and insurance nets the bill row against its refund rows, and
                ' Having keeps only a positive remainder.
                qStr += "    ) Group By Bmd_Date,Insurance"
                qStr += "    Having Sum(Credit) > 0"
            ElseIf modul = "PBL" Then
                ' "PBL" is a single select with no refund part, grouping or Having, so zero or
                ' negative credits are returned too. Bmn_Mretamt and Bmn_Outcoll are not wrapped
                ' in Nvl, so a null in either makes Credit null.
                qStr = "  Select Bmd_Date,Initcap(Inc_Desc) Insurance,((Nvl(Rpn_Ptpayable,0) + Nvl(Bmn_Credit,0)) - (Bmn_Mretamt + Bmn_Outcoll)) Credit "
                qStr += "  From Pbillmast,Patinsurance,Insurancemaster "
                qStr += "  Where Pbillmast.Ins_Slno = Patinsurance.Ins_Slno(+) "
                qStr += "  And Patinsurance.In_Code = Insurancemaster.In_Code(+) "
                qStr += "  And Nvl(Bmc_Cancel,'N') = 'N' And Bmc_Slno = ? "
                objComn.Parameters.AddWithValue("?", If(BmcSlno, ""))
                qStr += "  And Pbillmast.Cu_Code = ?"
                objComn.Parameters.AddWithValue("?", If(cuSCode, ""))
            ElseIf modul = "OPC" Then
                qStr = "  Select Bmd_Date,Insurance,Sum(Credit) Credit From ("
                ' For "OPC", credit is Opn_Credit minus Opn_Crrecvd, less any non-cancelled
                ' Opbillrefundmast Ron_Credit. Dates are aliased to Bmd_Date so every module
                ' returns the same column names.
                qStr += "   Select Opd_Date Bmd_Date,Initcap(Inc_Desc) Insurance,Nvl(Opn_Credit,0)- Nvl(Opn_Crrecvd,0) Credit"
                qStr += "   From Opbillmast,Patinsurance,Insurancemaster"
                qStr += "   Where Opbillmast.Ins_Slno = Patinsurance.Ins_Slno(+)"
                qStr += "   And Patinsurance.In_Code = Insurancemaster.In_Code(+)"
                qStr += "   And Nvl(Opn_Cancel,'N') = 'N' And Opc_Slno = ?"
                objComn.Parameters.AddWithValue("?", If(BmcSlno, ""))
                qStr += "   And Opbillmast.Cu_Code = ?"
                objComn.Parameters.AddWithValue("?", If(cuSCode, ""))
                qStr += "   Union All"
                qStr += "   Select Opbillmast.Opd_Date Bmd_Date,Initcap(Inc_Desc) Insurance,Nvl(Ron_Credit,0) * -1 Credit"
                qStr += "   From Opbillmast,Patinsurance,Insurancemaster,Opbillrefundmast"
                qStr += "   Where Opbillmast.Ins_Slno = Patinsurance.Ins_Slno(+)"
                qStr += "   And Patinsurance.In_Code = Insurancemaster.In_Code(+)"
                qStr += "   And Opbillmast.Opc_Slno = Opbillrefundmast.Opc_Slno"
                qStr += "   And Nvl(Opn_Cancel,'N') = 'N' And Nvl(Roc_Cancel,'N') = 'N'"
                qStr += "   And Opbillmast.Opc_Slno = ?"
                objComn.Parameters.AddWithValue("?", If(BmcSlno, ""))
                qStr += "   And Opbillmast.Cu_Code = ?"
                objComn.Parameters.AddWithValue("?", If(cuSCode, ""))
                qStr += "   ) Group By Bmd_Date,Insurance"
                qStr += "   Having Sum(Credit) > 0"
            ElseIf modul = "IPC" Then
                ' For "IPC", credit is Dmn_Finalcredit minus the amounts, TDS, discounts and
                ' disputes already collected against this Dmc_Slno under module 'IPC'. A final
                ' credit of 10000 with 6000 collected and 500 TDS leaves 3500.
                qStr = "  Select Bmd_Date,Insurance,Sum(Credit) Credit From ("
                qStr += "   Select Disbillmast.Dmd_Date Bmd_Date,Initcap(Inc_Desc) Insurance,"
                qStr += "   Disbillmast.Dmn_Finalcredit-(Select Nvl(Sum(Rcn_Amount),0) + Nvl(Sum(Rsn_Tds),0)"
                qStr += "   + Nvl(Sum(Rdn_Discount),0) + Nvl(Sum(Rcn_Disput),0) "
                qStr += "   From Recpcollectiondetl Where Moduleslno=Disbillmast.Dmc_Slno And Modules='IPC' And Nvl(Rcc_Cancel,'N')='N')Credit"
                qStr += "   From Disbillmast,Ipadmiss,Patinsurance,Insurancemaster"
                qStr += "   Where Ipadmiss.Ins_Slno = Patinsurance.Ins_Slno(+)"
                qStr += "   And Patinsurance.In_Code = Insurancemaster.In_Code(+)"
                ' Insurance for discharge bills comes through the admission (Ipadmiss.Ins_Slno),
                ' not from the bill itself.
                qStr += "   And Disbillmast.Ip_No = Ipadmiss.Ip_No"
                qStr += "   And Nvl(Dmc_Cancel,'N') = 'N' And Disbillmast.Dmc_Slno = ?"
                objComn.Parameters.AddWithValue("?", If(BmcSlno, ""))
                qStr += "   And Disbillmast.Cu_Code = ?"
                objComn.Parameters.AddWithValue("?", If(cuSCode, ""))
                qStr += "   Union All"
                qStr += "   Select Disbillmast.Dmd_Date Bmd_Date,Initcap(Inc_Desc) Insurance,"
                ' The second branch starts from the payee's allocated Dpn_Credit and subtracts the
                ' same collection totals as the first branch.
                qStr += "   Nvl(Disbillpayeealloc.Dpn_Credit,0)-(Select Nvl(Sum(Rcn_Amount),0) "
                qStr += "   + Nvl(Sum(Rsn_Tds),0) + Nvl(Sum(Rdn_Discount),0) + Nvl(Sum(Rcn_Disput),0) "
                qStr += "   From Recpcollectiondetl Where Moduleslno=Disbillmast.Dmc_Slno And Modules='IPC' And Nvl(Rcc_Cancel,'N')='N') Credit"
                qStr += "   From Disbillmast,Ipadmiss,Patinsurance,Insurancemaster,disbillpayeealloc"
                qStr += "   Where Ipadmiss.Ins_Slno = Patinsurance.Ins_Slno(+) "
                qStr += "   And Patinsurance.In_Code = Insurancemaster.In_Code(+) "
                qStr += "   And Disbillmast.Ip_No = Ipadmiss.Ip_No"
                qStr += "   And Nvl(Dmc_Cancel,'N') = 'N' "
                qStr += "   and disbillmast.dmc_slno=disbillpayeealloc.dmc_slno"
                ' The second branch matches the customer on Disbillpayeealloc.Cu_Code, while the
                ' first matches on Disbillmast.Cu_Code, so a bill shared among payees is reached
                ' through its allocation.
                qStr += "   And disbillpayeealloc.Dmc_Slno = ?"
                objComn.Parameters.AddWithValue("?", If(BmcSlno, ""))
                qStr += "   And disbillpayeealloc.Cu_Code = ?"
                objComn.Parameters.AddWithValue("?", If(cuSCode, ""))
                qStr += "   ) Group By Bmd_Date,Insurance"
                qStr += "   Having Sum(Credit) > 0"
            ElseIf modul = "OPR" Then
                ' For "OPR", credit is Rpn_Credit + Rpn_Ptpayable - Rpn_Outcoll from Receiptmast,
                ' less non-cancelled Refundreceiptmast Rpn_Rtcredit. Parameters follow the same
                ' five-value order as "BIL".
                qStr = "  Select Bmd_Date,Insurance,Sum(Credit) Credit From ("
                qStr += "   Select Rpd_Date Bmd_Date,Initcap(Inc_Desc) Insurance,(Nvl(Rpn_Credit,0) + Nvl(Rpn_Ptpayable,0)) - Nvl(Rpn_Outcoll,0) Credit"
                qStr += "   From Receiptmast,Patinsurance,Insurancemaster"
                qStr += "   Where Receiptmast.Ins_Slno = Patinsurance.Ins_Slno(+)"
                qStr += "   And Patinsurance.In_Code = Insurancemaster.In_Code(+)"
                qStr += "   And Nvl(Rpc_Cancel,'N') = 'N' And Rpc_Slno = ?"
                objComn.Parameters.AddWithValue("?", If(BmcSlno, ""))
                qStr += "   And Receiptmast.Cu_Code = ?"
                objComn.Parameters.AddWithValue("?", If(cuSCode, ""))
                qStr += "   Union All"
                qStr += "   Select Rpd_Date Bmd_Date,Initcap(Inc_Desc) Insurance,Nvl(Rpn_Rtcredit,0) * -1 Credit"
                qStr += "   From Receiptmast,Patinsurance,Insurancemaster,Refundreceiptmast"
                qStr += "   Where Receiptmast.Ins_Slno = Patinsurance.Ins_Slno(+)"
                qStr += "   And Patinsurance.In_Code = Insurancemaster.In_Code(+)"
                qStr += "   And Receiptmast.Rpc_Slno = Refundreceiptmast.Rpc_Slno"
                qStr += "   And Nvl(Rpc_Cancel,'N') = 'N' And Nvl(Rfc_Cancel,'N') = 'N'"
                qStr += "   And Receiptmast.Rpc_Slno = ?"
                objComn.Parameters.AddWithValue("?", If(BmcSlno, ""))
                qStr += "   And Receiptmast.Cu_Code = ?"
                objComn.Parameters.AddWithValue("?", If(cuSCode, ""))
                qStr += "   And Refundreceiptmast.Rfc_Cu_Code = ?"
                objComn.Parameters.AddWithValue("?", If(cuSCode, ""))
                qStr += "   ) Group By Bmd_Date,Insurance"
                qStr += "   Having Sum(Credit) > 0"
            End If
            ' An unmatched modul leaves qStr blank here, and the execute then fails into the
            ' catch.
            objComn.CommandText = qStr
            Using dr As OleDbDataReader = objComn.ExecuteReader
                dtbRecord.Load(dr)
            End Using
            objConn.Close()
            Return dtbRecord
        Catch ex As Exception
            If objTran IsNot Nothing Then objTran.Rollback()
            objappSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objComn.Dispose()
            objConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' MH Setting Checking Procedure Marking
    ''' </summary>
    Public Function CheckProcedureMarking()
        ' Returns the Hoc_Procmarking flag from Hospital, read with ExecuteScalar, so only the
        ' first column of the first row counts. A null flag becomes 'N', and no Hospital row gives
        ' Nothing. No transaction is begun, so objTran stays Nothing and the catch skips Rollback.
        Dim objTran As OleDbTransaction
        Dim objappSett As New AppSettings
        Dim objConn As New OleDbConnection
        Dim objComn As New OleDbCommand
        Dim cCode As String = ""
        Dim qStr As String = ""
        Dim dtbRecord As New DataTable
        Dim dr As OleDbDataReader
        Dim strSql As String = ""
        Try
            objConn.ConnectionString = objappSett.GetConnectionString
            objConn.Open()
            objComn.Connection = objConn
            qStr = " Select Nvl(Hoc_Procmarking,'N') ProcMarking From Hospital"
            objComn.CommandText = qStr
            ' The scalar is evaluated before Finally runs, so disposing the command and connection
            ' afterwards does not affect the returned value.
            Return objComn.ExecuteScalar
        Catch ex As Exception
            If objTran IsNot Nothing Then objTran.Rollback()
            objappSett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objComn.Dispose()
            objConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Fetches header fields of one bill in a common shape: Bmc_Slno, Ou_Code, Cn_Code, Pt_No,
    ''' Ptc_Name, Bm_No and Bmd_Date. Callers can read the same columns whichever module the bill
    ''' came from. An unmatched modul leaves Modstr empty and ends in the logged Nothing path.
    ''' </summary>
    Public Function Billdata(ByVal modul As String, ByVal bmcslno As String, ByVal cuCode As String)
        Dim objAppSet As New AppSettings
        Dim objConn As New OleDbConnection
        Dim objComn As New OleDbCommand
        Dim qStr As String = ""
        Dim Modstr As String = ""
        Dim dtQry As New DataTable
        Dim srate As String = ""

        Try
            objConn.ConnectionString = objAppSet.GetConnectionString
            objConn.Open()
            objComn.Connection = objConn
            If modul = "BIL" Then
                ' "BIL" and "PBL" read their own columns directly; "PBL" aliases Pc_Cntrcode and
                ' Hoc_Ptname to the common names.
                Modstr = "Select Bmc_Slno,Ou_Code,Cn_Code,Pt_No,Ptc_Name,Bm_No,Bmd_Date From Billmast Where Bmc_Slno = ? And Billmast.Cu_Code = ?"
                objComn.Parameters.AddWithValue("?", If(bmcslno, ""))
                objComn.Parameters.AddWithValue("?", If(cuCode, ""))
            ElseIf modul = "PBL" Then
                Modstr = "Select Bmc_Slno,Ou_Code,Pc_Cntrcode Cn_Code,Pt_No,Hoc_Ptname Ptc_Name,Bm_No,Bmd_Date From Pbillmast Where Bmc_Slno = ? And Pbillmast.Cu_Code  = ?"
                objComn.Parameters.AddWithValue("?", If(bmcslno, ""))
                objComn.Parameters.AddWithValue("?", If(cuCode, ""))
            ElseIf modul = "OPC" Then
                ' Ou_Code comes from a scalar subquery on VW_OPPARAM keyed by the session's
                ' "HoCode". Because that "?" comes first in the text, the session parameter must
                ' be added before bmcslno and cuCode.
                Modstr = "Select Opc_Slno Bmc_Slno,(Select Opc_Oucode From VW_OPPARAM where MH_CODE=?) Ou_Code, "
                objComn.Parameters.AddWithValue("?", If(CStr(HttpContext.Current.Session("HoCode")), ""))
                Modstr += "Cn_Code, Opbillmast.Pt_No,Patient.Ptc_Ptname Ptc_Name,Op_No Bm_No,Opd_Date Bmd_Date "
                Modstr += "From Opbillmast,Patient "
                ' Patient names for "OPC" and "IPC" come from joining Patient on Pt_No, so a bill
                ' whose Pt_No has no Patient row returns no row.
                Modstr += "Where Opbillmast.Pt_No = Patient.Pt_No "
                Modstr += "And Opc_Slno = ? "
                objComn.Parameters.AddWithValue("?", If(bmcslno, ""))
                Modstr += "And Opbillmast.Cu_Code  = ?"
                objComn.Parameters.AddWithValue("?", If(cuCode, ""))
            ElseIf modul = "IPC" Then
                ' For "IPC", Ou_Code comes from Ipparam. Each half of the Union All binds HoCode,
                ' bmcslno and cuCode in that order, six parameters in all.
                Modstr = "Select Disbillmast.Dmc_Slno Bmc_Slno,(Select Ou_Code From Ipparam Where Mh_Code=?)Ou_Code, "
                objComn.Parameters.AddWithValue("?", If(CStr(HttpContext.Current.Session("HoCode")), ""))
                Modstr += "Cn_Code,Disbillmast.Pt_No,Patient.Ptc_Ptname Ptc_Name,Dm_No Bm_No,Dmd_Date Bmd_Date "
                Modstr += "From Disbillmast,Patient "
                Modstr += "Where Disbillmast.Pt_No = Patient.Pt_No "
                Modstr += "And Dmc_Slno = ? "
                objComn.Parameters.AddWithValue("?", If(bmcslno, ""))
                Modstr += "And Disbillmast.Cu_Code  = ? "
                objComn.Parameters.AddWithValue("?", If(cuCode, ""))
                ' With Union All, a bill that matches the customer both on Disbillmast and on
                ' Disbillpayeealloc returns two identical header rows.
                Modstr += "Union All "
                Modstr += "Select disbillmast.Dmc_Slno Bmc_Slno,(Select Ou_Code From Ipparam Where Mh_Code=?)Ou_Code, "
                objComn.Parameters.AddWithValue("?", If(CStr(HttpContext.Current.Session("HoCode")), ""))
                Modstr += "Disbillmast.Cn_Code,Disbillmast.Pt_No,Patient.Ptc_Ptname Ptc_Name,Disbillmast.Dm_No Bm_No,Disbillmast.Dmd_Date Bmd_Date "
                Modstr += "From Disbillmast,Patient,Disbillpayeealloc "
                Modstr += "Where Disbillmast.Pt_No = Patient.Pt_No and disbillmast.dmc_slno=disbillpayeealloc.dmc_slno "
                Modstr += "And disbillmast.Dmc_Slno = ? "
                objComn.Parameters.AddWithValue("?", If(bmcslno, ""))
                Modstr += "And disbillpayeealloc.Cu_Code  = ?"
                objComn.Parameters.AddWithValue("?", If(cuCode, ""))
            ElseIf modul = "OPR" Then
                ' "OPR" reads patient fields straight from Receiptmast, so it needs no Patient
                ' join.
                Modstr = "Select Rpc_Slno Bmc_Slno,(Select Opc_Oucode From VW_OPPARAM where MH_CODE=?) Ou_Code, "
                objComn.Parameters.AddWithValue("?", If(CStr(HttpContext.Current.Session("HoCode")), ""))
                Modstr += "Cn_Code,Pt_No,Ptc_Name,Rp_No Bm_No,Rpd_Date Bmd_Date "
                Modstr += "From Receiptmast "
                Modstr += "Where Rpc_Slno = ? "
                objComn.Parameters.AddWithValue("?", If(bmcslno, ""))
                Modstr += "And Receiptmast.Cu_Code  = ?"
                objComn.Parameters.AddWithValue("?", If(cuCode, ""))
            End If
            objComn.CommandText = Modstr
            Using dr As OleDbDataReader = objComn.ExecuteReader
                dtQry.Load(dr)
            End Using
            objConn.Close()
            Return dtQry
        Catch ex As Exception
            ' No transaction is opened in this method, so the catch only logs before returning
            ' Nothing.
            objAppSet.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objComn.Dispose()
            objConn.Dispose()
        End Try
    End Function

End Class
