' Reads pharmacy store data for reports and lookups from an Oracle database over OleDb. It covers
' per-supplier purchase returns and per-outlet issues and returns of one item over a date range,
' supplier offers, in-stock batches for returns and claims, a registration type, and an amount
' spelled out in words. Every method builds its SQL text piece by piece and adds a value for each
' ? placeholder in the order the placeholders appear, because OleDb binds them by position; it
' then loads the reader into a DataTable. The two date-range methods create their own connection
' and command, while the rest share the class-level _sqlCon and _OleDbCommand. On any exception
' each method logs the method name, message and request URL through SaveTextToFile and returns
' Nothing, so callers must check for Nothing.
Imports Cylaza.Sysatro.CAS.Models
Imports System.Data.OleDb
Imports System.Web

Partial Public Class PharmacyStoreDAL

#Region "Others things"

    ''' <summary>
    ''' Returns one row per supplier with the total quantity of ItemCode returned between the two
    ''' dates, counted in base units and sorted by supplier name. An item with no returns in the
    ''' range gives an empty table.
    ''' </summary>
    Public Function GetPurchaseReturnDtls(ByVal FrmDate As Date, ByVal ToDate As Date, ByVal ItemCode As String) As DataTable
        Dim oDataTable As New DataTable
        Dim dbsettings As New AppSettings
        Dim _OleDbCommand As New OleDb.OleDbCommand
        Dim sqlConn As New OleDb.OleDbConnection
        Dim strSQL As String = ""
        Try
            sqlConn.ConnectionString = dbsettings.GetConnectionString()
            sqlConn.Open()
            _OleDbCommand.Connection = sqlConn
            ' The double-quoted aliases become the DataTable column headings, such as "Supplier
            ' Code".
            strSQL = "SELECT SUC_ALIAS ""Supplier Code"", "
            strSQL = strSQL & "  SUC_NAME ""Supplier Name"", "
            strSQL = strSQL & "  SUM(RETQTY) ""Returned Qty"""
            strSQL = strSQL & "FROM "
            strSQL = strSQL & "  (SELECT SUPPLIER.SUC_ALIAS, "
            strSQL = strSQL & "    SUPPLIER.SUC_NAME , "
            ' Converts each returned line to base units by purchase type: 'N' keeps prn_qty, 'P'
            ' multiplies it by the strip size, and any other type multiplies by strip and pack
            ' size, with a null strip or pack counted as 1. For example, 2 returned with strip 10
            ' and pack 5 gives 2 for 'N', 20 for 'P' and 100 otherwise.
            strSQL = strSQL & "    DECODE(puretdetl.ITC_PURTYPE,'N',puretdetl.prn_qty,'P',puretdetl.prn_qty*NVL(ITN_STRIP,1),puretdetl.prn_qty*NVL(ITN_STRIP,1)*NVL(ITN_PACK,1)) RETQTY "
            strSQL = strSQL & "  FROM puretdetl, "
            strSQL = strSQL & "    SUPPLIER "
            strSQL = strSQL & "  WHERE PURETDETL.SU_CODE=SUPPLIER.SU_CODE "
            ' This is the only placeholder in this query, so the single parameter added next binds
            ' to it. Trim drops surrounding spaces from the item code.
            strSQL = strSQL & "AND puretdetl.IT_CODE   =? "
            _OleDbCommand.Parameters.AddWithValue("?", Trim(ItemCode))
            ' Dates are written as dd/MM/yyyy with the invariant culture, so the text matches the
            ' to_date mask whatever the current culture. Any time part of FrmDate or ToDate is
            ' dropped, and the range runs from midnight of FrmDate to 23:59:59 of ToDate, so both
            ' end days count in full.
            strSQL = strSQL & "AND (puretdetl.PRD_DATE BETWEEN to_date('" & FrmDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss' ) "
            strSQL = strSQL & "AND to_date('" & ToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss' )) "
            strSQL = strSQL & "  ) "
            ' Grouping on alias and name collapses the inner rows into one total per supplier.
            strSQL = strSQL & "GROUP BY SUC_ALIAS, "
            strSQL = strSQL & "  SUC_NAME "
            strSQL = strSQL & "ORDER BY SUC_NAME"
            _OleDbCommand.CommandText = strSQL
            Using _myreader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader()
                oDataTable.Load(_myreader)
            End Using
            Return oDataTable
        Catch oException As Exception
            ' Logs the declaring type and method name, the exception message and the current
            ' request URL, then returns Nothing instead of a table.
            dbsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & oException.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, oException, "", "")
            Return Nothing
        Finally
            ' Runs on every exit path, so the locally created command and connection are released
            ' even when the query fails.
            _OleDbCommand.Dispose()
            sqlConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns one row per outlet that received ItemCode in the date range. Each row holds the
    ''' total issued and, from STORERETDETL, the total that outlet returned in the same range.
    ''' </summary>
    Public Function GetOutletIssueReturnDtls(ByVal FrmDate As Date, ByVal ToDate As Date, ByVal ItemCode As String) As DataTable
        Dim oDataTable As New DataTable
        Dim dbsettings As New AppSettings
        Dim _OleDbCommand As New OleDb.OleDbCommand
        Dim sqlConn As New OleDb.OleDbConnection
        Dim strSQL As String = ""
        Try
            sqlConn.ConnectionString = dbsettings.GetConnectionString()
            sqlConn.Open()
            _OleDbCommand.Connection = sqlConn
            strSQL = "SELECT OUTLET.OUC_ALIAS ""Outlet Code"", "
            strSQL = strSQL & "  OUTLET.OUC_DESC ""Outlet Name"" , "
            strSQL = strSQL & "  SUM(SIN_QTY)  ""Issued Qty"", "
            ' This correlated scalar subquery sums the item's returns for the outlet of each
            ' group. NVL turns the no-returns case into 0 rather than null.
            strSQL = strSQL & "  (SELECT NVL(SUM(SDN_QTY),0)  "
            strSQL = strSQL & "  FROM STORERETDETL "
            strSQL = strSQL & "  WHERE STORERETDETL.OU_CODE=SISMEDDETL.OU_CODE "
            ' This placeholder comes first in the SQL text, so its parameter must be added before
            ' the outer query's one. Both carry the same trimmed item code.
            strSQL = strSQL & "AND STORERETDETL.IT_CODE   =? "
            _OleDbCommand.Parameters.AddWithValue("?", Trim(ItemCode))
            strSQL = strSQL & "AND (STORERETDETL.SMD_DATE BETWEEN to_date('" & FrmDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
            strSQL = strSQL & "AND to_date('" & ToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss' )) "
            strSQL = strSQL & "  )  ""Returned Qty"" "
            ' Rows are driven by SISMEDDETL, so an outlet with returns but no issues in the range
            ' gets no row.
            strSQL = strSQL & "FROM SISMEDDETL, "
            strSQL = strSQL & "  OUTLET "
            strSQL = strSQL & "WHERE SISMEDDETL.OU_CODE=OUTLET.OU_CODE "
            strSQL = strSQL & "AND SISMEDDETL.IT_CODE   =? "
            _OleDbCommand.Parameters.AddWithValue("?", Trim(ItemCode))
            strSQL = strSQL & "AND (SISMEDDETL.SID_DATE BETWEEN to_date('" & FrmDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss' ) "
            strSQL = strSQL & "AND to_date('" & ToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')) "
            strSQL = strSQL & "GROUP BY OUC_ALIAS, "
            strSQL = strSQL & "  OUC_DESC, "
            ' SISMEDDETL.OU_CODE is in the GROUP BY so the subquery can refer to it for each
            ' group.
            strSQL = strSQL & "  SISMEDDETL.OU_CODE "
            strSQL = strSQL & "ORDER BY OUC_DESC"
            _OleDbCommand.CommandText = strSQL
            Using _myreader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader()
                oDataTable.Load(_myreader)
            End Using
            Return oDataTable
        Catch oException As Exception
            dbsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & oException.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, oException, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            sqlConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists the offer lines stored under mhcode, joined with item, supplier and tax details, and
    ''' optionally narrowed to one item and one supplier. All three joins are inner joins, so an
    ''' offer whose item, supplier or tax code has no match is left out.
    ''' </summary>
    Public Function GetSupplierOffers(mhcode As String, Optional ItemCode As String = "", Optional supcode As String = "") As DataTable
        Dim oDataTable As New DataTable
        Dim sSQL As String = ""
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            ' The command is shared across methods, so parameters left from an earlier call are
            ' cleared before this query adds its own.
            _OleDbCommand.Parameters.Clear()
            sSQL = "SELECT ITEMOFFERDETL.IT_CODE, "
            ' A null or zero strip or pack size is reported as 1, so a strip of 10 stays 10 while
            ' 0 or null becomes 1. The tax percentages and the free quantity default to 0.
            sSQL = sSQL & "  MEDDESC.ITC_DESC, DECODE(NVL(MEDDESC.ITN_STRIP,0),0,1,MEDDESC.ITN_STRIP) ITN_STRIP, DECODE(NVL(MEDDESC.ITN_PACK,0),0,1,MEDDESC.ITN_PACK) ITN_PACK, "
            sSQL = sSQL & "  ITEMOFFERDETL.SU_CODE, "
            sSQL = sSQL & "  SUPPLIER.SUC_NAME , "
            sSQL = sSQL & "  ITEMOFFERDETL.TX_CODE, "
            sSQL = sSQL & "  TAX.TXC_DESC, NVL(TAX.TXN_PURPER, 0) TXN_PURPER, NVL (TAX.TXN_MRPPER, 0) TXN_MRPPER, TAX.TXC_FREEQTYTAX, "
            sSQL = sSQL & "  ITEMOFFERDETL.ITN_QTY, "
            sSQL = sSQL & "  NVL(ITEMOFFERDETL.ITN_FREE,0)ITN_FREE, "
            sSQL = sSQL & "  ITEMOFFERDETL.ITN_PRATE, "
            sSQL = sSQL & "  ITEMOFFERDETL.ITN_ACTPRATE "
            sSQL = sSQL & "FROM ITEMOFFERDETL, "
            sSQL = sSQL & "  MEDDESC, "
            sSQL = sSQL & "  SUPPLIER, "
            sSQL = sSQL & "  TAX "
            sSQL = sSQL & "WHERE ITEMOFFERDETL.IT_CODE=MEDDESC.IT_CODE "
            sSQL = sSQL & "AND ITEMOFFERDETL.SU_CODE  =SUPPLIER.SU_CODE "
            sSQL = sSQL & "AND ITEMOFFERDETL.TX_CODE  =TAX.TX_CODE "
            sSQL = sSQL & "AND ITEMOFFERDETL.MH_CODE  =? "
            ' Appending an empty string turns a Nothing argument into an empty string before it is
            ' bound.
            _OleDbCommand.Parameters.AddWithValue("?", mhcode & "")
            ' Each optional filter adds its clause and its parameter together, which keeps the
            ' placeholder order intact. A Nothing or empty code has length 0 and adds no filter.
            If Trim(Len(ItemCode)) > 0 Then
                sSQL = sSQL & "AND ITEMOFFERDETL.IT_CODE  =? "
                _OleDbCommand.Parameters.AddWithValue("?", ItemCode & "")
            End If
            If Trim(Len(supcode)) > 0 Then
                sSQL = sSQL & "AND ITEMOFFERDETL.SU_CODE  =? "
                _OleDbCommand.Parameters.AddWithValue("?", supcode & "")
            End If
            _OleDbCommand.CommandText = sSQL
            Using _myreader As OleDbDataReader = _OleDbCommand.ExecuteReader()
                oDataTable.Load(_myreader)
            End Using

            Return oDataTable
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists in-stock batches of an item in one store whose batch number contains sWord, up to
    ''' 50 rows, earliest expiry first. When pucslno is given, only batches tied to that
    ''' purchase are returned. The batch number and sWord are both upper-cased before the test,
    ''' so letters match in either case. A % or _ in sWord acts as a wildcard.
    ''' </summary>
    Public Function GetBatchDetailsForReturnAndClaim(sWord As String, ItemCode As String, StoreCode As String, Optional pucslno As String = "") As DataTable
        Dim oDataTable As New DataTable
        Dim strSql As String = ""
        Dim strSql1 As String = ""
        Dim sSQL As String = ""
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            _OleDbCommand.Parameters.Clear()
            ' Len of a Nothing string is 0, so an omitted or empty purchase serial takes the Else
            ' branch.
            If Len(pucslno) > 0 Then
                ' With a purchase serial, two halves are joined by UNION ALL. The first covers
                ' stock rows of document type 'G' and the second covers every other type, and each
                ' half ties its stock rows to the PURDETL lines of that serial in its own way.
                strSql = " select * from (SELECT PSTMEDSTOCK.ITC_BATCHNO, "
                strSql = strSql & "         PSTMEDSTOCK.ITD_EXPDATE,nvl(MEDCATEGORY.MCC_BATCHRQD,'N') MCC_BATCHRQD, "
                strSql = strSql & "         PSTMEDSTOCK.ITC_MRPTYPE, "
                strSql = strSql & "         NVL(PSTMEDSTOCK.ITN_MRP,0)ITN_MRP, "
                strSql = strSql & "         NVL(PSTMEDSTOCK.ITN_STRIP,0) ITN_STRIP, "
                strSql = strSql & "         NVL(PSTMEDSTOCK.ITN_PACK,0) ITN_PACK, "
                ' QtyInBox is pack times strip, with missing values taken as 0. For example, pack
                ' 5 and strip 10 give 50, while a missing strip gives 0.
                strSql = strSql & "         NVL(PSTMEDSTOCK.ITN_PACK,0) * NVL(PSTMEDSTOCK.ITN_STRIP,0) QtyInBox , "
                strSql = strSql & "         PSTMEDSTOCK.TX_CODE, "
                strSql = strSql & "         NVL(TAX.TXN_SALPER,0)TXN_SALPER, "
                strSql = strSql & "         NVL(TAX.TXN_PURPER,0)TXN_PURPER, "
                strSql = strSql & "         PSTMEDSTOCK.ITC_DOCNO, "
                strSql = strSql & "         PSTMEDSTOCK.ITD_DOCDT, "
                strSql = strSql & "         PSTMEDSTOCK.ITC_DOCTYPE, "
                strSql = strSql & "         PSTMEDSTOCK.ITC_SLNO, "
                strSql = strSql & "         NVL(PSTMEDSTOCK.ITN_PRATE,0)ITN_PRATE, "
                strSql = strSql & "         PSTMEDSTOCK.ITC_PURTYPE, "
                strSql = strSql & "         PSTMEDSTOCK.SU_CODE, "
                strSql = strSql & "         PSTMEDSTOCK.IT_CODE, "
                strSql = strSql & "         NVL(PSTMEDSTOCK.ITN_QTY,0)ITN_QTY, "
                strSql = strSql & "         NVL(PSTMEDSTOCK.ITN_ORIGINALMRP,0)ITN_ORIGINALMRP, "
                strSql = strSql & "         PSTMEDSTOCK.PDN_BARCODE, "
                strSql = strSql & "         PSTMEDSTOCK.ST_CODE, SUPPLIER.SUC_NAME,TAX.TXC_DESC,  "
                strSql = strSql & "         TAX.TXC_FREEQTYTAX "
                strSql = strSql & "    FROM PSTMEDSTOCK, TAX,SUPPLIER, "
                strSql = strSql & "     MEDDESC, MEDCATEGORY, PURDETL "
                ' Each half binds four values in this order: item code, purchase serial, store
                ' code and search word. The second half repeats them, giving eight parameters in
                ' all.
                strSql = strSql & "   WHERE (PSTMEDSTOCK.IT_CODE = ?) "
                _OleDbCommand.Parameters.AddWithValue("?", ItemCode & "")
                strSql = strSql & "   AND PURDETL.PUC_SLNO=? "
                _OleDbCommand.Parameters.AddWithValue("?", pucslno & "")
                strSql = strSql & "   AND PURDETL.IT_CODE=PSTMEDSTOCK.IT_CODE "
                strSql = strSql & "   AND PURDETL.PDC_TYPE='G' "
                strSql = strSql & "   AND PSTMEDSTOCK.ITC_DOCTYPE='G' "
                ' For 'G' rows, the stock document number and line match PURDETL's PDC_DOCNO and
                ' PDC_DOCSLNO.
                strSql = strSql & "   AND PURDETL.PDC_DOCNO=PSTMEDSTOCK.ITC_DOCNO "
                strSql = strSql & "   AND PURDETL.PDC_DOCSLNO =PSTMEDSTOCK.ITC_SLNO "
                strSql = strSql & "   AND PSTMEDSTOCK.IT_CODE=MEDDESC.IT_CODE "
                strSql = strSql & "   AND meddesc.mc_code = MEDCATEGORY.MC_CODE "
                strSql = strSql & "         AND (PSTMEDSTOCK.TX_CODE = TAX.TX_CODE) "
                ' (+) marks an Oracle outer join, so stock rows with no matching supplier stay in
                ' the result with a null SUC_NAME.
                strSql = strSql & "         AND(PSTMEDSTOCK.SU_CODE = SUPPLIER.SU_CODE(+)) "
                ' Only batches with stock left are listed.
                strSql = strSql & "         AND (PSTMEDSTOCK.ITN_QTY > 0) "
                strSql = strSql & "         AND PSTMEDSTOCK.ST_CODE = ? "
                _OleDbCommand.Parameters.AddWithValue("?", StoreCode & "")
                ' The word is wrapped in % on both sides, so it matches anywhere in the batch
                ' number; for example, 'ab1' matches 'XAB12'.
                strSql = strSql & "         AND (UPPER(PSTMEDSTOCK.ITC_BATCHNO) LIKE '%' || UPPER(?) || '%')      "
                _OleDbCommand.Parameters.AddWithValue("?", sWord & "")
                strSql = strSql & "   UNION ALL "
                strSql = strSql & " SELECT PSTMEDSTOCK.ITC_BATCHNO, "
                strSql = strSql & "         PSTMEDSTOCK.ITD_EXPDATE,nvl(MEDCATEGORY.MCC_BATCHRQD,'N') MCC_BATCHRQD, "
                strSql = strSql & "         PSTMEDSTOCK.ITC_MRPTYPE, "
                strSql = strSql & "         NVL(PSTMEDSTOCK.ITN_MRP,0)ITN_MRP, "
                strSql = strSql & "         NVL(PSTMEDSTOCK.ITN_STRIP,0) ITN_STRIP, "
                strSql = strSql & "         NVL(PSTMEDSTOCK.ITN_PACK,0) ITN_PACK, "
                strSql = strSql & "         NVL(PSTMEDSTOCK.ITN_PACK,0) * NVL(PSTMEDSTOCK.ITN_STRIP,0) QtyInBox , "
                strSql = strSql & "         PSTMEDSTOCK.TX_CODE, "
                strSql = strSql & "         NVL(TAX.TXN_SALPER,0)TXN_SALPER, "
                strSql = strSql & "         NVL(TAX.TXN_PURPER,0)TXN_PURPER, "
                strSql = strSql & "         PSTMEDSTOCK.ITC_DOCNO, "
                strSql = strSql & "         PSTMEDSTOCK.ITD_DOCDT, "
                strSql = strSql & "         PSTMEDSTOCK.ITC_DOCTYPE, "
                strSql = strSql & "         PSTMEDSTOCK.ITC_SLNO, "
                strSql = strSql & "         NVL(PSTMEDSTOCK.ITN_PRATE,0)ITN_PRATE, "
                strSql = strSql & "         PSTMEDSTOCK.ITC_PURTYPE, "
                strSql = strSql & "         PSTMEDSTOCK.SU_CODE, "
                strSql = strSql & "         PSTMEDSTOCK.IT_CODE, "
                strSql = strSql & "         PSTMEDSTOCK.ITN_QTY, "
                strSql = strSql & "         NVL(PSTMEDSTOCK.ITN_ORIGINALMRP,0)ITN_ORIGINALMRP, "
                strSql = strSql & "         PSTMEDSTOCK.PDN_BARCODE, "
                strSql = strSql & "         PSTMEDSTOCK.ST_CODE, SUPPLIER.SUC_NAME,TAX.TXC_DESC,  "
                strSql = strSql & "         TAX.TXC_FREEQTYTAX "
                strSql = strSql & "    FROM PSTMEDSTOCK, TAX,SUPPLIER, "
                strSql = strSql & "     MEDDESC, MEDCATEGORY, PURDETL "
                strSql = strSql & "   WHERE (PSTMEDSTOCK.IT_CODE = ?) "
                _OleDbCommand.Parameters.AddWithValue("?", ItemCode & "")
                strSql = strSql & "   AND PURDETL.PUC_SLNO=? "
                _OleDbCommand.Parameters.AddWithValue("?", pucslno & "")
                strSql = strSql & "   AND PURDETL.IT_CODE=PSTMEDSTOCK.IT_CODE "
                strSql = strSql & "   AND PURDETL.PDC_TYPE<>'G' "
                strSql = strSql & "   AND PSTMEDSTOCK.ITC_DOCTYPE <>'G' "
                ' For other document types, the purchase serial itself is the stock document
                ' number, and PURDETL's itc_slno matches the stock line.
                strSql = strSql & "    AND PURDETL.PUC_SLNO=PSTMEDSTOCK.ITC_DOCNO "
                strSql = strSql & "     AND PURDETL.itc_slno    =PSTMEDSTOCK.ITC_SLNO "
                strSql = strSql & "   AND PSTMEDSTOCK.IT_CODE=MEDDESC.IT_CODE "
                strSql = strSql & "   AND meddesc.mc_code = MEDCATEGORY.MC_CODE "
                strSql = strSql & "         AND (PSTMEDSTOCK.TX_CODE = TAX.TX_CODE) "
                strSql = strSql & "         AND(PSTMEDSTOCK.SU_CODE = SUPPLIER.SU_CODE(+)) "
                strSql = strSql & "         AND (PSTMEDSTOCK.ITN_QTY > 0) "
                strSql = strSql & "         AND PSTMEDSTOCK.ST_CODE = ? "
                _OleDbCommand.Parameters.AddWithValue("?", StoreCode & "")
                strSql = strSql & "         AND (UPPER(PSTMEDSTOCK.ITC_BATCHNO) LIKE '%' || UPPER(?) || '%'))   "
                _OleDbCommand.Parameters.AddWithValue("?", sWord & "")
                ' This ORDER BY sorts the combined rows of both halves, earliest expiry first and
                ' then by batch number.
                strSql = strSql & "  ORDER BY ITD_EXPDATE ASC, ITC_BATCHNO ASC "
            Else
                ' Without a purchase serial, all in-stock batches of the item in the store are
                ' searched, with no PURDETL join.
                strSql = " SELECT PSTMEDSTOCK.ITC_BATCHNO, "
                strSql = strSql & "         PSTMEDSTOCK.ITD_EXPDATE,nvl(MEDCATEGORY.MCC_BATCHRQD,'N') MCC_BATCHRQD, "
                strSql = strSql & "         PSTMEDSTOCK.ITC_MRPTYPE, "
                strSql = strSql & "         NVL(PSTMEDSTOCK.ITN_MRP,0)ITN_MRP, "
                strSql = strSql & "         NVL(PSTMEDSTOCK.ITN_STRIP,0) ITN_STRIP, "
                strSql = strSql & "         NVL(PSTMEDSTOCK.ITN_PACK,0) ITN_PACK, "
                strSql = strSql & "         NVL(PSTMEDSTOCK.ITN_PACK,0) * NVL(PSTMEDSTOCK.ITN_STRIP,0) QtyInBox , "
                strSql = strSql & "         PSTMEDSTOCK.TX_CODE, "
                strSql = strSql & "         NVL(TAX.TXN_SALPER,0)TXN_SALPER, "
                strSql = strSql & "         NVL(TAX.TXN_PURPER,0)TXN_PURPER, "
                strSql = strSql & "         PSTMEDSTOCK.ITC_DOCNO, "
                strSql = strSql & "         PSTMEDSTOCK.ITD_DOCDT, "
                strSql = strSql & "         PSTMEDSTOCK.ITC_DOCTYPE, "
                strSql = strSql & "         PSTMEDSTOCK.ITC_SLNO, "
                strSql = strSql & "         NVL(PSTMEDSTOCK.ITN_PRATE,0)ITN_PRATE, "
                strSql = strSql & "         PSTMEDSTOCK.ITC_PURTYPE, "
                strSql = strSql & "         PSTMEDSTOCK.SU_CODE, "
                strSql = strSql & "         PSTMEDSTOCK.IT_CODE, "
                strSql = strSql & "         PSTMEDSTOCK.ITN_QTY, "
                strSql = strSql & "         NVL(PSTMEDSTOCK.ITN_ORIGINALMRP,0)ITN_ORIGINALMRP, "
                strSql = strSql & "         PSTMEDSTOCK.PDN_BARCODE, "
                strSql = strSql & "         PSTMEDSTOCK.ST_CODE, SUPPLIER.SUC_NAME,TAX.TXC_DESC,  "
                strSql = strSql & "         TAX.TXC_FREEQTYTAX "
                strSql = strSql & "    FROM PSTMEDSTOCK, TAX,SUPPLIER, "
                strSql = strSql & "     MEDDESC, MEDCATEGORY "
                strSql = strSql & "   WHERE (PSTMEDSTOCK.IT_CODE = ?) "
                _OleDbCommand.Parameters.AddWithValue("?", ItemCode & "")
                strSql = strSql & "   AND PSTMEDSTOCK.IT_CODE=MEDDESC.IT_CODE "
                strSql = strSql & "   AND meddesc.mc_code = MEDCATEGORY.MC_CODE "
                strSql = strSql & "         AND (PSTMEDSTOCK.TX_CODE = TAX.TX_CODE) "
                strSql = strSql & "         AND(PSTMEDSTOCK.SU_CODE = SUPPLIER.SU_CODE(+)) "
                strSql = strSql & "         AND (PSTMEDSTOCK.ITN_QTY > 0) "
                strSql = strSql & "         AND PSTMEDSTOCK.ST_CODE = ? "
                _OleDbCommand.Parameters.AddWithValue("?", StoreCode & "")
                strSql = strSql & "         AND (UPPER(ITC_BATCHNO) LIKE '%' || UPPER(?) || '%')       "
                _OleDbCommand.Parameters.AddWithValue("?", sWord & "")
                strSql = strSql & "  ORDER BY PSTMEDSTOCK.ITD_EXPDATE ASC, PSTMEDSTOCK.ITC_BATCHNO ASC "
            End If
            ' Oracle assigns ROWNUM before an ORDER BY at the same level, so the ordered query is
            ' wrapped and the limit is applied outside. This keeps the 50 earliest-expiring
            ' batches rather than 50 arbitrary ones.
            strSql = "SELECT * FROM (" & strSql & ") WHERE ROWNUM <= 50"

            _OleDbCommand.CommandText = strSql
            Using _myreader As OleDbDataReader = _OleDbCommand.ExecuteReader()
                oDataTable.Load(_myreader)
            End Using

            Return oDataTable
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the registration type for the head office code held in the session under "HoCode".
    ''' The value is the first column of the first row, or an empty string when no row matches.
    ''' </summary>
    Public Function GetRegType() As String
        Dim regtype As String = ""
        Dim dt As New DataTable
        Dim stype As String = ""
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            _OleDbCommand.Parameters.Clear()
            ' NVL gives 'C' when the column is null, the same value as NumberToWords' default
            ' regtype.
            regtype = "select nvl(opc_newregtype,'C') regtype  from VW_OPPARAM where MH_CODE=?"
            ' The session value is appended to an empty string, so a missing session entry binds
            ' as an empty code.
            _OleDbCommand.Parameters.AddWithValue("?", "" & System.Web.HttpContext.Current.Session("HoCode"))
            _OleDbCommand.CommandText = regtype
            Using MyReader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader()
                dt.Load(MyReader)
            End Using
            If dt.Rows.Count > 0 Then
                stype = dt.Rows(0).Item(0).ToString
            End If
            Return stype
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Spells out an amount through the database function FN_TOWORDS, framed by the hospital's
    ''' currency name and, when there is a fractional part, its coin notation. regtype is passed to
    ''' every FN_TOWORDS call.
    ''' </summary>
    Public Function NumberToWords(amount As String, amountf As String, Optional regtype As String = "C") As String
        Dim strSql As String = ""
        Dim dt As New DataTable
        Dim result As String = ""
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString()
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            _OleDbCommand.Parameters.Clear()
            ' Val reads the leading number of amountf and gives 0 for empty or non-numeric text,
            ' so only a positive fraction adds the ' AND ' part. For amount "120" and amountf "50"
            ' the result is the currency, the words for 120, AND, the words for 50, the coin
            ' notation and ONLY. With amountf "0" it is just the currency, the words for 120 and
            ' ONLY.
            If Val(amountf) > 0 Then
                ' The currency and coin notation come from the hospital table through scalar
                ' subqueries and are upper-cased. The four parameters below follow the placeholder
                ' order: amount, regtype, amountf, regtype.
                strSql = "select (select upper(currancy) from hospital)||' '||FN_TOWORDS(?,?) ||' AND '|| fn_towords(?,?) ||' '|| (select upper(COINNOTATION) from hospital)|| ' ONLY ' from dual"
                _OleDbCommand.Parameters.AddWithValue("?", amount & "")
                _OleDbCommand.Parameters.AddWithValue("?", regtype & "")
                _OleDbCommand.Parameters.AddWithValue("?", amountf & "")
                _OleDbCommand.Parameters.AddWithValue("?", regtype & "")
            Else
                strSql = "select (select upper(currancy) from hospital)||' '||FN_TOWORDS(?,?) ||' ONLY '  from dual"
                _OleDbCommand.Parameters.AddWithValue("?", amount & "")
                _OleDbCommand.Parameters.AddWithValue("?", regtype & "")
            End If
            _OleDbCommand.CommandText = strSql
            Using MyReader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader()
                dt.Load(MyReader)
            End Using
            ' If the query returns no row, the empty string set above is returned.
            If dt.Rows.Count > 0 Then
                result = dt.Rows(0).Item(0).ToString
            End If
            Return result
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function
#End Region

End Class
