' Reads receipt-collection rows and outstanding bill credit through OleDb and returns each result
' as a DataTable. BillSettlementData lists the live detail lines of one receipt collection.
' CheckMultipleInvoice and LoadAllBillsIncludingSettled sum credit for one bill number and
' customer across several bill, receipt and refund tables, and differ only in the final filter on
' that sum. Each method opens its own connection from AppSettings.GetConnectionString, builds its
' SQL with positional "?" parameters, loads the reader into a new DataTable and disposes the
' command and connection in Finally. No state is shared between calls. On any exception a method
' writes a log entry through SaveTextToFile and returns Nothing, so callers must check for Nothing
' before using the table.
Imports System.Data.SqlClient

Partial Public Class InsuranceDAL
#Region "Properties Declared Here"
#End Region

#Region "Constructor"
#End Region

#Region "General Use Methods"
    ''' <summary>
    ''' Returns one row per detail line of a receipt collection whose detail is not cancelled and
    ''' whose master is not finished, ordered and numbered by entry date then bill number; returns
    ''' Nothing on failure.
    ''' </summary>
    Public Function BillSettlementData(ByVal rcno As String) As DataTable
        Dim sqlTrans As System.Data.OleDb.OleDbTransaction
        Dim objAppSettings As AppSettings = New AppSettings
        Dim sqlConn As System.Data.OleDb.OleDbConnection = New System.Data.OleDb.OleDbConnection
        Dim sqlComm As System.Data.OleDb.OleDbCommand = New System.Data.OleDb.OleDbCommand
        Dim strErrorLogTitle As String
        Dim strConnStr As String = ""
        Dim strSQLQuery As String = ""
        Dim dtbVal As DataTable = New DataTable
        strErrorLogTitle = ""
        Try
            sqlConn.ConnectionString = objAppSettings.GetConnectionString
            sqlConn.Open()
            sqlComm.Connection = sqlConn
            ' Once the connection has a pending local transaction, OleDb refuses to execute a
            ' command unless the command carries that transaction, so the next line is required as
            ' long as this one stays. Only a select runs, and the connection is closed without a
            ' commit.
            sqlTrans = sqlConn.BeginTransaction
            sqlComm.Transaction = sqlTrans
            ' Partition By 1 puts every row in one partition, so Sl is a running serial across the
            ' whole result: three matching detail lines get 1, 2 and 3 in order of
            ' Rcd_Entereddate, with Billno breaking ties.
            strSQLQuery = "Select Row_Number() Over (Partition By 1 Order By Recpcollectiondetl.Rcd_Entereddate,Billno) Sl, "
            strSQLQuery = strSQLQuery & " Recpcollectiondetl.Billno,Recpcollectiondetl.Rcn_Amount, "
            strSQLQuery = strSQLQuery & " Recpcollectiondetl.Rcn_Pendamt,Recpcollectiondetl.Rcn_Extamt, "
            strSQLQuery = strSQLQuery & " Recpcollectiondetl.Rcc_Claimno,Recpcollectiondetl.Rcc_Remarks,Recpcollectionmast.Rc_No, "
            strSQLQuery = strSQLQuery & " Recpcollectionmast.Rcc_Finyear,Recpcollectionmast.Rcd_Date,Modules,Billdate "
            strSQLQuery = strSQLQuery & " From Recpcollectiondetl,Recpcollectionmast "
            strSQLQuery = strSQLQuery & " Where Recpcollectiondetl.Rcc_Slno = Recpcollectionmast.Rcc_Slno "
            ' Nvl treats a null flag as 'N', so rows with no cancel or finish flag set are kept
            ' rather than dropped by the comparison.
            strSQLQuery = strSQLQuery & " And Nvl(Recpcollectiondetl.Rcc_Cancel,'N') = 'N' "
            strSQLQuery = strSQLQuery & " And Nvl(Recpcollectionmast.Rcc_Finish,'N') = 'N' "
            ' The rcno argument is compared with the Rcc_Slno serial shared by detail and master,
            ' not with the Rc_No column that is returned.
            strSQLQuery = strSQLQuery & " And Recpcollectiondetl.Rcc_Slno = ?"
            ' OleDb binds "?" markers by position, not by name; a Nothing argument is sent as an
            ' empty string rather than a null value.
            sqlComm.Parameters.AddWithValue("?", If(rcno, ""))

            sqlComm.CommandText = strSQLQuery

            ' Load reads the reader to its end, and Using closes the reader before the connection
            ' is closed.
            Using sdrVal As System.Data.OleDb.OleDbDataReader = sqlComm.ExecuteReader
                dtbVal.Load(sdrVal)
            End Using
            sqlConn.Close()

            Return dtbVal
        Catch ex As Exception
            ' sqlTrans is set only after the connection opens, so an exception raised earlier
            ' leaves it Nothing and no rollback is attempted.
            If sqlTrans IsNot Nothing Then sqlTrans.Rollback()
            ' The log text combines the declaring type and method name, the exception message and
            ' the raw URL of the current web request, so it depends on HttpContext.Current being
            ' available.
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Nothing, not an empty table, signals failure; an empty DataTable means the query ran
            ' and matched no rows.
            Return Nothing
        Finally
            ' Finally runs after both the Return in Try and the one in Catch; disposing the
            ' connection also closes it if it is still open.
            sqlComm.Dispose()
            sqlConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Sums the remaining credit of one bill number for one customer across nine union branches,
    ''' where bill rows add credit and refund rows subtract it, then returns each Type and serial
    ''' whose total is above zero. Returns Nothing on failure.
    ''' </summary>
    Public Function CheckMultipleInvoice(ByVal rcno As String, ByVal billNo As String, ByVal CusCode As String) As DataTable
        Dim sqlTrans As System.Data.OleDb.OleDbTransaction
        Dim objAppSettings As AppSettings = New AppSettings
        Dim sqlConn As System.Data.OleDb.OleDbConnection = New System.Data.OleDb.OleDbConnection
        Dim sqlComm As System.Data.OleDb.OleDbCommand = New System.Data.OleDb.OleDbCommand
        Dim strErrorLogTitle As String
        Dim strConnStr As String = ""
        Dim strSQLQuery As String = ""
        Dim dtbVal As DataTable = New DataTable
        strErrorLogTitle = ""
        Try
            sqlConn.ConnectionString = objAppSettings.GetConnectionString
            sqlConn.Open()
            sqlComm.Connection = sqlConn
            ' The outer select groups the union of all branches, so every branch must produce the
            ' same three columns in the same order: Type, a serial aliased Bmc_Slno, and Credit.
            strSQLQuery = "Select Type,Sum(Credit) Credit,Bmc_Slno From ( "
            ' BIL credit is Bmn_Credit plus Rpn_Ptpayable less Bmn_Outcoll, each null taken as 0;
            ' for example 1000 + 200 - 300 gives 900.
            strSQLQuery = strSQLQuery & "Select 'BIL' Type,Billmast.Bmc_Slno,(Nvl(Bmn_Credit,0)+Nvl(Rpn_Ptpayable,0))-Nvl(Bmn_Outcoll,0) Credit "
            strSQLQuery = strSQLQuery & "From Billmast "
            strSQLQuery = strSQLQuery & "Where Nvl(Bmc_Cancel,'N') = 'N' "
            strSQLQuery = strSQLQuery & "And Bmc_Cacr = 'R' "
            strSQLQuery = strSQLQuery & "And Bm_No = ? "
            ' Parameters are positional, so every AddWithValue must be added in the same order as
            ' its "?" appears in the finished text. The query ends with 21 markers, and moving a
            ' clause without moving its AddWithValue would bind the wrong values.
            sqlComm.Parameters.AddWithValue("?", If(billNo, ""))
            strSQLQuery = strSQLQuery & "And Billmast.Cu_Code = ? "
            sqlComm.Parameters.AddWithValue("?", If(CusCode, ""))

            strSQLQuery = strSQLQuery & "Union All "
            ' Refund rows negate Bmn_Rtcredit and report the Billmast serial, so they group with
            ' the bill they refund and reduce its total. Both the bill and the refund must belong
            ' to the given customer.
            strSQLQuery = strSQLQuery & "Select 'BIL' Type,Billmast.Bmc_Slno,Nvl(Bmn_Rtcredit,0) * -1 Credit "
            strSQLQuery = strSQLQuery & "From Billmast,Refundbillmast "
            strSQLQuery = strSQLQuery & "Where Billmast.Bmc_Slno = Refundbillmast.Bmc_Slno "
            strSQLQuery = strSQLQuery & "And Nvl(Billmast.Bmc_Cancel,'N') = 'N' "
            strSQLQuery = strSQLQuery & "And Nvl(Refundbillmast.Rfc_Cancel,'N') = 'N' "
            strSQLQuery = strSQLQuery & "And Bmc_Cacr = 'R' "
            strSQLQuery = strSQLQuery & "And Rfc_Cacr = 'R' And Billmast.Bm_No = ? "
            sqlComm.Parameters.AddWithValue("?", If(billNo, ""))
            strSQLQuery = strSQLQuery & "And Billmast.Cu_Code = ? "
            sqlComm.Parameters.AddWithValue("?", If(CusCode, ""))
            strSQLQuery = strSQLQuery & "And Refundbillmast.Rfc_Cu_Code = ? "
            sqlComm.Parameters.AddWithValue("?", If(CusCode, ""))

            strSQLQuery = strSQLQuery & "Union All "
            ' PBL credit also subtracts Bmn_Mretamt: 0 + 800 - (50 + 100) gives 650.
            strSQLQuery = strSQLQuery & "Select 'PBL' Type,Pbillmast.Bmc_Slno,((Nvl(Rpn_Ptpayable,0) + Nvl(Bmn_Credit,0)) - (Nvl(Bmn_Mretamt,0) + Nvl(Bmn_Outcoll,0))) Credit "
            strSQLQuery = strSQLQuery & "From Pbillmast "
            strSQLQuery = strSQLQuery & "Where Nvl(Bmc_Cancel,'N') = 'N' "
            strSQLQuery = strSQLQuery & "And Bmc_Cacr = 'R' "
            strSQLQuery = strSQLQuery & "And Bm_No = ? "
            sqlComm.Parameters.AddWithValue("?", If(billNo, ""))
            strSQLQuery = strSQLQuery & "And Pbillmast.Cu_Code = ? "
            sqlComm.Parameters.AddWithValue("?", If(CusCode, ""))

            strSQLQuery = strSQLQuery & "Union All "
            ' From this branch on, each table's own serial is aliased to Bmc_Slno so grouping uses
            ' one column; Type keeps equal serials from different tables in separate groups.
            strSQLQuery = strSQLQuery & "Select 'OPC' Type,Opbillmast.Opc_Slno Bmc_Slno,Nvl(Opn_Credit,0) - Nvl(Opn_Crrecvd,0) Credit "
            strSQLQuery = strSQLQuery & "From Opbillmast "
            strSQLQuery = strSQLQuery & "Where Nvl(Opn_Cancel,'N') = 'N' "
            strSQLQuery = strSQLQuery & "And Opc_Cacr = 'R' "
            strSQLQuery = strSQLQuery & "And Op_No = ? "
            sqlComm.Parameters.AddWithValue("?", If(billNo, ""))
            strSQLQuery = strSQLQuery & "And Opbillmast.Cu_Code = ? "
            sqlComm.Parameters.AddWithValue("?", If(CusCode, ""))

            strSQLQuery = strSQLQuery & "Union All "
            strSQLQuery = strSQLQuery & "Select 'OPC' Type,Opbillmast.Opc_Slno Bmc_Slno,Nvl(Opbillrefundmast.Ron_Credit,0) * - 1 Credit "
            strSQLQuery = strSQLQuery & "From Opbillmast,Opbillrefundmast "
            strSQLQuery = strSQLQuery & "Where Opbillmast.Opc_Slno = Opbillrefundmast.Opc_Slno "
            strSQLQuery = strSQLQuery & "And Nvl(Opbillmast.Opn_Cancel,'N') = 'N' "
            strSQLQuery = strSQLQuery & "And Nvl(Opbillrefundmast.Roc_Cancel,'N') = 'N' "
            strSQLQuery = strSQLQuery & "And Opc_Cacr = 'R'  "
            strSQLQuery = strSQLQuery & "And Opbillrefundmast.Roc_Cacr = 'R' "
            ' In this branch Cu_Code comes before Op_No in the text, so CusCode is added before
            ' billNo, the reverse of the other branches.
            strSQLQuery = strSQLQuery & "And Opbillmast.Cu_Code = ? "
            sqlComm.Parameters.AddWithValue("?", If(CusCode, ""))
            strSQLQuery = strSQLQuery & "And Opbillmast.Op_No = ? "
            sqlComm.Parameters.AddWithValue("?", If(billNo, ""))

            strSQLQuery = strSQLQuery & "Union All "
            ' OPR credit is Rpn_Credit plus Rpn_Ptpayable less Rpn_Outcoll; for example 400 + 100
            ' - 500 gives 0.
            strSQLQuery = strSQLQuery & "Select 'OPR' Type,Receiptmast.Rpc_Slno Bmc_Slno,(Nvl(Rpn_Credit,0) + Nvl(Rpn_Ptpayable,0)) - Nvl(Rpn_Outcoll,0) Credit "
            strSQLQuery = strSQLQuery & "From Receiptmast "
            strSQLQuery = strSQLQuery & "Where Nvl(Rpc_Cancel,'N') = 'N' "
            strSQLQuery = strSQLQuery & "And Rpc_Cacr = 'R'  "
            strSQLQuery = strSQLQuery & "And Rp_No = ? "
            sqlComm.Parameters.AddWithValue("?", If(billNo, ""))
            strSQLQuery = strSQLQuery & "And Receiptmast.Cu_Code = ? "
            sqlComm.Parameters.AddWithValue("?", If(CusCode, ""))

            strSQLQuery = strSQLQuery & "Union All "
            ' Receipt refunds are negated and carry the Receiptmast serial, so they net against
            ' the matching OPR row above.
            strSQLQuery = strSQLQuery & "Select 'OPR' Type,Receiptmast.Rpc_Slno Bmc_Slno,Nvl(Refundreceiptmast.Rpn_Rtcredit,0) * -1 Credit "
            strSQLQuery = strSQLQuery & "From Refundreceiptmast,Receiptmast "
            strSQLQuery = strSQLQuery & "Where Refundreceiptmast.Rpc_Slno = Receiptmast.Rpc_Slno "
            strSQLQuery = strSQLQuery & "And Nvl(Receiptmast.Rpc_Cancel,'N') = 'N' "
            strSQLQuery = strSQLQuery & "And Nvl(Refundreceiptmast.Rfc_Cancel,'N') = 'N' "
            strSQLQuery = strSQLQuery & "And Refundreceiptmast.Rfc_Cacr = 'R' "
            strSQLQuery = strSQLQuery & "And Rpc_Cacr = 'R' "
            strSQLQuery = strSQLQuery & "And Receiptmast.Rp_No = ? "
            sqlComm.Parameters.AddWithValue("?", If(billNo, ""))
            strSQLQuery = strSQLQuery & "And Receiptmast.Cu_Code = ? "
            sqlComm.Parameters.AddWithValue("?", If(CusCode, ""))
            strSQLQuery = strSQLQuery & "And Refundreceiptmast.Rfc_Cu_Code = ? "
            sqlComm.Parameters.AddWithValue("?", If(CusCode, ""))

            strSQLQuery = strSQLQuery & "Union All "
            ' The join to Ipadmiss adds no columns; it only keeps discharge bills whose Ip_No has
            ' a matching Ipadmiss row.
            strSQLQuery = strSQLQuery & "Select 'IPC' Type,Disbillmast.Dmc_Slno Bmc_Slno,Nvl(Dmn_Credit,0) - Nvl(Dmn_Crrecvd,0) Credit "
            strSQLQuery = strSQLQuery & "From Disbillmast,Ipadmiss "
            strSQLQuery = strSQLQuery & "Where Disbillmast.Ip_No = Ipadmiss.Ip_No "
            strSQLQuery = strSQLQuery & "And Nvl(Dmc_Cancel,'N') = 'N' "
            strSQLQuery = strSQLQuery & "And Disbillmast.Dmc_Cacr = 'R' "
            strSQLQuery = strSQLQuery & "And Dm_No = ? "
            sqlComm.Parameters.AddWithValue("?", If(billNo, ""))
            strSQLQuery = strSQLQuery & "And Disbillmast.Cu_Code = ? "
            sqlComm.Parameters.AddWithValue("?", If(CusCode, ""))

            strSQLQuery = strSQLQuery & "Union All "
            ' This refund branch must satisfy the same Ipadmiss join as the bill branch, and both
            ' Disbillmast and Iprefundmast must carry the given customer code.
            strSQLQuery = strSQLQuery & "Select 'IPC' Type,Disbillmast.Dmc_Slno Bmc_Slno,Nvl(Iprefundmast.Rin_Credit,0) * -1 Credit "
            strSQLQuery = strSQLQuery & "From Disbillmast,Iprefundmast,Ipadmiss "
            strSQLQuery = strSQLQuery & "Where Disbillmast.Dmc_Slno = Iprefundmast.Dmc_Slno And Disbillmast.Ip_No = Ipadmiss.Ip_No "
            strSQLQuery = strSQLQuery & "And Nvl(Disbillmast.Dmc_Cancel,'N') = 'N' "
            strSQLQuery = strSQLQuery & "And Nvl(Iprefundmast.Ric_Cancel,'N') = 'N' "
            strSQLQuery = strSQLQuery & "And Iprefundmast.Ric_Cacr = 'R' "
            strSQLQuery = strSQLQuery & "And Disbillmast.Dmc_Cacr = 'R' "
            strSQLQuery = strSQLQuery & "And Disbillmast.Dm_No = ? "
            sqlComm.Parameters.AddWithValue("?", If(billNo, ""))
            strSQLQuery = strSQLQuery & "And Disbillmast.Cu_Code = ? "
            sqlComm.Parameters.AddWithValue("?", If(CusCode, ""))
            strSQLQuery = strSQLQuery & "And Iprefundmast.Cu_Code = ? "
            sqlComm.Parameters.AddWithValue("?", If(CusCode, ""))

            ' Grouping nets each document against its refunds: a BIL row of 900 and a refund row
            ' of -150 for the same serial sum to 750.
            strSQLQuery = strSQLQuery & ") Group By Type,Bmc_Slno "
            ' Only positive totals are returned, so a fully settled document (900 less a 900
            ' refund gives 0) or an overpaid one drops out, and the table is empty when nothing is
            ' outstanding.
            strSQLQuery = strSQLQuery & "Having Sum(Credit) > 0"

            sqlComm.CommandText = strSQLQuery
            ' The reader runs without a transaction, since none is begun in this method.
            Using sdrVal As System.Data.OleDb.OleDbDataReader = sqlComm.ExecuteReader
                dtbVal.Load(sdrVal)
            End Using

            ' Returning inside Try still runs Finally, which disposes the command and closes the
            ' connection.
            Return dtbVal
        Catch ex As Exception
            If sqlTrans IsNot Nothing Then sqlTrans.Rollback()
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Nothing means the query failed; callers must not read rows from it.
            Return Nothing
        Finally
            sqlComm.Dispose()
            sqlConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Runs the same nine-branch union as CheckMultipleInvoice but without the Having filter, so
    ''' documents whose total is zero or negative are returned too. Returns Nothing on failure.
    ''' </summary>
    Public Function LoadAllBillsIncludingSettled(ByVal rcno As String, ByVal billNo As String, ByVal CusCode As String) As DataTable
        Dim sqlTrans As System.Data.OleDb.OleDbTransaction
        Dim objAppSettings As AppSettings = New AppSettings
        Dim sqlConn As System.Data.OleDb.OleDbConnection = New System.Data.OleDb.OleDbConnection
        Dim sqlComm As System.Data.OleDb.OleDbCommand = New System.Data.OleDb.OleDbCommand
        Dim strErrorLogTitle As String
        Dim strConnStr As String = ""
        Dim strSQLQuery As String = ""
        Dim dtbVal As DataTable = New DataTable
        strErrorLogTitle = ""
        Try
            sqlConn.ConnectionString = objAppSettings.GetConnectionString
            sqlConn.Open()
            sqlComm.Connection = sqlConn
            ' The branches, formulas and parameter order repeat those of CheckMultipleInvoice; a
            ' change to one branch there must be made here as well, or the two methods will
            ' disagree about the same bill.
            strSQLQuery = "Select Type,Sum(Credit) Credit,Bmc_Slno From ( "
            strSQLQuery = strSQLQuery & "Select 'BIL' Type,Billmast.Bmc_Slno,(Nvl(Bmn_Credit,0)+Nvl(Rpn_Ptpayable,0))-Nvl(Bmn_Outcoll,0) Credit "
            strSQLQuery = strSQLQuery & "From Billmast "
            strSQLQuery = strSQLQuery & "Where Nvl(Bmc_Cancel,'N') = 'N' "
            strSQLQuery = strSQLQuery & "And Bmc_Cacr = 'R' "
            strSQLQuery = strSQLQuery & "And Bm_No = ? "
            sqlComm.Parameters.AddWithValue("?", If(billNo, ""))
            strSQLQuery = strSQLQuery & "And Billmast.Cu_Code = ? "
            sqlComm.Parameters.AddWithValue("?", If(CusCode, ""))

            strSQLQuery = strSQLQuery & "Union All "
            strSQLQuery = strSQLQuery & "Select 'BIL' Type,Billmast.Bmc_Slno,Nvl(Bmn_Rtcredit,0) * -1 Credit "
            strSQLQuery = strSQLQuery & "From Billmast,Refundbillmast "
            strSQLQuery = strSQLQuery & "Where Billmast.Bmc_Slno = Refundbillmast.Bmc_Slno "
            strSQLQuery = strSQLQuery & "And Nvl(Billmast.Bmc_Cancel,'N') = 'N' "
            strSQLQuery = strSQLQuery & "And Nvl(Refundbillmast.Rfc_Cancel,'N') = 'N' "
            strSQLQuery = strSQLQuery & "And Bmc_Cacr = 'R' "
            strSQLQuery = strSQLQuery & "And Rfc_Cacr = 'R' And Billmast.Bm_No = ? "
            sqlComm.Parameters.AddWithValue("?", If(billNo, ""))
            strSQLQuery = strSQLQuery & "And Billmast.Cu_Code = ? "
            sqlComm.Parameters.AddWithValue("?", If(CusCode, ""))
            strSQLQuery = strSQLQuery & "And Refundbillmast.Rfc_Cu_Code = ? "
            sqlComm.Parameters.AddWithValue("?", If(CusCode, ""))

            strSQLQuery = strSQLQuery & "Union All "
            strSQLQuery = strSQLQuery & "Select 'PBL' Type,Pbillmast.Bmc_Slno,((Nvl(Rpn_Ptpayable,0) + Nvl(Bmn_Credit,0)) - (Nvl(Bmn_Mretamt,0) + Nvl(Bmn_Outcoll,0))) Credit "
            strSQLQuery = strSQLQuery & "From Pbillmast "
            strSQLQuery = strSQLQuery & "Where Nvl(Bmc_Cancel,'N') = 'N' "
            strSQLQuery = strSQLQuery & "And Bmc_Cacr = 'R' "
            strSQLQuery = strSQLQuery & "And Bm_No = ? "
            sqlComm.Parameters.AddWithValue("?", If(billNo, ""))
            strSQLQuery = strSQLQuery & "And Pbillmast.Cu_Code = ? "
            sqlComm.Parameters.AddWithValue("?", If(CusCode, ""))

            strSQLQuery = strSQLQuery & "Union All "
            strSQLQuery = strSQLQuery & "Select 'OPC' Type,Opbillmast.Opc_Slno Bmc_Slno,Nvl(Opn_Credit,0) - Nvl(Opn_Crrecvd,0) Credit "
            strSQLQuery = strSQLQuery & "From Opbillmast "
            strSQLQuery = strSQLQuery & "Where Nvl(Opn_Cancel,'N') = 'N' "
            strSQLQuery = strSQLQuery & "And Opc_Cacr = 'R' "
            strSQLQuery = strSQLQuery & "And Op_No = ? "
            sqlComm.Parameters.AddWithValue("?", If(billNo, ""))
            strSQLQuery = strSQLQuery & "And Opbillmast.Cu_Code = ? "
            sqlComm.Parameters.AddWithValue("?", If(CusCode, ""))

            strSQLQuery = strSQLQuery & "Union All "
            strSQLQuery = strSQLQuery & "Select 'OPC' Type,Opbillmast.Opc_Slno Bmc_Slno,Nvl(Opbillrefundmast.Ron_Credit,0) * - 1 Credit "
            strSQLQuery = strSQLQuery & "From Opbillmast,Opbillrefundmast "
            strSQLQuery = strSQLQuery & "Where Opbillmast.Opc_Slno = Opbillrefundmast.Opc_Slno "
            strSQLQuery = strSQLQuery & "And Nvl(Opbillmast.Opn_Cancel,'N') = 'N' "
            strSQLQuery = strSQLQuery & "And Nvl(Opbillrefundmast.Roc_Cancel,'N') = 'N' "
            strSQLQuery = strSQLQuery & "And Opc_Cacr = 'R'  "
            strSQLQuery = strSQLQuery & "And Opbillrefundmast.Roc_Cacr = 'R' "
            ' As in CheckMultipleInvoice, Cu_Code precedes Op_No in this branch, so CusCode is
            ' added before billNo.
            strSQLQuery = strSQLQuery & "And Opbillmast.Cu_Code = ? "
            sqlComm.Parameters.AddWithValue("?", If(CusCode, ""))
            strSQLQuery = strSQLQuery & "And Opbillmast.Op_No = ? "
            sqlComm.Parameters.AddWithValue("?", If(billNo, ""))

            strSQLQuery = strSQLQuery & "Union All "
            strSQLQuery = strSQLQuery & "Select 'OPR' Type,Receiptmast.Rpc_Slno Bmc_Slno,(Nvl(Rpn_Credit,0) + Nvl(Rpn_Ptpayable,0)) - Nvl(Rpn_Outcoll,0) Credit "
            strSQLQuery = strSQLQuery & "From Receiptmast "
            strSQLQuery = strSQLQuery & "Where Nvl(Rpc_Cancel,'N') = 'N' "
            strSQLQuery = strSQLQuery & "And Rpc_Cacr = 'R'  "
            strSQLQuery = strSQLQuery & "And Rp_No = ? "
            sqlComm.Parameters.AddWithValue("?", If(billNo, ""))
            strSQLQuery = strSQLQuery & "And Receiptmast.Cu_Code = ? "
            sqlComm.Parameters.AddWithValue("?", If(CusCode, ""))

            strSQLQuery = strSQLQuery & "Union All "
            strSQLQuery = strSQLQuery & "Select 'OPR' Type,Receiptmast.Rpc_Slno Bmc_Slno,Nvl(Refundreceiptmast.Rpn_Rtcredit,0) * -1 Credit "
            strSQLQuery = strSQLQuery & "From Refundreceiptmast,Receiptmast "
            strSQLQuery = strSQLQuery & "Where Refundreceiptmast.Rpc_Slno = Receiptmast.Rpc_Slno "
            strSQLQuery = strSQLQuery & "And Nvl(Receiptmast.Rpc_Cancel,'N') = 'N' "
            strSQLQuery = strSQLQuery & "And Nvl(Refundreceiptmast.Rfc_Cancel,'N') = 'N' "
            strSQLQuery = strSQLQuery & "And Refundreceiptmast.Rfc_Cacr = 'R' "
            strSQLQuery = strSQLQuery & "And Rpc_Cacr = 'R' "
            strSQLQuery = strSQLQuery & "And Receiptmast.Rp_No = ? "
            sqlComm.Parameters.AddWithValue("?", If(billNo, ""))
            strSQLQuery = strSQLQuery & "And Receiptmast.Cu_Code = ? "
            sqlComm.Parameters.AddWithValue("?", If(CusCode, ""))
            strSQLQuery = strSQLQuery & "And Refundreceiptmast.Rfc_Cu_Code = ? "
            sqlComm.Parameters.AddWithValue("?", If(CusCode, ""))

            strSQLQuery = strSQLQuery & "Union All "
            strSQLQuery = strSQLQuery & "Select 'IPC' Type,Disbillmast.Dmc_Slno Bmc_Slno,Nvl(Dmn_Credit,0) - Nvl(Dmn_Crrecvd,0) Credit "
            strSQLQuery = strSQLQuery & "From Disbillmast,Ipadmiss "
            strSQLQuery = strSQLQuery & "Where Disbillmast.Ip_No = Ipadmiss.Ip_No "
            strSQLQuery = strSQLQuery & "And Nvl(Dmc_Cancel,'N') = 'N' "
            strSQLQuery = strSQLQuery & "And Disbillmast.Dmc_Cacr = 'R' "
            strSQLQuery = strSQLQuery & "And Dm_No = ? "
            sqlComm.Parameters.AddWithValue("?", If(billNo, ""))
            strSQLQuery = strSQLQuery & "And Disbillmast.Cu_Code = ? "
            sqlComm.Parameters.AddWithValue("?", If(CusCode, ""))

            strSQLQuery = strSQLQuery & "Union All "
            strSQLQuery = strSQLQuery & "Select 'IPC' Type,Disbillmast.Dmc_Slno Bmc_Slno,Nvl(Iprefundmast.Rin_Credit,0) * -1 Credit "
            strSQLQuery = strSQLQuery & "From Disbillmast,Iprefundmast,Ipadmiss "
            strSQLQuery = strSQLQuery & "Where Disbillmast.Dmc_Slno = Iprefundmast.Dmc_Slno And Disbillmast.Ip_No = Ipadmiss.Ip_No "
            strSQLQuery = strSQLQuery & "And Nvl(Disbillmast.Dmc_Cancel,'N') = 'N' "
            strSQLQuery = strSQLQuery & "And Nvl(Iprefundmast.Ric_Cancel,'N') = 'N' "
            strSQLQuery = strSQLQuery & "And Iprefundmast.Ric_Cacr = 'R' "
            strSQLQuery = strSQLQuery & "And Disbillmast.Dmc_Cacr = 'R' "
            strSQLQuery = strSQLQuery & "And Disbillmast.Dm_No = ? "
            sqlComm.Parameters.AddWithValue("?", If(billNo, ""))
            strSQLQuery = strSQLQuery & "And Disbillmast.Cu_Code = ? "
            sqlComm.Parameters.AddWithValue("?", If(CusCode, ""))
            strSQLQuery = strSQLQuery & "And Iprefundmast.Cu_Code = ? "
            sqlComm.Parameters.AddWithValue("?", If(CusCode, ""))

            ' With no Having clause, a settled document with total 0 and an overpaid one, such as
            ' 500 less a 550 refund giving -50, stay in the result alongside positive totals.
            strSQLQuery = strSQLQuery & ") Group By Type,Bmc_Slno "

            ' The text now holds the same 21 positional markers, matching the 21 values added
            ' above in order.
            sqlComm.CommandText = strSQLQuery
            Using sdrVal As System.Data.OleDb.OleDbDataReader = sqlComm.ExecuteReader
                dtbVal.Load(sdrVal)
            End Using
            ' The caller gets every grouped Type and serial, and can tell settled documents from
            ' open ones by the sign of Credit.
            Return dtbVal
        Catch ex As Exception
            If sqlTrans IsNot Nothing Then sqlTrans.Rollback()
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Nothing signals a failed query, not an empty result.
            Return Nothing
        Finally
            ' Disposal runs on every path, so no connection outlives the call.
            sqlComm.Dispose()
            sqlConn.Dispose()
        End Try
    End Function

#End Region
#Region "Validation Functions"

#End Region
#Region "Events"
#End Region
End Class
