' Reads and updates the billing data behind refunds and deposits: package codes of bill lines,
' deposit flags and balances, the cancel status, refunded and requested refund totals, and active
' outlets. Each method builds its own OleDb connection from AppSettings and binds values to
' positional ? markers in the order they appear in the SQL text. It then disposes the command and
' connection in Finally, so no state is shared between calls and they can be made in any order.
' Every failure is logged through SaveTextToFile. After that, the table-returning methods return
' Nothing, except GetOutletNameAndCode, which rethrows wrapped as the String lookups do, while
' UpdatePatientDeposit rolls back and returns the message.
Imports System.Data.OleDb
Imports System.Web
Imports System.Reflection
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class BillingDAL

    ''' <summary>
    ''' Returns one row per line of the bill with that line's PK_CODE, which may be null. Repeated
    ''' codes are not merged, and an unknown serial gives an empty table.
    ''' </summary>
    Public Function GetPkCode(ByVal bmcslno As String) As DataTable
        Dim dataSetReference As DataSet
        Dim dt As Data.DataTable
        Dim strSql As String
        Dim cmd As OleDbCommand
        Dim cn As OleDbConnection
        Dim appSettingObject As AppSettings
        Dim dbfunctions As ClassDbFunctions
        strSql = ""
        dt = New DataTable
        appSettingObject = New AppSettings
        cn = New OleDbConnection
        cmd = New OleDbCommand
        dbfunctions = New ClassDbFunctions

        Try
            cn.ConnectionString = appSettingObject.GetConnectionString()
            cn.Open()
            cmd.Connection = cn
            strSql = " select PK_CODE  from billdetl where bmc_slno=? "
            cmd.CommandText = strSql
            ' If(bmcslno, "") binds an empty string in place of Nothing. The same guard is used
            ' for most string arguments below.
            cmd.Parameters.AddWithValue("?", If(bmcslno, ""))
            Using dataReader = cmd.ExecuteReader
                dt.Load(dataReader)
            End Using
            Return dt
        Catch ex As Exception
            appSettingObject.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns whatever the database function F_CHK_DUE yields for the patient and hospital code,
    ''' converted to String. Errors are logged and rethrown inside a new exception whose inner
    ''' exception is the original, so callers must catch them.
    ''' </summary>
    Public Function CheckPharmacyDuePatient(ByVal Pt_No As String, ByVal mhcode As String) As String
        Dim ds As DataSet

        Dim dr As OleDbDataReader
        Dim strSql As String = ""
        Dim cmd As OleDbCommand
        Dim cn As OleDbConnection
        Dim appSettingObject As New AppSettings
        ' The "0" start value is never returned, because it is replaced by the scalar before
        ' Return and a failure throws instead.
        Dim iResult As String = "0"
        cn = New OleDbConnection
        cmd = New OleDbCommand
        Try

            cn.ConnectionString = appSettingObject.GetConnectionString()
            cn.Open()
            cmd.Connection = cn

            ' Selecting from dual runs the function once. Its two markers are bound in order:
            ' patient number first, then hospital code.
            strSql = "Select F_CHK_DUE (?,?) from dual "
            cmd.CommandText = strSql
            cmd.Parameters.AddWithValue("?", If(Pt_No, ""))
            cmd.Parameters.AddWithValue("?", If(mhcode, ""))
            iResult = cmd.ExecuteScalar

            Return iResult
        Catch ex As Exception
            appSettingObject.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns a one-column table with the item's deposit flag, read as 'N' where the column is
    ''' null. An unknown pd_code gives an empty table.
    ''' </summary>
    Public Function GetProcedureDeposit(ByVal pdcode As String) As DataTable
        Dim dataSetReference As DataSet
        Dim dt As Data.DataTable
        Dim strSql As String
        Dim cmd As OleDbCommand
        Dim cn As OleDbConnection
        Dim appSettingObject As AppSettings
        Dim dbfunctions As ClassDbFunctions
        strSql = ""
        dt = New DataTable
        appSettingObject = New AppSettings
        cn = New OleDbConnection
        cmd = New OleDbCommand
        dbfunctions = New ClassDbFunctions

        Try
            cn.ConnectionString = appSettingObject.GetConnectionString()
            cn.Open()
            cmd.Connection = cn
            strSql = " select nvl(pdc_deposit,'N')pdc_deposit  from prodescription where pd_code = ? "
            cmd.CommandText = strSql
            cmd.Parameters.AddWithValue("?", If(pdcode, ""))
            Using dataReader = cmd.ExecuteReader
                dt.Load(dataReader)
            End Using
            Return dt
        Catch ex As Exception
            appSettingObject.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the patient's deposit balance as a String, with a null balance read as 0. When no
    ''' patient matches, ExecuteScalar returns Nothing and so does this method. Errors are logged
    ''' and rethrown wrapped.
    ''' </summary>
    Public Function GetPatientDeposit(ByVal ptno As String) As String
        Dim ds As DataSet

        Dim dr As OleDbDataReader
        Dim strSql As String = ""
        Dim cmd As OleDbCommand
        Dim cn As OleDbConnection
        Dim appSettingObject As New AppSettings
        Dim lddeposit As String = "0"
        cn = New OleDbConnection
        cmd = New OleDbCommand
        Try

            cn.ConnectionString = appSettingObject.GetConnectionString()
            cn.Open()
            cmd.Connection = cn

            strSql = "  select nvl(ptn_deposit,0) ptn_deposit from patient where pt_no =? "
            cmd.CommandText = strSql
            cmd.Parameters.AddWithValue("?", If(ptno, ""))
            lddeposit = cmd.ExecuteScalar

            Return lddeposit
        Catch ex As Exception
            appSettingObject.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Subtracts an amount from the patient's deposit inside a transaction. On success, Return True
    ''' is converted to the String "True". On failure the transaction is rolled back and the
    ''' exception message is returned, so success and failure are told apart by the returned text
    ''' rather than by an exception.
    ''' </summary>
    Public Function UpdatePatientDeposit(ByVal ptno As String, ByVal lddepodit As Decimal) As String

        Dim strSql As String = ""
        Dim cmd As OleDbCommand
        Dim cn As OleDbConnection
        Dim appSettingObject As New AppSettings
        Dim dbFunctionObject As New ClassDbFunctions
        cn = New OleDbConnection
        cmd = New OleDbCommand
        Dim mTxn As OleDbTransaction
        Try

            cn.ConnectionString = appSettingObject.GetConnectionString()
            cn.Open()
            cmd.Connection = cn
            mTxn = cn.BeginTransaction()
            cmd.Transaction = mTxn

            ' Worked example: a deposit of 500 with lddepodit 120 leaves 380, and a negative
            ' amount raises the balance. A null ptn_deposit stays null, since null minus a number
            ' is null in SQL. The amount is added first because its marker comes before pt_no.
            strSql = "     update patient set ptn_deposit = ptn_deposit - ? where pt_no = ? "
            cmd.CommandText = strSql
            cmd.Parameters.AddWithValue("?", lddepodit)
            cmd.Parameters.AddWithValue("?", If(ptno, ""))
            ' A patient number with no row updates zero rows. That is not an error, so the commit
            ' still runs and "True" is returned.
            cmd.ExecuteNonQuery()

            mTxn.Commit()
            Return True

        Catch ex As Exception
            ' mTxn is set only once BeginTransaction has run, so a failure while opening the
            ' connection skips the rollback.
            If mTxn IsNot Nothing Then
                If mTxn IsNot Nothing Then mTxn.Rollback()
            End If
            appSettingObject.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return ex.Message
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the customer's cuc_depositor value as stored, with no null replacement. An unknown
    ''' cu_code gives an empty table.
    ''' </summary>
    Public Function GetCustomerDepositor(ByVal cucode As String) As DataTable
        Dim ds As DataSet

        Dim dr As OleDbDataReader
        Dim strSql As String = ""
        Dim cmd As OleDbCommand
        Dim cn As OleDbConnection
        Dim appSettingObject As New AppSettings
        Dim dt As New DataTable
        cn = New OleDbConnection
        cmd = New OleDbCommand
        Try
            cn.ConnectionString = appSettingObject.GetConnectionString()
            cn.Open()
            cmd.Connection = cn


            strSql = " select cuc_depositor from customer where cu_code = ?   "

            cmd.CommandText = strSql
            cmd.Parameters.AddWithValue("?", If(cucode, ""))
            Using dataReader = cmd.ExecuteReader
                dt.Load(dataReader)

            End Using
            Return dt
        Catch ex As Exception
            appSettingObject.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Counts the bill rows with that serial whose cancel flag is 'C' and returns the count as a
    ''' String, so "0" means not cancelled. Errors are logged and rethrown wrapped.
    ''' </summary>
    Public Function GetBillCancelStatus(ByVal bmcslno As String) As String
        Dim ds As DataSet

        Dim dr As OleDbDataReader
        Dim strSql As String = ""
        Dim cmd As OleDbCommand
        Dim cn As OleDbConnection
        Dim appSettingObject As New AppSettings
        Dim iResult As String = "0"
        cn = New OleDbConnection
        cmd = New OleDbCommand
        Try

            cn.ConnectionString = appSettingObject.GetConnectionString()
            cn.Open()
            cmd.Connection = cn


            strSql = " select count(bmc_slno) from billmast where bmc_slno =? and bmc_cancel ='C' "

            cmd.CommandText = strSql
            cmd.Parameters.AddWithValue("?", If(bmcslno, ""))
            iResult = cmd.ExecuteScalar

            Return iResult
        Catch ex As Exception
            appSettingObject.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Totals the patient, credit, co-payment and deduction refund amounts over the bill's refunds
    ''' in one hospital, counting refunds whose cancel flag is null, 'N' or 'P'. The sums are
    ''' aggregates without Group By and wrapped in NVL, so a successful call always yields exactly
    ''' one row, holding zeros when no refund matches.
    ''' </summary>
    Public Function GetRefundDetailsofBill(ByVal bmcslno As String, ByVal MhCode As String) As DataTable
        Dim appSettingObject As New AppSettings
        Dim cmd As New OleDbCommand
        Dim cn As New OleDbConnection
        Dim sQuery As String = ""
        Try
            cn.ConnectionString = appSettingObject.GetConnectionString()
            cn.Open()
            cmd.Connection = cn
            Dim dt As New DataTable

            sQuery += " SELECT NVL(SUM(RPN_RTPTPAYABLE),0) PATIENTREFUNDABLEAMT,NVL(SUM(BMN_RTCREDIT),0) CREDITREFUNDABLEAMT,  "
            sQuery += " NVL(SUM(RPN_RTTOTCOPAYMENT),0) COPAYREFUNDABLEAMT,NVL(SUM(RPN_RTTOTDEDUCT),0) DEDUCTREFUNDABLEAMT  FROM REFUNDBILLMAST WHERE "
            sQuery += " BMC_SLNO=? AND nvl(RFC_CANCEL,'N') in ('N','P')  AND MH_CODE=? "
            cmd.CommandText = sQuery
            cmd.Parameters.AddWithValue("?", If(bmcslno, ""))
            cmd.Parameters.AddWithValue("?", If(MhCode, ""))
            Using dataReader = cmd.ExecuteReader()
                dt.Load(dataReader)
            End Using
            Return dt
        Catch ex As Exception
            appSettingObject.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the bill line's net and refunded amounts together with the discount, tax, cess and
    ''' two tax-split totals already refunded for that line. Each total is a scalar subquery over
    ''' non-cancelled refund details. Without NVL, a total is null when no refund row exists. One
    ''' row comes back per matching uncancelled bill line, and each row carries the same totals.
    ''' </summary>
    Public Function GetRefundedQuantityRequested(ByVal bmcslno As String, ByVal pdCode As String, ByVal bmccnt As String, ByVal MhCode As String) As DataTable
        Dim appSettingObject As New AppSettings
        Dim cmd As New OleDbCommand
        Dim cn As New OleDbConnection
        Dim sQuery As String = ""
        Try
            cn.ConnectionString = appSettingObject.GetConnectionString()
            cn.Open()
            cmd.Connection = cn
            Dim dt As New DataTable

            sQuery = "   select BMN_NETAMT,BDN_REFUNDAMT, "
            sQuery += " (SELECT SUM(RFN_DISAMT) FROM REFUNDBILLDETL WHERE BMC_SLNO=? AND  BMC_CNT=? AND(RFC_CANCEL='N'  or  RFC_CANCEL is null) AND PD_CODE=? AND MH_CODE=? ) REFUNDDISCOUNTAMT, "
            sQuery += " (SELECT SUM(RFN_TOTTAX) FROM REFUNDBILLDETL WHERE BMC_SLNO=? AND  BMC_CNT=? AND (RFC_CANCEL='N'  or  RFC_CANCEL is null) AND PD_CODE=? AND MH_CODE=? ) REFUNDTAXAMT, "
            sQuery += " (SELECT SUM(RFN_TOTCESS) FROM REFUNDBILLDETL WHERE BMC_SLNO=? AND  BMC_CNT=? AND (RFC_CANCEL='N'  or  RFC_CANCEL is null) AND PD_CODE=? AND MH_CODE=? ) REFUNDCESSAMT, "
            sQuery += " (SELECT SUM(RFN_TAXSPLIT1) FROM REFUNDBILLDETL WHERE BMC_SLNO=? AND  BMC_CNT=? AND (RFC_CANCEL='N'  or  RFC_CANCEL is null) AND PD_CODE=? AND MH_CODE=? ) REFUNDSPLIT1, "
            sQuery += " (SELECT SUM(RFN_TAXSPLIT2) FROM REFUNDBILLDETL WHERE BMC_SLNO=? AND  BMC_CNT=? AND (RFC_CANCEL='N'  or  RFC_CANCEL is null) AND PD_CODE=? AND MH_CODE=? ) REFUNDSPLIT2 "
            ' Each of the five subqueries has four markers in the order BMC_SLNO, BMC_CNT,
            ' PD_CODE, MH_CODE, so the loop appends 20 values in that order before the outer
            ' query's markers. Adding or removing a subquery means changing the loop bound with
            ' it.
            For subQuery As Integer = 1 To 5
                cmd.Parameters.AddWithValue("?", If(bmcslno, ""))
                cmd.Parameters.AddWithValue("?", If(bmccnt, ""))
                cmd.Parameters.AddWithValue("?", If(pdCode, ""))
                cmd.Parameters.AddWithValue("?", If(MhCode, ""))
            Next
            ' The outer WHERE puts its markers in the order serial, item, count, hospital, which
            ' differs from the subqueries. For that reason each value below is added right after
            ' its own marker.
            sQuery += " from billdetl  where bmc_slno=?  "
            cmd.Parameters.AddWithValue("?", If(bmcslno, ""))
            sQuery += " and (BMC_CANCEL='N'  or  BMC_CANCEL is null) "
            sQuery += " and PD_CODE=? "
            cmd.Parameters.AddWithValue("?", If(pdCode, ""))
            sQuery += " and BMC_CNT=? "
            cmd.Parameters.AddWithValue("?", If(bmccnt, ""))
            sQuery += " and MH_CODE=? "
            cmd.Parameters.AddWithValue("?", If(MhCode, ""))
            cmd.CommandText = sQuery
            Using dataReader = cmd.ExecuteReader()
                dt.Load(dataReader)
            End Using
            Return dt
        Catch ex As Exception
            appSettingObject.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Sums the requested quantity and requested amount over open, non-cancelled refund requests
    ''' for one bill line, optionally limited to one request type. Without Group By the aggregate
    ''' always yields one row, and when nothing matches, the sums and Rrc_Refmode are null. Min
    ''' keeps the lowest refund mode value when requests differ.
    ''' </summary>
    Public Function GetTotalQuantityRequested(ByVal bmcslno As String, ByVal pdCode As String, ByVal bmccnt As String, ByVal MhCode As String, Optional ByVal BillType As String = "") As DataTable
        Dim appSettingObject As New AppSettings
        Dim cmd As New OleDbCommand
        Dim cn As New OleDbConnection
        Dim sQuery As String = ""
        Try
            cn.ConnectionString = appSettingObject.GetConnectionString()
            cn.Open()
            cmd.Connection = cn
            Dim dt As New DataTable

            ' RFN_RATE holds an amount, not a rate. For example, requests of 2 at 50 and 1 at 100
            ' give RFN_REQQTY 3 and RFN_RATE 200.
            sQuery = " select sum(RFN_REQQTY) RFN_REQQTY,SUM(RFN_REQQTY * RFN_RATE) RFN_RATE,Min(Rrc_Refmode) Rrc_Refmode   "
            sQuery += "from refundreqmast,refundreqdetl  "
            ' IN with a single marker compares against one bound value, so bmcslno is matched as a
            ' whole.
            sQuery += "where refundreqdetl.RFC_MODULESLNO IN (?)  "
            cmd.Parameters.AddWithValue("?", If(bmcslno, ""))
            ' The master is outer-joined, but the plain RFC_CLOSE='N' test is not true for a
            ' detail with no master. Such details are therefore left out here, unlike in
            ' GetTotalQuantityRequestedForRefund.
            sQuery += "and refundreqdetl.RFC_CANCEL='N' and  refundreqmast.RRC_SLNO(+)=refundreqdetl.RRC_SLNO "
            sQuery += "and refundreqmast.RFC_CLOSE='N' "
            sQuery += "and refundreqdetl.PD_CODE=? "
            cmd.Parameters.AddWithValue("?", If(pdCode, ""))
            sQuery += "and refundreqdetl.RFC_MODULECNT=?   "
            cmd.Parameters.AddWithValue("?", If(bmccnt, ""))
            sQuery += "and refundreqdetl.MH_CODE=?   "
            cmd.Parameters.AddWithValue("?", If(MhCode, ""))
            ' An empty or Nothing BillType skips the type filter, because VB compares Nothing as
            ' equal to "".
            If BillType <> "" Then
                sQuery += "and refundreqmast.RFC_TYPE=?   "
                cmd.Parameters.AddWithValue("?", BillType)
            End If
            cmd.CommandText = sQuery
            Using dataReader = cmd.ExecuteReader()
                dt.Load(dataReader)
            End Using
            Return dt
        Catch ex As Exception
            appSettingObject.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Works like GetTotalQuantityRequested but without the count filter, grouped by refund mode
    ''' with a null mode read as 'C', and optionally limited to one request serial. Because of the
    ''' grouping it returns one row per mode, and no row at all when nothing matches.
    ''' </summary>
    Public Function GetTotalQuantityRequestedForRefund(ByVal bmcslno As String, ByVal pdCode As String, ByVal MhCode As String, Optional RRCSlno As String = "") As DataTable
        Dim appSettingObject As New AppSettings
        Dim cmd As New OleDbCommand
        Dim cn As New OleDbConnection
        Dim sQuery As String = ""
        Try
            cn.ConnectionString = appSettingObject.GetConnectionString()
            cn.Open()
            cmd.Connection = cn
            Dim dt As New DataTable

            sQuery = " select sum(RFN_REQQTY) RFN_REQQTY,SUM(RFN_REQQTY * RFN_RATE) RFN_RATE,Nvl(Rrc_Refmode,'C') Rrc_Refmode  "
            sQuery += "from refundreqmast,refundreqdetl  "
            sQuery += "where refundreqdetl.RFC_MODULESLNO IN (?)  "
            cmd.Parameters.AddWithValue("?", If(bmcslno, ""))
            sQuery += "and refundreqdetl.RFC_CANCEL='N' and  refundreqmast.RRC_SLNO(+)=refundreqdetl.RRC_SLNO "
            ' Nvl keeps details whose outer-joined master is missing, since a null close flag
            ' reads as open.
            sQuery += "and nvl(refundreqmast.RFC_CLOSE,'N')='N' "
            sQuery += "and refundreqdetl.PD_CODE=? "
            cmd.Parameters.AddWithValue("?", If(pdCode, ""))
            sQuery += "and refundreqdetl.MH_CODE=?   "
            cmd.Parameters.AddWithValue("?", If(MhCode, ""))
            ' Only a non-empty RRCSlno adds the request-serial filter. Its marker follows the
            ' hospital marker, so its value is appended last.
            If RRCSlno.Length > 0 Then
                sQuery += " and refundreqdetl.RRC_SLNO=?   "
                cmd.Parameters.AddWithValue("?", RRCSlno)
            End If
            sQuery += "Group By Nvl(Rrc_Refmode,'C') "
            cmd.CommandText = sQuery
            Using dataReader = cmd.ExecuteReader()
                dt.Load(dataReader)
            End Using
            Return dt
        Catch ex As Exception
            appSettingObject.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists the code and description of active outlets for a hospital, sorted by description, with
    ''' a null status read as inactive. Unlike the other table-returning methods in this file, an
    ''' error is rethrown wrapped rather than returned as Nothing.
    ''' </summary>
    Public Function GetOutletNameAndCode(ByVal mhCode As String, ByVal sString As String) As DataTable
        Dim dt As New DataTable
        Dim dbFunctionObject As New ClassDbFunctions
        Dim sQuery As String = ""
        Dim appSettingObject As New AppSettings
        Dim cmd As OleDbCommand
        Dim cn As OleDbConnection
        cn = New OleDbConnection
        cmd = New OleDbCommand

        Try
            cn.ConnectionString = appSettingObject.GetConnectionString
            cn.Open()
            cmd.Connection = cn
            sQuery = "Select Ou_Code,Ouc_Desc From Outlet Where Nvl(Ouc_Status,'N') = 'Y' "
            sQuery &= " And Ouc_Mhcode = ? "
            cmd.Parameters.AddWithValue("?", If(mhCode, ""))
            If sString <> "" Then
                sQuery &= " And " & sString
            End If
            ' Order By must stay last in the text, so it is appended after the optional extra
            ' condition.
            sQuery &= " Order By Ouc_Desc Asc"
            cmd.CommandText = sQuery
            Using dataReader = cmd.ExecuteReader
                dt.Load(dataReader)
            End Using
            cn.Close()
            Return dt
        Catch ex As Exception
            appSettingObject.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to BillingDAL GetOutletNameAndCode.", ex)
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function


End Class
