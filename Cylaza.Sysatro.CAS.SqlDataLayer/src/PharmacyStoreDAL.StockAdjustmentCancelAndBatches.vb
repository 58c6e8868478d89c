' Reads and cancels pharmacy stock adjustments in an Oracle database through OleDb. Every
' statement uses positional ? parameters, so the order of the AddWithValue calls must match the
' order of the placeholders in each SQL string. CancelStockAdjustment runs all its steps in one
' transaction: it loads the adjustment by serial number, reads the batch's stock quantity, flags
' the adjustment cancelled, reads the quantity again, writes both readings to APPLOG and calls
' PST_PROCESSDATE for the adjustment date. The other methods are lookups that return a DataTable
' for one stock document, one adjustment or an item's in-stock batches, and they return Nothing
' after logging an error. The first three methods build their own connection and command, while
' the two batch methods reuse the _sqlCon, _OleDbCommand and _appSetting fields and dispose them
' when done.
Imports System.Data.OleDb
Imports System.Web

Partial Public Class PharmacyStoreDAL

#Region "Stock Adjustment"

    ''' <summary>
    ''' Cancels the adjustment with serial number StockAdjSlNo. It returns True once the transaction
    ''' commits, or False after rolling back and logging the error, and with no As clause that
    ''' result comes back as a boxed Boolean. StoreCode is passed only to PST_PROCESSDATE; the stock
    ''' lookups use the ST_CODE stored on the adjustment row.
    ''' </summary>
    Public Function CancelStockAdjustment(ByVal StockAdjSlNo As String, ByVal StoreCode As String)
        Dim strSQLString As String = ""
        Dim settings As New AppSettings
        ' Quantities read from PSTMEDSTOCK before and after the cancel flag is written. Each stays
        ' 0 when the adjustment row has a null document number or type, because the lookup is then
        ' skipped.
        Dim StockBefore As Double = 0
        Dim StockAfter As Double = 0
        Dim sBeforeStockUpdateRemarks As String = ""
        Dim sAfterStockUpdateRemarks As String = ""

        Dim oDbCommand As New OleDb.OleDbCommand()
        Dim omydb As New OleDb.OleDbConnection
        Dim iCount As Integer = 0
        Dim oTransaction As OleDbTransaction
        strSQLString = ""
        Dim oDataTable As New DataTable

        Try
            omydb.ConnectionString = settings.GetConnectionString
            omydb.Open()
            oDbCommand.Connection = omydb
            ' Every statement below runs on this one transaction, so the cancel flag, the log row
            ' and the procedure call are committed together or not at all.
            oTransaction = omydb.BeginTransaction()
            oDbCommand.Transaction = oTransaction


            ' Loads the adjustment's lines joined to MEDDESC for the item description, so an item
            ' with no MEDDESC row drops out of the join. Only row 0 is read later, so for an
            ' adjustment with several lines the quantities and log text describe the first line
            ' the query returns.
            strSQLString = "SELECT stkadjpst.IT_CODE, "
            strSQLString += "  stkadjpst.ITC_BATCHNO, "
            strSQLString += "  stkadjpst.ITC_DOCNO, "
            strSQLString += "  stkadjpst.ITC_DOCTYPE, "
            strSQLString += "  stkadjpst.ITC_NEW, "
            strSQLString += "  stkadjpst.ITD_DOCDT, "
            strSQLString += "  stkadjpst.ITC_SLNO, "
            strSQLString += "  stkadjpst.STD_DATE, "
            strSQLString += "  meddesc.itc_desc ,STKADJPST.ST_CODE   "
            strSQLString += " FROM STKADJPST, "
            strSQLString += "  meddesc "
            strSQLString += " WHERE stkadjpst.it_code=meddesc.it_code "
            strSQLString += " AND ST_SLNO            =?"
            oDbCommand.CommandText = strSQLString
            oDbCommand.Parameters.Clear()
            ' A Nothing serial number is sent as an empty string, which Oracle treats as NULL, so
            ' no row matches.
            oDbCommand.Parameters.AddWithValue("?", If(StockAdjSlNo, ""))

            Using dReader As OleDbDataReader = oDbCommand.ExecuteReader()
                oDataTable.Load(dReader)
            End Using

            ' Runs the lookup only when the adjustment row carries both a source document number
            ' and type. Together with the item, document serial and store code from that same row,
            ' these pin the lookup to the one stock row that was adjusted.
            If (Not IsNothing(oDataTable) And oDataTable.Rows.Count > 0) Then
                If Not IsDBNull(oDataTable.Rows(0).Item("ITC_DOCNO")) And (Not IsDBNull(oDataTable.Rows(0).Item("ITC_DOCTYPE"))) Then
                    strSQLString = "SELECT ITN_QTY "
                    strSQLString += "FROM PSTMEDSTOCK "
                    strSQLString += "WHERE IT_CODE  =? "
                    strSQLString += "AND ITC_DOCNO  =? "
                    strSQLString += "AND ITC_DOCTYPE=? "
                    strSQLString += "AND ITC_SLNO   =? "
                    strSQLString += "AND ST_CODE    =? "
                    oDbCommand.CommandText = strSQLString
                    oDbCommand.Parameters.Clear()
                    oDbCommand.Parameters.AddWithValue("?", Convert.ToString(oDataTable.Rows(0).Item("IT_CODE")))
                    oDbCommand.Parameters.AddWithValue("?", Convert.ToString(oDataTable.Rows(0).Item("ITC_DOCNO")))
                    oDbCommand.Parameters.AddWithValue("?", Convert.ToString(oDataTable.Rows(0).Item("ITC_DOCTYPE")))
                    oDbCommand.Parameters.AddWithValue("?", Convert.ToString(oDataTable.Rows(0).Item("ITC_SLNO")))
                    oDbCommand.Parameters.AddWithValue("?", Convert.ToString(oDataTable.Rows(0).Item("ST_CODE")))
                    ' ExecuteScalar returns Nothing when no stock row matches, and CDbl turns that
                    ' into 0. A NULL ITN_QTY comes back as DBNull, which CDbl cannot convert, so
                    ' the method then fails and rolls back.
                    StockBefore = CDbl(oDbCommand.ExecuteScalar())
                End If
            End If

            ' Builds the before text for the log; for example, description ItemX, batch B12 and 40
            ' on hand give (ItemX)(Batch# B12)(Before Qoh:40). Row 0 is read here outside the
            ' row-count check, so an adjustment with no rows raises an exception at this point,
            ' and the method rolls back and returns False.
            sBeforeStockUpdateRemarks = "(" & oDataTable.Rows(0).Item("itc_desc") & ")(Batch# " & oDataTable.Rows(0).Item("ITC_BATCHNO") & ")(Before Qoh:" & StockBefore & ")"

            ' Marks every line that shares the serial number as cancelled; no store condition is
            ' applied in this statement.
            strSQLString = "UPDATE  STKADJPST " _
                          & "   SET  STC_CANCEL  = 'Y'" _
                          & " WHERE  ST_SLNO  = ?"
            oDbCommand.CommandText = strSQLString
            oDbCommand.Parameters.Clear()
            oDbCommand.Parameters.AddWithValue("?", If(StockAdjSlNo, ""))
            oDbCommand.ExecuteNonQuery()

            ' Repeats the same quantity query after the update and inside the same transaction, so
            ' it sees any change the cancel caused in PSTMEDSTOCK before commit. The two readings
            ' are what the log records as before and after.
            If (Not IsNothing(oDataTable) And oDataTable.Rows.Count > 0) Then
                If Not IsDBNull(oDataTable.Rows(0).Item("ITC_DOCNO")) And (Not IsDBNull(oDataTable.Rows(0).Item("ITC_DOCTYPE"))) Then
                    strSQLString = "SELECT ITN_QTY "
                    strSQLString += "FROM PSTMEDSTOCK "
                    strSQLString += "WHERE IT_CODE  =? "
                    strSQLString += "AND ITC_DOCNO  =? "
                    strSQLString += "AND ITC_DOCTYPE=? "
                    strSQLString += "AND ITC_SLNO   =? "
                    strSQLString += "AND ST_CODE    =? "
                    oDbCommand.CommandText = strSQLString
                    oDbCommand.Parameters.Clear()
                    oDbCommand.Parameters.AddWithValue("?", Convert.ToString(oDataTable.Rows(0).Item("IT_CODE")))
                    oDbCommand.Parameters.AddWithValue("?", Convert.ToString(oDataTable.Rows(0).Item("ITC_DOCNO")))
                    oDbCommand.Parameters.AddWithValue("?", Convert.ToString(oDataTable.Rows(0).Item("ITC_DOCTYPE")))
                    oDbCommand.Parameters.AddWithValue("?", Convert.ToString(oDataTable.Rows(0).Item("ITC_SLNO")))
                    oDbCommand.Parameters.AddWithValue("?", Convert.ToString(oDataTable.Rows(0).Item("ST_CODE")))
                    StockAfter = CDbl(oDbCommand.ExecuteScalar())
                End If
            End If
            ' Uses the same format as the before text but with After Qoh; for example,
            ' (ItemX)(Batch# B12)(After Qoh:35) if the reading is now 35.
            sAfterStockUpdateRemarks = "(" & oDataTable.Rows(0).Item("itc_desc") & ")(Batch# " & oDataTable.Rows(0).Item("ITC_BATCHNO") & ")(After Qoh:" & StockAfter & ")"


            ' Writes one audit row with 16 columns. Five are literals (module 'PS', SYSDATE, type
            ' 'STOCK ADJUSTMENT', action 'C' and reason 'Cancelled'), and the other 11 are ?
            ' placeholders filled positionally by the parameters below.
            strSQLString = " INSERT INTO APPLOG (APC_MODULE, "
            strSQLString += "                    APD_DATE, "
            strSQLString += "                    APC_DOCNO, "
            strSQLString += "                    APD_DOCDATE, "
            strSQLString += "                    APC_TYPE, "
            strSQLString += "                    APC_BEFORE, "
            strSQLString += "                    APC_ACTION, "
            strSQLString += "                    APC_AFTER, "
            strSQLString += "                    PT_NO, "
            strSQLString += "                    US_CODE, "
            strSQLString += "                    APC_REASON, "
            strSQLString += "                    CREATED_US_CODE, "
            strSQLString += "                    apc_mhcode, "
            strSQLString += "                    apc_machine, "
            strSQLString += "                    apc_osuser, "
            strSQLString += "                    apc_modulefrom) "
            strSQLString += "     VALUES ('PS', "
            strSQLString += "             SYSDATE, "
            strSQLString += "             ?, "
            strSQLString += "             TO_DATE(?,'dd/MM/yyyy'), "
            strSQLString += "             'STOCK ADJUSTMENT', "
            strSQLString += "             ?, "
            strSQLString += "             'C', "
            strSQLString += "             ?, "
            strSQLString += "             ?, "
            strSQLString += "             ?, "
            strSQLString += "             'Cancelled', "
            strSQLString += "             ?, "
            strSQLString += "             ?, "
            strSQLString += "             ?, "
            strSQLString += "             ?, "
            strSQLString += "             ?"
            strSQLString += "              )"
            oDbCommand.CommandText = strSQLString
            oDbCommand.Parameters.Clear()
            ' Parameters in placeholder order: document number, document date, before text, after
            ' text, PT_NO (the serial number again), the user code twice for US_CODE and
            ' CREATED_US_CODE, HoCode for apc_mhcode, client IP, OS user and the module label.
            ' Adding or removing one shifts every later value into the wrong column.
            oDbCommand.Parameters.AddWithValue("?", If(StockAdjSlNo, ""))
            ' STD_DATE is passed through GetDateString with the dd/MM/yyyy format and parsed back
            ' by TO_DATE with the same mask. A null STD_DATE makes CDate throw, and the whole
            ' cancel rolls back.
            oDbCommand.Parameters.AddWithValue("?", Convert.ToString(New ClassDbFunctions().GetDateString(CDate(oDataTable.Rows(0).Item("STD_DATE")), "dd/MM/yyyy")))
            oDbCommand.Parameters.AddWithValue("?", If(sBeforeStockUpdateRemarks, ""))
            oDbCommand.Parameters.AddWithValue("?", If(sAfterStockUpdateRemarks, ""))
            oDbCommand.Parameters.AddWithValue("?", If(StockAdjSlNo, ""))
            ' Session values come from HttpContext.Current, so this method needs a live web
            ' request. A missing session key yields Nothing, which Convert.ToString turns into an
            ' empty string.
            oDbCommand.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("UserCode")))
            oDbCommand.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("UserCode")))
            oDbCommand.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("HoCode")))
            oDbCommand.Parameters.AddWithValue("?", Convert.ToString(settings.GetClientIPAddress))
            ' Environment.UserName is the account the server process runs under, not the signed-in
            ' application user.
            oDbCommand.Parameters.AddWithValue("?", If(System.Environment.UserName, ""))
            oDbCommand.Parameters.AddWithValue("?", "Store Ver. " & settings.GetVersionNumber.ToString())
            oDbCommand.ExecuteNonQuery()

            Dim ClsDbFunctions As New ClassDbFunctions
            ' Runs PST_PROCESSDATE in an anonymous PL/SQL block with the adjustment date and the
            ' caller's StoreCode. It runs after the log insert and before commit, so its work
            ' belongs to the same transaction.
            strSQLString = " BEGIN " _
                       & " PST_PROCESSDATE( to_date( ?,'dd/mm/yyyy'),?); " _
                       & " END; "
            oDbCommand.CommandText = strSQLString
            oDbCommand.Parameters.Clear()
            oDbCommand.Parameters.AddWithValue("?", Convert.ToString(ClsDbFunctions.GetDateString(CDate(oDataTable.Rows(0).Item("STD_DATE")), "dd/MM/yyyy")))
            oDbCommand.Parameters.AddWithValue("?", If(StoreCode, ""))
            oDbCommand.ExecuteNonQuery()

            ' Commits only after every statement above has succeeded; the Close here is followed
            ' by Dispose in Finally.
            oTransaction.Commit()
            omydb.Close()
            Return True
        Catch Exp As Exception
            ' Rolls back the cancel flag and the log row together, then records the method name,
            ' message and request URL through SaveTextToFile.
            If oTransaction IsNot Nothing Then oTransaction.Rollback()
            settings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " _
                              & "Exception: " & Exp.Message & " " _
                              & "Exception Path : " & HttpContext.Current.Request.RawUrl & " - " _
                              & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Exp, "", "")
            Return False
        Finally
            oDbCommand.Dispose()
            omydb.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns every PSTMEDSTOCK row for the item, document number, document type and store. Unlike
    ''' the lookup in CancelStockAdjustment, it does not filter by ITC_SLNO, so a document with
    ''' several lines for the item yields several rows. It gives an empty table when nothing matches
    ''' and Nothing after logging an error.
    ''' </summary>
    Public Function GetItemDetailsByItemCode_DocNo_DocType(ByVal ItemCode As String, ByVal DocNo As String, ByVal DocType As String, ByVal StoreCode As String) As DataTable
        Dim strSQLString As String = ""
        Dim oDataTable As New DataTable
        Dim settings As New AppSettings
        Dim oDbCommand As New OleDb.OleDbCommand()
        Dim omydb As New OleDb.OleDbConnection
        Try
            omydb.ConnectionString = settings.GetConnectionString
            omydb.Open()
            oDbCommand.Connection = omydb
            strSQLString = " SELECT PSTMEDSTOCK.IT_CODE, "
            strSQLString += "       PSTMEDSTOCK.SU_CODE, "
            strSQLString += "       PSTMEDSTOCK.ITC_DOCNO, "
            strSQLString += "       PSTMEDSTOCK.ITD_DOCDT, "
            strSQLString += "       PSTMEDSTOCK.ITC_DOCTYPE, "
            strSQLString += "       PSTMEDSTOCK.ITC_SLNO, "
            strSQLString += "       PSTMEDSTOCK.ITC_BATCHNO, "
            strSQLString += "       PSTMEDSTOCK.ITD_EXPDATE, "
            strSQLString += "       PSTMEDSTOCK.ITN_QTY, "
            strSQLString += "       PSTMEDSTOCK.ITC_PURTYPE, "
            strSQLString += "       PSTMEDSTOCK.ITN_PRATE, "
            strSQLString += "       PSTMEDSTOCK.ITN_MRP, "
            strSQLString += "       PSTMEDSTOCK.ITC_MRPTYPE, "
            strSQLString += "       PSTMEDSTOCK.ITN_STRIP, "
            strSQLString += "       PSTMEDSTOCK.ITN_PACK, "
            strSQLString += "       PSTMEDSTOCK.TX_CODE "
            strSQLString += "  FROM PSTMEDSTOCK "
            strSQLString += " WHERE     (PSTMEDSTOCK.IT_CODE = ?) "
            strSQLString += "       AND (PSTMEDSTOCK.ITC_DOCNO = ?) "
            strSQLString += "       AND (PSTMEDSTOCK.ITC_DOCTYPE = ?) " & " AND PSTMEDSTOCK.ST_CODE=? "
            oDbCommand.CommandText = strSQLString
            oDbCommand.Parameters.Clear()
            ' A Nothing argument becomes an empty string, which Oracle compares as NULL, so the
            ' result is then empty.
            oDbCommand.Parameters.AddWithValue("?", If(ItemCode, ""))
            oDbCommand.Parameters.AddWithValue("?", If(DocNo, ""))
            oDbCommand.Parameters.AddWithValue("?", If(DocType, ""))
            oDbCommand.Parameters.AddWithValue("?", If(StoreCode, ""))
            Using dReader As OleDbDataReader = oDbCommand.ExecuteReader()
                oDataTable.Load(dReader)
            End Using
            Return oDataTable
        Catch Exp As Exception
            settings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " _
                            & "Exception: " & Exp.Message & " " _
                            & "Exception Path : " & HttpContext.Current.Request.RawUrl & " - " _
                            & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Exp, "", "")
            Return Nothing
        Finally
            oDbCommand.Dispose()
            omydb.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Loads one adjustment by serial number and store, with supplier name, tax description and
    ''' item description. The inner joins to SUPPLIER, TAX and MEDDESC drop any line whose codes
    ''' have no match there. Returns Nothing after logging an error.
    ''' </summary>
    Public Function GetStockAdjustmentByID(ByVal StSlNo As String, ByVal StoreCode As String) As DataTable
        Dim strSQLString As String = ""
        Dim oDataTable As New DataTable
        Dim settings As New AppSettings

        Dim oDbCommand As New OleDb.OleDbCommand()
        Dim omydb As New OleDb.OleDbConnection
        Try
            omydb.ConnectionString = settings.GetConnectionString
            omydb.Open()
            oDbCommand.Connection = omydb
            strSQLString = " SELECT STKADJPST.IT_CODE,       STKADJPST.ITC_TYPE, "
            strSQLString += "       STKADJPST.ITC_BATCHNO,       STKADJPST.ITD_EXPDATE, "
            strSQLString += "       STKADJPST.SU_CODE,      STKADJPST.ITN_QTY ITN_QTY , "
            strSQLString += "       STKADJPST.STC_DESC,       STKADJPST.ITC_PURTYPE, "
            strSQLString += "       STKADJPST.ITN_PRATE,       STKADJPST.ITC_MRPTYPE, "
            strSQLString += "       STKADJPST.ITN_MRP,   STKADJPST.ITN_ORIGINALMRP,    STKADJPST.TX_CODE, "
            strSQLString += "       stk_stcode,       STKADJPST.ITC_DOCNO, "
            strSQLString += "       STKADJPST.ITD_DOCDT,       STKADJPST.ITN_STRIP, "
            strSQLString += "       STKADJPST.ITN_PACK,       STKADJPST.US_CODE, "
            strSQLString += "       STKADJPST.ST_SLNO,       STKADJPST.STD_DATE, "
            strSQLString += "       STKADJPST.ITC_NEW, "
            strSQLString += "       STKADJPST.ITC_DOCTYPE,       STKADJPST.ITC_SLNO, "
            strSQLString += "       STKADJPST.st_code,       STKADJPST.stc_mhcode, "
            ' NVL gives 0 for a missing physical stock figure.
            strSQLString += "       NVL(STN_PHYSICAL_STOCK,0)STN_PHYSICAL_STOCK,       TAX.TXC_DESC, "
            strSQLString += "       SUPPLIER.SUC_NAME,MEDDESC.ITC_DESC ,"
            ' STC_CANCEL reads as 'N' unless it is set, so callers can test for 'Y' to find
            ' cancelled adjustments. verCount counts STOCKVERIFICATIONST rows with the same serial
            ' number; COUNT already returns 0 when there are none, so the NVL never changes the
            ' value.
            strSQLString += "   NVL(STKADJPST.STC_CANCEL,'N') STC_CANCEL,(select nvl(count(*),0) from STOCKVERIFICATIONST where st_slno=STKADJPST.st_slno ) verCount"
            strSQLString += "  FROM STKADJPST, SUPPLIER, TAX,MEDDESC "
            strSQLString += " WHERE     STKADJPST.SU_CODE = SUPPLIER.SU_CODE "
            strSQLString += "       AND STKADJPST.TX_CODE = TAX.TX_CODE "
            strSQLString += "       AND STKADJPST.IT_CODE=MEDDESC.IT_CODE "
            strSQLString += "       AND (STKADJPST.ST_SLNO = ?)"
            strSQLString += "       AND (STKADJPST.ST_CODE = ?) "

            oDbCommand.CommandText = strSQLString
            oDbCommand.Parameters.Clear()
            oDbCommand.Parameters.AddWithValue("?", If(StSlNo, ""))
            oDbCommand.Parameters.AddWithValue("?", If(StoreCode, ""))
            Using dReader As OleDbDataReader = oDbCommand.ExecuteReader()
                oDataTable.Load(dReader)
            End Using
            Return oDataTable
        Catch Exp As Exception
            settings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " _
                              & "Exception: " & Exp.Message & " " _
                              & "Exception Path : " & HttpContext.Current.Request.RawUrl & " - " _
                              & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Exp, "", "")
            Return Nothing
        Finally
            oDbCommand.Dispose()
            omydb.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Searches a store's batches of an item with quantity above zero by a partial batch number,
    ''' and returns tax, supplier and category data for each. It works on the _sqlCon and
    ''' _OleDbCommand fields and disposes both in Finally. Returns Nothing after logging an error.
    ''' </summary>
    Public Function GetBatchDetailsForstockAdjustment(ByVal sWord As String, ByVal ItemCode As String, ByVal StoreCode As String) As DataTable
        Dim strSQLString As String = ""
        Dim oDataTable As New DataTable
        Try


            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon

            strSQLString = " SELECT PSTMEDSTOCK.ITC_BATCHNO, "
            strSQLString += "         PSTMEDSTOCK.ITD_EXPDATE, "
            strSQLString += "         PSTMEDSTOCK.ITC_MRPTYPE, "
            strSQLString += "         PSTMEDSTOCK.ITN_MRP, "
            strSQLString += "         NVL(PSTMEDSTOCK.ITN_STRIP,0) ITN_STRIP, "
            strSQLString += "         NVL(PSTMEDSTOCK.ITN_PACK,0) ITN_PACK, "
            ' QtyInBox is pack times strip with nulls counted as 0; for example, pack 10 and strip
            ' 3 give 30, and a missing strip gives 0.
            strSQLString += "         NVL(PSTMEDSTOCK.ITN_PACK,0) * NVL(PSTMEDSTOCK.ITN_STRIP,0) QtyInBox , "
            strSQLString += "         PSTMEDSTOCK.TX_CODE, "
            strSQLString += "         TAX.TXN_SALPER, "
            strSQLString += "         TAX.TXN_PURPER, "
            strSQLString += "         PSTMEDSTOCK.ITC_DOCNO, "
            strSQLString += "         PSTMEDSTOCK.ITD_DOCDT, "
            strSQLString += "         PSTMEDSTOCK.ITC_DOCTYPE, "
            strSQLString += "         PSTMEDSTOCK.ITC_SLNO, "
            strSQLString += "         PSTMEDSTOCK.ITN_PRATE, "
            strSQLString += "         PSTMEDSTOCK.ITC_PURTYPE, "
            strSQLString += "         PSTMEDSTOCK.SU_CODE, "
            strSQLString += "         PSTMEDSTOCK.IT_CODE, "
            strSQLString += "         PSTMEDSTOCK.ITN_QTY ITN_QTY, "
            strSQLString += "         PSTMEDSTOCK.ITN_ORIGINALMRP, "
            strSQLString += "         PSTMEDSTOCK.PDN_BARCODE, "
            strSQLString += "         PSTMEDSTOCK.ST_CODE, SUPPLIER.SUC_NAME,TAX.TXC_DESC ,  MEDCATEGORY.MCC_BATCHRQD "
            ' TAX, MEDDESC and MEDCATEGORY are inner joins, so a batch whose tax code or item
            ' category has no match is left out. SUPPLIER is an outer join through (+), so a batch
            ' without a matching supplier stays in the result with a null SUC_NAME.
            strSQLString += "    FROM PSTMEDSTOCK, TAX,SUPPLIER ,MEDCATEGORY,MEDDESC"
            strSQLString += "   WHERE     (PSTMEDSTOCK.IT_CODE = ?) "
            strSQLString += "         AND (PSTMEDSTOCK.TX_CODE = TAX.TX_CODE) "
            strSQLString &= "AND (MEDCATEGORY.MC_CODE  = MEDDESC.MC_CODE)"
            strSQLString &= "AND (PSTMEDSTOCK.IT_CODE = MEDDESC.IT_CODE) "
            strSQLString += "         AND(PSTMEDSTOCK.SU_CODE = SUPPLIER.SU_CODE(+)) "
            strSQLString &= "         AND (PSTMEDSTOCK.ITN_QTY > 0) "
            strSQLString += "         AND PSTMEDSTOCK.ST_CODE = ? "
            ' The wrap after the sort keeps the 50 earliest-expiring matching batches. The
            ' column and sWord are both upper-cased before the match. An empty sWord
            ' becomes NULL in Oracle, the pattern collapses to '%%', and every batch with a non-null batch
            ' number matches.
            strSQLString &= "         AND (UPPER(ITC_BATCHNO) LIKE '%' || UPPER(?) || '%') "
            strSQLString += "ORDER BY PSTMEDSTOCK.ITD_EXPDATE ASC, PSTMEDSTOCK.ITC_BATCHNO ASC "
            strSQLString = "SELECT * FROM (" & strSQLString & ") WHERE ROWNUM <= 50"
            _OleDbCommand.CommandText = strSQLString
            _OleDbCommand.Parameters.Clear()
            ' Parameters follow the placeholder order in the SQL (item, store, then search word),
            ' which differs from the order of the method's arguments.
            _OleDbCommand.Parameters.AddWithValue("?", If(ItemCode, ""))
            _OleDbCommand.Parameters.AddWithValue("?", If(StoreCode, ""))
            _OleDbCommand.Parameters.AddWithValue("?", If(sWord, ""))

            Using dReader As OleDbDataReader = _OleDbCommand.ExecuteReader()
                oDataTable.Load(dReader)
            End Using
            Return oDataTable

        Catch Exp As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , " _
                                       & "Exception: " & Exp.Message & " " _
                                       & "Exception Path : " & HttpContext.Current.Request.RawUrl & " - " _
                                       & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, Exp, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Lists all of an item's batches with quantity above zero in a store, with no search word and
    ''' no row limit, and adds constant columns to each row. It uses the same _sqlCon and
    ''' _OleDbCommand fields and disposal as the single-item search, and returns Nothing after
    ''' logging an error.
    ''' </summary>
    Public Function GetBatchDetailsForMultipleItemStockAdjustment(ByVal ItemCode As String, ByVal StoreCode As String) As DataTable
        Dim strSQLString As String = ""
        Dim oDataTable As New DataTable
        Try


            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon

            ' ROW_NUMBER with PARTITION BY 1 numbers the whole result as one group in batch-number
            ' order, and the outer ORDER BY SLNO then sorts on that number, so the inner expiry
            ' sort does not decide the final order. For example, batch B2 expiring first and batch
            ' A1 expiring later get SLNO 2 and 1 and come back as A1, B2. The batch column is
            ' named BATCH here, not ITC_BATCHNO.
            strSQLString = " SELECT * FROM ( SELECT ROW_NUMBER () OVER (PARTITION BY 1 ORDER BY  PSTMEDSTOCK.ITC_BATCHNO) SLNO,  PSTMEDSTOCK.ITC_BATCHNO BATCH, "
            strSQLString += "         PSTMEDSTOCK.ITD_EXPDATE,  "
            strSQLString += "         PSTMEDSTOCK.ITC_MRPTYPE, "
            strSQLString += "         PSTMEDSTOCK.ITN_MRP, "
            strSQLString += "         NVL(PSTMEDSTOCK.ITN_STRIP,0) ITN_STRIP, "
            strSQLString += "         NVL(PSTMEDSTOCK.ITN_PACK,0) ITN_PACK, "
            strSQLString += "         NVL(PSTMEDSTOCK.ITN_PACK,0) * NVL(PSTMEDSTOCK.ITN_STRIP,0) QtyInBox , "
            strSQLString += "         PSTMEDSTOCK.TX_CODE, "
            strSQLString += "         TAX.TXN_SALPER, "
            strSQLString += "         TAX.TXN_PURPER, "
            strSQLString += "         PSTMEDSTOCK.ITC_DOCNO, "
            strSQLString += "         PSTMEDSTOCK.ITD_DOCDT, "
            strSQLString += "         PSTMEDSTOCK.ITC_DOCTYPE, "
            strSQLString += "         PSTMEDSTOCK.ITC_SLNO, "
            strSQLString += "         PSTMEDSTOCK.ITN_PRATE, "
            strSQLString += "         PSTMEDSTOCK.ITC_PURTYPE, "
            strSQLString += "         PSTMEDSTOCK.SU_CODE, "
            strSQLString += "         PSTMEDSTOCK.IT_CODE, "
            strSQLString += "         PSTMEDSTOCK.ITN_QTY, "
            strSQLString += "         PSTMEDSTOCK.ITN_ORIGINALMRP, "
            strSQLString += "         PSTMEDSTOCK.PDN_BARCODE, "
            ' Constant columns give every row SAVED 1, REMOVED 0, ITC_NEW 'O' and PQTY 0; the ''
            ' literal for REMARKS comes back as NULL in Oracle.
            strSQLString += "         ST_CODE, SUPPLIER.SUC_NAME,TAX.TXC_DESC,1 SAVED,0 REMOVED,'' REMARKS,'O' ITC_NEW ,0 PQTY "
            ' A scalar subquery fetches the item's batch-required flag through MEDDESC. It yields
            ' NULL when the item has no category match, and Oracle raises an error if it finds
            ' more than one row.
            strSQLString += " ,(select MCC_BATCHRQD from MEDCATEGORY,MEDDESC where MEDCATEGORY.mc_code=MEDDESC.mc_code and MEDDESC.it_code=PSTMEDSTOCK.IT_CODE ) MCC_BATCHRQD "
            strSQLString += "    FROM PSTMEDSTOCK, TAX,SUPPLIER "
            strSQLString += "   WHERE     (PSTMEDSTOCK.IT_CODE = ?) "
            strSQLString += "         AND (PSTMEDSTOCK.TX_CODE = TAX.TX_CODE) "
            strSQLString += "         AND(PSTMEDSTOCK.SU_CODE = SUPPLIER.SU_CODE(+)) "
            strSQLString += "         AND (PSTMEDSTOCK.ITN_QTY > 0) "
            strSQLString += "         AND PSTMEDSTOCK.ST_CODE = ? "
            strSQLString += " ORDER BY PSTMEDSTOCK.ITD_EXPDATE ASC, PSTMEDSTOCK.ITC_BATCHNO ASC) ORDER BY SLNO "
            _OleDbCommand.CommandText = strSQLString
            _OleDbCommand.Parameters.Clear()
            ' Placeholders are item then store, matching their order in the WHERE clause.
            _OleDbCommand.Parameters.AddWithValue("?", If(ItemCode, ""))
            _OleDbCommand.Parameters.AddWithValue("?", If(StoreCode, ""))

            Using dReader As OleDbDataReader = _OleDbCommand.ExecuteReader()
                oDataTable.Load(dReader)
            End Using
            Return oDataTable

        Catch Exp As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , " _
                                       & "Exception: " & Exp.Message & " " _
                                       & "Exception Path : " & HttpContext.Current.Request.RawUrl & " - " _
                                       & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, Exp, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try

    End Function
#End Region

End Class
