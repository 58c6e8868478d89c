' Reads purchase-order data for the pharmacy store and saves cancellations and closures of
' purchase orders. The read methods return order-preparation lines, last purchase rates, supplier
' lists and a store's open purchase orders as DataTables. Each read method points the shared
' _sqlCon at the configured connection string, opens it, runs one query through the shared
' _OleDbCommand, loads the reader into a new table and disposes both in Finally, so every call
' sets them up again before use. On any error the read methods log the failure with the request
' URL and return Nothing rather than throwing. The save method uses its own connection and command
' inside one transaction, so either every order in the list is updated and logged or none is.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Collections.Generic
Imports System.Web

Partial Public Class PharmacyStoreDAL
    ''' <summary>
    ''' Returns order-preparation lines joined to item description, generic combination and
    ''' category. An indent number, when given, takes precedence and the date is then ignored;
    ''' otherwise every line dated on Odate is returned, whatever its time of day.
    ''' </summary>
    Public Function GetDateWiseOrderData(ByVal Odate As Date, Optional ByVal sIndentNo As String = "") As DataTable
        Dim sqlQuery As String = ""
        Dim dt As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            ' Cleared first so that only the indent-number value added below is bound to the
            ' single placeholder.
            _OleDbCommand.Parameters.Clear()
            sqlQuery = " SELECT ORDERPREP.OR_DATE,    "
            sqlQuery = sqlQuery & "ORDERPREP.IT_CODE,  "
            ' lvl, qty, flag and pending are constant columns (0.0, 0.0, 0 and 'N'), so the
            ' returned table already has those columns with fixed starting values; no stored data
            ' lies behind them.
            sqlQuery = sqlQuery & "0.0 lvl ,ORDERPREP.PDN_RATE, "
            sqlQuery = sqlQuery & "ORDERPREP.ORN_QOH,    "
            sqlQuery = sqlQuery & "ORDERPREP.ORN_PHQOH,    "
            sqlQuery = sqlQuery & "ORDERPREP.ORN_MEDIUM,    "
            sqlQuery = sqlQuery & "ORDERPREP.ORN_MINIMUM,    "
            sqlQuery = sqlQuery & "ORDERPREP.ORN_MAXIMUM,    "
            sqlQuery = sqlQuery & "ORDERPREP.ORN_REORDER,    "
            sqlQuery = sqlQuery & "ORDERPREP.ORN_MANUAL, 0.0 qty,  "
            sqlQuery = sqlQuery & "ORDERPREP.ORN_FREE, "
            sqlQuery = sqlQuery & "ORDERPREP.SU_CODE,   "
            sqlQuery = sqlQuery & "ORDERPREP.ST_CODE,   "
            sqlQuery = sqlQuery & "MEDDESC.ITC_DESC,    "
            sqlQuery = sqlQuery & "MEDDESC.MC_CODE,    "
            sqlQuery = sqlQuery & "MEDGENCOMB.CM_CODE,    "
            sqlQuery = sqlQuery & "MEDGENCOMB.CMC_DESC,    "
            sqlQuery = sqlQuery & "MEDCATEGORY.MCC_ALIAS,  "
            sqlQuery = sqlQuery & "MEDDESC.MF_CODE, "
            sqlQuery = sqlQuery & "MEDDESC.ITC_DESC, "
            sqlQuery = sqlQuery & "ORDERPREP.IN_NO, "
            sqlQuery = sqlQuery & "MEDDESC.UN_CODE, "
            sqlQuery = sqlQuery & "0 flag    , "
            sqlQuery = sqlQuery & "IND_FINYEAR    , "
            sqlQuery = sqlQuery & "inc_slno,'N' pending,ORDERPREP.ORC_MHCODE "
            sqlQuery = sqlQuery & "FROM ORDERPREP,    "
            sqlQuery = sqlQuery & "MEDDESC,    "
            sqlQuery = sqlQuery & "MEDGENCOMB,    "
            sqlQuery = sqlQuery & "MEDCATEGORY             "
            ' These are comma joins, so each item row needs matching MEDDESC, MEDCATEGORY and
            ' MEDGENCOMB rows or it is dropped. The trailing 'and' relies on one of the two
            ' branches below to supply the last condition.
            sqlQuery = sqlQuery & "WHERE ( MEDDESC.IT_CODE = ORDERPREP.IT_CODE ) and   "
            sqlQuery = sqlQuery & "( MEDCATEGORY.MC_CODE = MEDDESC.MC_CODE ) and   "
            sqlQuery = sqlQuery & "( MEDDESC.CM_CODE = MEDGENCOMB.CM_CODE ) and   "
            If sIndentNo <> "" Then
                ' OleDb binds by position, so this ? takes the single parameter added on the next
                ' line.
                sqlQuery = sqlQuery & "( ORDERPREP.IN_NO=?) "
                _OleDbCommand.Parameters.AddWithValue("?", sIndentNo)
            Else
                ' The day's bounds are written into the SQL as literals. For a given Odate the
                ' range runs from 00:00:00 to 23:59:59 of that day under the dd/MM/yyyy hh24:mi:ss
                ' mask, so the text from GetDateString must be in dd/MM/yyyy form.
                sqlQuery = sqlQuery & "( ORDERPREP.OR_DATE  between TO_DATE('" & _genFun.GetDateString(Odate, "dd/MM/yyyy") & " 00:00:00',  'dd/MM/yyyy hh24:mi:ss') and TO_DATE ('" & _genFun.GetDateString(Odate, "dd/MM/yyyy") & " 23:59:59',  'dd/MM/yyyy hh24:mi:ss')) "
            End If
            _OleDbCommand.CommandText = sqlQuery
            Using Reader As OleDbDataReader = _OleDbCommand.ExecuteReader
                ' DataTable.Load reads every row before the reader closes, so the table stays
                ' usable after the connection is disposed.
                dt.Load(Reader)
            End Using
            Return dt
        Catch ex As Exception
            ' The caller receives Nothing, not an empty table, and has to test for it.
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " & System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Runs on success and on failure alike, leaving the shared command without parameters
            ' and releasing the connection.
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists the last purchase rate and supplier name for every item. Sorting by item and then by
    ''' rate ascending puts each item's cheapest supplier rate first: for one item with rates 12.5
    ''' and 10, the 10 row comes first.
    ''' </summary>
    Public Function GetLastPurchaseDetails() As DataTable
        Dim sqlQuery As String = ""
        Dim dt As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            sqlQuery = " SELECT  "
            sqlQuery = sqlQuery & "LAST_PURRATE.SU_CODE, SUPPLIER.SUC_NAME , last_purrate.pud_date,  "
            sqlQuery = sqlQuery & "LAST_PURRATE.IT_CODE , "
            sqlQuery = sqlQuery & "LAST_PURRATE.PDN_RATE,  "
            sqlQuery = sqlQuery & "LAST_PURRATE.PDN_FREE "
            sqlQuery = sqlQuery & "FROM     LAST_PURRATE ,    "
            sqlQuery = sqlQuery & "SUPPLIER  "
            sqlQuery = sqlQuery & "WHERE LAST_PURRATE.SU_CODE = SUPPLIER.SU_CODE  "
            sqlQuery = sqlQuery & "order by  LAST_PURRATE.IT_CODE ,  LAST_PURRATE.PDN_RATE asc "
            _OleDbCommand.CommandText = sqlQuery
            Using Reader As OleDbDataReader = _OleDbCommand.ExecuteReader
                dt.Load(Reader)
            End Using
            Return dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " & System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns active suppliers of type L or P, with a null type counting as L, optionally narrowed
    ''' by name.
    ''' </summary>
    Public Function GetSupplierDetails(Optional ByVal _filter As String = "") As DataTable
        Dim sqlQuery As String = ""
        Dim dt As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            _OleDbCommand.Parameters.Clear()
            sqlQuery = " SELECT SUPPLIER.SU_CODE, "
            sqlQuery = sqlQuery & "SUPPLIER.SUN_SUPPLY, "
            sqlQuery = sqlQuery & "SUPPLIER.SUC_NAME, "
            sqlQuery = sqlQuery & "SUPPLIER.SUC_alias "
            sqlQuery = sqlQuery & "FROM SUPPLIER "
            sqlQuery = sqlQuery & "WHERE SUPPLIER.SUC_STATUS = 'Y' AND NVL (SUC_TYPE, 'L') IN ('L', 'P') "

            ' A blank or whitespace-only filter adds no condition, so every active supplier is
            ' returned. Otherwise the text is trimmed, upper-cased and matched anywhere in the
            ' name: ' abc ' becomes 'ABC' and matches any name containing ABC.
            If Len(Trim(_filter)) > 0 Then
                sqlQuery = sqlQuery & " and      SUPPLIER.SUC_NAME like '%' || ? || '%' "
                _OleDbCommand.Parameters.AddWithValue("?", UCase(Trim(_filter)))
            End If
            sqlQuery = sqlQuery & "ORDER BY SUPPLIER.SUC_NAME ASC "
            _OleDbCommand.CommandText = sqlQuery
            Using Reader As OleDbDataReader = _OleDbCommand.ExecuteReader
                dt.Load(Reader)
            End Using
            Return dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " & System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns suppliers linked through SUPPLIERSTORE to the store held in the session under
    ''' StoreCounter. Names and address lines come back in initial capitals, and the currency rate
    ''' and name are looked up from CURRANCYMAST.
    ''' </summary>
    Public Function GetSupdetails(Optional ByVal _filter As String = "") As DataTable
        Dim sqlQuery As String = ""
        Dim dt As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            _OleDbCommand.Parameters.Clear()
            sqlQuery = " SELECT SUPPLIER.SU_CODE, "
            sqlQuery = sqlQuery & "initcap(SUPPLIER.SUC_NAME) SUC_NAME, "
            sqlQuery = sqlQuery & "initcap(nvl(SUPPLIER.SUC_ADD1,'')) SUC_ADD1, "
            sqlQuery = sqlQuery & "initcap(nvl(SUPPLIER.SUC_ADD2,'')) SUC_ADD2, "
            sqlQuery = sqlQuery & "initcap(nvl(SUPPLIER.SUC_ADD3,'')) SUC_ADD3, "
            sqlQuery = sqlQuery & "initcap(nvl(SUPPLIER.SUC_ADD4,'')) SUC_ADD4, "
            sqlQuery = sqlQuery & "nvl(SUPPLIER.SUC_PHONE,'') SUC_PHONE, "
            sqlQuery = sqlQuery & "SUPPLIER.SUC_alias, "
            sqlQuery = sqlQuery & "SUPPLIER.suc_currency, "
            ' Each scalar subquery gives one value per supplier. A currency code absent from
            ' CURRANCYMAST yields null for cr_rate and CR_NAME, and a code matching more than one
            ' row makes the query fail.
            sqlQuery = sqlQuery & " (SELECT CURRANCYMAST.cr_rate "
            sqlQuery = sqlQuery & "FROM currancymast "
            sqlQuery = sqlQuery & " WHERE CURRANCYMAST.CR_CODE = suc_currency)cr_rate, "
            sqlQuery = sqlQuery & "(SELECT CURRANCYMAST.CR_NAME "
            sqlQuery = sqlQuery & "FROM currancymast "
            sqlQuery = sqlQuery & "WHERE CURRANCYMAST.CR_CODE = suc_currency) "
            sqlQuery = sqlQuery & "CR_NAME ,SUPPLIER.suc_delivery "
            sqlQuery = sqlQuery & "FROM SUPPLIER,SUPPLIERSTORE "
            sqlQuery = sqlQuery & "WHERE SUPPLIER.SUC_STATUS = 'Y' AND NVL (SUC_TYPE, 'L') IN ('L', 'P') "
            sqlQuery = sqlQuery & "AND SUPPLIER.SU_CODE=SUPPLIERSTORE.SUP_CODE "
            sqlQuery = sqlQuery & "AND SUPPLIERSTORE.ST_CODE=? "
            ' A missing session value is bound as an empty string rather than Nothing.
            _OleDbCommand.Parameters.AddWithValue("?", If(CStr(HttpContext.Current.Session("StoreCounter")), ""))

            ' The filter is appended verbatim as SQL. It must start with a space and AND, and end
            ' with a space before ORDER BY is added. It must also hold no further ? marks, because
            ' only the store code is bound.
            If _filter <> "" Then
                sqlQuery = sqlQuery & _filter
            End If
            sqlQuery = sqlQuery & "ORDER BY SUPPLIER.SUC_NAME ASC "
            _OleDbCommand.CommandText = sqlQuery
            Using Reader As OleDbDataReader = _OleDbCommand.ExecuteReader
                dt.Load(Reader)
            End Using
            Return dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " & System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns a store's open purchase orders, neither cancelled nor closed (nulls count as 'N'),
    ''' dated from the start of DateFrm to the end of DateTo.
    ''' </summary>
    Public Function GetPurchaseOrderCancelList(ByVal StCode As String, ByVal DateFrm As Date, ByVal DateTo As Date, Optional ByVal _Filter As String = "") As DataTable
        Dim sqlQuery As String = ""
        Dim dt As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            _OleDbCommand.Parameters.Clear()
            sqlQuery = " SELECT  PORDMAST . PO_NO ,PORDMAST . POD_DATE , "
            sqlQuery = sqlQuery & "          SUPPLIER . SUC_NAME ,PORDMAST . POC_REPNAME , "
            sqlQuery = sqlQuery & "          PORDMAST . POC_CANCEL , PORDMAST . POC_CLOSE , "
            sqlQuery = sqlQuery & "          PORDMAST . POC_SLNO , PORDMAST . SU_CODE , "
            sqlQuery = sqlQuery & "          PORDMAST . POC_REASONFORDEL , "
            sqlQuery = sqlQuery & "         POD_MODIFYDATE, POC_MODIFYUSCODE, POC_CLOSTYPE, "
            ' grn_nos counts the detail lines that are not cancelled and have a positive supplied
            ' or supplied-free quantity. COUNT never returns null, so an order with no such lines
            ' shows 0.
            sqlQuery = sqlQuery & "         (SELECT NVL (COUNT (*), 0) FROM PORDDETL WHERE PORDDETL.POC_SLNO = PORDMAST.POC_SLNO And Nvl(Porddetl.Poc_Cancel,'N') = 'N' "
            sqlQuery = sqlQuery & "                 AND (PORDDETL.PDN_SUPQTY > 0 OR PORDDETL.PDN_SUPFRQTY > 0))grn_nos,             "
            sqlQuery = sqlQuery & "         NVL (PORDMAST.PON_AMOUNT, 0) PON_AMOUNT, "
            sqlQuery = sqlQuery & "         NVL (PORDMAST.PON_OTHRAMT, 0) PON_OTHRAMT, "
            sqlQuery = sqlQuery & "         SUPPLIER.SUC_NAME,nvl(POC_REJECTED,'N') REJECTED,nvl(PORDMAST.PO_APPR_USR,' ') PO_APPR_USR "
            sqlQuery = sqlQuery & "    FROM  PORDMAST ,  SUPPLIER  "
            sqlQuery = sqlQuery & "   WHERE     ( SUPPLIER . SU_CODE  =  PORDMAST . SU_CODE ) "
            sqlQuery = sqlQuery & "         AND (NVL ( PORDMAST . POC_CANCEL , 'N') = 'N') "
            sqlQuery = sqlQuery & "         AND (NVL ( PORDMAST . POC_CLOSE , 'N') = 'N') "
            sqlQuery = sqlQuery & "         AND PORDMAST.ST_CODE = ? "
            _OleDbCommand.Parameters.AddWithValue("?", If(StCode, ""))
            ' Formatting with the invariant culture keeps the dd/MM/yyyy text independent of
            ' regional settings, so it always fits the to_date mask. When DateFrm and DateTo fall
            ' on the same day, orders from 00:00:00 through 23:59:59 of that day are included.
            sqlQuery = sqlQuery & "        and PORDMAST.POD_DATE >= to_date('" & DateFrm.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss')  "
            sqlQuery = sqlQuery & "and  PORDMAST.POD_DATE<=  to_date('" & DateTo.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')  "
            ' _Filter is trimmed, so passing Nothing raises an exception that the Catch turns into
            ' a Nothing result. A non-blank filter is appended as raw SQL and must carry its own
            ' leading AND and trailing space.
            If (_Filter.Trim().Length > 0) Then
                sqlQuery = sqlQuery & _Filter
            End If
            ' Orders are sorted by date ascending, and within one date by order number descending.
            sqlQuery = sqlQuery & "ORDER BY PORDMAST.POD_DATE, PORDMAST.PO_NO DESC  "

            _OleDbCommand.CommandText = sqlQuery
            Using Reader As OleDbDataReader = _OleDbCommand.ExecuteReader
                dt.Load(Reader)
            End Using
            Return dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " & System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Cancels or closes each order in the list and writes an APPLOG row for it, all in one
    ''' transaction. It returns True after commit and False after rollback; an empty list commits
    ''' nothing and still returns True.
    ''' </summary>
    Public Function SavePurchaseOrderCancel(ByVal POMastList As List(Of PurchaseOrderMasterDTO))
        Dim sqlTrans As OleDbTransaction
        Dim _sett As New AppSettings
        Dim _cmd As New OleDbCommand()
        Dim _con As New OleDbConnection()
        Dim dt As New DataTable()
        Dim dtTmp As New DataTable()
        Dim sQuery As String = ""
        Dim APP_TAB_SLNO As String = ""
        Dim _Opr As String = ""
        Dim _Reason As String = ""
        ' The connection is opened and the transaction begun before the Try, so a failure here
        ' reaches the caller as an exception instead of False.
        _con.ConnectionString = _sett.GetConnectionString()
        _con.Open()
        _cmd.Connection = _con
        ' Every command in the loop runs in this transaction; OleDb requires a command's
        ' Transaction to match the one pending on its connection.
        sqlTrans = _con.BeginTransaction
        _cmd.Transaction = sqlTrans
        Try
            For Each PORows In POMastList
                With PORows
                    ' Only the exact value 'Y' cancels the order; anything else, such as 'y' or an
                    ' unset value, takes the close branch instead.
                    If CStr(.CANCEL) = "Y" Then
                        sQuery = " UPDATE  PORDMAST  SET  POC_CANCEL  = 'Y',  POC_REASONFORDEL  = ?, "
                        sQuery = sQuery & "  POD_MODIFYDATE  = SYSDATE,  POC_MODIFYUSCODE  = ? WHERE  POC_SLNO  = ?  "
                        _cmd.CommandText = sQuery
                        _cmd.Parameters.Clear()
                        ' Parameters are bound in the order of the ? marks: the reason, the
                        ' modifying user from the DTO, then the order's serial number. If() turns
                        ' Nothing into an empty string.
                        _cmd.Parameters.AddWithValue("?", If(.Reason, ""))
                        _cmd.Parameters.AddWithValue("?", If(.US_CODE, ""))
                        _cmd.Parameters.AddWithValue("?", If(.POCSLNO, ""))
                        _cmd.ExecuteNonQuery()
                        'Insert into APPLOG starts
                        Dim _strUserName As String = System.Environment.UserName
                        ' The log insert is only built here; it runs after End If, in code shared
                        ' with the close branch.
                        sQuery = " INSERT INTO APPLOG (APC_MODULE, "
                        sQuery = sQuery & "                    APD_DATE, "
                        sQuery = sQuery & "                    APC_DOCNO, "
                        sQuery = sQuery & "                    APD_DOCDATE, "
                        sQuery = sQuery & "                    APC_TYPE, "
                        sQuery = sQuery & "                    APC_BEFORE, "
                        sQuery = sQuery & "                    APC_ACTION, "
                        sQuery = sQuery & "                    APC_AFTER, "
                        sQuery = sQuery & "                    PT_NO, "
                        sQuery = sQuery & "                    US_CODE, "
                        sQuery = sQuery & "                    APC_REASON, "
                        sQuery = sQuery & "                    CREATED_US_CODE,APC_MODULEFROM) "
                        sQuery = sQuery & "     VALUES ('PS', "
                        sQuery = sQuery & "             SYSDATE, "
                        sQuery = sQuery & "             ?, "
                        ' The order date is inlined as a dd/MM/yyyy literal that matches the
                        ' TO_DATE mask. The module-from text carries the application version, so
                        ' neither value is a parameter.
                        sQuery = sQuery & "            TO_DATE('" & New ClassDbFunctions().GetDateString(.PODDATE, "dd/MM/yyyy") & "','dd/MM/yyyy'), "
                        sQuery = sQuery & "             'DELETE AT PURCHASE ORDER', "
                        sQuery = sQuery & "             'N', "
                        sQuery = sQuery & "             'D', "
                        sQuery = sQuery & "             'Y', "
                        sQuery = sQuery & "              ?, "
                        sQuery = sQuery & "             ?, "
                        sQuery = sQuery & "              ?, "
                        sQuery = sQuery & "             ?,  "
                        sQuery = sQuery & "             'Store Ver. " & _sett.GetVersionNumber.ToString & "'"
                        sQuery = sQuery & "               )"
                        _cmd.Parameters.Clear()
                        ' Five values fill the five ? marks in order: the serial number as
                        ' document number, the PO number as PT_NO, the session user code as
                        ' US_CODE, the reason, and the session user code again as creator. The
                        ' user here comes from the session, while the UPDATE above used the DTO's
                        ' US_CODE.
                        _cmd.Parameters.AddWithValue("?", If(.POCSLNO, ""))
                        _cmd.Parameters.AddWithValue("?", If(.PONO, ""))
                        _cmd.Parameters.AddWithValue("?", If(CStr(HttpContext.Current.Session("UserCode")), ""))
                        _cmd.Parameters.AddWithValue("?", If(.Reason, ""))
                        _cmd.Parameters.AddWithValue("?", If(CStr(HttpContext.Current.Session("UserCode")), ""))
                        'Insert into APPLOG Ends
                    Else
                        ' Closing sets POC_CLOSE instead of POC_CANCEL and marks the close type as
                        ' 'M'. The log row built below has the same content as in the cancel
                        ' branch.
                        sQuery = " UPDATE  PORDMAST  SET  POC_CLOSE  = 'Y',  POC_REASONFORDEL  = ?,  POD_MODIFYDATE  = SYSDATE,  "
                        sQuery = sQuery & " POC_MODIFYUSCODE  = ?,  POC_CLOSTYPE  = 'M' WHERE  POC_SLNO  = ?  "
                        _cmd.CommandText = sQuery
                        _cmd.Parameters.Clear()
                        _cmd.Parameters.AddWithValue("?", If(.Reason, ""))
                        _cmd.Parameters.AddWithValue("?", If(.US_CODE, ""))
                        _cmd.Parameters.AddWithValue("?", If(.POCSLNO, ""))
                        _cmd.ExecuteNonQuery()
                        'Insert into APPLOG starts
                        Dim _strUserName As String = System.Environment.UserName
                        sQuery = " INSERT INTO APPLOG (APC_MODULE, "
                        sQuery = sQuery & "                    APD_DATE, "
                        sQuery = sQuery & "                    APC_DOCNO, "
                        sQuery = sQuery & "                    APD_DOCDATE, "
                        sQuery = sQuery & "                    APC_TYPE, "
                        sQuery = sQuery & "                    APC_BEFORE, "
                        sQuery = sQuery & "                    APC_ACTION, "
                        sQuery = sQuery & "                    APC_AFTER, "
                        sQuery = sQuery & "                    PT_NO, "
                        sQuery = sQuery & "                    US_CODE, "
                        sQuery = sQuery & "                    APC_REASON, "
                        sQuery = sQuery & "                    CREATED_US_CODE,APC_MODULEFROM) "
                        sQuery = sQuery & "     VALUES ('PS', "
                        sQuery = sQuery & "             SYSDATE, "
                        sQuery = sQuery & "             ?, "
                        sQuery = sQuery & "            TO_DATE('" & New ClassDbFunctions().GetDateString(.PODDATE, "dd/MM/yyyy") & "','dd/MM/yyyy'), "
                        sQuery = sQuery & "             'DELETE AT PURCHASE ORDER', "
                        sQuery = sQuery & "             'N', "
                        sQuery = sQuery & "             'D', "
                        sQuery = sQuery & "             'Y', "
                        sQuery = sQuery & "             ?, "
                        sQuery = sQuery & "             ?, "
                        sQuery = sQuery & "             ?, "
                        sQuery = sQuery & "             ?,  "
                        sQuery = sQuery & "             'Store Ver. " & _sett.GetVersionNumber.ToString & "'"
                        sQuery = sQuery & "               )"
                        _cmd.Parameters.Clear()
                        _cmd.Parameters.AddWithValue("?", If(.POCSLNO, ""))
                        _cmd.Parameters.AddWithValue("?", If(.PONO, ""))
                        _cmd.Parameters.AddWithValue("?", If(CStr(HttpContext.Current.Session("UserCode")), ""))
                        _cmd.Parameters.AddWithValue("?", If(.Reason, ""))
                        _cmd.Parameters.AddWithValue("?", If(CStr(HttpContext.Current.Session("UserCode")), ""))
                    End If
                    ' Runs the APPLOG insert built by whichever branch ran, in the same
                    ' transaction as its UPDATE.
                    _cmd.CommandText = sQuery
                    _cmd.ExecuteNonQuery()
                End With
            Next
            ' The commit happens only after every order in the list has been updated and logged.
            sqlTrans.Commit()
            _con.Close()
            Return True
        Catch ex As Exception
            ' A failure on any row also rolls back all earlier rows, so the list is saved all or
            ' nothing.
            sqlTrans.Rollback()
            _sett.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " & System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            _cmd.Dispose()
            _con.Dispose()
        End Try
    End Function
End Class
