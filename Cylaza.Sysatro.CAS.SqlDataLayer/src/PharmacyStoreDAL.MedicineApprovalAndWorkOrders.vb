' Runs reads and writes on purchase orders, work orders and new-medicine requests through OleDb,
' using Oracle SQL such as NVL, DECODE, TO_CHAR and (+) outer joins. GetMailData,
' GetWorkOrderList, GetWorkOrderMedicine and GetWOPOAmount all share the class-level _sqlCon and
' _OleDbCommand fields: each call sets the connection string, opens the connection and disposes
' both objects in Finally. The medicine approval methods create their own connection and command
' for each call instead. On an exception every method writes a log line and returns Nothing, False
' or 0, so callers learn of failure only from that value.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Reflection
Imports System.Web

Partial Public Class PharmacyStoreDAL

    ''----------   01 SEP 2015 -------------------''
    Public Function GetMailData(pocSlno As String) As DataTable
        ' Returns the Poc_Maildata and Poc_Sendmail columns of the purchase order whose Poc_Slno
        ' matches, or an empty table when no order matches.
        Dim sSql As String = ""
        Dim _DataTable As DataTable = New DataTable
        Try
            ' The connection string is reassigned on every call because the shared connection was
            ' disposed at the end of the previous call.
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            ' OleDb binds "?" placeholders by position, not by name, so the AddWithValue calls
            ' must follow the order of the placeholders.
            sSql = "Select Poc_Maildata,Poc_Sendmail From Pordmast Where Poc_Slno = ? "
            _OleDbCommand.CommandText = sSql
            ' Clears parameters left on the shared command by an earlier call, which would
            ' otherwise bind to this statement's placeholder.
            _OleDbCommand.Parameters.Clear()
            ' A Nothing serial number is sent as an empty string, so the parameter always has a
            ' value.
            _OleDbCommand.Parameters.AddWithValue("?", If(pocSlno, ""))
            Using _OleDbDataReader As OleDbDataReader = _OleDbCommand.ExecuteReader()
                ' Load reads every row before the Using block closes the reader, which happens
                ' before Finally disposes the connection.
                _DataTable.Load(_OleDbDataReader)
            End Using
            Return _DataTable
        Catch ex As Exception
            ' The log line reads HttpContext.Current.Request, so this catch path expects to run
            ' inside a web request.
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl + " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Returning Nothing rather than an empty table lets callers tell a failed query apart
            ' from one that found no rows.
            Return Nothing
        Finally
            ' Runs on success as well as failure, so the shared command and connection are
            ' disposed after every call.
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

