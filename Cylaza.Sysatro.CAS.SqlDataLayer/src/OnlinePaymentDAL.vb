' Stores and reads online payment records in an OnlinePayments table through OLE DB, using Oracle
' SQL (sysdate, dual, dbms_random, (+) outer joins). Each method opens its own connection from
' AppSettings.GetConnectionString, binds values to positional ? markers, and disposes the command
' and connection in its Finally block, so no state is shared between calls. A payment starts as a
' pending 'N' row created by SavePayment. UpdatePaymentStatus then records the gateway result as
' 'S' or 'F', and the query methods return DataTables or single values for lookups. Every failure
' is logged through AppSettings.SaveTextToFile and turned into a fallback return value instead of
' being rethrown.
Imports System.Data.OleDb
Imports System.Web


Public Class OnlinePaymentDAL
    ''' <summary>
    ''' The branch depends on OpcKey. When it is null or empty, a new key is generated and a pending
    ''' row is inserted. Otherwise the existing row is marked 'S'. The same dto is always returned,
    ''' and callers detect a failed new save by its OpcKey having been cleared to empty.
    ''' </summary>
    Public Function SavePayment(ByVal _OnlinePaymentDto As Core.OnlinePaymentDto) As Core.OnlinePaymentDto
        Dim AppSettings As New AppSettings
        Dim oTrans As OleDbTransaction
        Dim oCmd As New OleDbCommand
        Dim oConn As New OleDbConnection
        ' sNewKey = "N" flags the insert path. It is read again in Catch to decide whether the key
        ' must be cleared.
        Dim sSql As String, sNewKey As String = "", iErrCode As Int32 = 0
        sSql = ""
        sNewKey = ""
        Try
            oConn.ConnectionString = AppSettings.GetConnectionString
            oConn.Open()
            oCmd.Connection = oConn
            ' A transaction wraps the insert and the optional paymentrequest update, so both
            ' commit or roll back together. If Open throws first, oTrans stays Nothing and Catch
            ' skips the rollback.
            oTrans = oConn.BeginTransaction
            oCmd.Transaction = oTrans
            If String.IsNullOrEmpty(_OnlinePaymentDto.OpcKey) Then sNewKey = "N"
            If sNewKey = "N" Then
                With _OnlinePaymentDto
                    ' The key is a 14-digit server timestamp followed by a random integer rounded
                    ' into 100000–999999, giving 20 characters in all.
                    sSql = "Select to_char(sysdate,'yyyymmddhhmiss') || round(dbms_random.value(100000,999999),0) from dual"
                    oCmd.CommandText = sSql
                    ' The key is written onto the dto before the insert, so the returned object
                    ' carries the same value as the stored row.
                    .OpcKey = CStr(oCmd.ExecuteScalar & "")
                    sSql = " Insert into OnlinePayments ( "
                    sSql += "OPC_KEY, OPD_DATE, OPC_TRANSTYPE,OPC_TRANSACTIONID,OPC_TRANSINFO,OPC_FROM, PUN_SLNO, PPN_MEMBERSLNO, PT_NO, IP_NO, "
                    sSql += " OPN_AMOUNT, OPC_PAYMENTSTATUS, MH_CODE, US_CODE,PG_SLNO) "
                    ' OPD_DATE comes from the database clock and the status is fixed as 'N' in the
                    ' SQL text. That leaves 13 ? markers, matched by the 13 parameters below.
                    sSql += "values (?,sysdate,?,?,"
                    sSql += "?,?,"
                    sSql += "?,?,?,?"
                    sSql += ",?,'N',?,? "
                    sSql += ",?)"
                    oCmd.CommandText = sSql
                    ' OLE DB binds by position, not by name, so these calls must stay in the
                    ' column-list order. Replace is called on every string field except PgSlno, so
                    ' a null string field throws and ends in Catch, which blanks the key.
                    oCmd.Parameters.AddWithValue("@OpcKey", .OpcKey.Replace("'", ""))
                    oCmd.Parameters.AddWithValue("@TransactionType", .TransactionType.Replace("'", ""))
                    oCmd.Parameters.AddWithValue("@TransactionID", .TransactionID.Replace("'", ""))
                    oCmd.Parameters.AddWithValue("@TransactionInfo", .TransactionInfo.Replace("'", ""))
                    oCmd.Parameters.AddWithValue("@TransactionFrom", .TransactionFrom.Replace("'", ""))
                    oCmd.Parameters.AddWithValue("@PortalUser", .PortalUser.Replace("'", ""))
                    oCmd.Parameters.AddWithValue("@MemberSlno", .MemberSlno)
                    oCmd.Parameters.AddWithValue("@PtNo", .PtNo.Replace("'", ""))
                    oCmd.Parameters.AddWithValue("@IpNo", .IpNo.Replace("'", ""))
                    oCmd.Parameters.AddWithValue("@Amount", .Amount)
                    oCmd.Parameters.AddWithValue("@MultiHospitalCode", .MultiHospitalCode.Replace("'", ""))
                    oCmd.Parameters.AddWithValue("@UserCode", .UserCode.Replace("'", ""))
                    oCmd.Parameters.AddWithValue("@PgSlno", If(.PgSlno, ""))
                    iErrCode = oCmd.ExecuteNonQuery()
                    ' Zero affected rows blanks the key so the caller sees failure. Execution
                    ' still continues to the commit.
                    If iErrCode <= 0 Then
                        _OnlinePaymentDto.OpcKey = ""
                    End If

                    ' For "PR" origins, TransactionInfo holds the prc_key of a payment request,
                    ' and the new key is stored on that request. The insert's 13 bindings are
                    ' cleared first so only these two are positionally bound.
                    If .TransactionFrom = "PR" Then
                        sSql = "update paymentrequest set opc_key=? where prc_key=?"
                        oCmd.CommandText = sSql
                        oCmd.Parameters.Clear()
                        oCmd.Parameters.AddWithValue("@OpcKey", .OpcKey)
                        oCmd.Parameters.AddWithValue("@TransactionInfo", .TransactionInfo)
                        oCmd.ExecuteNonQuery()
                    End If
                End With
            Else
                With _OnlinePaymentDto
                    ' For an existing key, the row is only flipped to 'S'. The affected-row count
                    ' is not checked, so a key that matches no row still commits and is returned
                    ' unchanged.
                    sSql = " update OnlinePayments set OPC_PAYMENTSTATUS='S' where OPC_KEY=?"
                    oCmd.CommandText = sSql
                    oCmd.Parameters.AddWithValue("@OpcKey", .OpcKey)
                    iErrCode = oCmd.ExecuteNonQuery()
                End With
            End If
            ' The commit runs for both branches, after all statements have succeeded.
            oTrans.Commit()
            oConn.Close()
            Return _OnlinePaymentDto
        Catch ex As Exception
            If oTrans IsNot Nothing Then oTrans.Rollback()
            ' The log text dereferences HttpContext.Current.Request, so it assumes it runs inside
            ' a web request.
            AppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Only the insert path clears the key on error. On the update path the caller gets its
            ' own key back even though the update was rolled back.
            If sNewKey = "N" Then _OnlinePaymentDto.OpcKey = ""
            Return _OnlinePaymentDto
        Finally
            ' Finally runs after either Return, so resources are released on success and on
            ' failure.
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the matching row, or an empty table when the key is unknown. It returns Nothing on
    ''' any error, including a null PaymentId, because Replace is called on it, so callers must tell
    ''' Nothing apart from an empty table.
    ''' </summary>
    Public Function GetPayment(ByVal PaymentId As String) As DataTable
        Dim AppSettings As New AppSettings
        Dim oConn As New OleDbConnection
        Dim oCmd As New OleDbCommand
        Dim dt As New DataTable
        Dim sSql As String = ""
        Try
            oConn.ConnectionString = AppSettings.GetConnectionString
            oConn.Open()
            oCmd.Connection = oConn
            sSql = " Select OPC_KEY, OPD_DATE, OPC_TRANSTYPE, PUN_SLNO, PPN_MEMBERSLNO, PT_NO, IP_NO, OPN_AMOUNT,  "
            sSql += "PG_SLNO, OPC_PAYMENTSTATUS, OPC_PGMESSAGE, OPC_PGTXNID, OPC_PGRECEIPTNO, OPC_PGGATEWAYNAME,  "
            sSql += "OPC_PGPAYMENTMODE, MH_CODE, US_CODE, OPC_TRANSACTIONID, OPC_TRANSINFO, OPC_FROM from onlinepayments where opc_key=? "
            oCmd.CommandText = sSql
            ' Apostrophes are stripped to match the form in which SavePayment stored the key.
            oCmd.Parameters.AddWithValue("@PaymentId", PaymentId.Replace("'", ""))
            Using oDr As OleDbDataReader = oCmd.ExecuteReader()
                dt.Load(oDr)
            End Using
            Return dt
        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Records a gateway response against the row whose OPC_KEY equals OrderId. It returns True
    ''' only when at least one row was updated and committed. Otherwise it rolls back and returns
    ''' False.
    ''' </summary>
    Public Function UpdatePaymentStatus(ByVal _pgInfo As Core.PGInfo, ByVal _OnlinePaymentDto As Core.PaymentResponseInfo) As Boolean
        Dim AppSettings As New AppSettings
        Dim oTrans As OleDbTransaction
        Dim oCmd As New OleDbCommand
        Dim oConn As New OleDbConnection
        Dim sSql As String = "", sErrormsg As String = "", iErrCode As Int32 = 0
        Try
            oConn.ConnectionString = AppSettings.GetConnectionString
            oConn.Open()
            oCmd.Connection = oConn
            oTrans = oConn.BeginTransaction
            oCmd.Transaction = oTrans
            With _OnlinePaymentDto
                ' The status letter is built into the SQL text, not bound. Only 'S'
                ' (ResponseStatus true) or 'F' can result. OPD_COMPLETED is stamped with the
                ' database time.
                sSql = " update OnlinePayments set OPD_COMPLETED=sysdate, PG_SLNO=?,OPC_PAYMENTSTATUS='" & IIf(.ResponseStatus, "S", "F") & "', "
                sSql += "OPC_PGMESSAGE=?,OPC_PGTXNID=?,"
                sSql += "OPC_PGRECEIPTNO=?,OPC_PGGATEWAYNAME=?, "
                sSql += "OPC_PGPAYMENTMODE=? where OPC_KEY=? "
                oCmd.CommandText = sSql
                ' Binding order follows the ? markers: gateway id, message, gateway txn id,
                ' receipt no, OrderInfo1 into OPC_PGGATEWAYNAME, OrderInfo2 into
                ' OPC_PGPAYMENTMODE, then the key. Calling ToString on each response field means a
                ' null field throws and the method returns False.
                oCmd.Parameters.AddWithValue("@GatewayId", If(_pgInfo.GatewayId, ""))
                oCmd.Parameters.AddWithValue("@ResponseMessage", .ResponseMessage.ToString())
                oCmd.Parameters.AddWithValue("@PGTransactionId", .PGTransactionId.ToString())
                oCmd.Parameters.AddWithValue("@PGReceiptNo", .PGReceiptNo.ToString())
                oCmd.Parameters.AddWithValue("@OrderInfo1", .OrderInfo1.ToString())
                oCmd.Parameters.AddWithValue("@OrderInfo2", .OrderInfo2.ToString())
                oCmd.Parameters.AddWithValue("@OrderId", .OrderId.Replace("'", ""))
            End With
            iErrCode = oCmd.ExecuteNonQuery()
            ' Zero updated rows is turned into an exception, so the rollback and logging in Catch
            ' handle an unknown key like any other failure.
            If (iErrCode <= 0) Then Throw New Exception("Unable to find order info")
            oTrans.Commit()
            oConn.Close()
            Return True
        Catch ex As Exception

            If oTrans IsNot Nothing Then oTrans.Rollback()
            AppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Builds a WITH block (OnlineTrans) filtered by the arguments. It then joins successful
    ''' payments to the module table for their transaction type, adds every non-successful payment,
    ''' and sorts newest first. It returns Nothing on error.
    ''' </summary>
    Public Function GetPaymentHistory(ByVal PortalUser As String, Optional ByVal Ptno As String = "", Optional ByVal HoCode As String = "", Optional ByVal Fromdate As Date = Nothing, Optional ByVal Todate As Date = Nothing, Optional ByVal OnlinePaymentKey As String = "", Optional ByVal Status As String = "All") As DataTable
        Dim AppSettings As New AppSettings
        Dim oConn As New OleDbConnection
        Dim oCmd As New OleDbCommand
        Dim dt As New DataTable
        Dim sSql As String = ""

        Try
            oConn.ConnectionString = AppSettings.GetConnectionString
            oConn.Open()
            oCmd.Connection = oConn
            sSql = " With OnlineTrans as  "
            sSql += "( "
            ' The inner join to Patient drops payments with no matching PT_NO, while the (+) join
            ' keeps patients without a salutation. The name becomes the alias, ". ", then the
            ' patient name, each with initial capitals.
            sSql += "Select  initcap(D.sac_alias)||'. '|| initcap(C.PTC_PTNAME) PTC_PTNAME,A.OPC_KEY, A.OPD_DATE, A.OPC_TRANSTYPE, A.PUN_SLNO, A.PPN_MEMBERSLNO, A.PT_NO, A.IP_NO, A.OPN_AMOUNT, A.PG_SLNO,  "
            sSql += " A.OPC_PAYMENTSTATUS, A.OPC_PGMESSAGE, A.OPC_PGTXNID, A.OPC_PGRECEIPTNO, A.OPC_PGGATEWAYNAME, A.OPC_PGPAYMENTMODE,   "
            sSql += "A.MH_CODE,  A.OPC_TRANSACTIONID, A.OPC_TRANSINFO, A.OPC_FROM, A.OPD_COMPLETED  "
            sSql += "  from onlinepayments A,Patient C,salutation D where  a.pt_no=c.pt_no and c.sa_code=d.sa_code(+)   "
            ' Only "Failed" (anything not 'S') and "Success" filter here. "All" or any other text
            ' applies no status filter.
            If Status = "Failed" Then
                sSql += " AND a.OPC_PAYMENTSTATUS<>'S'"
            ElseIf Status = "Success" Then
                sSql += " AND a.OPC_PAYMENTSTATUS='S'"
            End If
            ' Val reads the leading number, so "12ab" gives 12 and "", "0" or plain text give 0,
            ' which skips the user filter. The number is written into the SQL text, not bound.
            If Val(PortalUser) > 0 Then
                sSql += " AND a.PUN_SLNO=" & Val(PortalUser) & " "
            End If
            ' Parameters are added in the same order as their ? markers are appended: Ptno,
            ' HoCode, then the key. Ptno must not be null because Trim is called on it.
            If Ptno.Trim <> "" Then
                sSql += " AND a.PT_NO=?"
                oCmd.Parameters.AddWithValue("@Ptno", Ptno)
            End If
            If HoCode <> "" Then
                sSql += " AND a.MH_CODE=?"
                oCmd.Parameters.AddWithValue("@HoCode", HoCode)
            End If
            If OnlinePaymentKey <> "" Then
                sSql += " AND a.OPC_KEY=?"
                oCmd.Parameters.AddWithValue("@OnlinePaymentKey", OnlinePaymentKey.Replace("'", ""))
            End If


            ' An omitted Date equals Nothing (DateTime.MinValue), which means no date filter. When
            ' Fromdate is given, Todate is used as passed, so both must be supplied. Invariant
            ' dd/MM/yyyy text with 00:00:00 and 23:59:59 covers both whole days; for example, day
            ' 5 of month 3 becomes '05/03/<year> 00:00:00'.
            If Fromdate <> Nothing Then
                sSql += " AND OPD_DATE BETWEEN TO_DATE('" & Fromdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss')"
                sSql += " AND TO_DATE('" & Todate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            End If
            sSql += ") "
            sSql += "Select * from ( "
            ' UNION ALL takes its column names from this first branch, so every branch's module
            ' serial and number appear as ModuleSlno and ModuleNO. A successful payment appears
            ' only if its type matches one of the five branches and a module row shares its
            ' opc_key.
            sSql += "Select A.*,B.AR_SLNO ModuleSlno,B.AR_NO ModuleNO  from OnlineTrans A,opadvance B where a.opc_key=b.opc_key and a.OPC_TRANSTYPE='Advance' and a.OPC_PAYMENTSTATUS='S'  "
            sSql += "union all "
            sSql += "Select A.*,B.BMC_SLNO,B.BM_NO  from OnlineTrans A,billmast B where a.opc_key=b.opc_key and a.OPC_TRANSTYPE='GeneralBill' and a.OPC_PAYMENTSTATUS='S' "
            sSql += "union all "
            sSql += "Select A.*,B.BMC_SLNO,B.BM_NO  from OnlineTrans A,pbillmast B where a.opc_key=b.opc_key and a.OPC_TRANSTYPE='PharmacyBill' and a.OPC_PAYMENTSTATUS='S' "
            sSql += "union all "
            sSql += "Select A.*,B.IRC_SLNO,B.IR_NO  from OnlineTrans A,ipreceipt B where a.opc_key=b.opc_key and a.OPC_TRANSTYPE='DischargeBill' and a.OPC_PAYMENTSTATUS='S' "
            sSql += "union all "
            ' Appointments match their type case-insensitively through upper and carry empty
            ' module columns.
            sSql += "Select A.*,'' IRC_SLNO,'' IR_NO  from OnlineTrans A,advbookblck B where a.opc_key=b.opc_key and upper(a.OPC_TRANSTYPE)='APPOINTMENT' and a.OPC_PAYMENTSTATUS='S' "
            sSql += "union all "
            ' Every non-successful row appears once, with empty module columns, whatever its
            ' transaction type.
            sSql += "Select A.*,'',''  from OnlineTrans A where  a.OPC_PAYMENTSTATUS<>'S' "
            sSql += ") order by opd_date desc,PTC_PTNAME "

            oCmd.CommandText = sSql
            Using oDr As OleDbDataReader = oCmd.ExecuteReader()
                dt.Load(oDr)
            End Using
            oConn.Close()
            Return dt
        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Sets PT_NO on the row for OpcKey, with null values bound as "". It returns False, after
    ''' rolling back, when no row matches or any error occurs.
    ''' </summary>
    Public Function UpdatePatientNo(ByVal _OnlinePaymentDto As Core.OnlinePaymentDto) As Boolean
        Dim AppSettings As New AppSettings
        Dim oTrans As OleDbTransaction
        Dim oCmd As New OleDbCommand
        Dim oConn As New OleDbConnection
        Dim sSql As String = "", sErrormsg As String = "", iErrCode As Int32 = 0
        Try
            oConn.ConnectionString = AppSettings.GetConnectionString
            oConn.Open()
            oCmd.Connection = oConn
            oTrans = oConn.BeginTransaction
            oCmd.Transaction = oTrans
            With _OnlinePaymentDto
                sSql = " update OnlinePayments set PT_NO=?"
                sSql += " where OPC_KEY=? "
                ' The parameters are bound before CommandText is set. That order is harmless
                ' because binding happens at execution, where PtNo then OpcKey must match the two
                ' ? markers.
                oCmd.Parameters.AddWithValue("@PtNo", If(.PtNo, ""))
                oCmd.Parameters.AddWithValue("@OpcKey", If(.OpcKey, ""))
            End With
            oCmd.CommandText = sSql
            iErrCode = oCmd.ExecuteNonQuery()
            If (iErrCode <= 0) Then Throw New Exception("Unable to find order info")
            oTrans.Commit()
            oConn.Close()
            Return True
        Catch ex As Exception

            If oTrans IsNot Nothing Then oTrans.Rollback()
            AppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Unlike GetPaymentHistory, this query outer-joins Patient, so payments without a patient
    ''' still appear. It also accepts gateway and gateway-transaction filters and returns Nothing on
    ''' error.
    ''' </summary>
    Public Function GetPaymentDetails(Optional ByVal Ptno As String = "", Optional ByVal HoCode As String = "", Optional ByVal Fromdate As Date = Nothing, Optional ByVal Todate As Date = Nothing, Optional ByVal OnlinePaymentKey As String = "", Optional ByVal Status As String = "All", Optional ByVal PaymentGateway As String = "", Optional TxnID As String = "") As DataTable
        Dim AppSettings As New AppSettings
        Dim oConn As New OleDbConnection
        Dim oCmd As New OleDbCommand
        Dim dt As New DataTable
        Dim sSql As String = ""

        Try
            oConn.ConnectionString = AppSettings.GetConnectionString
            oConn.Open()
            oCmd.Connection = oConn
            ' regexp_replace with no replacement removes every '.' from the alias, and NVL turns a
            ' missing alias into one space. When PT_NO is null and the type is exactly
            ' 'APPOINTMENT', the name is read from the booking whose bk_slno equals
            ' OPC_TRANSACTIONID. Any other type gives ''.
            sSql = "Select NVL(initcap(regexp_replace(D.sac_alias, '\.')),' ') as sac_alias ,decode(A.PT_NO,NULL,Decode(A.OPC_TRANSTYPE,'APPOINTMENT',(Select ptc_name from advbookblck where bk_slno=A.OPC_TRANSACTIONID),''), initcap(C.PTC_PTNAME)) as PTC_PTNAME, "
            sSql += "A.OPC_KEY, A.OPD_DATE, A.OPC_TRANSTYPE, A.PUN_SLNO, A.PPN_MEMBERSLNO, A.PT_NO,C.PT_NO, A.IP_NO, A.OPN_AMOUNT, A.PG_SLNO, "
            sSql += " A.OPC_PAYMENTSTATUS, A.OPC_PGMESSAGE, A.OPC_PGTXNID, A.OPC_PGRECEIPTNO, A.OPC_PGGATEWAYNAME, A.OPC_PGPAYMENTMODE,   "
            ' txndate is a display string using a 12-hour clock with an AM/PM marker.
            sSql += "A.MH_CODE,  A.OPC_TRANSACTIONID, A.OPC_TRANSINFO, A.OPC_FROM, A.OPD_COMPLETED,A.OPD_DATE,to_char(A.OPD_DATE,'dd/MM/yyyy hh:mi AM') txndate, "
            sSql += "  Decode( "
            sSql += "         A.OPC_TRANSTYPE, "
            ' Info holds the appointment date text for APPOINTMENT rows and '' for others. The
            ' scalar subquery must find at most one booking per bk_slno.
            sSql += "             'APPOINTMENT',  (Select 'Appointment Date :' ||  to_char(PTD_DATE,'dd/MM/yyyy') from advbookblck where advbookblck.bk_slno= A.OPC_TRANSACTIONID), "
            sSql += "         ''    ) "
            sSql += "         Info "
            sSql += "  from onlinepayments A,Patient C,salutation D where c.sa_code=d.sa_code(+) AND A.PT_NO=C.PT_NO(+)"
            ' The status words here are "Failure" ('F'), "Success" ('S') and "Pending" ('N'). Any
            ' other value, such as "All", applies no status filter.
            If Status = "Failure" Then
                sSql += " AND a.OPC_PAYMENTSTATUS ='F'"
            ElseIf Status = "Success" Then
                sSql += " AND a.OPC_PAYMENTSTATUS='S'"
            ElseIf Status = "Pending" Then
                sSql += " AND a.OPC_PAYMENTSTATUS='N'"
            End If
            If Ptno.Trim <> "" Then
                sSql += " AND a.PT_NO=?"
                oCmd.Parameters.AddWithValue("@Ptno", Ptno)
            End If
            If HoCode <> "" Then
                sSql += " AND a.MH_CODE=?"
                oCmd.Parameters.AddWithValue("@HoCode", HoCode)
            End If
            If OnlinePaymentKey <> "" Then
                sSql += " AND a.OPC_KEY=?"
                oCmd.Parameters.AddWithValue("@OnlinePaymentKey", OnlinePaymentKey.Replace("'", ""))
            End If
            If PaymentGateway <> "" Then
                sSql += " AND a.PG_SLNO=?"
                oCmd.Parameters.AddWithValue("@PaymentGateway", PaymentGateway)
            End If

            ' Parameter order follows the appended markers: Ptno, HoCode, key, gateway, TxnID.
            ' TxnID must not be null because Length is read on it.
            If TxnID.Length > 0 Then
                sSql += " AND a.OPC_PGTXNID=?"
                oCmd.Parameters.AddWithValue("@TxnID", TxnID)
            End If

            ' The same date rule as in GetPaymentHistory applies: both dates are needed once
            ' Fromdate is set.
            If Fromdate <> Nothing Then
                sSql += " AND OPD_DATE BETWEEN TO_DATE('" & Fromdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss')"
                sSql += " AND TO_DATE('" & Todate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            End If
            sSql += " order by A.opd_date desc,PTC_PTNAME"

            oCmd.CommandText = sSql
            Using oDr As OleDbDataReader = oCmd.ExecuteReader()
                dt.Load(oDr)
            End Using
            oConn.Close()
            Return dt

        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Counts successful payments already recorded for this transaction id and patient. NVL makes a
    ''' null status count as 'N', so only 'S' rows count. An error also returns 0, which looks the
    ''' same as no earlier payment.
    ''' </summary>
    Public Function CheckDuplicatePayment(ByVal TransID As String, ByVal ptno As String) As Int32
        Dim AppSettings As New AppSettings
        Dim oConn As New OleDbConnection
        Dim oCmd As New OleDbCommand
        Dim sSql As String = "", iReturnValue As Int32 = 0
        Try
            oConn.ConnectionString = AppSettings.GetConnectionString
            oConn.Open()
            oCmd.Connection = oConn
            sSql = " Select count(OPC_KEY) as cnt from onlinepayments where OPC_TRANSACTIONID=? and PT_NO=? and nvl(OPC_PAYMENTSTATUS,'N')='S' "
            oCmd.CommandText = sSql
            oCmd.Parameters.AddWithValue("@TransID", If(TransID, ""))
            oCmd.Parameters.AddWithValue("@ptno", If(ptno, ""))
            ' count always returns one row, even when nothing matches, so ExecuteScalar yields a
            ' number here.
            iReturnValue = CInt(oCmd.ExecuteScalar)
            Return iReturnValue
        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return 0
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Joins each gateway master row to its detail rows and outer-joins bank payment types by
    ''' BP_CODE, filtered by provider and hospital code. Unlike the other readers, it returns the
    ''' table, possibly empty, on error instead of Nothing.
    ''' </summary>
    Public Function GetBankDetails(ByVal sProvider As String, ByVal Hocode As String) As DataTable
        Dim AppSettings As New AppSettings
        Dim oConn As New OleDbConnection
        Dim oCmd As New OleDbCommand
        Dim dt As New DataTable
        Dim sSql As String = ""
        Try
            oConn.ConnectionString = AppSettings.GetConnectionString
            oConn.Open()
            oCmd.Connection = oConn
            sSql = "Select paymentgatewaymast.BP_CODE,paymentgatewaydetl.BKC_CODE,paymentgatewaymast.PGC_PAYTYPE,Bankpaymenttypes.Bpc_Transtype from paymentgatewaymast,paymentgatewaydetl,Bankpaymenttypes"
            sSql += " where paymentgatewaymast.pg_slno = paymentgatewaydetl.pg_slno And paymentgatewaymast.BP_CODE = Bankpaymenttypes.BP_CODE(+) And  "
            sSql += " paymentgatewaymast.PGC_SERVICEPROVIDER=? and paymentgatewaymast.MH_CODE=?"
            oCmd.CommandText = sSql
            oCmd.Parameters.AddWithValue("@sProvider", If(sProvider, ""))
            oCmd.Parameters.AddWithValue("@Hocode", If(Hocode, ""))
            Using oDr As OleDbDataReader = oCmd.ExecuteReader()
                dt.Load(oDr)
            End Using
            oConn.Close()
            Return dt

        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return dt
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Looks up the visit serial for the visit whose receipt carries this payment key, then reads
    ''' that visit's token. It returns "0" when no visit is found or on error.
    ''' </summary>
    Public Function GetToken(ByVal Opc_key As String) As String
        Dim AppSettings As New AppSettings
        Dim oConn As New OleDbConnection
        Dim oCmd As New OleDbCommand
        Dim sSql As String = ""
        Dim sVISC_SLNO As String = ""
        Dim sVISD_TOKEN As String
        Try
            oConn.ConnectionString = AppSettings.GetConnectionString
            oConn.Open()
            oCmd.Connection = oConn
            ' VISITMAST is matched on VSC_SLNOUNIQ against the receipt's vsc_slno. ExecuteScalar
            ' keeps only the first column of the first row.
            sSql = " Select vsc_slno from VISITMAST where  VSC_SLNOUNIQ in( select vsc_slno from RECEIPTMAST where Opc_key=?) "
            oCmd.CommandText = sSql
            oCmd.Parameters.AddWithValue("@Opc_key", If(Opc_key, ""))
            ' ExecuteScalar returns Nothing when no row matches, and CStr turns that into "",
            ' which sends control to the "0" branch.
            sVISC_SLNO = CStr(oCmd.ExecuteScalar())
            If sVISC_SLNO <> "" Then
                sSql = " select Vsn_token from visitdetl where vsc_slno=? "
                oCmd.CommandText = sSql
                ' Clearing leaves only the visit serial bound for the second query.
                oCmd.Parameters.Clear()
                oCmd.Parameters.AddWithValue("@vsc_slno", sVISC_SLNO)
                ' A visit with no visitdetl row gives "" here rather than "0".
                sVISD_TOKEN = CStr(oCmd.ExecuteScalar())
            Else
                sVISD_TOKEN = CStr(0)
            End If



            Return sVISD_TOKEN
        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return CStr(0)
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function


End Class
