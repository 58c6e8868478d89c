' Reads store parameters, unexpired batch stock, per-store item stock levels, hospital decimal
' settings and store-linked suppliers from a database using Oracle SQL (NVL, TRUNC, SYSDATE,
' ROWNUM and (+) outer joins) through OleDb, returning each result as a DataTable. Every method
' follows one path: set the connection string from the app settings, open the connection, build
' the SQL text, bind positional "?" parameters in the order the markers appear, load a reader into
' a DataTable and return it. On any exception the method logs the method name, message and request
' URL through SaveTextToFile and returns Nothing, so callers must test for Nothing rather than
' catch. The first five methods use the class-level connection and command and dispose both in
' Finally, while GetItemsByStore and GetSupplier create local objects that shadow those fields.
Imports System.Data
Imports System.Data.SqlClient
Imports Cylaza.Sysatro.CAS.Core
Imports System.Reflection
Imports System.Web

Partial Public Class PharmacyStoreDAL

#Region " DropDown for Items "

    ''' <summary>
    ''' Returns the PSTPARAM row(s) for one store code. Where a value is null, NVL supplies a
    ''' default: 'N' for most flags, 0 for the day counts, psn_expgrace and psc_cess, and 2 for
    ''' PSN_GRNQTYDECIMAL. A store with no parameter row gives an empty table, not Nothing.
    ''' </summary>
    Public Function GetStoreParams(ByVal StoreCode As String) As DataTable

        Dim strQuery As String = ""
        Dim dt As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon

            strQuery = " SELECT NVL(PSTPARAM.PSC_BATCHSELECTION,'N') PSC_BATCHSELECTION,nvl(PSC_PO_APPROVAL,'N') PSC_PO_APPROVAL, "
            strQuery = strQuery & "       NVL(PSTPARAM.PSN_PSTEXP,0)PSN_PSTEXP, "
            strQuery = strQuery & "       PSTPARAM.PSN_PSTSHORTEXP, "
            strQuery = strQuery & "       NVL(PSTPARAM.PSN_GRNQTYDECIMAL,2) PSN_GRNQTYDECIMAL, "
            strQuery = strQuery & "       PSTPARAM.PSC_SIAMT ,nvl(psn_expgrace,0) psn_expgrace,nvl(psc_supp_item,'N') psc_supp_item, "
            strQuery = strQuery & "       PSTPARAM.PSC_STREQFULL,PSTPARAM.PSC_EXCESSQTY ,nvl(PSN_PURCHTAXMRPWISE,'N') PSN_PURCHTAXMRPWISE ,nvl(psc_cess,0) psc_cess,nvl(PSTPARAM.PSN_DAYS,0) PSN_DAYS,nvl(PSTPARAM.PSN_PURCHDAYS,0) PSN_PURCHDAYS, "
            strQuery = strQuery & "       PSTPARAM.PSC_STREQFULL,PSTPARAM.PSC_EXCESSQTY, "
            strQuery = strQuery & "       NVL(PSC_DIRECTISS_ACKMNT,'N') PSC_DIRECTISS_ACKMNT , "
            strQuery = strQuery & "       NVL(PSC_OUTLET,'N') PSC_OUTLET, PSTPARAM.PSC_WorkOrderItem, "
            ' This scalar subquery looks up the description of the store's work-order item in
            ' Meddesc. It yields null when PSC_WorkOrderItem is null or has no matching item.
            strQuery = strQuery & "       (select ITC_DESC from Meddesc where PSTPARAM.PSC_WorkOrderItem=Meddesc.IT_CODE) PSC_WorkOrderItemDesc "
            strQuery = strQuery & "  FROM PSTPARAM "
            strQuery = strQuery & " WHERE ST_CODE = ? "

            ' Parameters are cleared first because the command is a class field and may still hold
            ' values bound by an earlier call. OleDb binds by position, so this one value fills
            ' the single "?". If(StoreCode, "") sends an empty string when Nothing is passed.
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Parameters.Add(New OleDb.OleDbParameter("", OleDb.OleDbType.VarChar)).Value = If(StoreCode, "")

            _OleDbCommand.CommandText = strQuery

            Using reader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader

                dt.Load(reader)

            End Using

            Return dt
        Catch ex As Exception
            ' The log text joins the class name, method name, exception message and the current
            ' request's raw URL. It reads HttpContext.Current, so it assumes the call happens
            ' during a web request.
            _appSetting.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Nothing signals failure to the caller, as distinct from an empty table, which means
            ' the query ran but matched no rows.
            Return Nothing
        Finally
            ' Finally runs on both success and failure, disposing the shared command and
            ' connection so no connection stays open after the call.
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' To get credit note items
    ''' </summary>
    ''' <remarks>Date : 10/04/2014</remarks>
    Public Function GetBatchForItems(ByVal ItemCode As String, ByVal St_Code As String) As DataTable

        Dim strQuery As String = ""
        Dim dt As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon

            ' Lists the in-stock, unexpired batches of one item in one store. It joins MEDDESC for
            ' strip, pack and names, and MEDCATEGORY for the batch-required flag. These are inner
            ' joins, so a stock row whose item or category is missing is dropped.
            strQuery = " SELECT PSTMEDSTOCK.ITD_EXPDATE, "
            strQuery = strQuery & "         PSTMEDSTOCK.IT_CODE, "
            strQuery = strQuery & "         PSTMEDSTOCK.ITC_BATCHNO, "
            strQuery = strQuery & "         PSTMEDSTOCK.ITN_MRP, "
            strQuery = strQuery & "         MEDDESC.ITN_STRIP, "
            strQuery = strQuery & "         PSTMEDSTOCK.ITN_QTY ITN_QTY , "
            strQuery = strQuery & "         PSTMEDSTOCK.SU_CODE, "
            strQuery = strQuery & "         PSTMEDSTOCK.ITC_DOCNO, "
            strQuery = strQuery & "         PSTMEDSTOCK.ITD_DOCDT, "
            strQuery = strQuery & "         PSTMEDSTOCK.ITC_DOCTYPE, "
            strQuery = strQuery & "         PSTMEDSTOCK.ITC_SLNO, "
            strQuery = strQuery & "         PSTMEDSTOCK.ITN_PRATE, "
            strQuery = strQuery & "         MEDDESC.ITN_PACK, "
            strQuery = strQuery & "         PSTMEDSTOCK.TX_CODE, "
            strQuery = strQuery & "         PSTMEDSTOCK.ITC_PURTYPE, "
            strQuery = strQuery & "         PSTMEDSTOCK.ITC_MRPTYPE, "
            strQuery = strQuery & "         PSTMEDSTOCK.ITN_ORIGINALMRP, "
            strQuery = strQuery & "         PDN_BARCODE, "
            ' EXPINDAYS is the whole-day gap between the truncated expiry date and today; for
            ' example, an expiry on the 15th checked on the 10th gives 5. Because of the expiry
            ' filter below, it is always at least 1. MCC_BATCHRQD becomes 'Y' when the category
            ' leaves it null.
            strQuery = strQuery & "         ITC_MANUBARCODE,TO_NUMBER(TRUNC(ITD_EXPDATE)-TRUNC(SYSDATE)) EXPINDAYS,MEDDESC.ITC_DESC,MEDDESC.ITC_ALIAS, NVL(MEDCATEGORY.MCC_BATCHRQD,'Y')MCC_BATCHRQD "
            strQuery = strQuery & "    FROM PSTMEDSTOCK, MEDDESC,MEDCATEGORY "
            strQuery = strQuery & "   WHERE     PSTMEDSTOCK.IT_CODE = MEDDESC.IT_CODE "
            strQuery = strQuery & "         AND PSTMEDSTOCK.ST_CODE = ? "
            ' The strict greater-than excludes a batch that expires today, as well as any batch
            ' already expired.
            strQuery = strQuery & "         AND TRUNC(PSTMEDSTOCK.ITD_EXPDATE) > TRUNC(SYSDATE) "
            strQuery = strQuery & "         AND PSTMEDSTOCK.IT_CODE = ? "
            strQuery = strQuery & "         AND MEDCATEGORY.MC_CODE=MEDDESC.MC_CODE "
            ' NVL makes a null quantity count as 0, so batches with null, zero or negative stock
            ' are left out.
            strQuery = strQuery & "  AND NVL(PSTMEDSTOCK.ITN_QTY,0)>0  "
            ' Sorting by earliest expiry puts the batch that expires soonest in the first row.
            ' With a single item code, the IT_CODE sort key only keeps equal items together.
            strQuery = strQuery & "   ORDER BY PSTMEDSTOCK.IT_CODE ASC, PSTMEDSTOCK.ITD_EXPDATE ASC "

            _OleDbCommand.Parameters.Clear()
            ' The store is bound first and the item second, matching the order of the "?" markers
            ' in the WHERE clause. This is the reverse of the method's argument order; swapping
            ' them would compare the store code against IT_CODE.
            _OleDbCommand.Parameters.Add(New OleDb.OleDbParameter("", OleDb.OleDbType.VarChar)).Value = If(St_Code, "")
            _OleDbCommand.Parameters.Add(New OleDb.OleDbParameter("", OleDb.OleDbType.VarChar)).Value = If(ItemCode, "")

            _OleDbCommand.CommandText = strQuery

            Using reader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader

                dt.Load(reader)

            End Using

            Return dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try

    End Function

#End Region


    ''' <summary>
    ''' Returns the stock-control row for one item in one store from PSTMEDDETL: maximum and minimum
    ''' quantity, the three reorder levels, reorder quantity, quantity on hand and stock value, plus
    ''' the rack description.
    ''' </summary>
    Public Function GetStoreData(ByVal StoreCode As String, ByVal ItCode As String) As DataTable

        Dim strQuery As String = ""
        Dim dt As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()

            _OleDbCommand.Connection = _sqlCon

            strQuery = " SELECT PSTMEDDETL.IT_CODE, "
            strQuery = strQuery & "       PSTMEDDETL.RK_CODE, "
            strQuery = strQuery & "       PSTMEDDETL.ITN_MAXQTY, "
            strQuery = strQuery & "       PSTMEDDETL.ITN_MINQTY, "
            strQuery = strQuery & "       PSTMEDDETL.ITN_REMINLVL, "
            strQuery = strQuery & "       PSTMEDDETL.ITN_REMEDLVL, "
            strQuery = strQuery & "       PSTMEDDETL.ITN_REMAXLVL, "
            strQuery = strQuery & "       PSTMEDDETL.ITN_REORDERQTY, "
            strQuery = strQuery & "      PSTMEDDETL.ITN_QOH ITN_QOH, "
            strQuery = strQuery & "       PSTMEDDETL.ITN_STKVAL, "
            strQuery = strQuery & "       PSRACKMAST.RKC_DESC "
            strQuery = strQuery & "  FROM PSTMEDDETL, PSRACKMAST "
            ' (+) marks PSRACKMAST as the optional side of an Oracle outer join. An item with no
            ' rack code, or an unknown one, still comes back with RKC_DESC null.
            strQuery = strQuery & " WHERE     PSTMEDDETL.RK_CODE = PSRACKMAST.RK_CODE(+) "
            strQuery = strQuery & "       AND ST_CODE = ? "
            strQuery = strQuery & "       AND IT_CODE = ? "

            _OleDbCommand.Parameters.Clear()
            ' The store code binds to the first "?" (ST_CODE) and the item code to the second
            ' (IT_CODE).
            _OleDbCommand.Parameters.Add(New OleDb.OleDbParameter("", OleDb.OleDbType.VarChar)).Value = If(StoreCode, "")
            _OleDbCommand.Parameters.Add(New OleDb.OleDbParameter("", OleDb.OleDbType.VarChar)).Value = If(ItCode, "")

            _OleDbCommand.CommandText = strQuery

            Using reader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader
                dt.Load(reader)

            End Using
            Return dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' To Get hospital Inventory settings
    ''' </summary>
    ''' <remarks>Date : 30/11/2013</remarks>
    Public Function GetInventorySettingsForHospital() As DataTable

        Dim strQuery As String = ""
        Dim dt As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon

            ' Reads the hospital-wide decimal settings, defaulting to 4 places for
            ' HON_INVENTORYDECIMAL and 2 for HON_DECIMAL when null. There is no WHERE clause, so
            ' every HOSPITAL row is returned, and the query uses no "?" markers.
            strQuery = " SELECT nvl(HOSPITAL.HON_INVENTORYDECIMAL,4) HON_INVENTORYDECIMAL,nvl(HON_DECIMAL,2) HON_DECIMAL FROM HOSPITAL "
            _OleDbCommand.CommandText = strQuery


            Using reader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader
                dt.Load(reader)
            End Using
            Return dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Has the same shape as GetStoreData but reads PHAMEDDETL, keyed by OuCode and item code. It
    ''' adds ITN_LOSSE and ITD_OPDATE and has no rack lookup.
    ''' </summary>
    Public Function GetPharmacyData(ByVal OuCode As String, ByVal ItCode As String) As DataTable
        Dim strQuery As String = ""
        Dim dt As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon

            strQuery = " SELECT PHAMEDDETL.OU_CODE, "
            strQuery = strQuery & "       PHAMEDDETL.IT_CODE, "
            strQuery = strQuery & "       PHAMEDDETL.RK_CODE, "
            strQuery = strQuery & "       PHAMEDDETL.ITN_MAXQTY, "
            strQuery = strQuery & "       PHAMEDDETL.ITN_MINQTY, "
            strQuery = strQuery & "       PHAMEDDETL.ITN_REMINLVL, "
            strQuery = strQuery & "       PHAMEDDETL.ITN_REMEDLVL, "
            strQuery = strQuery & "       PHAMEDDETL.ITN_REMAXLVL, "
            strQuery = strQuery & "       PHAMEDDETL.ITN_REORDERQTY, "
            strQuery = strQuery & "       PHAMEDDETL.ITN_QOH, "
            strQuery = strQuery & "       PHAMEDDETL.ITN_LOSSE, "
            strQuery = strQuery & "       PHAMEDDETL.ITN_STKVAL, "
            strQuery = strQuery & "       PHAMEDDETL.ITD_OPDATE "
            strQuery = strQuery & "  FROM PHAMEDDETL "
            strQuery = strQuery & " WHERE (PHAMEDDETL.OU_CODE = ?) AND (PHAMEDDETL.IT_CODE = ?) "

            _OleDbCommand.Parameters.Clear()
            ' OuCode fills the OU_CODE marker and ItCode fills the IT_CODE marker, in that order.
            _OleDbCommand.Parameters.Add(New OleDb.OleDbParameter("", OleDb.OleDbType.VarChar)).Value = If(OuCode, "")
            _OleDbCommand.Parameters.Add(New OleDb.OleDbParameter("", OleDb.OleDbType.VarChar)).Value = If(ItCode, "")

            _OleDbCommand.CommandText = strQuery

            Using reader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader
                dt.Load(reader)
            End Using
            Return dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the PSTMEDDETL levels for one store and item, without the rack join, and includes
    ''' ST_CODE in the output. An item not set up for the store gives an empty table.
    ''' </summary>
    Public Function GetRequestedStoreData(ByVal StCode As String, ByVal ItCode As String) As DataTable

        Dim strQuery As String = ""
        Dim dt As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()

            _OleDbCommand.Connection = _sqlCon

            strQuery = " SELECT PSTMEDDETL.ST_CODE, "
            strQuery = strQuery & "       PSTMEDDETL.IT_CODE, "
            strQuery = strQuery & "       PSTMEDDETL.RK_CODE, "
            strQuery = strQuery & "       PSTMEDDETL.ITN_MAXQTY, "
            strQuery = strQuery & "       PSTMEDDETL.ITN_MINQTY, "
            strQuery = strQuery & "       PSTMEDDETL.ITN_REMINLVL, "
            strQuery = strQuery & "       PSTMEDDETL.ITN_REMEDLVL, "
            strQuery = strQuery & "       PSTMEDDETL.ITN_REMAXLVL, "
            strQuery = strQuery & "       PSTMEDDETL.ITN_REORDERQTY, "
            strQuery = strQuery & "       PSTMEDDETL.ITN_QOH, "
            strQuery = strQuery & "       PSTMEDDETL.ITN_STKVAL "
            strQuery = strQuery & "  FROM PSTMEDDETL "
            strQuery = strQuery & " WHERE (PSTMEDDETL.ST_CODE = ?) AND (PSTMEDDETL.IT_CODE = ?) "

            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Parameters.Add(New OleDb.OleDbParameter("", OleDb.OleDbType.VarChar)).Value = If(StCode, "")
            _OleDbCommand.Parameters.Add(New OleDb.OleDbParameter("", OleDb.OleDbType.VarChar)).Value = If(ItCode, "")

            _OleDbCommand.CommandText = strQuery

            Using reader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader
                dt.Load(reader)

            End Using
            Return dt
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Lists up to 100 items assigned to a store through MEDSTORE. Each row carries the item's
    ''' group, category, pack data, pricing flags and its current stock quantity and value in that
    ''' store. A non-blank itcode narrows the list to one item, and _filter appends extra SQL
    ''' conditions.
    ''' </summary>
    Public Function GetItemsByStore(ByVal StoreCode As String, Optional ByVal itcode As String = "", Optional ByVal _filter As String = "") As DataTable
        Dim _rtnTable As New DataTable
        ' These locals shadow the class fields of the same names. This method therefore opens and
        ' disposes its own connection and command and leaves the shared ones untouched.
        Dim _appSetting As New AppSettings
        Dim _OleDbConnection As New OleDb.OleDbConnection
        Dim _OleDbCommand As New OleDb.OleDbCommand
        Dim _strSQLQuery As String = ""
        Try

            _OleDbConnection.ConnectionString = _appSetting.GetConnectionString
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection
            ' The query is wrapped in an outer SELECT so that ROWNUM caps the rows only after all
            ' joins and conditions, including _filter, have been applied.
            _strSQLQuery = "SELECT * From ("
            _strSQLQuery = _strSQLQuery & " SELECT MEDDESC.IT_CODE, "
            _strSQLQuery = _strSQLQuery & "  MEDGROUP.MG_CODE, "
            _strSQLQuery = _strSQLQuery & "  MEDDESC.MC_CODE, "
            _strSQLQuery = _strSQLQuery & "  MEDGROUP.MGC_DESC MedGroup, "
            _strSQLQuery = _strSQLQuery & "  MEDDESC.ITC_DESC Item, "
            _strSQLQuery = _strSQLQuery & "  MEDCATEGORY.MCC_alias, "
            _strSQLQuery = _strSQLQuery & "  MEDCATEGORY.MCC_DESC MedCategory, "
            _strSQLQuery = _strSQLQuery & "  NVL ( "
            ' StockQty sums ITN_QTY over the PSTMEDSTOP rows for this item in this store. NVL
            ' turns the null that SUM gives for no rows into 0.
            _strSQLQuery = _strSQLQuery & "  (SELECT SUM (PSTMEDSTOP.ITN_QTY) "
            _strSQLQuery = _strSQLQuery & "  FROM PSTMEDSTOP "
            _strSQLQuery = _strSQLQuery & "  WHERE PSTMEDSTOP.IT_CODE = MEDDESC.IT_CODE and PSTMEDSTOP.st_code=?"
            _strSQLQuery = _strSQLQuery & "  ), 0) StockQty, "
            ' Each parameter is added right after the text holding its "?", so the Parameters list
            ' follows the order of the markers. StoreCode.Trim throws on Nothing, which lands in
            ' the Catch and returns Nothing.
            _OleDbCommand.Parameters.Add(New OleDb.OleDbParameter("", OleDb.OleDbType.VarChar)).Value = StoreCode.Trim

            _strSQLQuery = _strSQLQuery & "  NVL ( "
            ' StockValue sums quantity times purchase rate. For example, rows of 10 at 2.5 and 4
            ' at 3 give StockQty 14 and StockValue 37.
            _strSQLQuery = _strSQLQuery & "  (SELECT SUM (PSTMEDSTOP.ITN_QTY*PSTMEDSTOP.ITN_PRATE) "
            _strSQLQuery = _strSQLQuery & "  FROM PSTMEDSTOP "
            _strSQLQuery = _strSQLQuery & "  WHERE PSTMEDSTOP.IT_CODE = MEDDESC.IT_CODE and PSTMEDSTOP.st_code=? "
            _strSQLQuery = _strSQLQuery & "  ), 0) StockValue , "
            _OleDbCommand.Parameters.Add(New OleDb.OleDbParameter("", OleDb.OleDbType.VarChar)).Value = StoreCode.Trim

            ' When null, strip and pack default to 1, the rates and MRP values to 0, and the type
            ' flags to 'N'.
            _strSQLQuery = _strSQLQuery & "  NVL (MEDDESC.ITN_STRIP,1)ITN_STRIP, "
            _strSQLQuery = _strSQLQuery & "  NVL (MEDDESC.ITN_PACK,1)ITN_PACK, "
            _strSQLQuery = _strSQLQuery & "  NVL(MEDDESC.ITN_LPRATE,0)ITN_LPRATE , "
            _strSQLQuery = _strSQLQuery & "  NVL(MEDDESC.ITN_MRP,0)ITN_MRP, "
            _strSQLQuery = _strSQLQuery & "  NVL(MEDDESC.ITC_PURTYPE,'N')ITC_PURTYPE, "
            _strSQLQuery = _strSQLQuery & "  NVL(MEDDESC.ITC_MRPTYPE,'N')ITC_MRPTYPE, "
            _strSQLQuery = _strSQLQuery & "  NVL(MEDDESC.ITN_ORIGINALMRP,0)ITN_ORIGINALMRP, "
            _strSQLQuery = _strSQLQuery & "  NVL(MEDDESC.ITC_MRPLESS_STOCKVAL,'N') ITC_MRPLESS_STOCKVAL "
            _strSQLQuery = _strSQLQuery & "FROM MEDCATEGORY, "
            _strSQLQuery = _strSQLQuery & "  MEDDESC, "
            _strSQLQuery = _strSQLQuery & "  MEDGROUP, "
            _strSQLQuery = _strSQLQuery & "  MEDSTORE "
            _strSQLQuery = _strSQLQuery & "WHERE (MEDDESC.MC_CODE = MEDCATEGORY.MC_CODE) "
            _strSQLQuery = _strSQLQuery & "AND (MEDGROUP.MG_CODE  = MEDDESC.MG_CODE) "
            _strSQLQuery = _strSQLQuery & "AND MEDDESC.IT_CODE    =MEDSTORE.IT_CODE "
            ' Trim returns an empty string for Nothing, so a missing or blank itcode skips the
            ' item condition. When itcode is present it is bound untrimmed, so any surrounding
            ' spaces take part in the comparison.
            If Len(Trim(itcode)) > 0 Then
                _strSQLQuery = _strSQLQuery & "AND MEDDESC.IT_CODE =?"
                _OleDbCommand.Parameters.Add(New OleDb.OleDbParameter("", OleDb.OleDbType.VarChar)).Value = itcode
            End If
            ' This marker ties the item list to the store. Its value must be added after the
            ' optional itcode value so positional binding stays aligned: three markers without
            ' itcode, four with it.
            _strSQLQuery = _strSQLQuery & "AND (MEDSTORE.ST_CODE  = ?)"
            _OleDbCommand.Parameters.Add(New OleDb.OleDbParameter("", OleDb.OleDbType.VarChar)).Value = StoreCode.Trim


            ' _filter is raw SQL text placed straight after the closing parenthesis of the store
            ' condition, inside the inner query. It carries no parameters, and it must begin with
            ' its own space and connector, such as " AND ...".
            If Len(Trim(_filter)) > 0 Then
                _strSQLQuery = _strSQLQuery & _filter
            End If
            _strSQLQuery = _strSQLQuery & ") "
            ' No ORDER BY is applied, so when more than 100 rows match, which ones come back is
            ' not fixed.
            _strSQLQuery = _strSQLQuery & " Where rownum <= 100 "
            _OleDbCommand.CommandText = _strSQLQuery

            Using _OleDbDataReader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader
                _rtnTable.Load(_OleDbDataReader)
            End Using
            Return _rtnTable
        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Finds active suppliers linked to a store through SUPPLIERSTORE, either one supplier by code
    ''' or every supplier whose name contains a search text. Both branches keep only SUC_STATUS 'Y'
    ''' and supplier types 'L' or 'P', with a null type counting as 'L', and both sort by name.
    ''' </summary>
    Public Function GetSupplier(ByVal StoreCode As String, Optional ByVal SearchVal As String = "", Optional ByVal surWithCode As String = "") As DataTable

        Dim _rtnTable As New DataTable
        Dim _appSetting As New AppSettings
        Dim _OleDbConnection As New OleDb.OleDbConnection
        Dim _OleDbCommand As New OleDb.OleDbCommand

        Dim _strSQLQuery As String = ""
        Dim _OleDbParameter As OleDb.OleDbParameter

        Try

            _OleDbConnection.ConnectionString = _appSetting.GetConnectionString
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection


            ' Only the exact, case-sensitive string "T" selects the lookup by code. Any other
            ' value, including the default "", runs the name search.
            If surWithCode = "T" Then
                _strSQLQuery = "   SELECT SUPPLIER.SU_CODE, NVL(SUC_IGST,'N')SUC_IGST,SUC_GSTIN,"
                _strSQLQuery = _strSQLQuery & "         SUPPLIER.SUN_SUPPLY, SUPPLIER.SUC_DELIVERY, "
                ' In this branch SUC_NAME goes through initcap; the name-search branch returns the
                ' name as stored.
                _strSQLQuery = _strSQLQuery & "         initcap(SUPPLIER.SUC_NAME) SUC_NAME, nvl(SUC_IGST,'N') SUC_IGST, SUC_GSTIN, "
                _strSQLQuery = _strSQLQuery & "         SUPPLIER.SUC_EMAIL, "
                _strSQLQuery = _strSQLQuery & "         SUPPLIER.SUC_PHONE,SUPPLIER.SUC_CURRENCY,SUPPLIER.SUC_FAX,SUC_MOBILE, "
                _strSQLQuery = _strSQLQuery & "         SUPPLIER.SUC_alias,initcap(SUPPLIER.SUC_ADD1) SUC_ADD1,initcap(SUPPLIER.SUC_ADD2) SUC_ADD2, "
                _strSQLQuery = _strSQLQuery & "         initcap(SUPPLIER.SUC_ADD3) SUC_ADD3,initcap(SUPPLIER.SUC_ADD4) SUC_ADD4,SUPPLIER.SUC_PERSON,SUPPLIER.SUC_TERMS,SUC_PANNO "
                _strSQLQuery = _strSQLQuery & "    FROM SUPPLIER, SUPPLIERSTORE "
                _strSQLQuery = _strSQLQuery & "   WHERE     SUPPLIER.SU_CODE = SUPPLIERSTORE.SUP_CODE "
                _strSQLQuery = _strSQLQuery & "         AND SUPPLIERSTORE.ST_CODE = ? "
                _strSQLQuery = _strSQLQuery & "         AND SUPPLIER.SUC_STATUS = 'Y' "
                _strSQLQuery = _strSQLQuery & "         AND NVL (SUC_TYPE, 'L') IN ('L', 'P') "
                ' Here SearchVal is treated as a supplier code and compared exactly, so only rows
                ' for that code come back, and only if it is linked to the store.
                _strSQLQuery = _strSQLQuery & "   And SUPPLIER.SU_CODE=? "
                _strSQLQuery = _strSQLQuery & " ORDER BY SUPPLIER.SUC_NAME ASC "

                _OleDbCommand.Parameters.Add(New OleDb.OleDbParameter("", OleDb.OleDbType.VarChar)).Value = If(StoreCode, "")
                ' The store code and then SearchVal are bound, matching the two "?" markers.
                ' Nothing for either binds as an empty string.
                _OleDbCommand.Parameters.Add(New OleDb.OleDbParameter("", OleDb.OleDbType.VarChar)).Value = If(SearchVal, "")

            Else
                _strSQLQuery = "   SELECT SUPPLIER.SU_CODE, NVL(SUC_IGST,'N')SUC_IGST,SUC_GSTIN,"
                _strSQLQuery = _strSQLQuery & "         SUPPLIER.SUN_SUPPLY, SUPPLIER.SUC_DELIVERY, "
                _strSQLQuery = _strSQLQuery & "         SUPPLIER.SUC_NAME, nvl(SUC_IGST,'N') SUC_IGST, SUC_GSTIN, "
                _strSQLQuery = _strSQLQuery & "         SUPPLIER.SUC_EMAIL, "
                _strSQLQuery = _strSQLQuery & "         SUPPLIER.SUC_PHONE,SUPPLIER.SUC_CURRENCY,SUPPLIER.SUC_FAX,SUC_MOBILE, "
                _strSQLQuery = _strSQLQuery & "         SUPPLIER.SUC_alias,initcap(SUPPLIER.SUC_ADD1) SUC_ADD1,initcap(SUPPLIER.SUC_ADD2) SUC_ADD2, "
                _strSQLQuery = _strSQLQuery & "         initcap(SUPPLIER.SUC_ADD3) SUC_ADD3,initcap(SUPPLIER.SUC_ADD4) SUC_ADD4,SUPPLIER.SUC_PERSON ,SUPPLIER.SUC_TERMS,SUC_PANNO "
                _strSQLQuery = _strSQLQuery & "    FROM SUPPLIER, SUPPLIERSTORE "
                _strSQLQuery = _strSQLQuery & "   WHERE     SUPPLIER.SU_CODE = SUPPLIERSTORE.SUP_CODE "
                _strSQLQuery = _strSQLQuery & "         AND SUPPLIERSTORE.ST_CODE = ? "
                _strSQLQuery = _strSQLQuery & "         AND SUPPLIER.SUC_STATUS = 'Y' "
                _strSQLQuery = _strSQLQuery & "         AND NVL (SUC_TYPE, 'L') IN ('L', 'P') "
                ' Both sides are upper-cased, so the match ignores case. The bound text is wrapped
                ' in % wildcards, so "abc" matches "XABCY". An empty search leaves the pattern
                ' '%%', which matches every non-null name.
                _strSQLQuery = _strSQLQuery & "   And upper(SUPPLIER.SUC_NAME) like '%' || ? || '%' "
                _strSQLQuery = _strSQLQuery & "      ORDER BY SUPPLIER.SUC_NAME ASC "

                _OleDbCommand.Parameters.Clear()
                _OleDbCommand.Parameters.Add(New OleDb.OleDbParameter("", OleDb.OleDbType.VarChar)).Value = If(StoreCode, "")
                _OleDbParameter = _OleDbCommand.Parameters.Add(New OleDb.OleDbParameter("", OleDb.OleDbType.LongVarChar))
                ' SearchVal is trimmed and upper-cased before binding. Unlike the code branch it
                ' is not null-coalesced, so Nothing throws here and the method returns Nothing
                ' through the Catch.
                _OleDbParameter.Value = SearchVal.Trim.ToString.ToUpper
            End If

            _OleDbCommand.CommandText = _strSQLQuery

            Using _OleDbDataReader As OleDb.OleDbDataReader = _OleDbCommand.ExecuteReader
                _rtnTable.Load(_OleDbDataReader)
            End Using

            Return _rtnTable

        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Only the local command and connection are disposed; the class-level fields keep
            ' whatever state they had.
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try

    End Function


End Class