#Region "25 Oct 2012"
    ''' <summary>
    ''' _From picks the filter. "Approve" lists only approved (Y) requests, "EMR" lists every status
    ''' for the doctor in sDocode, and any other value, including the default "", lists requested
    ''' (N) and pending (P) ones. A positive nSlno narrows any of these to one request. For example,
    ''' with _From "" and nSlno 5, only request 5 is returned, and only if it is uncancelled and has
    ''' status N or P.
    ''' </summary>
    Public Function MedicineListforApproval(Optional _From As String = "", Optional sDocode As String = "", Optional nSlno As Integer = 0) As System.Data.DataTable
        Dim _AppSettings As New AppSettings()
        Dim _OleDbConnectionIpDepMedOrder As New System.Data.OleDb.OleDbConnection()
        Dim _OleDbCommand As New System.Data.OleDb.OleDbCommand()
        Dim _DataTable As New DataTable
        Dim sqlStr As String = ""
        Dim _ClassDbFunctions As New ClassDbFunctions
        Try

            _OleDbConnectionIpDepMedOrder.ConnectionString = _AppSettings.GetConnectionString()
            _OleDbConnectionIpDepMedOrder.Open()
            _OleDbCommand.Connection = _OleDbConnectionIpDepMedOrder

            ' SL numbers the rows from the newest NRD_DATE down, so the latest request gets 1.
            sqlStr = " SELECT ROW_NUMBER ()  OVER ( ORDER BY NEWMEDREQUEST.NRD_DATE  DESC )  SL, "
            sqlStr = sqlStr & "NEWMEDREQUEST.NRN_SLNO,    "
            sqlStr = sqlStr & " TO_CHAR (NEWMEDREQUEST.NRD_DATE, 'dd/MM/yyyy') NRD_DATE,   "
            sqlStr = sqlStr & "INITCAP(NEWMEDREQUEST.NRC_DESC) NRC_DESC,  "
            sqlStr = sqlStr & "INITCAP(NEWMEDREQUEST.NRC_REMARKS) NRC_REMARKS ,  "
            sqlStr = sqlStr & " NEWMEDREQUEST.NRC_DOCODE,  "
            sqlStr = sqlStr & "INITCAP (DOCTOR.DOC_NAME) DOC_NAME,  "
            sqlStr = sqlStr & "NVL(NEWMEDREQUEST.NRC_CANCEL ,'N') NRC_CANCEL,NVL(NEWMEDREQUEST.NRC_GENERIC_DESC,'')NRC_GENERIC_DESC,NVL(NEWMEDREQUEST.NRC_CMCODE,'')NRC_CMCODE,"
            sqlStr = sqlStr & "nvl(NRC_MANUFACTURER,'')NRC_MANUFACTURER,nvl(NRC_MFCODE,'')NRC_MFCODE, "
            sqlStr = sqlStr & "NVL(NRC_GENERIC_DESC,'')NRC_GENERIC_DESC,NVL(NRC_CMCODE,'')NRC_CMCODE,NVL(NRC_SUPPLIER,'')NRC_SUPPLIER, "
            sqlStr = sqlStr & "NVL(NRC_SUCODE,'')NRC_SUCODE,NVL(NRN_QTY,0)NRN_QTY,NVL(NRC_PHARMACOLOGYDETL,'')NRC_PHARMACOLOGYDETL, "
            ' Pending holds the text 'True' only when the status is P. A null status counts as N
            ' and gives 'False'.
            sqlStr = sqlStr & "Decode(Nvl(NEWMEDREQUEST.NRC_STATUS,'N'),'P','True','False') Pending,(newmedrequest.NRC_ITCODE)Itemcode,(meddesc.ITC_DESC)itemname, "
            ' A status outside N, P, Y and C, once NVL has turned null into N, is shown as
            ' Rejected.
            sqlStr = sqlStr & "decode(nvl(NEWMEDREQUEST.NRC_STATUS,'N'),'N','Requested','P','Pending','Y','Approved','C','Completed','Rejected') ReqStatus,nvl(NEWMEDREQUEST.NRC_STATUS,'N') NRC_STATUS  "
            sqlStr = sqlStr & "FROM NEWMEDREQUEST, DOCTOR,meddesc "
            ' This is an inner join to DOCTOR, so requests whose doctor code has no doctor row are
            ' left out.
            sqlStr = sqlStr & "WHERE DOCTOR.DO_CODE = NEWMEDREQUEST.NRC_DOCODE "
            ' The (+) makes MEDDESC optional, so requests with no matching item still appear, with
            ' an empty itemname.
            sqlStr = sqlStr & "and newmedrequest.NRC_ITCODE  = meddesc.it_code(+) "
            ' Requests cancelled through DeleteMedApproval are excluded here.
            sqlStr = sqlStr & "AND NVL(NEWMEDREQUEST.NRC_CANCEL,'N')='N' "
            If _From = "Approve" Then
                sqlStr = sqlStr & "AND NVL(NEWMEDREQUEST.NRC_STATUS,'N') in ('Y') "
            ElseIf _From = "EMR" Then
                ' The parameter is added only in this branch, so the statement has a placeholder
                ' only when _From is "EMR".
                sqlStr = sqlStr & "AND NRC_DOCODE=? "
                _OleDbCommand.Parameters.AddWithValue("?", If(sDocode, ""))
            Else
                sqlStr = sqlStr & "AND NVL(NEWMEDREQUEST.NRC_STATUS,'N') in ('N','P') "
            End If
            If nSlno > 0 Then
                ' nSlno is an Integer and is appended as a literal.
                sqlStr = sqlStr & " ANd NEWMEDREQUEST.NRN_SLNO=" & nSlno
            End If
            _OleDbCommand.CommandText = sqlStr

            Using _OleDbDataReader As OleDbDataReader = _OleDbCommand.ExecuteReader
                _DataTable.Load(_OleDbDataReader)
            End Using
            _OleDbConnectionIpDepMedOrder.Close()
            Return _DataTable
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl + " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnectionIpDepMedOrder.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Applies each MedApprove as one UPDATE on NEWMEDREQUEST, all inside one transaction. Opening
    ''' the connection and starting the transaction happen before the Try, so a failure there
    ''' reaches the caller as an exception, not as False.
    ''' </summary>
    Public Function UpdateMedApproval(ByVal NRNSLNO As List(Of MedApprove)) As Boolean
        Dim _AppSettings As New AppSettings()
        Dim _OleDbConnection As New System.Data.OleDb.OleDbConnection()
        Dim _OleDbCommand As New System.Data.OleDb.OleDbCommand()
        Dim _OleDbTransaction As OleDb.OleDbTransaction
        Dim sSql As String = ""
        Dim _DataTable As New DataTable
        Dim SlNo As String = ""
        _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString()
        _OleDbConnection.Open()
        _OleDbCommand.Connection = _OleDbConnection
        _OleDbTransaction = _OleDbConnection.BeginTransaction
        _OleDbCommand.Transaction = _OleDbTransaction

        Try
            ' An empty list runs no updates, commits an empty transaction and returns True.
            For Each obj_user In NRNSLNO
                ' Parameters are cleared for each item because the same command is reused for
                ' every row.
                _OleDbCommand.Parameters.Clear()
                sSql = "update NEWMEDREQUEST set "
                ' A non-empty SubBrand also replaces NRC_ITCODE and comes first in the parameter
                ' order. With an empty SubBrand the statement is "update NEWMEDREQUEST set
                ' NRC_STATUS =?,NRC_CANCEL = ? where NRN_SLNO =? " with three parameters.
                If obj_user.SubBrand <> "" Then
                    sSql = sSql & "NRC_ITCODE  =?,"
                    ' Prefixing "" turns a Nothing value into an empty string and any other value
                    ' into its text.
                    _OleDbCommand.Parameters.AddWithValue("?", "" & obj_user.SubBrand)
                End If

                sSql = sSql & "NRC_STATUS =?"
                _OleDbCommand.Parameters.AddWithValue("?", "" & obj_user.SrcStatus)
                sSql = sSql & ",NRC_CANCEL = ?"
                _OleDbCommand.Parameters.AddWithValue("?", "" & obj_user.Srccancel)
                sSql = sSql & " where NRN_SLNO  =? "
                _OleDbCommand.Parameters.AddWithValue("?", "" & obj_user.NRN_SLNO)

                _OleDbCommand.CommandText = sSql
                _OleDbCommand.ExecuteNonQuery()
            Next
            ' The commit is reached only after every row has updated without error.
            _OleDbTransaction.Commit()
            _OleDbConnection.Close()
            Return True
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl + " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Rolling back undoes every row already updated in this batch, so a failure leaves
            ' none of the list applied.
            _OleDbTransaction.Rollback()
            Return False
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Cancels requests by setting NRC_CANCEL to 'Y' rather than removing rows, and uses only
    ''' NRN_SLNO from each item. Like UpdateMedApproval, it runs all rows in one transaction, and
    ''' its connection setup sits outside the Try.
    ''' </summary>
    Public Function DeleteMedApproval(ByVal NRNSLNO As List(Of MedApprove)) As Boolean
        Dim _AppSettings As New AppSettings()
        Dim _OleDbConnection As New System.Data.OleDb.OleDbConnection()
        Dim _OleDbCommand As New System.Data.OleDb.OleDbCommand()
        Dim _OleDbTransaction As OleDb.OleDbTransaction
        Dim sSql As String = ""
        Dim _DataTable As New DataTable
        Dim SlNo As String = ""
        _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString()
        _OleDbConnection.Open()
        _OleDbCommand.Connection = _OleDbConnection
        _OleDbTransaction = _OleDbConnection.BeginTransaction
        _OleDbCommand.Transaction = _OleDbTransaction

        Try
            For Each obj_user In NRNSLNO
                _OleDbCommand.Parameters.Clear()
                sSql = "update NEWMEDREQUEST set "
                sSql = sSql & "NRC_CANCEL ='Y'"
                sSql = sSql & " where NRN_SLNO  =? "
                _OleDbCommand.Parameters.AddWithValue("?", "" & obj_user.NRN_SLNO)

                _OleDbCommand.CommandText = sSql
                _OleDbCommand.ExecuteNonQuery()
            Next
            ' The commit happens only after the whole list is marked. Any failed update rolls back
            ' the earlier ones.
            _OleDbTransaction.Commit()
            _OleDbConnection.Close()
            Return True
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl + " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            _OleDbTransaction.Rollback()
            Return False
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function

#End Region

    ''----------   20 FEB 2017 -------------------''
    Public Function GetWorkOrderList(sPocSlno As String) As DataTable
        ' Returns the one purchase order with the given Poc_Slno, and only if Poc_Workorder is
        ' 'Y', joined to its supplier for the initcapped supplier name.
        Dim sSql As String = ""
        Dim _DataTable As DataTable = New DataTable
        Try
            Dim Sversion As String = _appSetting.GetOracleVersion()
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            ' NVL turns null amounts into 0, so callers get a number rather than DBNull.
            sSql = "Select Pordmast.Poc_Slno,Pordmast.Po_No,To_Char(Pordmast.Pod_Date,'dd/MM/yyyy') Pod_Date,Nvl(Pon_Amount,0) Pon_Amount,Poc_Delivery,Poc_Payment,"
            sSql = sSql & "Poc_Remark,Poc_Itemdetails,Poc_Advancedetails,Nvl(Pon_Advamount,0) Pon_Advamount,Poc_Workorder,Pordmast.Su_Code,"
            sSql = sSql & "Initcap (Supplier.Suc_Name) Suc_Name,Pdn_Exrate "
            sSql = sSql & "From Pordmast,Supplier "
            ' Orders whose Su_Code has no SUPPLIER row are excluded by this inner join.
            sSql = sSql & "Where Pordmast.Su_Code = Supplier.Su_Code "
            sSql = sSql & "And Nvl(Pordmast.Poc_Workorder,'N') = 'Y'"
            sSql = sSql & "And Pordmast.Poc_Slno = ?"
            _OleDbCommand.CommandText = sSql
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Parameters.AddWithValue("?", If(sPocSlno, ""))

            Using _OleDbDataReader As OleDbDataReader = _OleDbCommand.ExecuteReader()
                _DataTable.Load(_OleDbDataReader)
            End Using
            Return _DataTable
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl + " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Searches items whose category is not stockable. A non-empty ItcSlno looks up that exact
    ''' IT_CODE. Otherwise Word is matched as a case-insensitive substring of the description or
    ''' alias, and results are sorted by description.
    ''' </summary>
    Public Function GetWorkOrderMedicine(Optional Word As String = "", Optional ItcSlno As String = "") As DataTable
        Dim sSql As String = ""
        Dim _DataTable As DataTable = New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            ' Cleared before the branch below adds one or two parameters, depending on the lookup
            ' mode.
            _OleDbCommand.Parameters.Clear()
            sSql = "  SELECT MEDDESC.ITC_DESC, "
            sSql += "         MEDDESC.IT_CODE,Nvl(MEDDESC.ITN_CGSTPER,0)ITN_CGSTPER,Nvl(MEDDESC.ITN_SGSTPER,0)ITN_SGSTPER "
            sSql += "    FROM MEDDESC,MEDCATEGORY "
            sSql += "   WHERE  MEDCATEGORY.MC_CODE = MEDDESC.MC_CODE "
            ' Items in a category marked stockable 'Y' never appear, whatever the search text.
            sSql += " AND MEDCATEGORY.MCC_STOCKABLE <> 'Y' "
            If ItcSlno.Length > 0 Then
                sSql += "         AND MEDDESC.IT_CODE = ? "
                _OleDbCommand.Parameters.AddWithValue("?", ItcSlno)
            Else
                sSql += "         AND (UPPER(ITC_DESC) LIKE ? OR UPPER(ITC_ALIAS) LIKE ?) "
                ' Word "para" becomes "%PARA%". An empty Word becomes "%%", which matches every
                ' non-null description or alias.
                _OleDbCommand.Parameters.AddWithValue("?", "%" & Word.ToUpper & "%")
                ' The same value is added twice because each "?" is bound separately, by position.
                _OleDbCommand.Parameters.AddWithValue("?", "%" & Word.ToUpper & "%")
            End If
            sSql += "ORDER BY MEDDESC.ITC_DESC ASC "
            _OleDbCommand.CommandText = sSql

            Using _OleDbDataReader As OleDbDataReader = _OleDbCommand.ExecuteReader()
                _DataTable.Load(_OleDbDataReader)
            End Using
            Return _DataTable

        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl + " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    ''-----  Work Order   02 MAR 2017 --------''
    Public Function GetWOPOAmount(PocSlno As String) As Decimal
        ' Returns Pon_Amount for the order. ExecuteScalar gives Nothing when no row matches, and
        ' the implicit conversion turns that into 0. A DBNull amount fails the conversion and the
        ' catch returns 0, so a missing order, a null amount and a real zero all look the same.
        Dim sSql As String = ""
        Dim POAmount As Decimal
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            sSql = " select Pon_Amount from pordmast Where Poc_Slno = ?"
            _OleDbCommand.CommandText = sSql
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Parameters.AddWithValue("?", If(PocSlno, ""))
            Dim ob As Object = _OleDbCommand.ExecuteScalar
            ' The Object result is converted implicitly to Decimal.
            POAmount = ob
            Return POAmount
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl + " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return 0
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function


End Class
