' Reads and writes purchase order follow-up data and a few related lookups in an Oracle database
' through OleDb. Each method opens a connection from an AppSettings connection string, builds SQL
' with positional "?" placeholders, and either loads a reader into a DataTable or runs statements
' inside one transaction. Command and connection are disposed in Finally. The read methods log
' failures through SaveTextToFile and return Nothing, while UpdateFollowup returns False. Session
' values HoCode and UserCode are read from HttpContext.Current, so these methods need a live web
' request, and several of them share the class-level _sqlCon, _OleDbCommand, _appSetting and
' _genFun.
Imports Cylaza.Sysatro.CAS.Core
Imports System.IO
Imports System.Data
Imports System.Web
Imports System.Data.OleDb
Imports System.Data.OracleClient
Imports System.Reflection

Partial Public Class PharmacyStoreDAL

    ''' <summary>
    ''' Returns the printable item lines of one department issue, identified by Imc_slno and limited
    ''' to the hospital code held in the session's HoCode. It uses its own local connection and
    ''' command, not the class-level ones.
    ''' </summary>
    Public Function GetDeptWiseIssueDetailsPrint(ByVal Imc_slno As String) As DataTable
        Dim appSetting As New AppSettings
        Dim _dt As New DataTable
        Dim _sqlCon As New OleDb.OleDbConnection
        Dim _OleDbCommand As New OleDb.OleDbCommand
        Dim SQLQuery As String = ""

        Try
            _sqlCon.ConnectionString = appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon

            ' PARTITION BY 1 puts all rows in a single partition, so SLNO and ItemSlno both number
            ' the rows 1..n in item-description order. For example, items "Bandage" and "Aspirin"
            ' get Aspirin = 1 and Bandage = 2.
            SQLQuery = " SELECT ROW_NUMBER () OVER (PARTITION BY 1 ORDER BY MEDDESC.ITC_DESC ASC) SLNO, "
            SQLQuery += " ROW_NUMBER() OVER (PARTITION BY 1 ORDER BY MEDDESC.ITC_DESC ASC) as ItemSlno,"
            SQLQuery += "  MEDDESC.IT_CODE,MEDDESC.ITC_ALIAS ISSITALIAS, "
            SQLQuery += "  DEPTISSUEDETL.MCC_BATCHRQD,'Y' Issued,MEDDESC.ITC_HSNCODE, "
            SQLQuery += "  INITCAP (MEDDESC.ITC_DESC) ISSITEM , "
            SQLQuery += "  DEPTISSUEDETL.IDN_QTY ISSUEDQTY , "
            SQLQuery += "  DEPTISSUEDETL.IDN_QTY REQQTY , "
            SQLQuery += "  DEPTISSUEDETL.IDN_LOOSE LOOSEQTY , "
            SQLQuery += "  DEPTISSUEDETL.ITC_BATCHNO BATCHNO , "
            SQLQuery += "  ROUND( DEPTISSUEDETL.IDN_QOH,2) QOH , "
            SQLQuery += "  ROUND( DEPTISSUEDETL.ITN_MRP  , 2 ) RATE , "
            SQLQuery += "  DEPTISSUEDETL.IDN_LQOH QOHLOOSE , "
            SQLQuery += "  DEPTISSUEDETL.IDN_QTY ITN_QTY,"
            ' The issue date is returned twice: as the raw date in IMD_DATE and as a dd/MM/yyyy
            ' string in IMDDATE.
            SQLQuery += "  DEPTISSUEDETL.IMD_DATE,TO_CHAR(DEPTISSUEDETL.IMD_DATE,'dd/MM/yyyy') IMDDATE, DEPTISSUEDETL.IM_NO, DEPTISSUEDETL.ITD_EXPDATE EXPDATE, "
            ' These constant columns carry no data. They return empty strings, or a single space
            ' for DBSERIALNO and MEDCODE, under fixed column names.
            SQLQuery += "  '' ITEMSLNO , ' '  DBSERIALNO , ' ' MEDCODE ,  "
            SQLQuery += "  '' BREAKABLE  , '' BREAKQTY , '' ITNSTRIP ,  '' ITNPACK , '' DOCTYPE , '' DOCNO , '' ITCSLNO ,  '' MRPTYPE  , '' ITNMRP ,  '' MCCODE , '' TXCODE   ,'' CSSD,  "
            ' The TOUTLET scalar subquery binds the first "?" to the same issue number and returns
            ' the outlet description of that issue's master. Oracle raises an error if the
            ' subquery yields more than one row.
            SQLQuery += "  INITCAP(OUC_DESC) OUC_DESC   , DEPTISSUEMAST.IMC_RECV , DEPTISSUEDETL.IMC_OUCODE  , DEPTISSUEDETL.IT_CODE ITEMCODE , (SELECT INITCAP(OUC_DESC)  TOUTLET FROM OUTLET , DEPTISSUEMAST   WHERE IMC_SLNO = ?  AND  DEPTISSUEMAST .IMC_OUCODE = OUTLET.OU_CODE) TOUTLET, "
            ' The destination hospital code falls back to the master's own IMC_MHCODE when no
            ' destination is set. ToClinic on the next line has no such fallback, so it is null in
            ' that case.
            SQLQuery += "  NVL(DEPTISSUEMAST.IMC_DESTMHCODE,DEPTISSUEMAST.IMC_MHCODE) IMC_DESTMHCODE,  "
            SQLQuery += "   (SELECT INITCAP(MHC_DESC)   FROM Multihospital WHERE MH_Code     = DEPTISSUEMAST.IMC_DESTMHCODE) ToClinic,  "
            SQLQuery += "  NVL(DEPTISSUEDETL.IDN_AMOUNT,0) Itamount,  "
            SQLQuery += "  NVL(DEPTISSUEMAST.IMN_AMOUNT,0) Itnamount,DEPTISSUEDETL.MCC_BATCHRQD ,DEPTISSUEMAST.SRC_SLNO, "
            ' PurRate depends on the line's source document type. For 'P' it reads purdetl, for
            ' 'G' it reads grndetl, and any other type gives null. The value joins rate, discount
            ' amount, discount percent, free quantity, tax percent, SGST, CGST and IGST with '@',
            ' with nulls turned into 0. For example, a rate of 10 with nothing else gives
            ' "10@0@0@0@0@0@0@0".
            SQLQuery += "    decode(DEPTISSUEDETL.ITC_DOCTYPE,'P',(select nvl(PDN_RATE,0) || '@' || nvl(PDN_DISAMT,0) || '@' || nvl(PDN_DISPER,0) || '@' || nvl(PDN_FREE,0) || '@' ||  nvl(PDN_TAXPER,0) || '@' ||  nvl(PDN_SGSTPER,0) || '@' ||  nvl(PDN_CGSTPER,0) || '@' || nvl(PDN_IGSTPER,0)"
            SQLQuery += "    from purdetl where PUC_SLNO=DEPTISSUEDETL.ITC_DOCNO  and IT_CODE=DEPTISSUEDETL.IT_CODE and ITC_SLNO=DEPTISSUEDETL.ITC_SLNO ),"
            SQLQuery += "    'G',(select nvl(GRN_RATE,0) || '@' || nvl(GRN_DISAMT,0) || '@' || nvl(GRN_DISPER,0) || '@' ||nvl(GRN_FREE,0) || '@' ||  nvl(GRN_TAXPER,0)  || '@' ||  nvl(GDN_SGSTPER,0) || '@' ||  nvl(GDN_CGSTPER,0)  || '@' || nvl(GDN_IGSTPER,0) from "
            SQLQuery += "    grndetl where GRC_SLNO=DEPTISSUEDETL.ITC_DOCNO  and IT_CODE=DEPTISSUEDETL.IT_CODE and ITC_SLNO=DEPTISSUEDETL.ITC_SLNO )) PurRate,DEPTISSUEMAST.IMC_FINYEAR FinYear "
            SQLQuery += "  FROM DEPTISSUEDETL, MEDDESC,  OUTLET , DEPTISSUEMAST "
            SQLQuery += "  WHERE   MEDDESC.IT_CODE = DEPTISSUEDETL.IT_CODE "
            SQLQuery += "  AND DEPTISSUEDETL.IMC_SLNO = ? "
            SQLQuery += "  AND OUTLET.OU_CODE = DEPTISSUEDETL.IMC_OUCODE"
            SQLQuery += "  AND DEPTISSUEMAST.IMC_SLNO = DEPTISSUEDETL.IMC_SLNO "

            ' The third placeholder restricts the result to issues whose master belongs to the
            ' session hospital.
            SQLQuery = SQLQuery + " AND DEPTISSUEMAST.IMC_MHCODE=? "
            _OleDbCommand.CommandText = SQLQuery
            ' OleDb binds parameters by position, not by name. These three Adds must therefore
            ' follow the textual order of the "?" marks: the TOUTLET subquery, then
            ' DEPTISSUEDETL.IMC_SLNO, then HoCode. A Nothing value is bound as an empty string.
            _OleDbCommand.Parameters.AddWithValue("?", If(Imc_slno, ""))
            _OleDbCommand.Parameters.AddWithValue("?", If(Imc_slno, ""))
            _OleDbCommand.Parameters.AddWithValue("?", If(HttpContext.Current.Session("HoCode"), ""))

            Using _oleDbDataReader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader
                _dt.Load(_oleDbDataReader)
            End Using

            Return _dt

        Catch ex As Exception
            ' Any failure is logged with the method name, the message and the request URL, and the
            ' method returns Nothing. Callers must tell this apart from an empty table.
            appSetting.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists active payment terms (Pmc_Status 'Y', with null treated as 'N'). A non-blank SearchVal
    ''' filters them by a case-insensitive substring of the description. At most 50 rows are
    ''' returned, sorted by description.
    ''' </summary>
    Public Function GetPoPayment(Optional ByVal SearchVal As String = "") As DataTable
        Dim query As String = ""
        Dim _Dt As New DataTable

        Try

            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            ' The class-level command may still hold parameters from an earlier call, so they are
            ' cleared before any new placeholder is bound.
            _OleDbCommand.Parameters.Clear()
            query = "Select Pm_Code,Pmc_Desc From Po_Paymentmast Where Nvl(Pmc_Status,'N') = 'Y' "

            ' A blank or whitespace-only search skips the filter. Otherwise the search is trimmed
            ' and uppercased, so "para" is bound as "%PARA%".
            If Len(Trim(SearchVal)) > 0 Then
                query = query + "And (Upper(Pmc_Desc) Like ?)"
                _OleDbCommand.Parameters.AddWithValue("?", "%" & Trim(SearchVal).ToUpper() & "%")
            End If
            query += " Order By Pmc_Desc"
            ' Sorting happens inside the subquery and ROWNUM is applied outside it, so the first
            ' 50 rows in description order are kept. A ROWNUM limit at the same level would cut
            ' the rows before they were sorted.
            query = "SELECT * FROM (" & query & ") WHERE ROWNUM <= 50"
            _OleDbCommand.CommandText = query

            Using _oleDbDataReader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader
                _Dt.Load(_oleDbDataReader)
            End Using

            Return _Dt

        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Returns the open purchase orders of one store whose order date lies between DateFrm and
    ''' DateTo, optionally limited to an item and a supplier. Each order's delivery date and remark
    ''' come from its latest order-level follow-up when one exists.
    ''' </summary>
    Public Function GetPurchaseOrderListFollowup(ByVal StCode As String, ByVal DateFrm As DateTime, ByVal DateTo As DateTime, ByVal itCode As String, ByVal suCode As String) As DataTable
        Dim query As String = ""
        Dim _Dt As New DataTable
        Dim strVal As String
        Try

            strVal = _appSetting.GetOracleVersion
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            _OleDbCommand.Parameters.Clear()

            ' Dayval is the number of whole days left until delivery, clamped at zero. A DelDate
            ' five days ahead gives 5, and one three days past gives 0.
            query += "Select  Case When Trunc(DelDate) - Trunc(Sysdate) < 0 Then 0 Else Trunc(DelDate) - Trunc(Sysdate) End Dayval, "
            query += "Cnt, Po_No, Stc_Desc, Pod_Date, Pod_Edd, Deldate, Poc_Slno, Su_Code, "
            query += "Suc_Name,Suc_Add,Suc_Phone,Suc_Email,Usc_Name,Poc_Delivery,Poc_Remark, "
            ' Slno numbers the rows with the latest delivery date first and breaks ties by Po_No,
            ' descending.
            query += "Row_Number() Over (Order By Trunc(DelDate) Desc, Po_No Desc) Slno "
            query += "From ( "
            ' Cnt counts every follow-up row of the order, both order-level and item-level.
            query += "Select (Select Count(*) From Po_Followupdetl Where Poc_Slno = Pordmast.Poc_Slno) Cnt,"

            query += "Pordmast.Po_No, Initcap(Stc_Desc) Stc_Desc, Trunc(Pordmast.Pod_Date) Pod_Date, "
            ' This picks the row with the highest Pon_Itemslno among order-level follow-ups (those
            ' with a null Poc_Itcode), and falls back to Pordmast.Pod_Edd. Serials are unique per
            ' order because UpdateFollowup allocates them as max + 1, so only one row matches. For
            ' example, with rows 1 (order, 10/05), 2 (item) and 3 (order, 20/05), the result is
            ' 20/05.
            query += "To_Char(Nvl((Select Pod_Deldate From Po_Followupdetl Where Poc_Slno = Pordmast.Poc_Slno "
            query += "And Pon_Itemslno = (Select Max(Pon_Itemslno) From Po_Followupdetl "
            query += "Where Poc_Slno = Pordmast.Poc_Slno And Poc_Itcode Is Null)), Pordmast.Pod_Edd),'dd/MM/yyyy') Pod_Edd,"
            ' DelDate has the same value as Pod_Edd but stays a date, because Dayval and Slno need
            ' to do date arithmetic and ordering on it.
            query += "Nvl((Select Pod_Deldate From Po_Followupdetl Where Poc_Slno = Pordmast.Poc_Slno "
            query += "And Pon_Itemslno = (Select Max(Pon_Itemslno) From Po_Followupdetl "
            query += "Where Poc_Slno = Pordmast.Poc_Slno And Poc_Itcode Is Null)), Pordmast.Pod_Edd) DelDate, Pordmast.Poc_Slno, "
            query += "Pordmast.Su_Code, Initcap(Supplier.Suc_Name) Suc_Name, "
            query += "Suc_Add1 || Decode(Nvl(Suc_Add2,'N'),'N','',',' || Suc_Add2) || "
            query += "Decode(Nvl(Suc_Add3,'N'),'N','',',' || Suc_Add3) || Decode(Nvl(Suc_Add4,'N'),'N','',',' || Suc_Add4) Suc_Add, "
            query += "Suc_Phone, Initcap(Supplier.Suc_Email) Suc_Email, Initcap(Users.Usc_Name) Usc_Name, Initcap(Pordmast.Poc_Delivery) Poc_Delivery, "
            ' The remark uses the same latest order-level follow-up row as the delivery date and
            ' falls back to the order's own remark.
            query += "Nvl((Select Poc_Remarks From Po_Followupdetl Where Poc_Slno = Pordmast.Poc_Slno And Pon_Itemslno = ( "
            query += "Select Max(Pon_Itemslno) From Po_Followupdetl Where Poc_Slno = Pordmast.Poc_Slno "
            query += "And Poc_Itcode Is Null)), Pordmast.Poc_Remark) Poc_Remark "
            query += "From Pordmast, Supplier, Users, Store "
            query += "Where Supplier.Su_Code = Pordmast.Su_Code "
            query += "And Users.Us_Code = Pordmast.Us_Code "
            query += "And Pordmast.St_Code = Store.St_Code "
            query += "And Pordmast.St_Code = ? "
            ' Each parameter is added right after its "?" is written, which keeps the positional
            ' order correct when the optional filters below are included or skipped.
            _OleDbCommand.Parameters.AddWithValue("?", If(StCode, ""))
            ' Cancelled, rejected and closed orders are excluded, and a null flag counts as 'N'.
            query += "And Nvl(Pordmast.Poc_Cancel,'N') = 'N' "
            query += "And Nvl(Pordmast.Poc_Rejected,'N') = 'N' "
            query += "And Nvl(Pordmast.Poc_Close,'N') = 'N' "

            ' Pass an empty string, not Nothing, to skip this filter, because Trim on Nothing
            ' throws and the call ends in the Catch. The filter keeps only orders that have a
            ' non-cancelled detail line for the item, dated within the range.
            If itCode.Trim().Length > 0 Then
                query = query + "And Pordmast.Poc_Slno In (Select Poc_Slno From Porddetl Where It_Code = ? "
                _OleDbCommand.Parameters.AddWithValue("?", itCode)
                query += "And Nvl(Poc_Cancel,'N') = 'N' "
                ' Dates are written into the text as dd/MM/yyyy to match the To_Date mask. The
                ' times 00:00:00 and 23:59:59 make the range cover whole days, from the start of
                ' DateFrm to the end of DateTo.
                query = query + "And Porddetl.Pod_Date >= To_Date('" & _genFun.GetDateString(DateFrm, "dd/MM/yyyy") & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss') "
                query = query + "And Porddetl.Pod_Date <= To_Date ('" & _genFun.GetDateString(DateTo, "dd/MM/yyyy") & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss')) "
            End If
            If suCode.Trim().Length > 0 Then
                query = query + "And Pordmast.Su_Code = ? "
                _OleDbCommand.Parameters.AddWithValue("?", suCode)
            End If
            query = query + "And Pordmast.Pod_Date >= To_Date('" & _genFun.GetDateString(DateFrm, "dd/MM/yyyy") & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss') "
            query = query + "And Pordmast.Pod_Date <= To_Date ('" & _genFun.GetDateString(DateTo, "dd/MM/yyyy") & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') "
            ' Orders must also have a supplier and a validity date no earlier than today. The
            ' closing parenthesis ends the inner select that the outer query reads from.
            query += "And Pordmast.Su_Code Is Not Null And Trunc(Pordmast.Pod_Validupto) >= Trunc(Sysdate) ) "
            _OleDbCommand.CommandText = query

            Using _oleDbDataReader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader
                _Dt.Load(_oleDbDataReader)
            End Using

            Return _Dt

        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the item-level follow-up history of one item on one order, newest first. The query
    ''' binds only pocSlno and itCode.
    ''' </summary>
    Public Function GetPurchaseOrderFollowupItem(ByVal pocSlno As String, ByVal itCode As String, ByVal stCode As String) As DataTable
        Dim query As String = ""
        Dim _Dt As New DataTable

        Try
            Dim strVal As String
            strVal = _appSetting.GetOracleVersion
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            _OleDbCommand.Parameters.Clear()

            query += "Select To_Char(Pod_Deldate,'dd/MM/yyyy')Pod_Deldate,Poc_Remarks,Poc_Itcode,Pon_Itemslno From Po_Followupdetl "

            ' The equality test on Poc_Itcode never matches null, so order-level follow-ups are
            ' excluded here.
            query += "Where Poc_Slno = ? And Poc_Itcode = ? "
            _OleDbCommand.Parameters.AddWithValue("?", If(pocSlno, ""))
            _OleDbCommand.Parameters.AddWithValue("?", If(itCode, ""))
            query += "Order By Pon_Itemslno Desc"
            _OleDbCommand.CommandText = query
            Using _oleDbDataReader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader
                _Dt.Load(_oleDbDataReader)
            End Using
            Return _Dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' When itCode is "N", one order-level follow-up is written for pocSlno. Otherwise each entry
    ''' of ItemList gets an item-level follow-up, an optional line cancellation and a check that may
    ''' close its order. Every statement shares one transaction, which is committed only when all of
    ''' them succeed. On any exception the method returns False without logging.
    ''' </summary>
    Public Function UpdateFollowup(ByVal pocSlno As String, ByVal sRemarks As String, ByVal dDeldate As DateTime, ByVal itCode As String, Optional ByVal ItemList As List(Of PurchaseOrderDetailDTO) = Nothing) As Boolean
        Dim appSetting As New AppSettings
        Dim _sqlCon As New OleDb.OleDbConnection
        Dim _OleDbCommand As New OleDb.OleDbCommand
        Dim strSQLQuery As String = ""
        Dim intCancelCount As Integer = 0
        Dim intPendingItems As Integer = 0
        Try
            Dim res As Integer
            _sqlCon.ConnectionString = appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            ' The transaction goes into a class-level field. The command must be given it, because
            ' OleDb refuses to execute a command that is not enlisted in the connection's pending
            ' transaction.
            _oleDbTrans = _sqlCon.BeginTransaction
            _OleDbCommand.Transaction = _oleDbTrans

            If itCode = "N" Then
                ' The next follow-up serial is the order's highest Pon_Itemslno plus one, or 1
                ' when none exists. For example, existing serials 1, 2 and 5 give 6.
                strSQLQuery = "Select Nvl(Max(Pon_Itemslno),0) + 1 From Po_Followupdetl Where Poc_Slno = ?"
                _OleDbCommand.CommandText = strSQLQuery
                _OleDbCommand.Parameters.Clear()
                _OleDbCommand.Parameters.AddWithValue("?", If(pocSlno, ""))
                res = _OleDbCommand.ExecuteScalar()
                ' The serial and the delivery date are placed into the text directly, while the
                ' order number, remarks and session UserCode are bound in that order. Poc_Itcode
                ' is left null, which is how GetPurchaseOrderListFollowup recognises an
                ' order-level row.
                strSQLQuery = "Insert Into Po_Followupdetl (Poc_Slno,Pon_Itemslno,Pod_Deldate,Poc_Remarks,Poc_Uscode) Values (?," & res & ", " & "To_Date('" & New ClassDbFunctions().GetDateString(dDeldate, "dd/MM/yyyy") & "','dd/mm/yyyy'), " & "?,? ) "
                _OleDbCommand.CommandText = strSQLQuery
                _OleDbCommand.Parameters.Clear()
                _OleDbCommand.Parameters.AddWithValue("?", If(pocSlno, ""))
                _OleDbCommand.Parameters.AddWithValue("?", sRemarks)
                _OleDbCommand.Parameters.AddWithValue("?", If(HttpContext.Current.Session("UserCode"), ""))
                _OleDbCommand.ExecuteNonQuery()
            Else
                ' In this branch ItemList must be supplied, since For Each over Nothing throws and
                ' the method returns False. Each entry uses its own POC_SLNO and T_DLYDATE, not
                ' the pocSlno and dDeldate arguments.
                For Each op As PurchaseOrderDetailDTO In ItemList
                    strSQLQuery = "Select Nvl(Max(Pon_Itemslno),0) + 1 From Po_Followupdetl Where Poc_Slno = ?"
                    _OleDbCommand.CommandText = strSQLQuery
                    _OleDbCommand.Parameters.Clear()
                    _OleDbCommand.Parameters.AddWithValue("?", If(op.POC_SLNO, ""))
                    res = _OleDbCommand.ExecuteScalar()
                    ' The item-level row stores the item code and the entry's delivery date, and
                    ' no remarks.
                    strSQLQuery = "Insert Into Po_Followupdetl (Poc_Slno,Pon_Itemslno,Poc_Itcode,Pod_Deldate,Poc_Uscode) Values (?," & res & ",?, " & "to_date('" & New ClassDbFunctions().GetDateString(op.T_DLYDATE, "dd/MM/yyyy") & "','dd/mm/yyyy'), " & "? ) "
                    _OleDbCommand.CommandText = strSQLQuery
                    _OleDbCommand.Parameters.Clear()
                    _OleDbCommand.Parameters.AddWithValue("?", If(op.POC_SLNO, ""))
                    _OleDbCommand.Parameters.AddWithValue("?", If(op.IT_CODE, ""))
                    _OleDbCommand.Parameters.AddWithValue("?", If(HttpContext.Current.Session("UserCode"), ""))
                    _OleDbCommand.ExecuteNonQuery()
                    ' Only the value "C" cancels the item. Every Porddetl line with this order and
                    ' item code then gets the flag and the entry's remark.
                    If op.POC_CANCEL = "C" Then
                        strSQLQuery = "Update Porddetl Set Poc_Cancel = ?,Poc_Remark = ? Where Poc_Slno = ? And It_Code = ? "
                        _OleDbCommand.CommandText = strSQLQuery
                        _OleDbCommand.Parameters.Clear()
                        _OleDbCommand.Parameters.AddWithValue("?", CStr(op.POC_CANCEL))
                        _OleDbCommand.Parameters.AddWithValue("?", If(op.POC_REMARK, ""))
                        _OleDbCommand.Parameters.AddWithValue("?", If(op.POC_SLNO, ""))
                        _OleDbCommand.Parameters.AddWithValue("?", If(op.IT_CODE, ""))
                        _OleDbCommand.ExecuteNonQuery()
                    End If
                    ' A pending line is one whose actual quantity exceeds the supplied quantity,
                    ' or whose actual free quantity exceeds the supplied free quantity, with nulls
                    ' read as 0. For example, 10 ordered against 8 supplied is pending.
                    strSQLQuery = "Select Nvl(Count(*),0) From Porddetl Where Poc_Slno = ? And (Nvl(Porddetl.Pon_Actqty,0) > Nvl(Porddetl.Pdn_Supqty,0) Or Nvl(Porddetl.Pon_Actfree,0) > Nvl(Porddetl.Pdn_Supfrqty,0)) "
                    _OleDbCommand.CommandText = strSQLQuery
                    _OleDbCommand.Parameters.Clear()
                    _OleDbCommand.Parameters.AddWithValue("?", If(op.POC_SLNO, ""))
                    intPendingItems = _OleDbCommand.ExecuteScalar()
                    ' This is the same shortage test restricted to cancelled lines. Both counts
                    ' are taken after each entry, so a cancellation made earlier in the loop
                    ' already counts in later checks.
                    strSQLQuery = "Select Nvl(Count(*),0) From Porddetl Where Nvl(Poc_Cancel,'N') = 'C' And Poc_Slno = ? And (Nvl(Porddetl.Pon_Actqty,0) > Nvl(Porddetl.Pdn_Supqty,0) Or Nvl(Porddetl.Pon_Actfree,0) > Nvl(Porddetl.Pdn_Supfrqty,0)) "
                    _OleDbCommand.CommandText = strSQLQuery
                    _OleDbCommand.Parameters.Clear()
                    _OleDbCommand.Parameters.AddWithValue("?", If(op.POC_SLNO, ""))
                    intCancelCount = _OleDbCommand.ExecuteScalar()
                    ' The order is closed when the number of lines still short of their
                    ' ordered or free quantity equals the number of cancelled lines still short. For
                    ' example, with three lines where two are cancelled and still short and
                    ' one is fully supplied, the counts are 2 = 2, so Poc_Close becomes 'C'.
                    ' The two counts are taken independently, and zero pending with zero
                    ' cancelled also closes the order.
                    If intPendingItems = intCancelCount Then
                        strSQLQuery = "Update Pordmast Set Poc_Close = 'C' Where Poc_Slno = ?"
                        _OleDbCommand.CommandText = strSQLQuery
                        _OleDbCommand.Parameters.Clear()
                        _OleDbCommand.Parameters.AddWithValue("?", If(op.POC_SLNO, ""))
                        _OleDbCommand.ExecuteNonQuery()
                    End If
                Next
            End If
            ' The commit covers every insert and update made above, and is reached only if none of
            ' them threw.
            _oleDbTrans.Commit()
            _sqlCon.Close()
            Return True
        Catch ex As Exception
            Return False
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns HOC_CANTEENISSUEOUTLET for every row of the hospital table, since the query has no
    ''' filter. It uses a local connection and command with the class-level _appSetting.
    ''' </summary>
    Public Function GetCanteenOutletCode() As DataTable
        Dim SQLStr As String = ""
        Dim _dtOutletCode As New DataTable
        Dim _sqlCon As New OleDb.OleDbConnection
        Dim _SQLComm As New OleDb.OleDbCommand
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _SQLComm.Connection = _sqlCon

            SQLStr += "select HOC_CANTEENISSUEOUTLET  from hospital "

            _SQLComm.CommandText = SQLStr
            Using _SQLReader As OleDb.OleDbDataReader = _SQLComm.ExecuteReader()
                _dtOutletCode.Load(_SQLReader)
            End Using
            Return _dtOutletCode
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _SQLComm.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Totals INVNVALUE per stock return document, grouped by reference number, date, source,
    ''' destination, returned-by and financial year. The rows come from the finance connection
    ''' string rather than the main one.
    ''' </summary>
    Public Function GetStoreReturn_mediware(Optional ByVal itcode As String = "") As DataTable
        Dim appSetting As New AppSettings
        Dim _sqlCon As New OleDb.OleDbConnection
        Dim _OleDbCommand As New OleDb.OleDbCommand
        Dim _dt As New DataTable
        Dim SQLQuery As String = ""
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionStringFinance
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            SQLQuery = "  SELECT SUM(A.INVNVALUE) INVNVALUE , "
            SQLQuery += " A.INVCFIN_YEAR INVCFIN_YEAR , "
            SQLQuery += "  A.INVNREF_NO INVNREF_NO , "
            SQLQuery += "  A.INVDREF_DATE INVDREF_DATE , "
            SQLQuery += "  A.INVCST_FROM INVCST_FROM, "
            SQLQuery += "  A.INVCST_TO INVCST_TO , "
            SQLQuery += "  A.CRETURN_BY CRETURN_BY "
            SQLQuery += "  FROM VW_MEDI_STOCKRETURN A "
            ' The item filter is applied before grouping, so the totals cover only that item's
            ' rows. For example, with reference 101 holding item X at 50 and item Y at 30, there
            ' is no filter → 80, and a filter on X → 50. A blank itcode returns every return
            ' document.
            If itcode.Trim().Length > 0 Then
                SQLQuery = SQLQuery + " WHERE A.CMEDI_ITEMCODE = ? "
                _OleDbCommand.Parameters.AddWithValue("?", itcode)
            End If
            SQLQuery += "  GROUP BY INVNREF_NO,"
            SQLQuery += "  INVDREF_DATE,"
            SQLQuery += "   INVCST_FROM,"
            SQLQuery += "  INVCST_TO,"
            SQLQuery += "  CRETURN_BY,"
            SQLQuery += "  INVCFIN_YEAR "

            _OleDbCommand.CommandText = SQLQuery

            Using _oleDbDataReader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader
                _dt.Load(_oleDbDataReader)
            End Using
            _sqlCon.Close()

            Return _dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

End Class
